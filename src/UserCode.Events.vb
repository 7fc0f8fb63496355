Option Compare Text

Imports Foxtable
Imports Newtonsoft.Json.Linq

Partial Public Module UserCode

    ''' <summary>
    ''' Start passes in the current folder, ending in a separator, so the file name is appended
    ''' directly. The Data Source part of this string becomes the connection "dd", which every
    ''' command in HttpRequest uses.
    ''' </summary>
    Sub BeforeConnectOuterDataSource(ByVal e As BeforeConnectOuterDataSourceEventArgs)
        e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & e.ProjectPath & "订单.mdb;Persist Security Info=False"
    End Sub

    ''' <summary>
    ''' One shared command on "dd" serves whichever case e.Path selects. Most cases answer with JSON
    ''' built by the "tableJson" function that Start registers (GetJson) and then packed by
    ''' CompressJson. jsona and jo are scratch values that a case may fill. A path matching no case,
    ''' and the logs, updateBtnShow, updatePsd and updateRow cases, write no reply.
    ''' </summary>
    Sub HttpRequest(ByVal e As RequestEventArgs)
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "dd"
        Dim jsona As New JArray
        Dim jo As New JObject

        ' With Option Compare Text, the string cases match without regard to case, so "DATALIST"
        ' selects dataList.
        Select Case e.Path


            Case "dataList"
                ' The same cols string is passed as both the keys and the source columns, so each
                ' JSON key equals its column name; "a,b" gives objects like {"a":…,"b":…}.
                cmd.CommandText = "select * from " & SqlName(e.Values("tablename"))
                Dim dt3 As DataTable = cmd.ExecuteReader(False)
                Dim ja As JArray = Functions.Execute("tableJson", dt3, e.Values("cols"), e.Values("cols"))
                e.WriteString(HttpFunctions.CompressJson(ja))

            Case "login"
                ' The ? markers take the parameters in the order they are added. The names given
                ' to Add play no part in that binding.
                cmd.CommandText = "select * from 用户 where 用户名=? and 密码=?"
                cmd.Parameters.Add("@user", e.Values("user"))
                cmd.Parameters.Add("@password", e.Values("password"))
                Dim dt As DataTable = cmd.ExecuteReader(False)
                ' Replies with the number of matching rows as text: "0" when the user and password
                ' do not match.
                e.WriteString(dt.DataRows.Count)


            Case "getAccor"
                cmd.CommandText = "select * from 菜单 order by [_identify]"
                Dim dt As DataTable = cmd.ExecuteReader(False)
                Dim lef As String
                For Each dr As DataRow In dt.DataRows
                    ' lef starts as Nothing, which compares equal to "", so the first row is added
                    ' unless its value is empty. Only adjacent repeats are merged: rows A, A, B, A
                    ' give ["A","B","A"].
                    If dr("一级菜单") <> lef Then
                        jsona.Add(dr("一级菜单"))
                        lef = dr("一级菜单")
                    End If
                Next
                e.WriteString(HttpFunctions.CompressJson(jsona))

            Case "getMenu"
                cmd.CommandText = "select * from 菜单"
                ' Without a title, every menu row is returned.
                If e.Values.ContainsKey("title") Then
                    cmd.CommandText &= " where 一级菜单=?"
                    cmd.Parameters.Add("@title", e.Values("title"))
                End If
                cmd.CommandText &= " order by [_identify]"
                Dim dt As DataTable = cmd.ExecuteReader(False)
                ' Keys and columns pair by position: id comes from _identify, menu_1 from 一级菜单,
                ' and so on.
                Dim ja As JArray = Functions.Execute("tableJson", dt, "id,menu_1,text,users,iconCls,icon_large,show", "_identify,一级菜单,二级菜单,授权用户,小图标,大图标,显示")
                e.WriteString(HttpFunctions.CompressJson(ja))


            Case "newData"
                Dim tjb As New SQLGroupTableBuilder("tjb", "订单")
                tjb.ConnectionName = "dd"
                ' Joins 产品 on 产品ID so that rows can be grouped by 产品名称.
                tjb.AddTable("订单", "产品ID", "产品", "产品ID")
                tjb.Groups.AddDef("产品名称")
                tjb.Totals.AddDef("数量")
                ' Example: 数量 10, 单价 5 and 折扣 0.2 give 10 × 5 × 0.8 = 40 for that order line.
                tjb.Totals.AddExp("金额", "数量 * 单价 * (1 - 折扣)")
                Dim Tabl As DataTable = tjb.Build(True)

                Dim ja As JArray = Functions.Execute("tableJson", Tabl, "cp,sl,je", "产品名称,数量,金额")
                e.WriteString(HttpFunctions.CompressJson(ja))


            Case "getMsg"
                ' "1=1" lets admin see every message. Under Option Compare Text, any casing of
                ' "admin" counts.
                Dim filter As String = "1=1"
                If e.Values("user") <> "admin" Then
                    ' Other users see messages with no 接收用户, or whose 接收用户 contains their name
                    ' anywhere, since the name is wrapped in % on both sides.
                    filter = "接收用户 Is null Or 接收用户 Like ?"
                    cmd.Parameters.Add("@user", "%" & e.Values("user") & "%")
                End If
                ' Newest first, at most 10.
                cmd.CommandText = "select top 10 * from 消息 where " & filter & " order by 日期 desc"
                Dim dt As DataTable = cmd.ExecuteReader(False)
                Dim ja As JArray = Functions.Execute("tableJson", dt, "id,title,content,date,user", "_identify,标题,内容,日期,用户")
                e.WriteString(HttpFunctions.CompressJson(ja))

            Case "getLogs"
                cmd.CommandText = "select top 8 * from 日志 where 用户=? order by 日期 desc"
                cmd.Parameters.Add("@user", e.Values("user"))
                Dim dt As DataTable = cmd.ExecuteReader(False)
                Dim ja As JArray = Functions.Execute("tableJson", dt, "date,content,ip", "日期,项目,ip")
                e.WriteString(HttpFunctions.CompressJson(ja))

            Case "logs"
                ' Now() is written in the culture that Start sets, so the stored text sorts by
                ' time. The client's endpoint text includes its port.
                cmd.CommandText = "insert into 日志(用户,日期,项目,ip) values(?,'" & Now() & "',?,'" & e.Request.RemoteEndPoint.ToString & "')"
                cmd.Parameters.Add("@user", e.Values("user"))
                cmd.Parameters.Add("@xm", e.Values("xm"))
                cmd.ExecuteNonQuery()


            Case "updateBtnShow"
                Dim rows As String = e.Values("rows")
                Dim listdata As JArray = JArray.Parse(rows)
                Dim show As Integer
                For i As Integer = 0 To listdata.Count - 1
                    ' The rows value is a JSON array of {id, show}. "True" stores -1 and anything
                    ' else stores 0, the true and false values used by Access.
                    show = IIf(listdata(i)("show") = "True", -1, 0)
                    cmd.CommandText = "update 菜单 set 显示=" & show & " where [_identify]=?"
                    ' The same command is reused for each row, so the previous row's id must be
                    ' cleared, or it would fill the ? again.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("@id", listdata(i)("id").ToString)
                    cmd.ExecuteNonQuery()
                Next
            Case "updatePsd"
                cmd.CommandText = "update 用户 set 密码=? where 用户名=?"
                cmd.Parameters.Add("@psd", e.Values("psd"))
                cmd.Parameters.Add("@user", e.Values("user"))
                cmd.ExecuteNonQuery()

            Case "getTableTitles"
                Dim cols As String = e.Values("cols")
                Dim tablename As String = e.Values("tablename")
                ' The condition asks for rows whose [_identify] is null. What is used is the
                ' column list and each column's kind, which set the editor and alignment below.
                cmd.CommandText = "select " & SqlNames(cols) & " from " & SqlName(tablename) & " where [_identify] is null"
                Dim dt As DataTable = cmd.ExecuteReader(False)

                Dim jjj As Integer = 0
                For Each col As DataCol In dt.DataCols
                    jsona.Add(New JObject)
                    jsona(jjj)("field") = col.Name
                    jsona(jjj)("title") = col.Name
                    jsona(jjj)("halign") = "center"
                    If col.IsDate Then
                        jsona(jjj)("editor") = "datebox"
                        jsona(jjj)("align") = "center"
                    ElseIf col.IsNumeric Then
                        jsona(jjj)("editor") = "numberbox"
                        jsona(jjj)("align") = "right"
                    ElseIf col.IsBoolean Then
                        jsona(jjj)("editor") = "checkbox"
                        jsona(jjj)("align") = "center"
                    Else
                        jsona(jjj)("editor") = "textbox"
                        jsona(jjj)("align") = "left"
                    End If
                    jsona(jjj)("sortable") = True.ToString
                    ' The widths share 94% equally: 4 columns give "23.5%" each.
                    jsona(jjj)("width") = 94 / dt.DataCols.Count & "%"

                    jjj += 1
                Next
                ' Wrapping in brackets and parsing again nests the column list inside an outer
                ' array, so the reply looks like [[{…},{…}]].
                jsona = JArray.Parse("[" & jsona.ToString & "]")
                e.WriteString(HttpFunctions.CompressJson(jsona))

            Case "getTableData"

                Dim cols As String = e.Values("cols")
                Dim tablename As String = e.Values("tablename")
                ' Ensures every row carries its id: "a,b" becomes "[_identify],a,b". IndexOf is
                ' case-sensitive and is not affected by Option Compare.
                If cols.IndexOf("_identify") = -1 Then
                    cols = "[_identify]," & cols
                End If
                ' This select only fixes the columns. Load below selects again, using the filter,
                ' order and page set on dt.
                cmd.CommandText = "select " & SqlNames(cols) & " from " & SqlName(tablename) & " where [_identify] Is null"
                Dim dt As DataTable = cmd.ExecuteReader(False)
                '装载过滤条件 
                Dim tj As String = ""
                If e.Values.ContainsKey("tj") Then
                    tj = e.Values("tj")
                End If
                ' tj is the client's condition text. When it is empty, no filter is applied.
                dt.LoadFilter = tj
                '装载排序字段
                Dim paixu As String = ""
                Dim sorts As String()
                Dim sort As String()
                If e.Values.ContainsKey("sort") Then
                    ' sort and order pair by position: "a,b" with "desc,asc" gives "[a] desc,[b]
                    ' asc". Any value other than desc gives asc. order needs at least as many
                    ' entries as sort.
                    sorts = e.Values("sort").Split(",")
                    sort = e.Values("order").Split(",")
                    For i As Integer = 0 To sorts.Length - 1

                        paixu &= SqlName(sorts(i)) & " " & IIf(sort(i) = "desc", "desc", "asc") & ","
                    Next
                    paixu = paixu.TrimEnd(",")
                End If
                dt.LoadOrder = paixu
                ' The client counts pages from 1 and LoadPage from 0: page 3 with rows 20 gives
                ' LoadPage 2 and LoadTop 20.
                If e.Values.ContainsKey("page") Then
                    dt.LoadPage = e.Values("page") - 1
                    dt.LoadTop = e.Values("rows")
                    '跳跃索引 
                    dt.LoadOver = ""
                    ' LoadOrder is non-empty only when a sort was given, so sorts and sort are
                    ' filled here.
                    If dt.LoadOrder > "" Then
                        'LoadOver是跳跃值,假如设置了排序,则取第一个排序字段
                        dt.LoadOver = sorts(0)
                        dt.LoadReverse = (sort(0) = "desc") '设置反向排序 
                    End If
                Else
                    dt.LoadPage = 0
                    ' Nothing gives LoadTop 0, so every matching row is loaded.
                    dt.LoadTop = Nothing
                End If
                dt.Load()
                ' "[_identify],a" gives keys "id,a" from columns "_identify,a". If the client
                ' wrote _identify without brackets, neither Replace matches and the key stays
                ' _identify.
                Dim ja As JArray = Functions.Execute("tableJson", dt, cols.Replace("[_identify]", "id"), cols.Replace("[_identify]", "_identify"))
                ' total counts every row matching tj, not just this page, so the client can count
                ' its pages.
                jo("total") = dt.SQLCompute("Count(*)", tj).ToString
                jo("rows") = ja
                e.WriteString(HttpFunctions.CompressJson(jo))

            Case "appendRow"
                Dim cols As String
                Dim value As String
                Dim tablename As String
                tablename = SqlName(e.Values("tablename"))
                ' Every request key except tablename becomes a column. Names and values are built
                ' in the same loop, so they stay in the same order. A quote is doubled, so O'Brien
                ' is written as 'O''Brien'.
                For Each key As String In e.Values.Keys
                    If key <> "tablename" Then
                        cols &= "," & key
                        value &= ",'" & e.Values(key).Replace("'", "''") & "'"
                    End If
                Next

                cmd.CommandText = "insert into " & tablename & "(" & SqlNames(cols.TrimStart(",")) & ") values(" & value.TrimStart(",") & ")"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "select max([_identify]) from " & tablename
                ' ExecuteScalar runs before this assignment, so it still executes the max query.
                ' The highest _identify is taken as the row just inserted.
                cmd.CommandText = "select * from " & tablename & " where [_identify] = " & cmd.ExecuteScalar
                Dim dt As DataTable = cmd.ExecuteReader(False)
                ' cols begins with a comma, so ",a,b" gives keys "id,a,b" from columns
                ' "_identify,a,b".
                Dim ja As JArray = Functions.Execute("tableJson", dt, "id" & cols, "_identify" & cols)
                jo = ja(0)
                e.WriteString(HttpFunctions.CompressJson(jo))

            Case "updateRow"
                Dim sets As String
                For Each key As String In e.Values.Keys
                    If key <> "tablename" And key <> "id" Then
                        ' An empty value stores null rather than an empty string.
                        If e.Values(key) = "" Then
                            sets &= SqlName(key) & " = null,"
                        Else
                            sets &= SqlName(key) & "='" & e.Values(key).Replace("'", "''") & "',"
                        End If
                    End If
                Next
                ' When only tablename and id were sent, nothing is updated.
                If sets <> "" Then
                    cmd.CommandText = "update " & SqlName(e.Values("tablename")) & " set " & sets.TrimEnd(",") & " where [_identify]=?"
                    cmd.Parameters.Add("@id", e.Values("id"))
                    cmd.ExecuteNonQuery()
                End If

            Case "deleteRow"
                Dim ids() As String = e.Values("ids").Split(",")
                ' One ? per id: "3,5,9" gives "in (?,?,?)", bound to @id0, @id1 and @id2 in that
                ' order.
                cmd.CommandText = "delete from " & SqlName(e.Values("tablename")) & " where [_identify] in (" & String.Join(",", ids.Select(Function(id) "?")) & ")"
                For i As Integer = 0 To ids.Length - 1
                    cmd.Parameters.Add("@id" & i, ids(i))
                Next
                Dim ii As Integer = cmd.ExecuteNonQuery()
                e.WriteString("共" & ii & "条数据被删除! ")

            Case "upload"
                Dim returnStr As New System.Text.StringBuilder
                '处理上传过来的文件 
                For Each key As String In e.Files.Keys
                    returnStr.AppendLine("已经上传" & e.Files(key).Count & "个图片文件:</br>")
                    For Each Filename As String In e.Files(key)
                        returnStr.AppendLine(Filename & "<br>")
                        '处理文件,将文件从临时目录拷到网站根目录下的images目录
                        e.SaveFile(key, Filename, HttpServer.WebPath & "/images/" & Path.GetFileName(Filename))
                    Next
                    returnStr.AppendLine("<br>")
                Next
                returnStr.AppendLine("以上文件已经由服务器已正确接收并保存!")
                e.WriteString(returnStr.ToString())


            Case "saveMsg"
                Dim set_ment As String
                Dim cols_ment As String
                For Each col As String In e.Values.Keys
                    ' The presence of id chooses between update and insert. It is the same on
                    ' every pass, so each key goes through the same branch.
                    If e.Values.ContainsKey("id") Then '如果是修改工单就执行if,
                        ' 日期 is excluded because the update below always sets it to Now().
                        If col <> "id" And col <> "日期" Then
                            set_ment &= SqlName(col) & "='" & e.Values(col).Replace("'", "''") & "',"
                        End If
                    Else
                        cols_ment &= SqlName(col) & ","
                        set_ment &= "'" & e.Values(col).Replace("'", "''") & "',"
                    End If
                Next
                Dim _identify As Integer
                If e.Values.ContainsKey("id") Then '如果是修改就执行if,如果是新加的话就执行else
                    _identify = e.Values("id")
                    ' set_ment ends with a comma, so appending 日期 completes the list. id became an
                    ' Integer above, so an id that is not a number throws there.
                    cmd.CommandText = "update 消息 set " & set_ment & "日期='" & Now() & "' where [_identify]=" & _identify
                    cmd.ExecuteNonQuery()
                Else
                    ' Both lists end with a comma, which 日期 and its value complete.
                    cmd.CommandText = "insert into 消息(" & cols_ment & "日期) values(" & set_ment & "'" & Now() & "')"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "select max([_identify]) from 消息"
                    _identify = cmd.ExecuteScalar
                End If
                cmd.CommandText = "select * from 消息 where [_identify]=" & _identify
                Dim _dt As DataTable = cmd.ExecuteReader(False)
                jo("id") = _identify
                For Each col As DataCol In _dt.DataCols
                    ' The reply carries the stored row with every value as text, and with
                    ' _identify renamed to id.
                    If col.Name = "_identify" Then
                        jo("id") = _dt.DataRows(0).Item(col.Name).ToString
                    Else
                        jo(col.Name) = _dt.DataRows(0).Item(col.Name).ToString
                    End If
                Next
                e.WriteString(HttpFunctions.CompressJson(jo))

            Case "treedata"
                Dim ja As New JArray
                ' Builds a two-level tree: pairs (1,A), (1,B) and (2,A) give 1 with children A and
                ' B, and 2 with child A.
                cmd.CommandText = "select distinct 产品ID,客户ID from 订单"
                Dim dt3 As DataTable = cmd.ExecuteReader(False)
                Dim c() As String = dt3.SQLGetComboListString("产品ID").Split("|")
                For i As Integer = 0 To c.Length - 1
                    ja.Add(New JObject)
                    ja(i)("text") = c(i)
                    Dim cs As New JArray
                    Dim cd() As String = dt3.SQLGetComboListString("客户ID", "产品ID='" & c(i) & "'").Split("|")
                    For ii As Integer = 0 To cd.Length - 1
                        cs.Add(New JObject)
                        cs(ii)("text") = cd(ii)
                    Next
                    ja(i)("children") = cs
                Next
                e.WriteString(HttpFunctions.CompressJson(ja))


            Case "getGroupTable"
                Dim tjb As New SQLGroupTableBuilder("tjb", "订单")
                tjb.ConnectionName = "dd"
                ' group and total are comma lists. 金额 is computed from its expression; every other
                ' total is a column. Each total's column is named with "_值", while its caption
                ' stays plain: "数量" gives the column 数量_值.
                Dim groups() As String = e.Values("group").Split(",")
                For Each group As String In groups
                    tjb.Groups.AddDef(group)
                Next
                Dim totals() As String = e.Values("total").Split(",")
                For Each total As String In totals
                    If total = "金额" Then
                        tjb.Totals.AddExp(total, "数量 * 单价 * (1-折扣)", total & "_值")
                    Else
                        tjb.Totals.AddDef(total, , total & "_值")
                    End If
                Next
                tjb.VerticalTotal = True '是否合计 
                tjb.GrandProportion = True '总比例 
                Dim Tabl As DataTable = tjb.Build(True)
                Dim ii As Integer = 0
                Dim cols As String
                For Each col As DataCol In Tabl.DataCols
                    jsona.Add(New JObject)
                    jsona(ii)("field") = col.Name
                    jsona(ii)("title") = col.Caption
                    jsona(ii)("halign") = "center"
                    ' Group columns keep their default alignment; totals and shares are
                    ' right-aligned.
                    If Array.IndexOf(groups, col.Name) = -1 Then jsona(ii)("align") = "right"
                    jsona(ii)("width") = 94 / Tabl.DataCols.Count & "%"

                    ii += 1
                    cols &= col.Name & ","
                Next
                jo("titles") = JArray.Parse("[" & jsona.ToString & "]")
                ' The keys are the built table's own column names, including any total and
                ' proportion columns it added.
                Dim jr As JArray = Functions.Execute("tableJson", Tabl, cols.TrimEnd(","), cols.TrimEnd(","))
                jo("rows") = jr
                e.WriteString(HttpFunctions.CompressJson(jo))

            Case "getCrossTable"
                Dim tjb As New SQLCrossTableBuilder("tjb", "订单")
                tjb.ConnectionName = "dd"
                tjb.HGroups.AddDef(e.Values("hgroup"))
                ' Each value of the vertical group becomes a column named by the pattern: the
                ' value 3 gives "3_数量".
                tjb.VGroups.AddDef(e.Values("vgroup"), "{0}_数量") ' 纵向分组
                tjb.Totals.AddDef("数量", "数量") ' 统计数量
                tjb.HorizontalTotal = True '横向合计 
                tjb.VerticalTotal = True '纵向合计 
                tjb.HorizontalProportion = True '横向比例 
                tjb.VerticalProportion = True '纵向比例 
                Dim Tabl As DataTable = tjb.Build(True)
                Dim ii As Integer = 0
                Dim cols As String
                For Each col As DataCol In Tabl.DataCols
                    jsona.Add(New JObject)
                    jsona(ii)("field") = col.Name
                    jsona(ii)("title") = col.Caption
                    jsona(ii)("halign") = "center"
                    If col.Name <> e.Values("hgroup") Then jsona(ii)("align") = "right"
                    ii += 1
                    cols &= col.Name & ","
                Next
                ' Unlike getGroupTable, the titles here are not wrapped in an outer array.
                jo("titles") = jsona
                Dim jr As JArray = Functions.Execute("tableJson", Tabl, cols.TrimEnd(","), cols.TrimEnd(","))
                jo("rows") = jr
                e.WriteString(HttpFunctions.CompressJson(jo))

        End Select

    End Sub

    ' A table or column name from a request, in brackets; a name that still holds ] is refused.
    Function SqlName(ByVal name As String) As String
        ' Spaces and any leading [ or trailing ] are trimmed before the brackets are added: " [a
        ' b] " gives "[a b]", and "x]y" throws.
        name = name.Trim().TrimStart("[").TrimEnd("]")
        If name.Contains("]") Then Throw New ArgumentException("无效的名称: " & name)
        Return "[" & name & "]"
    End Function

    ' Names from a request, by commas, each in brackets.
    Function SqlNames(ByVal names As String) As String
        ' "a, b" gives "[a],[b]". An empty piece gives "[]".
        Return String.Join(",", names.Split(",").Select(AddressOf SqlName))
    End Function
End Module
