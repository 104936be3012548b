' Turns selected sale orders and store orders into invoices, and creates, edits and deletes
' standalone debits kept in the same invoice tables. CreateInvoices loads the orders, finds those
' still without an invoice, and stamps each with a consecutive invoice number and a change-log
' row. It then builds the invoice through the Fill helpers and SaveInvoice, all on one SqlCommand
' inside one transaction. Debits are invoices with InvoiceTypeId 1: InsertDebit and UpdateDebit
' fill one through FillInvoiceFromDebit and save it, and DeleteDebit removes its lines before its
' header. SaveInvoices writes a batch of invoices and lines, and the last members read and write
' the links between order shipment lines and invoice lines.
Imports JalriNo.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.DataAccess.Datasets

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

#Region "Sales To Customers Billing"

    ''' <summary>
    ''' OrderIds and StoreOrderIds are comma-separated integer lists. Each row the selection returns
    ''' gets its own number, starting at the next id and rising by one per row: with a next id of
    ''' 100 and two qualifying rows, they get 100 and 101 in the order the query returns them. Any
    ''' failure undoes all stamping, logging and saving, then rethrows.
    ''' </summary>
    Public Sub CreateInvoices(ByVal OrderIds As String, _
                              ByVal StoreOrderIds As String, ByVal InvoicedBy As String)

        Dim OrderId As Integer
        Dim StoreOrderId As Integer
        Dim Comments As String()
        Dim Query As String
        Dim Debitable As Boolean
        Dim Invoice As Invoice
        Dim InvoiceId As Integer
        Dim OrderIdsArray As String()
        Dim StoresOrdersIdArray As String()
        Dim OrderIdList As New List(Of String)
        Dim StoreOrderIdList As New List(Of String)
        Dim DBAccountingSaleOrders As New JalriNo.DataAccess.DBManagerSales(Me.ConnString)
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Transaction As SqlClient.SqlTransaction
        Dim Command As New SqlClient.SqlCommand()
        Dim DtInvoicesData As DataTable
        Dim ListSaleOrder As List(Of SaleOrder)
        Dim InvoiceDate As String
        Dim ListStoreOrder As List(Of StoreOrder)
        Dim DataManagerAccountingSettings As New JalriNo.DataAccess.DataManagerSettings(Me.ConnString)
        Dim DataRowAccountingSettings As DataRow
        Dim CurrencyCode As String
        Dim DebitIsPayed As Boolean
        Dim UseInvoiceNumberUniqueKey As Boolean
        Dim DataManagerSales As New JalriNo.DataAccess.Datasets.DataManagerSales(Me.ConnString)
        Dim DataManagerCustomer As New JalriNo.DataAccess.Datasets.DataManagerCustomers(Me.ConnString)
        Dim DataManagerCompanies As New JalriNo.DataAccess.Datasets.DataManagerCompanies(Me.ConnString)
        Dim InvoicePassedByB As Boolean = False

        ' The shared connection string is assigned here, before GetAccountingSettings is called on
        ' the instance built above.
        JalriNo.DataAccess.DataManagerSettings.ConnString = Me.ConnString

        Dim StrBuilder As New System.Text.StringBuilder
        Dim bAllExistingCombinations As Boolean = False
        Dim DebitCreditTypeList As String() = {"Cash", "Certified Check", "Wire Transfer", "FOB - NET 10", "FOB - NET 15", "FOB - NET 30", "FOB - NET 45", "FOB - NET 60"}

        InvoiceId = 0
        Transaction = Nothing

        ' The invariant culture and the fixed pattern keep the text independent of the machine's
        ' regional settings. Seconds are always written as 00, so 14:35:48 becomes T14:35:00. This
        ' value becomes the LogDate of every change-log row in this run.
        InvoiceDate = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        DataRowAccountingSettings = DataManagerAccountingSettings.GetAccountingSettings()

        UseInvoiceNumberUniqueKey = False

        ' A missing settings row leaves the flag False.
        If Not DataRowAccountingSettings Is Nothing Then
            UseInvoiceNumberUniqueKey = CBool(DataRowAccountingSettings.Item("UseInvoiceNumberUniqueKey"))
        Else
            UseInvoiceNumberUniqueKey = False
        End If

        DataRowAccountingSettings = Nothing

        ' The second call also passes InvoiceTypeId with "0", so the next number is computed with
        ' that column and value. The first call passes no filter.
        If UseInvoiceNumberUniqueKey Then
            InvoiceId = Me.GetNextID("tblInvoices", "Invoice")
        Else
            InvoiceId = Me.GetNextID("tblInvoices", "Invoice", "InvoiceTypeId", "0")
        End If


        ListSaleOrder = New List(Of SaleOrder)
        ListStoreOrder = New List(Of StoreOrder)

        ' An empty id string splits into one empty element, not zero elements, so the order
        ' loop below still runs once and CInt("") throws. An empty store order id string is skipped.
        OrderIdsArray = OrderIds.Split(","c)
        StoresOrdersIdArray = StoreOrderIds.Split(","c)

        Try

            'Load Orders List (BusinessEntities.SaleOrder)''''''''''''''''''''''''''''''''''''''''''''''''''''

            If OrderIdsArray.Length > 0 Then

                ' Each id goes through CInt before any transaction exists. A non-numeric entry
                ' therefore lands in the Catch with Transaction still Nothing, and the exception
                ' is rethrown without a rollback.
                For L As Integer = 1 To OrderIdsArray.Length

                    Dim CurOrderId As Integer = CInt(OrderIdsArray(L - 1))
                    OrderIdList.Add(CurOrderId.ToString())
                    ' Loaded orders are kept so rows returned by the query below can be matched
                    ' back to their full objects.
                    ListSaleOrder.Add(DBAccountingSaleOrders.GetSaleOrder(CurOrderId))

                Next

            End If

            'Load Stores Orders List (BusinessEntities.StoreOrder)''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If StoreOrderIds <> "" Then

                ' The guard above skips this loop for an empty string, which would otherwise split
                ' into one empty element.
                For L As Integer = 1 To StoresOrdersIdArray.Length

                    Dim CurStoreOrderId As Integer = CInt(StoresOrdersIdArray(L - 1))
                    StoreOrderIdList.Add(CurStoreOrderId.ToString())
                    ListStoreOrder.Add(DBAccountingSaleOrders.GetStoreOrder(CurStoreOrderId))

                Next

            End If

            ' All order loading above runs before the connection opens. Only the selection and the
            ' writes that follow share this transaction.
            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Transaction = Connection.BeginTransaction()

            Command.Transaction = Transaction

            'Query to consult Orders and StoresOrders''''''''''''''''''''''''''''''''''''''''''''''''''''

            Query = "  SELECT OrderId, NULL AS StoreOrderId, CustomerId "
            ' The first half returns whole orders that have no invoice and InvoicingMode 0, with
            ' StoreOrderId forced to NULL to mark them as whole-order rows.
            Query = Query & " FROM tblOrders WHERE OrderId IN (" & String.Join(",", OrderIdList.ToArray()) & ")"
            Query += " AND Invoice IS NULL "
            Query += " AND InvoicingMode = 0 "
            Query += " UNION "
            ' The second half returns store orders of the same orders. Their CustomerId is taken
            ' from the parent order by a subquery, because it is read from tblOrders, not
            ' tblStoreOrders.
            Query += " SELECT OrderId, StoreOrderId, CustomerId = (SELECT CustomerId FROM tblOrders WHERE OrderId = tblStoreOrders.OrderId) "
            Query = Query & " FROM tblStoreOrders WHERE OrderId IN (" & String.Join(",", OrderIdList.ToArray()) & ")"
            ' With no store order ids the list becomes IN (NULL), which matches no row and keeps
            ' the statement valid. The second half then adds nothing.
            Query = Query & " AND StoreOrderId IN (" & If(StoreOrderIdList.Count > 0, String.Join(",", StoreOrderIdList.ToArray()), "NULL") & ")"
            Query += " AND Invoice IS NULL"

            ' Every target row is read before any update, so stamping rows inside the loop does
            ' not change which rows are processed.
            DtInvoicesData = Me.GetDataTable(Query)

            'Each order '''''''''''''''''''''''''''''''''''''''''

            For Each Row As DataRow In DtInvoicesData.Rows

                OrderId = CInt(Row("OrderId"))

                ' A NULL StoreOrderId comes only from the first half of the union; -1 then marks
                ' the row as a whole order.
                If Row("StoreOrderId") IsNot DBNull.Value Then
                    StoreOrderId = CInt(Row("StoreOrderId"))
                Else
                    StoreOrderId = -1
                End If

                If StoreOrderId = -1 Then

                    ' The invoice number is written onto the order or store order, and
                    ' NumberOfInvoices is set to 1.
                    Query = "UPDATE tblOrders SET Invoice = " & InvoiceId.ToString
                    Query = Query & ", NumberOfInvoices= 1 WHERE OrderId = " & OrderId.ToString

                Else

                    Query = "UPDATE tblStoreOrders SET Invoice = " & InvoiceId.ToString
                    Query = Query & ",NumberOfInvoices =1  WHERE StoreOrderId = " & StoreOrderId.ToString

                End If

                Command.CommandText = Query
                Command.ExecuteNonQuery()

                ' One change-log row is written per stamped row. It carries the order id even for
                ' a store order row, and single quotes in InvoicedBy are doubled.
                Query = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                Query += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                Query = Query & OrderId.ToString() & ","
                Query = Query & "'" & InvoicedBy.Replace("'", "''") & "',"
                Query += "'Invoice',"
                Query += "'-',"
                ' The "#000000" pattern pads to at least six digits, so 42 is logged as 000042 and
                ' 1234567 stays 1234567.
                Query = Query & "'" & Format(InvoiceId, "#000000") & "',"
                Query += "'N/A',"
                Query = Query & "'" & InvoiceDate.ToString() & "'"
                Query += ")"

                Command.CommandText = Query
                Command.ExecuteNonQuery()


                If StoreOrderId = -1 Then

                    'Create Orders Invoice

                    For Each CurOrder As SaleOrder In ListSaleOrder
                        ' The Invoice value tested here is the one loaded before stamping, so it
                        ' is not changed by the UPDATE above. If no loaded order passes all three
                        ' checks, the row stays stamped and logged and its number is still
                        ' consumed, but no invoice record is saved.
                        If CurOrder.Id = OrderId And CurOrder.InvoicingMode = JalriNo.Enums.InvoicingMode.Single And CurOrder.Invoice = -1 Then
                            Invoice = New Invoice
                            Invoice.InvoiceTypeId = 0
                            Invoice.Invoice = InvoiceId
                            Me.FillInvoiceFromOrder(Invoice, CurOrder, Command, InvoicedBy)
                            Me.SaveInvoice(Invoice, Command)
                            Exit For
                        End If
                    Next

                Else

                    'Create StoreOrders Invoice

                    For Each CurStoreOrder As StoreOrder In ListStoreOrder

                        ' Entries that were loaded as Nothing are skipped before Id is read.
                        If Not CurStoreOrder Is Nothing Then

                            If CurStoreOrder.Id = StoreOrderId Then

                                Invoice = New Invoice
                                Invoice.InvoiceTypeId = 0
                                Invoice.Invoice = InvoiceId

                                ' The customer is passed from the query row, that is, from the
                                ' parent order.
                                Me.FillInvoiceFromStoreOrder(Invoice, CurStoreOrder, CInt(Row("CustomerId")), Command, InvoicedBy)

                                Me.SaveInvoice(Invoice, Command)
                                Exit For
                            End If


                        End If


                    Next

                End If

                'Increment for the next invoice
                InvoiceId += 1

            Next

            ' The commit happens only after every row is stamped, logged and invoiced.
            Transaction.Commit()

        Catch ex As Exception

            ' Transaction is still Nothing when the failure came from parsing or loading, before
            ' BeginTransaction.
            If Transaction IsNot Nothing Then
                Transaction.Rollback()
            End If
            Throw ex

        Finally

            ' Cleanup runs on success and on failure. The transaction is disposed only if it was
            ' begun.
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
            If Transaction IsNot Nothing Then
                Transaction.Dispose()
            End If

        End Try

    End Sub

#End Region

#Region "Debits"

    ''' <summary>
    ''' Any failure, including a missing settings row, is caught and reported as False rather than
    ''' thrown. The reference is cut to 20 characters. The amount is rounded to two decimals, so
    ''' 19.999 is stored as 20.
    ''' </summary>
    Public Function InsertDebit(ByVal Reference As String, ByVal CustomerId As Integer, ByVal Amount As Single, ByVal CreatedBy As String, ByVal Comments As String) As Boolean

        Dim Invoice As Invoice
        Dim Command As New SqlClient.SqlCommand()
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim DBSettings As New JalriNo.DataAccess.DBManagerSettings(Me.ConnString)
        Dim CurrencyCode As String
        Dim InvoiceDate As String = ""

        InvoiceDate = Date.Today.ToShortDateString

        If Reference.Trim.Length > 20 Then
            Reference = Reference.Substring(0, 20)
        End If

        Amount = Math.Round(Amount, 2)

        Try

            ' The currency code comes from the accounting settings. If that call returns Nothing,
            ' reading Item fails and the method returns False.
            CurrencyCode = CType(DBSettings.GetAccountingSettings.Item("CurrencyCode"), String)

            Invoice = New Invoice
            Me.FillInvoiceFromDebit(Invoice, Reference, CustomerId, Amount, CreatedBy, Comments, CurrencyCode)

            ' The one-argument SaveInvoice is used, so no caller command or transaction is
            ' involved.
            Me.SaveInvoice(Invoice)

            Return True

        Catch ex As Exception

            Return False

        Finally

        End Try

    End Function

    ''' <summary>
    ''' False covers two cases: an ordinary error, and a debit that already has a payment. The
    ''' caller cannot tell them apart.
    ''' </summary>
    Public Function UpdateDebit(ByVal DebitId As Integer, ByVal Reference As String, ByVal CustomerId As Integer, ByVal Amount As Single, ByVal CreatedBy As String, ByVal Comments As String) As Boolean

        Dim InvoiceDate As String
        Dim Debit As Invoice
        Dim DBSettings As New JalriNo.DataAccess.DBManagerSettings(Me.ConnString)
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand()

        Dim CurrencyCode As String

        InvoiceDate = Date.Today.ToShortDateString
        Debit = New Invoice

        If Reference.Trim.Length > 20 Then
            Reference = Reference.Substring(0, 20)
        End If

        Amount = Math.Round(Amount, 2)

        Try

            CurrencyCode = CType(DBSettings.GetAccountingSettings.Item("CurrencyCode"), String)

            ' Type 1 makes the lookup read the debit, not a sale invoice with the same number.
            Debit = Me.GetInvoice(1, DebitId)

            'Throw an exception
            'If the Debit has some payment

            If Debit.TotalPaid = 0 Then

                ' FillInvoiceFromDebit rewrites the debit's existing first line, so an update does
                ' not add a second line.
                Me.FillInvoiceFromDebit(Debit, Reference, CustomerId, Amount, CreatedBy, Comments, CurrencyCode)
                Me.SaveInvoice(Debit)

            Else

                Throw New Exception()

            End If

            Return True

        Catch ex As Exception

            Return False

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lines are removed before the header inside one transaction, so a failure in either delete
    ''' rolls back both. Both deletes are filtered by InvoiceTypeId 1, so a sale invoice with the
    ''' same number is not touched.
    ''' </summary>
    Public Function DeleteDebit(ByVal DebitId As Integer) As Boolean

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand()
        Dim Query As String

        Try

            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Connection.BeginTransaction()

            'We delete from table tblInvoiceLines
            'The DebitLine assigned to the credit; that is, the
            'Debit which don't belong to a SaleOrder,
            'has InvoiceTypeId  = 1 in tblInvoiceLines

            Query = "DELETE FROM tblInvoiceLines WHERE Invoice = " & DebitId.ToString
            Query = Query & " AND InvoiceTypeId = 1"

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            Query = " DELETE FROM tblInvoices WHERE Invoice = " & DebitId.ToString
            Query = Query & " AND InvoiceTypeId = 1"

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            Command.Transaction.Commit()

            Return True


        Catch ex As Exception

            ' Command.Transaction is still Nothing if Open or BeginTransaction failed, and the
            ' rollback is then skipped.
            If Command.Transaction IsNot Nothing Then
                Command.Transaction.Rollback()
            End If
            Return False

        Finally


            'Close the Connection

            Connection.Close()

            'Dispose resources

            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' The customer's MultiStoreBillingMode is read as a single value through GetScalar on the
    ''' caller's command and returned as the enum.
    ''' </summary>
    Public Function GetCustomerMultiStoreBillingMode(ByVal CustomerId As Integer, ByVal Command As SqlClient.SqlCommand) As Enums.MultiStoreBillingMode
        Dim Query As String

        Query = " SELECT MultiStoreBillingMode FROM dbo.tblCustomers WHERE CustomerId = " & CustomerId.ToString

        Return GetScalar(Query, Command)


    End Function

    ''' <summary>
    ''' A debit is one header with InvoiceTypeId 1, no order, and the customer as both buyer and
    ''' ship-to. It has a single line of 1 EA at the full amount: an amount of 150.5 gives
    ''' TotalAmount 150.5 and one line costing 150.5. The due date and the invoiced date are both
    ''' today.
    ''' </summary>
    Public Sub FillInvoiceFromDebit(ByRef Invoice As Invoice, ByVal Reference As String, ByVal CustomerId As Integer, ByVal Amount As Single, ByVal CreatedBy As String, ByVal Comments As String, ByVal CurrencyCode As String)

        Dim DebitLine As InvoiceLine = Nothing
        Dim OrderCost As Decimal = Nothing

        OrderCost = 0

        DebitLine = New InvoiceLine()

        Invoice.InvoiceTypeId = 1
        Invoice.OrderId = Nothing
        Invoice.PONumber = Reference

        Invoice.Customer.Id = CustomerId

        Invoice.ShipToId = CustomerId

        Invoice.TotalAmount = CType(Amount, Decimal)
        Invoice.DueDate = Date.Today.ToShortDateString

        Invoice.CreatedBy = CreatedBy

        Invoice.Comments = Comments

        Invoice.DateInvoiced = Date.Now

        Invoice.InvoiceBy = CreatedBy

        ' An invoice loaded from the database already has its line, and that line is overwritten
        ' in place. A new invoice gets the fresh line appended below.
        If Invoice.Lines.Count > 0 Then
            DebitLine = Invoice.Lines.Item(0)
        End If

        DebitLine.ExchangeRate = 1
        DebitLine.CurrencyCode = CurrencyCode
        DebitLine.ProductCode = "-"
        DebitLine.Name = Reference

        DebitLine.UnitOfMeasureCode = "EA"
        DebitLine.Units = 1
        DebitLine.UnitsCost = CType(Amount, Decimal)

        If Invoice.Lines.Count = 0 Then
            Invoice.Lines.Add(DebitLine)
        End If

    End Sub

    ''' <summary>
    ''' Builds the same single-line shape as FillInvoiceFromDebit, also with InvoiceTypeId 1. The
    ''' differences are the fixed line name "Credit" and an empty product code. DateInvoiced and
    ''' InvoiceBy are left unset here.
    ''' </summary>
    Public Sub FillInvoiceFromCredit(ByRef Invoice As Invoice, ByVal Reference As String, ByVal CustomerId As Integer, ByVal Amount As Single, ByVal CreatedBy As String, ByVal Comments As String, ByVal CurrencyCode As String)

        Dim CreditLine As InvoiceLine = Nothing
        Dim OrderCost As Decimal = Nothing

        OrderCost = 0

        CreditLine = New InvoiceLine()

        Invoice.InvoiceTypeId = 1
        Invoice.OrderId = Nothing
        Invoice.PONumber = Reference

        Invoice.Customer.Id = CustomerId

        Invoice.ShipToId = CustomerId

        Invoice.TotalAmount = CType(Amount, Decimal)
        Invoice.DueDate = Date.Today.ToShortDateString

        Invoice.CreatedBy = CreatedBy

        Invoice.Comments = Comments

        If Invoice.Lines.Count > 0 Then
            CreditLine = Invoice.Lines.Item(0)
        End If

        CreditLine.ExchangeRate = 1
        CreditLine.CurrencyCode = CurrencyCode
        CreditLine.ProductCode = ""
        CreditLine.Name = "Credit"

        CreditLine.UnitOfMeasureCode = "EA"
        CreditLine.Units = 1
        CreditLine.UnitsCost = CType(Amount, Decimal)

        If Invoice.Lines.Count = 0 Then
            Invoice.Lines.Add(CreditLine)
        End If

    End Sub

    ''' <summary>
    ''' An Id of -1 means the invoice is inserted; any other Id is updated. Each line then takes the
    ''' header's number and type before it is saved. The same list that was passed in is returned.
    ''' </summary>
    Public Function SaveInvoices(ByVal Invoices As List(Of Invoice), Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As List(Of Invoice)

        Dim Connection As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim NewInvoice As New Invoice
        ' A caller's command brings its own connection and transaction. This method then neither
        ' commits, rolls back nor closes, and all of that stays with the caller.
        If ContextCommand IsNot Nothing Then
            Command = ContextCommand
        Else
            Connection = New SqlClient.SqlConnection(Me.ConnString)
            Command = New SqlClient.SqlCommand()
            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
        End If

        Try

            For Each Inv As Invoice In Invoices

                If Inv.Id = -1 Then

                    NewInvoice = InsertInvoice(Inv, Command)

                    For Each InvoL As InvoiceLine In Inv.Lines
                        InvoL.Invoice = Inv.Id
                        InvoL.InvoiceTypeId = Inv.InvoiceTypeId
                        InvoL = SaveInvoiceLine(InvoL, Command)
                    Next

                Else

                    NewInvoice = UpdateInvoice(Inv, Command)

                    For Each InvoL As InvoiceLine In Inv.Lines
                        InvoL.Invoice = Inv.Id
                        InvoL.InvoiceTypeId = Inv.InvoiceTypeId
                        InvoL = SaveInvoiceLine(InvoL, Command)
                    Next

                End If

            Next

            ' The commit, the rollback and the cleanup below apply only to the transaction this
            ' method opened itself.
            If ContextCommand Is Nothing Then
                Transaction.Commit()
            End If

        Catch ex As Exception

            If ContextCommand Is Nothing Then
                Transaction.Rollback()
            End If
            Throw ex

        Finally
            If ContextCommand Is Nothing Then
                Connection.Close()
                Transaction.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End If
        End Try


        Return Invoices

    End Function

    ''' <summary>
    ''' Returns every column of the debit header. The table is empty when no type-1 invoice has that
    ''' number.
    ''' </summary>
    Public Function GetDebit(ByVal DebitId As Integer) As DataTable

        Dim Query As String
        Dim DtDebit As DataTable
        DtDebit = New DataTable

        Query = "SELECT * "
        Query += " FROM tblInvoices "
        Query = Query & " WHERE Invoice = " & DebitId.ToString
        Query += " AND InvoiceTypeId = 1"

        DtDebit = Me.GetDataTable(Query)

        Return DtDebit

    End Function

    ''' <summary>
    ''' An Id of -1 inserts a new link row. Otherwise Boxes is added to the stored count, not set: 3
    ''' stored boxes plus 2 gives 5. The update matches by InvoiceLineId, so every link row for that
    ''' invoice line is incremented.
    ''' </summary>
    Public Sub SaveOrderShipmentLineInvoiceLine(ByRef OrderShipmentLineInvoiceLine As OrderShipmentLineInvoiceLine, ByRef Command As SqlClient.SqlCommand)
        Dim Exception As Exception
        Dim Query As String

        Try

            If OrderShipmentLineInvoiceLine.Id = -1 Then

                Query = " INSERT INTO tblOrderShipmentLinesInvoiceLines (OrderShipmentLineId,InvoiceLineId,Boxes) VALUES ("
                Query += DBManagerCommon.FormatSQLString(OrderShipmentLineInvoiceLine.OrderShipmentLineId) + ","
                Query += DBManagerCommon.FormatSQLString(OrderShipmentLineInvoiceLine.InvoiceLineId) + ","
                Query += DBManagerCommon.FormatSQLString(OrderShipmentLineInvoiceLine.Boxes) + ")"

            Else

                ' This branch writes the numbers straight into the statement text instead of going
                ' through FormatSQLString.
                Query = " UPDATE tblOrderShipmentLinesInvoiceLines SET Boxes = Boxes + " &
                                    OrderShipmentLineInvoiceLine.Boxes.ToString.Trim &
                                    " WHERE InvoiceLineId = " & OrderShipmentLineInvoiceLine.InvoiceLineId.ToString.Trim


            End If

            Command.CommandText = Query
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Exception = ex
            Throw Exception
        End Try


    End Sub

    ''' <summary>
    ''' When several rows share the invoice line, the last row read wins. When none match, a new
    ''' object with default values is returned.
    ''' </summary>
    Public Function GetOrderShipmentLineInvoiceLine(ByVal InvoiceLineId As Integer) As OrderShipmentLineInvoiceLine

        Dim Command As IDbCommand
        Dim OrderShipmentLineInvoiceLine As OrderShipmentLineInvoiceLine = New OrderShipmentLineInvoiceLine
        Dim Exception As Exception
        Dim DataReader As IDataReader = Nothing
        Dim Invoices As List(Of ThinInvoice) = New List(Of ThinInvoice)
        Dim Query As String

        Query = " SELECT * FROM tblOrderShipmentLinesInvoiceLines WHERE InvoiceLineId = " & InvoiceLineId.ToString.Trim

        Command = CreateCommand(Query)

        Try

            ' The connection is opened only when CreateCommand hands it back closed.
            If Command.Connection.State = ConnectionState.Closed Then
                Command.Connection.Open()
            End If

            DataReader = Command.ExecuteReader()

            While DataReader.Read()
                OrderShipmentLineInvoiceLine = LoadOrderShipmentLineInvoiceLine(DataReader)
            End While

        Catch ex As Exception

            Exception = ex

            Throw Exception

        Finally

            ' The command and the reader are closed whether reading succeeds or throws.
            CloseCommand(Command, DataReader)

        End Try

        Return OrderShipmentLineInvoiceLine
    End Function

    Private Function LoadOrderShipmentLineInvoiceLine(ByVal DataReader As IDataReader) As OrderShipmentLineInvoiceLine
        Dim OrderShipmentLineInvoiceLine As OrderShipmentLineInvoiceLine
        OrderShipmentLineInvoiceLine = New OrderShipmentLineInvoiceLine

        ' The Id property is filled from the OrderShipmentLinesInvoiceLineId column. All four
        ' values are converted to Int32 through Cast.
        OrderShipmentLineInvoiceLine.Id = Cast(DataReader("OrderShipmentLinesInvoiceLineId"), TypeCode.Int32, False)
        OrderShipmentLineInvoiceLine.OrderShipmentLineId = Cast(DataReader("OrderShipmentLineId"), TypeCode.Int32, False)
        OrderShipmentLineInvoiceLine.InvoiceLineId = Cast(DataReader("InvoiceLineId"), TypeCode.Int32, False)
        OrderShipmentLineInvoiceLine.Boxes = Cast(DataReader("Boxes"), TypeCode.Int32, False)

        Return OrderShipmentLineInvoiceLine
    End Function
#End Region


End Class
