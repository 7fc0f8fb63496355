' Stand-in for the Foxtable host's data members that this project calls. The host runs Access SQL on the
' Jet engine, not to be had here: SQLite runs it in its place.
Public Class Connections
    Private Shared ReadOnly Files As New Dictionary(Of String, String)

    ' An outside data source: the file that its connection string names.
    Public Shared Sub Add(name As String, connectionString As String)
        Files(name) = New DbConnectionStringBuilder With {.ConnectionString = connectionString}.Item("Data Source")
    End Sub

    Friend Shared Function Open(name As String) As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & Files(name))
        conn.Open()
        Return conn
    End Function
End Class

Public Class SQLCommand
    Public Property ConnectionName As String
    Public Property CommandText As String
    ' The values of the ? in CommandText, in order.
    Public ReadOnly Property Parameters As New Dictionary(Of String, Object)

    Public Function ExecuteReader(Optional loadAll As Boolean = False) As DataTable
        Using conn = Connections.Open(ConnectionName), reader = Prepare(conn).ExecuteReader()
            Dim dt As New DataTable With {.ConnectionName = ConnectionName, .TableName = Regex.Match(CommandText, "(?i)\sfrom\s+(\S+)").Groups(1).Value}
            For i = 0 To reader.FieldCount - 1
                dt.DataCols.Add(New DataCol(reader.GetName(i), reader.GetDataTypeName(i)))
            Next
            Do While reader.Read()
                Dim row As New DataRow
                For i = 0 To reader.FieldCount - 1
                    row(dt.DataCols(i).Name) = dt.DataCols(i).Convert(reader.GetValue(i))
                Next
                dt.DataRows.Add(row)
            Loop
            Return dt
        End Using
    End Function

    Public Function ExecuteNonQuery() As Integer
        Using conn = Connections.Open(ConnectionName)
            Return Prepare(conn).ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteScalar() As Object
        Using conn = Connections.Open(ConnectionName)
            Return Prepare(conn).ExecuteScalar()
        End Using
    End Function

    ' Access SQL for SQLite: each ? outside quoted text takes the next parameter; "select top N …"
    ' becomes "select … limit N".
    Private Function Prepare(conn As SqliteConnection) As SqliteCommand
        Dim cmd = conn.CreateCommand()
        Dim values = Parameters.Values.ToList()
        Dim sql = Regex.Replace(CommandText, "'[^']*'|\?",
            Function(m)
                If m.Value <> "?" Then Return m.Value
                cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, If(values(cmd.Parameters.Count), DBNull.Value))
                Return "@p" & cmd.Parameters.Count - 1
            End Function)
        cmd.CommandText = Regex.Replace(sql, "(?is)^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1")
        Return cmd
    End Function
End Class

Public Class DataTable
    Public ReadOnly Property DataCols As New List(Of DataCol)
    Public ReadOnly Property DataRows As New List(Of DataRow)
    ' What Load selects: LoadOver and LoadReverse are kept, the order decides the rows.
    Public LoadFilter, LoadOrder, LoadOver As String
    Public LoadPage, LoadTop As Integer
    Public LoadReverse As Boolean
    ' Where the table was selected from.
    Friend ConnectionName, TableName As String

    ' Selects the columns again: LoadFilter, LoadOrder, and page LoadPage (from 0) of LoadTop rows if set.
    Public Sub Load()
        Dim sql = "select " & String.Join(",", DataCols.Select(Function(c) "[" & c.Name & "]")) & " from " & TableName & Where(LoadFilter)
        If LoadOrder > "" Then sql &= " order by " & LoadOrder
        If LoadTop > 0 Then sql &= " limit " & LoadTop & " offset " & LoadPage * LoadTop
        DataRows.Clear()
        DataRows.AddRange(Query(sql).DataRows)
    End Sub

    Public Function SQLCompute(expression As String, Optional filter As String = "") As Object
        Return New SQLCommand With {.ConnectionName = ConnectionName, .CommandText = "select " & expression & " from " & TableName & Where(filter)}.ExecuteScalar()
    End Function

    ' The column's distinct values, sorted, joined with |.
    Public Function SQLGetComboListString(column As String, Optional filter As String = "") As String
        Dim dt = Query("select distinct [" & column & "] from " & TableName & Where(filter) & " order by [" & column & "]")
        Return String.Join("|", dt.DataRows.Select(Function(r) r(column)))
    End Function

    Private Function Query(sql As String) As DataTable
        Return New SQLCommand With {.ConnectionName = ConnectionName, .CommandText = sql}.ExecuteReader()
    End Function

    Private Shared Function Where(filter As String) As String
        Return If(filter > "", " where " & filter, "")
    End Function
End Class

' A row's values by column name, in any case.
Public Class DataRow
    Inherits Dictionary(Of String, Object)

    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub
End Class

Public Class DataCol
    Public Property Name As String
    Public Property Caption As String
    Public ReadOnly IsDate, IsNumeric, IsBoolean As Boolean

    ' Its kind is that of the type declared, or that SQLite gives for an expression.
    Public Sub New(name As String, Optional declared As String = "real", Optional caption As String = Nothing)
        Me.Name = name
        Me.Caption = If(caption, name)
        declared = declared.ToLower()
        IsDate = Regex.IsMatch(declared, "date|time")
        IsBoolean = Regex.IsMatch(declared, "bit|bool")
        IsNumeric = Regex.IsMatch(declared, "int|real|float|double|num|dec|money|currency")
    End Sub

    ' SQLite keeps dates as text and bits as numbers or text.
    Friend Function Convert(value As Object) As Object
        If IsDBNull(value) Then Return value
        If IsDate Then Return CDate(value)
        Return If(IsBoolean, CBool(value), value)
    End Function
End Class
