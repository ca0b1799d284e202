Imports System.Security.Principal
''' <summary>
''' Tells whether this process runs with administrator rights.
''' </summary>
Public Class UacHelper

    Public Shared ReadOnly Property IsProcessElevated As Boolean
        Get
            Dim principal As New WindowsPrincipal(WindowsIdentity.GetCurrent())
            Return principal.IsInRole(WindowsBuiltInRole.Administrator)
        End Get
    End Property

End Class
