' Updates an existing sale order, its lines and its adjustments through one shared SqlCommand, and
' returns an updated copy of the order. The tblOrders header update and each line save are skipped
' once sales lines have been approved, but only when the GenerateFarmLineOnSaleLineApproval
' setting is on. Lines that are saved get a default customer unit of measure and an EDI check
' first. Their adjustments, the order-level adjustments and the store orders are then cleared or
' rewritten. The UPDATE's parameters are removed from Command afterwards, so later calls on the
' same command start without them.
Imports GalviNor.Core
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Every write and most lookups use Command, so they run on its connection and any transaction
    ''' attached to it. The lookups done through Dbsettings and GetCustomerSubGroup do not use
    ''' Command.
    ''' </summary>
    Public Function UpdateSaleOrderFixedShipmentOM(ByVal SaleOrder As SaleOrder, ByVal Command As SqlClient.SqlCommand) As SaleOrder

        Dim Dbsettings As New DBManagerSettings(ConnString)
        Dim DBCustomers As New DBManagerCustomers(ConnString)
        Dim DBGeneral As New General.DataAccess.DBManagerGeneral(connectionString)

        ' Every change below (dates, BillToId, line units of measure, saved line objects) is made
        ' on this copy, so the caller sees the changes only in the returned order.
        SaleOrder = SaleOrder.DeepClone()

        Dim Sql As String
        Dim TargetWeek As Int32 = GetWeekOfYear(DayOfWeek.Sunday, SaleOrder.DueDate)
        Dim ModificationItemsList As List(Of JalriNo.BusinessEntities.ModificationReportItem)
        Dim HasMultiStoreOrders As Integer
        Dim SaleOrderLine As JalriNo.BusinessEntities.SaleOrderLine
        Dim o As Integer
        Dim InvoicingUnitOfMeasure As String
        Dim ComboInvoicingUnitOfMeasure As String
        Dim IsEDIActive As Boolean = False
        Dim IsEDIUnitOfMeasure As Boolean = False
        Dim AllowEmptyFarms As Boolean = False
        Dim GenerateFarmLinesOnSaleLinesApproval As Boolean = False
        Dim OrderHasAnyLineApproved As Boolean = False
        Dim CustomerSubGroupId As Integer? = Nothing
        Dim IdsList As String = ""
        Dim DaysBeforeFreeze As Integer

        Try
            ' The flag is 1 only when the order has store orders and the first line has store
            ' lines. Because And does not short-circuit, both sides are always evaluated. An empty
            ' Lines list or a missing collection throws, and the Catch then falls back to 0.
            If SaleOrder.StoreOrders.Count > 0 And SaleOrder.Lines(0).SaleOrderLineStores.Count > 0 Then
                HasMultiStoreOrders = 1
            Else
                HasMultiStoreOrders = 0
            End If
        Catch ex As Exception
            HasMultiStoreOrders = 0
        End Try


        ' Drops the time of day, leaving the date at midnight.
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        SaleOrder.DeliveryDate = SaleOrder.DeliveryDate.Date


        'Bill To needs to be the same as customer always,
        'until we will have some other criteria to get bill to default
        'if old eze customer get billing mode = customer, then
        Dim BillingMode As Integer = DBCustomers.GetCustomerMultiStoreBillingMode(SaleOrder.Customer.Id, Command)

        ' Only billing mode 2 looks up a separate Bill To, and a customer without one stops the
        ' whole update before anything is written. Every other mode bills the customer itself.
        If BillingMode = 2 Then

            Dim BillToId As Int32? = DBCustomers.GetCustomerBillToId(SaleOrder.Customer.Id, Command)
            If BillToId.HasValue Then
                SaleOrder.BillToId = BillToId.Value
            Else
                Throw New Exception("Customer " + SaleOrder.Customer.Name.Trim + " has not defined a Bill To.")
            End If
        Else
            SaleOrder.BillToId = SaleOrder.Customer.Id
        End If

        'Check if Generation of Farm Lines on Line Aprroval is enabled
        GenerateFarmLinesOnSaleLinesApproval = Dbsettings.GetSalesSettings()("GenerateFarmLineOnSaleLineApproval")

        'Check if each sale order has any Line approved
        If GenerateFarmLinesOnSaleLinesApproval Then
            ' The header update and each line save depend on this result when the setting is on.
            OrderHasAnyLineApproved = OrderHasAnyLinesApproved(SaleOrder.Id, Command)
        End If


        ' With the setting off, the header is always rewritten. With it on, the header is
        ' rewritten only while no line is approved, so an order with one approved line keeps its
        ' stored header.
        If Not GenerateFarmLinesOnSaleLinesApproval Or (GenerateFarmLinesOnSaleLinesApproval And Not OrderHasAnyLineApproved) Then
            Sql = "UPDATE tblOrders SET "

            Sql += "CustomerId = " + DBManagerCommon.FormatSQLString(SaleOrder.Customer.Id) + ","
            Sql += "CarrierId = " + DBManagerCommon.FormatSQLString(SaleOrder.Carrier.Id) + ","
            Sql += "DueDate = " + DBManagerCommon.FormatSQLString(SaleOrder.DueDate) + ","
            Sql += "PONumber = @PONumber,"
            Sql += "CutoffTime = " + DBManagerCommon.FormatSQLString(SaleOrder.CutoffTime) + ","
            Sql += "Comments = @Comments,"
            Sql += "SaleTypeId = " + DBManagerCommon.FormatSQLString(SaleOrder.SaleTypeId) + ","
            ' CInt(True) is -1 in VB, so Math.Abs turns the Boolean into 1 or 0. The same pattern
            ' is used for StoreAssigned and StoreAllocationEnabled.
            Sql += "Released = " & Math.Abs(CInt(SaleOrder.Released)).ToString() & ","
            Sql += "AllowLastTimeChanges = 0, "
            Sql += "IsMultiStoreOrder = " + DBManagerCommon.FormatSQLString(HasMultiStoreOrders) + ","
            Sql += "StoreAssigned = " & Math.Abs(CInt(SaleOrder.Allocated)).ToString() & ","
            Sql += "ShippingMode = " & CInt(SaleOrder.ShippingMode).ToString() & ","
            Sql += "InvoicingMode = " & CInt(SaleOrder.InvoicingMode).ToString() & ","
            Sql += "SalesProgram = " & CInt(SaleOrder.SalesProgram).ToString() & ","
            Sql += "LabelPrintingMode = " & CInt(SaleOrder.LabelPrintingMode).ToString() & ","
            ' A FinalCustomerId of -1 means no final customer and is stored as NULL. IIf evaluates
            ' both branches, so FormatSQLString also runs when the result is NULL.
            Sql += "FinalCustomerId = " + IIf(SaleOrder.FinalCustomerId <> -1, DBManagerCommon.FormatSQLString(SaleOrder.FinalCustomerId), "NULL") + ","
            Sql += "DeliveryDate = " + DBManagerCommon.FormatSQLString(SaleOrder.DeliveryDate) + ","
            Sql += "FinalCustomerPONumber = @FinalCustomerPONumber,"
            Sql += "StoreAllocationEnabled = " & Math.Abs(CInt(SaleOrder.StoreAllocationEnabled)).ToString() & ","
            ' The estimated delivery is the due date plus the customer's transit days for that
            ' weekday. For example, a Monday due date with 2 transit days gives Wednesday.
            Sql += "EstimatedDelivery = " + DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, Command))) + ","
            Sql += "SaleOrderRelationshipMode = " + DBManagerCommon.FormatSQLString(SaleOrder.SaleOrderRelationShipMode) + ","

            If SaleOrder.FulFillmentDate.HasValue Then
                ' A given fulfillment date is first normalized to midnight by formatting it and
                ' converting it back.
                SaleOrder.FulFillmentDate = SaleOrder.FulFillmentDate.Value.ToString("yyyy-MM-dd") + " 00:00"
                Sql += "FulfillmentDate = " + DBManagerCommon.FormatSQLString(SaleOrder.FulFillmentDate.Value) + ","
            Else
                'Saving the fulfillment date if it has no value
                DaysBeforeFreeze = CInt(Dbsettings.GetProductionSettings()("DaysBeforeFulfillmentDate"))
                ' Without a fulfillment date, one is derived from the production settings. For
                ' example, a due date of the 10th with DaysBeforeFulfillmentDate = 3 stores the
                ' 7th.
                Sql += "FulfillmentDate = " + DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(DaysBeforeFreeze * -1)) + ","
            End If

            ' A value of -1 stands for no standing-order weekday and is stored as NULL.
            Sql += "StandingOrderDayOfWeek = " + IIf(SaleOrder.StandingOrderDayOfWeek <> -1, SaleOrder.StandingOrderDayOfWeek.ToString(), "NULL") + ","

            ' A missing or negative vendor account id is stored as NULL.
            If SaleOrder.CustomerVendorAccountNumberId IsNot Nothing AndAlso SaleOrder.CustomerVendorAccountNumberId >= 0 Then
                Sql += "CustomerVendorAccountId = " & SaleOrder.CustomerVendorAccountNumberId.ToString & ", "
            Else
                Sql += "CustomerVendorAccountId = NULL, "
            End If

            'Get CustomerSubGroupId to put in the field CustomerSubgroupId of the tblOrders table

            If SaleOrder.FinalCustomerId <> -1 Then
                ' A subgroup is resolved only for a final customer whose group is found. In every
                ' other case CustomerSubGroupId stays Nothing and NULL is written.
                Dim CustomerGroupId As Integer? = DBCustomers.GetCustomerGroupId(SaleOrder.FinalCustomerId, Command)
                If CustomerGroupId.HasValue Then
                    CustomerSubGroupId = DBCustomers.GetCustomerSubGroup(CustomerGroupId.Value, SaleOrder.FinalCustomerId)
                End If
            End If

            If CustomerSubGroupId.HasValue Then

                Sql += "CustomerSubGroupId = " & CustomerSubGroupId.Value.ToString() & ","

            Else
                Sql += "CustomerSubGroupId = NULL,"
            End If


            If SaleOrder.NumberOfinvoices.HasValue Then
                Sql += "NumberOfinvoices = " + DBManagerCommon.FormatSQLString(SaleOrder.NumberOfinvoices) + ","
            Else
                Sql += "NumberOfinvoices = NULL, " 'No invoices for a given order yet
            End If

            If SaleOrder.SaleStandingOrderId.HasValue Then
                Sql += "SaleStandingOrderId = " + DBManagerCommon.FormatSQLString(SaleOrder.SaleStandingOrderId) + ","
            Else
                Sql += "SaleStandingOrderId = NULL,"
            End If
            Sql += "BillToId = " + DBManagerCommon.FormatSQLString(SaleOrder.BillToId) + ","
            Sql += "CustomerCode = @CustomerCode"

            ' The UPDATE targets a single row by OrderId, so an order Id with no row simply
            ' updates nothing.
            Sql += " WHERE OrderId = " & SaleOrder.Id.ToString


            Command.CommandText = Sql
            ' If(CObj(...), DBNull.Value) sends a database NULL when the string is Nothing, since
            ' AddWithValue cannot take Nothing.
            Command.Parameters.AddWithValue("@PONumber", If(CObj(SaleOrder.PONumber), DBNull.Value))
            Command.Parameters.AddWithValue("@Comments", If(CObj(SaleOrder.Comments), DBNull.Value))
            Command.Parameters.AddWithValue("@FinalCustomerPONumber", If(CObj(SaleOrder.FinalCustomerPONumber), DBNull.Value))
            Command.Parameters.AddWithValue("@CustomerCode", If(CObj(SaleOrder.CustomerCode), DBNull.Value))
            Try
                Command.ExecuteNonQuery()
            Finally
                ' The Finally removes these parameters even when ExecuteNonQuery throws. This
                ' keeps Command free of duplicate parameter names when it is reused by later
                ' calls.
                Command.Parameters.RemoveAt("@PONumber")
                Command.Parameters.RemoveAt("@Comments")
                Command.Parameters.RemoveAt("@FinalCustomerPONumber")
                Command.Parameters.RemoveAt("@CustomerCode")
            End Try

        End If

        'Check if customer is an EDI Trading Partner
        InvoicingUnitOfMeasure = DBCustomers.GetInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        ' These customer lookups run once, before the loop, and are shared by every line.
        ComboInvoicingUnitOfMeasure = DBCustomers.GetComboInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        IsEDIActive = DBCustomers.IsCustomerEDITradingPartner(SaleOrder.Customer.Id, Command)

        For o = 0 To SaleOrder.Lines.Count - 1

            Dim LineState As String = ""

            ' The approval state is only queried for lines that already exist. An Id of -1 marks a
            ' new line, which keeps LineState empty.
            If (SaleOrder.Lines(o).Id <> -1) And GenerateFarmLinesOnSaleLinesApproval Then
                LineState = IsSaleOrderLineApproved(SaleOrder.Lines(o).Id, Command)
            End If

            ' When the setting is on, only lines with an empty state are saved. Any other line is
            ' left unchanged in the returned order and is kept out of IdsList, so its adjustments
            ' are not deleted.
            If Not GenerateFarmLinesOnSaleLinesApproval Or (GenerateFarmLinesOnSaleLinesApproval And LineState = "") Then

                SaleOrderLine = SaleOrder.Lines(o)
                SaleOrderLine.CreatedBy = SaleOrder.CreatedBy

                'If the line has no Invoicing unit of Measure, we need to find one
                If SaleOrderLine.CustomerUnitOfMeasure Is Nothing Then
                    ' The unit of measure is defaulted in this order: for combo products, the
                    ' customer's combo unit first; then the customer's invoicing unit; then BU for
                    ' bunches or SM for stems. Any other pack unit leaves the unit as Nothing.
                    If SaleOrderLine.Product.IsCombo Then
                        'If product is a combo First to try get the combo uom
                        If ComboInvoicingUnitOfMeasure IsNot Nothing Then
                            SaleOrderLine.CustomerUnitOfMeasure = ComboInvoicingUnitOfMeasure
                        Else
                            If InvoicingUnitOfMeasure Is Nothing Then
                                'Then try normal invoicing uom?
                                If SaleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                                    SaleOrderLine.CustomerUnitOfMeasure = "BU"
                                ElseIf SaleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                    SaleOrderLine.CustomerUnitOfMeasure = "SM"
                                Else
                                    'Here there is no default to apply
                                End If
                            Else
                                'Set the customer's default Invoicing Unit Of Measure
                                SaleOrderLine.CustomerUnitOfMeasure = InvoicingUnitOfMeasure
                            End If
                        End If

                    Else
                        If InvoicingUnitOfMeasure Is Nothing Then
                            If SaleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                                SaleOrderLine.CustomerUnitOfMeasure = "BU"
                            ElseIf SaleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                SaleOrderLine.CustomerUnitOfMeasure = "SM"
                            Else
                                'Here there is no default to apply
                            End If
                        Else
                            SaleOrderLine.CustomerUnitOfMeasure = InvoicingUnitOfMeasure
                        End If
                    End If
                End If

                ' For an EDI trading partner, a line whose unit of measure is not EDI-enabled
                ' throws. This stops the loop, and lines saved earlier through Command stay
                ' written unless the caller rolls back.
                If IsEDIActive Then
                    ' Check if current unit of measure is an EDI Unit of Measure
                    IsEDIUnitOfMeasure = DBGeneral.IsUnitOfMeasureEDIEnable(SaleOrderLine.CustomerUnitOfMeasure, Command)
                    If Not IsEDIUnitOfMeasure Then
                        Throw New Exception("Customer unit of measure '" & SaleOrderLine.CustomerUnitOfMeasure & "' is not valid for EDI standard.")
                    End If
                End If

                ' The object returned by SaveSaleOrderLine replaces the line in the order, so its
                ' Id is the one that goes into IdsList.
                SaleOrderLine = SaveSaleOrderLine(SaleOrder.Id, SaleOrderLine, Command)
                SaleOrder.Lines(o) = SaleOrderLine

                IdsList += SaleOrderLine.Id.ToString + ","

            End If

        Next

        ' A string such as "12,15," becomes "12,15". If no line was saved, the string stays empty
        ' and the DELETE below is skipped, which avoids an empty IN ().
        IdsList = IdsList.TrimEnd(",")

        If IdsList <> "" Then
            ' Only the adjustments of lines saved in this call are cleared here.
            Sql = " DELETE FROM tblOrderLinesAdjustments WHERE OrderLineId IN (" + IdsList + ")"
            Command.CommandText = Sql
            Command.ExecuteNonQuery()
        End If

        'Delete previous order adjustments
        Sql = " DELETE FROM tblOrdersAdjustments WHERE OrderId = " + SaleOrder.Id.ToString
        ' Order-level adjustments are always deleted, even when the header was not updated. They
        ' must be deleted before SaveOrderAdjustments runs, or the rewritten rows would sit next
        ' to the old ones.
        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        SaleOrder = SaveOrderAdjustments(SaleOrder, Command)
        ' Line adjustments are filled only after the order adjustments have been saved, and this
        ' method's result becomes the order that is returned.
        SaleOrder = FillOrderLinesAdjustments(SaleOrder, Command)

        ' Store orders are saved last, and the returned collection replaces the order's own store
        ' orders.
        SaleOrder.StoreOrders = SaveStoreOrders(SaleOrder, Command)

        Return SaleOrder

    End Function

End Class
