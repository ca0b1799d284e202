' Stand-in for WMI, the management service of Windows, which this machine lacks. It is compiled
' into the program only where the build's OS is not Windows; its GetObject is found before the one
' of the Visual Basic run-time. The instances come from the JSON machine description that the
' environment variable WMI_MACHINE_FILE names: { "root\\cimv2": { "Win32_Bios": [ { ... } ] } }.
Imports System.Dynamic
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Module WmiStandIn

    Private machine As Dictionary(Of String, Object)

    Public Function GetObject(ByVal PathName As String) As Object
        If Not PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return Interaction.GetObject(PathName)
        If machine Is Nothing Then
            Dim file As String = Environment.GetEnvironmentVariable("WMI_MACHINE_FILE")
            machine = IgnoreCase(If(String.IsNullOrEmpty(file), New Dictionary(Of String, Object), New JavaScriptSerializer().DeserializeObject(IO.File.ReadAllText(file))))
        End If
        Dim name As String = PathName.Substring(PathName.IndexOf("root", StringComparison.OrdinalIgnoreCase))
        Return New WmiNamespace(If(machine.ContainsKey(name), IgnoreCase(machine(name)), New Dictionary(Of String, Object)))
    End Function

    Private Function IgnoreCase(ByVal table As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(table, StringComparer.OrdinalIgnoreCase)
    End Function

    Public Class WmiNamespace
        Private ReadOnly classes As Dictionary(Of String, Object)

        Public Sub New(ByVal classes As Dictionary(Of String, Object))
            Me.classes = classes
        End Sub

        ''' <summary>
        ''' Evaluates "Select * from Class" with an optional "WHERE Property = "text"" or "= true".
        ''' </summary>
        Public Function ExecQuery(ByVal wql As String) As List(Of Object)
            Dim query As Match = Regex.Match(wql, "^\s*select\s+\*\s+from\s+(\w+)(\s+where\s+(\w+)\s*=\s*(""((?:[^""\\]|\\.)*)""|\w+))?\s*$", RegexOptions.IgnoreCase)
            If Not query.Success Then Throw New ArgumentException("Invalid query: " & wql)
            Dim found As New List(Of Object)
            If Not classes.ContainsKey(query.Groups(1).Value) Then Return found
            Dim text As String = If(query.Groups(5).Success, Regex.Replace(query.Groups(5).Value, "\\(.)", "$1"), query.Groups(4).Value)
            For Each instance As Dictionary(Of String, Object) In classes(query.Groups(1).Value)
                Dim item As New WmiObject(IgnoreCase(instance))
                If Not query.Groups(2).Success OrElse String.Equals(CStr(item.Read(query.Groups(3).Value)), text, StringComparison.OrdinalIgnoreCase) Then found.Add(item)
            Next
            Return found
        End Function
    End Class

    ''' <summary>
    ''' One instance; a property that it lacks reads as DBNull.Value, as a WMI null does.
    ''' </summary>
    Public Class WmiObject
        Inherits DynamicObject
        Private ReadOnly properties As Dictionary(Of String, Object)

        Public Sub New(ByVal properties As Dictionary(Of String, Object))
            Me.properties = properties
        End Sub

        Public Function Read(ByVal name As String) As Object
            If properties.ContainsKey(name) AndAlso properties(name) IsNot Nothing Then Return properties(name)
            Return DBNull.Value
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            result = Read(binder.Name)
            Return True
        End Function
    End Class

End Module
