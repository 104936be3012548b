Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers
Imports GalviNor.Core
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Infra
Imports JalriNo.Infra.ServiceBus
Imports System.Text
Imports System.Data
Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region " Private Functions "

    ''' <summary>
    ''' Saves an edited purchase order in a single transaction. It rewrites the header and updates
    ''' lines that have an Id. Lines with Id -1 are inserted. For each line it syncs the linked farm
    ''' line, the shipment line and the vendor inventory. It then sets the vendor status and
    ''' rebuilds the adjustments. Every step works on the deep clone, so new line Ids, reset box
    ''' counts and box codes end up on the returned object. Any exception rolls back all writes and
    ''' is rethrown.
    ''' </summary>
    Private Function UpdateProductPurchaseOrder(ByVal ProductPurchaseOrder As ProductPurchaseOrder) As ProductPurchaseOrder
        ' One SqlCommand is reused for every statement. It is also passed to each helper that
        ' takes it, so their SQL runs inside the same transaction and is rolled back with it.
        Dim SQL As String,
            Conn As SqlConnection = New SqlConnection(ConnString),
            DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString),
            DBManagerSettings As New JalriNo.DataAccess.DBManagerSettings(ConnString),
            DBManagerVendors As New JalriNo.DataAccess.DBManagerVendors(ConnString),
            Cmd As New SqlCommand,
            Trans As SqlTransaction = Nothing,
            ProductPurchaseOrderCopy As New ProductPurchaseOrder,
            FlowerOrderId As Integer,
            BoxesRequestedInPO As Integer,
            ModificationReportItems As List(Of ModificationReportItem)

        ' boxesInPO adds up the boxes of the lines that are updated, not inserted, for the
        ' Approved status check. POLineIds builds a comma-separated list of line Ids for the
        ' adjustment delete. UserId is 1 and is passed to the shipment helpers.
        Dim boxesInPO As Integer,
            POLineIds As String,
            FlowerOrderShipmentId As Integer? = Nothing,
            FarmSubLineId As Integer,
            ValidationMessage As String,
            UserId As Integer = 1,
            FarmSupplyLinesIdsWithAdjustments As List(Of Integer),
            FullEquivalent As Decimal,
            FullEquivalentBoxes As Decimal? = Nothing,
            NewBoxesValues As String,
            NewBoxCodeValues As String,
            NewPackValues As String,
            NewFullEquivalentValues As String,
            TotalBoxesInFlowerOrderShipment As Integer,
            CurrentBoxCodeValue As String,
            FarmOrderCreatedAlreadyRejected As Boolean,
            AppoveFarmOrderValue As Boolean,
            ShipmentHeaderSecurity As Boolean,
            ProductPurchaseOrderLineProduct As String

        ' sumBoxes is passed to ValidateFarmOrderLinesBoxes and shown in its error message when a
        ' farm line fails validation.
        Dim VendorFlowerInventoryBoxesAvailable As Integer,
        ProductPurchaseOrderIsInUse As Boolean = False,
        ErrorMsg As String = "",
        sumBoxes As Integer = 0

        ' From here on, all reads, edits and the return value use the clone, not the argument. The
        ' argument is still read for VendorStatus, CreatedBy and Id.
        ProductPurchaseOrderCopy = ProductPurchaseOrder.DeepClone()
        FlowerOrderId = MyBase.GetNextID("tblFlowerOrderLines", "POLineId")
        ' This is read before the transaction opens, so it reflects the stored boxes requested
        ' before this save. It is compared with boxesInPO when an Approved status is set.
        BoxesRequestedInPO = GetBoxesRequestedInPO(ProductPurchaseOrder.Id)
        ' The modification items come from the incoming order before any write. Reference changes
        ' on new lines are added to this list later, and the whole list is saved at the end.
        ModificationReportItems = GetProductPurchaseOrderModificationReportItems(ProductPurchaseOrder)
        ' Settings are read once per call. ApproveFarmOrder decides whether lines linked to a farm
        ' sub-line update that farm line. OrderShipmentHeaderSecurity limits box changes on lines
        ' already in a shipment.
        Dim procurementSettings As DataRow = DBManagerSettings.GetProcurementSettings()
        AppoveFarmOrderValue = procurementSettings("ApproveFarmOrder")
        ShipmentHeaderSecurity = procurementSettings("OrderShipmentHeaderSecurity")
        Try
            Conn.Open()
            ' The transaction begins here. Everything up to Commit can be undone by a failure,
            ' including writes made by helpers that receive Cmd.
            Trans = Conn.BeginTransaction()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            Cmd.Transaction = Trans
            ' This decides how much of the header may change. If the order is already in a flower
            ' order shipment, only the invoice number is rewritten and the vendor status is left
            ' alone.
            ProductPurchaseOrderIsInUse = ProductPurchaseOrderIsDefinedInFlowerOrderShimpent(ProductPurchaseOrderCopy.Id,
                                                                                             Cmd)
            If Not ProductPurchaseOrderIsInUse Then
                ' This is the full header rewrite. A -1 Id, or Nothing for optional values,
                ' becomes SQL NULL. For example, ShipToId -1 gives "ShipToId = NULL,".
                SQL = "UPDATE tblFlowerOrders SET "
                SQL += "VendorId = " + FormatSQLString(ProductPurchaseOrderCopy.VendorId) + ","
                SQL += "DueDate = " + FormatSQLString(ProductPurchaseOrderCopy.DueDate) + ","
                If ProductPurchaseOrderCopy.ShippingDate IsNot Nothing Then
                    SQL += "ShippingDate = " + FormatSQLString(ProductPurchaseOrderCopy.ShippingDate) + ","
                Else
                    SQL = SQL & "ShippingDate = NULL,"
                End If
                SQL += "Reference = " + FormatSQLString(ProductPurchaseOrderCopy.Reference) + ","
                SQL += "OrderReferenceUC = " + FormatSQLString(ProductPurchaseOrderCopy.OrderReferenceUC) + ","
                SQL += "InvoiceNumber = " + FormatSQLString(ProductPurchaseOrderCopy.InvoiceNumber) + ","
                SQL += "TimeRequired = " + FormatSQLString(ProductPurchaseOrderCopy.TimeRequired) + ","
                SQL += "Comments = " + FormatSQLString(ProductPurchaseOrderCopy.Comments) + ","

                'Add PurchaseOrderType

                SQL += "PurchaseOrderType = " + FormatSQLString(ProductPurchaseOrderCopy.PurchaseOrderType) + ","
                ' A missing Shipment object and a Shipment with Id -1 are both stored as no
                ' shipment.
                If ProductPurchaseOrderCopy.Shipment IsNot Nothing AndAlso
                    Not ProductPurchaseOrderCopy.Shipment.Id = -1 Then
                    SQL += "FlowerOrderShipmentId = " +
                          FormatSQLString(ProductPurchaseOrderCopy.Shipment.Id) + ","
                Else
                    SQL = SQL & "FlowerOrderShipmentId = NULL,"
                End If
                If ProductPurchaseOrderCopy.FlowerPurchaseStandingOrderId = -1 Then
                    SQL = SQL & "FlowerPurchaseStandingOrderId = NULL,"
                Else
                    SQL += "FlowerPurchaseStandingOrderId = " +
                          FormatSQLString(ProductPurchaseOrderCopy.FlowerPurchaseStandingOrderId) + ","
                End If
                If ProductPurchaseOrderCopy.ShipToId = -1 Then
                    SQL = SQL & "ShipToId = NULL,"
                Else
                    SQL = SQL & "ShipToId = " & ProductPurchaseOrderCopy.ShipToId.ToString & ","
                End If
                ' In VB, CInt(True) is -1, so Math.Abs turns True into 1 and False into 0 for the
                ' bit column.
                SQL = SQL & " " & "IsRequest = " & Math.Abs(CInt(ProductPurchaseOrderCopy.IsRequest)).ToString() & ","
                If ProductPurchaseOrderCopy.SupplyChainRouteId IsNot Nothing Then
                    SQL &= " SupplyChainRouteId = " & ProductPurchaseOrderCopy.SupplyChainRouteId.Value.ToString() & ","
                Else
                    SQL &= " SupplyChainRouteId = NULL,"
                End If
                If ProductPurchaseOrderCopy.CarrierId = -1 Then
                    SQL = SQL & "CarrierId = NULL,"
                Else
                    SQL += "CarrierId = " + FormatSQLString(ProductPurchaseOrderCopy.CarrierId) + ","
                End If

                '' NEW Default Storage Zone
                If ProductPurchaseOrderCopy.DefaultStorageZone IsNot Nothing Then
                    ' DefaultStorageZone is the last assignment and has no trailing comma, so the
                    ' WHERE clause can follow directly. A column added after it must add a comma
                    ' to the previous fragment.
                    SQL += "DefaultStorageZone = " + FormatSQLString(ProductPurchaseOrderCopy.DefaultStorageZone)
                Else
                    SQL = SQL & "DefaultStorageZone = NULL"
                End If
                '' END NEW

                SQL = SQL & " WHERE FlowerOrderId = " & ProductPurchaseOrderCopy.Id.ToString()

                Cmd.CommandText = SQL
                Cmd.ExecuteNonQuery()
            Else
                'Only Invoice Number when PO Line is used at least one time in FO Shipment
                SQL = "UPDATE tblFlowerOrders SET "
                ' The order is in use, so the invoice number is the only header field written.
                SQL += "InvoiceNumber = " + FormatSQLString(ProductPurchaseOrderCopy.InvoiceNumber)

                SQL = SQL & " WHERE FlowerOrderId = " & ProductPurchaseOrderCopy.Id.ToString()

                Cmd.CommandText = SQL
                Cmd.ExecuteNonQuery()
            End If

            ' The lines are processed one by one. An Id of -1 marks a line that is not yet stored
            ' and must be inserted. Any other Id is updated in place.
            For Each ProductPurchaseOrderLine As ProductPurchaseOrderLine In ProductPurchaseOrderCopy.Lines
                Dim ThereIsDifferentBoxesInPOLine As Boolean,
                    IsLastProductPOLineInShipment As Boolean = False,
                    BoxesDifference As Integer = 0,
                    FlowerOrderStandingShipmentId As Integer?

                ' The line's shipment is looked up first. It is needed later to check whether the
                ' shipment is closed and to push new box values into the shipment line.
                If ProductPurchaseOrderLine.Id <> -1 Then
                    'The product line is in the flower order, so it must be updated
                    FlowerOrderStandingShipmentId = GetFlowerOrderShipmentIdByPOLineId(ProductPurchaseOrderLine.Id,
                                                                                       UserId, Cmd)

                    ' OrderId and ForeignOrderId use -1 for none, which is written as NULL.
                    SQL = "UPDATE tblProductOrderLines SET"
                    ' For flower order, the Order Id column this has to be the Sales Header Id
                    SQL += " OrderId = " + IIf(ProductPurchaseOrderLine.OrderId <> -1,
                                                    FormatSQLString(ProductPurchaseOrderLine.OrderId),
                                                    "NULL")
                    SQL += ", ForeignOrderId = " + IIf(ProductPurchaseOrderLine.ForeignOrderId <> -1,
                                                            FormatSQLString(ProductPurchaseOrderLine.ForeignOrderId),
                                                            "NULL")
                    If ProductPurchaseOrderLine.CustomerId <> -1 Then
                        SQL += ", CustomerId = " + FormatSQLString(ProductPurchaseOrderLine.CustomerId)
                    Else
                        SQL = SQL & ", CustomerId = NULL "
                    End If

                    ' A line already in a shipment keeps its stored BoxCode. The in-memory code is
                    ' reset to the stored value so the full-equivalent lookup below uses the code
                    ' actually saved.
                    ThereIsDifferentBoxesInPOLine = POLineIsDefinedInFlowerOrderShipment(ProductPurchaseOrderLine.Id,
                                                                                         Cmd)
                    If Not ThereIsDifferentBoxesInPOLine Then
                        SQL += ", BoxCode = " + FormatSQLString(ProductPurchaseOrderLine.BoxCode)
                    Else
                        Dim CurrentBoxCodeValue1 As String = GetCurrentBoxCode(ProductPurchaseOrderLine.Id, Cmd)
                        ProductPurchaseOrderLine.BoxCode = CurrentBoxCodeValue1
                    End If


                    ' A Rejected vendor status sets boxes to 0 before the box rules run. On a line
                    ' already in a shipment, that 0 is then handled like any other reduction.
                    If ProductPurchaseOrder.VendorStatus = "Rejected" Then
                        ProductPurchaseOrderLine.Boxes = 0
                    End If

                    If Not ThereIsDifferentBoxesInPOLine Then
                        SQL += ", Boxes = " + FormatSQLString(ProductPurchaseOrderLine.Boxes)
                    Else
                        ' With security on, a line in a shipment can only shrink, and only while
                        ' its shipment is open. Otherwise the in-memory boxes go back to the
                        ' stored count. For example, stored 10 and requested 6 on an open shipment
                        ' writes 6, sets BoxesDifference to 4 and flags the follow-up work.
                        ' Requested 12 resets to 10 and writes nothing.
                        If ShipmentHeaderSecurity Then
                            Dim ShipmentIsClosed As Boolean = FlowerOrderShipmentIsClosed(FlowerOrderStandingShipmentId, Cmd)
                            Dim currentBoxesInPOLine1 As Integer = GetCurrentBoxesInPOLine(ProductPurchaseOrderLine.Id, Cmd)
                            If ProductPurchaseOrderLine.Boxes < currentBoxesInPOLine1 Then
                                If Not ShipmentIsClosed Then
                                    SQL += ", Boxes = " + FormatSQLString(ProductPurchaseOrderLine.Boxes)
                                    IsLastProductPOLineInShipment = True
                                    BoxesDifference = currentBoxesInPOLine1 - ProductPurchaseOrderLine.Boxes
                                Else
                                    ProductPurchaseOrderLine.Boxes = currentBoxesInPOLine1
                                End If
                            Else
                                ProductPurchaseOrderLine.Boxes = currentBoxesInPOLine1
                            End If
                        Else
                            ' With security off, a line in a shipment takes any new box count, but
                            ' its BoxCode still keeps the stored value.
                            SQL += ", Boxes = " + FormatSQLString(ProductPurchaseOrderLine.Boxes)
                        End If
                    End If

                    ' The remaining columns are copied from the line as they are. They do not
                    ' depend on shipment membership.
                    SQL += ", Pack = " + FormatSQLString(ProductPurchaseOrderLine.Pack)
                    SQL += ", CostUnit = " + FormatSQLString(ProductPurchaseOrderLine.CostUnit)
                    SQL += ", CostPerUnit = " + FormatSQLString(ProductPurchaseOrderLine.CostPerUnit)
                    SQL += ", UPCNumber = " + FormatSQLString(ProductPurchaseOrderLine.UPCNumber)
                    SQL += ", SlotNumber = " + FormatSQLString(ProductPurchaseOrderLine.SlotNumber)
                    SQL += ", RetailPrice = " + FormatSQLString(ProductPurchaseOrderLine.RetailPrice)
                    SQL += ", PullDate = " + FormatSQLString(ProductPurchaseOrderLine.PullDate)
                    SQL += ", Reference = " + FormatSQLString(ProductPurchaseOrderLine.Reference)

                    ' When no vendor inventory record is linked, the column is cleared. The
                    ' inventory check after the branch is also skipped.
                    If ProductPurchaseOrderLine.VendorFlowerInventoryId IsNot Nothing Then
                        SQL += ", VendorFlowerInventoryId = " + FormatSQLString(ProductPurchaseOrderLine.VendorFlowerInventoryId)
                    Else
                        SQL = SQL & ", VendorFlowerInventoryId = NULL "
                    End If


                    SQL += ", Comments = " + FormatSQLString(ProductPurchaseOrderLine.Comments)

                    '' NEW OriginalRecipeId

                    If ProductPurchaseOrderLine.OriginalRecipeId = -1 Then
                        SQL = SQL & ", OriginalRecipeId = NULL "
                    Else
                        SQL += ", OriginalRecipeId =  " + FormatSQLString(ProductPurchaseOrderLine.OriginalRecipeId)
                    End If

                    '' end NEW
                    SQL += ", FOBLocationId = " + IIf(ProductPurchaseOrderLine.FOBLocationId = 0, "NULL", FormatSQLString(ProductPurchaseOrderLine.FOBLocationId))
                    ' The FOBLocationId fragment just above uses 0, not -1, as its no-value
                    ' marker. The WHERE clause limits the update to this single PO line.
                    SQL += " WHERE POLineId = " + FormatSQLString(ProductPurchaseOrderLine.Id)

                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()

                    ' The total uses Boxes after any rejection or shipment-security reset, so it
                    ' reflects what was stored. New lines are not added to it.
                    boxesInPO = boxesInPO + ProductPurchaseOrderLine.Boxes


                    ' update stemsPerBunch
                    Dim str As New StringBuilder
                    ' StemsPerBunch is recomputed in SQL from the line's RecipeId. For a combo it
                    ' is the quantity-weighted average of stems per recipe. For example, recipes
                    ' with quantity 3 at 10 stems and quantity 1 at 6 stems give (30+6)/4 = 9.
                    ' Both sums are cast to Float, so the division does not truncate.
                    If ProductPurchaseOrderLine.Product.IsCombo Then
                        str.Append("UPDATE tblProductOrderLines SET ")
                        str.Append("StemsPerBunch = CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems ")
                        str.Append("FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN ")
                        str.Append("tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId ")
                        str.Append("WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / ")
                        str.Append("CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack ")
                        str.Append("FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) ")
                        str.Append("WHERE POLineId = ").Append(ProductPurchaseOrderLine.Id)
                    Else
                        ' For a single recipe it is the plain sum of stems over the recipe's
                        ' flower recipes.
                        str.Append("UPDATE tblProductOrderLines SET ")
                        str.Append("StemsPerBunch = (SELECT SUM(tblFlowerRecipes.Stems) AS Stems ")
                        str.Append("FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId ")
                        str.Append("WHERE tblRecipes.RecipeId = tblProductOrderLines.RecipeId) ")
                        str.Append("WHERE POLineId = ").Append(ProductPurchaseOrderLine.Id)
                    End If

                    SQL = str.ToString()
                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()

                    ' The Id is recorded so this line's stored adjustments are deleted before the
                    ' adjustments are rebuilt.
                    POLineIds &= ProductPurchaseOrderLine.Id.ToString & ","
                    ' This runs only when the line is linked to a farm sub-line and farm order
                    ' approval is on. With VB's non-short-circuit And, both sides are evaluated.
                    If ProductPurchaseOrderLine.FarmSubLineId <> -1 And AppoveFarmOrderValue Then
                        Dim CurrentFarmOrderLine As New FarmOrderLine,
                            CurrentBoxesAssigned As Integer = 0

                        CurrentFarmOrderLine = GetFarmOrderLine(ProductPurchaseOrderLine.FarmSubLineId, Cmd)
                        ' BoxesInPO for the farm line is the helper's total plus this line's
                        ' current boxes. For example, 5 plus 3 boxes stores 8.
                        CurrentBoxesAssigned = GetTotalBoxesByFarmLineId(CurrentFarmOrderLine.SubLineId,
                                                                         ProductPurchaseOrderLine.Id, Cmd)
                        CurrentBoxesAssigned = CurrentBoxesAssigned + ProductPurchaseOrderLine.Boxes

                        'Recalculate each row of Farm Order Line sales and modifications
                        RecalculateFarmOrderLines(CurrentFarmOrderLine, ProductPurchaseOrder, ProductPurchaseOrderLine,
                                                  Cmd)

                        ' The farm line's BoxesInPO is written after RecalculateFarmOrderLines has
                        ' run with the same command.
                        SQL = " UPDATE tblFarmLines SET "
                        SQL = SQL & " BoxesInPO = " & CurrentBoxesAssigned.ToString
                        SQL = SQL & " WHERE SubLineId = " & ProductPurchaseOrderLine.FarmSubLineId.ToString

                        Cmd.CommandText = SQL
                        Cmd.ExecuteNonQuery()
                        ' On a rejected order, the farm line is also marked rejected.
                        If ProductPurchaseOrder.VendorStatus = "Rejected" Then
                            SQL = " UPDATE tblFarmLines SET "
                            SQL = SQL & "IsRejected = " & 1
                            SQL = SQL & " WHERE SubLineId = " & ProductPurchaseOrderLine.FarmSubLineId.ToString

                            Cmd.CommandText = SQL
                            Cmd.ExecuteNonQuery()
                        End If

                        ' If validation fails, the throw rolls back every write made so far,
                        ' header included. The message names the product as type code, a dash,
                        ' then product Id, along with the sale order and sumBoxes.
                        If Not ValidateFarmOrderLinesBoxes(CurrentFarmOrderLine, sumBoxes, Cmd) Then
                            ErrorMsg = ""
                            ErrorMsg = ProductPurchaseOrderLine.Product.ProductType.Code.ToString() & "-" & ProductPurchaseOrderLine.Product.Id.ToString
                            Throw New Exception("Error: sum boxes for product " & ErrorMsg & " in sale order " & ProductPurchaseOrderLine.OrderId.ToString() & "  cannot be more than " & sumBoxes.ToString() & "")
                        End If

                    End If

                    ' The full-equivalent value depends on both the box count and the box code. A
                    ' missing definition aborts the whole save.
                    FullEquivalentBoxes = DBManagerProducts.GetFullEquivalentBoxes(ProductPurchaseOrderLine.Boxes,
                                                                                   ProductPurchaseOrderLine.BoxCode)
                    If Not FullEquivalentBoxes.HasValue Then
                        Throw New Exception("Error: Full equivalent are not defined for BoxCode: " &
                                            ProductPurchaseOrderLine.BoxCode.ToString & "")
                    Else
                        'Check if the product order is already inside of a shipment
                        If FlowerOrderStandingShipmentId.HasValue Then
                            'This product order was assigned to shipment, so this sales order has to be updated to the flower order shipment
                            FullEquivalent = FullEquivalentBoxes.Value
                            ' The shipment line is updated only when the PO line already belongs
                            ' to a shipment. It gets the final box count and its full equivalent.
                            UpdateFlowerOrderShipmentLinesBoxes(FlowerOrderStandingShipmentId, ProductPurchaseOrderLine.Id,
                                                                UserId, ProductPurchaseOrderLine.Boxes, FullEquivalent,
                                                                Cmd)
                        End If
                    End If


                    ' This runs only after the shrink path in the shipment-security block.
                    ' Sequence numbers in the shipment are recomputed, and inventory items
                    ' matching BoxesDifference are removed.
                    If ThereIsDifferentBoxesInPOLine Then
                        If IsLastProductPOLineInShipment Then
                            UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumberFromPurchaseOrder(
                                FlowerOrderStandingShipmentId, ProductPurchaseOrderLine, Cmd)

                            DeletePurchaseOrderInventoryItems(BoxesDifference,
                                                              ProductPurchaseOrderLine, Cmd)
                        End If

                    End If

                Else
                    'Add new PO line to an existing PO
                    FarmOrderCreatedAlreadyRejected = False
                    ' A new line that already carries a ProductOrderLinesIdentifier keeps it. The
                    ' extra column and value are appended only in that case.
                    If ProductPurchaseOrderLine.ProductOrderLinesIdentifier.HasValue AndAlso ProductPurchaseOrderLine.ProductOrderLinesIdentifier.HasValue Then
                        FarmOrderCreatedAlreadyRejected = True
                    End If
                    ' The column list and the VALUES list must stay in the same order. RecipeId
                    ' receives Product.Id, ProductId receives Product.ProductType.Id, and the
                    ' standing order line Id fills ProductPurchaseStandingOrderLineId.
                    SQL = "INSERT INTO tblProductOrderLines "
                    SQL = SQL & "(FlowerOrderId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes"
                    SQL = SQL & ", Pack, Stems, CostUnit, CostPerUnit, FarmSubLineId, OrderId,ForeignOrderId,  CustomerId"
                    SQL = SQL & ", ProductPurchaseStandingOrderLineId, RelatedLineId, UPCNumber, SlotNumber, RetailPrice"
                    SQL = SQL & ", PullDate, Reference, BoxesRequested, OriginalRecipeId, FOBLocationId"
                    If FarmOrderCreatedAlreadyRejected Then
                        SQL = SQL & ", ProductOrderLinesIdentifier"
                    End If
                    SQL = SQL & ") VALUES ("
                    SQL = SQL & ProductPurchaseOrderCopy.Id.ToString
                    ' Product.Id fills RecipeId. The StemsPerBunch update below joins on that
                    ' column.
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Product.Id)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Product.ProductType.Id)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Name)
                    SQL = SQL & "," & (Math.Abs(CInt(ProductPurchaseOrderLine.Product.IsCombo))).ToString
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.BoxCode)
                    ' A rejected order inserts 0 boxes and also zeroes the in-memory count.
                    ' BoxesRequested, the change log and the shipment line below all see 0.
                    If ProductPurchaseOrder.VendorStatus = "Rejected" Then
                        SQL = SQL & ",0"
                        ProductPurchaseOrderLine.Boxes = 0
                    Else
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Boxes)
                    End If
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Pack)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Stems)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.CostUnit)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.CostPerUnit)
                    ' FarmSubLineId, OrderId, ForeignOrderId, CustomerId, StandingOrderLineId and
                    ' RelatedLineId all use -1 for none, written as NULL.
                    If ProductPurchaseOrderLine.FarmSubLineId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.FarmSubLineId)
                    Else
                        SQL = SQL & ",NULL"
                    End If

                    If ProductPurchaseOrderLine.OrderId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.OrderId)
                    Else
                        SQL = SQL & ",NULL"
                    End If
                    If ProductPurchaseOrderLine.ForeignOrderId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.ForeignOrderId)
                    Else
                        SQL = SQL & ",NULL"
                    End If
                    If ProductPurchaseOrderLine.CustomerId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.CustomerId)
                    Else
                        SQL = SQL & ",NULL"
                    End If
                    If ProductPurchaseOrderLine.StandingOrderLineId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.StandingOrderLineId)
                    Else
                        SQL = SQL & ",NULL"
                    End If
                    If ProductPurchaseOrderLine.RelatedLineId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.RelatedLineId)
                    Else
                        SQL = SQL & ",NULL"
                    End If
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.UPCNumber)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.SlotNumber)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.RetailPrice)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.PullDate)
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Reference)
                    ' For a new line, BoxesRequested is set to the same value as Boxes.
                    SQL += "," + FormatSQLString(ProductPurchaseOrderLine.Boxes)
                    If ProductPurchaseOrderLine.OriginalRecipeId <> -1 Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.OriginalRecipeId)
                    Else
                        SQL = SQL & ",NULL"
                    End If

                    SQL += "," + IIf(ProductPurchaseOrderLine.FOBLocationId = 0, "NULL", FormatSQLString(ProductPurchaseOrderLine.FOBLocationId))
                    If FarmOrderCreatedAlreadyRejected Then
                        SQL += "," + FormatSQLString(ProductPurchaseOrderLine.ProductOrderLinesIdentifier.Value.ToString)
                    End If
                    SQL = SQL & ")"




                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()
                    ' The new identity is read on the same connection and transaction right after
                    ' the insert. It becomes the line's Id, which later statements use as
                    ' POLineId.
                    SQL = "SELECT  @@IDENTITY "
                    Cmd.CommandText = SQL
                    FlowerOrderId = Cmd.ExecuteScalar
                    ProductPurchaseOrderLine.Id = FlowerOrderId

                    POLineIds &= ProductPurchaseOrderLine.Id.ToString & ","


                    ' The stored identifier is read back onto the line. This covers both a value
                    ' inserted above and one assigned by the database.
                    SQL = "SELECT ProductOrderLinesIdentifier FROM tblProductOrderLines WHERE POLineId = " &
                          FlowerOrderId.ToString
                    Cmd.CommandText = SQL
                    ProductPurchaseOrderLine.ProductOrderLinesIdentifier = Cmd.ExecuteScalar

                    'Insert into the flower order modification track when adding new Products
                    SQL = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                    ' Each added product is logged as an 'Addition', with '-' as the old value and
                    ' the box count as the new one.
                    SQL = SQL & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    SQL += FormatSQLString(ProductPurchaseOrderCopy.Id.ToString()) + ","
                    SQL += FormatSQLString(ProductPurchaseOrderCopy.CreatedBy) + ","
                    SQL = SQL & "'Addition',"
                    SQL = SQL & "'-',"
                    SQL += FormatSQLString(ProductPurchaseOrderLine.Boxes) + ","
                    SQL += FormatSQLString(ProductPurchaseOrderLine.Name) + ","
                    SQL = SQL & "GETDATE()"
                    SQL = SQL & ")"

                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()

                    'update stemsPerBunch
                    If ProductPurchaseOrderLine.Product.IsCombo Then
                        ' This is the same StemsPerBunch recalculation used for updated lines,
                        ' keyed on the new Id.
                        SQL = " UPDATE tblProductOrderLines SET "
                        SQL = SQL & " StemsPerBunch = "
                        SQL = SQL &
                              " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
                        SQL = SQL &
                              " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                        SQL = SQL & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                        SQL = SQL & " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
                        SQL = SQL & " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
                        SQL = SQL & " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
                        SQL = SQL & " WHERE POLineId = " & ProductPurchaseOrderLine.Id.ToString
                    Else
                        SQL = " UPDATE tblProductOrderLines SET "
                        SQL = SQL & " StemsPerBunch = ("
                        SQL = SQL & " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
                        SQL = SQL &
                              " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                        SQL = SQL & " WHERE tblRecipes.RecipeId = tblProductOrderLines.RecipeId) "
                        SQL = SQL & " WHERE POLineId = " & ProductPurchaseOrderLine.Id.ToString
                    End If
                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()

                    ' New farm-linked lines run the recalculation and validation only. A failed
                    ' validation throws and rolls back the save.
                    If ProductPurchaseOrderLine.FarmSubLineId <> -1 And AppoveFarmOrderValue Then

                        Dim CurrentFarmOrderLine As New FarmOrderLine

                        CurrentFarmOrderLine = GetFarmOrderLine(ProductPurchaseOrderLine.FarmSubLineId, Cmd)

                        'Recalculate each row of Farm Order Line sales and modifications

                        RecalculateFarmOrderLines(CurrentFarmOrderLine, ProductPurchaseOrder, ProductPurchaseOrderLine,
                                                  Cmd)
                        If Not ValidateFarmOrderLinesBoxes(CurrentFarmOrderLine, sumBoxes, Cmd) Then
                            ErrorMsg = ""
                            ErrorMsg = ProductPurchaseOrderLine.Product.ProductType.Code.ToString() & "-" & ProductPurchaseOrderLine.Product.Id.ToString
                            Throw New Exception("Error: sum boxes for product " & ErrorMsg & " in sale order " & ProductPurchaseOrderLine.OrderId.ToString() & "  cannot be more than " & sumBoxes.ToString() & "")
                        End If

                    End If

                    'Save line flower order shipment 
                    FarmSupplyLinesIdsWithAdjustments = GetFlowerOrderShipmentIdsByFlowerOrder(ProductPurchaseOrderCopy.Id,
                                                                                               UserId, Cmd)
                    ' This full-equivalent lookup uses the new line's box count and code. A
                    ' missing definition aborts the save, as it does for updated lines.
                    FullEquivalentBoxes = DBManagerProducts.GetFullEquivalentBoxes(ProductPurchaseOrderLine.Boxes,
                                                                                   ProductPurchaseOrderLine.BoxCode)
                    If Not FullEquivalentBoxes.HasValue Then
                        Throw New Exception("Error: Full equivalent are not defined for BoxCode: " &
                                            ProductPurchaseOrderLine.BoxCode.ToString & "")
                    Else
                        ' When the order already has shipments, the new line is added only to the
                        ' first Id returned. Otherwise no shipment line is created.
                        If FarmSupplyLinesIdsWithAdjustments.Count > 0 Then
                            FlowerOrderShipmentId = FarmSupplyLinesIdsWithAdjustments.Item(0)
                            FullEquivalent = FullEquivalentBoxes.Value
                            SaveFlowerOrderShipmentLines(FlowerOrderShipmentId, ProductPurchaseOrderLine.Id, UserId,
                                                         ProductPurchaseOrderLine.Boxes, FullEquivalent, Cmd)
                        End If
                    End If
                    ' References are compared ignoring case and all spaces, so "Box A" and "boxa"
                    ' count as unchanged. Reference must not be Nothing when OriginalReference is
                    ' set, because it is trimmed.
                    If ProductPurchaseOrderLine.OriginalReference IsNot Nothing Then
                        If ProductPurchaseOrderLine.OriginalReference.Trim.ToLower.Replace(" ", "") <> ProductPurchaseOrderLine.Reference.Trim.ToLower.Replace(" ", "") Then
                            Dim reportItem As Object = New ModificationReportItem
                            ProductPurchaseOrderLineProduct = ProductPurchaseOrderLine.Product.Name
                            With reportItem
                                .CreatedBy = ProductPurchaseOrder.CreatedBy
                                .CreationDate = Now
                                .FieldName = "Reference"
                                .OldValue = IIf(ProductPurchaseOrderLine.OriginalReference IsNot String.Empty, ProductPurchaseOrderLine.OriginalReference, "-")
                                .NewValue = IIf(ProductPurchaseOrderLine.Reference IsNot String.Empty, ProductPurchaseOrderLine.Reference, "-")
                                .Product = ProductPurchaseOrderLineProduct
                            End With
                            ModificationReportItems.Add(reportItem)
                        End If

                    End If

                End If

                ' The vendor inventory check applies to both updated and new lines. Boxes may
                ' equal the available count but not exceed it. A shortfall throws, which undoes
                ' the whole save.
                If ProductPurchaseOrderLine.VendorFlowerInventoryId IsNot Nothing Then
                    VendorFlowerInventoryBoxesAvailable = GetVendorFlowersInventoryBoxesAvailable(
                        ProductPurchaseOrderLine.VendorFlowerInventoryId.Value)
                    If ProductPurchaseOrderLine.Boxes <= VendorFlowerInventoryBoxesAvailable Then
                        UpdateVendorInventoryToPO(ProductPurchaseOrderLine.Id, ProductPurchaseOrderLine.Boxes, Cmd)
                    Else
                        Throw New Exception(
                            "Error: The total amount of boxes surpasses the total amount of available boxes. Boxes Available:" &
                            VendorFlowerInventoryBoxesAvailable.ToString())
                    End If
                End If
            Next

            ' Vendor status is changed only when the header was fully editable. Requested maps to
            ' 0, Approved to 1 or 2, and Rejected to 3. Any other text leaves the stored status as
            ' it is.
            If Not ProductPurchaseOrderIsInUse Then
                If ProductPurchaseOrder.VendorStatus = "Requested" Then
                    SQL = " UPDATE tblFlowerOrders SET VendorStatusId = 0"
                    SQL = SQL & " WHERE FlowerOrderId = " & ProductPurchaseOrderCopy.Id.ToString
                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()
                ElseIf ProductPurchaseOrder.VendorStatus = "Approved" Then
                    ' Approved becomes 1 only when the updated lines' boxes match the boxes
                    ' requested before this save. For example, 20 requested against 18 stored sets
                    ' 2.
                    If BoxesRequestedInPO = boxesInPO Then
                        SQL = " UPDATE tblFlowerOrders SET VendorStatusId = 1"
                        SQL = SQL & " WHERE FlowerOrderId = " & ProductPurchaseOrderCopy.Id.ToString
                        Cmd.CommandText = SQL
                        Cmd.ExecuteNonQuery()
                    Else
                        SQL = " UPDATE tblFlowerOrders SET VendorStatusId = 2"
                        SQL = SQL & " WHERE FlowerOrderId = " & ProductPurchaseOrderCopy.Id.ToString
                        Cmd.CommandText = SQL
                        Cmd.ExecuteNonQuery()
                    End If
                ElseIf ProductPurchaseOrder.VendorStatus = "Rejected" Then
                    SQL = " UPDATE tblFlowerOrders SET VendorStatusId = 3"
                    SQL = SQL & " WHERE FlowerOrderId = " & ProductPurchaseOrderCopy.Id.ToString
                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()
                End If
            End If


            ' The trailing comma is trimmed, so "12,15," becomes "12,15" and the IN list is valid.
            ' An empty list skips this delete.
            If Not String.IsNullOrEmpty(POLineIds) Then
                POLineIds = POLineIds.TrimEnd(","c)
                'Delete Flower Order Line Adjustments
                SQL = " DELETE FROM tblProductOrderLinesAdjustments WHERE POLineId IN (" & POLineIds & ")"
                Cmd.CommandText = SQL
                Cmd.ExecuteNonQuery()
            End If

            'Delete Adjustments
            SQL = " DELETE FROM tblFlowerOrdersAdjustments WHERE FlowerOrderId = " &
                  ProductPurchaseOrderCopy.Id.ToString
            ' Header and line adjustments are cleared first and then rebuilt from the clone by the
            ' two calls below. Reversing this order would remove the rows just saved.
            Cmd.CommandText = SQL
            Cmd.ExecuteNonQuery()

            'Save Adjustments
            ProductPurchaseOrderCopy = SaveProductOrderAdjustments(ProductPurchaseOrderCopy, Cmd)

            'Save the Product Purchase Order Line Adjustments
            FillProductOrderLinesAdjustments(ProductPurchaseOrderCopy, Cmd)

            ' NEW Save sale order modifications
            SaveModificationReportItems(ProductPurchaseOrder.Id, ModificationReportItems, Cmd)

            ' Commit is the only point where any of the above becomes permanent.
            Trans.Commit()
        Catch ex As Exception
            ' The transaction is rolled back and the exception rethrown, so a failed save never
            ' returns a value to the caller.
            ProductPurchaseOrderCopy = Nothing
            If Trans IsNot Nothing Then Trans.Rollback()
            Throw ex
        Finally
            ' The connection, transaction and command are released on both success and failure.
            Conn.Close()
            If Trans IsNot Nothing Then Trans.Dispose()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
        ' The clone now holds new line Ids, identifiers and any box or box code values reset by
        ' the rules above.
        Return ProductPurchaseOrderCopy
    End Function

#End Region


End Class
