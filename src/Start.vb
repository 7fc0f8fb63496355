' The start: does the host's part when it opens this project (see README.md).
Public Module Program

    ''' <summary>Serves this project from the current folder on the prefix given, until stopped.</summary>
    Sub Main(args As String())
        Start(If(args.Length > 0, args(0), "http://localhost:8080/"))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Opens the project in the current folder and listens on the prefix.</summary>
    Public Sub Start(prefix As String)
        ' Dates go into the database as text: written so, they sort by time.
        Dim culture As CultureInfo = CultureInfo.CurrentCulture.Clone()
        culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
        culture.DateTimeFormat.LongTimePattern = "HH:mm:ss"
        CultureInfo.DefaultThreadCurrentCulture = culture
        CultureInfo.CurrentCulture = culture

        Dim e As New BeforeConnectOuterDataSourceEventArgs With {.ProjectPath = Directory.GetCurrentDirectory() & Path.DirectorySeparatorChar}
        UserCode.BeforeConnectOuterDataSource(e)
        Connections.Add("dd", e.ConnectionString)
        Dim cmd As New SQLCommand With {.ConnectionName = "dd", .CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))}
        cmd.ExecuteNonQuery()

        Functions.Add("tableJson", AddressOf UserCode.GetJson)
        HttpServer.WebPath = Path.Combine(e.ProjectPath, "web")
        HttpServer.Start(prefix, AddressOf UserCode.HttpRequest)
    End Sub

End Module
