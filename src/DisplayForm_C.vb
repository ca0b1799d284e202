' Gathers a system profile from the shared hardware and software collections held in
' SysInfoConsoleMain and writes each section twice, once to the console and once to the log file
' named there. displayStuff is the single entry point. It first queues one device list per entry
' of alHardware, then opens the log writer and calls the memory, network, hardware and software
' helpers in a fixed order, passing the same writer to each. The queue qHW is the only state
' shared between displayStuff and DisplayHardwareInfo, which empties it. The comparison helpers
' build compact match strings for adapter addresses.
Imports System.IO

Public Class DisplayForm_C
    ''' <summary>
    ''' Refreshed from SysInfoConsoleMain.hardwareInfo both here in the constructor and again in
    ''' displayStuff; DisplayNetworkConfiguration reads adapters through this field rather than
    ''' through SysInfoConsoleMain directly.
    ''' </summary>
    Dim sysHwInfo As SystemHardwareInfo
    ''' <summary>
    ''' Filled by displayStuff and drained completely by DisplayHardwareInfo, so a second call to
    ''' displayStuff prints only the lists it queued itself, not those of the first call.
    ''' </summary>
    Dim qHW As New Queue(Of ArrayList)


    Public Sub New()
        sysHwInfo = SysInfoConsoleMain.hardwareInfo
        ' Clears bolCpu on the shared hardware info object itself, so every other reader of
        ' SysInfoConsoleMain.hardwareInfo sees the change.
        sysHwInfo.bolCpu = False
    End Sub
    Public Sub displayStuff()
        Dim t As Integer
        sysHwInfo = SysInfoConsoleMain.hardwareInfo

        ' Each hardware entry's device id and class select one list; a Nothing result is still
        ' queued and is later skipped by DisplayHardwareInfo without output.
        For t = 0 To SysInfoConsoleMain.alHardware.Count - 1
            qHW.Enqueue(sysHwInfo.getCurrentSelectedItem(SysInfoConsoleMain.alHardware(t).deviceId, SysInfoConsoleMain.alHardware(t).deviceClass))
        Next
        Dim sw As StreamWriter = Nothing

        ' Any exception below ends the report at that point with no message. The catch only closes
        ' the writer, so the partial file is flushed and later sections are missing.
        Try
            ' Opens the log file for overwrite rather than append, so each run replaces the
            ' previous report.
            sw = New StreamWriter(SysInfoConsoleMain.logFileName)

            Console.WriteLine(DateTime.Today)
            Console.WriteLine("cytaVio System Profiler: " + My.Application.Info.Version.ToString())

            sw.WriteLine(DateTime.Today & " - " & TimeOfDay)
            sw.WriteLine("cytaVio System Profiler - " + My.Application.Info.Version.ToString())
            sw.WriteLine()
            sw.WriteLine("This will gather non-personal information which is most commonly requested in supporting issues in the cytaVio environment.")
            sw.WriteLine("For further information please see https://support.example/entries/21727016")
            sw.WriteLine()
            Dim i As Integer
            For i = 0 To SysInfoConsoleMain.hardwareInfo.alComputerSystem.Count - 1
                Console.WriteLine(SysInfoConsoleMain.hardwareInfo.alComputerSystem(i))
                sw.WriteLine(SysInfoConsoleMain.hardwareInfo.alComputerSystem(i))
            Next
            If SysInfoConsoleMain.hardwareInfo.alBios.Count > 1 Then
                Console.WriteLine(SysInfoConsoleMain.hardwareInfo.alBios(0))
                sw.WriteLine(SysInfoConsoleMain.hardwareInfo.alBios(0))
            Else
                Console.WriteLine("Unable to retrieve bios information")
                sw.WriteLine("Unable to retrieve bios information")
            End If
            Console.Write("Windows Version: ")
            sw.Write("Windows Version: ")

            ' Reports the bitness of the operating system, not of this process.
            If Environment.Is64BitOperatingSystem Then
                Console.Write("x64 ")
                sw.Write("x64 ")
            Else
                Console.Write("x32 ")
                sw.Write("x32 ")
            End If

            Console.WriteLine(My.Computer.Info.OSFullName + My.Computer.Info.OSVersion)
            sw.WriteLine(My.Computer.Info.OSFullName + My.Computer.Info.OSVersion)

            ' The order of these calls is the order of the report sections; the software lists
            ' follow, 64-bit first, each printed only when it has entries.
            DisplayMemory(sw)

            DisplayNetworkConfiguration(sw)

            DisplayHardwareInfo(sw)
            If SysInfoConsoleMain.alSoftware_64.Count > 0 Then
                displaySoftwareInfo(sw, SysInfoConsoleMain.alSoftware_64)
            End If

            If SysInfoConsoleMain.alSoftware_32.Count > 0 Then
                displaySoftwareInfo(sw, SysInfoConsoleMain.alSoftware_32)
            End If

            Console.WriteLine()
            sw.WriteLine()
            Console.WriteLine("--------------- Environment ---------------")
            sw.WriteLine("--------------- Environment ---------------")
            Console.WriteLine()
            sw.WriteLine()

            ' The user level text goes to the console without a line break but to the file with
            ' one, followed by a blank line in both.
            Dim s As String = New UacCheck().GetUserLevel()
            Console.Write(s)
            sw.WriteLine(s)
            Console.WriteLine()
            sw.WriteLine()

            Console.WriteLine("Environmental Path:")
            sw.WriteLine("Environmental Path:")
            Console.WriteLine(Environment.GetEnvironmentVariable("PATH"))
            sw.WriteLine(Environment.GetEnvironmentVariable("PATH"))

            sw.Close()
        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Sub

    Private Sub DisplayMemory(ByRef sw As StreamWriter)
        ' Odd indices of alMemory are summed here as byte counts, while even indices are printed
        ' as text.
        Dim intMem As Long = 0

        Console.WriteLine()
        sw.WriteLine()

        Console.WriteLine("RAM: ")
        sw.WriteLine("RAM: ")

        ' Exactly six pairs are read. If alMemory has fewer entries, the index error silently ends
        ' the reading early and the total below still prints whatever was summed so far.
        Try
            Console.Write("  " & SysInfoConsoleMain.hardwareInfo.alMemory(0))
            intMem = intMem + SysInfoConsoleMain.hardwareInfo.alMemory(1)
            sw.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(0))

            Console.Write("  " & SysInfoConsoleMain.hardwareInfo.alMemory(2))
            intMem = intMem + SysInfoConsoleMain.hardwareInfo.alMemory(3)
            sw.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(2))

            Console.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(4))
            intMem = intMem + SysInfoConsoleMain.hardwareInfo.alMemory(5)
            sw.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(4))

            Console.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(6))
            intMem = intMem + SysInfoConsoleMain.hardwareInfo.alMemory(7)
            sw.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(6))

            Console.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(8))
            intMem = intMem + SysInfoConsoleMain.hardwareInfo.alMemory(9)
            sw.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(8))

            Console.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(10))
            intMem = intMem + SysInfoConsoleMain.hardwareInfo.alMemory(11)
            sw.WriteLine("  " & SysInfoConsoleMain.hardwareInfo.alMemory(10))
        Catch ex As Exception

        End Try

        ' Three divisions by 1024 turn bytes into gibibytes as a Double; for example 8589934592
        ' bytes gives 8. No rounding is applied, so uneven totals print with many decimals.
        Console.WriteLine("Total Memory: " & ((intMem / 1024 / 1024 / 1024)) & "GB total")
        sw.WriteLine("Total Memory: " & ((intMem / 1024 / 1024 / 1024)) & "GB total")

        Console.WriteLine()
        sw.WriteLine()
    End Sub

    Private Sub DisplayNetworkConfiguration(ByRef sw As StreamWriter)
        Try

            sw.WriteLine()
            Console.WriteLine()
            sw.WriteLine("---------------- IP address of cytaVio ----------------------")

            Console.WriteLine("---------------- IP address of cytaVio ----------------------")

            ' Members are accessed late-bound on Object. An entry lacking a member throws, and the
            ' outer catch then skips the rest of both passes.
            For Each NC As Object In sysHwInfo.alNetworkConfiguration
                ' The first pass prints full details only for adapters whose description contains
                ' the product name, cutting each field to its first space-separated token.
                If (NC.description.contains("cytaVio")) Then
                    Dim str As String = ""
                    Console.Write("Name:" & NC.description)
                    sw.Write("Name:" & NC.description)

                    str = stripSpace(NC.defaultIPGateway)
                    Console.Write("  Gateway:" + str)
                    sw.Write("  Gateway:" + str)

                    str = stripSpace(NC.IPAddress)
                    Console.Write("  IP:" + str)
                    sw.Write("  IP:" + str)

                    str = stripSpace(NC.IPSubnet)
                    Console.Write("  Subnet:" + str)
                    sw.Write("  Subnet:" + str)

                    str = stripSpace(NC.DHCPServer)
                    Console.Write("  DHCP:" + str)
                    sw.Write("  DHCP:" + str)
                    Console.WriteLine()
                    sw.WriteLine()
                End If

            Next

            ' The second pass covers every other adapter and compares its first IP, its gateway
            ' and its subnet with a fixed reference address and mask. The reference gateway is
            ' empty, so the GW part always reports C. IPAddress is split directly here, so a
            ' Nothing value throws and ends the pass.
            For Each NC As Object In sysHwInfo.alNetworkConfiguration
                If NC.description.contains("cytaVio") = False Then
                    Dim str As String = ""
                    str = CompareIPAddress(NC.IPAddress.split(" ")(0), NC.DefaultIPGateway, stripSpace(NC.IPSubnet), "192.168.10.20", "", "255.255.0.0")
                    Console.WriteLine(str)
                    sw.WriteLine(str)
                End If
            Next

        Catch ex As Exception

        End Try

        Console.WriteLine()
        sw.WriteLine()
    End Sub

    ''' <summary>
    ''' Returns the first space-separated token, or an empty string when str is Nothing and Split
    ''' throws.
    ''' </summary>
    Private Function stripSpace(ByVal str As String)
        Try
            Dim strStripped() As String = str.Split(" ")
            Return strStripped(0)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Joins three compareArray results into one line, for example "IP: y.y.n.y., GW: C , SN:
    ''' y.y.y.y., ".
    ''' </summary>
    Private Function CompareIPAddress(ByVal ip1 As String, ByVal gw1 As String, ByVal sn1 As String, ByVal ip2 As String, ByVal gw2 As String, ByVal sn2 As String)

        Dim str As String = ""
        str = "IP: " & compareArray(ip1, ip2)
        str += "GW: " & compareArray(gw1, gw2)
        str += "SN: " & compareArray(sn1, sn2)

        Return str
    End Function

    Private Function compareArray(ByVal ip1 As String, ByVal ip2 As String)
        Try
            Dim str As String = ""
            Dim toIP() As String = ip1.Split(".")
            Dim fmIP() As String = ip2.Split(".")

            If (toIP.Count() >= 4 And fmIP.Count() >= 4) Then
                For i As Integer = 0 To 3
                    If String.Compare(toIP(i), fmIP(i)) = 0 Then
                        str = str + "y."
                    Else
                        str = str + "n."
                    End If
                Next
            Else
                str = str + "C "
            End If

            Return str + ", "
        Catch ex As Exception
            Return "C"
        End Try

    End Function

    Private Sub DisplayHardwareInfo(ByRef sw As StreamWriter)

        Console.WriteLine("---------------- cytaVio required and dependent hardware ----------------")

        sw.WriteLine("---------------- cytaVio required and dependent hardware ----------------")

        ' Each queued list runs in its own Try. A bad list prints an error to the console only,
        ' and the next list still runs. Rows already written for the bad list stay in the file.
        While qHW.Count > 0
            Dim al As ArrayList = qHW.Dequeue
            Try
                If al IsNot Nothing Then
                    For Each hw In al
                        ' Columns are left-aligned and padded to fixed widths but never truncated.
                        ' A field that is Nothing is skipped entirely, so the later fields of that
                        ' row shift left into its column.
                        If hw.field0 <> Nothing Then
                            sw.Write(String.Format("{0,-18}", hw.field0))
                            Console.Write(String.Format("{0,-18}", hw.field0))

                        End If

                        If hw.field1 <> Nothing Then
                            sw.Write(String.Format("{0,-32}", hw.field1))
                            Console.Write(String.Format("{0,-32}", hw.field1))
                        End If

                        If hw.field2 <> Nothing Then
                            sw.Write(String.Format("{0,-25}", hw.field2))
                            Console.Write(String.Format("{0,-25}", hw.field2))
                        End If

                        If hw.field3 <> Nothing Then
                            sw.Write(String.Format("{0,-30}", hw.field3))
                            Console.Write(String.Format("{0,-30}", hw.field3))
                        End If

                        If hw.field4 <> Nothing Then
                            sw.Write(String.Format("{0,-27}", hw.field4))
                            Console.Write(String.Format("{0,-27}", hw.field4))
                        End If

                        If hw.field5 <> Nothing Then
                            sw.Write(String.Format("{0,-27}", hw.field5))
                            Console.Write(String.Format("{0,-27}", hw.field5))
                        End If

                        If hw.field6 <> Nothing Then
                            sw.Write(String.Format("{0,-27}", hw.field6))
                            Console.Write(String.Format("{0,-27}", hw.field6))
                        End If

                        If hw.field7 <> Nothing Then
                            sw.Write(String.Format("{0,-27}", hw.field7))
                            Console.Write(String.Format("{0,-27}", hw.field7))
                        End If

                        Console.WriteLine()
                        sw.WriteLine()
                    Next
                End If
            Catch ex As Exception
                Console.WriteLine("Error retrieving device info.")
            End Try
        End While
        sw.WriteLine()
        Console.WriteLine()
    End Sub

    ''' <summary>
    ''' Called once per architecture list, so the header repeats for each non-empty list. Nothing
    ''' entries produce no row, and columns follow the same skip-and-shift rule as the hardware
    ''' table.
    ''' </summary>
    Private Sub displaySoftwareInfo(ByRef sw As StreamWriter, ByVal al As ArrayList)

        Console.WriteLine("---------------- cytaVio Software Installed ----------------")
        sw.WriteLine("---------------- cytaVio Software Installed ----------------")

        For Each a In al
            If a IsNot Nothing Then
                If a.title <> Nothing Then
                    sw.Write(String.Format("{0,-24}", a.title))
                    Console.Write(String.Format("{0,-24}", a.title))
                End If

                If a.extraInfo1 <> Nothing Then
                    sw.Write(String.Format("{0,-14}", a.extraInfo1))
                    Console.Write(String.Format("{0,-14}", a.extraInfo1))
                End If

                If a.version <> Nothing Then
                    sw.Write(String.Format("{0,-14}", a.version))
                    Console.Write(String.Format("{0,-14}", a.version))
                End If


                If a.installPath <> Nothing Then
                    sw.Write(String.Format("{0,-27}", a.installPath))
                    Console.Write(String.Format("{0,-27}", a.installPath))
                End If


                Console.WriteLine()
                sw.WriteLine()
            End If
        Next

    End Sub

End Class
