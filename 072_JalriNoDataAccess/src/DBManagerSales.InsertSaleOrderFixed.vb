' Creates a sale order in the database inside the caller's transaction and returns the stored
' order with its new ids. It reads customer and company settings to choose the order and invoice
' numbers, the consecutive number and the bill-to customer. It then inserts the header row, logs
' an "OrderCreated" change, fills in default units of measure on each line and saves the lines.
' Adjustments and store orders are saved last. The three private fields steer the choice of
' consecutive number, so they must be set before InsertSaleOrderFixed is called.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools

Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerSales : Inherits DBManagerCommon

    ''' <summary>
    ''' Passed to GetConsecutiveBulkFlowerOrder when isLegalizedOrder is True. Nothing in this file
    ''' sets it.
    ''' </summary>
    Private bulkFlowerConsecutive As Integer
    ''' <summary>
    ''' When True, the bulk-flower consecutive path is used and priceOption is ignored.
    ''' </summary>
    Private isLegalizedOrder As Boolean
    ''' <summary>
    ''' Only the value "VOL" makes a non-legalized order ask GetConsecutive for a number. Any other
    ''' value leaves the consecutive at -1.
    ''' </summary>
    Private priceOption As String

#Region "Order Management"
#Region "Insert opertions"

    ''' <summary>
    ''' Command must carry an open connection and transaction, because every write reuses them. The
    ''' method works on SaleOrder.DeepClone and returns that object, so callers must use the return
    ''' value to see the ids.
    ''' </summary>
    Public Function InsertSaleOrderFixed(SaleOrder As SaleOrder, Command As SqlCommand) As SaleOrder

        Dim dbManagerSettings As New DBManagerSettings(ConnString)
        Dim dbManagerCustomers As New DBManagerCustomers(connectionString)
        Dim dbManagerGeneral As New JalriNo.General.DataAccess.DBManagerGeneral(connectionString)

        Dim companyType As Integer = If(dbManagerSettings.GetGeneralSettings()("CompanyTypeId"), 0)
        Dim sqlStr As String
        Dim OrderId As Integer
        Dim InvoiceId As Integer
        Dim HasMultiStore As Integer
        ' -1 means "no consecutive". It is written to the Consecutive column and checked before
        ' SaveConsecutiveWF is called.
        Dim HasIndepedent As Integer = -1
        ' Company type 2 uses the order id as the invoice id and records consecutives through
        ' SaveConsecutiveWF.
        Dim Century As Integer = 2

        Dim customerCustomerSubGroupId As Nullable(Of Integer) = Nothing
        Dim index As Integer
        Dim saleOrderLine As SaleOrderLine
        Dim daysBeforeFulfillmentDate As Integer
        Dim customerEdiTradingPartner As Boolean = False
        Dim comboCustomerUnitOfMeasureStatus As Boolean = False
        Dim customerGroupId As Integer?
        Dim outputType As Integer
        Dim customerMultiStoreBillingMode As Integer
        Dim customerBillTo As Integer?

        SaleOrder = SaleOrder.DeepClone

        ' If StoreOrders is Nothing, Count throws, and the catch treats the order as single-store.
        Try
            If SaleOrder.StoreOrders.Count > 0 Then
                HasMultiStore = 1
            Else
                HasMultiStore = 0
            End If
        Catch ex As Exception
            HasMultiStore = 0
        End Try

        ' Order and Invoice Id
        OrderId = Me.GetNextID("tblOrders", "OrderId", Command)
        ' For company type 2 the invoice id matches the order id, so OrderId 1500 gives InvoiceId
        ' 1500. Other company types take a separate InvoiceId sequence. Both ids are read through
        ' Command, inside the transaction.
        InvoiceId = IIf(companyType = Century, OrderId, Me.GetNextID("tblOrders", "InvoiceId", Command))

        ' Keeping only the date part drops the time of day, so the order is
        ' stored at midnight.
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        SaleOrder.DeliveryDate = SaleOrder.DeliveryDate.Date

        ' If the customer has no row, outputType stays 0 when it is passed to the consecutive
        ' lookups.
        Dim customerOutputType As DataTable = dbManagerCustomers.GetCustomerById(SaleOrder.Customer.Id)
        If customerOutputType.Rows.Count > 0 Then
            outputType = CInt(customerOutputType.Rows(0).Item("OutputType"))
        End If

        Const VOL As String = "VOL"
        ' A legalized order takes precedence over the price option when choosing the consecutive
        ' number.
        If isLegalizedOrder Then
            HasIndepedent = GetConsecutiveBulkFlowerOrder(bulkFlowerConsecutive, outputType, OrderId)
        Else
            If priceOption = VOL Then
                HasIndepedent = GetConsecutive(outputType, OrderId, SaleOrder.Customer.Id)
            Else
                HasIndepedent = -1
            End If

        End If

        ' In predefined-bill-to mode, the customer must have a stored bill-to. Otherwise the
        ' exception is thrown before the header insert. In any other mode the customer bills
        ' itself.
        customerMultiStoreBillingMode = dbManagerCustomers.GetCustomerMultiStoreBillingMode(SaleOrder.Customer.Id, Command)

        'to validate multistorebilling set a bill to customer
        If customerMultiStoreBillingMode = MultiStoreBillingMode.BillToPredefinedCustomer Then
            customerBillTo = dbManagerCustomers.GetCustomerBillToId(SaleOrder.Customer.Id, Command)
            If customerBillTo.HasValue Then
                SaleOrder.BillToId = customerBillTo
            Else
                Throw New Exception("Customer " & SaleOrder.Customer.Name.Trim & " has not defined a Bill To.")
            End If
        Else
            SaleOrder.BillToId = SaleOrder.Customer.Id
        End If

        ' Insert header
        sqlStr = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId "
        ' The column list and the VALUES list are built in the same order, so a column added to
        ' one must be added to the other at the same position. Free-text fields go in as @
        ' parameters, and other values are formatted inline.
        sqlStr += ", DueDate, PONumber, CutoffTime, Comments, DateCreated, CreatedBy "
        sqlStr += ", SalesPerson, SaleTypeId, Released, AllowLastTimeChanges, IsMultiStoreOrder "
        sqlStr += ", StoreAssigned, ShippingMode, InvoicingMode, SalesProgram, LabelPrintingMode, StoreAllocationEnabled "
        sqlStr += ", FinalCustomerId, DeliveryDate, FinalCustomerPONumber, EstimatedDelivery "
        sqlStr += ", StandingOrderDayOfWeek, FulFillmentDate, CustomerVendorAccountId, CustomerSubGroupId,SaleOrderRelationshipMode, NumberOfInvoices, SaleStandingOrderId, BillToId, CustomerCode, TransferToTV, FacilityId, Tags, PrebookType"
        sqlStr += ", IsRealOrder,RelatedOrderId,IsMaster, WeekDay, Ocurrency, StartDate, EndDate, ShippingDay, IsAutoRenewal, Consecutive, ThirdPartyService) VALUES ("
        sqlStr += DBManagerCommon.FormatSQLString(OrderId) + ","
        sqlStr += DBManagerCommon.FormatSQLString(InvoiceId) + ","
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.CompanyId) + ","
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.Customer.Id) + ","
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.Carrier.Id) + ","
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.DueDate) + ","
        sqlStr += "@PONumber,"
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.CutoffTime) + ","
        sqlStr += "@Comments,"
        sqlStr += "GETDATE(),"
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.CreatedBy) + ", "
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.SalesPerson) + ","
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.SaleTypeId) + ","
        ' In VB, CInt(True) is -1. Math.Abs turns it into 1, so booleans are stored as 1 or 0.
        sqlStr += Math.Abs(CInt(SaleOrder.Released)).ToString + ","
        sqlStr += "0,"              ' not used
        sqlStr += DBManagerCommon.FormatSQLString(HasMultiStore) + ","
        ' The StoreAssigned column receives the Allocated flag.
        sqlStr += Math.Abs(CInt(SaleOrder.Allocated)).ToString + ","
        sqlStr += CInt(SaleOrder.ShippingMode).ToString + ","
        sqlStr += CInt(SaleOrder.InvoicingMode).ToString + ","
        sqlStr += CInt(SaleOrder.SalesProgram).ToString + ","
        sqlStr += CInt(SaleOrder.LabelPrintingMode).ToString + ","
        sqlStr += Math.Abs(CInt(SaleOrder.StoreAllocationEnabled)).ToString + ","
        ' -1 means no final customer and is written as NULL.
        sqlStr += IIf(SaleOrder.FinalCustomerId <> -1, DBManagerCommon.FormatSQLString(SaleOrder.FinalCustomerId), "NULL") + ","
        ' Multi-store orders store DueDate in the DeliveryDate column and ignore
        ' SaleOrder.DeliveryDate.
        If HasMultiStore = 1 Then
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.DueDate) + ","
        Else
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.DeliveryDate) + ","
        End If
        sqlStr += "@FinalCustomerPONumber,"
        ' EstimatedDelivery is DueDate plus the customer's transit days for that weekday. An order
        ' due on a Monday with 2 transit days gets a Wednesday.
        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, Command))) + ","
        sqlStr += IIf(SaleOrder.StandingOrderDayOfWeek <> -1, SaleOrder.StandingOrderDayOfWeek.ToString, "NULL") + ","

        ' A supplied fulfillment date is cut to midnight. Without one, the date is DueDate minus
        ' the production setting: with 3 days, an order due on a Friday gets a Tuesday.
        If SaleOrder.FulFillmentDate.HasValue Then
            SaleOrder.FulFillmentDate = SaleOrder.FulFillmentDate.Value.Date
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.FulFillmentDate) + ","
        Else
            daysBeforeFulfillmentDate = CInt(dbManagerSettings.GetProductionSettings()("DaysBeforeFulfillmentDate"))
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(daysBeforeFulfillmentDate * -1)) + ","
        End If

        ' A negative account id means none and is written as NULL.
        If SaleOrder.CustomerVendorAccountNumberId >= 0 Then
            sqlStr += SaleOrder.CustomerVendorAccountNumberId.ToString + ","
        Else
            sqlStr += "NULL,"
        End If

        ' The sub group is looked up only for a final customer that has a group. In every other
        ' case CustomerSubGroupId is NULL.
        If SaleOrder.FinalCustomerId <> -1 Then
            customerGroupId = dbManagerCustomers.GetCustomerGroupId(SaleOrder.FinalCustomerId, Command)

            If customerGroupId.HasValue Then
                customerCustomerSubGroupId = dbManagerCustomers.GetCustomerSubGroup(customerGroupId.Value, SaleOrder.FinalCustomerId)
            End If
        End If
        If customerCustomerSubGroupId.HasValue Then
            sqlStr += customerCustomerSubGroupId.Value.ToString
        Else
            sqlStr += "NULL"
        End If

        ' This starts with a comma because the sub-group branch above appends none.
        sqlStr += "," + DBManagerCommon.FormatSQLString(SaleOrder.SaleOrderRelationShipMode) + ","

        If SaleOrder.NumberOfinvoices.HasValue Then
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.NumberOfinvoices.Value) + ","
        Else
            sqlStr += "NULL,"
        End If
        If SaleOrder.SaleStandingOrderId.HasValue Then
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.SaleStandingOrderId.Value) + ","
        Else
            sqlStr += "NULL,"
        End If

        sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.BillToId) + ","
        sqlStr += "@CustomerCode,"
        ' TransferToTV always starts at 0.
        sqlStr += "0,"

        ' A missing facility, or a facility id of -1, is stored as NULL.
        If SaleOrder.Facility IsNot Nothing AndAlso SaleOrder.Facility.Id <> -1 Then
            sqlStr += SaleOrder.Facility.Id.ToString & ","
        Else
            sqlStr += "NULL,"
        End If

        sqlStr += "@Tags,"

        If SaleOrder.PrebookType.HasValue Then
            sqlStr += SaleOrder.PrebookType.Value.ToString + ","
        Else
            sqlStr += "NULL,"
        End If

        sqlStr += Math.Abs(CInt(SaleOrder.IsRealOrder)).ToString + ","
        If Not SaleOrder.RelatedOrderId.HasValue Then
            sqlStr += "NULL,"
        Else
            sqlStr += SaleOrder.RelatedOrderId.Value.ToString & ","
        End If
        sqlStr += Math.Abs(CInt(SaleOrder.IsMaster)).ToString + ","
        If SaleOrder.WeekDay.HasValue Then
            sqlStr += SaleOrder.WeekDay.Value.ToString & ","
        Else
            sqlStr += "NULL,"
        End If
        If SaleOrder.Ocurrency.HasValue Then
            sqlStr += SaleOrder.Ocurrency.Value.ToString & ","
        Else
            sqlStr += "NULL,"
        End If

        If SaleOrder.StartDate.HasValue Then
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.StartDate) + ","
        Else
            sqlStr += "NULL,"
        End If

        If SaleOrder.EndDate.HasValue Then
            sqlStr += DBManagerCommon.FormatSQLString(SaleOrder.EndDate) + ","
        Else
            sqlStr += "NULL,"
        End If
        If SaleOrder.ShippingDay.HasValue Then
            sqlStr += SaleOrder.ShippingDay.Value.ToString & ","
        Else
            sqlStr += "NULL,"
        End If
        If SaleOrder.IsAutoRenewal.HasValue Then
            sqlStr += Math.Abs(CInt(SaleOrder.IsAutoRenewal.Value)).ToString & ","
        Else
            sqlStr += "NULL,"
        End If
        ' The same value is written to the Consecutive column and set on the returned order.
        sqlStr += HasIndepedent.ToString & ", "
        SaleOrder.Consecutive = HasIndepedent
        sqlStr += Math.Abs(CInt(SaleOrder.ThirdPartyService)).ToString
        sqlStr += ")"
        ' The insert shares the caller's connection, transaction and timeout, so it commits or
        ' rolls back with the rest of the order. If(CObj(x), DBNull.Value) turns Nothing into
        ' DBNull, so each parameter sends SQL NULL instead of having no value.
        Using insertCommand As New SqlCommand(sqlStr, Command.Connection, Command.Transaction)
            insertCommand.CommandTimeout = Command.CommandTimeout
            insertCommand.Parameters.AddWithValue("@PONumber", If(CObj(SaleOrder.PONumber), DBNull.Value))
            insertCommand.Parameters.AddWithValue("@Comments", If(CObj(SaleOrder.Comments), DBNull.Value))
            insertCommand.Parameters.AddWithValue("@FinalCustomerPONumber", If(CObj(SaleOrder.FinalCustomerPONumber), DBNull.Value))
            insertCommand.Parameters.AddWithValue("@CustomerCode", If(CObj(SaleOrder.CustomerCode), DBNull.Value))
            insertCommand.Parameters.AddWithValue("@Tags", If(CObj(SaleOrder.Tags), DBNull.Value))
            insertCommand.ExecuteNonQuery()
        End Using

        ' Ids are set on the order only after the header insert has succeeded.
        SaleOrder.Id = OrderId
        SaleOrder.InvoiceId = InvoiceId

        ' Record order creation
        Me.InsertOrderChange(SaleOrder.Id,
            SaleOrder.CreatedBy,
            "OrderCreated",
            "-",
            "-", "", -1, -1, Command)
        ' SaveConsecutiveWF runs only for company type 2, and only when a consecutive was actually
        ' assigned.
        If companyType = Century Then
            If Not HasIndepedent = -1 Then
                Call SaveConsecutiveWF(HasIndepedent, OrderId, Command, SaleOrder.CreatedBy)
            End If
        End If

        ' The customer-level units are read once, before the loop, and shared by every line.
        Dim itemUnitOfMeasure As String = dbManagerCustomers.GetInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        Dim customerComboUnitOfMeasure As String = dbManagerCustomers.GetComboInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        customerEdiTradingPartner = dbManagerCustomers.IsCustomerEDITradingPartner(SaleOrder.Customer.Id, Command)

        ' Save sale order lines
        For index = 0 To SaleOrder.Lines.Count - 1
            saleOrderLine = SaleOrder.Lines.Item(index)
            saleOrderLine.CreatedBy = SaleOrder.CreatedBy
            ' Only lines with no unit of their own get a default. Combo products try the combo
            ' unit, then the customer unit, then BU or SM by pack unit. Other products skip the
            ' combo unit. Other pack units, and lines without a product, keep an empty unit.
            If saleOrderLine.CustomerUnitOfMeasure Is Nothing OrElse saleOrderLine.CustomerUnitOfMeasure = "" Then
                If Not saleOrderLine.Product Is Nothing Then
                    If saleOrderLine.Product.IsCombo Then
                        If Not customerComboUnitOfMeasure Is Nothing Then
                            saleOrderLine.CustomerUnitOfMeasure = customerComboUnitOfMeasure
                        Else
                            If itemUnitOfMeasure Is Nothing Then
                                If saleOrderLine.PackUnit = EnumPackUnits.Units Then
                                    saleOrderLine.CustomerUnitOfMeasure = "BU"
                                ElseIf saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                    saleOrderLine.CustomerUnitOfMeasure = "SM"
                                End If
                            Else
                                saleOrderLine.CustomerUnitOfMeasure = itemUnitOfMeasure
                            End If
                        End If
                        ' Combo lines without an integration code inherit the product's trimmed
                        ' code.
                        If saleOrderLine.IntegrationCode Is Nothing Then
                            saleOrderLine.IntegrationCode = saleOrderLine.Product.IntegrationCode.Trim
                        End If
                    Else
                        If itemUnitOfMeasure Is Nothing Then
                            If saleOrderLine.PackUnit = EnumPackUnits.Units Then
                                saleOrderLine.CustomerUnitOfMeasure = "BU"
                            ElseIf saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                saleOrderLine.CustomerUnitOfMeasure = "SM"
                            End If
                        Else
                            saleOrderLine.CustomerUnitOfMeasure = itemUnitOfMeasure
                        End If
                    End If
                End If
            End If

            ' For EDI trading partners, any line whose unit is not EDI-enabled aborts the whole
            ' insert. Rows already written remain in the caller's transaction for it to roll back.
            If customerEdiTradingPartner Then
                comboCustomerUnitOfMeasureStatus = dbManagerGeneral.IsUnitOfMeasureEDIEnable(saleOrderLine.CustomerUnitOfMeasure, Command)

                If Not comboCustomerUnitOfMeasureStatus Then
                    Throw New Exception("Customer unit of measure '" & saleOrderLine.CustomerUnitOfMeasure & "' is not valid for EDI standard.")
                End If
            End If

            ' A line without a DueUP takes the header DueDate, which was already cut to midnight.
            If Not SaleOrder.Lines.Item(index).DueUP.HasValue Then SaleOrder.Lines.Item(index).DueUP = SaleOrder.DueDate
            ' The saved line returned by SaveSaleOrderLine replaces the original in the list, so
            ' whatever it sets on the line reaches the caller.
            saleOrderLine = Me.SaveSaleOrderLine(SaleOrder.Id, SaleOrder.Lines.Item(index), Command)
            SaleOrder.Lines.Item(index) = saleOrderLine
        Next

        ' Save valid sale order adjustments
        If SaleOrder.Adjustments.Count > 0 Then
            ' Both calls replace SaleOrder with their result. Order adjustments are saved before
            ' the line adjustments are filled from them.
            SaleOrder = Me.SaveOrderAdjustments(SaleOrder, Command)
            ' Fill sale order lines adjustments
            SaleOrder = FillOrderLinesAdjustments(SaleOrder, Command)
        End If

        ' Save store orders
        SaleOrder.StoreOrders = SaveStoreOrders(SaleOrder, Command)

        ' The clone now carries the order id, invoice id, consecutive, bill-to, saved lines,
        ' adjustments and store orders.
        Return SaleOrder

    End Function

#End Region
#End Region

End Class
