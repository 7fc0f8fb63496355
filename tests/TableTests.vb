' The query, grouped and cross tables over the orders that Server enters.
Public Class TableTests

    <Fact>
    Sub GetTableTitlesGivesEditorAndAlignByType()
        ' The first element of the reply is the column list. Text, date and number columns get
        ' textbox/left, datebox/center and numberbox/right.
        Dim titles = AskJson("getTableTitles", "tablename", "订单", "cols", "产品ID,日期,数量")(0)
        Assert.Equal({"textbox", "datebox", "numberbox"}, titles.Select(Function(t) CStr(t("editor"))))
        Assert.Equal({"left", "center", "right"}, titles.Select(Function(t) CStr(t("align"))))
        ' Every value, sortable included, is written as a string, and width is a percent string.
        ' The exact text also fixes the key order.
        Assert.Equal("{""field"":""日期"",""title"":""日期"",""halign"":""center"",""editor"":""datebox"",""align"":""center"",""sortable"":""True"",""width"":""31.333333333333332%""}", titles(1).ToString(Newtonsoft.Json.Formatting.None))
        ' The 显示 column of 菜单 is edited with a checkbox.
        Assert.Equal("checkbox", CStr(AskJson("getTableTitles", "tablename", "菜单", "cols", "显示")(0)(0)("editor")))
    End Sub

    <Fact>
    Sub GetTableDataCountsAndGivesTheRowsPassingTj()
        ' total is the first key, so splitting on commas leaves it alone in the first piece; it
        ' counts all five orders.
        Assert.Equal("{""total"":""5""", Ask("getTableData", "tablename", "订单", "cols", "数量").Split(",")(0))
        ' Only the first two orders are for P1. Ids 1 and 2 hold only because Server's orders were
        ' the first rows of 订单.
        Assert.Equal("{""total"":""2"",""rows"":[{""id"":""1"",""客户ID"":""C1""},{""id"":""2"",""客户ID"":""C2""}]}",
                     Ask("getTableData", "tablename", "订单", "cols", "客户ID", "tj", "产品ID='P1'"))
    End Sub

    <Fact>
    Sub GetTableDataGivesThePageInTheOrder()
        ' By 日期 descending the ids run 5, 4, 3, 2, 1, so page 2 of size 2 is 3 and 2. total still
        ' counts all rows, not the page.
        Dim page = AskJson("getTableData", "tablename", "订单", "cols", "日期", "sort", "日期", "order", "desc", "page", "2", "rows", "2")
        Assert.Equal("5", CStr(page("total")))
        Assert.Equal({"3", "2"}, page("rows").Select(Function(r) CStr(r("id"))))
    End Sub

    <Fact>
    Sub TreedataGivesEachProductWithItsCustomers()
        ' Customers are given once per product: P2's two C1 orders make one child.
        Assert.Equal("[{""text"":""P1"",""children"":[{""text"":""C1""},{""text"":""C2""}]},{""text"":""P2"",""children"":[{""text"":""C1""}]},{""text"":""P3"",""children"":[{""text"":""C3""}]}]", Ask("treedata"))
    End Sub

    <Fact>
    Sub NewDataSumsQuantityAndAmountPerProductName()
        ' je is 数量×单价×(1−折扣) summed per product name. For 笔 that is 10×5×1 + 4×5×0.5 = 60, and for
        ' 纸 2×20×0.9 + 2×20×0.5 = 56.
        Assert.Equal("[{""cp"":""墨"",""sl"":""1"",""je"":""100""},{""cp"":""笔"",""sl"":""14"",""je"":""60""},{""cp"":""纸"",""sl"":""4"",""je"":""56""}]", Ask("newData"))
    End Sub

    <Fact>
    Sub GetGroupTableGivesTotalsTheirSharesAndA合计Row()
        Dim table = AskJson("getGroupTable", "group", "客户ID", "total", "数量,金额")
        Assert.Equal({"客户ID", "数量", "数量_比例", "金额", "金额_比例"}, table("titles")(0).Select(Function(t) CStr(t("title"))))
        Dim rows = table("rows")
        ' C1 has 数量 10+2+2 = 14 and 金额 50+36+20 = 106, against totals 19 and 216. Row fields take
        ' _值, unlike the titles.
        Assert.Equal({"C1", "14", "106"}, {rows(0)("客户ID"), rows(0)("数量_值"), rows(0)("金额_值")}.Select(Function(v) CStr(v)))
        Assert.Equal(106 / 216, CDbl(rows(0)("金额_值_比例")))
        ' The fourth row is 合计, holding the sums, each with share 1.
        Assert.Equal({"合计", "19", "1", "216", "1"}, rows(3).Values().Select(Function(v) CStr(v)))
    End Sub

    <Fact>
    Sub GetCrossTableGivesAColumnPerValueWithTotalsAndShares()
        Dim table = AskJson("getCrossTable", "hgroup", "产品ID", "vgroup", "客户ID")
        Assert.Equal({"产品ID", "C1_数量", "C1_数量_横向比例", "C1_数量_纵向比例", "C2_数量"}, table("titles").Take(5).Select(Function(t) CStr(t("field"))))
        Dim p1 = table("rows")(0), total = table("rows")(3)
        Assert.Equal({"P1", "10", "4", "0", "14"}, {"产品ID", "C1_数量", "C2_数量", "C3_数量", "合计"}.Select(Function(c) CStr(p1(c))))
        ' P1 has C1 10 out of a row total of 14 (10+4+0). The C1 column also totals 14 (10+2+2),
        ' so both shares are 10/14.
        Assert.Equal({10 / 14, 10 / 14}, {CDbl(p1("C1_数量_横向比例")), CDbl(p1("C1_数量_纵向比例"))})
        Assert.Equal({"合计", "14", "19"}, {"产品ID", "C1_数量", "合计"}.Select(Function(c) CStr(total(c))))
    End Sub

    <Fact>
    Sub UploadSavesEachFileIntoWebImages()
        Dim form As New MultipartFormDataContent
        Dim files = {("pics", "a.png", New Byte() {0, 255, 1}), ("pics", "photos/b.png", New Byte() {2}), ("docs", "c.txt", New Byte() {3, 4})}
        For Each f In files
            ' Two files share the field pics, and b.png is sent with a folder in its name.
            form.Add(New ByteArrayContent(f.Item3), f.Item1, f.Item2)
        Next
        Dim reply = Upload("upload", form)
        For Each f In files
            Assert.Contains(f.Item2 & "<br>", reply)
            ' Each file lands in web/images under Folder by its bare file name, so photos/b.png
            ' becomes b.png, with its bytes unchanged. The reply lists each name as sent, followed
            ' by <br>.
            Assert.Equal(f.Item3, File.ReadAllBytes(Path.Combine(Folder, "web", "images", Path.GetFileName(f.Item2))))
        Next
    End Sub

End Class
