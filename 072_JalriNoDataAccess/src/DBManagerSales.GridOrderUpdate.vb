' Saves an edited sale order: the order header, its lines, its adjustments and its store orders.
' UpdateSaleOrderFixed_ works on a clone of the order and works out the bill-to and the
' multi-store flag. It writes the header unless sales settings generate farm lines on approval and
' some line is already approved. Each line not yet approved then goes through SaveSaleOrderLine_,
' which inserts or updates it by Id. Line and order adjustments are deleted and rewritten, and
' store orders and modification report items are saved. Every statement and helper call uses the
' caller's SqlCommand.
Imports GalviNor.Core.Win.DataAccess

Imports System.Data.SqlClient

Imports JalriNo.BusinessEntities

Imports JalriNo.Common.BusinessEntities

Imports JalriNo.Common.DataAccess

Imports JalriNo.Enums

Imports JalriNo.Products.BusinessEntities

Imports JalriNo.Companies.BusinessEntities

Imports JalriNo.General.DataAccess

Imports JalriNo.General.BusinessEntities


#Region " Sales Manager "

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Returns the cloned order with each saved line replaced by what SaveSaleOrderLine_ returned,
    ''' so new lines come back with the Id their insert produced.
    ''' </summary>
    Public Function UpdateSaleOrderFixed_(ByVal SaleOrder As SaleOrder, ByVal Command As SqlCommand) As SaleOrder

        Dim dbManagerSettings = New DBManagerSettings(ConnString)
        Dim dbManagerCustomers = New DBManagerCustomers(ConnString)
        Dim dbManagerGeneral As New General.DataAccess.DBManagerGeneral(Me.connectionString)
        ' Every later change (date truncation, bill-to, line units) is made on the object
        ' DeepClone returns, and that object is what the function returns.
        SaleOrder = SaleOrder.DeepClone()
        Dim Sentence As String
        Dim WeekOfYear As Integer = GetWeekOfYear(DayOfWeek.Sunday, SaleOrder.DueDate)
        Dim _IsMultiStoreOrder As Integer
        Try
            ' And does not short-circuit, so Lines(0) is read even when there are no store orders.
            ' An order with no lines throws here and lands in the Catch.
            If SaleOrder.StoreOrders.Count > 0 And SaleOrder.Lines(0).SaleOrderLineStores.Count > 0 Then
                _IsMultiStoreOrder = 1
            Else
                _IsMultiStoreOrder = 0
            End If
        Catch ex As Exception
            ' Nothing assigned to an Integer is 0, so any failure while checking the flag stores
            ' the order as not multi-store.
            _IsMultiStoreOrder = Nothing
        End Try
        ' Built from the incoming order before any statement runs, and saved only at the end,
        ' after all other writes.
        Dim ModificationReportItems As List(Of ModificationReportItem) = GetModificationReportItems(SaleOrder)

        ' Strips the time part, so both dates are stored at midnight. EstimatedDelivery and
        ' FulfillmentDate are later derived from this truncated DueDate.
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        SaleOrder.DeliveryDate = SaleOrder.DeliveryDate.Date
        Dim CustomerBillMode As Integer = dbManagerCustomers.GetCustomerMultiStoreBillingMode(SaleOrder.Customer.Id, Command)
        ' With a predefined bill-to customer, a missing bill-to throws before anything is written.
        ' Every other billing mode bills the ordering customer itself.
        If CustomerBillMode = MultiStoreBillingMode.BillToPredefinedCustomer Then
            Dim billToID = dbManagerCustomers.GetCustomerBillToId(SaleOrder.Customer.Id, Command)
            If billToID.HasValue Then
                SaleOrder.BillToId = billToID.Value
            Else
                Throw New Exception("Customer " & SaleOrder.Customer.Name.Trim & " has not defined a Bill To.")
            End If
        Else
            SaleOrder.BillToId = SaleOrder.Customer.Id
        End If

        'if line can be only created if approved active on sale settings
        'the order just can be updated if all lines in the order are not approved
        Dim generateLineOnApp As Boolean
        ' When this setting is on, an order with any approved line keeps its stored header; only
        ' the lines still unapproved are saved below.
        generateLineOnApp = CBool(dbManagerSettings.GetSalesSettings()("GenerateFarmLineOnSaleLineApproval"))
        Dim hasAnyLinesApproved As Boolean = False
        If generateLineOnApp Then
            hasAnyLinesApproved = Me.OrderHasAnyLinesApproved(SaleOrder.Id, Command)
        End If


        ' Equivalent to Not (generateLineOnApp And hasAnyLinesApproved).
        If Not generateLineOnApp Or (generateLineOnApp And Not hasAnyLinesApproved) Then
            Sentence = "UPDATE tblOrders SET "
            Sentence += _
                "CustomerId = " + DBManagerCommon.FormatSQLString(SaleOrder.Customer.Id) + ","
            Sentence += _
                "CarrierId = " + DBManagerCommon.FormatSQLString(SaleOrder.Carrier.Id) + ","
            Sentence += _
                "DueDate = " + DBManagerCommon.FormatSQLString(SaleOrder.DueDate) + ","
            ' Free-text fields go in as parameters, and a value of Nothing becomes DBNull so the
            ' column is set to NULL. The other columns are formatted inline.
            Dim orderParameters As New List(Of SqlParameter)
            orderParameters.Add(New SqlParameter("@PONumber", If(CObj(SaleOrder.PONumber), DBNull.Value)))
            orderParameters.Add(New SqlParameter("@Comments", If(CObj(SaleOrder.Comments), DBNull.Value)))
            orderParameters.Add(New SqlParameter("@FinalCustomerPONumber", If(CObj(SaleOrder.FinalCustomerPONumber), DBNull.Value)))
            orderParameters.Add(New SqlParameter("@CustomerCode", If(CObj(SaleOrder.CustomerCode), DBNull.Value)))
            Sentence += _
                "PONumber = @PONumber,"
            Sentence += _
                "CutoffTime = " + DBManagerCommon.FormatSQLString(SaleOrder.CutoffTime) + ","
            Sentence += _
               "Comments = @Comments,"
            Sentence += _
                "SaleTypeId = " + DBManagerCommon.FormatSQLString(SaleOrder.SaleTypeId) + ","
            ' CType of True to Integer gives -1 in VB, so Math.Abs turns it into 1. False stays 0.
            ' The same pattern is used for StoreAssigned and StoreAllocationEnabled.
            Sentence &= "Released = " & Math.Abs(CType(SaleOrder.Released, Integer)).ToString & ","
            Sentence &= "AllowLastTimeChanges = 0, "
            Sentence += _
                "IsMultiStoreOrder = " + DBManagerCommon.FormatSQLString(_IsMultiStoreOrder) + ","
            Sentence &= "StoreAssigned = " & Math.Abs(CType(SaleOrder.Allocated, Integer)).ToString & ","
            Sentence &= "ShippingMode = " & CInt(SaleOrder.ShippingMode).ToString & ","
            Sentence &= "InvoicingMode = " & CInt(SaleOrder.InvoicingMode).ToString & ","
            Sentence &= "SalesProgram = " & CInt(SaleOrder.SalesProgram).ToString & ","
            Sentence &= "LabelPrintingMode = " & CInt(SaleOrder.LabelPrintingMode).ToString & ","
            ' -1 means no final customer and is written as NULL.
            Sentence += _
                "FinalCustomerId = " + IIf(SaleOrder.FinalCustomerId <> -1, DBManagerCommon.FormatSQLString(SaleOrder.FinalCustomerId), "NULL") + ","
            Sentence += "DeliveryDate = " + DBManagerCommon.FormatSQLString(SaleOrder.DeliveryDate) + ","
            Sentence += _
                "FinalCustomerPONumber = @FinalCustomerPONumber,"
            Sentence &= "StoreAllocationEnabled = " & Math.Abs(CType(SaleOrder.StoreAllocationEnabled, Integer)).ToString & ","
            ' Adds the customer's transit days for the due weekday. For example, a Monday due date
            ' with a transit time of 2 gives a Wednesday estimate.
            Sentence += "EstimatedDelivery = " + DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, Command))) + ","
            Sentence += "SaleOrderRelationshipMode = " + DBManagerCommon.FormatSQLString(SaleOrder.SaleOrderRelationShipMode) + ","
            If SaleOrder.FulFillmentDate.HasValue Then
                ' Formats the date to the day and appends 00:00, dropping any time of day before
                ' it is written.
                SaleOrder.FulFillmentDate = SaleOrder.FulFillmentDate.Value.ToString("yyyy-MM-dd") & " 00:00"
                Sentence += "FulfillmentDate = " + DBManagerCommon.FormatSQLString(SaleOrder.FulFillmentDate.Value) + ","
            Else
                ' Without an explicit date, fulfillment is DueDate minus the production setting.
                ' For example, a due date of the 10th with 3 days before gives the 7th.
                Dim DaysBefore As Integer = dbManagerSettings.GetProductionSettings()("DaysBeforeFulfillmentDate")
                Sentence += "FulfillmentDate = " + DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(DaysBefore * -1)) + ","
            End If
            ' -1 means no standing-order weekday and is written as NULL.
            Sentence += "StandingOrderDayOfWeek = " + IIf(SaleOrder.StandingOrderDayOfWeek <> -1, SaleOrder.StandingOrderDayOfWeek.ToString(), "NULL") + ","
            ' A missing or negative account id clears the column.
            If SaleOrder.CustomerVendorAccountNumberId IsNot Nothing AndAlso SaleOrder.CustomerVendorAccountNumberId >= 0 Then
                Sentence &= "CustomerVendorAccountId = " & SaleOrder.CustomerVendorAccountNumberId.ToString() & ", "
            Else
                Sentence &= "CustomerVendorAccountId = NULL, "
            End If
            Dim _CustomerSubGroupId As Integer?
            Dim _CustomerGroupId As Integer?
            ' The subgroup is looked up only for a real final customer that has a group; in every
            ' other case the column is set to NULL.
            If SaleOrder.FinalCustomerId <> -1 Then
                _CustomerGroupId = dbManagerCustomers.GetCustomerGroupId(SaleOrder.FinalCustomerId, Command)
                If _CustomerGroupId.HasValue Then
                    _CustomerSubGroupId = dbManagerCustomers.GetCustomerSubGroup(_CustomerGroupId.Value, SaleOrder.FinalCustomerId)
                End If
            End If
            If _CustomerSubGroupId.HasValue Then
                Sentence &= "CustomerSubGroupId = " & _CustomerSubGroupId.Value.ToString() & ","
            Else
                Sentence &= "CustomerSubGroupId = NULL,"
            End If

            If SaleOrder.NumberOfinvoices IsNot Nothing Then
                Sentence += "NumberOfinvoices = " + DBManagerCommon.FormatSQLString(SaleOrder.NumberOfinvoices) + ","
            Else
                Sentence &= "NumberOfinvoices = NULL, "
            End If

            If SaleOrder.SaleStandingOrderId IsNot Nothing Then
                Sentence += "SaleStandingOrderId = " + DBManagerCommon.FormatSQLString(SaleOrder.SaleStandingOrderId) + ","
            Else
                Sentence &= "SaleStandingOrderId = NULL,"
            End If

            Sentence += "BillToId = " + DBManagerCommon.FormatSQLString(SaleOrder.BillToId) + ","
            ' The last assignment has no trailing comma because the WHERE clause follows.
            Sentence += "CustomerCode = @CustomerCode"

            Sentence &= " WHERE OrderId = " & SaleOrder.Id.ToString()

            Command.CommandText = Sentence
            ' The parameters are attached only for this statement.
            For Each orderParameter As SqlParameter In orderParameters
                Command.Parameters.Add(orderParameter)
            Next
            Try
                Command.ExecuteNonQuery()
            Finally
                ' Removed in Finally so that the shared command does not carry these names into
                ' later statements, even when the update fails.
                For Each orderParameter As SqlParameter In orderParameters
                    Command.Parameters.Remove(orderParameter)
                Next
            End Try
        End If
        ' Customer-level unit defaults are read once and reused for every line.
        Dim _InvoicingUnitOfMeasure As String = dbManagerCustomers.GetInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        Dim _ComboInvoicingUnitOfMeasure As String = dbManagerCustomers.GetComboInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        Dim _IsEDITradingPartner As Boolean

        Dim isValid As Boolean
        _IsEDITradingPartner = dbManagerCustomers.IsCustomerEDITradingPartner(SaleOrder.Customer.Id, Command)

        Dim _AdjustmentsRelationIDs As String = ""
        For i As Integer = 0 To SaleOrder.Lines.Count - 1
            Dim lineAproved As String = ""
            ' New lines (Id -1) are never checked for approval. An empty result means the line is
            ' not approved.
            If Not SaleOrder.Lines(i).Id = -1 And generateLineOnApp Then
                lineAproved = Me.IsSaleOrderLineApproved(SaleOrder.Lines(i).Id, Command)
            End If
            ' Approved lines are skipped entirely, so they are not saved and their adjustments are
            ' not deleted below.
            If Not generateLineOnApp Or (generateLineOnApp And lineAproved = "") Then
                Dim SaleOrderLine As SaleOrderLine = SaleOrder.Lines(i)
                SaleOrderLine.CreatedBy = SaleOrder.CreatedBy
                ' A missing unit is filled in this order: combo products take the combo unit
                ' first, then the customer's invoicing unit, then BU or SM by pack unit. Any other
                ' pack unit leaves it Nothing.
                If SaleOrderLine.CustomerUnitOfMeasure Is Nothing Then
                    If SaleOrderLine.Product.IsCombo Then
                        If _ComboInvoicingUnitOfMeasure IsNot Nothing Then
                            SaleOrderLine.CustomerUnitOfMeasure = _ComboInvoicingUnitOfMeasure
                        Else
                            If _InvoicingUnitOfMeasure Is Nothing Then
                                If SaleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                                    SaleOrderLine.CustomerUnitOfMeasure = "BU"
                                ElseIf SaleOrderLine.PackUnit = EnumPackUnits.StemPack Then
                                    SaleOrderLine.CustomerUnitOfMeasure = "SM"
                                End If
                            Else
                                SaleOrderLine.CustomerUnitOfMeasure = _InvoicingUnitOfMeasure
                            End If
                        End If
                    Else
                        If _InvoicingUnitOfMeasure Is Nothing Then
                            If SaleOrderLine.PackUnit = EnumPackUnits.Bunches Then
                                SaleOrderLine.CustomerUnitOfMeasure = "BU"
                            ElseIf SaleOrderLine.PackUnit = EnumPackUnits.StemPack Then
                                SaleOrderLine.CustomerUnitOfMeasure = "SM"
                            End If
                        Else
                            SaleOrderLine.CustomerUnitOfMeasure = _InvoicingUnitOfMeasure
                        End If
                    End If
                End If
                ' For EDI trading partners, a unit that is not EDI-enabled throws in the middle of
                ' the loop, after earlier lines have already been saved on the same command.
                If _IsEDITradingPartner Then
                    isValid = dbManagerGeneral.IsUnitOfMeasureEDIEnable(SaleOrderLine.CustomerUnitOfMeasure, Command)
                    If Not isValid Then
                        Throw New Exception("Customer unit of measure '" & SaleOrderLine.CustomerUnitOfMeasure & "' is not valid for EDI standard.")
                    End If
                End If
                ' The returned line replaces the list entry, so an Id assigned by an insert is the
                ' one added to the adjustment list.
                SaleOrderLine = SaveSaleOrderLine_(SaleOrder.Id, SaleOrderLine, Command)
                SaleOrder.Lines(i) = SaleOrderLine
                _AdjustmentsRelationIDs = _AdjustmentsRelationIDs & SaleOrderLine.Id.ToString() & ","
            End If
        Next

        ' Drops the trailing comma, for example "12,15," becomes "12,15".
        _AdjustmentsRelationIDs = _AdjustmentsRelationIDs.TrimEnd(",")
        ' Skipped when no line was saved, since an empty IN () list would not be valid SQL.
        If _AdjustmentsRelationIDs <> "" Then
            Sentence = " DELETE FROM tblOrderLinesAdjustments WHERE OrderLineId IN (" & _AdjustmentsRelationIDs & ")"
            Command.CommandText = Sentence
            Command.ExecuteNonQuery()
        End If

        ' Order-level adjustments are always cleared first, so that SaveOrderAdjustments rewrites
        ' them instead of adding duplicates.
        Sentence = " DELETE FROM tblOrdersAdjustments WHERE OrderId = " & SaleOrder.Id.ToString
        Command.CommandText = Sentence
        Command.ExecuteNonQuery()

        SaleOrder = SaveOrderAdjustments(SaleOrder, Command)

        ' Runs after the old line adjustments were deleted above, so the saved lines get fresh
        ' adjustment rows.
        SaleOrder = FillOrderLinesAdjustments(SaleOrder, Command)

        SaleOrder.StoreOrders = SaveStoreOrders(SaleOrder, Command)
        ' Saves the items captured before the header and lines were changed.
        SaveModificationReportItems(ModificationReportItems, Command)

        Return SaleOrder

    End Function

    ''' <summary>
    ''' An Id of -1 marks a line not yet in the database, which is inserted; any other Id is
    ''' updated. The line passed in is cloned first, and the insert or update result is returned.
    ''' </summary>
    Private Function SaveSaleOrderLine_(ByVal SaleOrderId As Integer, ByVal SaleOrderLine As SaleOrderLine, ByVal Command As SqlCommand) As SaleOrderLine

        SaleOrderLine = SaleOrderLine.DeepClone()
        If SaleOrderLine.Id = -1 Then
            SaleOrderLine = InsertSaleOrderLine(SaleOrderId, SaleOrderLine, Command)
        Else
            SaleOrderLine = UpdateSaleOrderLine(SaleOrderId, SaleOrderLine, Command)
        End If

        Return SaleOrderLine

    End Function

End Class

#End Region
