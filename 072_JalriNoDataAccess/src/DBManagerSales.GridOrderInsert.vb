' Inserts a new sale order header into tblOrders through the caller's SqlCommand, then saves
' everything that hangs off it through the same command. The input order is deep-cloned first, so
' the caller's object is left untouched. The clone receives truncated dates, the resolved
' BillToId, the new Ids and each line's defaulted unit of measure, and it is what the function
' returns. Steps must run in this order: the Ids are fetched before the header insert, and the
' header is written before its change record, lines, adjustments and store orders, because each of
' those is saved under SaleOrder.Id.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Tools
Imports Newtonsoft.Json
Imports GalviNor.Core
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.BusinessEntities.Utilities.ProductsSyncer
Imports LZStringCSharp
Imports JalriNo.Tools.Utilities
Imports JalriNo.General.DataAccess
Imports JalriNo.Integration.Core


Partial Public Class DBManagerSales
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region " PUBLIC FUNCTIONS "

    ''' <summary>
    ''' Expects SaleOrder.Customer, SaleOrder.Carrier and SaleOrder.Lines to be set, because their
    ''' members are read without null checks. Errors thrown part way leave earlier inserts made
    ''' through Command in place.
    ''' </summary>
    Public Function InsertSaleOrderFixed_(ByVal SaleOrder As SaleOrder, ByVal Command As SqlCommand) As SaleOrder
        Dim settings As New DBManagerSettings(Me.ConnString)
        Dim dbManagerCustomers As New DBManagerCustomers(Me.connectionString)
        Dim dbManagerGeneral As New DBManagerGeneral(Me.connectionString)
        Dim cmdText As String
        Dim existingCustomer As Boolean = False
        Dim orderId As Integer
        Dim invoiceId As Integer
        Dim customerGroupId As Integer? = Nothing
        Dim customerSubGroupId As Nullable(Of Integer) = Nothing
        Dim weekOfTheYaer As Integer = GetWeekOfYear(DayOfWeek.Sunday, SaleOrder.DueDate)
        Dim multiStoreOrder As Integer
        Dim i As Integer
        Dim saleOrderLine As SaleOrderLine
        Dim addDays As Integer
        Dim customerUnitOfMeasure As String = Nothing
        Dim customerUnitOfMeasureCombo As String = Nothing
        Dim isEDITradingPartner As Boolean = False
        Dim isUnitOfMeasureEDIEnable As Boolean = False
        'Assign an orderId and invoiceId
        SaleOrder = SaleOrder.DeepClone()
        ' Flags the order as multi-store only when it has store orders and the first line has
        ' store allocations. `And` evaluates both sides, so an empty Lines list throws on
        ' Lines(0), and the Catch then gives 0.
        Try
            If SaleOrder.StoreOrders.Count > 0 And SaleOrder.Lines(0).SaleOrderLineStores.Count > 0 Then
                multiStoreOrder = 1
            Else
                multiStoreOrder = 0
            End If
        Catch ex As Exception
            multiStoreOrder = 0
        End Try

        ' OrderId and InvoiceId are both taken from tblOrders and written explicitly into the new
        ' row. They are copied onto the clone only after the insert succeeds.
        orderId = Me.GetNextID("tblOrders", "OrderId", Command)
        invoiceId = Me.GetNextID("tblOrders", "InvoiceId", Command)
        ' Time parts are dropped, so the stored dates and the later EstimatedDelivery and
        ' FulFillmentDate arithmetic start from midnight.
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        SaleOrder.DeliveryDate = SaleOrder.DeliveryDate.Date

        Dim customerBillingMode As Integer
        customerBillingMode = dbManagerCustomers.GetCustomerMultiStoreBillingMode(SaleOrder.Customer.Id, Command)
        ' In predefined bill-to mode the customer must have a bill-to id, otherwise the call
        ' throws before the header insert. In any other mode the customer bills itself.
        If customerBillingMode = MultiStoreBillingMode.BillToPredefinedCustomer Then

            Dim billToId As Integer?
            billToId = dbManagerCustomers.GetCustomerBillToId(SaleOrder.Customer.Id, Command)
            If billToId.HasValue Then
                SaleOrder.BillToId = billToId.Value
            Else
                Throw New Exception("Customer " & SaleOrder.Customer.Name.Trim & " has not defined a Bill To.")
            End If
        Else
            SaleOrder.BillToId = SaleOrder.Customer.Id
        End If

        ' Values are appended below in exactly this column order, so a new column needs its value
        ' added at the matching position.
        cmdText = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId "
        cmdText += ", DueDate, PONumber, CutoffTime, Comments, DateCreated, CreatedBy "
        cmdText += ", SalesPerson, SaleTypeId, Released, AllowLastTimeChanges, IsMultiStoreOrder "
        cmdText += ", StoreAssigned, ShippingMode, InvoicingMode, SalesProgram, LabelPrintingMode, StoreAllocationEnabled "
        cmdText += ", FinalCustomerId, DeliveryDate, FinalCustomerPONumber, EstimatedDelivery "
        cmdText += ", StandingOrderDayOfWeek, FulFillmentDate, CustomerVendorAccountId, CustomerSubGroupId,SaleOrderRelationshipMode, NumberOfInvoices, SaleStandingOrderId, BillToId, CustomerCode) VALUES ("

        cmdText += DBManagerCommon.FormatSQLString(orderId) + ","
        cmdText += DBManagerCommon.FormatSQLString(invoiceId) + ","
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.CompanyId) + ","
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.Customer.Id) + ","
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.Carrier.Id) + ","
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.DueDate) + ","
        ' Free-text fields go in as named parameters. Numbers and dates are formatted inline by
        ' FormatSQLString.
        cmdText += "@PONumber,"
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.CutoffTime) + ","
        cmdText += "@Comments,"
        cmdText += "GETDATE(),"
        cmdText += "@CreatedBy, "
        cmdText += "@SalesPerson,"
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.SaleTypeId) + ","
        ' VB's CInt(True) is -1, so Math.Abs turns True into 1 and leaves False as 0, which stores
        ' booleans as 1/0.
        cmdText += Math.Abs(CInt(SaleOrder.Released)).ToString() + ","
        ' AllowLastTimeChanges is always stored as 0 for a new order.
        cmdText += "0,"
        cmdText += DBManagerCommon.FormatSQLString(multiStoreOrder) + ","
        ' The StoreAssigned column takes the order's Allocated flag.
        cmdText += Math.Abs(CInt(SaleOrder.Allocated)).ToString() + ","
        cmdText += CInt(SaleOrder.ShippingMode).ToString() + ","
        cmdText += CInt(SaleOrder.InvoicingMode).ToString() + ","
        cmdText += CInt(SaleOrder.SalesProgram).ToString() + ","
        cmdText += CInt(SaleOrder.LabelPrintingMode).ToString() + ","
        cmdText += Math.Abs(CInt(SaleOrder.StoreAllocationEnabled)).ToString() + ","
        ' -1 marks "no final customer" and is stored as NULL. IIf evaluates both branches even
        ' though only one is used.
        cmdText += IIf(SaleOrder.FinalCustomerId <> -1, DBManagerCommon.FormatSQLString(SaleOrder.FinalCustomerId), "NULL") + ","
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.DeliveryDate) + ","
        cmdText += "@FinalCustomerPONumber,"
        ' EstimatedDelivery is DueDate plus the customer's transit days for that weekday. For
        ' example, a Monday due date with 2 transit days stores Wednesday.
        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, Command))) + ","
        cmdText += IIf(SaleOrder.StandingOrderDayOfWeek <> -1, SaleOrder.StandingOrderDayOfWeek.ToString(), "NULL") + ","
        ' An explicit fulfillment date is kept, stripped to its date. Otherwise it is DueDate
        ' minus the DaysBeforeFulfillmentDate production setting, so a due date of the 10th with a
        ' setting of 3 gives the 7th.
        If SaleOrder.FulFillmentDate.HasValue Then
            SaleOrder.FulFillmentDate = SaleOrder.FulFillmentDate.Value.Date
            cmdText += DBManagerCommon.FormatSQLString(SaleOrder.FulFillmentDate) + ","
        Else
            addDays = settings.GetProductionSettings()("DaysBeforeFulfillmentDate")
            cmdText += DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(addDays * -1)) + ","
        End If
        ' The vendor account is written only when it is set and not negative; otherwise NULL.
        If SaleOrder.CustomerVendorAccountNumberId IsNot Nothing AndAlso SaleOrder.CustomerVendorAccountNumberId >= 0 Then
            cmdText += SaleOrder.CustomerVendorAccountNumberId.ToString + ","
        Else
            cmdText += "NULL" & ","
        End If

        ' The subgroup comes from the final customer's group. With no final customer, or a final
        ' customer without a group, CustomerSubGroupId stays NULL.
        If Not SaleOrder.FinalCustomerId = -1 Then
            customerGroupId = dbManagerCustomers.GetCustomerGroupId(SaleOrder.FinalCustomerId, Command)
            If customerGroupId.HasValue Then
                customerSubGroupId = dbManagerCustomers.GetCustomerSubGroup(customerGroupId.Value, SaleOrder.FinalCustomerId)
            End If
        End If


        If customerSubGroupId.HasValue Then
            cmdText += customerSubGroupId.Value.ToString()
        Else
            cmdText += "NULL"
        End If

        ' Starts with a comma because neither subgroup branch above appends one.
        cmdText += "," + DBManagerCommon.FormatSQLString(SaleOrder.SaleOrderRelationShipMode) + ","

        If SaleOrder.NumberOfinvoices IsNot Nothing Then
            cmdText += DBManagerCommon.FormatSQLString(SaleOrder.NumberOfinvoices.Value) + ","
        Else
            cmdText += "NULL" & ","
        End If

        If SaleOrder.SaleStandingOrderId IsNot Nothing Then
            cmdText += DBManagerCommon.FormatSQLString(SaleOrder.SaleStandingOrderId.Value) + ","
        Else
            cmdText += "NULL" & ","
        End If

        cmdText += DBManagerCommon.FormatSQLString(SaleOrder.BillToId) + ","
        cmdText += "@CustomerCode"
        cmdText += ")"

        ' If(CObj(x), DBNull.Value) sends a Nothing string as SQL NULL instead of leaving the
        ' parameter without a value.
        Command.CommandText = cmdText
        Command.Parameters.AddWithValue("@PONumber", If(CObj(SaleOrder.PONumber), DBNull.Value))
        Command.Parameters.AddWithValue("@Comments", If(CObj(SaleOrder.Comments), DBNull.Value))
        Command.Parameters.AddWithValue("@CreatedBy", If(CObj(SaleOrder.CreatedBy), DBNull.Value))
        Command.Parameters.AddWithValue("@SalesPerson", If(CObj(SaleOrder.SalesPerson), DBNull.Value))
        Command.Parameters.AddWithValue("@FinalCustomerPONumber", If(CObj(SaleOrder.FinalCustomerPONumber), DBNull.Value))
        Command.Parameters.AddWithValue("@CustomerCode", If(CObj(SaleOrder.CustomerCode), DBNull.Value))
        ' The Finally block removes the six named parameters even when the insert fails. This
        ' keeps the shared Command from carrying them into the helper calls below or into the
        ' caller's later use.
        Try
            Command.ExecuteNonQuery()
        Finally
            Command.Parameters.RemoveAt("@PONumber")
            Command.Parameters.RemoveAt("@Comments")
            Command.Parameters.RemoveAt("@CreatedBy")
            Command.Parameters.RemoveAt("@SalesPerson")
            Command.Parameters.RemoveAt("@FinalCustomerPONumber")
            Command.Parameters.RemoveAt("@CustomerCode")
        End Try

        ' Ids are set only after the row exists, so the lines and the change record below
        ' reference the inserted order.
        SaleOrder.Id = orderId
        SaleOrder.InvoiceId = invoiceId

        ' Records an "OrderCreated" entry for the new order, with "-" placeholders for the before
        ' and after values.
        InsertOrderChange(SaleOrder.Id, SaleOrder.CreatedBy, "OrderCreated", "-", "-", "", -1, -1, Command)

        ' The customer's invoicing units and EDI status are read once here, not once per line.
        customerUnitOfMeasure = dbManagerCustomers.GetInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        customerUnitOfMeasureCombo = dbManagerCustomers.GetComboInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        isEDITradingPartner = dbManagerCustomers.IsCustomerEDITradingPartner(SaleOrder.Customer.Id, Command)
        For i = 0 To SaleOrder.Lines.Count - 1
            saleOrderLine = SaleOrder.Lines(i)
            saleOrderLine.CreatedBy = SaleOrder.CreatedBy
            ' A unit is filled only when the line has none. Combo products prefer the customer's
            ' combo unit. Other lines, or combos when no combo unit is defined, use the customer's
            ' invoicing unit. Failing both, bunches become "BU" and stems "SM", and any other pack
            ' unit stays empty.
            If saleOrderLine.CustomerUnitOfMeasure Is Nothing Or saleOrderLine.CustomerUnitOfMeasure = "" Then
                If saleOrderLine.Product IsNot Nothing Then
                    If saleOrderLine.Product.IsCombo Then
                        If customerUnitOfMeasureCombo IsNot Nothing Then
                            saleOrderLine.CustomerUnitOfMeasure = customerUnitOfMeasureCombo
                        Else
                            If customerUnitOfMeasure Is Nothing Then
                                If saleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                                    saleOrderLine.CustomerUnitOfMeasure = "BU"
                                ElseIf saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                    saleOrderLine.CustomerUnitOfMeasure = "SM"
                                End If
                            Else
                                saleOrderLine.CustomerUnitOfMeasure = customerUnitOfMeasure
                            End If
                        End If
                    Else
                        If customerUnitOfMeasure Is Nothing Then
                            If saleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                                saleOrderLine.CustomerUnitOfMeasure = "BU"
                            ElseIf saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                saleOrderLine.CustomerUnitOfMeasure = "SM"
                            End If
                        Else
                            saleOrderLine.CustomerUnitOfMeasure = customerUnitOfMeasure
                        End If
                    End If
                Else
                    If customerUnitOfMeasure Is Nothing Then
                        If saleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                            saleOrderLine.CustomerUnitOfMeasure = "BU"
                        ElseIf saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                            saleOrderLine.CustomerUnitOfMeasure = "SM"
                        End If
                    Else
                        saleOrderLine.CustomerUnitOfMeasure = customerUnitOfMeasure
                    End If
                End If
            End If

            ' For EDI trading partners every line's unit must be EDI-enabled. A failure throws
            ' mid-loop, after the header and any earlier lines are already saved.
            If isEDITradingPartner = True Then
                isUnitOfMeasureEDIEnable = dbManagerGeneral.IsUnitOfMeasureEDIEnable(saleOrderLine.CustomerUnitOfMeasure, Command)
                If isUnitOfMeasureEDIEnable = False Then
                    Throw New Exception("Customer unit of measure '" & saleOrderLine.CustomerUnitOfMeasure & "' is not valid for EDI standard.")
                End If
            End If

            ' The saved line returned by SaveSaleOrderLine_ replaces the list entry, so the
            ' returned order carries whatever that method filled in.
            saleOrderLine = Me.SaveSaleOrderLine_(SaleOrder.Id, SaleOrder.Lines(i), Command)
            SaleOrder.Lines(i) = saleOrderLine
        Next

        ' Adjustments are saved and then applied to the lines only when there are any. Both calls
        ' return the updated order, which replaces SaleOrder.
        If SaleOrder.Adjustments.Count > 0 Then
            SaleOrder = Me.SaveOrderAdjustments(SaleOrder, Command)
            SaleOrder = FillOrderLinesAdjustments(SaleOrder, Command)
        End If

        ' Store orders are saved last, after all lines exist, and the saved list replaces the
        ' clone's StoreOrders.
        SaleOrder.StoreOrders = SaveStoreOrders(SaleOrder, Command)

        ' Returns the clone, not the object the caller passed in.
        Return SaleOrder

    End Function


#End Region

End Class
