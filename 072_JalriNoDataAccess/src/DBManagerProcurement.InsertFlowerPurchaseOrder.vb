' Inserts a flower purchase order and its lines in one SQL Server transaction and returns the
' stored order with its new ids. InsertFlowerPurchaseOrder works on a DeepClone of the argument
' and reads the procurement settings. It gets the order id and PO number through GetNextID and
' writes the header row. For each line it writes the line row, reads back the line's identity and
' writes change-log rows. A single SqlCommand bound to the transaction carries every statement, so
' its parameters are cleared after each execution. Adjustments are saved and reloaded before
' commit, any exception rolls everything back and is rethrown, and ToDbParameterValue turns
' Nothing into DBNull for parameters.
Option Explicit On
Imports GalviNor.Core
Imports System.Data.SqlClient
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Infra.ServiceBus

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

    ''' <summary>
    ''' Requires Lines, and each line's Flower with Type, Grade, Color and Variety, to be set,
    ''' because their ids and names are read without null checks.
    ''' </summary>
    Private Function InsertFlowerPurchaseOrder(ByVal FlowerPurchaseOrder As FlowerPurchaseOrder) As FlowerPurchaseOrder
        Dim DBManagerSettings As New DBManagerSettings(Me.ConnString)
        Dim dtrDBValues As DataRow
        Dim sqlConn As New SqlConnection(Me.ConnString)
        Dim sqlCmd As New SqlCommand()
        Dim sqlTrans As SqlTransaction
        Dim thinPurchaseOrder As FlowerPurchaseOrder = New FlowerPurchaseOrder()
        ' Ids and values below are written to and read from this object, which becomes the return
        ' value; only the due date and CreatedBy in the cost-suggestion log are read from the
        ' argument instead.
        thinPurchaseOrder = CType(FlowerPurchaseOrder.DeepClone(), FlowerPurchaseOrder)
        ' Settings are read before the connection opens, so this read is outside the transaction;
        ' the row must contain the POBulkFlowerCostAutomaticSuggestion and PONumberCreationMode
        ' columns.
        dtrDBValues = DBManagerSettings.GetProcurementSettings()
        Try
            sqlConn.Open()
            ' Every statement below runs through sqlCmd under this transaction, so a failure at
            ' any point undoes the header, line and log rows together.
            sqlTrans = sqlConn.BeginTransaction
            sqlCmd.Connection = sqlConn
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.Transaction = sqlTrans
            'get the next id given a table name, the column name and the connection
            Dim iFlowerOrderId As Integer = CType(GetNextID("tblFlowerOrders", "FlowerOrderId", sqlCmd), Integer)
            Dim iFlowerOrderLineId As Integer = CType(GetNextID("tblFlowerOrderLines", "POLineId", sqlCmd), Integer)
            ' The order id comes from GetNextID and not from an identity column, so it is known
            ' before the header insert and is reused as FlowerOrderId in every line and log row.
            thinPurchaseOrder.Id = iFlowerOrderId
            ' Stays without a value when the setting is DBNull, which turns off the
            ' cost-suggestion logging inside the line loop.
            Dim DefaultFlowerPOCost As New Nullable(Of Integer)
            If dtrDBValues("POBulkFlowerCostAutomaticSuggestion") IsNot DBNull.Value Then
                DefaultFlowerPOCost = CInt(dtrDBValues("POBulkFlowerCostAutomaticSuggestion"))
            End If
            ' Keeps its default of 0 when PONumberCreationMode matches neither mode, and 0 is then
            ' written as POId.
            Dim iPurchaseOrderIdByCompany As Integer
            ' In DifferentConsecutive mode the PO number is taken only from the flower orders
            ' table.
            If dtrDBValues("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.DifferentConsecutive Then
                iPurchaseOrderIdByCompany = GetNextID("tblFlowerOrders", "POId", sqlCmd)
            ElseIf dtrDBValues("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.UniqueConsecutive Then
                'Defined criteria. Since Crosscutting search table and notifies if a value is already used, the numbers used will be stable
                'The criteria is used due that crosscutting does not use the table with the Company, so there is no way to order the
                'records based on the company. In order to use Crosscutting, we do the following:

                Dim iPOIdHG As Integer = GetNextID("tblHardgoodOrders", "POId", "CompanyId", 0, sqlCmd)
                ' Both calls pass CompanyId with 0, the same company value this method writes into
                ' the header row.
                Dim iPOIdFW As Integer = GetNextID("tblFlowerOrders", "POId", "CompanyId", 0, sqlCmd)
                'The next number is the one in the table with the highest number assigned. If a number was manually inserted this should be stable.
                iPurchaseOrderIdByCompany = IIf(iPOIdFW >= iPOIdHG, iPOIdFW, iPOIdHG)
            End If
            ' Example: with 120 from flower orders and 135 from hardgood orders, the larger value,
            ' 135, becomes the PO number; on a tie the flower value is used.
            thinPurchaseOrder.POId = iPurchaseOrderIdByCompany

            ' Values from FormatSQLString are placed straight into the SQL text, while free-text
            ' fields go through named parameters; the VALUES list must stay in the same order as
            ' the column list.
            Dim sbSQLFlowerOrders As New System.Text.StringBuilder
            sbSQLFlowerOrders.AppendLine("INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId")
            sbSQLFlowerOrders.AppendLine(", DueDate, Reference, OrderReferenceUC, InvoiceNumber, TimeRequired, Comments, DateCreated, POType, CreatedBy, FlowerPurchaseStandingOrderId")
            sbSQLFlowerOrders.AppendLine(", DateTransferred, SentByCompanyId, FlowerOrderShipmentId, RelatedOrderId, ShipToId, CarrierId, IsRequest,SupplyChainRouteId, ShippingDate, HeadquaterId, PurchaseOrderType, IdAttribute")
            sbSQLFlowerOrders.AppendLine(", DefaultStorageZone) VALUES (")
            sbSQLFlowerOrders.AppendFormat("{0},", thinPurchaseOrder.Id)
            sbSQLFlowerOrders.AppendFormat("{0},", thinPurchaseOrder.POId)
            ' CompanyId is always written as 0.
            sbSQLFlowerOrders.AppendLine("0,")
            sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.VendorId))
            sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.DueDate))
            sbSQLFlowerOrders.Append("@Reference,")
            sqlCmd.Parameters.AddWithValue("@Reference", ToDbParameterValue(thinPurchaseOrder.Reference))
            sbSQLFlowerOrders.Append("@OrderReferenceUC,")
            sqlCmd.Parameters.AddWithValue("@OrderReferenceUC", ToDbParameterValue(thinPurchaseOrder.OrderReferenceUC))
            sbSQLFlowerOrders.Append("@InvoiceNumber,")
            sqlCmd.Parameters.AddWithValue("@InvoiceNumber", ToDbParameterValue(thinPurchaseOrder.InvoiceNumber))
            sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.TimeRequired))
            sbSQLFlowerOrders.Append("@Comments,")
            sqlCmd.Parameters.AddWithValue("@Comments", ToDbParameterValue(thinPurchaseOrder.Comments))
            ' DateCreated takes the database server's clock, and the literal 0 that follows fills
            ' POType.
            sbSQLFlowerOrders.AppendLine("GETDATE(),")
            sbSQLFlowerOrders.AppendLine("0,")

            sbSQLFlowerOrders.Append("@CreatedBy,")
            sqlCmd.Parameters.AddWithValue("@CreatedBy", ToDbParameterValue(thinPurchaseOrder.CreatedBy))
            ' -1 marks an unset id throughout this method and is written as NULL; the same pattern
            ' repeats for OwnerId as SentByCompanyId, the shipment, ForeignId as RelatedOrderId,
            ' ShipToId and CarrierId.
            If thinPurchaseOrder.FlowerPurchaseStandingOrderId <> -1 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.FlowerPurchaseStandingOrderId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.DateTransferred))
            If thinPurchaseOrder.OwnerId <> -1 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.OwnerId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            ' AndAlso stops before Shipment.Id is read when Shipment is Nothing, so a missing
            ' shipment also yields NULL.
            If Not thinPurchaseOrder.Shipment Is Nothing AndAlso thinPurchaseOrder.Shipment.Id <> -1 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.Shipment.Id))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            If thinPurchaseOrder.ForeignId <> -1 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.ForeignId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            If thinPurchaseOrder.ShipToId <> -1 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.ShipToId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            If thinPurchaseOrder.CarrierId <> -1 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.CarrierId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            ' CInt(True) is -1 in Visual Basic, so Abs turns True into 1 and False into 0.
            sbSQLFlowerOrders.AppendFormat("{0},", Math.Abs(CInt(thinPurchaseOrder.IsRequest)))
            ' Nullable fields are checked with HasValue instead of the -1 marker.
            If thinPurchaseOrder.SupplyChainRouteId.HasValue Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.SupplyChainRouteId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            If thinPurchaseOrder.ShippingDate.HasValue Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.ShippingDate))
            Else
                sbSQLFlowerOrders.AppendLine("NULL,")
            End If
            ' Both -1 and 0 count as no headquarter here, so either becomes NULL.
            If thinPurchaseOrder.HeadquaterId <> -1 AndAlso thinPurchaseOrder.HeadquaterId <> 0 Then
                sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.HeadquaterId))
            Else
                sbSQLFlowerOrders.AppendLine("NULL, ")
            End If
            sbSQLFlowerOrders.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.PurchaseOrderType))
            ' Visual Basic treats Nothing as equal to an empty string here, so a Nothing
            ' IdAttribute also takes the NULL branch.
            If thinPurchaseOrder.IdAttribute <> "" Then
                sbSQLFlowerOrders.Append("@IdAttribute, ")
                sqlCmd.Parameters.AddWithValue("@IdAttribute", ToDbParameterValue(thinPurchaseOrder.IdAttribute))
            Else
                sbSQLFlowerOrders.AppendLine("NULL, ")
            End If
            ' This is the last column, so both branches close the VALUES list with the
            ' parenthesis.
            If thinPurchaseOrder.DefaultStorageZone IsNot Nothing Then
                sbSQLFlowerOrders.Append("@DefaultStorageZone)")
                sqlCmd.Parameters.AddWithValue("@DefaultStorageZone", ToDbParameterValue(thinPurchaseOrder.DefaultStorageZone))
            Else
                sbSQLFlowerOrders.AppendLine("NULL )")
            End If

            sqlCmd.CommandText = sbSQLFlowerOrders.ToString
            sqlCmd.ExecuteNonQuery()
            ' Clearing here keeps the header's parameters from being sent again with the line
            ' insert that reuses sqlCmd.
            sqlCmd.Parameters.Clear()

            ' An order with no lines gets only the header row, with no line or change-log rows.
            For Each flowerPOLine As FlowerPurchaseOrderLine In thinPurchaseOrder.Lines
                Dim NoService As Boolean = False
                ' NoService is true whenever the line carries a FlowerOrderLinesIdentifier; it
                ' adds both the column name and its parameter below, and the two must stay
                ' together or the column and value counts differ.
                If flowerPOLine.FlowerOrderLinesIdentifier.HasValue Then
                    If flowerPOLine.FlowerOrderLinesIdentifier.HasValue Then
                        NoService = True
                    End If
                End If


                Dim sbSQLFlowerOrderLine As New System.Text.StringBuilder("INSERT INTO tblFlowerOrderLines ")
                sbSQLFlowerOrderLine.AppendLine("(FlowerOrderId, TypeId, GradeId, ColorId, VarietyId")
                sbSQLFlowerOrderLine.AppendLine(", BoxCode, Boxes, Pack, Stems, CostUnit, CostPerUnit, OrderId, ForeignOrderId")
                sbSQLFlowerOrderLine.AppendLine(", CustomerId, RelatedLineId, FlowerPurchaseStandingOrderLineId, FOBLocationId")
                If NoService Then sbSQLFlowerOrderLine.AppendLine(", FlowerOrderLinesIdentifier")
                sbSQLFlowerOrderLine.AppendLine(") VALUES (")

                ' Every line points to the order id generated above.
                sbSQLFlowerOrderLine.AppendLine(thinPurchaseOrder.Id.ToString())
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Flower.Type.Id))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Flower.Grade.Id))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Flower.Color.Id))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Flower.Variety.Id))
                sbSQLFlowerOrderLine.Append(", @BoxCode")
                sqlCmd.Parameters.AddWithValue("@BoxCode", ToDbParameterValue(flowerPOLine.BoxCode))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Boxes))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Pack))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.Stems))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.CostUnit))
                sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.CostPerUnit))
                If flowerPOLine.OrderId <> -1 Then
                    sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.OrderId))
                Else
                    sbSQLFlowerOrderLine.AppendLine(",NULL")
                End If
                If flowerPOLine.ForeignOrderId <> -1 Then
                    sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.ForeignOrderId))
                Else
                    sbSQLFlowerOrderLine.AppendLine(",NULL")
                End If
                If flowerPOLine.CustomerId <> -1 Then
                    sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.CustomerId))
                Else
                    sbSQLFlowerOrderLine.AppendLine(",NULL")
                End If
                If flowerPOLine.RelatedLineId <> -1 Then
                    sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.RelatedLineId))
                Else
                    sbSQLFlowerOrderLine.AppendLine(",NULL")
                End If
                If flowerPOLine.StandingOrderLineId <> -1 Then
                    sbSQLFlowerOrderLine.AppendFormat(", {0}", DBManagerCommon.FormatSQLString(flowerPOLine.StandingOrderLineId))
                Else
                    sbSQLFlowerOrderLine.AppendLine(",NULL")
                End If
                ' Unlike the other line ids, FOBLocationId uses 0 instead of -1 as its unset
                ' value.
                sbSQLFlowerOrderLine.AppendFormat(", {0}", IIf(flowerPOLine.FOBLocationId = 0, "NULL", DBManagerCommon.FormatSQLString(flowerPOLine.FOBLocationId)))
                If NoService Then
                    sbSQLFlowerOrderLine.Append(", @FlowerOrderLinesIdentifier")
                    ' The identifier is sent in its string form.
                    sqlCmd.Parameters.AddWithValue("@FlowerOrderLinesIdentifier", flowerPOLine.FlowerOrderLinesIdentifier.Value.ToString())
                End If


                sbSQLFlowerOrderLine.AppendLine(")")
                sqlCmd.CommandText = sbSQLFlowerOrderLine.ToString()
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()

                'get the internal id because there's no way to get it from ui
                sbSQLFlowerOrderLine = New System.Text.StringBuilder("SELECT  @@IDENTITY ")
                ' @@IDENTITY is read right after the line insert on the same connection and
                ' transaction, and the value is stored on the line so the returned order carries
                ' the database ids of its lines.
                sqlCmd.CommandText = sbSQLFlowerOrderLine.ToString
                iFlowerOrderLineId = CInt(sqlCmd.ExecuteScalar())
                flowerPOLine.Id = iFlowerOrderLineId
                iFlowerOrderLineId += 1


                ' One 'Order Created' row is written per line, so an order with three lines logs
                ' three such rows, each with '-' as old and new value and NULL as product.
                Dim sbSql As New System.Text.StringBuilder("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
                sbSql.AppendLine("FieldName, OldValue, NewValue, Product, LogDate) VALUES (")
                sbSql.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.Id))
                sbSql.Append("@ChangedBy,")
                sqlCmd.Parameters.AddWithValue("@ChangedBy", ToDbParameterValue(thinPurchaseOrder.CreatedBy))
                sbSql.AppendLine("'Order Created',")
                sbSql.AppendLine("'-',")
                sbSql.AppendLine("'-',")
                sbSql.AppendLine(" NULL,")
                sbSql.AppendLine(" GETDATE()")
                sbSql.AppendLine(")")

                sqlCmd.CommandText = sbSql.ToString()
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()

                ' Runs only when the setting holds a value equal to False, which Visual Basic
                ' converts to 0 for the comparison.
                If DefaultFlowerPOCost.HasValue AndAlso DefaultFlowerPOCost = False Then
                    Dim dCurrentCostPerUnit As Decimal = flowerPOLine.CostPerUnit
                    ' The suggestion is looked up from the flower's four attribute ids and the
                    ' order's due date, on the same transactional command.
                    Dim CostPrice = GetFlowerCostSuggestion(flowerPOLine.Flower.Type.Id, flowerPOLine.Flower.Grade.Id, flowerPOLine.Flower.Color.Id, flowerPOLine.Flower.Variety.Id, FlowerPurchaseOrder.DueDate, sqlCmd)
                    ' A log row is written only when a suggestion exists and differs from the
                    ' line's cost; a missing suggestion or an equal cost writes nothing.
                    If CostPrice.HasValue AndAlso dCurrentCostPerUnit <> CostPrice.Value Then
                        ' Example: a cost of 1234.5 formats as $1,234.50.
                        Dim FlowerCurrentCost As String = dCurrentCostPerUnit.ToString("$#,###,###,###0.00")
                        Dim FlowerSuggestedCost As String = CostPrice.Value.ToString("$#,###,###,###0.00")
                        sbSql = New System.Text.StringBuilder("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
                        sbSql.AppendLine("FieldName, OldValue, NewValue, Product, LogDate) VALUES (")
                        sbSql.AppendFormat("{0},", DBManagerCommon.FormatSQLString(thinPurchaseOrder.Id))
                        sbSql.Append("@ChangedBy,")
                        sqlCmd.Parameters.AddWithValue("@ChangedBy", ToDbParameterValue(FlowerPurchaseOrder.CreatedBy))
                        sbSql.AppendLine("'Suggested Cost',")
                        sbSql.Append("@OldValue,")
                        ' The suggested cost is stored as the old value and the line's entered
                        ' cost as the new value.
                        sqlCmd.Parameters.AddWithValue("@OldValue", FlowerSuggestedCost)
                        sbSql.Append("@NewValue,")
                        sqlCmd.Parameters.AddWithValue("@NewValue", FlowerCurrentCost)
                        ' Product text joins the trimmed type, grade, color and variety names with
                        ' single spaces.
                        Dim flowers As String = flowerPOLine.Flower.Type.Name.Trim() + " " +
                                                flowerPOLine.Flower.Grade.Name.Trim() + " " +
                                                flowerPOLine.Flower.Color.Name.Trim() + " " +
                                                flowerPOLine.Flower.Variety.Name.Trim()

                        sbSql.Append("@Product,")
                        sqlCmd.Parameters.AddWithValue("@Product", flowers)
                        sbSql.AppendLine("GETDATE()")
                        sbSql.AppendLine(")")
                        sqlCmd.CommandText = sbSql.ToString()
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()
                    End If
                End If

            Next

            ' Adjustments are saved and the lines' adjustments refilled on the same command before
            ' commit, so they fall inside the transaction; each call returns the order that then
            ' replaces thinPurchaseOrder.
            thinPurchaseOrder = SaveFlowerOrderAdjustments(thinPurchaseOrder, sqlCmd)
            thinPurchaseOrder = FillFlowerOrderLinesAdjustments(thinPurchaseOrder, sqlCmd)

            sqlTrans.Commit()

        Catch ex As Exception
            ' sqlTrans is still Nothing if Open or BeginTransaction failed, and the check skips
            ' Rollback in that case.
            thinPurchaseOrder = Nothing
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            ' The exception is rethrown, so the caller never receives the Nothing assigned above.
            Throw ex
        Finally
            ' Runs on both success and failure, closing the connection and then disposing the
            ' transaction, command and connection.
            sqlConn.Close()
            If sqlTrans IsNot Nothing Then sqlTrans.Dispose()
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

        ' Reached only after a successful commit.
        Return thinPurchaseOrder
    End Function

    ''' <summary>
    ''' Nothing becomes DBNull.Value so that a parameter added with AddWithValue sends SQL NULL; any
    ''' other value, including an empty string, is returned unchanged.
    ''' </summary>
    Private Shared Function ToDbParameterValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

End Class
