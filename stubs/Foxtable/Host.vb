' Stand-in for the Foxtable host's other members that this project calls.
Public Class BeforeConnectOuterDataSourceEventArgs
    Public ProjectPath, ConnectionString As String
End Class

' The project's custom functions, by name.
Public Class Functions
    Private Shared ReadOnly Registered As New Dictionary(Of String, Func(Of Object(), Object))

    Public Shared Sub Add(name As String, body As Func(Of Object(), Object))
        Registered(name) = body
    End Sub

    Public Shared Function Execute(name As String, ParamArray args As Object()) As Object
        Return Registered(name)(args)
    End Function
End Class

Public Class HttpFunctions
    Public Shared Function CompressJson(json As JToken) As String
        Return json.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
