''' <summary>
''' Describes the user that runs the profiler, for the Environment section of the report.
''' </summary>
Public Class UacCheck

    Public Function GetUserLevel() As String
        If UacHelper.IsProcessElevated Then
            Return "User " & Environment.UserName & " runs the profiler as administrator"
        End If
        Return "User " & Environment.UserName & " runs the profiler without administrator rights"
    End Function

End Class
