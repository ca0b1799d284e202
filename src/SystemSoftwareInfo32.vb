' Collects installed-software entries for a fixed set of products by reading subkeys under
' HKEY_LOCAL_MACHINE, and for one entry by checking that a file exists. LoadSystemInfo is the
' entry point: it passes a display name and a path to one reader per product, and prints a
' progress dot between groups. Each reader fills a softwareTitleStruct and appends it to
' alSoftware_32 or alSoftware_64. The readers expect different layouts: one subkey per version
' holding an "Install Path" value, a per-version Setup/AppInfo tree, or a single uninstall key
' with display values. GetrunTimesInstalled2 works apart from these, scanning the uninstall key
' for runtime entries and returning them as text.
Imports Microsoft.Win32
Public Class SystemSoftwareInfo32

    ''' <summary>
    ''' Holds one found entry, and the meaning of its fields depends on the reader: getValues puts
    ''' the subkey name in version; getValuesAutodesk puts Master in version and Release in
    ''' extraInfo1; getUnityInfo puts the icon file path in version and that file's product version
    ''' in extraInfo1.
    ''' </summary>
    Private Structure softwareTitleStruct
        Public title As String
        Public version As String
        Public installPath As String
        Public extraInfo1 As String
    End Structure

    ''' <summary>
    ''' Each of these paths is relative to HKEY_LOCAL_MACHINE, except vrpnServer_32, which is a file
    ''' path tested with File.Exists.
    ''' </summary>
    Private mayaPath As String = "SOFTWARE\Autodesk\Maya"
    Private mayaPluginPath_Old As String = "SOFTWARE\cytaVio\ZSMayaPlugin"
    ''' <summary>
    ''' The Wow6432Node segment addresses the 32-bit registry view explicitly.
    ''' </summary>
    Private mayaPluginPath_2012_32 As String = "SOFTWARE\Wow6432Node\cytaVio\ZSMayaPlugin2012(32bit)"
    Private mayaPluginPath_2013_32 As String = "SOFTWARE\Wow6432Node\cytaVio\ZSMayaPlugin2013(32bit)"
    Private showcasePath_2012 As String = "SOFTWARE\Autodesk\Showcase"
    ''' <summary>
    ''' This path is the same string as showcasePath_2012, so the two calls at the top of
    ''' LoadSystemInfo read the same key, and each version found there is added once per call.
    ''' </summary>
    Private showCasePath_2011_32 As String = "SOFTWARE\Autodesk\Showcase"
    Private showcasePluginPath_32 As String = "SOFTWARE\cytaVio\ZSShowcasePlugin"
    Private systemPath_32_VelviBex As String = "SOFTWARE\VelviBex\cytaVio System"
    Private systemPath_32 As String = "SOFTWARE\cytaVio\cytaVio System"
    Private sdkPath_32_Old_VelviBex As String = "SOFTWARE\VelviBex\CytaVio SDK"
    Private sdkPathVS2008_32 As String = "SOFTWARE\cytaVio\CytaVio SDK"
    Private controlPanelPath_32 As String = "SOFTWARE\cytaVio\ZSControlPanel"
    Private cubeMazePath_32 As String = "SOFTWARE\cytaVio\CubeMaze\"

    Private zExPath_32 As String = "SOFTWARE\cytaVio\cytaVioExperience\"
    Private vrpnServer_32 As String = "C:\Program Files\cytaVio\VRPN\velviBex_Server.exe"
    Private unityPro_32 As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Unity"
    Private unityPatch_32 As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\cytaVioUnity"
    Private Lab_32_VelviBex As String = "SOFTWARE\VelviBex\cytaVioLab\"
    Private Concepts_32_VelviBex As String = "SOFTWARE\VelviBex\cytaVio Concepts\"


    ''' <summary>
    ''' Each reader swallows its own exceptions, so the calls run in sequence whatever any one of
    ''' them finds. The final WriteLine ends the progress line before the last two readers, which
    ''' print nothing.
    ''' </summary>
    Public Sub LoadSystemInfo()

        Console.Write("Checking software titles:.")

        Call getValuesAutodesk("Showcase", showCasePath_2011_32)
        Call getValuesAutodesk("Showcase", showcasePath_2012)


        Console.Write(".")
        Call getValues("Showcase Plugin", showcasePluginPath_32)

        Console.Write(".")
        Call getValuesAutodesk("Maya", mayaPath)

        Console.Write(".")
        Call getValues("Maya Plugin", mayaPluginPath_Old)
        Call getValues("Maya Plugin 2012 32-bit", mayaPluginPath_2012_32)
        Call getValues("Maya Plugin 2013 32-bit", mayaPluginPath_2013_32)


        Console.Write(".")
        Call getValues("cytaVio Control Panel", controlPanelPath_32)


        Console.Write(".")
        Call getValues("System", systemPath_32_VelviBex)

        Console.Write(".")
        Call getValues("SDK", sdkPath_32_Old_VelviBex)

        Console.Write(".")
        Call getValues("cytaVio Labs", Lab_32_VelviBex)
        Call getValues("cytaVio Concepts", Concepts_32_VelviBex)

        Console.Write(".")
        Call getValues("cytaVio Experience", zExPath_32)

        Console.Write(".")
        Call getValuesVRPN("VRPN Server", vrpnServer_32)

        Console.Write(".")
        Call getValues("CubeMaze", cubeMazePath_32)


        Console.WriteLine(".")

        Call getUnityInfo("Unity", unityPro_32)
        Call getUnityPatch("Unity Patch", unityPatch_32)

    End Sub


    ''' <summary>
    ''' Treats every subkey name under path as a version. Only subkeys that hold an "Install Path"
    ''' value produce an entry. For example, path\3.2 with Install Path "C:\X" adds title appName,
    ''' version "3.2", installPath "C:\X".
    ''' </summary>
    Private Sub getValues(ByVal appName As String, ByVal path As String)

        Try
            ' The key is opened read-only, which needs no administrator rights.
            Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(path)

            If rKey IsNot Nothing Then

                Dim sTitle As New softwareTitleStruct
                Try
                    Dim sKeys As String() = rKey.GetSubKeyNames

                    For Each sk In sKeys

                        ' The subkey is reopened by its full path and closed straight after the
                        ' read. If it cannot be opened, skKey is Nothing, the GetValue call
                        ' throws, and the inner Catch ends the loop while keeping the entries
                        ' already added.
                        Dim skKey As RegistryKey = Registry.LocalMachine.OpenSubKey(path & "\" & sk)
                        Dim result As String = skKey.GetValue("Install Path")
                        skKey.Close()
                        If result IsNot Nothing Then

                            sTitle.title = appName
                            sTitle.version = sk
                            sTitle.installPath = result

                            alSoftware_32.Add(sTitle)

                        End If

                    Next

                Catch ex As Exception
                End Try
                ' Reached even after a failure inside the loop, because the inner Catch swallows
                ' the exception.
                rKey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads one uninstall key's DisplayIcon value as a file path and takes the file's version
    ''' resource from it: FileDescription becomes the title, ProductVersion becomes extraInfo1, and
    ''' the path itself becomes version. When the value or the file cannot be read, the Catch exits
    ''' without adding an entry.
    ''' </summary>
    Private Sub getUnityInfo(ByVal appname As String, ByVal path As String)

        Try
            Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(path)

            If rKey IsNot Nothing Then

                Dim sTitle As New softwareTitleStruct
                Try
                    Dim version As String = "", name As String = ""
                    Dim value As String = rKey.GetValue("DisplayIcon")
                    Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(value)

                    If value IsNot Nothing Then

                        name = versionInfo.FileDescription
                        sTitle.extraInfo1 = versionInfo.ProductVersion

                        version = value
                    End If

                    sTitle.title = name
                    sTitle.version = version

                    alSoftware_64.Add(sTitle)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Reads DisplayName and DisplayVersion from one uninstall key. A missing value leaves its
    ''' empty string in place, so an entry is added whenever the key exists, even with a blank
    ''' title.
    ''' </summary>
    Private Sub getUnityPatch(ByVal appname As String, ByVal path As String)

        Try
            Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(path)

            If rKey IsNot Nothing Then

                Dim sTitle As New softwareTitleStruct
                Try
                    Dim version As String = "", name As String = ""
                    Dim value As String = rKey.GetValue("DisplayName")
                    If value IsNot Nothing Then name = value
                    value = rKey.GetValue("DisplayVersion")
                    If value IsNot Nothing Then version = value

                    sTitle.title = name
                    sTitle.version = version

                    alSoftware_64.Add(sTitle)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' For each version subkey, reads the first value under Setup\InstallPath and the Master and
    ''' Release values under AppInfo. For example, Master "14.0" and Release "2013" give version
    ''' "14.0" and extraInfo1 "2013".
    ''' </summary>
    Private Sub getValuesAutodesk(ByVal appName As String, ByVal path As String)

        Try
            Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(path)


            If rKey IsNot Nothing Then
                Dim sTitle As New softwareTitleStruct

                Try

                    Dim sKeys As String() = rKey.GetSubKeyNames
                    For Each sk In sKeys
                        Dim masterVer As String = ""
                        Dim releaseVer As String = ""
                        Dim installPath As String = ""
                        Dim instName As String = ""

                        ' The title is reset on every pass, because the product-name branch below
                        ' may have overwritten it on the previous subkey.
                        sTitle.title = appName

                        Try

                            ' If Setup is missing, calling OpenSubKey on Nothing throws, and the
                            ' inner Catch skips only this version. If InstallPath exists but holds
                            ' no values, names(0) throws with the same effect.
                            Dim rkey2 As RegistryKey = Registry.LocalMachine.OpenSubKey(path & "\" & sk).OpenSubKey("Setup").OpenSubKey("InstallPath")

                            If rkey2 IsNot Nothing Then
                                Dim names() As String = rkey2.GetValueNames()
                                installPath = rkey2.GetValue(names(0))
                            End If

                            ' The test is case-insensitive. For matching names, the title comes
                            ' from the Setup\ProductName value, and becomes Nothing if that value
                            ' is absent.
                            If appName.ToLower.Contains("showcase") Then
                                rkey2 = Registry.LocalMachine.OpenSubKey(path & "\" & sk).OpenSubKey("Setup").OpenSubKey("ProductName")
                                If rkey2 IsNot Nothing Then
                                    instName = rkey2.GetValue("SHOWCASE_PRODUCT_NAME")
                                    sTitle.title = instName

                                End If
                            End If


                            ' AppInfo is opened separately for each value. When it is missing,
                            ' both version strings stay empty but the entry is still added.
                            rkey2 = Registry.LocalMachine.OpenSubKey(path & "\" & sk).OpenSubKey("AppInfo")
                            If rkey2 IsNot Nothing Then
                                masterVer = rkey2.GetValue("Master")
                            End If

                            rkey2 = Registry.LocalMachine.OpenSubKey(path & "\" & sk).OpenSubKey("AppInfo")
                            If rkey2 IsNot Nothing Then
                                releaseVer = rkey2.GetValue("Release")
                            End If

                            sTitle.version = masterVer
                            sTitle.installPath = installPath
                            sTitle.extraInfo1 = releaseVer


                            alSoftware_64.Add(sTitle)
                        Catch ex As Exception
                        End Try

                    Next

                Catch ex As Exception
                End Try
            End If
            rKey.Close()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Tests for a file on disk rather than a registry key. The version cannot be known this way,
    ''' so it is fixed to "Unknown".
    ''' </summary>
    Private Sub getValuesVRPN(ByVal name As String, ByVal path As String)
        Try

            Dim sTitle As New softwareTitleStruct
            Try

                If IO.File.Exists(path) Then
                    sTitle.title = name
                    sTitle.installPath = path
                    sTitle.version = "Unknown"
                    alSoftware_64.Add(sTitle)
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Keeps every uninstall entry whose DisplayName contains "visual c++" together with "runtime"
    ''' or "redistributable", all compared in lower case. Each match is appended with a three-space
    ''' indent and a newline, so two matches A and B give "   A" &amp; vbNewLine &amp; "   B" &amp;
    ''' vbNewLine.
    ''' </summary>
    Public Function GetrunTimesInstalled2() As String

        Dim installedRunTimesString As String = ""

        Try
            Dim regPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"


            Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(regPath)

            If rKey IsNot Nothing Then

                Try
                    Dim sKeys As String() = rKey.GetSubKeyNames

                    For Each sk In sKeys

                        ' If a subkey cannot be opened, skKey is Nothing and GetValue throws. The
                        ' Catch then returns "", discarding any matches collected so far.
                        Dim skKey As RegistryKey = Registry.LocalMachine.OpenSubKey(regPath & "\" & sk)
                        Dim installString As String = skKey.GetValue("DisplayName")
                        skKey.Close()

                        If installString IsNot Nothing Then

                            If installString.ToLower.Contains("visual c++") And (installString.ToLower.Contains("runtime") Or installString.ToLower.Contains("redistributable")) Then


                                installedRunTimesString = installedRunTimesString & "   " & installString & vbNewLine
                            End If

                        End If

                    Next


                Catch ex As Exception
                    Return ""
                End Try
                rKey.Close()
            End If

        Catch ex As Exception
            Return ""
        End Try
        ' Returns "" when no entry matches or when the Uninstall key does not exist.
        Return installedRunTimesString
    End Function



End Class
