' Inserts a product purchase order and its lines in one SQL transaction and returns the inserted
' order with its new ids filled in. The method works on a deep clone of the caller's order and
' reads procurement settings to choose how the PO number is allocated. It writes the header row to
' tblFlowerOrders, then for each line inserts a tblProductOrderLines row, reads back its id and
' identifier, and recomputes StemsPerBunch; farm order lines and vendor inventory are reconciled
' when those conditions hold. It then saves adjustments, writes an 'Order Created' change-log row,
' and records line reference changes as modification report items. Every statement and helper
' shares one Command bound to the transaction, so any exception rolls back the whole order before
' being rethrown.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports Microsoft.ServiceBus.Messaging
Imports JalriNo.Integration.Core
Imports JalriNo.Infra.Common.ServiceBus
Imports JalriNo.Hardgoods.DataAccess
Imports gsCore = GalviNor.Core
Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region " Purchase Order "


    ''' <summary>
    ''' InsertProductPurchaseOrder
    ''' </summary>
    ''' <param name="ProductPurchaseOrder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InsertProductPurchaseOrder(ByVal ProductPurchaseOrder As ProductPurchaseOrder) As ProductPurchaseOrder
        ' Settings are read through their own manager before this method opens its connection, so
        ' that read is not part of the transaction below.
        Dim dbManagerSettings As New DBManagerSettings(ConnString)
        Dim dtrProcurementSetting As DataRow
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Transaction As SqlTransaction = Nothing
        Dim PurchaseOrder As New ProductPurchaseOrder
        Dim modificationReportCollection As New List(Of ModificationReportItem)
        Dim productName As String
        Dim purchaseOrderId As Integer
        Dim POId As Integer
        Dim poLineId As Integer
        Dim ApproveSaleOrderToFarm As Boolean
        Dim FarmOrderLine As FarmOrderLine
        Dim VendorFlowersInventoryAvailableBoxes As Integer
        Dim sValidate As String = ""
        Dim MaxAmountBoxes As Integer = 0

        ' The method writes ids, POId and line changes to this clone and returns it, while the
        ' parameter is still used for the farm-line recalculation, the vendor inventory POType and
        ' the report CreatedBy.
        PurchaseOrder = ProductPurchaseOrder.DeepClone

        dtrProcurementSetting = dbManagerSettings.GetProcurementSettings()
        ' ApproveFarmOrder is read once here and then gates farm order line reconciliation for
        ' every line in the loop.
        ApproveSaleOrderToFarm = dtrProcurementSetting("ApproveFarmOrder")

        Dim sbSQL As New Text.StringBuilder
        Try
            Connection.Open()
            ' The transaction must be set on Command before any statement runs, because every
            ' helper below receives this same Command and its work joins the same commit or
            ' rollback.
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            ' The header id is taken from GetNextID rather than from an identity, so it is known
            ' before the insert and can be reused as the FlowerOrderId of each line.
            purchaseOrderId = GetNextID("tblFlowerOrders", "FlowerOrderId", Command)
            ' This value is overwritten for each line by the identity read after that line's
            ' insert.
            poLineId = GetNextID("tblProductOrderLines", "POLineId", Command)

            ' Under DifferentConsecutive the PO number follows only tblFlowerOrders; under
            ' UniqueConsecutive it is shared with hardgood orders; if the setting matches neither
            ' mode, POId keeps its default of 0.
            If dtrProcurementSetting("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.DifferentConsecutive Then
                POId = GetNextID("tblFlowerOrders", "POId", Command)
            ElseIf dtrProcurementSetting("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.UniqueConsecutive Then
                Dim HardgoodPOId As Integer = GetNextID("tblHardgoodOrders", "POId", "CompanyId", 0, Command)
                Dim FlowersPOId As Integer = GetNextID("tblFlowerOrders", "POId", "CompanyId", 0, Command)
                ' The larger candidate wins so the number stays ahead of both tables, e.g.
                ' hardgoods 120 and flowers 118 gives POId 120.
                POId = IIf(FlowersPOId >= HardgoodPOId, FlowersPOId, HardgoodPOId)
            End If

            PurchaseOrder.POId = POId

            ' The header lists 27 columns, and the values appended below must follow exactly this
            ' order, one comma-terminated value per column except the last.
            sbSQL.AppendLine("INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId")
            sbSQL.AppendLine(", DueDate, Reference, OrderReferenceUC, InvoiceNumber, TimeRequired, Comments, DateCreated, POType, CreatedBy, ShipToId, FlowerPurchaseStandingOrderId")
            sbSQL.AppendLine(", DateTransferred, SentByCompanyId, FlowerOrderShipmentId, RelatedOrderId, RequestedToVendor, VendorStatusId, IsRequest,SupplyChainRouteId, ShippingDate, PurchaseOrderType")
            sbSQL.AppendLine(", CarrierId, DefaultStorageZone) VALUES (")
            sbSQL.AppendFormat("{0},", purchaseOrderId)
            sbSQL.AppendFormat("{0} ,", PurchaseOrder.POId)
            ' CompanyId is always written as 0.
            sbSQL.AppendLine("0,")
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.VendorId))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.DueDate))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.Reference))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.OrderReferenceUC))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.InvoiceNumber))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.TimeRequired))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.Comments))
            sbSQL.AppendLine("GETDATE(),")
            ' The POType column receives the literal 1, and the clone's POType property is set to
            ' POTypes.Products separately just below.
            sbSQL.AppendLine("1,")
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.CreatedBy))
            PurchaseOrder.POType = POTypes.Products

            ' A value of -1 is the "not set" marker here and in the optional ids that follow, and
            ' it is written as SQL NULL instead of the number.
            If (PurchaseOrder.ShipToId = -1) Then
                sbSQL.AppendLine("NULL,")
            Else
                sbSQL.AppendFormat("{0},", PurchaseOrder.ShipToId)
            End If

            If PurchaseOrder.FlowerPurchaseStandingOrderId = -1 Then
                sbSQL.AppendLine("NULL,")
            Else
                sbSQL.AppendFormat("{0},", PurchaseOrder.FlowerPurchaseStandingOrderId)
            End If

            sbSQL.AppendLine(FormatSQLString(PurchaseOrder.DateTransferred) + ",")

            ' OwnerId fills the SentByCompanyId column.
            If PurchaseOrder.OwnerId <> -1 Then
                sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.OwnerId))
            Else
                sbSQL.AppendLine("NULL,")
            End If

            ' Both a missing Shipment and a Shipment whose Id is -1 produce NULL for
            ' FlowerOrderShipmentId.
            If Not PurchaseOrder.Shipment Is Nothing Then
                If PurchaseOrder.Shipment.Id <> -1 Then
                    sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.Shipment.Id))
                Else
                    sbSQL.AppendLine("NULL,")
                End If
            Else
                sbSQL.AppendLine("NULL,")
            End If

            ' ForeignId fills the RelatedOrderId column.
            If PurchaseOrder.ForeignId <> -1 Then
                sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.ForeignId))
            Else
                sbSQL.AppendLine("NULL,")
            End If


            ' RequestedToVendor is stamped with the server time, just like DateCreated.
            sbSQL.AppendLine("GETDATE(),")

            ' Only these three status texts map to codes, Requested 0, Approved 1 and Rejected 3;
            ' any other text, including empty, stores NULL.
            If PurchaseOrder.VendorStatus = "Requested" Then
                sbSQL.AppendLine("0,") 'Requested
            ElseIf PurchaseOrder.VendorStatus = "Approved" Then
                sbSQL.AppendLine("1,") 'Approved
            ElseIf PurchaseOrder.VendorStatus = "Rejected" Then
                sbSQL.AppendLine("3,") 'Rejected
            Else
                sbSQL.AppendLine("NULL,")
            End If

            ' In Visual Basic CInt(True) is -1, so Math.Abs turns True into 1 and leaves False as
            ' 0 for the bit column.
            sbSQL.AppendFormat(Math.Abs(CInt(PurchaseOrder.IsRequest)) & ",")

            If PurchaseOrder.SupplyChainRouteId.HasValue Then
                sbSQL.AppendFormat("{0},", PurchaseOrder.SupplyChainRouteId.Value)
            Else
                sbSQL.AppendLine("NULL,")
            End If

            If PurchaseOrder.ShippingDate.HasValue Then
                sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.ShippingDate))
            Else
                sbSQL.AppendLine("NULL,")
            End If

            sbSQL.AppendFormat("{0},", PurchaseOrder.PurchaseOrderType)

            'Carrier Id added 
            If (PurchaseOrder.CarrierId = -1) Then
                sbSQL.AppendLine("NULL, ")
            Else
                sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.CarrierId))
            End If

            ' DefaultStorageZone is the last value, so it carries no trailing comma and must stay
            ' last if columns are added.
            If (PurchaseOrder.DefaultStorageZone.HasValue) Then
                sbSQL.AppendLine(FormatSQLString(PurchaseOrder.DefaultStorageZone))
            Else
                sbSQL.AppendLine("NULL")
            End If

            sbSQL.AppendLine(")")
            Command.CommandText = sbSQL.ToString()
            Command.ExecuteNonQuery()

            ' The id is set only after the header insert succeeds, and each line insert uses it as
            ' its FlowerOrderId.
            PurchaseOrder.Id = purchaseOrderId
            'AddProductPurchaseOrderLines

            'Usado para identificar si el ID de la línea de la copra se debe guardar
            'Guid debe ser adicionado si la copra está vinculada a una venta o a una copra
            Dim addNewProductPurchaseOrderLine As Boolean

            ' The lines come from the clone, so the Boxes, Id and identifier changes made in this
            ' loop appear on the returned order.
            For Each ProductPurchaseOrderLine As ProductPurchaseOrderLine In PurchaseOrder.Lines
                addNewProductPurchaseOrderLine = False

                ' The flag is reset for every line, so the identifier column is added only for
                ' lines that already carry an identifier value.
                If ProductPurchaseOrderLine.ProductOrderLinesIdentifier IsNot Nothing AndAlso ProductPurchaseOrderLine.ProductOrderLinesIdentifier.HasValue Then
                    addNewProductPurchaseOrderLine = True
                End If
                ' This insert lists 27 fixed columns plus the optional identifier column, and the
                ' values must follow the same order.
                sbSQL = New Text.StringBuilder("INSERT INTO tblProductOrderLines ")
                sbSQL.AppendLine("(FlowerOrderId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes")
                sbSQL.AppendLine(", Pack, Stems, CostUnit, CostPerUnit, FarmSubLineId, OrderId, ForeignOrderId")
                sbSQL.AppendLine(", CustomerId, ProductPurchaseStandingOrderLineId, RelatedLineId, UPCNumber, SlotNumber")
                sbSQL.AppendLine(", RetailPrice, PullDate, Reference, BoxesRequested, VendorFlowerInventoryId, Comments, OriginalRecipeId, FOBLocationId")

                If addNewProductPurchaseOrderLine Then
                    sbSQL.AppendLine(", ProductOrderLinesIdentifier")
                End If

                sbSQL.AppendLine(") VALUES (")
                sbSQL.AppendLine(PurchaseOrder.Id.ToString)
                ' RecipeId is filled from Product.Id and ProductId from Product.ProductType.Id.
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Product.Id))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Product.ProductType.Id))

                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Name))
                sbSQL.AppendFormat(",{0}", Math.Abs(CInt(ProductPurchaseOrderLine.Product.IsCombo)))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.BoxCode))

                ' A rejected order stores 0 boxes and also sets the line's Boxes to 0, so
                ' BoxesRequested and the vendor inventory check below both see 0.
                If PurchaseOrder.VendorStatus = "Rejected" Then
                    sbSQL.AppendLine(",0")
                    ProductPurchaseOrderLine.Boxes = 0
                Else
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Boxes))
                End If

                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Pack))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Stems))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.CostUnit))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.CostPerUnit))

                ' The -1 checks below decide whether each optional reference is written as a
                ' number or as NULL.
                If ProductPurchaseOrderLine.FarmSubLineId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.FarmSubLineId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If ProductPurchaseOrderLine.OrderId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.OrderId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If ProductPurchaseOrderLine.ForeignOrderId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.ForeignOrderId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If ProductPurchaseOrderLine.CustomerId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.CustomerId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If ProductPurchaseOrderLine.StandingOrderLineId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.StandingOrderLineId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If ProductPurchaseOrderLine.RelatedLineId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.RelatedLineId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.UPCNumber))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.SlotNumber))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.RetailPrice))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.PullDate))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Reference))
                sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Boxes))

                If ProductPurchaseOrderLine.VendorFlowerInventoryId.HasValue Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.VendorFlowerInventoryId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                ' Line comments take precedence, the farm sub-line comments are the fallback, and
                ' NULL is written only when both are empty.
                If ProductPurchaseOrderLine.Comments <> "" Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.Comments))
                ElseIf ProductPurchaseOrderLine.FarmSubLineComments <> "" Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.FarmSubLineComments))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If ProductPurchaseOrderLine.OriginalRecipeId <> -1 Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.OriginalRecipeId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If
                ' FOBLocationId uses 0, not -1, as its "not set" marker.
                sbSQL.AppendFormat(",{0}", IIf(ProductPurchaseOrderLine.FOBLocationId = 0, "NULL", FormatSQLString(ProductPurchaseOrderLine.FOBLocationId)))

                ' This value is appended last to pair with the optional column added before
                ' VALUES.
                If addNewProductPurchaseOrderLine Then
                    sbSQL.AppendFormat(",{0}", FormatSQLString(ProductPurchaseOrderLine.ProductOrderLinesIdentifier.Value.ToString()))
                End If

                sbSQL.AppendLine(")")
                Command.CommandText = sbSQL.ToString()
                Command.ExecuteNonQuery()

                ' The identity generated by this insert on the shared connection becomes the
                ' line's Id and is used by the follow-up statements for this row.
                sbSQL = New Text.StringBuilder("SELECT  @@IDENTITY")
                Command.CommandText = sbSQL.ToString()
                poLineId = CInt(Command.ExecuteScalar())
                ProductPurchaseOrderLine.Id = poLineId

                ' obtener el ProductOrderLinesIdentifier para asignarlo a los ProductPurchaseOrderLine (como puede verse ya es Guid)
                sbSQL = New Text.StringBuilder("SELECT ProductOrderLinesIdentifier FROM tblProductOrderLines WHERE POLineId = " + poLineId.ToString())
                ' Reading the identifier back gives every line the value stored in the row,
                ' whether it was supplied at 284 or left out of the insert.
                Command.CommandText = sbSQL.ToString()
                ProductPurchaseOrderLine.ProductOrderLinesIdentifier = CType(Command.ExecuteScalar(), Guid)

                'Updating StemsPerBunch in ProductLinesOrder to count total stems from original recipe when the product is Basic or Recipe
                If ProductPurchaseOrderLine.Product.IsCombo Then
                    ' For a combo, StemsPerBunch is the quantity-weighted average of stems per
                    ' recipe, e.g. 2 recipes of 10 stems and 3 of 5 stems give (20+15)/5 = 7; both
                    ' sums are cast to Float so the division keeps its fraction.
                    sbSQL = New Text.StringBuilder(" UPDATE tblProductOrderLines SET ")
                    sbSQL.AppendLine(" StemsPerBunch = ")
                    sbSQL.AppendLine(" CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems ")
                    sbSQL.AppendLine(" FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN ")
                    sbSQL.AppendLine(" tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId ")
                    sbSQL.AppendLine(" WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / ")
                    sbSQL.AppendLine(" CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack ")
                    sbSQL.AppendLine(" FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) ")
                    sbSQL.AppendFormat(" WHERE POLineId = {0}", poLineId.ToString)
                Else
                    ' For a non-combo product, StemsPerBunch is the sum of the stems of the flower
                    ' recipes joined to the line's RecipeId.
                    sbSQL = New Text.StringBuilder(" UPDATE tblProductOrderLines SET ")
                    sbSQL.AppendLine(" StemsPerBunch = (")
                    sbSQL.AppendLine(" SELECT SUM(tblFlowerRecipes.Stems) AS Stems ")
                    sbSQL.AppendLine(" FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId ")
                    sbSQL.AppendLine(" WHERE tblRecipes.RecipeId = tblProductOrderLines.RecipeId) ")
                    sbSQL.AppendFormat(" WHERE POLineId = {0}", poLineId.ToString)
                End If
                ' This update has to run after the insert, because its subqueries read the
                ' RecipeId of the row it is updating.
                Command.CommandText = sbSQL.ToString()
                Command.ExecuteNonQuery()

                'Verify if Copra Line was created from the auto creation process when the config parameter ApproveFarmOrder is on
                If ProductPurchaseOrderLine.FarmSubLineId <> -1 And ApproveSaleOrderToFarm Then
                    ' Reconciliation runs only for a line tied to a farm sub-line while
                    ' ApproveFarmOrder is on.
                    FarmOrderLine = New FarmOrderLine
                    FarmOrderLine = GetFarmOrderLine(ProductPurchaseOrderLine.FarmSubLineId, Command)
                    ' The caller's original order is passed here together with the cloned line.
                    RecalculateFarmOrderLines(FarmOrderLine, ProductPurchaseOrder, ProductPurchaseOrderLine, Command)

                    ' MaxAmountBoxes starts at 0 and is handed to the validator, and the error
                    ' message reports whatever value it holds afterwards.
                    If Not ValidateFarmOrderLinesBoxes(FarmOrderLine, MaxAmountBoxes, Command) Then

                        sValidate = ""
                        sValidate = ProductPurchaseOrderLine.Product.ProductType.Code.ToString() + "-" + ProductPurchaseOrderLine.Product.Id.ToString()
                        ' Throwing here rolls back the header and every line already inserted, so
                        ' no partial order is left behind.
                        Throw New Exception("Error: sum boxes for product " + sValidate + " in sale order " + ProductPurchaseOrderLine.OrderId.ToString() + "  cannot be more than " + MaxAmountBoxes.ToString() + "")
                    End If

                End If

                If ProductPurchaseOrderLine.VendorFlowerInventoryId.HasValue Then

                    ' This availability lookup is not given Command.
                    VendorFlowersInventoryAvailableBoxes = GetVendorFlowersInventoryBoxesAvailable(ProductPurchaseOrderLine.VendorFlowerInventoryId.Value)

                    ' Requesting exactly the available amount is allowed, e.g. 5 of 5 boxes, while
                    ' 6 of 5 throws and rolls back the order.
                    If ProductPurchaseOrderLine.Boxes <= VendorFlowersInventoryAvailableBoxes Then
                        ' The inventory link uses the line id read back after the insert and the
                        ' POType of the caller's order.
                        SaveVendorInventoryToPO(ProductPurchaseOrderLine.VendorFlowerInventoryId.Value, ProductPurchaseOrderLine.Id,
                                                    ProductPurchaseOrder.POType, ProductPurchaseOrderLine.Boxes, Command)
                    Else
                        Throw New Exception("Error: The total amount of boxes surpasses the total amount of available boxes. Boxes Available:" + VendorFlowersInventoryAvailableBoxes.ToString())
                    End If

                End If

            Next

            'Saving fill
            PurchaseOrder = SaveProductOrderAdjustments(PurchaseOrder, Command)

            'Update Adjustment To Lines
            FillProductOrderLinesAdjustments(PurchaseOrder, Command)

            ' Exactly one 'Order Created' log row is written per order, with '-' for both values
            ' and NULL for Product.
            sbSQL = New Text.StringBuilder("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
            sbSQL.AppendLine("FieldName, OldValue, NewValue, Product, LogDate) VALUES (")
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.Id))
            sbSQL.AppendFormat("{0},", FormatSQLString(PurchaseOrder.CreatedBy))
            sbSQL.AppendLine("'Order Created',")
            sbSQL.AppendLine("'-',")
            sbSQL.AppendLine("'-',")
            sbSQL.AppendLine(" NULL,")
            sbSQL.AppendLine(" GETDATE()")
            sbSQL.AppendLine(")")
            Command.CommandText = sbSQL.ToString()
            Command.ExecuteNonQuery()

            ' This second pass runs after all lines are inserted and compares each line's current
            ' Reference with its OriginalReference.
            For Each pol As ProductPurchaseOrderLine In PurchaseOrder.Lines
                ' Both references are trimmed, lowercased and stripped of spaces before
                ' comparison, so "Box A" and "boxa" count as equal and produce no report item.
                If Not pol.OriginalReference Is Nothing AndAlso pol.OriginalReference.Trim().ToLower().Replace(" ", "") <> pol.Reference.Trim().ToLower().Replace(" ", "") Then

                    'Create the modifications report item
                    Dim reportItem As Object = New ModificationReportItem
                    productName = pol.Product.Name
                    reportItem.CreatedBy = ProductPurchaseOrder.CreatedBy
                    reportItem.CreationDate = Now
                    reportItem.FieldName = "Reference"
                    ' An empty reference is reported as "-" so the report never shows a blank
                    ' value.
                    reportItem.OldValue = IIf(pol.OriginalReference IsNot Nothing AndAlso pol.OriginalReference <> String.Empty, pol.OriginalReference, "-")
                    reportItem.NewValue = IIf(pol.Reference IsNot Nothing AndAlso pol.Reference <> String.Empty, pol.Reference, "-")
                    reportItem.Product = productName

                    modificationReportCollection.Add(reportItem)
                End If
            Next

            ' SaveModificationReportItems runs only when at least one line reference changed.
            If modificationReportCollection.Count > 0 Then
                'Save the item
                SaveModificationReportItems(PurchaseOrder.Id, modificationReportCollection, Command)
            End If

            ' The commit happens only after every insert, update and helper call has succeeded.
            Transaction.Commit()
        Catch err As Exception
            ' On failure the clone is discarded and the exception rethrown, so callers never
            ' receive a partly saved order.
            PurchaseOrder = Nothing
            If Transaction IsNot Nothing Then
                Transaction.Rollback()
            End If
            Throw err
        Finally
            ' These cleanup steps run on both the success and the failure path, after a commit or
            ' a rollback.
            Connection.Close()
            If Transaction IsNot Nothing Then
                Transaction.Dispose()
            End If
            Command.Dispose()
            Connection.Dispose()
        End Try
        ' The returned clone carries the new Id, the POId and, for each line, its database id and
        ' identifier.
        Return PurchaseOrder

    End Function

#End Region

End Class
