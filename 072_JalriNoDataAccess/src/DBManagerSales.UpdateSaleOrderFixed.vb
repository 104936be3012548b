' Saves an edited sale order through a caller-supplied SqlCommand and returns the updated order.
' The order is deep-cloned and validated, and the tblOrders header row is rewritten. Each line is
' then saved. Line and order adjustments are deleted and saved again, followed by store orders and
' the modification report items. When the sales setting GenerateFarmLineOnSaleLineApproval is on,
' the header is left alone once any line is approved, and each approved line is skipped. Every
' statement shares the one Command, so the header parameters are added only for the header update
' and removed right after it.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Tools
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports GalviNor.Core
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.BusinessEntities
Imports GalviNor.Multitenant.Shared
Imports GalviNorAzure.CrossCutting.Application.Settings.Contracts
Imports GalviNorAzure.CrossCutting.Domain
Imports System.Data.SqlTypes

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Public methods"
    ''' <summary>
    ''' Command must be ready to execute, because every read and write below goes through it.
    ''' CompanyType is only passed on to the modification report. Changes are made to the object
    ''' returned by DeepClone, and that object is what gets returned, so callers must use the return
    ''' value.
    ''' </summary>
    Public Function UpdateSaleOrderFixed(ByVal SaleOrder As SaleOrder, ByVal Command As SqlCommand, ByVal CompanyType As Integer) As SaleOrder

        Dim mngrSettings As New DBManagerSettings(Me.ConnString)
        Dim mngrCustomers As New DBManagerCustomers(Me.ConnString)

        Dim mngrGenerals As New JalriNo.General.DataAccess.DBManagerGeneral(connectionString)

        SaleOrder = SaleOrder.DeepClone()
        ' Validation runs before any statement in this method executes, so a failure here writes
        ' nothing.
        ApplySaveSaleOrderValidations(SaleOrder.Id)

        Dim strSQL As String
        Dim intStore As Integer

        'BB-3060 Edi Customer cannot change UnitOfMeasure 
        Dim IsEDICustomer As Boolean = False
        Dim IsUnitOfMeasureEDIEnable As Boolean = False
        Dim bCreateFarmLineOnSaleAppoval As Boolean = False
        Dim bHasAnyLineApproved As Boolean = False
        Dim sCustomerUnitOfMeasureLabelClassic As String
        Dim sCustomerUnitOfMeasureCombo As String
        Dim resultOrderLinesId As String = ""
        Dim DaysBeforeFulfillmentDate As Integer

        '1-Define if Store then store this value on memory variable
        Try
            ' Marks a multi-store order only when store orders exist and the first line has store
            ' rows. Any exception, such as empty Lines making index 0 invalid, falls back to 0.
            If SaleOrder.StoreOrders.Count > 0 AndAlso SaleOrder.Lines(0).SaleOrderLineStores.Count > 0 Then
                intStore = 1
            Else
                intStore = 0
            End If
        Catch ex As Exception
            intStore = 0
        End Try

        ' Modification items are gathered before any update runs and are saved only after all
        ' other writes.
        Dim listOrderMods = GetFixedOrderModificationReportItems(SaleOrder, CompanyType)

        ' Fix Time Zone
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        ' DueDate is truncated before it is used for EstimatedDelivery and the default
        ' FulfillmentDate below.
        SaleOrder.DeliveryDate = SaleOrder.DeliveryDate.Date

        ' With BillToPredefinedCustomer, the order must bill the customer's predefined bill-to,
        ' and a missing one throws before any write. Every other mode bills the customer itself.
        Dim iCustomerMultiStoreBillingMode As Integer = mngrCustomers.GetCustomerMultiStoreBillingMode(SaleOrder.Customer.Id, Command)
        If iCustomerMultiStoreBillingMode = MultiStoreBillingMode.BillToPredefinedCustomer Then
            Dim _billToId As Integer? = mngrCustomers.GetCustomerBillToId(SaleOrder.Customer.Id, Command)
            If _billToId.HasValue Then
                SaleOrder.BillToId = _billToId.Value
            Else
                Throw New Exception("Customer " & SaleOrder.Customer.Name.Trim & " has not defined a Bill To.")
            End If
        Else
            SaleOrder.BillToId = SaleOrder.Customer.Id
        End If

        bCreateFarmLineOnSaleAppoval = CBool(mngrSettings.GetSalesSettings()("GenerateFarmLineOnSaleLineApproval"))
        If bCreateFarmLineOnSaleAppoval Then
            bHasAnyLineApproved = OrderHasAnyLinesApproved(SaleOrder.Id, Command)
        End If

        ' The header is rewritten when the setting is off, or when no line of the order has been
        ' approved yet. Once a line is approved, the header is kept as stored, but the lines below
        ' are still processed.
        If bCreateFarmLineOnSaleAppoval = False OrElse (bCreateFarmLineOnSaleAppoval AndAlso bHasAnyLineApproved = False) Then
            strSQL = "UPDATE tblOrders SET "
            strSQL += "CustomerId = " & DBManagerCommon.FormatSQLString(SaleOrder.Customer.Id) & ","
            strSQL += "CarrierId = " & DBManagerCommon.FormatSQLString(SaleOrder.Carrier.Id) & ","
            strSQL += "DueDate = " & DBManagerCommon.FormatSQLString(SaleOrder.DueDate) & ","
            strSQL += "PONumber = @PONumber,"
            strSQL += "CutoffTime = " & DBManagerCommon.FormatSQLString(SaleOrder.CutoffTime) & ","
            strSQL += "Comments = @Comments,"
            strSQL += "SaleTypeId = " & DBManagerCommon.FormatSQLString(SaleOrder.SaleTypeId) & ","
            ' In VB, CInt(True) is -1 and CInt(False) is 0, so Math.Abs turns a Boolean into 1 or
            ' 0 for the bit column. The same pattern is used for the other flags.
            strSQL += "Released = " & Math.Abs(CInt(SaleOrder.Released)) & ","
            strSQL += "AllowLastTimeChanges = 0, "
            strSQL += "IsMultiStoreOrder = " & DBManagerCommon.FormatSQLString(intStore) & ","
            strSQL += "StoreAssigned = " & Math.Abs(CInt(SaleOrder.Allocated)) & ","
            strSQL += "ShippingMode = " & CInt(SaleOrder.ShippingMode).ToString & ","
            strSQL += "InvoicingMode = " & CInt(SaleOrder.InvoicingMode).ToString & ","
            strSQL += "SalesProgram = " & CInt(SaleOrder.SalesProgram).ToString & ","
            strSQL += "LabelPrintingMode = " & CInt(SaleOrder.LabelPrintingMode).ToString & ","
            ' -1 means no final customer and is written as NULL. IIf evaluates both branches, so
            ' FormatSQLString is called even for -1.
            strSQL += "FinalCustomerId = " & IIf(SaleOrder.FinalCustomerId <> -1, DBManagerCommon.FormatSQLString(SaleOrder.FinalCustomerId), "NULL") & ","
            strSQL += "DeliveryDate = " & DBManagerCommon.FormatSQLString(SaleOrder.DeliveryDate) & ","
            strSQL += "FinalCustomerPONumber = @FinalCustomerPONumber,"
            strSQL += "StoreAllocationEnabled = " & Math.Abs(CInt(SaleOrder.StoreAllocationEnabled)) & ","
            ' EstimatedDelivery is DueDate plus the customer's transit days for that weekday. For
            ' example, a Monday due date with 2 transit days gives Wednesday.
            strSQL += "EstimatedDelivery = " & DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, Command))) & ","
            strSQL += "SaleOrderRelationshipMode = " & DBManagerCommon.FormatSQLString(SaleOrder.SaleOrderRelationShipMode) & ","
            If SaleOrder.FulFillmentDate.HasValue Then
                ' Formatting to yyyy-MM-dd and appending 00:00 drops the time part. The clone
                ' keeps the truncated value.
                SaleOrder.FulFillmentDate = CDate(SaleOrder.FulFillmentDate.Value.ToString("yyyy-MM-dd") + " 00:00")
                strSQL += "FulfillmentDate = " & DBManagerCommon.FormatSQLString(SaleOrder.FulFillmentDate.Value) & ","
            Else
                ' The production setting is only read when no fulfillment date is given. For
                ' example, DueDate 10th with DaysBeforeFulfillmentDate 3 stores the 7th, while the
                ' clone's FulFillmentDate stays empty.
                DaysBeforeFulfillmentDate = CInt(mngrSettings.GetProductionSettings()("DaysBeforeFulfillmentDate"))
                strSQL += "FulfillmentDate = " & DBManagerCommon.FormatSQLString(SaleOrder.DueDate.AddDays(DaysBeforeFulfillmentDate * -1)) & ","
            End If
            ' -1 is the "no day" marker and becomes NULL.
            strSQL += "StandingOrderDayOfWeek = " & IIf(SaleOrder.StandingOrderDayOfWeek <> -1, SaleOrder.StandingOrderDayOfWeek.ToString, "NULL") & ","

            ' A missing or negative account id is stored as NULL.
            If SaleOrder.CustomerVendorAccountNumberId.HasValue AndAlso SaleOrder.CustomerVendorAccountNumberId >= 0 Then
                strSQL += "CustomerVendorAccountId = " & SaleOrder.CustomerVendorAccountNumberId.ToString & ", "
            Else
                strSQL += "CustomerVendorAccountId = NULL, "
            End If
            Dim customerSubGroupId As Nullable(Of Integer) = Nothing
            ' The subgroup comes only from the final customer's group. Without a final customer or
            ' a group, CustomerSubGroupId is NULL.
            If SaleOrder.FinalCustomerId <> -1 Then
                Dim groupId = mngrCustomers.GetCustomerGroupId(SaleOrder.FinalCustomerId, Command)
                If groupId.HasValue Then
                    customerSubGroupId = mngrCustomers.GetCustomerSubGroup(groupId.Value, SaleOrder.FinalCustomerId)
                End If
            End If
            If customerSubGroupId.HasValue Then
                strSQL += "CustomerSubGroupId = " & customerSubGroupId.Value.ToString & ","
            Else
                strSQL += "CustomerSubGroupId = NULL,"
            End If
            If SaleOrder.NumberOfinvoices.HasValue Then
                strSQL += "NumberOfinvoices = " & DBManagerCommon.FormatSQLString(SaleOrder.NumberOfinvoices) & ","
            Else
                strSQL += "NumberOfinvoices = NULL, "
            End If

            If SaleOrder.SaleStandingOrderId.HasValue Then
                strSQL += "SaleStandingOrderId = " & DBManagerCommon.FormatSQLString(SaleOrder.SaleStandingOrderId) & ","
            Else
                strSQL += "SaleStandingOrderId = NULL,"
            End If

            strSQL += "BillToId = " & DBManagerCommon.FormatSQLString(SaleOrder.BillToId) & ","
            strSQL += "CustomerCode = @CustomerCode,"
            strSQL += "Tags = @Tags,"

            If SaleOrder.PrebookType.HasValue Then
                strSQL += "PrebookType = " & SaleOrder.PrebookType.Value.ToString & ","
            Else
                strSQL += "PrebookType = NULL,"
            End If

            ' A missing Facility and Id -1 both store NULL.
            If SaleOrder.Facility IsNot Nothing AndAlso SaleOrder.Facility.Id <> -1 Then
                strSQL += "FacilityId = " & SaleOrder.Facility.Id.ToString & ","
            Else
                strSQL += "FacilityId = NULL,"
            End If

            strSQL += "IsRealOrder = " & Math.Abs(CInt(SaleOrder.IsRealOrder)) & ","
            strSQL += "IsMaster = " & Math.Abs(CInt(SaleOrder.IsMaster)) & ","
            If SaleOrder.WeekDay.HasValue Then
                strSQL += "WeekDay = " & SaleOrder.WeekDay.Value.ToString & ","
            Else
                strSQL += "WeekDay = NULL,"
            End If
            If SaleOrder.Ocurrency.HasValue Then
                strSQL += "Ocurrency = " & SaleOrder.Ocurrency.Value.ToString & ","
            Else
                strSQL += "Ocurrency = NULL,"
            End If
            If SaleOrder.StartDate.HasValue Then
                strSQL += "StartDate = " & DBManagerCommon.FormatSQLString(SaleOrder.StartDate) & ","
            Else
                strSQL += "StartDate = NULL,"
            End If
            If SaleOrder.EndDate.HasValue Then
                strSQL += "EndDate = " & DBManagerCommon.FormatSQLString(SaleOrder.EndDate) & ","
            Else
                strSQL += "EndDate = NULL,"
            End If
            If SaleOrder.ShippingDay.HasValue Then
                strSQL += "ShippingDay = " & SaleOrder.ShippingDay.Value.ToString & ","
            Else
                strSQL += "ShippingDay = NULL,"
            End If
            If SaleOrder.IsAutoRenewal.HasValue Then
                strSQL += "IsAutoRenewal  = " + Math.Abs(CInt(SaleOrder.IsAutoRenewal.Value)).ToString() + ", "
            Else
                strSQL += "IsAutoRenewal = NULL, "
            End If
            'BB-1279 - ThirdPartyService field added on sales order level to let user mark order as I sold this and it will be fulfilled by other florist.
            strSQL += "ThirdPartyService = " + Math.Abs(CInt(SaleOrder.ThirdPartyService)).ToString()

            ' ThirdPartyService is the last SET item, so it has no trailing comma before WHERE.
            strSQL += " WHERE OrderId = " & SaleOrder.Id.ToString

            Command.CommandText = strSQL

            ' Free-text fields go in as parameters instead of being concatenated.
            ' GetParameterValue maps Nothing to DBNull.
            Dim headerParameters As SqlParameter() = {
                New SqlParameter("@PONumber", GetParameterValue(SaleOrder.PONumber)),
                New SqlParameter("@Comments", GetParameterValue(SaleOrder.Comments)),
                New SqlParameter("@FinalCustomerPONumber", GetParameterValue(SaleOrder.FinalCustomerPONumber)),
                New SqlParameter("@CustomerCode", GetParameterValue(SaleOrder.CustomerCode)),
                New SqlParameter("@Tags", GetParameterValue(SaleOrder.Tags))
            }
            Command.Parameters.AddRange(headerParameters)
            Try
                Command.ExecuteNonQuery()
            Finally
                ' Removal runs in Finally so that, even after a failed execute, the shared Command
                ' does not carry these parameters into the later statements that reuse it.
                For Each headerParameter As SqlParameter In headerParameters
                    Command.Parameters.Remove(headerParameter)
                Next
            End Try
        End If

        ' The customer's unit-of-measure defaults and EDI status are read once per order, not once
        ' per line.
        sCustomerUnitOfMeasureLabelClassic = mngrCustomers.GetInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        sCustomerUnitOfMeasureCombo = mngrCustomers.GetComboInvoicingUnitOfMeasure(SaleOrder.Customer.Id, Command)
        IsEDICustomer = mngrCustomers.IsCustomerEDITradingPartner(SaleOrder.Customer.Id, Command)
        Dim i As Integer
        For i = 0 To SaleOrder.Lines.Count - 1
            Dim saleOrderLineIdApproved As String = ""
            ' The timestamp is set on every line, including approved lines that are not saved.
            SaleOrder.Lines(i).LastDateModified = Date.UtcNow
            If SaleOrder.Lines(i).Id <> -1 Then
                If bCreateFarmLineOnSaleAppoval Then
                    ' An empty string means the line is not approved. New lines (Id -1) are never
                    ' checked, so they are always saved.
                    saleOrderLineIdApproved = IsSaleOrderLineApproved(SaleOrder.Lines(i).Id, Command)
                End If
            End If

            ' Allow update the line only if the line is not approved
            If bCreateFarmLineOnSaleAppoval = False OrElse (bCreateFarmLineOnSaleAppoval AndAlso saleOrderLineIdApproved = "") Then
                Dim line As SaleOrderLine = SaleOrder.Lines(i)
                line.CreatedBy = SaleOrder.CreatedBy
                ' Only a missing CustomerUnitOfMeasure is filled in. Combo products take the combo
                ' unit when the customer has one; otherwise, like other products, they take the
                ' classic invoicing unit. Without either, Bunches gives "BU", Stems gives "SM",
                ' and any other pack unit leaves it Nothing.
                If line.CustomerUnitOfMeasure Is Nothing Then
                    If line.Product.IsCombo Then
                        If sCustomerUnitOfMeasureCombo IsNot Nothing Then
                            line.CustomerUnitOfMeasure = sCustomerUnitOfMeasureCombo
                        Else
                            If sCustomerUnitOfMeasureLabelClassic Is Nothing Then
                                If line.PackUnit = EnumPackUnits.Bunches Then
                                    line.CustomerUnitOfMeasure = "BU"
                                ElseIf line.PackUnit = EnumPackUnits.Stems Then
                                    line.CustomerUnitOfMeasure = "SM"
                                End If
                            Else
                                line.CustomerUnitOfMeasure = sCustomerUnitOfMeasureLabelClassic
                            End If
                        End If
                    Else
                        If sCustomerUnitOfMeasureLabelClassic Is Nothing Then
                            If line.PackUnit = EnumPackUnits.Bunches Then
                                line.CustomerUnitOfMeasure = "BU"
                            ElseIf line.PackUnit = EnumPackUnits.Stems Then
                                line.CustomerUnitOfMeasure = "SM"
                            End If
                        Else
                            line.CustomerUnitOfMeasure = sCustomerUnitOfMeasureLabelClassic
                        End If
                    End If
                End If
                ' Each saved line's unit must be EDI-enabled for EDI customers. A failure throws
                ' mid-loop, after earlier lines have already been written through Command.
                If IsEDICustomer Then
                    IsUnitOfMeasureEDIEnable = mngrGenerals.IsUnitOfMeasureEDIEnable(line.CustomerUnitOfMeasure, Command)
                    If IsUnitOfMeasureEDIEnable = False Then
                        Throw New Exception("Customer unit of measure '" & line.CustomerUnitOfMeasure & "' is not valid for EDI standard.")
                    End If
                End If
                ' The saved line replaces the list entry, so an inserted line's new Id is what
                ' gets collected for the adjustment delete.
                line = SaveSaleOrderLine(SaleOrder.Id, line, Command)
                SaleOrder.Lines(i) = line
                resultOrderLinesId &= line.Id.ToString & ","
            End If
        Next i
        ' For example, "12,15," becomes "12,15". The string is empty when every line was skipped,
        ' and then the DELETE is not run, which avoids an empty IN list.
        resultOrderLinesId = resultOrderLinesId.TrimEnd(","c)
        If resultOrderLinesId <> "" Then
            ' Adjustments are cleared only for the lines saved above. Approved lines keep theirs,
            ' and FillOrderLinesAdjustments runs later.
            strSQL = " DELETE FROM tblOrderLinesAdjustments WHERE OrderLineId IN (" & resultOrderLinesId & ")"
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
        End If


        ' Order-level adjustments are always deleted and then rewritten from the order, even when
        ' the header update was skipped.
        strSQL = " DELETE FROM tblOrdersAdjustments WHERE OrderId = " & SaleOrder.Id.ToString
        Command.CommandText = strSQL
        Command.ExecuteNonQuery()
        SaleOrder = SaveOrderAdjustments(SaleOrder, Command)

        'BB-5851
        SaleOrder = FillOrderLinesAdjustments(SaleOrder, Command)

        ' The saved store orders replace the collection on the returned order.
        SaleOrder.StoreOrders = SaveStoreOrders(SaleOrder, Command)

        ' The items collected before the updates are written last, through the same Command.
        SaveModificationReportItems(listOrderMods, Command)

        Return SaleOrder

    End Function

    ''' <summary>
    ''' Maps Nothing to DBNull.Value, because ADO.NET sends SQL NULL for a parameter only when its
    ''' value is DBNull.Value. Any other value is passed through unchanged.
    ''' </summary>
    Private Shared Function GetParameterValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

#End Region

End Class
