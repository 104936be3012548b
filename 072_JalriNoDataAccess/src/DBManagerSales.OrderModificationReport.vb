' Compares an edited sale order with the copy read back from storage and returns one
' ModificationReportItem for each field that differs, holding a field name, the old value and the
' new value. Header fields are checked first, then order lines paired by position, then each
' line's store rows paired by position. Line-level items also carry a product reference and the
' line id, and store-level items add the store id. Once all comparisons are done, every item is
' stamped with the order's Id and CreatedBy. The report is only meaningful while storage still
' holds the prior values, before the edited order is written.
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports Newtonsoft.Json
Imports JalriNo.Companies.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon
    ''' <summary>
    ''' Builds the report from differences alone, so an order identical to its stored copy yields an
    ''' empty list. Old values come from the stored order. New values come from the argument, except
    ''' the four UPC fields, which come from a freshly computed label.
    ''' </summary>
    Protected Function GetModificationReportItems(SaleOrder As BusinessEntities.SaleOrder) As List(Of BusinessEntities.ModificationReportItem)
        Dim lModificationReportItem As New List(Of BusinessEntities.ModificationReportItem)
        Dim oModificationReportItem As BusinessEntities.ModificationReportItem
        ' Reads the stored order by the edited order's Id; this copy is the "old" side of every
        ' comparison below.
        Dim oOriginalSaleOrder = GetSaleOrder(SaleOrder.Id, "")

        ' Customer and carrier are compared by Id only, so a change to other properties of the
        ' same record raises no entry. Both objects must be present on both orders.
        If oOriginalSaleOrder.Customer.Id <> SaleOrder.Customer.Id Then
            oModificationReportItem = New BusinessEntities.ModificationReportItem
            oModificationReportItem.FieldName = "Customer"
            oModificationReportItem.OldValue = oOriginalSaleOrder.Customer.Id.ToString
            oModificationReportItem.NewValue = SaleOrder.Customer.Id.ToString
            lModificationReportItem.Add(oModificationReportItem)
        End If

        If oOriginalSaleOrder.Carrier.Id <> SaleOrder.Carrier.Id Then
            oModificationReportItem = New BusinessEntities.ModificationReportItem
            oModificationReportItem.FieldName = "Carrier"
            oModificationReportItem.OldValue = oOriginalSaleOrder.Carrier.Id.ToString
            oModificationReportItem.NewValue = SaleOrder.Carrier.Id.ToString
            lModificationReportItem.Add(oModificationReportItem)
        End If

        ' The due date is compared as an MM/dd/yyyy string, so moving the time from 08:00 to 17:00
        ' on the same day gives equal strings and no entry. The reported values use the full
        ' ToString, time included.
        If oOriginalSaleOrder.DueDate.ToString("MM/dd/yyyy") <> SaleOrder.DueDate.ToString("MM/dd/yyyy") Then
            oModificationReportItem = New BusinessEntities.ModificationReportItem
            oModificationReportItem.FieldName = "Due Date"
            oModificationReportItem.OldValue = oOriginalSaleOrder.DueDate.ToString
            oModificationReportItem.NewValue = SaleOrder.DueDate.ToString
            lModificationReportItem.Add(oModificationReportItem)
        End If

        ' The fulfillment date is only examined when the stored order has one. Going from no date
        ' to a date is not reported, and removing the date reports "-" as the new value.
        If oOriginalSaleOrder.FulFillmentDate.HasValue Then
            If SaleOrder.FulFillmentDate.HasValue Then
                ' ToShortDateString drops the time and follows the current culture, so only a
                ' change of calendar day produces an entry.
                If oOriginalSaleOrder.FulFillmentDate.Value.ToShortDateString() <> SaleOrder.FulFillmentDate.Value.ToShortDateString() Then
                    oModificationReportItem = New BusinessEntities.ModificationReportItem
                    oModificationReportItem.FieldName = "Fullfillment date"
                    oModificationReportItem.OldValue = oOriginalSaleOrder.FulFillmentDate.Value.ToShortDateString()
                    oModificationReportItem.NewValue = SaleOrder.FulFillmentDate.Value.ToShortDateString()
                    lModificationReportItem.Add(oModificationReportItem)
                End If
            Else
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.FieldName = "Fullfillment date"
                oModificationReportItem.OldValue = oOriginalSaleOrder.FulFillmentDate.Value.ToShortDateString()
                oModificationReportItem.NewValue = "-"
                lModificationReportItem.Add(oModificationReportItem)
            End If
        End If


        ' This is a plain VB string comparison: case-sensitive, with no trimming. Unlike the
        ' line-level text fields, "po1" versus "PO1" is reported here. VB treats Nothing and "" as
        ' equal in this comparison.
        If oOriginalSaleOrder.PONumber <> SaleOrder.PONumber Then
            oModificationReportItem = New BusinessEntities.ModificationReportItem
            oModificationReportItem.FieldName = "P.O #"
            oModificationReportItem.OldValue = oOriginalSaleOrder.PONumber
            oModificationReportItem.NewValue = SaleOrder.PONumber
            lModificationReportItem.Add(oModificationReportItem)
        End If

        If oOriginalSaleOrder.CutoffTime <> SaleOrder.CutoffTime Then
            oModificationReportItem = New BusinessEntities.ModificationReportItem
            oModificationReportItem.FieldName = "Cut off Time"
            oModificationReportItem.OldValue = oOriginalSaleOrder.CutoffTime
            oModificationReportItem.NewValue = SaleOrder.CutoffTime
            lModificationReportItem.Add(oModificationReportItem)
        End If

        ' If Released is a Boolean, VB converts True to -1 and Math.Abs turns it into 1. The
        ' report then shows 1 and 0 instead of -1 and 0.
        If oOriginalSaleOrder.Released <> SaleOrder.Released Then
            oModificationReportItem = New BusinessEntities.ModificationReportItem
            oModificationReportItem.FieldName = "Released"
            oModificationReportItem.OldValue = Math.Abs(CType(oOriginalSaleOrder.Released, Integer)).ToString
            oModificationReportItem.NewValue = Math.Abs(CType(SaleOrder.Released, Integer)).ToString
            lModificationReportItem.Add(oModificationReportItem)
        End If

        ' Position index into the edited order's lines, advanced once per stored line at the
        ' bottom of the loop.
        Dim iLineCounter As Integer = 0
        Dim sProductCategoryCode, sCustomerReferenceNumber As String
        Dim oSaleOrderLine As BusinessEntities.SaleOrderLine
        Dim oSaleOrderLineStore As BusinessEntities.ThinSaleOrderLineStore

        Dim oUPCLabel As UPCLabel

        ' Lines are paired by position, not by Id. Reordering lines makes the swapped pairs report
        ' differences field by field. Lines appended to the edited order beyond the stored count
        ' are never visited.
        For Each oSaleOrderLine In oOriginalSaleOrder.Lines
            ' Stops at the shorter of the two line lists. With 5 stored lines and 3 edited ones,
            ' only the first 3 pairs are compared, and the 2 dropped lines produce no entry.
            If Not iLineCounter < SaleOrder.Lines.Count Then
                Exit For
            End If

            ' The product reference is the category code, a dash and the product id formatted with
            ' "#00000". Id 42 becomes "<code>-00042", while an id above 99999 keeps all its
            ' digits. A line with no product gets an empty reference.
            If oSaleOrderLine.Product IsNot Nothing Then
                sProductCategoryCode = GetProductCategoryCode(CType(oSaleOrderLine.Product.ProductType, BusinessEntity).Id)
                sCustomerReferenceNumber = sProductCategoryCode & "-" & Format(CType(oSaleOrderLine.Product, BusinessEntity).Id, "#00000")
            Else
                sCustomerReferenceNumber = ""
            End If

            ' The label is derived from the edited line and serves as the new side of the UPC
            ' name, number, pull date and retail price checks. The edited line's own UPCBox is not
            ' used for them.
            oUPCLabel = GetSaleOrderLineUPC(SaleOrder.Lines(iLineCounter), Nothing)


            ' Text fields are trimmed, lowercased and stripped of spaces before comparing, so "Box
            ' A" and "boxa" count as equal. The reported values are only trimmed and keep their
            ' case. Trim on a Nothing string throws, so both sides need a value.
            If oSaleOrderLine.ProductName.Trim.ToLower.Replace(" ", "") <> SaleOrder.Lines(iLineCounter).ProductName.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "Name"
                oModificationReportItem.OldValue = oSaleOrderLine.ProductName.Trim
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).ProductName.Trim
                ' The line id comes from the edited line, so the entry points at the line as it
                ' will be saved.
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id

                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.BoxCode.Trim.ToLower.Replace(" ", "") <> SaleOrder.Lines(iLineCounter).BoxCode.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "BoxCode"
                oModificationReportItem.OldValue = oSaleOrderLine.BoxCode.Trim
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).BoxCode.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.SKU.Trim.ToLower.Replace(" ", "") <> SaleOrder.Lines(iLineCounter).SKU.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "Slot/SKU"
                oModificationReportItem.OldValue = oSaleOrderLine.SKU.Trim
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).SKU.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            ' The stored line's UPCBox is compared against the computed label using the same
            ' normalisation as the other text fields. Both must be present with non-Nothing text.
            If oSaleOrderLine.UPCBox.Name.Trim.ToLower.Replace(" ", "") <> oUPCLabel.Name.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "UPCName"
                oModificationReportItem.OldValue = oSaleOrderLine.UPCBox.Name.Trim
                oModificationReportItem.NewValue = oUPCLabel.Name.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.UPCBox.Number.Trim.ToLower.Replace(" ", "") <> oUPCLabel.Number.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "UPC"
                oModificationReportItem.OldValue = oSaleOrderLine.UPCBox.Number.Trim
                oModificationReportItem.NewValue = oUPCLabel.Number.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.UPCBox.PullDate.Trim.ToLower.Replace(" ", "") <> oUPCLabel.PullDate.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "PullDate"
                oModificationReportItem.OldValue = oSaleOrderLine.UPCBox.PullDate.Trim
                oModificationReportItem.NewValue = oUPCLabel.PullDate.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.UPCBox.RetailPrice.Trim.ToLower.Replace(" ", "") <> oUPCLabel.RetailPrice.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "RetailPrice"
                oModificationReportItem.OldValue = oSaleOrderLine.UPCBox.RetailPrice.Trim
                oModificationReportItem.NewValue = oUPCLabel.RetailPrice.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            ' Boxes, Pack and PackUnit are compared exactly, with no rounding.
            If oSaleOrderLine.Boxes <> SaleOrder.Lines(iLineCounter).Boxes Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "Boxes"
                oModificationReportItem.OldValue = oSaleOrderLine.Boxes.ToString
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).Boxes.ToString
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.Pack <> SaleOrder.Lines(iLineCounter).Pack Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "Pack"
                oModificationReportItem.OldValue = oSaleOrderLine.Pack.ToString
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).Pack.ToString
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            If oSaleOrderLine.PackUnit <> SaleOrder.Lines(iLineCounter).PackUnit Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "PackUnit"
                oModificationReportItem.OldValue = oSaleOrderLine.PackUnit.ToString
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).PackUnit.ToString
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            ' Both prices are rounded to 3 decimals before comparing. 1.2344 and 1.2341 both round
            ' to 1.234 and give no entry, while 1.2346 rounds to 1.235 and does. Math.Round rounds
            ' midpoints to even by default. The report shows the unrounded values.
            If Math.Round(oSaleOrderLine.Price, 3) <> Math.Round(SaleOrder.Lines(iLineCounter).Price, 3) Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "Price"
                oModificationReportItem.OldValue = oSaleOrderLine.Price.ToString
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).Price.ToString
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            ' CustomerPrice is nullable on both sides, and a missing value is treated as 0. A
            ' price going from Nothing to 0 is therefore not reported, and a missing price is
            ' reported as 0.
            Dim decCustomerPrice = SaleOrder.Lines(iLineCounter).CustomerPrice
            If Not oSaleOrderLine.CustomerPrice.HasValue Then
                ' Writes 0 into the stored copy's line so that the .Value read below cannot fail.
                ' This changes only the in-memory copy loaded above.
                oSaleOrderLine.CustomerPrice = 0
            End If
            If Not decCustomerPrice.HasValue Then
                decCustomerPrice = 0
            End If
            If Math.Round(oSaleOrderLine.CustomerPrice.Value, 3) <> Math.Round(decCustomerPrice.Value, 3) Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "CustomerPrice"
                oModificationReportItem.OldValue = oSaleOrderLine.CustomerPrice.Value.ToString
                oModificationReportItem.NewValue = decCustomerPrice.Value.ToString
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            ' Comments are only compared when the edited line has one, so clearing a comment to
            ' Nothing is never reported. The stored line's Comments must be non-Nothing for the
            ' Trim call.
            If SaleOrder.Lines(iLineCounter).Comments IsNot Nothing AndAlso oSaleOrderLine.Comments.Trim.ToLower.Replace(" ", "") <> SaleOrder.Lines(iLineCounter).Comments.Trim.ToLower.Replace(" ", "") Then
                oModificationReportItem = New BusinessEntities.ModificationReportItem
                oModificationReportItem.Product = sCustomerReferenceNumber
                oModificationReportItem.FieldName = "Comments"
                oModificationReportItem.OldValue = oSaleOrderLine.Comments.Trim
                oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).Comments.Trim
                oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).Id
                lModificationReportItem.Add(oModificationReportItem)
            End If

            ' Reset for each line so that store rows are indexed from the start of the current
            ' line's list.
            Dim iLineStoreCounter As Integer = 0
            ' Store rows are paired by position within the line. The loop stops at the shorter of
            ' the two store lists, so stored rows without an edited counterpart get no entry.
            If oSaleOrderLine.SaleOrderLineStores IsNot Nothing Then
                For Each oSaleOrderLineStore In oSaleOrderLine.SaleOrderLineStores
                    ' Also leaves the loop when the edited line has no store list at all. In that
                    ' case none of the stored line's store rows are compared.
                    If SaleOrder.Lines(iLineCounter).SaleOrderLineStores Is Nothing OrElse Not iLineStoreCounter < SaleOrder.Lines(iLineCounter).SaleOrderLineStores.Count Then
                        Exit For
                    End If

                    ' Store-level entries reuse the "Boxes" and "Price" field names of the
                    ' line-level checks. StoreId, set only here, is what tells them apart in the
                    ' report.
                    If oSaleOrderLineStore.Boxes <> SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).Boxes Then
                        oModificationReportItem = New BusinessEntities.ModificationReportItem
                        oModificationReportItem.Product = sCustomerReferenceNumber
                        oModificationReportItem.FieldName = "Boxes"
                        oModificationReportItem.OldValue = oSaleOrderLineStore.Boxes.ToString
                        oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).Boxes.ToString
                        ' The line id comes from the edited store row rather than from the
                        ' enclosing line.
                        oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).LineId
                        oModificationReportItem.StoreId = SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).StoreId
                        lModificationReportItem.Add(oModificationReportItem)
                    End If

                    ' Uses the same 3-decimal rounding as the line price, so sub-thousandth
                    ' differences in store prices are not reported.
                    If Math.Round(oSaleOrderLineStore.Price, 3) <> Math.Round(SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).Price, 3) Then
                        oModificationReportItem = New BusinessEntities.ModificationReportItem
                        oModificationReportItem.Product = sCustomerReferenceNumber
                        oModificationReportItem.FieldName = "Price"
                        oModificationReportItem.OldValue = oSaleOrderLineStore.Price.ToString
                        oModificationReportItem.NewValue = SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).Price.ToString
                        oModificationReportItem.LineId = SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).LineId
                        oModificationReportItem.StoreId = SaleOrder.Lines(iLineCounter).SaleOrderLineStores(iLineStoreCounter).StoreId
                        lModificationReportItem.Add(oModificationReportItem)
                    End If

                    ' Advances the store-row index in step with the For Each over the stored rows,
                    ' keeping the positional pairing aligned.
                    iLineStoreCounter += 1
                Next
            End If

            ' Advanced after all of this line's checks, including its store rows, so
            ' SaleOrder.Lines(iLineCounter) refers to the same line throughout one pass.
            iLineCounter += 1
        Next


        ' Runs after all comparisons so that every header, line and store entry gets the same
        ' values. Id here receives the order's Id, not a per-item value.
        For Each oModificationReportItem In lModificationReportItem
            oModificationReportItem.Id = SaleOrder.Id
            oModificationReportItem.CreatedBy = SaleOrder.CreatedBy
        Next
        ' Items are returned in check order: header fields first, then, for each line in turn, its
        ' own fields followed by its store rows.
        Return lModificationReportItem

    End Function

End Class
