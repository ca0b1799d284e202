''' <summary>
''' The software scan of SystemSoftwareInfo32, under the names that Main calls for a 64-bit and a
''' 32-bit Windows. Both run the same scan of the registry and the disk.
''' </summary>
Public Class SystemSoftwareInfo64
    Inherits SystemSoftwareInfo32

    Public Sub LoadSystemInfo64()
        LoadSystemInfo()
    End Sub

    Public Sub LoadSystemInfo32()
        LoadSystemInfo()
    End Sub

End Class
