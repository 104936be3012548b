' Compares a sale order's lines before and after an edit and turns every detected difference into
' a ModificationReportItem that records the field name, old value, new value and line, plus the
' store when the change is on a store entry. Lines are matched by Id. Text fields and UPC label
' values are compared after trimming, lowercasing and removing spaces, and prices are compared
' after rounding to three decimals. GetSaleOrderLineUPC supplies the UPC label values that are
' compared. After all lines are scanned, every item is stamped with the sale order id and the
' modifying user.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Infra

Partial Public Class DBManagerSales
    Inherits DBManagerCommon
#Region "Public methods"

    ''' <summary>
    ''' Returns one report item per changed field. Original lines with no match in NewSaleOrderLines
    ''' are skipped, and lines that exist only in NewSaleOrderLines are never looked at, so added or
    ''' removed lines produce no items. An empty or all-Nothing OriginalSaleOrderLines gives an
    ''' empty list.
    ''' </summary>
    Public Function GetModificationReportItems(SaleOrderId As Integer, OriginalSaleOrderLines As List(Of SaleOrderLine), NewSaleOrderLines As List(Of SaleOrderLine), ModifiedBy As String) As List(Of ModificationReportItem)
        Dim ModificationReportItems As New List(Of ModificationReportItem)
        Dim ModificationReportItem As ModificationReportItem
        Dim ProductName As String
        Dim index As Integer = 0
        For Each SaleOrderLine As SaleOrderLine In OriginalSaleOrderLines
            If SaleOrderLine IsNot Nothing Then
                ' Matching is by line Id, and only the first new line with that Id is used.
                ' NewSaleOrderLine is declared As Object, so the member accesses on it below are
                ' resolved at run time.
                Dim NewSaleOrderLine As Object = (From item In NewSaleOrderLines Where item.Id = SaleOrderLine.Id Select item).FirstOrDefault
                If NewSaleOrderLine IsNot Nothing Then


                    If CType(SaleOrderLine, ThinSaleOrderLine).Product IsNot Nothing Then
                        ' The product label is the category code for the product type, a dash, and
                        ' the product Id padded to at least five digits, so Id 42 becomes "00042"
                        ' after the dash. Every item for this line carries this label, and it
                        ' stays empty when the original line has no Product.
                        ProductName = GetProductCategoryCode(CType(SaleOrderLine, ThinSaleOrderLine).Product.ProductType.Id) & "-" & Format(CType(SaleOrderLine, ThinSaleOrderLine).Product.Id, "#00000")
                    Else
                        ProductName = ""
                    End If


                    ' The new line's UPC label is resolved once and reused for the name, number,
                    ' pull date and retail price checks below.
                    Dim newUPC As UPCLabel = Me.GetSaleOrderLineUPC(NewSaleOrderLine, Nothing)

                    ' Text comparison ignores case and all spaces, so "Red Rose " and "redrose"
                    ' count as equal and produce no item. The reported old and new values are only
                    ' trimmed, so they keep their original case and inner spaces.
                    If CType(SaleOrderLine, ThinSaleOrderLine).ProductName.Trim.ToLower.Replace(" ", "") <> NewSaleOrderLine.ProductName.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "Name"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).ProductName.Trim
                        ModificationReportItem.NewValue = NewSaleOrderLine.ProductName.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)
                    End If
                    If CType(SaleOrderLine, ThinSaleOrderLine).BoxCode.Trim.ToLower.Replace(" ", "") <> NewSaleOrderLine.BoxCode.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "BoxCode"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).BoxCode.Trim
                        ModificationReportItem.NewValue = NewSaleOrderLine.BoxCode.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)

                    End If
                    If CType(SaleOrderLine, ThinSaleOrderLine).SKU.Trim.ToLower.Replace(" ", "") <> NewSaleOrderLine.SKU.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "Slot/SKU"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).SKU.Trim
                        ModificationReportItem.NewValue = NewSaleOrderLine.SKU.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)

                    End If
                    ' The old UPC name is read straight from the original line's UPCBox. The new
                    ' name comes from the label that GetSaleOrderLineUPC resolved for the new
                    ' line.
                    If CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.Name.Trim.ToLower.Replace(" ", "") <> newUPC.Name.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "UPCName"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.Name.Trim
                        ModificationReportItem.NewValue = newUPC.Name.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)

                    End If
                    ' Both numbers in this check come from GetSaleOrderLineUPC, called here for
                    ' the original line, while the OldValue written to the item is read from the
                    ' original line's UPCBox.
                    Dim originalUPC As UPCLabel = Me.GetSaleOrderLineUPC(SaleOrderLine, Nothing)
                    If originalUPC.Number.Trim.ToLower.Replace(" ", "") <> newUPC.Number.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "UPC"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.Number.Trim
                        ModificationReportItem.NewValue = newUPC.Number.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)

                    End If
                    If CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.PullDate.Trim.ToLower.Replace(" ", "") <> newUPC.PullDate.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "PullDate"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.PullDate.Trim
                        ModificationReportItem.NewValue = newUPC.PullDate.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)

                    End If
                    If CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.RetailPrice.Trim.ToLower.Replace(" ", "") <> newUPC.RetailPrice.Trim.ToLower.Replace(" ", "") Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "RetailPrice"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).UPCBox.RetailPrice.Trim
                        ModificationReportItem.NewValue = newUPC.RetailPrice.Trim
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)

                    End If

                    ' Boxes, Pack and PackUnit are compared exactly with <> and reported through
                    ' ToString, with no normalisation.
                    If CType(SaleOrderLine, ThinSaleOrderLine).Boxes <> NewSaleOrderLine.Boxes Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "Boxes"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).Boxes.ToString
                        ModificationReportItem.NewValue = NewSaleOrderLine.Boxes.ToString
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)
                    End If
                    If CType(SaleOrderLine, ThinSaleOrderLine).Pack <> NewSaleOrderLine.Pack Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "Pack"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).Pack.ToString
                        ModificationReportItem.NewValue = NewSaleOrderLine.Pack.ToString
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)
                    End If
                    If CType(SaleOrderLine, ThinSaleOrderLine).PackUnit <> NewSaleOrderLine.PackUnit Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "PackUnit"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).PackUnit.ToString
                        ModificationReportItem.NewValue = NewSaleOrderLine.PackUnit.ToString
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)
                    End If
                    ' Prices are rounded to three decimals before comparing, so 1.2341 and 1.2344
                    ' both become 1.234 and match, while 1.2346 becomes 1.235 and is reported.
                    ' Math.Round rounds midpoints to even by default, so 1.2345 also becomes
                    ' 1.234. The item records the unrounded values.
                    If Math.Round(CType(SaleOrderLine, ThinSaleOrderLine).Price, 3) <> Math.Round(NewSaleOrderLine.Price, 3) Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "Price"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).Price.ToString
                        ModificationReportItem.NewValue = NewSaleOrderLine.Price.ToString
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)
                    End If
                    ' A missing customer price on either side is treated as 0, so Nothing compared
                    ' with 0 produces no item.
                    Dim customerPrice As Decimal? = NewSaleOrderLine.CustomerPrice
                    If Not CType(SaleOrderLine, ThinSaleOrderLine).CustomerPrice.HasValue Then
                        ' This assignment writes 0 into the caller's original line object, so that
                        ' line keeps a CustomerPrice of 0 after the method returns.
                        CType(SaleOrderLine, ThinSaleOrderLine).CustomerPrice = New Decimal(0)
                    End If
                    If Not customerPrice.HasValue Then
                        customerPrice = New Decimal(0)
                    End If

                    ' Uses the same three-decimal rounding as the line price. The old and new
                    ' values are recorded unrounded, with a missing price shown as 0.
                    If Math.Round(CType(SaleOrderLine, ThinSaleOrderLine).CustomerPrice.Value, 3) <> Math.Round(customerPrice.Value, 3) Then
                        ModificationReportItem = New ModificationReportItem
                        ModificationReportItem.Product = ProductName
                        ModificationReportItem.FieldName = "CustomerPrice"
                        ModificationReportItem.OldValue = CType(SaleOrderLine, ThinSaleOrderLine).CustomerPrice.Value.ToString
                        ModificationReportItem.NewValue = customerPrice.Value.ToString
                        ModificationReportItem.LineId = NewSaleOrderLine.Id
                        ModificationReportItems.Add(ModificationReportItem)
                    End If

                    ' Comments are checked only when the new line has them. Setting comments to
                    ' Nothing is never reported, while a missing original comment counts as an
                    ' empty string, so adding a comment is reported.
                    If NewSaleOrderLine.Comments IsNot Nothing Then
                        If If(CType(SaleOrderLine, ThinSaleOrderLine).Comments, "").Trim.ToLower.Replace(" ", "") <> NewSaleOrderLine.Comments.Trim.ToLower.Replace(" ", "") Then
                            ModificationReportItem = New ModificationReportItem
                            ModificationReportItem.Product = ProductName
                            ModificationReportItem.FieldName = "Comments"
                            ModificationReportItem.OldValue = If(CType(SaleOrderLine, ThinSaleOrderLine).Comments, "").Trim
                            ModificationReportItem.NewValue = NewSaleOrderLine.Comments.Trim
                            ModificationReportItem.LineId = NewSaleOrderLine.Id
                            ModificationReportItems.Add(ModificationReportItem)

                        End If
                    End If

                    ' storeIndex walks the new line's store list alongside the original's. When
                    ' the original line has no store list, the store checks are skipped.
                    Dim storeIndex As Integer = 0
                    If SaleOrderLine.SaleOrderLineStores IsNot Nothing Then
                        For Each SaleOrderLineStore As ThinSaleOrderLineStore In SaleOrderLine.SaleOrderLineStores
                            ' Store entries are paired by position, not by StoreId. The new line's
                            ' SaleOrderLineStores must be in the same order. Original entries
                            ' beyond the new list's end are not compared.
                            If storeIndex >= NewSaleOrderLine.SaleOrderLineStores.Count Then Exit For
                            If SaleOrderLineStore.Boxes <> NewSaleOrderLine.SaleOrderLineStores(storeIndex).Boxes Then
                                ModificationReportItem = New ModificationReportItem
                                ModificationReportItem.Product = ProductName
                                ModificationReportItem.FieldName = "Boxes"
                                ModificationReportItem.OldValue = SaleOrderLineStore.Boxes.ToString
                                ModificationReportItem.NewValue = NewSaleOrderLine.SaleOrderLineStores(storeIndex).Boxes.ToString
                                ' Store-level items reuse the field names "Boxes" and "Price".
                                ' StoreId, together with the LineId taken from the new store
                                ' entry, is what distinguishes them from the line-level items with
                                ' the same names.
                                ModificationReportItem.LineId = NewSaleOrderLine.SaleOrderLineStores(storeIndex).LineId
                                ModificationReportItem.StoreId = NewSaleOrderLine.SaleOrderLineStores(storeIndex).StoreId
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            ' Store prices use the same three-decimal rounding rule as line
                            ' prices.
                            If Math.Round(SaleOrderLineStore.Price, 3) <> Math.Round(NewSaleOrderLine.SaleOrderLineStores(storeIndex).Price, 3) Then
                                ModificationReportItem = New ModificationReportItem
                                ModificationReportItem.Product = ProductName
                                ModificationReportItem.FieldName = "Price"
                                ModificationReportItem.OldValue = SaleOrderLineStore.Price.ToString
                                ModificationReportItem.NewValue = NewSaleOrderLine.SaleOrderLineStores(storeIndex).Price.ToString
                                ModificationReportItem.LineId = NewSaleOrderLine.SaleOrderLineStores(storeIndex).LineId
                                ModificationReportItem.StoreId = NewSaleOrderLine.SaleOrderLineStores(storeIndex).StoreId
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            storeIndex += 1
                        Next
                    End If

                    index += 1
                End If
            End If
        Next
        ' The item Id is set to the sale order id, so all items from one call share it. CreatedBy
        ' is the user passed in. This stamping runs only after every line has been compared.
        For Each Item In ModificationReportItems
            Item.Id = SaleOrderId
            Item.CreatedBy = ModifiedBy
        Next
        Return ModificationReportItems

    End Function

#End Region

End Class
