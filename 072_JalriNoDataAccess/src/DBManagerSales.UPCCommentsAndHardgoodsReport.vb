' Reads a sale order line's UPC comments and builds a report of sleeve hardgood changes. For each
' original line that also appears in the new list, `GetHardgoodsReportItems` takes the sleeve
' components of the original product's recipes. It calls `GetHardgoodsReport` to get the sleeve
' rows for the new line's product box. Components and rows are paired by recipe sequence number,
' and each name mismatch becomes a modification item.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' The ISNULL makes a null column come back as an empty string rather than DBNull, which CStr
    ''' cannot convert.
    ''' </summary>
    Public Function GetUPCComments(LineId As Integer) As String
        Dim strQuery As String
        Dim dbCommand As New SqlCommand()
        Dim dbConnection As SqlConnection
        dbConnection = New SqlConnection
        dbConnection.ConnectionString = connectionString
        Try
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            strQuery = "SELECT ISNULL(UPCComments, '') AS UPCComments from tblOrderLines WHERE LineId = @LineId"
            dbCommand.Parameters.Add("@LineId", CObj(LineId))
            dbCommand.CommandText = strQuery
            Return CStr(dbCommand.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs whether the query returned or threw, so both the connection and the command are
            ' released on every path.
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Yields only Sleeve rows for the given product box. The DataTable comes back typed as Object,
    ''' so callers must cast it, as the report builder does.
    ''' </summary>
    Public Function GetHardgoodsReport(ComboId As Integer) As Object
        Dim sql As String = " SELECT  ProductBoxId,SequenceNumber, HardgoodType, HardgoodId, Hardgood, HardgoodQuantity, HardgoodRecipeSequenceNumber "
        sql += " FROM qryProductBoxesHardgoodsExplosion "
        sql += " WHERE productboxid = " + ComboId.ToString
        sql += " AND HardgoodType = 'Sleeve'"
        Return MyBase.GetDataTable(sql)
    End Function

    Public Function GetHardgoodsReportItems(
                                SaleOrderId As Integer,
                                OriginalSaleOrderLines As List(Of BusinessEntities.SaleOrderLine),
                                NewSaleOrderLines As List(Of BusinessEntities.SaleOrderLine),
                                ProductOriginal As Products.BusinessEntities.Product,
                                ModifiedBy As String
                                ) As List(Of BusinessEntities.ModificationReportItem)

        Dim pReportItems As New List(Of BusinessEntities.ModificationReportItem)
        Dim pReportItem As BusinessEntities.ModificationReportItem
        Dim dtHardgoodsReport As New DataTable
        Dim pProdCode As String
        For Each prItem As BusinessEntities.SaleOrderLine In OriginalSaleOrderLines
            If Not prItem Is Nothing Then
                ' Lines are paired by Id. Lines found only in the new list, or missing from it,
                ' produce no report items.
                Dim newLine As Object = (From item In NewSaleOrderLines
                Where item.Id = prItem.Id
                Select item).FirstOrDefault

                If Not newLine Is Nothing Then
                    Dim iProd As Integer

                    ' The product code is the category code, a dash and the product id padded to
                    ' at least five digits; for example, id 42 becomes "<category>-00042". With no
                    ' product, the code is empty.
                    If Not CType(prItem, BusinessEntities.ThinSaleOrderLine).Product Is Nothing Then
                        pProdCode = GetProductCategoryCode(CType(prItem, BusinessEntities.ThinSaleOrderLine).Product.ProductType.Id) & "-" & Format(CType(prItem, BusinessEntities.ThinSaleOrderLine).Product.Id, "#00000")
                    Else
                        pProdCode = ""
                    End If

                    ' Every recipe component of the single original product is compared against
                    ' the same new line's product box.
                    If ProductOriginal.RecipeComponents.Count > 0 Then

                        For iProd = 0 To ProductOriginal.RecipeComponents.Count - 1
                            ' Keeps only sleeve components, matched on the trimmed type name and
                            ' ordered by sequence number, for pairing with the queried rows.
                            Dim sHardgoodComp As List(Of Hardgoods.BusinessEntities.ThinHardgoodComponent) = (From hardgoodRecipe In ProductOriginal.RecipeComponents.Item(iProd).Recipe.HardgoodRecipe.HardgoodComponents
                                                Where hardgoodRecipe.Hardgood.HardgoodType.Name.Trim = "Sleeve"
                                                Order By hardgoodRecipe.SequenceNumber
                                                Select hardgoodRecipe).ToList

                            ' Re-queried for each recipe component, always with the new line's
                            ' product id as the product box id.
                            dtHardgoodsReport = CType(GetHardgoodsReport(CInt(newLine.Product.Id)), DataTable)
                            If dtHardgoodsReport.Rows.Count > 0 Then
                                For Each row As Data.DataRow In dtHardgoodsReport.Rows
                                    For i As Integer = 0 To sHardgoodComp.Count - 1
                                        ' A pair is reported only when the sequence numbers are
                                        ' equal and the trimmed names differ. For example, row
                                        ' sequence 2 "Red" against recipe sequence 2 "Blue" gives
                                        ' OldValue "Blue" and NewValue "Red".
                                        If Convert.ToInt32(row("HardgoodRecipeSequenceNumber")) = sHardgoodComp(i).SequenceNumber Then
                                            If row("Hardgood").ToString.Trim <> sHardgoodComp(i).Hardgood.Name.Trim Then
                                                pReportItem = New BusinessEntities.ModificationReportItem
                                                pReportItem.Product = pProdCode
                                                pReportItem.FieldName = "Hardgood - Sleeve"
                                                pReportItem.OldValue = sHardgoodComp(i).Hardgood.Name
                                                pReportItem.NewValue = CStr(row("Hardgood"))
                                                pReportItem.LineId = CInt(newLine.Id)
                                                pReportItems.Add(pReportItem)
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    End If

                End If
            End If

        Next
        ' Once collection is done, every item is stamped with the sale order id, not the line id,
        ' and with the modifying user.
        For Each item As BusinessEntities.ModificationReportItem In pReportItems
            item.Id = SaleOrderId
            item.CreatedBy = ModifiedBy
        Next

        Return pReportItems
    End Function

End Class
