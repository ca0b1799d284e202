''' <summary>
''' Builds short descriptive records for hardware devices by querying WMI in the root\cimv2 and
''' root\wmi namespaces and, for video controllers, the registry's display class key. Each public
''' getter takes a Plug and Play device ID and runs one WQL query, which is filtered by that ID
''' except for processors. It turns each returned object into a deviceGenericStruct: field0 names
''' the device kind and the other fields hold labelled text such as "Manufacturer:...". The records
''' come back in an ArrayList, which is empty when nothing matches. Members are read late-bound
''' through Object variables, so property names are only checked at run time. The two private
''' converters turn arrays of numeric codes into text.
''' </summary>
Public Class GetWin32Class
    'Gets a hardware info.
    Private Structure deviceGenericStruct
        ''' <summary>
        ''' The eight slots are positional, and which slot holds which label differs per getter;
        ''' slots a getter does not set stay Nothing. Because this is a value type, each
        ''' ArrayList.Add stores a boxed copy, so one variable can be refilled and added again
        ''' without altering earlier entries.
        ''' </summary>
        Dim field0, field1, field2, field3, field4, field5, field6, field7 As String
    End Structure
    ''' <summary>
    ''' These are device setup class GUIDs.
    ''' </summary>
    Public Const GUID_Display As String = "{4D36E968-E325-11CE-BFC1-08002BE10318}"
    Public Const GUID_MEDIA As String = "{4D36E96C-E325-11CE-BFC1-08002BE10318}"
    Public Const GUID_Monitor As String = "{4D36E96E-E325-11CE-BFC1-08002BE10318}"
    Public Const GUID_NIC As String = "{4D36E972-E325-11CE-BFC1-08002BE10318}"
    Public Const GUID_Ports As String = "{4D36E978-E325-11CE-BFC1-08002BE10318}"
    Public Const GUID_Processor As String = "{50127DC3-0F36-415E-A6CC-4CB3BE910B65}"
    Public Const GUID_System As String = "{4d36e97d-e325-11ce-bfc1-08002be10318}"
    Public Const GUID_StorageVolume As String = "{71a27cdd-812a-11d0-bec7-08002be2092f}"
    Public Const GUID_USB As String = "{36FC9E60-C465-11CF-8056-444553540000}"
    Public Const GUID_1394 As String = "{7ebefbc0-3200-11d2-b4c2-00a0c9697d07}"
    Public Const GUID_Multfunction As String = "{4d36e971-e325-11ce-bfc1-08002be10318}"
    Public Const GUID_Multmedia As String = "{4d36e96c-e325-11ce-bfc1-08002be10318}"
    Public Const GUID_cytaVio As String = "{0db5abe4-bedf-4222-9f87-662f2336cc3a}"


    Public Function getWin32_DesktopMonitor(ByVal strDeviceID As String) As ArrayList
        'This function gets the desktop monitor info. However, if a zStation display is connected, fill it in its location/position.
        Dim devInfo_struct As deviceGenericStruct
        Dim oColl, oItem, itemCollection, item As Object
        Dim returnDevices As New ArrayList

        ' Both sides are lowered, so these four ID fragments select the WmiMonitorId path
        ' case-insensitively; any other ID goes to Win32_DesktopMonitor.
        If (strDeviceID.ToLower().Contains("ifz0002") Or strDeviceID.ToLower().Contains("mst0001") Or strDeviceID.ToLower().Contains("mst0000") Or strDeviceID.ToLower().Contains("mst0101")) Then
            ' in case of the cytaVio display family; display production info and not EDID (Sharp displays send cytaVio Technologies vendor/device info not Sharp's
            devInfo_struct = New deviceGenericStruct()
            oColl = GetObject("winmgmts:\\.\root\wmi").execQuery("Select * from WmiMonitorId")

            For Each oItem In oColl
                ' A substring match on the lowered instance name links each WmiMonitorId instance
                ' to the requested device.
                If oItem.instanceName.ToString().ToLower.Contains(strDeviceID.ToLower) Then
                    devInfo_struct.field0 = "zStation Display"
                    devInfo_struct.field1 = "Mfg:" & oItem.WeekOfManufacture & "-" & oItem.YearOfManufacture
                    ' SerialNumberId is passed as an array of character codes; a Nothing array or
                    ' an unconvertible code yields "unknown".
                    devInfo_struct.field2 = "Serial Number:" + serialNumberConverter(oItem.SerialNumberId)
                    returnDevices.Add(devInfo_struct)
                End If
            Next
        Else
            ' for other desktop monitors; grab them through win32_desktopmonitor class.
            itemCollection = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("Select * from Win32_DesktopMonitor WHERE PNPDeviceID=""" + strDeviceID.Replace("\", "\\").Replace("""", "\""") + """")
            For Each item In itemCollection
                devInfo_struct = New deviceGenericStruct()
                devInfo_struct.field0 = "Desktop Monitor"
                devInfo_struct.field1 = item.Name
                devInfo_struct.field2 = "Manufacturer:" & item.MonitorManufacturer
                ' Only this getter records the requested ID itself in a field.
                devInfo_struct.field3 = "DeviceID:" + strDeviceID
                returnDevices.Add(devInfo_struct)
            Next
        End If
        Return returnDevices
    End Function

    Public Function getWin32_NetworkAdapter(ByVal strDeviceId As String) As ArrayList
        'This function gets the nic properties.
        Dim item, itemCollection As Object
        Dim returnDevices = New ArrayList
        ' The ID is placed inside a double-quoted WQL literal, where backslash is an escape, so
        ' each backslash is doubled before quotes are escaped; PCI\VEN_X becomes PCI\\VEN_X. The
        ' other filtered queries use the same escaping.
        itemCollection = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("Select * from Win32_NetworkAdapter WHERE PNPDeviceID=""" + strDeviceId.Replace("\", "\\").Replace("""", "\""") + """")

        Dim devInfo_struct As deviceGenericStruct

        For Each item In itemCollection
            devInfo_struct = New deviceGenericStruct()
            devInfo_struct.field0 = "Network"
            devInfo_struct.field1 = item.Name
            devInfo_struct.field4 = "Manufacturer:" & item.Manufacturer
            devInfo_struct.field5 = "Connection Type:" & item.NetConnectionID
            ' ConfigManagerErrorCode is numeric, so Status shows the raw code.
            devInfo_struct.field2 = "Status:" & item.ConfigManagerErrorCode
            returnDevices.add(devInfo_struct)
        Next

        Return returnDevices

    End Function

    Public Function getWin32_Processor(ByVal strDeviceID As String) As ArrayList
        Dim item, itemCollection As Object
        Dim returnDevices = New ArrayList
        ' There is no WHERE clause and strDeviceID is never read, so one record is returned per
        ' processor WMI reports, whatever ID is passed.
        itemCollection = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("Select * from Win32_Processor")

        Dim devInfo_struct As deviceGenericStruct

        For Each item In itemCollection
            devInfo_struct = New deviceGenericStruct()
            devInfo_struct.field0 = "CPU"
            devInfo_struct.field1 = item.Name
            devInfo_struct.field2 = "Clock Speed:" & item.MaxClockSpeed
            devInfo_struct.field3 = "Manufacturer:" & item.Manufacturer
            devInfo_struct.field4 = "Cores:" & item.NumberOfCores
            returnDevices.add(devInfo_struct)
        Next

        Return returnDevices

    End Function

    Public Function getWin32_VideoController(ByVal strDeviceID As String) As ArrayList
        Dim itemCollection, item As Object
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim returnDevices = New ArrayList

        'Replace root device id to return data.
        itemCollection = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("Select * from Win32_VideoController WHERE PNPDeviceID=""" + strDeviceID.Replace("\", "\\").Replace("""", "\""") + """")

        Dim devInfo_struct As deviceGenericStruct

        For Each item In itemCollection
            devInfo_struct = New deviceGenericStruct()
            devInfo_struct.field0 = "Video"
            devInfo_struct.field1 = item.Name
            devInfo_struct.field2 = item.DeviceId

            ' The first eight characters of DriverDate are taken as year, month and day and
            ' rewritten as yyyy-mm-dd. A missing or shorter value sets field2 to Nothing,
            ' replacing the DeviceId written just before.
            If item.DriverDate IsNot Nothing AndAlso item.DriverDate.Length > 7 Then
                devInfo_struct.field2 = "Driver Date:" & item.DriverDate.Substring(0, 4) & "-" & item.DriverDate.Substring(4, 2) & "-" & item.DriverDate.Substring(6, 2)
            Else
                devInfo_struct.field2 = Nothing
            End If

            devInfo_struct.field3 = "Driver Version:" & item.DriverVersion

            ' A null or zero AdapterRAM leaves field4 unset. The byte count is divided by 1024
            ' twice as a Double, so 268435456 gives "Ram:256 MB", and a value that is not a whole
            ' number of MiB shows decimals.
            If IsDBNull(item.AdapterRAM) = False AndAlso item.AdapterRAM <> Nothing Then
                devInfo_struct.field4 = "Ram:" + CStr(((Math.Abs(Convert.ToInt64(item.AdapterRAM))) / 1024 / 1024)) + " MB"
            End If

            'Get vbios version
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\" & GUID_Display & "\")
            Dim i As Integer
            Dim key As Microsoft.Win32.RegistryKey
            Dim obj As Object
            Dim biosString As String
            Dim matchingDeviceId As String

            ' Each subkey of the display class key is checked in order. The first one whose
            ' MatchingDeviceID occurs inside the requested ID and that also has a BiosString value
            ' supplies field5.
            If Not regKey Is Nothing Then
                ' Subkeys without MatchingDeviceID make matchingDeviceId Nothing, so ToLower throws.
                ' The empty Catch skips that subkey and the loop carries on.
                For i = 0 To regKey.SubKeyCount - 1
                    Try
                        key = regKey.OpenSubKey(regKey.GetSubKeyNames(i) + "\")
                        matchingDeviceId = key.GetValue("MatchingDeviceID")

                        ' This is a containment test, not equality, so a shorter stored ID can
                        ' match a longer requested instance ID.
                        If strDeviceID.ToLower().Contains(matchingDeviceId.ToLower()) Then
                            obj = key.GetValue("HardwareInformation.BiosString")
                            ' When a matching subkey lacks BiosString, the loop keeps looking at
                            ' later subkeys.
                            If Not obj Is Nothing Then
                                'convert vbios info from bytes to text
                                biosString = byteConverter(obj)
                                ' A value that cannot be passed as Byte() fails the call, and the
                                ' Catch moves on to the next subkey.
                                If Not biosString = Nothing Then
                                    devInfo_struct.field5 = "vBios:" + biosString
                                Else
                                    devInfo_struct.field5 = Nothing
                                End If
                                ' Exit For inside Try still runs Finally, so the matched subkey is
                                ' closed.
                                Exit For
                            End If
                        End If
                    Catch ex As Exception

                    Finally
                        If key IsNot Nothing Then key.Close()
                    End Try
                Next
                ' The class key is reopened for every item in itemCollection, so it is closed once
                ' per controller.
                regKey.Close()
            Else
                devInfo_struct.field5 = Nothing
            End If

            returnDevices.add(devInfo_struct)
        Next

        Return returnDevices

    End Function

    Public Function getWin32_cytaVio(ByVal strDeviceId As String) As ArrayList
        'This function gets the cytaVio physical display device.
        Dim oColl, item As Object
        Dim devInfo_struct As deviceGenericStruct

        Dim returnDevices As New ArrayList

        ' Win32_PNPSignedDriver is filtered on DeviceID rather than PNPDeviceID.
        oColl = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("Select * from Win32_PNPSignedDriver WHERE DeviceID=""" + strDeviceId.Replace("\", "\\").Replace("""", "\""") + """")

        Dim splitArr() As String

        For Each item In oColl
            devInfo_struct = New deviceGenericStruct()
            devInfo_struct.field0 = "cytaVio"
            devInfo_struct.field1 = item.DeviceName
            devInfo_struct.field2 = "Driver Version:" & item.DriverVersion
            devInfo_struct.field3 = item.DriverDate

            'Make nicer date
            If Not devInfo_struct.field3 = Nothing AndAlso devInfo_struct.field3.Length > 8 Then
                ' This path needs more than eight characters, whereas the video getter accepts
                ' eight. Otherwise the raw value, possibly empty, is kept after the label.
                splitArr = {"Driver Date:", devInfo_struct.field3.Substring(0, 4), "-", devInfo_struct.field3.Substring(4, 2), "-", devInfo_struct.field3.Substring(6, 2)}
                devInfo_struct.field3 = String.Concat(splitArr)
            Else
                devInfo_struct.field3 = "Driver Date:" + devInfo_struct.field3
            End If

            devInfo_struct.field4 = "Manufacturer:" & item.Manufacturer
            returnDevices.Add(devInfo_struct)
        Next

        Return returnDevices

    End Function

    'Converts bytes to text
    Private Function byteConverter(ByVal bytes As Byte()) As String
        ' Reads every other byte starting at index 0, treating the data as two-byte characters
        ' whose first byte holds the code; {65,0,66,0} yields "AB". An odd length still reads the
        ' final byte, and an empty array gives "".
        Dim ret As String = ""
        Dim i As Integer

        For i = 0 To bytes.Length - 1 Step 2
            ret += Convert.ToChar(bytes(i))
        Next

        Return ret
    End Function

    Private Function serialNumberConverter(ByVal codes As Object()) As String
        ' Each element is converted to a Char by its numeric value and appended, so {65,66} gives
        ' "AB" and zero codes stay in the text as characters. A Nothing array, or any element
        ' Convert.ToChar rejects, makes the whole result "unknown".
        Dim ret As String = ""
        Dim i As Integer
        Try
            For i = 0 To codes.Length - 1
                ret += Convert.ToChar(codes(i))
            Next
            Return ret
        Catch ex As Exception
            Return "unknown"
        End Try
    End Function

End Class
