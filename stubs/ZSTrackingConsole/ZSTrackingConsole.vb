' Stand-in for ZSTrackingConsole.exe, the console of the cytaVio system software that asks the
' device for its firmware; these machines have neither. For the argument r it prints the firmware
' versions that the text file named by the environment variable CYTAVIO_FIRMWARE_FILE holds.
Module ZSTrackingConsole

    Sub Main(ByVal args() As String)
        Dim firmwareFile As String = Environment.GetEnvironmentVariable("CYTAVIO_FIRMWARE_FILE")
        If args.Length > 0 AndAlso args(0) = "r" AndAlso Not String.IsNullOrEmpty(firmwareFile) Then
            Console.Write(IO.File.ReadAllText(firmwareFile))
        End If
    End Sub

End Module
