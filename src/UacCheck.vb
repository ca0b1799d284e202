''' <summary>
''' Describes the user that runs the profiler, for the Environment section of the report.
''' </summary>
Public Class UacCheck

    Public Function GetUserLevel() As String
        Return "User " & Environment.UserName & " runs the profiler " & If(UacHelper.IsProcessElevated, "as administrator", "without administrator rights")
    End Function

End Class
