' Stand-in for the Foxtable host's web server, on System.Net.HttpListener.
Public Class HttpServer
    Public Shared Property WebPath As String

    ' Hands each request to the handler in turn; one that throws gets status 500 with the message.
    Public Shared Sub Start(prefix As String, handler As Action(Of RequestEventArgs))
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim serve As New Threading.Thread(
            Sub()
                Do
                    Dim context = listener.GetContext()
                    Dim reply As String
                    Try
                        Dim e As New RequestEventArgs(context.Request)
                        handler(e)
                        reply = e.Reply.ToString()
                    Catch ex As Exception
                        context.Response.StatusCode = 500
                        reply = ex.Message
                    End Try
                    context.Response.ContentType = "text/plain; charset=utf-8"
                    context.Response.Close(Encoding.UTF8.GetBytes(reply), False)
                Loop
            End Sub) With {.IsBackground = True}
        serve.Start()
    End Sub
End Class

Public Class RequestEventArgs
    Public ReadOnly Property Request As HttpListenerRequest
    Public ReadOnly Property Path As String
    ' The query string's values and a posted form's.
    Public ReadOnly Property Values As New Dictionary(Of String, String)
    ' The names of the posted files, by field.
    Public ReadOnly Property Files As New Dictionary(Of String, List(Of String))
    Friend ReadOnly Reply As New StringBuilder
    ' The posted files' contents, by field and name.
    Private ReadOnly Contents As New Dictionary(Of (String, String), Byte())

    Friend Sub New(request As HttpListenerRequest)
        Me.Request = request
        Path = request.Url.AbsolutePath.Substring(1)
        ' The request line is read as Latin-1: a query sent as UTF-8 without escapes is read as UTF-8.
        Dim url = Encoding.UTF8.GetString(Encoding.Latin1.GetBytes(request.RawUrl))
        AddValues(HttpUtility.ParseQueryString(If(url.Contains("?"), url.Split("?"c, 2)(1), "")))
        If request.ContentType?.StartsWith("application/x-www-form-urlencoded") Then
            AddValues(HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd()))
        ElseIf request.ContentType?.StartsWith("multipart/form-data") Then
            Dim content As New StreamContent(request.InputStream)
            content.Headers.TryAddWithoutValidation("Content-Type", request.ContentType)
            For Each part In content.ReadAsMultipartAsync().Result.Contents
                Dim key = part.Headers.ContentDisposition.Name.Trim(""""c)
                Dim fileName = part.Headers.ContentDisposition.FileName?.Trim(""""c)
                If fileName Is Nothing Then
                    Values(key) = part.ReadAsStringAsync().Result
                Else
                    Contents((key, fileName)) = part.ReadAsByteArrayAsync().Result
                    If Not Files.ContainsKey(key) Then Files(key) = New List(Of String)
                    Files(key).Add(fileName)
                End If
            Next
        End If
    End Sub

    Public Sub SaveFile(key As String, fileName As String, path As String)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllBytes(path, Contents((key, fileName)))
    End Sub

    Private Sub AddValues(form As Specialized.NameValueCollection)
        For Each key As String In form
            Values(key) = form(key)
        Next
    End Sub

    Public Sub WriteString(text As String)
        Reply.Append(text)
    End Sub
End Class
