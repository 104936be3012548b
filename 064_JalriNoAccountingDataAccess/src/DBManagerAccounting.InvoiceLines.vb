Imports JalriNo.Common.DataAccess
Imports System.Data.sqlclient
Imports JalriNo.Accounting.BusinessEntities

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

#Region "Save"
        ''' <summary>
        ''' Saves one invoice line on the caller's command. An Id of -1 selects an INSERT under a
        ''' newly allocated Id, and any other Id selects an UPDATE of that row. The same object is
        ''' returned, with Id filled in after an insert.
        ''' </summary>
        Public Function SaveInvoiceLine(ByRef InvoiceLine As InvoiceLine, ByRef Command As sqlClient.SqlCommand) As InvoiceLine
            Dim SQLText As String = ""

            If InvoiceLine.Id = -1 Then

                Dim newId As Integer
                ' The next Id is fetched with the caller's command, so the lookup runs on the same
                ' connection as the insert that follows, and it is written back to the line before
                ' the SQL is built.
                newId = GetNextID("tblInvoiceLines", "InvoiceLineId", Command)
                InvoiceLine.Id = newId

                SQLText = " INSERT INTO TblInvoiceLines (InvoiceLineId,InvoiceTypeId,Invoice,OrderLineId,ExchangeRate,"
                SQLText &= "CurrencyCode,Code,Name,UnitOfMeasureCode,Units,UnitsCost,Boxes,StoreOrderId) VALUES ("
                ' The values must follow the order of the thirteen columns listed above.
                SQLText += FormatSQLString(InvoiceLine.Id) + ","
                SQLText += FormatSQLString(InvoiceLine.InvoiceTypeId) + ","
                SQLText += FormatSQLString(InvoiceLine.Invoice) + ","

                ' An OrderLineId of -1 means there is no order line, and it is stored as NULL.
                If InvoiceLine.OrderLineId <> -1 Then
                    SQLText += FormatSQLString(InvoiceLine.OrderLineId) + ","
                Else
                    SQLText += "NULL,"
                End If

                SQLText += FormatSQLString(InvoiceLine.ExchangeRate) + ","
                SQLText += FormatSQLString(InvoiceLine.CurrencyCode) + ","

                If Not InvoiceLine.ProductCode = "" Then
                    SQLText += FormatSQLString(InvoiceLine.ProductCode) + ","
                Else
                    SQLText += "'',"
                End If

                If Not InvoiceLine.Name = "" Then
                    SQLText += FormatSQLString(InvoiceLine.Name) + ","
                Else
                    SQLText += "'',"
                End If

                SQLText += FormatSQLString(InvoiceLine.UnitOfMeasureCode) + ","


                ' Units is written unquoted from ToString, with commas swapped for dots. Under a
                ' decimal-comma culture, 2,5 becomes 2.5 in the SQL.
                SQLText += InvoiceLine.Units.ToString.Replace(",", ".") + ","

                SQLText += InvoiceLine.UnitsCost.ToString.Replace(",", ".") + ","


                SQLText += FormatSQLString(InvoiceLine.Boxes) + ","
                ' A StoreOrderId of -1 becomes NULL. This last value also closes the VALUES list.
                If Not (InvoiceLine.StoreOrderId = -1) Then
                    SQLText += FormatSQLString(InvoiceLine.StoreOrderId) + ")"
                Else
                    SQLText += "NULL)"
                End If

                Command.CommandText = SQLText
                Command.ExecuteNonQuery()
            Else

                ' The update never changes InvoiceTypeId or Invoice. When OrderLineId or
                ' StoreOrderId is -1, that column is left as it is rather than set to NULL, unlike
                ' the insert.
                SQLText = "UPDATE tblInvoiceLines SET "

                If Not InvoiceLine.OrderLineId = -1 Then
                    SQLText += "[OrderLineId]=" + FormatSQLString(InvoiceLine.OrderLineId) + ","
                End If

                SQLText += "[ExchangeRate]=" + FormatSQLString(InvoiceLine.ExchangeRate) + ","
                SQLText += "[CurrencyCode]=" + FormatSQLString(InvoiceLine.CurrencyCode) + ","

                If Not (InvoiceLine.ProductCode = "") Then
                    SQLText += "[Code]=" + FormatSQLString(InvoiceLine.ProductCode) + ","
                Else
                    SQLText &= "[Code]='',"
                End If


                If Not InvoiceLine.Name = "" Then
                    SQLText += "[Name]=" + FormatSQLString(InvoiceLine.Name) + ","
                Else
                    SQLText &= "[Name]='',"
                End If


                If Not (InvoiceLine.StoreOrderId = -1) Then
                    SQLText += "[StoreOrderId]=" + FormatSQLString(InvoiceLine.StoreOrderId) + ","
                End If

                SQLText += "[UnitOfMeasureCode]=" + FormatSQLString(InvoiceLine.UnitOfMeasureCode) + ","
                ' Here Units and UnitsCost go through FormatSQLString, whereas the insert formats
                ' them directly.
                SQLText += "[Units]=" + FormatSQLString(InvoiceLine.Units) + ","
                SQLText += "[UnitsCost]=" + FormatSQLString(InvoiceLine.UnitsCost) + ","
                ' Boxes comes last with no trailing comma, so the SET list ends cleanly before
                ' WHERE.
                SQLText += "[Boxes]=" + FormatSQLString(InvoiceLine.Boxes)

                SQLText += " WHERE InvoiceLineId=" + FormatSQLString(InvoiceLine.Id)

                Command.CommandText = SQLText
                Command.ExecuteNonQuery()
            End If

            Return InvoiceLine
        End Function
    ''' <summary>
    ''' Recomputes an invoice's TotalAmount from the TotalCost of its lines, which is a column
    ''' SaveInvoiceLine does not write. Run it after the lines are saved, on the same command.
    ''' </summary>
    Public Sub UpdateTotalAmountInvoice(ByRef Invoice As Invoice, ByRef Command As sqlClient.SqlCommand)
        Dim SQL As String = ""
        ' With no matching lines, SUM yields NULL, so TotalAmount becomes NULL rather than 0.
        SQL = " UPDATE tblInvoices SET TotalAmount = (SELECT SUM(TotalCost) FROM tblInvoiceLines WHERE Invoice = " + FormatSQLString(Invoice.Id) + " ) " _
              + " WHERE Invoice = " + FormatSQLString(Invoice.Id)

        Command.CommandText = SQL
        Command.ExecuteNonQuery()
    End Sub
#End Region

End Class
