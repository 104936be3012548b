Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.DataAccess.Datasets.dtsAccountsPayable
Imports JalriNo.DataAccess

Partial Public Class DBManagerAccounting
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Create"

    ''' <summary>
    ''' Everything here runs on one connection and one transaction: the header insert or update and
    ''' then every line. When Id is -1, a new payable is written; any other Id updates the row that
    ''' matches the PO. The header and its lines are committed together or rolled back together.
    ''' </summary>
    Public Function SaveAccountPayableFreight(ByVal AccountPayable As AccountPayable) As AccountPayable

        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim AccountPayableLine As New AccountPayableLines

        Connection.Open()
        Dim Transaction As SqlTransaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction

        Try
            If AccountPayable.Id = -1 Then
                ' The local reference is swapped for the object DeepClone returns before the new
                ' id is set. So the id, and any later reset, land on that returned object, and it
                ' is what the method returns.
                AccountPayable = DirectCast(AccountPayable.DeepClone, AccountPayable)
                ' The next id is taken before the duplicate check, so an id is drawn even when the
                ' check below then throws.
                AccountPayable.Id = CInt(GetNextID("tblAccountsPayables", "AccountPayableId"))
                ' A POId and POType pair may hold only one payable. If the count is not zero, the
                ' insert is refused with an exception that carries the formatted POId.
                Command.CommandText = " SELECT COUNT(*) from tblAccountsPayables WHERE POId = " + FormatSQLString(AccountPayable.POId) + " AND POType = " + FormatSQLString(AccountPayable.POType)
                If Command.ExecuteScalar() = 0 Then
                    ' DateCreated comes from the server's GETDATE() rather than from the object.
                    ' ModifiedBy and DateModified are left out of the insert.
                    Command.CommandText = " INSERT INTO tblAccountsPayables (  AccountPayableId,  POType,  POId,  VendorId,  Reference,  DueDate,  InvoiceDate,  DateReceived,  DateClosed,  BoxesReceived,  AmountToPay,  Comments,  CreatedBy,  DateCreated,  Invoice" +
                    ",  BusinessType" +
                    "  ) VALUES ( " + FormatSQLString(AccountPayable.Id) + "," + FormatSQLString(AccountPayable.POType) + "," + FormatSQLString(AccountPayable.POId) + "," + FormatSQLString(AccountPayable.VendorId) + "," + FormatSQLString(AccountPayable.Reference) + "," + FormatSQLString(AccountPayable.DueDate) + "," + FormatSQLString(AccountPayable.InvoiceDate) + "," + FormatSQLString(AccountPayable.DateReceived) + "," + FormatSQLString(AccountPayable.DateClosed) + "," + FormatSQLString(AccountPayable.BoxesReceived) + "," + FormatSQLString(AccountPayable.AmountToPay) + "," + FormatSQLString(AccountPayable.Comments) + "," + FormatSQLString(AccountPayable.CreatedBy) + "," + " GETDATE()," + FormatSQLString(AccountPayable.Invoice) +
                    "," + FormatSQLString(AccountPayable.BusinessType) +
                    " ) "
                    Command.ExecuteNonQuery()
                Else
                    ' Throwing here goes through the Catch below, which rolls back and resets the
                    ' Id to -1.
                    Throw New Exception("Error: There is a Account Payable related to this PO." + FormatSQLString(AccountPayable.POId))
                End If
            Else
                ' The update finds its row by POId and POType, not by AccountPayable.Id. POType,
                ' POId, CreatedBy, DateCreated and DateClosed are never changed here. DateModified
                ' is stamped by the server.
                Command.CommandText = " UPDATE tblAccountsPayables SET  " + _
                " VendorId = " + FormatSQLString(AccountPayable.VendorId) + "," + _
                " Reference = " + FormatSQLString(AccountPayable.Reference) + "," + _
                " DueDate = " + FormatSQLString(AccountPayable.DueDate) + "," + _
                " InvoiceDate = " + FormatSQLString(AccountPayable.InvoiceDate) + "," + _
                " DateReceived = " + FormatSQLString(AccountPayable.DateReceived) + "," + _
                " BoxesReceived = " + FormatSQLString(AccountPayable.BoxesReceived) + "," + _
                " AmountToPay = " + FormatSQLString(AccountPayable.AmountToPay) + "," + _
                " Comments = " + FormatSQLString(AccountPayable.Comments) + "," + _
                " ModifiedBy = " + FormatSQLString(AccountPayable.ModifiedBy) + "," + _
                " DateModified = " + "GETDATE() " + "," + _
                " Invoice = " + FormatSQLString(AccountPayable.Invoice) + "," + _
                " BusinessType = " + FormatSQLString(AccountPayable.BusinessType) + _
                 " WHERE POId = " + FormatSQLString(AccountPayable.POId) + _
                 " AND POType = " + FormatSQLString(AccountPayable.POType)
                Command.ExecuteNonQuery()
            End If

            ' Each line takes the header's Id before it is saved. Lines share the header's command
            ' and transaction, so a failing line also undoes the header write.
            For Each AccountPayableLine In AccountPayable.Lines
                AccountPayableLine.AccountPayableId = AccountPayable.Id
                Me.SaveAccountPayableLines(AccountPayableLine, Command)
            Next
            Transaction.Commit()
        Catch ex As Exception
            ' After the rollback, Id is set back to -1 on the object held here, so it no longer
            ' carries an id that was never committed.
            Transaction.Rollback()
            AccountPayable.Id = -1
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return AccountPayable
    End Function
#End Region

#Region "Read"

    ''' <summary>
    ''' Both halves of the UNION share one condition: invoiced, with boxes and amount above zero,
    ''' local invoicing, and a due date inside the range.
    ''' </summary>
    Public Function GetInvoicedSingleAndStoreOrdersDataTable(ByVal DueDateFrom As Date, ByVal DueDateTo As Date, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQLQuery As String
        Dim Condition As String

        ' PART I - CODITION
        Condition = " WHERE Invoice IS NOT NULL  "
        Condition = Condition & " AND TotalBoxes > 0 "
        Condition = Condition & " AND TotalAmount > 0 "
        Condition = Condition & " AND LocalInvoicing = 1 "
        ' The first character of the formatted date is skipped and the next ten are kept as the
        ' day, then a time is appended. The upper bound is 23:59:00, so a DueDate later in that
        ' last minute does not match.
        Condition = Condition & " AND DueDate >= '" & CStr(FormatSQLString(DueDateFrom)).Substring(1, 10) & " 00:00' "
        Condition = Condition & " AND DueDate <= '" & CStr(FormatSQLString(DueDateTo)).Substring(1, 10) & " 23:59' "


        ' PART II - QUERY
        SQLQuery = " SELECT Invoice, InvoiceId, OrderId, StoreOrderId, CustomerId, Customer, "
        ' The id is left-padded with zeros to 15 characters. 42 gives 13 zeros followed by "42".
        ' An id longer than 15 characters gives REPLICATE a negative count, which returns NULL in
        ' SQL Server, so the whole column is NULL.
        SQLQuery = SQLQuery & " REPLICATE('0',15 - (DATALENGTH(cast(ShipToId AS varchar)))) + cast(ShipToId AS varchar) AS ShipToId, ShipTo, Carrier, "
        SQLQuery = SQLQuery & " PONumber, DueDate, CarrierId, TotalBoxes, TotalAmount, Invoice, LocalProduction, "
        SQLQuery = SQLQuery & " LocalInvoicing, BillOfLading FROM qryOrdersToInvoice "
        SQLQuery = SQLQuery & Condition
        ' UNION drops duplicate rows. The store half's StoreId and Store values appear under the
        ' first half's column names, ShipToId and ShipTo.
        SQLQuery = SQLQuery & " UNION "
        SQLQuery = SQLQuery & " SELECT Invoice, InvoiceId, OrderId, StoreOrderId, CustomerId, Customer, "
        SQLQuery = SQLQuery & " REPLICATE('0',15 - (DATALENGTH(cast(StoreId AS varchar)))) + cast(StoreId AS varchar) AS StoreId, Store, Carrier, "
        SQLQuery = SQLQuery & " PONumber, DueDate, CarrierId, TotalBoxes, TotalAmount, Invoice, LocalProduction, "
        SQLQuery = SQLQuery & " LocalInvoicing, BillOfLading FROM qryStoreOrdersToInvoice "
        SQLQuery = SQLQuery & Condition
        ' Both sort pieces go through CheckedOrderByText before they are placed in the query text.
        SQLQuery = SQLQuery & " ORDER BY " & CheckedOrderByText(SortBy) & " " & CheckedOrderByText(SortMode)


        ' PART III - GET RETURN
        Return GetDataTable(SQLQuery)
    End Function

    ''' <summary>
    ''' This overload looks up a single invoice number instead of a date range. Unlike the date
    ''' version, ShipToId and StoreId come back without zero padding.
    ''' </summary>
    Public Function GetInvoicedSingleAndStoreOrdersDataTable(ByVal Invoice As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQLQuery As String
        Dim Condition As String

        ' PART I - CODITION
        Condition = " WHERE Invoice IS NOT NULL  "
        Condition = Condition & " AND TotalBoxes > 0 "
        Condition = Condition & " AND TotalAmount > 0 "
        Condition = Condition & " AND LocalInvoicing = 1 "
        Condition = Condition + (" AND Invoice = " + FormatSQLString(Invoice))


        ' PART II - QUERY
        SQLQuery = " SELECT Invoice, InvoiceId, OrderId, StoreOrderId, CustomerId, Customer, ShipToId, ShipTo, Carrier, "
        SQLQuery = SQLQuery & " PONumber, DueDate, CarrierId, TotalBoxes, TotalAmount, Invoice, LocalProduction, "
        SQLQuery = SQLQuery & " LocalInvoicing, BillOfLading FROM qryOrdersToInvoice "
        SQLQuery = SQLQuery & Condition
        SQLQuery = SQLQuery & " UNION "
        SQLQuery = SQLQuery & " SELECT Invoice, InvoiceId, OrderId, StoreOrderId, CustomerId, Customer, StoreId, Store, Carrier, "
        SQLQuery = SQLQuery & " PONumber, DueDate, CarrierId, TotalBoxes, TotalAmount, Invoice, LocalProduction, "
        SQLQuery = SQLQuery & " LocalInvoicing, BillOfLading FROM qryStoreOrdersToInvoice "
        SQLQuery = SQLQuery & Condition
        SQLQuery = SQLQuery & " ORDER BY " & CheckedOrderByText(SortBy) & " " & CheckedOrderByText(SortMode)


        ' PART III - GET RETURN
        Return GetDataTable(SQLQuery)
    End Function

    ''' <summary>
    ''' Whether StoreOrderId has a value picks the query. Without a value, lines come from
    ''' qrySalesLines by OrderId. With a value, only StoreOrderId filters and OrderId is ignored.
    ''' Only lines with boxes above zero are returned.
    ''' </summary>
    Public Function GetSingleAndStoreOrderLinesDataTable(ByVal OrderId As Integer, ByVal StoreOrderId As Integer?, _
                                                         ByVal CustomerStandardCode As String, ByVal CustomerCodeType As String) As DataTable
        Dim SQLQuery As String

        ' Doubling each single quote lets a code such as A'B sit inside the quoted literals below
        ' as A''B.
        CustomerStandardCode = Replace(CustomerStandardCode, "'", "''")
        CustomerCodeType = Replace(CustomerCodeType, "'", "''")

        If Not StoreOrderId.HasValue Then
            ' PART I - SINGLE ORDER QUERY
            SQLQuery = "  SELECT *, "
            SQLQuery = SQLQuery & " REPLICATE('0',15 - (DATALENGTH(cast(qrySalesLines.CustomerId AS varchar)))) + cast(qrySalesLines.CustomerId AS varchar) AS ShipToId, "
            ' CustomerIntegrationCode is NULL when no code matches. If more than one code row
            ' matches, SQL Server raises an error, because the scalar subquery returns several
            ' values.
            SQLQuery = SQLQuery & " CustomerIntegrationCode = (SELECT Code FROM qryCustomerCodes "
            SQLQuery = SQLQuery & "                            WHERE CustomerId = qrySalesLines.CustomerId "
            SQLQuery = SQLQuery & "                            AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "'), "
            ' For single orders the store code is looked up by BillToId. The store-order branch
            ' uses ShipToId. Either way the code is zero-padded to 15 characters.
            SQLQuery = SQLQuery & " REPLICATE('0',15 - (DATALENGTH(CAST((SELECT Code FROM qryCustomerCodes WHERE CustomerId = qrySalesLines.BillToId AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') AS VARCHAR)))) "
            SQLQuery = SQLQuery & " + CAST((SELECT Code FROM qryCustomerCodes WHERE CustomerId = qrySalesLines.BillToId AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') AS VARCHAR) AS StoreIntegrationCode "
            SQLQuery = SQLQuery & " FROM qrySalesLines "
            SQLQuery = SQLQuery & " WHERE OrderId = " & OrderId.ToString & " AND Boxes > 0"
        Else
            ' PART I - STORE ORDER QUERY
            SQLQuery = ""
            ' DeliveryDate and OrderNumber are extra aliases of EstimatedDelivery and InvoiceId,
            ' returned alongside the same columns from SELECT *.
            SQLQuery = SQLQuery & " SELECT *, qryStoreInvoiceLines.EstimatedDelivery AS DeliveryDate, qryStoreInvoiceLines.InvoiceId AS OrderNumber,"
            SQLQuery = SQLQuery & " CustomerIntegrationCode = (SELECT Code FROM qryCustomerCodes "
            SQLQuery = SQLQuery & "                            WHERE CustomerId = qryStoreInvoiceLines.CustomerId "
            SQLQuery = SQLQuery & "                            AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "'), "
            SQLQuery = SQLQuery & " REPLICATE('0',15 - (DATALENGTH(CAST((SELECT Code FROM qryCustomerCodes WHERE CustomerId = qryStoreInvoiceLines.ShipToId AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') AS VARCHAR)))) "
            SQLQuery = SQLQuery & " + CAST((SELECT Code FROM qryCustomerCodes WHERE CustomerId = qryStoreInvoiceLines.ShipToId AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') AS VARCHAR) AS StoreIntegrationCode "
            SQLQuery = SQLQuery & " FROM qryStoreInvoiceLines "
            SQLQuery = SQLQuery & " WHERE StoreOrderId = " & StoreOrderId.ToString & " AND Boxes > 0"
        End If

        ' PART II - GET RETURN
        Return GetDataTable(SQLQuery)
    End Function

    ''' <summary>
    ''' Returns adjustments whose claim date falls in the range, with three codes attached for the
    ''' customer, the ship-to and the headquarters. Only the ship-to code is zero-padded.
    ''' </summary>
    Public Function GetCreditAndDebitAdjustmentsDataTable(ByVal ClaimDateFrom As Date, ByVal ClaimDateTo As Date, ByVal CustomerStandardCode As String,
                                                          ByVal CustomerCodeType As String, ByVal Invoiced As Boolean?, ByVal Sort As String) As DataTable

        Dim SQLQuery As String

        CustomerStandardCode = Replace(CustomerStandardCode, "'", "''")
        CustomerCodeType = Replace(CustomerCodeType, "'", "''")

        ' PART II - QUERY
        SQLQuery = "  SELECT *, CustomerIntegrationCode = (SELECT Code FROM qryCustomerCodes "
        SQLQuery = SQLQuery & "                                       WHERE CustomerId = qryCreditAndDebitAdjustments.CustomerId "
        SQLQuery = SQLQuery & "                                       AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "'), "
        SQLQuery = SQLQuery & " REPLICATE('0',15 - (DATALENGTH(CAST((SELECT Code FROM qryCustomerCodes WHERE CustomerId = qryCreditAndDebitAdjustments.ShipToId AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') AS VARCHAR)))) "
        SQLQuery = SQLQuery & " + CAST((SELECT Code FROM qryCustomerCodes WHERE CustomerId = qryCreditAndDebitAdjustments.ShipToId AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') AS VARCHAR) AS StoreIntegrationCode, "
        SQLQuery = SQLQuery & " HeadquarterIntegrationCode = (SELECT Code FROM qryCustomerCodes "
        SQLQuery = SQLQuery & "                         WHERE CustomerId = qryCreditAndDebitAdjustments.HeadquarterId "
        SQLQuery = SQLQuery & "                         AND StandardCode = '" & CustomerStandardCode & "' AND CodeTypeCode = '" & CustomerCodeType & "') "
        SQLQuery = SQLQuery & " FROM qryCreditAndDebitAdjustments "
        ' BETWEEN includes both ends, so a claim dated exactly ClaimDateTo is kept.
        SQLQuery = SQLQuery & " WHERE ClaimDate BETWEEN " & FormatSQLString(ClaimDateFrom) & " AND " & FormatSQLString(ClaimDateTo)
        ' A Nothing value for Invoiced applies no filter. True keeps invoiced rows and False keeps
        ' rows not yet invoiced.
        If Invoiced IsNot Nothing Then
            If CBool(Invoiced) Then
                SQLQuery = SQLQuery & " AND Invoice IS NOT NULL "
            Else
                SQLQuery = SQLQuery & " AND Invoice IS NULL "
            End If
        End If
        ' Only Sort is placed after ORDER BY, so any direction has to be inside that text, for
        ' example "ClaimDate DESC".
        SQLQuery = SQLQuery & " ORDER BY " & CheckedOrderByText(Sort)

        ' PART III - GET RETURN
        Return Me.GetDataTable(SQLQuery)
    End Function

    ''' <summary>
    ''' Sort text may hold only letters, digits, underscores, whitespace, commas, periods and square
    ''' brackets. "DueDate DESC, Customer" passes, while "DueDate;--" throws ArgumentException.
    ''' Nothing and the empty string are returned unchanged.
    ''' </summary>
    Private Function CheckedOrderByText(ByVal Text As String) As String
        If Text IsNot Nothing AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(Text, "^[A-Za-z0-9_\s,\.\[\]]*$") Then
            Throw New ArgumentException("Invalid sort text.")
        End If
        Return Text
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' All steps share one transaction with a 200-second command timeout. PurchaseOrderIds and
    ''' POTypes are parallel lists read by the same index, so POTypes needs at least as many
    ''' entries. With an invoice mode other than 0, only the shipment steps run.
    ''' </summary>
    Public Sub ReceiveAndCreateAccountPayables(ByVal PurchaseOrderIds As List(Of Integer), ByVal POTypes As List(Of Integer), ByVal CreatedBy As String, ByVal ZoneId As Integer,
                                               ByVal CompanyId As Integer, ByVal FlowerOrderShipmentId As Integer)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DBManagerProcurement As New DBManagerProcurement(Me.ConnString), DBManagerInventories As New DBManagerInventories(Me.ConnString)
        Dim DBManagerSettings As New DBManagerSettings(Me.ConnString)
        Dim FlowerOrder As New FlowerPurchaseOrder, HardgoodOrder As New HardgoodPurchaseOrder
        Dim ProductOrder As New ProductPurchaseOrder
        Dim ProductOrders As New List(Of ProductPurchaseOrder)
        Dim FlowerOrders As New List(Of FlowerPurchaseOrder), HardooodOrders As New List(Of HardgoodPurchaseOrder)
        Dim AccountPayable As New AccountPayable, Accounts As New List(Of AccountPayable)
        Dim i As Integer = 0, InvoiceMode As Integer

        Connection.Open()
        Dim Transaction As SqlTransaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction
        Command.CommandTimeout = 200

        Try
            ' GET INVOICE MODE
            InvoiceMode = CInt(DBManagerSettings.GetAccountingSettings(Nothing)("PurchaseOrdersInvoiceMode"))

            ' CREATE ACCOUNT PAYABLE IF NECESSARY
            If InvoiceMode = 0 Then
                Dim Orders As New List(Of Integer)
                Dim OrderId As Integer, POType As Integer
                For Each OrderId In PurchaseOrderIds
                    POType = POTypes(i)
                    ' A repeated order id is handled only once, at its first position, using the
                    ' type paired with that position.
                    If Not Orders.Contains(OrderId) Then
                        Orders.Add(OrderId)
                        Dim adapter As New SqlDataAdapter
                        Dim table As New DataTable
                        ' The shared command is switched to a stored procedure for this call. Its
                        ' parameters and text are cleared after the fill so the calls below can
                        ' reuse the command.
                        Command.CommandType = CommandType.StoredProcedure
                        Command.CommandText = "SaveAccountPayablesFromPurchaseOrder"
                        Command.Parameters.AddWithValue("@PurchaseOrderId", OrderId)
                        Command.Parameters.AddWithValue("@POType", POType)
                        Command.Parameters.AddWithValue("@CreatedBy", CreatedBy)
                        adapter.SelectCommand = Command
                        ' The fill runs the procedure on the command that carries the transaction,
                        ' so its writes are undone if a later step fails.
                        adapter.Fill(table)
                        Command.Parameters.Clear()
                        Command.CommandText = ""
                        ' Flower and hardgood orders load each line's boxes into inventory and
                        ' then mark the order received. Product orders do both in one call. Any
                        ' other type gets only the stored procedure.
                        If POType = JalriNo.Enums.POTypes.Flowers Then
                            FlowerOrder = DBManagerProcurement.GetFlowerPurchaseOrder(OrderId)
                            For Each Line As FlowerPurchaseOrderLine In FlowerOrder.Lines
                                DBManagerInventories.LoadBoxesInFlowersInventoryByFlowerPurchaseOrder(Line, ZoneId, CompanyId, CreatedBy, Command)
                            Next
                            DBManagerInventories.ReceiveFlowerOrderFromFlowerOrderShipment(FlowerOrder, Command)
                        ElseIf POType = JalriNo.Enums.POTypes.Products Then
                            DBManagerInventories.LoadAndSaveFlowersInventoryByProductPurchaseOrder(OrderId, ZoneId, CompanyId, CreatedBy, Command)
                        ElseIf POType = JalriNo.Enums.POTypes.Hardgoods Then
                            HardgoodOrder = DBManagerProcurement.GetHardgoodPurchaseOrder(OrderId)
                            For Each Line As HardgoodPurchaseOrderLine In HardgoodOrder.Lines
                                DBManagerInventories.LoadBoxesInHardgoodsInventory(Line, ZoneId, CompanyId, CreatedBy, Command)
                            Next
                            DBManagerInventories.ReceiveHardgoodOrder(HardgoodOrder, Command)
                        End If
                    End If
                    ' i advances for every entry, duplicates included, so POTypes(i) stays paired
                    ' with the current id. For ids {7, 7, 9} with types {1, 1, 2}, 7 is handled
                    ' with type 1, the second 7 is skipped, and 9 is handled with type 2.
                    i += 1
                Next
            End If

            ' SAVE THE FLOWER ORDER SHIPMENT
            Command.CommandType = CommandType.Text
            ' The shipment is received, and its line adjustments are saved, whatever the invoice
            ' mode is.
            DBManagerProcurement.ReceiveFlowerOrderShipment(FlowerOrderShipmentId, CreatedBy, Command)
            DBManagerProcurement.FillAndSaveFlowerOrderShipmentLinesAdjustments(FlowerOrderShipmentId, Command)

            ' The commit comes only after the procedures, the inventory loads and the shipment
            ' steps have all succeeded. Any failure before it rolls all of them back.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub


#End Region

#Region "Delete"

#End Region

End Class
