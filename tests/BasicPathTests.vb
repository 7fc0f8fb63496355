''' <summary>
''' Each test posts form fields through Server's Ask or AskJson and checks the reply, or for the
''' data source test the database file itself. All tests share one program and one database, and
''' they run one at a time. So each test adds rows under names of its own, such as login-user or
''' psd-user. Tests that read tables other tests also fill check only the newest rows, with
''' TakeLast, Take or a filter, and never the whole reply. The 订单 rows come from Server and no test
''' here adds to them.
''' </summary>
Public Class BasicPathTests

    ''' <summary>
    ''' Gives the named field of every row as text, in reply order; a row without that field throws.
    ''' </summary>
    Private Shared Function Column(rows As JToken, key As String) As String()
        Return rows.Select(Function(r) r(key).ToString()).ToArray()
    End Function

    <Fact>
    Sub TableJsonWritesDatesByDayOnlyBeside产品ID()
        ' The dates differ with the columns asked for: beside 产品ID, 日期 comes by day only, as
        ' 2026-01-01, and without 产品ID it keeps its time, as 2026-01-01 00:00:00.
        Dim withProduct = AskJson("dataList", "tablename", "订单", "cols", "产品ID,日期,数量")
        Assert.Equal({"P1", "2026-01-01", "10"}, withProduct(0).Values().Select(Function(v) v.ToString()))
        Assert.Equal("2026-01-01 00:00:00", CStr(AskJson("dataList", "tablename", "订单", "cols", "客户ID,日期")(0)("日期")))
    End Sub

    <Fact>
    Sub DataSourceDdIs订单mdbInTheProjectFolder()
        ' The row goes in over HTTP and is then read straight from the SQLite file 订单.mdb in
        ' Folder. The id the reply gives is that row's _Identify there.
        Dim id = AskJson("appendRow", "tablename", "用户", "用户名", "dd-check", "密码", "x")("id")
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(Folder, "订单.mdb"))
            conn.Open()
            Dim cmd = conn.CreateCommand()
            cmd.CommandText = "select 用户名 from 用户 where _Identify = " & id.ToString()
            Assert.Equal("dd-check", CStr(cmd.ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Sub DataListGivesEveryRowByCols()
        Dim rows = AskJson("dataList", "tablename", "订单", "cols", "客户ID,数量")
        ' These are the five orders in the order Server entered them, since no test adds to 订单.
        Assert.Equal({"C1", "C2", "C1", "C3", "C1"}, Column(rows, "客户ID"))
        Assert.Equal({"10", "4", "2", "1", "2"}, Column(rows, "数量"))
    End Sub

    <Fact>
    Sub LoginCountsTheMatchingUsers()
        Ask("appendRow", "tablename", "用户", "用户名", "login-user", "密码", "secret")
        ' login replies with the number of users matching both name and password, as text.
        Assert.Equal("1", Ask("login", "user", "login-user", "password", "secret"))
        Assert.Equal("0", Ask("login", "user", "login-user", "password", "wrong"))
    End Sub

    <Fact>
    Sub GetAccorNamesEachRunOfFirstLevelMenus()
        ' Adds A, A, B, A; getAccor gives one name per run of equal neighbours, so A, B, A. Menus
        ' from other tests come earlier, hence TakeLast(3).
        For Each menu In {"accor-A", "accor-A", "accor-B", "accor-A"}
            Ask("appendRow", "tablename", "菜单", "一级菜单", menu, "二级菜单", "x")
        Next
        Dim names = AskJson("getAccor").Values(Of String)()
        Assert.Equal({"accor-A", "accor-B", "accor-A"}, names.TakeLast(3))
    End Sub

    <Fact>
    Sub GetMenuGivesTheItemsUnderTitleOrAll()
        Dim id = AskJson("appendRow", "tablename", "菜单", "一级菜单", "menu-A", "二级菜单", "a1", "小图标", "icon", "显示", "True")("id")
        Ask("appendRow", "tablename", "菜单", "一级菜单", "menu-B", "二级菜单", "b1")
        Dim items = AskJson("getMenu", "title", "menu-A")
        ' Only the menu-A row is given. Its fields are renamed: 一级菜单 becomes menu_1, 二级菜单 text,
        ' 小图标 iconCls and 显示 show. Columns never set come back as empty strings.
        Assert.Equal(JToken.Parse($"[{{""id"":""{id}"",""menu_1"":""menu-A"",""text"":""a1"",""users"":"""",""iconCls"":""icon"",""icon_large"":"""",""show"":""True""}}]"), items, JToken.EqualityComparer)
        Assert.Contains("menu-B", Column(AskJson("getMenu"), "menu_1"))
    End Sub

    <Fact>
    Sub GetMsgGivesTheNewest10ThatTheUserMaySee()
        For i = 1 To 11
            ' i Mod 3 gives receivers m1 ann,bob, m2 none, m3 carl, m4 ann,bob, and so on. When
            ' there is no receiver, 接收用户 is not posted at all.
            Dim receiver = {"carl", "ann,bob", ""}(i Mod 3)
            Dim form = {"tablename", "消息", "标题", "m" & i, "日期", $"2099-01-{i:00}"}
            Ask("appendRow", If(receiver = "", form, form.Concat({"接收用户", receiver}).ToArray()))
        Next
        ' The 2099 dates put these messages ahead of any others. admin gets the newest ten, so m1
        ' is dropped. bob gets the unaddressed ones and those naming bob, but not m9, m6 or m3,
        ' which are for carl. Messages from other tests may follow, hence Take(8).
        Assert.Equal({"m11", "m10", "m9", "m8", "m7", "m6", "m5", "m4", "m3", "m2"}, Column(AskJson("getMsg", "user", "admin"), "title"))
        Assert.Equal({"m11", "m10", "m8", "m7", "m5", "m4", "m2", "m1"}, Column(AskJson("getMsg", "user", "bob"), "title").Take(8))
    End Sub

    <Fact>
    Sub GetLogsGivesTheUsersNewest8()
        For i = 1 To 9
            Ask("appendRow", "tablename", "日志", "用户", "log-reader", "日期", $"2026-01-0{i} 08:00:00", "项目", "x" & i)
        Next
        Dim logs = AskJson("getLogs", "user", "log-reader")
        ' Nine logs dated the 1st to the 9th give the newest eight, newest first, so x1 is
        ' dropped; date keeps its time.
        Assert.Equal({"x9", "x8", "x7", "x6", "x5", "x4", "x3", "x2"}, Column(logs, "content"))
        Assert.Equal("2026-01-09 08:00:00", CStr(logs(0)("date")))
    End Sub

    <Fact>
    Sub LogsAddsAnEntryWithTheCallersAddress()
        ' xm becomes the content; ip is the caller's address with its port, and date is the time
        ' of the call.
        Ask("logs", "user", "log-writer", "xm", "登录")
        Dim entry = AskJson("getLogs", "user", "log-writer").Single()
        Assert.Equal("登录", CStr(entry("content")))
        Assert.StartsWith("127.0.0.1:", entry("ip").ToString())
        Assert.InRange(Date.Parse(entry("date")), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Sub UpdateBtnShowSetsEachRowsShow()
        Dim ids = {"show-1", "show-2"}.Select(Function(m) AskJson("appendRow", "tablename", "菜单", "一级菜单", "show", "二级菜单", m, "显示", "True")("id").ToString()).ToArray()
        ' rows is a JSON array of id and show pairs with the ids unquoted. Each row's 显示 is set to
        ' its own value.
        Ask("updateBtnShow", "rows", $"[{{""id"":{ids(0)},""show"":false}},{{""id"":{ids(1)},""show"":true}}]")
        Assert.Equal({"False", "True"}, Column(AskJson("getMenu", "title", "show"), "show"))
    End Sub

    <Fact>
    Sub UpdatePsdChangesThePassword()
        Ask("appendRow", "tablename", "用户", "用户名", "psd-user", "密码", "old")
        Ask("updatePsd", "user", "psd-user", "psd", "new")
        Assert.Equal("1", Ask("login", "user", "psd-user", "password", "new"))
        Assert.Equal("0", Ask("login", "user", "psd-user", "password", "old"))
    End Sub

    <Fact>
    Sub AppendRowReturnsTheRowIdFirst()
        Dim row As JObject = AskJson("appendRow", "tablename", "用户", "用户名", "O'Neil", "密码", "p")
        ' The reply starts with id, then gives the posted columns in form order. The apostrophe in
        ' O'Neil survives both the insert and the login match.
        Assert.Equal({"id", "用户名", "密码"}, row.Properties().Select(Function(p) p.Name))
        Assert.Equal("O'Neil", CStr(row("用户名")))
        Assert.Equal("1", Ask("login", "user", "O'Neil", "password", "p"))
    End Sub

    <Fact>
    Sub UpdateRowSetsEveryGivenColumnAndEmptyToNull()
        Dim id = AskJson("appendRow", "tablename", "用户", "用户名", "row-user", "密码", "p")("id").ToString()
        ' An empty 密码 is stored as null; the check below finds the row only if both the rename and
        ' the null took.
        Ask("updateRow", "tablename", "用户", "id", id, "用户名", "row-user-2", "密码", "")
        Dim found = AskJson("getTableData", "tablename", "用户", "cols", "用户名", "tj", $"_identify={id} and 密码 is null")
        Assert.Equal("row-user-2", CStr(found("rows").Single()("用户名")))
    End Sub

    <Fact>
    Sub DeleteRowDeletesTheRowsAndCountsThem()
        ' The Select is lazy: the two rows are appended only when String.Join enumerates ids, just
        ' before deleteRow. Enumerating it again would append two more.
        Dim ids = {"del-1", "del-2"}.Select(Function(u) AskJson("appendRow", "tablename", "用户", "用户名", u)("id").ToString())
        ' The reply counts the deleted rows and ends with a space.
        Assert.Equal("共2条数据被删除! ", Ask("deleteRow", "tablename", "用户", "ids", String.Join(",", ids)))
        Assert.Equal("0", CStr(AskJson("getTableData", "tablename", "用户", "cols", "用户名", "tj", "用户名 like 'del-%'")("total")))
    End Sub

    <Fact>
    Sub SaveMsgInsertsThenUpdatesWithTheId()
        ' Without an id saveMsg inserts; with the id it gave back, it updates that same row and
        ' replies with the new 内容.
        Dim saved = AskJson("saveMsg", "标题", "hello", "内容", "first")
        Dim updated = AskJson("saveMsg", "id", saved("id").ToString(), "标题", "hello", "内容", "second")
        Assert.Equal(saved("id"), updated("id"))
        Assert.Equal("second", CStr(updated("内容")))
        Assert.Equal("second", CStr(AskJson("getTableData", "tablename", "消息", "cols", "内容", "tj", "_identify=" & saved("id").ToString())("rows")(0)("内容")))
    End Sub

End Class
