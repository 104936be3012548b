' Saves an edited flower purchase order and its lines inside one SQL transaction. It rewrites the
' header row, then either updates or inserts each line, logs each added line, pushes box counts to
' shipment lines, deletes and rebuilds order and line adjustments, and stores modification report
' items before committing. Every helper that writes data receives the same SqlCmd, so its
' statements run on the open connection under the transaction. Any exception rolls back every step
' and makes the method return Nothing. ToDbValue turns Nothing into DBNull for the parameterized
' text fields.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports GalviNorAzure.Entities
Imports JalriNo.Products.DataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports System.Text

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon
#Region "Private"
    ''' <summary>
    ''' Returns UpdatedFlowerPurchaseOrder, with database ids set on newly inserted lines and
    ''' adjustments refreshed, or Nothing when any step fails; callers must check for Nothing
    ''' because the exception is not rethrown.
    ''' </summary>
    Private Function UpdateFlowerPurchaseOrder(ByVal FlowerPurchaseOrder As FlowerPurchaseOrder) As FlowerPurchaseOrder
        Dim sSQL As String
        Dim SqlConn As New SqlConnection(ConnString)
        Dim SqlCmd As New SqlCommand()
        Dim SqlTrans As SqlTransaction
        Dim UpdatedFlowerPurchaseOrder As New FlowerPurchaseOrder
        Dim ModificationReportItems As List(Of ModificationReportItem)
        Dim newFlowerOrderLineId As Integer
        Dim shipmentId As Integer?
        Dim shipmentsCount As Integer = 0
        Dim flowerOrderShipmentIds As List(Of Integer)
        Dim fullEquivalentBoxes As Decimal?
        Dim fullEquivalentBoxesD As Decimal
        Dim dbManagerProducts As DBManagerProducts = New DBManagerProducts(ConnString)
        ' All writes and the returned result use UpdatedFlowerPurchaseOrder; the
        ' FlowerPurchaseOrder argument is still used for the modification report items and their
        ' order Id.
        UpdatedFlowerPurchaseOrder = FlowerPurchaseOrder.DeepClone()
        ' For each inserted line this value is replaced by the identity read back after the
        ' INSERT, so a new line's Id comes from the database.
        newFlowerOrderLineId = GetNextID("tblFlowerOrderLines", "POLineId")
        ' Computed before the connection is opened, so it runs ahead of every write below; the
        ' items are only saved at the end, just before Commit.
        ModificationReportItems = GetFlowerPurchaseOrderModificationReportItems(FlowerPurchaseOrder)
        Dim FlowerPurchaseOrderLineIdsSent As String
        Try
            With SqlConn
                .Open()
                ' The transaction begins right after Open, and every command below must carry it,
                ' including those issued inside the helpers that receive SqlCmd.
                SqlTrans = SqlConn.BeginTransaction
                With SqlCmd
                    .Connection = SqlConn
                    .CommandType = CommandType.Text
                    .Transaction = SqlTrans

                    ' Update Vendor, DueDate, InvoiceNumber, Reference, and OrderReferenceUC
                    ' (Since at this point UOM is not handled)
                    sSQL = "UPDATE tblFlowerOrders SET "
                    ' Ids and dates are spliced into the text through FormatSQLString, while
                    ' free-text fields go through the @ parameters added below.
                    sSQL += "VendorId = " + FormatSQLString(UpdatedFlowerPurchaseOrder.VendorId) + ","
                    sSQL += "DueDate = " + FormatSQLString(CType(UpdatedFlowerPurchaseOrder.DueDate, Object)) + ","
                    sSQL += "InvoiceNumber = @InvoiceNumber,"
                    sSQL += "Reference = @Reference,"
                    sSQL += "OrderReferenceUC = @OrderReferenceUC,"
                    sSQL += "TimeRequired = " + FormatSQLString(UpdatedFlowerPurchaseOrder.TimeRequired) + ","

                    ' A ShippingDate without a value is written as NULL.
                    If UpdatedFlowerPurchaseOrder.ShippingDate.HasValue Then
                        sSQL += "ShippingDate = " + FormatSQLString(CType(UpdatedFlowerPurchaseOrder.ShippingDate, Object)) + ","
                    Else
                        sSQL += "ShippingDate = NULL,"
                    End If
                    ' A missing Shipment object and a Shipment whose Id is -1 both clear
                    ' FlowerOrderShipmentId to NULL.
                    If UpdatedFlowerPurchaseOrder.Shipment IsNot Nothing AndAlso UpdatedFlowerPurchaseOrder.Shipment.Id <> -1 Then
                        sSQL += "FlowerOrderShipmentId = " + FormatSQLString(UpdatedFlowerPurchaseOrder.Shipment.Id) + ","
                    Else
                        sSQL += "FlowerOrderShipmentId = NULL,"
                    End If

                    ' Here -1 marks "not set" and becomes NULL; the same sentinel applies to
                    ' ShipToId and CarrierId below.
                    If UpdatedFlowerPurchaseOrder.FlowerPurchaseStandingOrderId = -1 Then
                        sSQL += "FlowerPurchaseStandingOrderId = NULL,"
                    Else
                        sSQL += "FlowerPurchaseStandingOrderId = " + FormatSQLString(UpdatedFlowerPurchaseOrder.FlowerPurchaseStandingOrderId) + ","
                    End If
                    ' shipto
                    If UpdatedFlowerPurchaseOrder.ShipToId = -1 Then
                        sSQL += "ShipToId = NULL,"
                    Else
                        sSQL += "ShipToId = " + FormatSQLString(UpdatedFlowerPurchaseOrder.ShipToId) + ","
                    End If
                    ' carrier
                    If UpdatedFlowerPurchaseOrder.CarrierId = -1 Then
                        sSQL += "CarrierId = NULL,"
                    Else
                        sSQL += "CarrierId = " + FormatSQLString(UpdatedFlowerPurchaseOrder.CarrierId) + ","
                    End If
                    sSQL += "Comments = @Comments,"
                    ' CInt(True) is -1 in VB, so Math.Abs turns True into 1 and leaves False as 0,
                    ' which matches a bit column.
                    sSQL += "IsRequest = " & Math.Abs(CInt(UpdatedFlowerPurchaseOrder.IsRequest)).ToString & ","
                    If UpdatedFlowerPurchaseOrder.SupplyChainRouteId.HasValue Then
                        sSQL += " SupplyChainRouteId =" + FormatSQLString(UpdatedFlowerPurchaseOrder.SupplyChainRouteId.Value) + ","
                    Else
                        sSQL += " SupplyChainRouteId = NULL,"
                    End If
                    ' Unlike the -1 checks above, any negative HeadquaterId is written as NULL.
                    If UpdatedFlowerPurchaseOrder.HeadquaterId < 0 Then
                        sSQL += "HeadquaterId = NULL, "
                    Else
                        sSQL += "HeadquaterId = " + FormatSQLString(UpdatedFlowerPurchaseOrder.HeadquaterId) + ","
                    End If
                    ' An empty IdAttribute leaves the column unchanged; in VB, Nothing <> "" is
                    ' False, so Nothing is skipped too. @IdAttribute is still added below but is
                    ' not referenced in that case.
                    If UpdatedFlowerPurchaseOrder.IdAttribute <> "" Then
                        sSQL += "IdAttribute = @IdAttribute,"
                    End If
                    sSQL += "PurchaseOrderType = " + FormatSQLString(UpdatedFlowerPurchaseOrder.PurchaseOrderType) + ","
                    If UpdatedFlowerPurchaseOrder.DefaultStorageZone.HasValue Then
                        ' DefaultStorageZone is the last SET item and has no trailing comma, so
                        ' any column added after it must carry the comma.
                        sSQL += "DefaultStorageZone = " + FormatSQLString(UpdatedFlowerPurchaseOrder.DefaultStorageZone)
                    Else
                        sSQL += "DefaultStorageZone = NULL"
                    End If
                    sSQL += " WHERE FlowerOrderId = " & UpdatedFlowerPurchaseOrder.Id.ToString
                    ' SqlCmd is reused for every statement in this method and in the helpers, so
                    ' its parameters are cleared before and after each use to keep stale values
                    ' out.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@InvoiceNumber", ToDbValue(UpdatedFlowerPurchaseOrder.InvoiceNumber))
                    .Parameters.AddWithValue("@Reference", ToDbValue(UpdatedFlowerPurchaseOrder.Reference))
                    .Parameters.AddWithValue("@OrderReferenceUC", ToDbValue(UpdatedFlowerPurchaseOrder.OrderReferenceUC))
                    .Parameters.AddWithValue("@Comments", ToDbValue(UpdatedFlowerPurchaseOrder.Comments))
                    .Parameters.AddWithValue("@IdAttribute", ToDbValue(UpdatedFlowerPurchaseOrder.IdAttribute))
                    .CommandText = sSQL
                    .ExecuteNonQuery()
                    .Parameters.Clear()

                    Dim sb As StringBuilder = New StringBuilder()
                    ' A line Id of -1 marks a line that is not yet in the database; such a line is
                    ' inserted, and every other line is updated in place.
                    For Each line As FlowerPurchaseOrderLine In UpdatedFlowerPurchaseOrder.Lines
                        ' Update lines only if they were already in the DB
                        If line.Id <> -1 Then

                            ' One builder is reused, so it is cleared for each line.
                            sb.Clear()
                            sb.Append("UPDATE tblFlowerOrderLines SET ")
                            ' A -1 on OrderId, ForeignOrderId, CustomerId or RelatedLineId is
                            ' written as NULL.
                            sb.Append(" OrderId = " & IIf(line.OrderId <> -1, FormatSQLString(CType(line.OrderId, Object)), "NULL"))
                            sb.Append(", ForeignOrderId = " & IIf(line.ForeignOrderId <> -1, FormatSQLString(CType(line.ForeignOrderId, Object)), "NULL"))
                            sb.Append(", CustomerId = " & IIf(line.CustomerId <> -1, FormatSQLString(CType(line.CustomerId, Object)), "NULL"))
                            sb.Append(", TypeId = " & FormatSQLString(CType(line.Flower.Type.Id, Object)))
                            sb.Append(", GradeId = " & FormatSQLString(CType(line.Flower.Grade.Id, Object)))
                            sb.Append(", ColorId = " & FormatSQLString(CType(line.Flower.Color.Id, Object)))
                            sb.Append(", VarietyId = " & FormatSQLString(CType(line.Flower.Variety.Id, Object)))
                            sb.Append(", BoxCode = @BoxCode")
                            sb.Append(", Boxes = " & FormatSQLString(CType(line.Boxes, Object)))
                            sb.Append(", Pack = " & FormatSQLString(CType(line.Pack, Object)))
                            sb.Append(", Stems = " & FormatSQLString(CType(line.Stems, Object)))
                            sb.Append(", CostUnit = " & FormatSQLString(CType(line.CostUnit, Object)))
                            sb.Append(", CostPerUnit = " & FormatSQLString(CType(line.CostPerUnit, Object)))
                            sb.Append(", RelatedLineId = " & IIf(line.RelatedLineId <> -1, FormatSQLString(CType(line.RelatedLineId, Object)), "NULL"))
                            ' FOBLocationId uses 0, not -1, as its NULL sentinel, here and in the
                            ' insert branch.
                            sb.Append(", FOBLocationId = " & IIf(line.FOBLocationId = 0, "NULL", FormatSQLString(CType(line.FOBLocationId, Object))))
                            sb.Append(" WHERE POLineId = " & FormatSQLString(CType(line.Id, Object)))
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@BoxCode", ToDbValue(line.BoxCode))
                            .CommandText = sb.ToString
                            .ExecuteNonQuery()
                            .Parameters.Clear()

                            ' Collects the ids of saved lines so their line adjustments can be
                            ' deleted after the loop.
                            FlowerPurchaseOrderLineIdsSent = FlowerPurchaseOrderLineIdsSent & line.Id.ToString & ","

                            ' UPDATE STEMS IN CORRESPONDING FLOWER ORDER SHIPMENT LINE PEND
                            shipmentId = GetFlowerOrderShipmentIdByPOLineId(line.Id, shipmentsCount, SqlCmd)
                            ' The full-equivalent lookup runs even when the line has no shipment.
                            ' A BoxCode without a definition throws, which rolls back the whole
                            ' save and makes the method return Nothing.
                            fullEquivalentBoxes = dbManagerProducts.GetFullEquivalentBoxes(line.Boxes, line.BoxCode)
                            If (Not fullEquivalentBoxes.HasValue) Then
                                Throw New Exception("Error: Full equivalent are not defined for BoxCode: " & line.BoxCode.ToString())
                            End If
                            ' Shipment line boxes are updated only when the line already belongs
                            ' to a shipment.
                            If shipmentId.HasValue Then
                                fullEquivalentBoxesD = fullEquivalentBoxes.Value
                                UpdateFlowerOrderShipmentLinesBoxes(shipmentId.Value, line.Id, shipmentsCount, line.Boxes, fullEquivalentBoxesD, SqlCmd)
                            End If
                            ' UPDATE STEMS IN CORRESPONDING FLOWER ORDER SHIPMENT LINE END
                        Else
                            ' Decides whether FlowerOrderLinesIdentifier is added to both the
                            ' column list and the VALUES list of the insert below.
                            Dim hasFlowerOrderLineIdentifier As Boolean = False
                            ' line should only be merge in method SaveFlowerPurchaseOrderDifferencesonDB
                            ' to save if a change between original and imported is detected,
                            ' in order to create the supplier order changes e.g. Item Added

                            If line.FlowerOrderLinesIdentifier.HasValue AndAlso line.FlowerOrderLinesIdentifier.HasValue Then

                                hasFlowerOrderLineIdentifier = True

                            End If

                            ' Create new line:
                            Dim sbInsert As New StringBuilder
                            ' The column order here must match the order of the values appended
                            ' below; StandingOrderLineId fills FlowerPurchaseStandingOrderLineId
                            ' and comes just before FOBLocationId.
                            sbInsert.Append("INSERT INTO tblFlowerOrderLines (")
                            sbInsert.Append("FlowerOrderId, TypeId, GradeId, ColorId, VarietyId")
                            sbInsert.Append(", BoxCode, Boxes, Pack, Stems, CostUnit, CostPerUnit, OrderId, ForeignOrderId, CustomerId")
                            sbInsert.Append(", RelatedLineId, FlowerPurchaseStandingOrderLineId, FOBLocationId")
                            If hasFlowerOrderLineIdentifier Then
                                sbInsert.Append(", FlowerOrderLinesIdentifier")
                            End If
                            sbInsert.Append(") VALUES (")
                            ' The order Id is written as a plain number, in the first position to
                            ' match FlowerOrderId.
                            sbInsert.Append(String.Format("{0}", UpdatedFlowerPurchaseOrder.Id))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Flower.Type.Id, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Flower.Grade.Id, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Flower.Color.Id, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Flower.Variety.Id, Object))))
                            sbInsert.Append(",@BoxCode")
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Boxes, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Pack, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.Stems, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.CostUnit, Object))))
                            sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.CostPerUnit, Object))))

                            ' Each -1 sentinel among these optional ids becomes NULL, in the same
                            ' column order as the list above.
                            If line.OrderId <> -1 Then
                                sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.OrderId, Object))))
                            Else
                                sbInsert.Append(",NULL")
                            End If
                            If line.ForeignOrderId <> -1 Then
                                sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.ForeignOrderId, Object))))
                            Else
                                sbInsert.Append(",NULL")
                            End If
                            If line.CustomerId <> -1 Then
                                sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.CustomerId, Object))))
                            Else
                                sbInsert.Append(",NULL")
                            End If
                            If line.RelatedLineId <> -1 Then
                                sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.RelatedLineId, Object))))
                            Else
                                sbInsert.Append(",NULL")
                            End If
                            If line.StandingOrderLineId <> -1 Then
                                sbInsert.Append(String.Format(",{0}", FormatSQLString(CType(line.StandingOrderLineId, Object))))
                            Else
                                sbInsert.Append(",NULL")
                            End If
                            sbInsert.Append(String.Format(",{0}", IIf(line.FOBLocationId = 0, "NULL", FormatSQLString(CType(line.FOBLocationId, Object)))))
                            If hasFlowerOrderLineIdentifier Then
                                ' The identifier value is converted to text before formatting and
                                ' is only appended when its column was added above.
                                sbInsert.Append(String.Format(",{0}", FormatSQLString(line.FlowerOrderLinesIdentifier.Value.ToString)))
                            End If
                            sbInsert.Append(")")
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@BoxCode", ToDbValue(line.BoxCode))
                            .CommandText = sbInsert.ToString
                            .ExecuteNonQuery()
                            .Parameters.Clear()
                            ' SQL Server's @@IDENTITY gives the last identity value generated on
                            ' this connection, read here straight after the INSERT.
                            sSQL = "SELECT  @@IDENTITY "
                            .CommandText = sSQL
                            newFlowerOrderLineId = CType(.ExecuteScalar(), Integer)
                            ' Setting the Id lets the change log, the shipment-line save, the
                            ' adjustment delete and the later adjustment steps refer to the new
                            ' row.
                            line.Id = newFlowerOrderLineId


                            sbInsert.Clear()
                            ' Logs the new line as a change row, with FieldName 'Addition',
                            ' OldValue '-', the box count as NewValue, and the time from the
                            ' database's GETDATE().
                            sbInsert.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
                            sbInsert.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES (")
                            sbInsert.Append(FormatSQLString(UpdatedFlowerPurchaseOrder.Id.ToString)).Append(",")
                            sbInsert.Append("@ChangedBy,")
                            sbInsert.Append("'Addition',")
                            sbInsert.Append("'-',")
                            sbInsert.Append(FormatSQLString(CType(line.Boxes, Object))).Append(",")
                            ' Product is the four names joined by single spaces, for example type
                            ' "Rose", grade "Select", color "Red" and variety "Freedom" give "Rose
                            ' Select Red Freedom".
                            Dim Product As String = line.Flower.Type.Name & " "
                            Product = Product & line.Flower.Grade.Name & " "
                            Product = Product & line.Flower.Color.Name & " " & line.Flower.Variety.Name
                            sbInsert.Append("@Product,")
                            sbInsert.Append("GETDATE()")
                            sbInsert.Append(")")
                            .Parameters.Clear()
                            ' The change is attributed to the order's CreatedBy value.
                            .Parameters.AddWithValue("@ChangedBy", ToDbValue(UpdatedFlowerPurchaseOrder.CreatedBy))
                            .Parameters.AddWithValue("@Product", ToDbValue(Product))
                            .CommandText = sbInsert.ToString
                            .ExecuteNonQuery()
                            .Parameters.Clear()

                            ' New line ids join the list as well, so the adjustment delete after
                            ' the loop also covers rows keyed by the fresh ids.
                            FlowerPurchaseOrderLineIdsSent = FlowerPurchaseOrderLineIdsSent & line.Id.ToString & ","

                            ' Saving flower order shipment lines PEND
                            flowerOrderShipmentIds = GetFlowerOrderShipmentIdsByFlowerOrder(UpdatedFlowerPurchaseOrder.Id, shipmentsCount, SqlCmd)
                            ' Same rule as for existing lines: a BoxCode without a full-equivalent
                            ' value aborts the whole save.
                            fullEquivalentBoxes = dbManagerProducts.GetFullEquivalentBoxes(line.Boxes, line.BoxCode)
                            If (Not fullEquivalentBoxes.HasValue) Then
                                Throw New Exception("Error: Full equivalent are not defined for BoxCode: " & line.BoxCode.ToString())
                            End If
                            If (flowerOrderShipmentIds.Count > 0) Then
                                fullEquivalentBoxesD = fullEquivalentBoxes.Value
                                shipmentId = flowerOrderShipmentIds(0)
                                SaveFlowerOrderShipmentLines(shipmentId.Value, line.Id, shipmentsCount, line.Boxes, fullEquivalentBoxesD, SqlCmd)
                            End If
                            ' Saving flower order shipment lines END

                            newFlowerOrderLineId = newFlowerOrderLineId + 1
                        End If
                    Next

                    ' delete adjustments of the lines just saved
                    If Not String.IsNullOrEmpty(FlowerPurchaseOrderLineIdsSent) Then
                        ' Removes the trailing comma, so "5,9," becomes "5,9" for the IN list.
                        FlowerPurchaseOrderLineIdsSent = FlowerPurchaseOrderLineIdsSent.TrimEnd(",")

                        ' Only lines handled in this call lose their line adjustments; lines
                        ' stored for the order but absent from Lines are neither updated nor
                        ' touched here.
                        sSQL = " DELETE FROM tblFlowerOrderLinesAdjustments WHERE POLineId IN (" & FlowerPurchaseOrderLineIdsSent & ")"
                        .CommandText = sSQL
                        .ExecuteNonQuery()
                    End If


                    ' Adjustments
                    sSQL = " DELETE FROM tblFlowerOrdersAdjustments WHERE FlowerOrderId = " & UpdatedFlowerPurchaseOrder.Id.ToString
                    .CommandText = sSQL
                    .ExecuteNonQuery()
                    ' The returned object replaces the working copy, so later steps and the return
                    ' value use it.
                    UpdatedFlowerPurchaseOrder = SaveFlowerOrderAdjustments(UpdatedFlowerPurchaseOrder, SqlCmd)

                    ' Line Adjustments
                    UpdatedFlowerPurchaseOrder = FillFlowerOrderLinesAdjustments(UpdatedFlowerPurchaseOrder, SqlCmd)


                    ' Uses the argument's Id and the items computed before the transaction, and
                    ' this is the last write before Commit.
                    SaveModificationReportItems(FlowerPurchaseOrder.Id, ModificationReportItems, SqlCmd)

                    ' Commit happens only after every statement and helper call above has
                    ' succeeded.
                    SqlTrans.Commit()
                End With
            End With
        Catch ex As Exception
            ' Any failure makes the method return Nothing instead of a partly updated order.
            UpdatedFlowerPurchaseOrder = Nothing
            ' SqlTrans is still Nothing when Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
        Finally
            ' Runs on success and on failure, releasing the connection, the transaction and the
            ' command that was shared with the helpers.
            SqlConn.Close()
            If SqlTrans IsNot Nothing Then SqlTrans.Dispose()
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
        Return UpdatedFlowerPurchaseOrder
    End Function

    ''' <summary>
    ''' A parameter whose value is Nothing is not sent by ADO.NET, so Nothing becomes DBNull.Value
    ''' and the column receives NULL; every other value, including an empty string, passes through
    ''' unchanged.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function


#End Region

End Class
