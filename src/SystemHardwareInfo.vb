''' <summary>
''' Collects hardware details from the local machine through WMI queries against the root\cimv2
''' namespace and keeps them in public ArrayLists for display code to read. The constructor fills
''' the BIOS, baseboard, memory, computer system and IP-enabled network configuration lists straight
''' away. LoadSystemInfo must be called separately; it appends per-device driver records to the
''' shared SysInfoConsoleMain.alHardware list. Each of those records also gets a Configuration
''' Manager error code from a second query keyed on its device ID. getCurrentSelectedItem later
''' turns a record's device class into a Win32 class name and passes the device ID to the
''' GetWin32Class instance for details, using bolCpu so processor details come back only once per
''' LoadSystemInfo call.
''' </summary>
Public Class SystemHardwareInfo

    ''' <summary>
    ''' Each of these lists is replaced by its loader with a new ArrayList, not appended to.
    ''' getBaseBoard, getComputerSystem and getNicConfiguration leave the earlier list in place if
    ''' their query throws, while getBios swaps in a one-line message.
    ''' </summary>
    Public alBios As New ArrayList
    Public alBaseBoard As New ArrayList
    ''' <summary>
    ''' Entries come in pairs, a label string and then a Long size in bytes, so readers must step
    ''' through it two at a time.
    ''' </summary>
    Public alMemory As New ArrayList
    Public alComputerSystem As New ArrayList
    ''' <summary>
    ''' Holds boxed networkConfigurationStruct values, one per IP-enabled adapter that was read
    ''' without an exception.
    ''' </summary>
    Public alNetworkConfiguration As New ArrayList
    
    Dim win32 As New GetWin32Class
    ''' <summary>
    ''' Set by getCurrentSelectedItem after the first processor lookup so that later processor
    ''' lookups return Nothing; LoadSystemInfo clears it again.
    ''' </summary>
    Public bolCpu As Boolean = False


    ''' <summary>
    ''' One driver record per device, boxed into SysInfoConsoleMain.alHardware; all fields come from
    ''' Win32_PnPSignedDriver except errorStatus, which comes from Win32_PnPEntity.
    ''' </summary>
    Private Structure devicePnpSignedDriverStruct
        Dim classGuid As String 'devices class GUID
        Dim deviceName As String 'device name
        Dim deviceId As String 'device ID
        Dim deviceClass As String 'device's class
        Dim manufacturer As String 'device manufacturer 
        Dim driverDate As String 'driver data
        Dim driverVersion As String 'driver version
        Dim isSigned As String 'is the driver signed
        Dim errorStatus As String 'error status
    End Structure
    ''' <summary>
    ''' The three address fields join multi-valued WMI arrays, each value followed by a space, so
    ''' two addresses a and b become "a b ".
    ''' </summary>
    Private Structure networkConfigurationStruct
        Dim description As String 'descrption
        Dim defaultIPGateway As String 'gateway
        Dim IPEnabled As Boolean 'ip enabled
        Dim IPAddress As String 'ip address
        Dim IPSubnet As String 'subnet address
        Dim DHCPServer As String 'dhcp address
    End Structure


    ''' <summary>
    ''' Creating an instance issues the queries for all five fixed-data lists at once; getMemory has
    ''' no exception handler, so an error there surfaces from New.
    ''' </summary>
    Public Sub New()
        getBios()
        getBaseBoard()
        getMemory()
        getComputerSystem()
        getNicConfiguration()
    End Sub
    ''' <summary>
    ''' Appends to SysInfoConsoleMain.alHardware without clearing it, so a second call adds every
    ''' device again. Each dot written is progress output for one category.
    ''' </summary>
    Public Sub LoadSystemInfo()
        Console.Write("Checking hardware:.")
        bolCpu = False
        Console.Write(".")
        ' Filters by DeviceClass name rather than by ClassGuid, so each record takes its ClassGuid
        ' from the WMI object instead.
        getHWItemsCytavio("cytaVioDevices")
        Console.Write(".")
        getHwItems(GetWin32Class.GUID_Monitor)
        Console.Write(".")
        getHwItems(GetWin32Class.GUID_Display)
        Console.Write(".")
        ' Adds only the first adapter in this class whose name contains "cytavio".
        getNicCytavio(GetWin32Class.GUID_NIC)
        Console.Write(".")
        getHwItems(GetWin32Class.GUID_USB)
        Console.Write(".")
        getHwItems(GetWin32Class.GUID_Processor)
        Console.WriteLine(".")
    End Sub
    'retrieve info for specific hardware based on guid
    Private Sub getHwItems(ByVal guid As String)
        Try
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            ' The GUID is embedded verbatim between double quotes in the WQL text, and classGuid
            ' on each record is copied from this argument rather than from the WMI object.
            Dim wmiObjectSet As Object = wmiService.ExecQuery("Select * from Win32_PnPSignedDriver WHERE ClassGuid=""" & guid & """")
            Dim wmiObject As Object
            Dim hwStruct As devicePnpSignedDriverStruct

            For Each wmiObject In wmiObjectSet
                ' The per-device Try skips a device whose properties fail to read and keeps the
                ' rest. The outer Try covers a failed connection or query, in which case nothing
                ' is added.
                Try
                    hwStruct = New devicePnpSignedDriverStruct
                    hwStruct.classGuid = guid
                    hwStruct.deviceName = wmiObject.DeviceName
                    hwStruct.deviceId = wmiObject.DeviceID
                    hwStruct.deviceClass = wmiObject.DeviceClass
                    hwStruct.manufacturer = wmiObject.Manufacturer
                    hwStruct.driverDate = wmiObject.DriverDate
                    hwStruct.driverVersion = wmiObject.DriverVersion
                    hwStruct.isSigned = wmiObject.IsSigned

                    ' Adds one extra WMI query per device.
                    hwStruct.errorStatus = getConfigManagerErrorCode(hwStruct.deviceId)
                    SysInfoConsoleMain.alHardware.Add(hwStruct)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    'retrieve info for specific hardware based on device Class
    Private Sub getHWItemsCytavio(ByVal deviceClass As String)
        Try
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            ' Same record-building as getHwItems, but the WQL filter compares DeviceClass text.
            Dim wmiObjectSet As Object = wmiService.ExecQuery("Select * from Win32_PnPSignedDriver WHERE DeviceClass=""" & deviceClass & """")
            Dim wmiObject As Object
            Dim hwStruct As devicePnpSignedDriverStruct

            For Each wmiObject In wmiObjectSet
                Try
                    hwStruct = New devicePnpSignedDriverStruct
                    hwStruct.classGuid = wmiObject.ClassGuid
                    hwStruct.deviceName = wmiObject.DeviceName
                    hwStruct.deviceId = wmiObject.DeviceID
                    hwStruct.deviceClass = wmiObject.DeviceClass
                    hwStruct.manufacturer = wmiObject.Manufacturer
                    hwStruct.driverDate = wmiObject.DriverDate
                    hwStruct.driverVersion = wmiObject.DriverVersion
                    hwStruct.isSigned = wmiObject.IsSigned

                    hwStruct.errorStatus = getConfigManagerErrorCode(hwStruct.deviceId)
                    SysInfoConsoleMain.alHardware.Add(hwStruct)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    'get config manager error code for device id
    Private Function getConfigManagerErrorCode(ByVal deviceID As String) As Object
        Try
            ' Backslashes in the device ID are doubled because WQL string literals treat backslash
            ' as an escape, e.g. PCI\VEN_1 becomes PCI\\VEN_1 inside the query.
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            ' Stays "" when no entity matches. When several match, the loop keeps the last one's
            ' code.
            Dim strErrorCode As String = ""

            'get info on specific device
            For Each wmiObject In wmiService.ExecQuery("Select * from Win32_PnPEntity where DeviceID =""" & Replace(deviceID, "\", "\\") & """")

                strErrorCode = wmiObject.ConfigManagerErrorCode

            Next
            Return strErrorCode
        Catch ex As Exception
            ' A failed connection or query yields Nothing rather than "", so errorStatus can hold
            ' either.
            Return Nothing
        End Try
    End Function
    Public Sub getNicCytavio(ByVal guid As String)
        Try
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            Dim wmiObjectSet As Object = wmiService.ExecQuery("Select * from Win32_PnPSignedDriver WHERE ClassGuid=""" & guid & """")
            Dim wmiObject As Object
            Dim hwStruct As devicePnpSignedDriverStruct
            For Each wmiObject In wmiObjectSet
                ' Lower-casing DeviceName makes the substring test ignore case. The test sits
                ' outside the inner Try, so an exception from it reaches the outer Try and ends
                ' the whole scan.
                If wmiObject.DeviceName.ToString.ToLower.Contains("cytavio") Then
                    Try

                        hwStruct = New devicePnpSignedDriverStruct
                        hwStruct.classGuid = guid
                        hwStruct.deviceName = wmiObject.DeviceName
                        hwStruct.deviceId = wmiObject.DeviceID
                        hwStruct.deviceClass = wmiObject.DeviceClass
                        hwStruct.manufacturer = wmiObject.Manufacturer
                        hwStruct.driverDate = wmiObject.DriverDate
                        hwStruct.driverVersion = wmiObject.DriverVersion
                        hwStruct.isSigned = wmiObject.IsSigned
                        'get error code
                        hwStruct.errorStatus = getConfigManagerErrorCode(hwStruct.deviceId)

                        SysInfoConsoleMain.alHardware.Add(hwStruct)
                        ' Exit For is inside the inner Try, so if building the record throws, the
                        ' loop moves on to the next adapter; only a successful Add stops it.
                        Exit For
                    Catch ex As Exception

                    End Try
                End If


            Next

        Catch ex As Exception

        End Try
    End Sub
    Public Sub getBios()
        Try
            Dim objWMIService As Object = GetObject("winmgmts:\\.\root\cimv2")
            Dim wmiObjectSet As Object = objWMIService.ExecQuery("Select * from Win32_Bios")
            Dim wmiObject As Object
            Dim biosInfo As New ArrayList
            Dim releaseDate As String

            For Each wmiObject In wmiObjectSet

                If wmiObject.Version <> Nothing Then
                    biosInfo.Add("Bios Version:" & wmiObject.SMBIOSBIOSVersion)
                Else
                    biosInfo.Add("Bios Version:Unknown")
                End If

                If wmiObject.Manufacturer <> Nothing Then
                    biosInfo.Add("Manufacturer:" & wmiObject.Manufacturer)
                Else
                    biosInfo.Add("Manufacturer:Unknown")
                End If
                releaseDate = wmiObject.ReleaseDate
                ' ReleaseDate is a WMI datetime string starting with yyyymmdd, so
                ' 20190315000000.000000+000 becomes ReleaseDate:2019-03-15. A value of eight
                ' characters or fewer gets an empty value after the colon.
                If wmiObject.ReleaseDate <> Nothing AndAlso releaseDate.Length > 8 Then
                    biosInfo.Add("ReleaseDate:" & releaseDate.Substring(0, 4) & "-" & releaseDate.Substring(4, 2) & "-" & releaseDate.Substring(6, 2))
                Else
                    biosInfo.Add("ReleaseDate:")

                End If
            Next
            ' Assigned only after every BIOS instance has been read; on an exception the catch
            ' replaces it with a single message line instead.
            alBios = biosInfo
        Catch ex As Exception
            alBios = New ArrayList
            alBios.Add("Unable to retrieve information")
        End Try

    End Sub

    Private Sub getMemory()
        Dim objWMIService As Object = GetObject("winmgmts:\\.\root\cimv2")
        Dim wmiObjectSet As Object = objWMIService.ExecQuery("Select * from Win32_PhysicalMemory")
        Dim wmiObject As Object
        Dim listing As New ArrayList
        Dim memorysize As Long = 0
        Dim bankLabel As String
        For Each wmiObject In wmiObjectSet
            ' Label and size are reset for each module, so a module with missing fields never
            ' carries over the previous module's values.
            bankLabel = ""
            memorysize = 0
            If wmiObject.BankLabel <> Nothing Then
                bankLabel = wmiObject.BankLabel & "  "
            End If
            If Not IsDBNull(wmiObject.Capacity) Then
                If IsNumeric(wmiObject.Capacity) Then
                    memorysize = wmiObject.Capacity
                End If

                ' Capacity is in bytes, so dividing by 1024 twice gives megabytes, e.g. 8589934592
                ' gives 8192MB. VB's / is floating-point division, so sizes that are not whole
                ' megabytes print with decimals.
                bankLabel += (wmiObject.Capacity / 1024) / 1024 & "MB  "
            End If
            If IsDBNull(wmiObject.Speed) = False AndAlso wmiObject.Speed <> Nothing Then
                ' For example, a Speed of 1600 appends "Speed:1600 PC3-12800  " via
                ' getMemorySpeedInfo.
                bankLabel += "Speed:" & wmiObject.Speed & getMemorySpeedInfo(wmiObject.Speed) & "  "
            End If

            If IsDBNull(wmiObject.Manufacturer) = False AndAlso wmiObject.Manufacturer <> Nothing Then
                bankLabel += "Manufacturer:" & wmiObject.Manufacturer & "  "
            End If
            If IsDBNull(wmiObject.PartNumber) = False AndAlso wmiObject.PartNumber <> Nothing Then
                bankLabel += "Part #:" & wmiObject.PartNumber
            End If

            listing.Add(bankLabel)
            listing.Add(memorysize)

        Next
        alMemory = listing
    End Sub

    ''' <summary>
    ''' Compares the speed as exact text and returns the matching PC3 module name with a leading
    ''' space so it can be appended directly. 1066 and 1067 share one name, as do 1866 and 1867, and
    ''' any other value gives "".
    ''' </summary>
    Private Function getMemorySpeedInfo(ByVal str As String) As String
        If String.Compare(str, "1066") = 0 Or String.Compare(str, "1067") = 0 Then
            Return " PC3-8500"
        ElseIf String.Compare(str, "1333") = 0 Then
            Return " PC3-10600"
        ElseIf String.Compare(str, "1600") = 0 Then
            Return " PC3-12800"
        ElseIf String.Compare(str, "1866") = 0 Or String.Compare(str, "1867") = 0 Then
            Return " PC3-14900"
        ElseIf String.Compare(str, "2133") = 0 Then
            Return " PC3-17000"
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' For each baseboard instance it adds four label lines in a fixed order (code, revision,
    ''' manufacturer, serial), leaving the value after the colon empty when WMI returns null.
    ''' </summary>
    Private Sub getBaseBoard()
        Try
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            Dim wmiObjectSet As Object = wmiService.ExecQuery("Select * from Win32_BaseBoard")
            Dim wmiObject As Object
            Dim strInfo As New ArrayList
            For Each wmiObject In wmiObjectSet
                If Not IsDBNull(wmiObject.Product) Then
                    strInfo.Add("MB Code:" & wmiObject.Product)
                Else
                    strInfo.Add("MB Code:")
                End If
                If Not IsDBNull(wmiObject.Version) Then
                    strInfo.Add("Revision:" & wmiObject.Version)
                Else
                    strInfo.Add("Revision:")
                End If
                If Not IsDBNull(wmiObject.Manufacturer) Then
                    strInfo.Add("Manufacturer:" & wmiObject.Manufacturer)
                Else
                    strInfo.Add("Manufacturer:")
                End If
                If Not IsDBNull(wmiObject.SerialNumber) Then
                    strInfo.Add("SerialNumber:" & wmiObject.SerialNumber)
                Else
                    strInfo.Add("SerialNumber:")
                End If
            Next

            alBaseBoard = strInfo
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a manufacturer line and then a model line per instance, with the same null handling as
    ''' getBaseBoard.
    ''' </summary>
    Public Sub getComputerSystem()
        Try
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            Dim wmiObjectSet As Object = wmiService.ExecQuery("Select * from Win32_ComputerSystem")
            Dim wmiObject As Object
            Dim strInfo As New ArrayList
            For Each wmiObject In wmiObjectSet
                If Not IsDBNull(wmiObject.Manufacturer) Then
                    strInfo.Add("Manufacturer:" & wmiObject.Manufacturer)
                Else
                    strInfo.Add("Manufacturer:")
                End If
                If Not IsDBNull(wmiObject.Model) Then
                    strInfo.Add("Model:" & wmiObject.Model)
                Else
                    strInfo.Add("Model:")
                End If

            Next

            alComputerSystem = strInfo
        Catch ex As Exception

        End Try

    End Sub
    Public Sub getNicConfiguration()
        Try
            Dim wmiService As Object = GetObject("winmgmts:\\.\root\cimv2")
            Dim wmiObjectSet As Object = wmiService.ExecQuery("Select * from Win32_NetworkAdapterConfiguration WHERE IPEnabled = true")
            Dim wmiObject As Object
            Dim strInfo As New ArrayList
            ' One struct variable is reused for every adapter. Adding it to an ArrayList boxes a
            ' copy, so each entry keeps the values it had at that moment.
            Dim nicInfo As New networkConfigurationStruct
            For Each wmiObject In wmiObjectSet
                ' A null IPAddress or IPSubnet makes its For Each throw, and this Try then drops
                ' only that adapter. The gateway is the only array checked for null first.
                Try


                    nicInfo.description = wmiObject.description
                    ' The WHERE clause selects only adapters with IPEnabled true, so this field is
                    ' True on every entry.
                    nicInfo.IPEnabled = wmiObject.IPEnabled

                    Dim str As String = ""
                    If IsDBNull(wmiObject.DefaultIPGateway) = False Then
                        For Each oneip In wmiObject.DefaultIPGateway
                            str += oneip.ToString & " "
                        Next
                    End If

                    nicInfo.defaultIPGateway = str

                    str = ""
                    For Each oneip In wmiObject.IPAddress
                        str += oneip.ToString & " "
                    Next
                    nicInfo.IPAddress = str
                    str = ""
                    For Each oneip In wmiObject.IPSubnet
                        str += oneip.ToString & " "
                    Next
                    nicInfo.IPSubnet = str

                    ' A static address has no DHCP server, which WMI reports as null.
                    nicInfo.DHCPServer = If(IsDBNull(wmiObject.DHCPServer), "", wmiObject.DHCPServer)
                    strInfo.Add(nicInfo)

                Catch ex As Exception
                End Try
            Next

            alNetworkConfiguration = strInfo
        Catch ex As Exception

        End Try

    End Sub

    'retrieve info for the selected device based on its id and class
    Public Function getCurrentSelectedItem(ByVal strDeviceId As String, ByVal strDeviceClass As String) As ArrayList
        ' Translates the WMI DeviceClass text first. ComputerSystem, Media and USBController have
        ' no branch below, so, like Unknown, they reach the final Return Nothing.
        Dim strClass As String = determineWin32Class(strDeviceClass)
        If String.Compare(strClass, "Unknown", True) = 0 Then
            Return Nothing
        ElseIf String.Compare(strClass, "VideoController", True) = 0 Then
            Return win32.getWin32_VideoController(strDeviceId)
        ElseIf String.Compare(strClass, "Processor", True) = 0 Then
            ' Only the first processor lookup after LoadSystemInfo returns details; later ones
            ' fall through to Return Nothing until bolCpu is cleared.
            If bolCpu = False Then
                bolCpu = True
                Return win32.getWin32_Processor(strDeviceId)
            End If

        ElseIf String.Compare(strClass, "DesktopMonitor", True) = 0 Then
            Return win32.getWin32_DesktopMonitor(strDeviceId)
        ElseIf String.Compare(strClass, "cytaVioDevices", True) = 0 Then
            Return win32.getWin32_cytaVio(strDeviceId)

        ElseIf String.Compare(strClass, "cytaVio", True) = 0 Then
            Return win32.getWin32_cytaVio(strDeviceId)

        ElseIf String.Compare(strClass, "NetworkAdapter", True) = 0 Then
            Return win32.getWin32_NetworkAdapter(strDeviceId)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares case-insensitively against the device class names, and three different class names
    ''' map to "cytaVio". Unmatched names return "Unknown".
    ''' </summary>
    Private Function determineWin32Class(ByVal strDeviceClass As String) As String
        ' The returned names match the suffixes of the GetWin32Class methods called by
        ' getCurrentSelectedItem, e.g. DISPLAY gives VideoController for getWin32_VideoController.
        If String.Compare(strDeviceClass, "COMPUTER", True) = 0 Then
            Return "ComputerSystem"
        ElseIf String.Compare(strDeviceClass, "DISPLAY", True) = 0 Then
            Return "VideoController"
        ElseIf String.Compare(strDeviceClass, "MONITOR", True) = 0 Then
            Return "DesktopMonitor"
        ElseIf String.Compare(strDeviceClass, "NET", True) = 0 Then
            Return "NetworkAdapter"
        ElseIf String.Compare(strDeviceClass, "PROCESSOR", True) = 0 Then
            Return "Processor"
        ElseIf String.Compare(strDeviceClass, "MEDIA", True) = 0 Then
            Return "Media"
        ElseIf String.Compare(strDeviceClass, "USB", True) = 0 Then
            Return "USBController"
        ElseIf String.Compare(strDeviceClass, "ZSPACEDEVICES", True) = 0 Or String.Compare(strDeviceClass, "VELVIBEXDEVICES", True) = 0 Or String.Compare(strDeviceClass, "CYTAVIODEVICES", True) = 0 Then
            Return "cytaVio"

        End If
        Return "Unknown"
    End Function

End Class
