Imports System.Data
Imports System.Text

Public Class HTMLManager
    ''' <summary>
    ''' Renders a DataTable as an HTML table string: a silver header row of column names, then one
    ''' white row per data row. Names and values are HTML-encoded, so markup in the data shows as
    ''' text.
    ''' </summary>
    Public Shared Function GetHTMLTable(ByVal dt As DataTable) As String
        Dim sbTable = New StringBuilder

        sbTable.Append("<table border='0' cellsapcing='1' bgColor='gray'>")

        sbTable.Append("<tr bgColor='silver'>")
        For Each column As DataColumn In dt.Columns
            sbTable.Append("<td>" & System.Net.WebUtility.HtmlEncode(column.ColumnName) & "</td>")
        Next
        sbTable.Append("</tr>")
        For Each row As DataRow In dt.Rows
            sbTable.Append("<tr bgColor='white'>")

            For Each column As DataColumn In dt.Columns
                If Not row(column.ColumnName) Is DBNull.Value Then
                    sbTable.Append("<td>" & System.Net.WebUtility.HtmlEncode(row(column.ColumnName).ToString) & "</td>")
                Else
                    ' DBNull cells show a dash instead of an empty cell.
                    sbTable.Append("<td>" & "-" & "</td>")
                End If
            Next
            sbTable.Append("</tr>")
        Next
        sbTable.Append("</table>")
        Return sbTable.ToString
    End Function
End Class
