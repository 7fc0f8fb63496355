' Stand-in for the Foxtable host's grouped and cross table builders: one grouped select on the
' database, the rest done on its result.
Public Class SQLDefs
    Inherits List(Of String()) ' each {SQL expression, caption, column name}

    ' For VGroups the caption is the pattern of its columns' names.
    Public Sub AddDef(column As String, Optional caption As String = Nothing, Optional name As String = Nothing)
        Add({"[" & column & "]", If(caption, column), If(name, column)})
    End Sub

    Public Sub AddExp(caption As String, expression As String, Optional name As String = Nothing)
        Add({expression, caption, If(name, caption)})
    End Sub
End Class

Public Class SQLGroupTableBuilder
    Public Property ConnectionName As String
    Public VerticalTotal, GrandProportion As Boolean
    Public ReadOnly Groups, Totals As New SQLDefs
    Private From As String

    ''' <summary>
    ''' The name argument goes unused in this stub, unlike Foxtable, where it names the table that
    ''' is built.
    ''' </summary>
    Public Sub New(name As String, table As String)
        From = "[" & table & "]"
    End Sub

    Public Sub AddTable(table1 As String, column1 As String, table2 As String, column2 As String)
        From &= $" inner join [{table2}] on [{table1}].[{column1}] = [{table2}].[{column2}]"
    End Sub

    Public Function Build(Optional loadData As Boolean = True) As DataTable
        Dim groupBy = String.Join(",", Groups.Select(Function(g) g(0)))
        Dim defs = Groups.Concat(Totals).ToList()
        Dim columns = defs.Select(Function(d, i) If(i < Groups.Count, d(0), "total(" & d(0) & ")") & " as [" & d(2) & "]")
        Dim dt = New SQLCommand With {.ConnectionName = ConnectionName,
            .CommandText = "select " & String.Join(",", columns) & " from " & From & " group by " & groupBy & " order by " & groupBy}.ExecuteReader()
        For i = 0 To defs.Count - 1
            dt.DataCols(i).Caption = defs(i)(1)
        Next
        Dim grands = Totals.Select(Function(t) dt.DataRows.Sum(Function(r) CDbl(r(t(2))))).ToList()
        If VerticalTotal Then AddTotalRow(dt, Totals.Select(Function(t) t(2)).ToList())
        If GrandProportion Then
            For i = 0 To Totals.Count - 1
                AddShare(dt, Totals(i)(2), "_比例", Function(r) grands(i))
            Next
        End If
        Return dt
    End Function
End Class

Public Class SQLCrossTableBuilder
    Public Property ConnectionName As String
    Public HorizontalTotal, VerticalTotal, HorizontalProportion, VerticalProportion As Boolean
    Public ReadOnly HGroups, VGroups, Totals As New SQLDefs
    Private ReadOnly Table As String

    Public Sub New(name As String, table As String)
        Me.Table = "[" & table & "]"
    End Sub

    ' A row per value of HGroups, a column per value of the first VGroup with the sum of the first total.
    Public Function Build(Optional loadData As Boolean = True) As DataTable
        Dim groupBy = String.Join(",", HGroups.Select(Function(g) g(0)))
        Dim sums = New SQLCommand With {.ConnectionName = ConnectionName, .CommandText =
            $"select {groupBy}, {VGroups(0)(0)}, total({Totals(0)(0)}) from {Table} group by {groupBy}, {VGroups(0)(0)} order by {groupBy}"}.ExecuteReader()
        Dim dt As New DataTable
        dt.DataCols.AddRange(sums.DataCols.Take(HGroups.Count))
        Dim across = sums.DataCols(HGroups.Count).Name, sum = sums.DataCols(HGroups.Count + 1).Name
        Dim nameFor = Function(r As DataRow) String.Format(VGroups(0)(1), r(across))
        Dim names = sums.DataRows.OrderBy(Function(r) r(across)).Select(nameFor).Distinct().ToList()
        Dim rows As New Dictionary(Of String, DataRow)
        For Each r In sums.DataRows
            Dim key = String.Join(vbTab, dt.DataCols.Select(Function(c) r(c.Name)))
            If Not rows.ContainsKey(key) Then
                rows(key) = New DataRow
                dt.DataCols.ForEach(Sub(c) rows(key)(c.Name) = r(c.Name))
                names.ForEach(Sub(n) rows(key)(n) = 0.0)
                dt.DataRows.Add(rows(key))
            End If
            rows(key)(nameFor(r)) = r(sum)
        Next
        dt.DataCols.AddRange(names.Select(Function(n) New DataCol(n)))

        Dim columnTotals = names.ToDictionary(Function(n) n, Function(n) dt.DataRows.Sum(Function(r) CDbl(r(n))))
        Dim rowTotal As Func(Of DataRow, Double) = Function(r) names.Sum(Function(n) CDbl(r(n)))
        If HorizontalTotal Then
            dt.DataCols.Add(New DataCol("合计"))
            dt.DataRows.ForEach(Sub(r) r("合计") = rowTotal(r))
        End If
        If VerticalTotal Then AddTotalRow(dt, If(HorizontalTotal, names.Append("合计"), names).ToList())
        For Each name In names
            If VerticalProportion Then AddShare(dt, name, "_纵向比例", Function(r) columnTotals(name))
            If HorizontalProportion Then AddShare(dt, name, "_横向比例", rowTotal)
        Next
        Return dt
    End Function
End Class

Friend Module Builders
    ' A last row 合计 with the sums of the columns named.
    Sub AddTotalRow(dt As DataTable, columns As List(Of String))
        Dim total As New DataRow
        For Each c In dt.DataCols
            total(c.Name) = If(columns.Contains(c.Name), CObj(dt.DataRows.Sum(Function(r) CDbl(r(c.Name)))), DBNull.Value)
        Next
        total(dt.DataCols(0).Name) = "合计"
        dt.DataRows.Add(total)
    End Sub

    ' Right after the column, a column of its share of whole(row).
    Sub AddShare(dt As DataTable, column As String, suffix As String, whole As Func(Of DataRow, Double))
        Dim col = dt.DataCols.Find(Function(c) c.Name = column)
        dt.DataCols.Insert(dt.DataCols.IndexOf(col) + 1, New DataCol(column & suffix, caption:=col.Caption & suffix))
        dt.DataRows.ForEach(Sub(r) r(column & suffix) = CDbl(r(column)) / whole(r))
    End Sub
End Module
