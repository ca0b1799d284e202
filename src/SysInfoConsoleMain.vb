' Collects a system hardware and software profile into a log file. It appends firmware versions
' read from a companion console tool, and can zip a fixed log folder. Main must run elevated: an
' unelevated start offers to relaunch itself through the runas verb and does nothing else. When
' elevated, it sets the current directory, creates the hardware object and one of two software
' objects, then calls GatherAndDisplayInfo, ExportToFile and ReadFirmwareVersions in that order
' before the zip prompt. The module-level info fields are state shared between Main and
' GatherAndDisplayInfo, which must pick the same software object by the same folder test.
#Region "Imports"
Imports System.IO
Imports System.Reflection

#End Region

Module SysInfoConsoleMain
    Public hardwareInfo As SystemHardwareInfo
    ''' <summary>
    ''' Both software fields share one type; only one is created per run, chosen by whether the
    ''' 32-bit Program Files folder exists, and the other stays Nothing.
    ''' </summary>
    Public softwareInfo_x64 As SystemSoftwareInfo64
    Public softwareInfo_x86 As SystemSoftwareInfo64
    Public alHardware As New ArrayList
    Public alSoftware_64 As New ArrayList
    Public alSoftware_32 As New ArrayList
    ''' <summary>
    ''' Relative name, resolved against the current directory that Main sets to the program's
    ''' folder; ReadFirmwareVersions appends to it and showLogFiles opens it.
    ''' </summary>
    Friend logFileName As String = "SystemProfile.txt"
    Public Sub Main()
        ' Main Function to get system info

        'check the user's rights and make sure they are admin
        Dim argArray As String() = Environment.GetCommandLineArgs
        ' Cancel leaves Main without gathering anything; OK relaunches elevated, and this instance
        ' waits in SelfElevateModule.
        If Not UacHelper.IsProcessElevated Then
            Dim result As MsgBoxResult = MsgBox("You must run this application as an administrator. An attempt will be made to run as an admin. Otherwise please run the file by right clicking and selecting ""Run as Admin"".", MsgBoxStyle.OkCancel, "cytaVio System Profiler")
            Console.WriteLine("You must run this application as an administrator. An attempt will be made to run as an admin. Otherwise please run the file by right clicking and selecting ""Run as Admin"".")
            If result = MsgBoxResult.Ok Then
                'attempt to run as an administrator.
                SelfElevateModule(argArray)
            End If
        Else
            'get the current directory
            ' Element 0 of the command line is the executable path. Making its folder the
            ' current directory lets the relative logFileName and ZSTrackingConsole.exe
            ' resolve beside the program.
            Dim programFile As FileInfo = New FileInfo(argArray(0))
            System.IO.Directory.SetCurrentDirectory(programFile.DirectoryName)

            'creates object(s)
            hardwareInfo = New SystemHardwareInfo()
            ' The same test is repeated in GatherAndDisplayInfo, which calls the object created
            ' here; if the two checks disagreed, it would call a field that is still Nothing.
            If System.IO.Directory.Exists("C:\Program Files (x86)") Then
                softwareInfo_x64 = New SystemSoftwareInfo64()
            Else
                softwareInfo_x86 = New SystemSoftwareInfo64()
            End If
            ' Get the system info and display it
            GatherAndDisplayInfo()
            ' ReadFirmwareVersions opens the log in append mode, so its text lands after whatever
            ' is already in the file.
            ExportToFile()
            ReadFirmwareVersions()
            Console.WriteLine()
            Console.WriteLine(logFileName + " file created")
            Console.Write("Do you want cytaVio log files zipped? (y/n)")


            ' ReadLine returns Nothing when input is closed; ToLower then throws, and the outer
            ' Catch prints its message and skips showLogFiles.
            Dim answer As String = Console.ReadLine
            Dim filename As String

            Dim cytaVioLogDir As String = "C:\cytaVio\Logs\IZAtlas\"

            filename = cytaVioLogDir + "cytaVioSystemLogs"

            Dim zipFolder As String = "cytaVioZippedLogFiles"
            Dim newzip As New zipFile


            Try
                ' Only y or yes, in any letter case, starts zipping; any other answer goes
                ' straight to opening the log file.
                If answer.ToLower = "y" Or answer.ToLower = "yes" Then

                    ' Removes any file left at the target path before prepareToZipFiles is called
                    ' with that path.
                    If System.IO.File.Exists(filename) Then System.IO.File.Delete(filename)


                    Console.WriteLine("Collecting cytaVio log files")

                    Try
                        Console.WriteLine("Collecting cytaVio log files")
                        newzip.prepareToZipFiles(filename, cytaVioLogDir, zipFolder)
                        Console.WriteLine()
                        showZipDir(cytaVioLogDir)
                    Catch ex As Exception
                        ' A zip failure is reported but does not stop showLogFiles below.
                        Console.WriteLine("Zip file could not be created. Please manually zip files")
                    End Try

                End If
                showLogFiles()
                Console.WriteLine("Press enter to exit")
                Console.ReadLine()
            Catch exx As Exception
                Console.WriteLine("Log file creation error. Please manually zip files")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The runas verb only works with UseShellExecute set to True. WaitForExit keeps this
    ''' unelevated instance open until the elevated copy closes. A declined prompt makes Start
    ''' throw, and this instance then ends.
    ''' </summary>
    Private Sub SelfElevateModule(argArray() As String)
        Dim myProcess As New Process
        With myProcess
            .EnableRaisingEvents = True
            .StartInfo = New ProcessStartInfo _
            (Assembly.GetEntryAssembly.Location, _
             Join(argArray))

            .StartInfo.Verb = "runas"
            .StartInfo.UseShellExecute = True
            Try
                .Start()
                .WaitForExit()
            Catch ex As ComponentModel.Win32Exception
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Any error from opening Explorer is swallowed so the run continues.
    ''' </summary>
    Private Sub showZipDir(ByVal folderToZip As String)
        ' Displays zip folder

        Try
            Dim showproc As New Process
            showproc.StartInfo.FileName = "Explorer"
            If System.IO.Directory.Exists(folderToZip) Then
                ' Quoted, with a closing backslash doubled so that it does not escape the quote.
                showproc.StartInfo.Arguments = """" & folderToZip & If(folderToZip.EndsWith("\"), "\", "") & """"
                showproc.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub GatherAndDisplayInfo()

        hardwareInfo.LoadSystemInfo()
        If System.IO.Directory.Exists("C:\Program Files (x86)") Then

            softwareInfo_x64.LoadSystemInfo64()

        Else
            ' Only one of the two software loaders runs; the 32-bit branch calls LoadSystemInfo32
            ' on an object of the same type.
            softwareInfo_x86.LoadSystemInfo32()
        End If

    End Sub

    Private Sub ExportToFile()

        Dim report As New DisplayForm_C
        report.displayStuff()

    End Sub

    ''' <summary>
    ''' Lowercases in place, so the caller's own array is changed.
    ''' </summary>
    Private Sub checkCommandArguments_C(ByVal arr() As String)
        For i As Integer = 0 To arr.Length - 1
            arr(i) = arr(i).ToLower

        Next
    End Sub

    Private Sub showLogFiles()
        ' Displays log files
        Try
            Dim showproc As New Process
            showproc.StartInfo.FileName = "Explorer"
            ' Resolved against the current directory, so the path is the program's folder plus the
            ' log name.
            Dim info As New IO.FileInfo(logFileName)
            If System.IO.File.Exists(info.FullName) Then
                showproc.StartInfo.Arguments = info.FullName
                showproc.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Always returns True; every failure is either written to the log or swallowed.
    ''' </summary>
    Private Function ReadFirmwareVersions() As Boolean
        ' Runs tracking console and fetches firmware versions from it into the log file

        Dim trackingConsolePath As String = "ZSTrackingConsole.exe"


        Try

            Dim myprog As New Process
            ' Append mode keeps the report already in the log. If opening it throws, the outer
            ' Catch ends the function with nothing written.
            Dim writer As New StreamWriter(logFileName, True)
            myprog.StartInfo.FileName = trackingConsolePath

            Try
                myprog.StartInfo.RedirectStandardOutput = True
                myprog.StartInfo.UseShellExecute = False
                myprog.StartInfo.Arguments = "r"
                ' A missing executable makes Start throw, which lands in the inner Catch and logs
                ' the not-found message instead.
                myprog.Start()
                ' Waits at most 5000 ms. Output is read only if the process has exited by then;
                ' otherwise commandoutput stays empty, yet the heading and warning are still
                ' written.
                myprog.WaitForExit(5000)
                Dim myStreamReader As StreamReader = myprog.StandardOutput()

                Dim commandoutput As String = ""

                If myprog.HasExited Then
                    commandoutput = myStreamReader.ReadToEnd()
                End If

                writer.WriteLine()
                Console.WriteLine()
                writer.WriteLine("Firmware versions gathered from cytaVio:")
                Console.WriteLine("Firmware versions gathered from cytaVio:")
                writer.WriteLine(commandoutput)
                Console.WriteLine(commandoutput)

                writer.WriteLine("Warning: On early versions of cytaVio server, the firmware versions could be cached therefore it would be the firmwares of the last connected cytaVio to the PC")
                Console.WriteLine("Warning: On early versions of cytaVio server, the firmware versions could be cached therefore it would be the firmwares of the last connected cytaVio to the PC")

                myStreamReader.Close()
            Catch ex As Exception
                writer.WriteLine()
                Console.WriteLine()
                writer.WriteLine("cytaVio System Software could not be found")
                Console.WriteLine("cytaVio System Software could not be found")

            End Try
            writer.Close()

        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function getPathInfo(ByVal path As String) As String
        ' Returns the path
        Dim returnPath As String = ""
        ' Example: C:\work\svn_build\bin\app.exe gives subName app.exe. The loop adds C:\ and
        ' work\ to returnPath and stops at svn_build because it contains both svn and build
        ' (case-sensitive). It checks returnPath plus a backslash plus app.exe, and if that is
        ' absent it searches under C:\work\.
        Dim pathArr() As String = Split(path, "\")

        Dim subName As String = ""
        Dim foundFile As String = ""

        Try
            subName = pathArr(pathArr.Length - 1)
            For Each element As String In pathArr
                ' A segment also stops the loop if its text equals the last segment, even when it
                ' appears earlier in the path.
                If ((element.IndexOf("svn") <> -1) And (element.IndexOf("build") <> -1)) Or element = pathArr(pathArr.Length - 1) Then
                    If File.Exists(returnPath + "\" + subName) Then
                        Return returnPath + "\" + subName

                    End If
                    Exit For
                Else
                    returnPath = returnPath + element + "\"
                End If
            Next

            foundFile = getPathRecursive(returnPath, subName)
        Catch ex As Exception

        End Try

        ' Empty string when nothing is found or when any step throws.
        Return foundFile

    End Function

    Private Function getPathRecursive(ByVal startDir As String, ByVal filename As String) As String
        ' inspired by the solution given here: http://stackoverflow.com/a/356043
        Dim foundFiles As List(Of String) = New List(Of String)
        Dim foldersToSearch As Stack(Of String) = New Stack(Of String)
        ' Depth-first walk using an explicit stack instead of recursion; the start folder is
        ' searched before any subfolder.
        foldersToSearch.Push(startDir)

        While foldersToSearch.Count > 0
            Dim currentDir As String = foldersToSearch.Pop()
            Try
                ' filename acts as a search pattern, so wildcards match too. A folder that cannot
                ' be read is skipped by the empty Catch, and the walk goes on.
                foundFiles.AddRange(Directory.GetFiles(currentDir, filename))

                For Each folder In Directory.GetDirectories(currentDir)
                    foldersToSearch.Push(folder)
                Next
            Catch ex As Exception
            End Try
        End While
        If foundFiles.Count > 0 Then
            ' All matches are collected, but only the first one found in the walk is returned.
            Return foundFiles.Item(0)

        End If
        Return ""

    End Function
End Module
