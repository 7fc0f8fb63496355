' Converts each DataTable row into a JSON object in the returned JArray.
Option Compare Text

Option Strict Off

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Foxtable

Partial Public Module UserCode
    '用本方法可以将一个DataTable转换成指定JSON格式的字符串，以供传到前端使用
    '第一个参数是要转换的DataTable，第二个参数是字段，第三个参数是字段的别名
    Public Function GetJson(Args As Object()) As Object

        Dim dt As Foxtable.DataTable = Args(0)
        Dim Field(), Caption() As String
        ' Field(n) names the JSON key and Caption(n) names the column read, so Caption needs at
        ' least as many entries as Field.
        Field = Args(1).Split(",")
        Caption = Args(2).Split(",")

        Dim ja As New JArray

        For m = 0 To dt.DataRows.Count - 1

            ja.Add(New JObject)

            For n = 0 To Field.Length - 1

                ' Only when the field list contains 产品ID is 日期 formatted as yyyy-MM-dd; otherwise
                ' each value is stored as its ToString text.
                If Array.IndexOf(Field, "产品ID") <> -1 And Field(n) = "日期" Then
                    ja(m)(Field(n)) = Format(dt.DataRows(m)(Caption(n)), "yyyy-MM-dd")
                Else
                    ja(m)(Field(n)) = dt.DataRows(m)(Caption(n)).ToString()
                End If

            Next

        Next

        Return ja
    End Function

End Module
