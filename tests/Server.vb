' The tests share one program, started as its start does in a new project folder; they take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Server
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Client As New HttpClient
    Private ReadOnly Prefix As String = Start()

    Private Function Start() As String
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim prefix = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
        probe.Stop()
        Directory.SetCurrentDirectory(Folder)
        Program.Start(prefix)
        ' The orders that the read-only tests of 订单 and 产品 share.
        For Each order In {"P1,C1,2026-01-01,10,5,0", "P1,C2,2026-01-02,4,5,0.5", "P2,C1,2026-01-03,2,20,0.1", "P3,C3,2026-01-04,1,100,0", "P2,C1,2026-01-05,2,20,0.5"}
            Dim v = order.Split(","c)
            Post(prefix, "appendRow", "tablename", "订单", "产品ID", v(0), "客户ID", v(1), "日期", v(2), "数量", v(3), "单价", v(4), "折扣", v(5))
        Next
        For Each product In {"P1,笔", "P2,纸", "P3,墨"}
            Post(prefix, "appendRow", "tablename", "产品", "产品ID", product.Split(","c)(0), "产品名称", product.Split(","c)(1))
        Next
        Return prefix
    End Function

    Private Function Post(prefix As String, path As String, ParamArray form As String()) As String
        Dim pairs = Enumerable.Range(0, form.Length \ 2).Select(Function(i) KeyValuePair.Create(form(2 * i), form(2 * i + 1)))
        Return Client.PostAsync(prefix & path, New FormUrlEncodedContent(pairs)).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the form, given as name, value, name, value…, to the path and returns the reply.</summary>
    Public Function Ask(path As String, ParamArray form As String()) As String
        Return Post(Prefix, path, form)
    End Function

    Public Function AskJson(path As String, ParamArray form As String()) As JToken
        Return JToken.Parse(Ask(path, form))
    End Function

    ''' <summary>Posts a multipart form to the path and returns the reply.</summary>
    Public Function Upload(path As String, form As MultipartFormDataContent) As String
        Return Client.PostAsync(Prefix & path, form).Result.Content.ReadAsStringAsync().Result
    End Function
End Module
