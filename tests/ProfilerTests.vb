Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' Starts evneZa.exe as the README does, in a program folder of its own, with its own machine
''' description for the WMI stand-in, registry folder, firmware file and log folder, answers its
''' prompts, and reads what it printed and SystemProfile.txt.
''' </summary>
Public Class ProfilerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit runs each test on a new instance of this class, so each test gets its own folder named
    ''' after a fresh GUID in the 32-digit "N" form. Dispose removes that folder with everything the
    ''' program wrote there.
    ''' </summary>
    Private ReadOnly programFolder As String = Path.Combine(Path.GetTempPath(), "evneZa-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This climbs four levels from the test binaries' folder. RunProfiler puts this folder first
    ''' on PATH, and the environment test checks that the report's path line starts with it.
    ''' </summary>
    Private ReadOnly stubsFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    ''' <summary>
    ''' With '/' as the path separator, "C:\cytaVio\Logs\IZAtlas\" is not rooted, so Path.Combine
    ''' appends it as one name with its backslashes kept, and the log folder lies inside
    ''' programFolder.
    ''' </summary>
    Private ReadOnly logFolder As String = Path.Combine(programFolder, "C:\cytaVio\Logs\IZAtlas\")

    ' The devices that the hardware report rests on; single quotes stand for JSON's double quotes.
    Private Const Devices As String = "
      {'ClassGuid': '{0db5abe4-bedf-4222-9f87-662f2336cc3a}', 'DeviceClass': 'CYTAVIODEVICES', 'DeviceName': 'cytaVio Tracker', 'DeviceID': 'USB\\CV\\1', 'Manufacturer': 'cytaVio', 'DriverDate': '20150301000000.******+***', 'DriverVersion': '3.0.0.1', 'IsSigned': true},
      {'ClassGuid': '{4D36E96E-E325-11CE-BFC1-08002BE10318}', 'DeviceClass': 'MONITOR', 'DeviceName': 'Monitor', 'DeviceID': 'DISPLAY\\IFZ0002\\2', 'Manufacturer': 'M', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true},
      {'ClassGuid': '{4D36E96E-E325-11CE-BFC1-08002BE10318}', 'DeviceClass': 'MONITOR', 'DeviceName': 'Monitor', 'DeviceID': 'DISPLAY\\EXM2407\\3', 'Manufacturer': 'M', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true},
      {'ClassGuid': '{4D36E968-E325-11CE-BFC1-08002BE10318}', 'DeviceClass': 'DISPLAY', 'DeviceName': 'Graphics', 'DeviceID': 'PCI\\VEN_10DE&DEV_11FA\\4', 'Manufacturer': 'G', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true},
      {'ClassGuid': '{4D36E972-E325-11CE-BFC1-08002BE10318}', 'DeviceClass': 'NET', 'DeviceName': 'cytaVio Ethernet Adapter', 'DeviceID': 'PCI\\VEN_8086\\5', 'Manufacturer': 'N', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true},
      {'ClassGuid': '{50127DC3-0F36-415E-A6CC-4CB3BE910B65}', 'DeviceClass': 'PROCESSOR', 'DeviceName': 'CPU', 'DeviceID': 'ACPI\\CPU\\0', 'Manufacturer': 'C', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true}"

    ''' <summary>
    ''' The hardware rows join these instances to Devices by PNPDeviceID = DeviceID. For example,
    ''' the video row takes its name, driver date and AdapterRAM from Win32_VideoController instead
    ''' of the empty values in Devices.
    ''' </summary>
    Private Const Details As String = "
      'Win32_DesktopMonitor': [{'PNPDeviceID': 'DISPLAY\\EXM2407\\3', 'Name': 'Generic PnP Monitor', 'MonitorManufacturer': 'Example Displays'}],
      'Win32_VideoController': [{'PNPDeviceID': 'PCI\\VEN_10DE&DEV_11FA\\4', 'Name': 'Example K4000', 'DeviceID': 'VideoController1', 'DriverDate': '20140410000000.000000-000', 'DriverVersion': '9.18.13.3523', 'AdapterRAM': 3221225472}],
      'Win32_NetworkAdapter': [{'PNPDeviceID': 'PCI\\VEN_8086\\5', 'Name': 'cytaVio Ethernet Adapter', 'Manufacturer': 'Example Networks', 'NetConnectionID': 'LAN 2', 'ConfigManagerErrorCode': 0}],
      'Win32_Processor': [{'Name': 'Example CPU', 'MaxClockSpeed': 3600, 'Manufacturer': 'GenuineExample', 'NumberOfCores': 4}]"

    ''' <summary>
    ''' The program, its config and the console are copied so that each run works from this test's
    ''' folder alone. The firmware test deletes its copy of the console to reach the not-found
    ''' branch.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(programFolder)
        For Each name In {"evneZa.exe", "evneZa.exe.config", "ZSTrackingConsole.exe"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(programFolder, name))
        Next
    End Sub

    ''' <summary>
    ''' The delete is recursive because the report, the registry folders and the zip all end up
    ''' inside programFolder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(programFolder, True)
    End Sub

    ''' <summary>
    ''' This writes a value in Mono's file registry layout under MONO_REGISTRY_PATH: the key is
    ''' lowercased, each backslash becomes a folder level, and each key has one values.xml. Each
    ''' call appends an element, so setting the same name twice leaves two entries. A "bytearray"
    ''' value is passed as Base64 text, as the vBios string in the hardware test is.
    ''' </summary>
    Private Sub SetRegistryValue(ByVal key As String, ByVal name As String, ByVal value As String, Optional ByVal type As String = "string")
        Dim folder As String = Path.Combine(programFolder, "registry", "LocalMachine", key.ToLower().Replace("\", "/"))
        Directory.CreateDirectory(folder)
        Dim valuesFile As String = Path.Combine(folder, "values.xml")
        Dim values As XElement = If(File.Exists(valuesFile), XElement.Load(valuesFile), New XElement("values"))
        values.Add(New XElement("value", New XAttribute("name", name), New XAttribute("type", type), value))
        values.Save(valuesFile)
    End Sub

    ''' <summary>
    ''' cimv2 and wmi are the bodies of the two namespace objects, written in JSON with single
    ''' quotes. answers is typed into the program's prompts: "n" and a newline declines the zip,
    ''' then a second newline answers "Press enter to exit".
    ''' </summary>
    Private Function RunProfiler(ByVal cimv2 As String, ByVal answers As String, Optional ByVal wmi As String = "") As String
        Dim machineFile As String = Path.Combine(programFolder, "machine.json")
        ' Every single quote becomes a double quote, so no value here may hold an apostrophe. The
        ' JSON key root\\cimv2 reads back as root\cimv2, which is the part of the winmgmts moniker
        ' from "root" on that GetObject looks up.
        File.WriteAllText(machineFile, ("{'root\\cimv2': {" & cimv2 & "}, 'root\\wmi': {" & wmi & "}}").Replace("'", """"))
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(programFolder, "evneZa.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.EnvironmentVariables("WMI_MACHINE_FILE") = machineFile
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(programFolder, "registry")
        start.EnvironmentVariables("CYTAVIO_FIRMWARE_FILE") = Path.Combine(programFolder, "firmware.txt")
        ' ":" is the Unix PATH separator, and the stubs folder is searched first.
        start.EnvironmentVariables("PATH") = stubsFolder & ":" & Environment.GetEnvironmentVariable("PATH")
        Using program As Process = Process.Start(start)
            ' Closing input after the answers means that a prompt beyond them reads end of stream
            ' instead of blocking.
            program.StandardInput.Write(answers)
            program.StandardInput.Close()
            ' All output is read before WaitForExit, because waiting first could hang once the
            ' program fills the pipe buffer.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            ' A nonzero exit fails the test here, even for tests that expect an error message,
            ' such as the failed zip.
            Assert.Equal(0, program.ExitCode)
            Return output
        End Using
    End Function

    ''' <summary>
    ''' This is only valid after RunProfiler, which makes the program write SystemProfile.txt into
    ''' programFolder.
    ''' </summary>
    Private ReadOnly Property Report As String
        Get
            Return File.ReadAllText(Path.Combine(programFolder, "SystemProfile.txt"))
        End Get
    End Property

    <Fact>
    Public Sub HardwareReportListsSystemBiosRamAndDevices()
        ' The registry entry whose MatchingDeviceID equals the lowercased video DeviceID supplies
        ' the vBios string. It is stored as UTF-16 bytes, and the Video row shows it as 80.06.10.
        SetRegistryValue("SYSTEM\CurrentControlSet\Control\Class\{4D36E968-E325-11CE-BFC1-08002BE10318}\0000", "MatchingDeviceID", "pci\ven_10de&dev_11fa")
        SetRegistryValue("SYSTEM\CurrentControlSet\Control\Class\{4D36E968-E325-11CE-BFC1-08002BE10318}\0000", "HardwareInformation.BiosString", Convert.ToBase64String(Text.Encoding.Unicode.GetBytes("80.06.10")), "bytearray")
        Dim output As String = RunProfiler("
            'Win32_ComputerSystem': [{'Manufacturer': 'Example Systems', 'Model': 'Workstation 7'}],
            'Win32_Bios': [{'Version': 'EX - 1', 'SMBIOSBIOSVersion': 'A11', 'Manufacturer': 'Example', 'ReleaseDate': '20140512000000.000000+000'}],
            'Win32_PhysicalMemory': [{'BankLabel': 'BANK 0', 'Capacity': '4294967296', 'Speed': 1600}, {'BankLabel': 'BANK 1', 'Capacity': '2147483648', 'Speed': 1600, 'Manufacturer': 'RAM Co', 'PartNumber': 'R2'}],
            'Win32_PnPSignedDriver': [" & Devices & "]," & Details, "n" & vbLf & vbLf,
            "'WmiMonitorId': [{'InstanceName': 'DISPLAY\\IFZ0002\\2_0', 'WeekOfManufacture': 12, 'YearOfManufacture': 2014, 'SerialNumberId': [67, 86, 55]}]")

        Assert.Contains("Manufacturer:Example Systems" & vbLf & "Model:Workstation 7" & vbLf & "Bios Version:A11" & vbLf, Report)
        ' 4294967296 / 1048576 gives 4096MB and 2147483648 / 1048576 gives 2048MB, for 6GB in
        ' total. Speed 1600 is named PC3-12800, and BANK 0, which lacks Manufacturer and
        ' PartNumber, ends after the speed name with two spaces.
        Assert.Contains("  BANK 0  4096MB  Speed:1600 PC3-12800  " & vbLf & "  BANK 1  2048MB  Speed:1600 PC3-12800  Manufacturer:RAM Co  Part #:R2" & vbLf & "Total Memory: 6GB total", Report)
        Dim rows As String() = Report.Split({vbLf}, StringSplitOptions.None)
        Dim hardware As Integer = Array.IndexOf(rows, "---------------- cytaVio required and dependent hardware ----------------")
        ' Seven lines follow the heading. The cytaVio date 20150301… shows as 2015-03-01. The
        ' IFZ0002 monitor, matched by the WmiMonitorId InstanceName, becomes the zStation Display
        ' with week 12 and year 2014, while EXM2407 matches Win32_DesktopMonitor. AdapterRAM
        ' 3221225472 / 1048576 gives 3072 MB. The CPU row comes last, then an empty line.
        Assert.Equal({
            "cytaVio           cytaVio Tracker                 Driver Version:3.0.0.1   Driver Date:2015-03-01        Manufacturer:cytaVio       ",
            "zStation Display  Mfg:12-2014                     Serial Number:CV7        ",
            "Desktop Monitor   Generic PnP Monitor             Manufacturer:Example DisplaysDeviceID:DISPLAY\EXM2407\3    ",
            "Video             Example K4000                   Driver Date:2014-04-10   Driver Version:9.18.13.3523   Ram:3072 MB                vBios:80.06.10             ",
            "Network           cytaVio Ethernet Adapter        Status:0                 Manufacturer:Example NetworksConnection Type:LAN 2      ",
            "CPU               Example CPU                     Clock Speed:3600         Manufacturer:GenuineExample   Cores:4                    ",
            ""}, rows.Skip(hardware + 1).Take(7).ToArray())
        ' The Video row is printed to the console as well as to the report.
        Assert.Contains("Video             Example K4000", output)
    End Sub

    ''' <summary>
    ''' The cytaVio adapter gets a Name/Gateway/IP/Subnet/DHCP line built from its first address, so
    ''' fe80::2 is not shown. The Onboard adapter then gets a comparison line, where y marks an
    ''' equal octet and C a value with nothing to compare, here the missing gateway.
    ''' </summary>
    <Fact>
    Public Sub NetworkSectionShowsTheCytaVioAdapterAndComparesTheOthers()
        RunProfiler("'Win32_NetworkAdapterConfiguration': [
            {'Description': 'cytaVio Ethernet Adapter', 'IPEnabled': true, 'IPAddress': ['192.168.10.20', 'fe80::2'], 'IPSubnet': ['255.255.0.0', '64'], 'DefaultIPGateway': ['192.168.10.1'], 'DHCPServer': '192.168.10.1'},
            {'Description': 'Onboard', 'IPEnabled': true, 'IPAddress': ['192.168.10.20'], 'IPSubnet': ['255.255.0.0']}]", "n" & vbLf & vbLf)

        Assert.Contains("---------------- IP address of cytaVio ----------------------" & vbLf &
            "Name:cytaVio Ethernet Adapter  Gateway:192.168.10.1  IP:192.168.10.20  Subnet:255.255.0.0  DHCP:192.168.10.1" & vbLf &
            "IP: y.y.y.y., GW: C , SN: y.y.y.y., " & vbLf, Report)
    End Sub

    ''' <summary>
    ''' Both folder layouts, with and without a Program Files (x86) folder in programFolder, must
    ''' yield the same software section.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub SoftwareSectionListsTitlesFromRegistryAndDisk(ByVal x86Folder As Boolean)
        If x86Folder Then Directory.CreateDirectory(Path.Combine(programFolder, "C:\Program Files (x86)"))
        ' The version 3.1.0 in the report comes from this key's last name, and the path comes from
        ' Install Path.
        SetRegistryValue("SOFTWARE\cytaVio\ZSControlPanel\3.1.0", "Install Path", "C:\cytaVio\Control Panel")
        SetRegistryValue("SOFTWARE\Autodesk\Maya\2014\Setup\InstallPath", "MAYA_INSTALL_LOCATION", "C:\Maya2014")
        SetRegistryValue("SOFTWARE\Autodesk\Maya\2014\AppInfo", "Master", "14.0")
        SetRegistryValue("SOFTWARE\Autodesk\Maya\2014\AppInfo", "Release", "SP1")
        ' DisplayIcon points to a file that exists, so its path is printed just before the second
        ' software heading checked at the end.
        SetRegistryValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Unity", "DisplayIcon", Path.Combine(programFolder, "evneZa.exe"))
        ' The whole backslashed path is one file name in programFolder, so no folder has to exist.
        ' The VRPN row shows this path with version Unknown.
        File.WriteAllText(Path.Combine(programFolder, "C:\Program Files\cytaVio\VRPN\velviBex_Server.exe"), "")

        RunProfiler("", "n" & vbLf & vbLf)

        Assert.Contains("---------------- cytaVio Software Installed ----------------" & vbLf &
            "Maya                    SP1           14.0          C:\Maya2014                " & vbLf &
            "VRPN Server             Unknown       C:\Program Files\cytaVio\VRPN\velviBex_Server.exe" & vbLf &
            "evneZa                  1.0.0", Report)
        Assert.Contains(Path.Combine(programFolder, "evneZa.exe") & vbLf &
            "---------------- cytaVio Software Installed ----------------" & vbLf &
            "cytaVio Control Panel   3.1.0         C:\cytaVio\Control Panel   " & vbLf, Report)
    End Sub

    <Fact>
    Public Sub EnvironmentSectionNamesTheUserLevelAndPath()
        RunProfiler("", "n" & vbLf & vbLf)

        ' The path value is the line directly after "Environmental Path:".
        Dim pathLine As String = Report.Split({vbLf}, StringSplitOptions.None).SkipWhile(Function(line) line <> "Environmental Path:").ElementAt(1)
        ' The administrator wording means this test passes only where UacHelper finds the process
        ' in the Administrator role.
        Assert.Contains("--------------- Environment ---------------" & vbLf & vbLf & "User " & Environment.UserName & " runs the profiler as administrator" & vbLf & vbLf & "Environmental Path:", Report)
        Assert.StartsWith(stubsFolder & ":", pathLine)
    End Sub

    <Fact>
    Public Sub FirmwareVersionsOfTheConsoleAreAppended()
        ' Through CYTAVIO_FIRMWARE_FILE, the console copy prints this file's text when called with
        ' r.
        File.WriteAllText(Path.Combine(programFolder, "firmware.txt"), "Tracker firmware: 3.2.1")

        RunProfiler("", "n" & vbLf & vbLf)

        Assert.Contains(vbLf & "Firmware versions gathered from cytaVio:" & vbLf & "Tracker firmware: 3.2.1" & vbLf & "Warning: On early versions", Report)
    End Sub

    <Fact>
    Public Sub FirmwareWithoutTheConsoleSaysItCouldNotBeFound()
        ' Without the console, the report must end with the not-found line, and nothing about
        ' firmware appears in the output.
        File.Delete(Path.Combine(programFolder, "ZSTrackingConsole.exe"))

        Dim output As String = RunProfiler("", "n" & vbLf & vbLf)

        Assert.EndsWith(vbLf & "cytaVio System Software could not be found" & vbLf, Report)
        Assert.DoesNotContain("Firmware versions gathered", output)
    End Sub

    <Fact>
    Public Sub ZipHoldsTheLogFilesAndTheFolderIsShown()
        ' The zip must hold exactly these two names, because prepareToZipFiles copies the files
        ' flat into a fresh folder before archiving it.
        Directory.CreateDirectory(logFolder)
        File.WriteAllText(Path.Combine(logFolder, "atlas.log"), "first")
        File.WriteAllText(Path.Combine(logFolder, "server.log"), "second")

        ' "y" accepts the zip prompt.
        Dim output As String = RunProfiler("", "y" & vbLf & vbLf)

        Using archive As ZipArchive = Compression.ZipFile.OpenRead(Path.Combine(programFolder, "C:\cytaVio\Logs\IZAtlas\cytaVioSystemLogs"))
            ' The names are sorted because the order of GetFiles, and so of the entries, is not
            ' fixed.
            Assert.Equal({"atlas.log", "server.log"}, archive.Entries.Select(Function(entry) entry.FullName).OrderBy(Function(name) name))
        End Using
        Assert.Contains("Explorer shows: C:\cytaVio\Logs\IZAtlas\" & vbLf, output)
        Assert.DoesNotContain("could not be created", output)
    End Sub

    <Fact>
    Public Sub ReportFileIsShownAndEnterEnds()
        ' With the zip declined, the console shows the report file and never the log folder.
        Dim output As String = RunProfiler("", "n" & vbLf & vbLf)

        Assert.Contains("Press enter to exit", output)
        Assert.Contains("Explorer shows: " & Path.Combine(programFolder, "SystemProfile.txt") & vbLf, output)
        Assert.DoesNotContain("IZAtlas", output)
    End Sub

    <Fact>
    Public Sub GetrunTimesInstalled2ListsVisualCppRuntimes()
        ' GetrunTimesInstalled2 runs in this process, so the variable is set here, and it stays
        ' set for any later test in the same process.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(programFolder, "registry"))
        Dim uninstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
        SetRegistryValue(uninstall & "vc2010", "DisplayName", "Microsoft Visual C++ 2010  x86 Redistributable - 10.0.40219")
        SetRegistryValue(uninstall & "vc2013", "DisplayName", "Microsoft Visual C++ 2013 x64 Additional Runtime - 12.0.21005")
        ' Only the two Visual C++ Redistributable and Additional Runtime names are expected. The
        ' 2008 Compiler, the non-Visual C++ runtime and the key without a DisplayName give no
        ' line.
        SetRegistryValue(uninstall & "vc2008", "DisplayName", "Microsoft Visual C++ 2008 Compiler")
        SetRegistryValue(uninstall & "other", "DisplayName", "Example Redistributable Runtime")
        SetRegistryValue(uninstall & "noname", "Publisher", "Microsoft")

        ' Splitting on CRLF yields one empty element besides the two names, and that element sorts
        ' first in the expected array.
        Dim runtimes As String() = New SystemSoftwareInfo32().GetrunTimesInstalled2().Split({vbCrLf}, StringSplitOptions.None)

        ' Each name is indented by three spaces, and ordering makes the check independent of the
        ' order in which registry keys are listed.
        Assert.Equal({"", "   Microsoft Visual C++ 2010  x86 Redistributable - 10.0.40219", "   Microsoft Visual C++ 2013 x64 Additional Runtime - 12.0.21005"}, runtimes.OrderBy(Function(line) line))
    End Sub

    <Fact>
    Public Sub MemorySpeedsGetTheirModuleNames()
        ' Speeds 1067, 1333, 1600, 1866 and 2133 map to PC3-8500, -10600, -12800, -14900 and
        ' -17000, while 800 gets no name. Capacities here are numbers, not strings as in the
        ' hardware test.
        RunProfiler("'Win32_PhysicalMemory': [{'BankLabel': 'A', 'Capacity': 1073741824, 'Speed': 1067}, {'BankLabel': 'B', 'Capacity': 1073741824, 'Speed': 1333},
            {'BankLabel': 'C', 'Capacity': 1073741824, 'Speed': 1600}, {'BankLabel': 'D', 'Capacity': 1073741824, 'Speed': 1866},
            {'BankLabel': 'E', 'Capacity': 1073741824, 'Speed': 2133}, {'BankLabel': 'F', 'Capacity': 536870912, 'Speed': 800}]", "n" & vbLf & vbLf)

        ' 5 × 1024MB + 512MB = 5632MB, shown as 5.5GB.
        Assert.Contains("RAM: " & vbLf & "  A  1024MB  Speed:1067 PC3-8500  " & vbLf & "  B  1024MB  Speed:1333 PC3-10600  " & vbLf &
            "  C  1024MB  Speed:1600 PC3-12800  " & vbLf & "  D  1024MB  Speed:1866 PC3-14900  " & vbLf &
            "  E  1024MB  Speed:2133 PC3-17000  " & vbLf & "  F  512MB  Speed:800  " & vbLf & "Total Memory: 5.5GB total", Report)
    End Sub

    <Fact>
    Public Sub IpComparisonMarksOctetsAndUncomparableValues()
        RunProfiler("'Win32_NetworkAdapterConfiguration': [
            {'Description': 'Onboard', 'IPEnabled': true, 'IPAddress': ['192.168.20.20'], 'IPSubnet': ['255.255.255.0'], 'DHCPServer': ''},
            {'Description': 'IPv6 only', 'IPEnabled': true, 'IPAddress': ['fe80::1'], 'IPSubnet': ['64'], 'DHCPServer': ''},
            {'Description': 'Disabled', 'IPEnabled': false, 'IPAddress': ['192.168.10.20'], 'IPSubnet': ['255.255.0.0'], 'DHCPServer': ''}]", "n" & vbLf & vbLf)

        Assert.Contains("---------------- IP address of cytaVio ----------------------" & vbLf &
            "IP: y.y.n.y., GW: C , SN: y.y.n.y., " & vbLf & "IP: C , GW: C , SN: C , " & vbLf & vbLf, Report)
    End Sub

    <Fact>
    Public Sub FailedBiosQueryIsReported()
        ' This Bios lacks Version and ReleaseDate, which the WMI module returns as DBNull.Value,
        ' and the report then carries the failure line.
        RunProfiler("'Win32_Bios': [{'SMBIOSBIOSVersion': 'A11', 'Manufacturer': 'Example'}]", "n" & vbLf & vbLf)

        Assert.Contains(vbLf & "Unable to retrieve bios information" & vbLf, Report)
    End Sub

    <Fact>
    Public Sub DeviceWithoutBranchAndSecondProcessorGetNoRow()
        ' The USB hub's ClassGuid leads to no row and no mention of USB, and the second processor
        ' adds no second CPU row. The CPU row still follows the network row directly.
        RunProfiler("'Win32_PnPSignedDriver': [
            {'ClassGuid': '{36FC9E60-C465-11CF-8056-444553540000}', 'DeviceClass': 'USB', 'DeviceName': 'USB Root Hub', 'DeviceID': 'USB\\ROOT_HUB\\1', 'Manufacturer': 'U', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true}," & Devices & ",
            {'ClassGuid': '{50127DC3-0F36-415E-A6CC-4CB3BE910B65}', 'DeviceClass': 'PROCESSOR', 'DeviceName': 'CPU', 'DeviceID': 'ACPI\\CPU\\1', 'Manufacturer': 'C', 'DriverDate': '', 'DriverVersion': '', 'IsSigned': true}]," & Details, "n" & vbLf & vbLf)

        Assert.Contains("Connection Type:LAN 2      " & vbLf & "CPU               Example CPU  ", Report)
        Assert.Equal(1, Report.Split({vbLf}, StringSplitOptions.None).Count(Function(line) line.StartsWith("CPU ")))
        Assert.DoesNotContain("USB", Report)
    End Sub

    <Fact>
    Public Sub UnityEntryWithMissingDisplayIconIsLeftOut()
        ' A DisplayIcon that names no existing file drops the Unity line. Another uninstall entry
        ' whose DisplayName holds cytaVio is listed with its DisplayVersion.
        SetRegistryValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Unity", "DisplayIcon", Path.Combine(programFolder, "missing\Unity.exe"))
        SetRegistryValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\cytaVioUnity", "DisplayName", "cytaVio Unity Patch")
        SetRegistryValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\cytaVioUnity", "DisplayVersion", "1.2")

        RunProfiler("", "n" & vbLf & vbLf)

        Assert.Contains("---------------- cytaVio Software Installed ----------------" & vbLf &
            "cytaVio Unity Patch     1.2           " & vbLf & vbLf, Report)
    End Sub

    <Fact>
    Public Sub FailedZipIsReportedAndTheProgramGoesOn()
        ' No log folder exists, so the zip fails. The program reports the failure, still shows the
        ' report file and exits with 0, as RunProfiler checks.
        Dim output As String = RunProfiler("", "y" & vbLf & vbLf)

        Assert.Contains("Collecting cytaVio log files" & vbLf & "Zip file could not be created. Please manually zip files" & vbLf & "Press enter to exit", output)
        Assert.Contains("Explorer shows: " & Path.Combine(programFolder, "SystemProfile.txt"), output)
    End Sub

End Class
