Imports JalriNo.Common.DataAccess
Imports JalriNo.Accounting.BusinessEntities
Imports System.Data.SqlClient

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon


    ''' <summary>
    ''' Saves one month-end closing row and returns the object it worked on. It inserts when Id is
    ''' -1 and updates otherwise. Because the parameter is ByVal and is reassigned to its DeepClone,
    ''' the caller's variable is not reassigned. The caller must take the Id assigned on insert from
    ''' the returned object.
    ''' </summary>
    Public Function SaveThinAccountingMonthEndClosing(ThinAccountingMonthEndClosing As ThinAccountingMonthEndClosing) As ThinAccountingMonthEndClosing

        Dim _Connection As New SqlConnection(ConnString)
        Dim _Command As New SqlCommand

        ' From here on every change, including the Id set after the insert, goes to the DeepClone
        ' result, and that is the object returned.
        ThinAccountingMonthEndClosing = ThinAccountingMonthEndClosing.DeepClone

        _Connection.Open()

        _Command.Connection = _Connection
        Try
            ' Id -1 marks a closing that has never been saved. Any other value is taken as the key
            ' of an existing row to overwrite.
            If ThinAccountingMonthEndClosing.Id = -1 Then 'insert
                ' The key is fetched before the INSERT and written into the
                ' AccountingMonthEndClosingId column explicitly, so the new row's Id is known
                ' without reading anything back.
                Dim Id As Integer = GetNextID("tblAccountingMonthEndClosing", "AccountingMonthEndClosingId")

                ' The ThirdPartyPurchases property is stored in the ThirdPartyPurchasesPercentage
                ' column, here and in the update branch. DateClosed and ClosedBy are written as
                ' given, without the NULL handling the update branch applies.
                _Command.CommandText = "INSERT INTO tblAccountingMonthEndClosing (AccountingMonthEndClosingId, Year, Month, Balance, DateClosed, ClosedBy, Sales, OperationalCost, Shrink, ShrinkPercentage, ThirdPartyPurchasesPercentage) VALUES (" +
                FormatSQLString(Id) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.Year) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.Month) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.Balance) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.DateClosed) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.ClosedBy) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.Sales) + "," +
                FormatSQLString(ThinAccountingMonthEndClosing.OperationalCost) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.Shrink) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.ShrinkPercentage) + ", " +
                FormatSQLString(ThinAccountingMonthEndClosing.ThirdPartyPurchases) +
                ")"

                _Command.ExecuteNonQuery()

                _Command.CommandText = "SELECT @@IDENTITY"

                ' The returned object gets the key computed before the INSERT.
                ThinAccountingMonthEndClosing.Id = Id
            Else
                ' The update rewrites every column from the object, so any property left unset
                ' overwrites the stored value.
                _Command.CommandText = "UPDATE tblAccountingMonthEndClosing SET "

                _Command.CommandText += "  Year = " + FormatSQLString(ThinAccountingMonthEndClosing.Year)
                _Command.CommandText += ", Month = " + FormatSQLString(ThinAccountingMonthEndClosing.Month)
                _Command.CommandText += ", Balance = " + FormatSQLString(ThinAccountingMonthEndClosing.Balance)

                ' A DateClosed whose string form equals "1/1/1800 12:00:00 AM" is treated as "not
                ' closed" and stored as NULL. The test compares text, so it only matches when the
                ' current culture formats the date exactly that way.
                If ThinAccountingMonthEndClosing.DateClosed.ToString = "1/1/1800 12:00:00 AM" Then
                    _Command.CommandText += ", DateClosed = NULL"
                Else
                    _Command.CommandText += ", DateClosed = " + FormatSQLString(ThinAccountingMonthEndClosing.DateClosed)
                End If

                ' A ClosedBy of Nothing is written as SQL NULL rather than passed to
                ' FormatSQLString.
                If ThinAccountingMonthEndClosing.ClosedBy Is Nothing Then
                    _Command.CommandText += ", ClosedBy = NULL"
                Else
                    _Command.CommandText += ", ClosedBy = " + FormatSQLString(ThinAccountingMonthEndClosing.ClosedBy)
                End If


                _Command.CommandText += ", Sales = " + FormatSQLString(ThinAccountingMonthEndClosing.Sales)
                _Command.CommandText += ", OperationalCost = " + FormatSQLString(ThinAccountingMonthEndClosing.OperationalCost)
                _Command.CommandText += ", Shrink = " + FormatSQLString(ThinAccountingMonthEndClosing.Shrink)
                _Command.CommandText += ", ShrinkPercentage = " + FormatSQLString(ThinAccountingMonthEndClosing.ShrinkPercentage)
                _Command.CommandText += ", ThirdPartyPurchasesPercentage = " + FormatSQLString(ThinAccountingMonthEndClosing.ThirdPartyPurchases)

                ' If no row has this Id, the UPDATE touches nothing and no error is raised.
                _Command.CommandText += "  WHERE AccountingMonthEndClosingId = " + ThinAccountingMonthEndClosing.Id.ToString

                _Command.ExecuteNonQuery()

            End If


        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed and disposed whether the save succeeded or threw.
            _Connection.Close()
            _Connection.Dispose()
            _Command.Dispose()
        End Try

        Return ThinAccountingMonthEndClosing

    End Function

    ''' <summary>
    ''' Writes each customer inventory row and its flower rows in one transaction, so either all
    ''' rows of the whole list are stored or none are. An empty list commits an empty transaction.
    ''' </summary>
    Public Sub SaveAccountingOrderLinesCustomerInventory(AccountingOrderLinesCustomerInventories As List(Of AccountingOrderLinesCustomerInventory))
        Dim _Connection As New SqlConnection(ConnString)
        Dim _Command As New SqlCommand
        Dim sql As String
        Dim AccountingOrderLinesCustomerInventory As New AccountingOrderLinesCustomerInventory
        Dim AccountingOrderLinesCustomerFlowersInventory As New AccountingOrderLinesCustomerFlowersInventory
        _Connection.Open()
        Dim trans As SqlTransaction

        Dim accountingOrderLinesCustomerInventoryId As Integer
        Dim accountingOrderLinesCustomerFlowersInventoryId As Integer
        Try
            ' The transaction is opened once, before the loop, and every insert below runs under
            ' it through the shared _Command.
            trans = _Connection.BeginTransaction()

            _Command.Connection = _Connection
            _Command.CommandType = CommandType.Text
            _Command.Transaction = trans
            ' Each statement may run for up to 300 seconds before it times out.
            _Command.CommandTimeout = 300

            For Each AccountingOrderLinesCustomerInventory In AccountingOrderLinesCustomerInventories
                ' No key is supplied for the parent row, so its key comes from the table's
                ' identity column. DateCreated takes the server's clock through GETDATE.
                sql = "INSERT INTO tblAccountingOrderLinesCustomerInventory(AccountingMonthEndClosingId, InventoryTypeId, OrderLineId, RecipeId, Boxes, DateCreated) "
                sql += " VALUES ("
                sql += AccountingOrderLinesCustomerInventory.AccountingMonthEndClosingId.ToString & ","
                sql += AccountingOrderLinesCustomerInventory.InventoryTypeId.ToString & ","
                sql += AccountingOrderLinesCustomerInventory.OrderLineId.ToString & ","
                sql += AccountingOrderLinesCustomerInventory.RecipeId.ToString & ","
                sql += AccountingOrderLinesCustomerInventory.Boxes.ToString & ","
                sql += "GETDATE())"

                _Command.CommandText = sql

                _Command.ExecuteNonQuery()

                ' @@IDENTITY is read straight after the parent INSERT on the same connection, so
                ' it yields that row's generated key. The child rows need this key as their
                ' foreign key.
                sql = "SELECT @@IDENTITY"
                _Command.CommandText = sql
                accountingOrderLinesCustomerInventoryId = CInt(_Command.ExecuteScalar())
                For Each AccountingOrderLinesCustomerFlowersInventory In AccountingOrderLinesCustomerInventory.AccountingOrderLinesCustomerFlowersInventories
                    ' Child keys come from GetNextID, unlike the parent key. _Command is passed
                    ' along, and it carries the open transaction.
                    accountingOrderLinesCustomerFlowersInventoryId = GetNextID("tblAccountingOrderLinesCustomerFlowersInventory", "AccountingOrderLinesCustomerFlowerInventoryId", _Command)

                    sql = "INSERT INTO tblAccountingOrderLinesCustomerFlowersInventory(AccountingOrderLinesCustomerFlowerInventoryId, AccountingOrderLinesCustomerInventoryId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Stems, DateCreated) "
                    sql += " VALUES ("
                    sql += accountingOrderLinesCustomerFlowersInventoryId.ToString & ","
                    sql += accountingOrderLinesCustomerInventoryId.ToString & ","
                    sql += AccountingOrderLinesCustomerFlowersInventory.FlowerTypeId.ToString & ","
                    sql += AccountingOrderLinesCustomerFlowersInventory.FlowerGradeId.ToString & ","
                    sql += AccountingOrderLinesCustomerFlowersInventory.FlowerColorId.ToString & ","
                    sql += AccountingOrderLinesCustomerFlowersInventory.FlowerVarietyId.ToString & ","
                    sql += AccountingOrderLinesCustomerFlowersInventory.Stems.ToString & ","
                    sql += "GETDATE())"

                    _Command.CommandText = sql

                    _Command.ExecuteNonQuery()
                Next
            Next
            ' The commit runs only after every parent and child insert has succeeded.
            trans.Commit()
        Catch ex As Exception
            ' A failure at any row rolls back all rows inserted so far in this call.
            trans.Rollback()
            Throw ex
        Finally
            _Connection.Close()
            trans.Dispose()
            _Connection.Dispose()
            _Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new invoice for the credit and debit adjustments of one customer, one DueDate
    ''' calendar day and one claim number. The steps are: insert the invoice header, tag the
    ''' matching adjustments with the invoice number, read the tagged rows back as invoice lines,
    ''' and save the full invoice. All of it runs in one transaction.
    ''' </summary>
    Public Sub InvoiceCreditAndDebitAdjustmentByCustomerAndDate(ThinInvoice As ThinInvoice, ClaimNumber As String)
        Dim _Command As New SqlCommand()
        Dim StrSql As String
        Dim Trans As SqlTransaction = Nothing
        Dim Invoice As New Invoice
        Dim InvoiceLine As New InvoiceLine

        Try
            _Command.Connection = New SqlConnection(ConnString)
            _Command.Connection.Open()
            Trans = _Command.Connection.BeginTransaction
            _Command.Transaction = Trans

            ' Only unsaved invoices (Id -1) are accepted. For example, Id 42 produces the message
            ' "Inv#: 000042".
            If ThinInvoice.Id <> -1 Then
                Throw New Exception("You cannot invoice over an existing invoice Inv#: " + ThinInvoice.Id.ToString("#000000"))
            End If

            ' Because _Command is passed, the header insert runs inside this transaction. The
            ' returned object carries the new invoice number in both Id and Invoice.
            ThinInvoice = SaveThinInvoice(ThinInvoice, _Command)

            'Assign to fullObject
            FillFromThinObject(ThinInvoice, Invoice)

            'Update Flag on datasets invoiced
            StrSql = "  UPDATE tblCreditAndDebitAdjustments SET InvoiceTypeId = " & ThinInvoice.InvoiceTypeId.ToString & ","
            ' The Invoice column is set to ThinInvoice.Id, which InsertThinInvoice made equal to
            ' the invoice number.
            StrSql += "  Invoice = " + ThinInvoice.Id.ToString
            StrSql += "  WHERE CustomerId = " + FormatSQLString(ThinInvoice.Customer.Id)
            ' Year, month and day are compared separately, so a ClaimDate at any time of day on
            ' the DueDate's calendar day matches.
            StrSql += "  AND YEAR(ClaimDate) = " + ThinInvoice.DueDate.Year.ToString
            StrSql += "  AND MONTH(ClaimDate) = " + ThinInvoice.DueDate.Month.ToString
            StrSql += "  AND DAY(ClaimDate) = " + ThinInvoice.DueDate.Day.ToString
            StrSql += "  AND ClaimNumber = @ClaimNumber"
            ' Only adjustments not yet attached to an invoice are tagged, so rows already invoiced
            ' are never moved to this one.
            StrSql += "  AND Invoice IS NULL "
            ' Only the claim number goes in as a parameter, trimmed of surrounding spaces. It is
            ' removed again after the UPDATE, so later statements on the shared _Command do not
            ' carry it.
            Dim ClaimNumberParameter As SqlParameter = _Command.Parameters.AddWithValue("@ClaimNumber", ClaimNumber.Trim)
            _Command.CommandText = StrSql
            _Command.ExecuteNonQuery()
            _Command.Parameters.Remove(ClaimNumberParameter)

            'Load from datasets invoiced
            Dim Row As DataRow
            ' Reads back every adjustment row whose Invoice column now holds this invoice number,
            ' on the same command and therefore the same transaction.
            StrSql = " SELECT * from tblCreditAndDebitAdjustments WHERE Invoice = " + ThinInvoice.Id.ToString
            Dim _dataTable As DataTable = GetDataTable(StrSql, _Command)
            If _dataTable.Rows.Count > 0 Then
                For Each Row In _dataTable.Rows
                    InvoiceLine.Invoice = ThinInvoice.Id
                    InvoiceLine.InvoiceTypeId = ThinInvoice.InvoiceTypeId
                    ' Each adjustment becomes one invoice line at exchange rate 1, priced in the
                    ' currency and unit price stored on the adjustment.
                    InvoiceLine.ExchangeRate = 1
                    InvoiceLine.CurrencyCode = Row("CurrencyCode")
                    InvoiceLine.ProductCode = Row("ItemCode")
                    InvoiceLine.Name = Row("ItemDescription")
                    InvoiceLine.UnitOfMeasureCode = Row("UoM")
                    InvoiceLine.Units = CDec(Row("Quantity"))
                    InvoiceLine.UnitsCost = CDec(Row("UnitPrice"))
                    InvoiceLine.CreditAndDebitAdjustmentId = CInt(Row("AdjustmentId"))
                    Invoice.Lines.Add(InvoiceLine)
                    ' A fresh InvoiceLine is created after each Add, so every list entry is a
                    ' distinct object and not the same instance overwritten.
                    InvoiceLine = New InvoiceLine
                Next
            End If

            ' SaveInvoice gets the same command, so the lines are saved in the transaction that
            ' inserted the header and tagged the adjustments.
            SaveInvoice(Invoice, _Command)
            Trans.Commit()
        Catch ex As Exception
            ' SqlTransaction.Connection becomes Nothing once the transaction has been committed or
            ' rolled back. This check skips a second rollback, for example when InsertThinInvoice
            ' has already rolled back the caller's transaction.
            If Trans.Connection IsNot Nothing Then
                Trans.Rollback()
            End If
            ' Rethrows with the original stack trace.
            Throw
        Finally
            _Command.Connection.Close()
            _Command.Dispose()
        End Try
    End Sub
#Region " Invoices "

    ''' <summary>
    ''' Chooses insert or update on the same Id -1 rule used elsewhere in this class. When given,
    ''' _Command makes the work join the caller's connection and transaction.
    ''' </summary>
    Public Function SaveThinInvoice(ByVal ThinInvoice As ThinInvoice, Optional ByVal _Command As SqlCommand = Nothing) As ThinInvoice
        If ThinInvoice.Id = -1 Then 'insert
            Return InsertThinInvoice(ThinInvoice, _Command)
        Else
            Return UpdateThinInvoice(ThinInvoice, _Command)
        End If
    End Function

    ''' <summary>
    ''' Inserts an invoice header, either on the caller's command or on a connection it opens and
    ''' closes itself. ThinInvoice is ByRef and is reassigned to its DeepClone, so the caller's
    ''' variable also ends up referring to the returned object.
    ''' </summary>
    Protected Function InsertThinInvoice(ByRef ThinInvoice As ThinInvoice, ByRef _Command As SqlCommand) As ThinInvoice
        Dim UseInvoiceNumberUniqueKey As Boolean
        Dim _CurrentCommand As New SqlCommand

        ThinInvoice = ThinInvoice.DeepClone

        ' With a caller's command, the caller owns the connection and transaction. Otherwise a
        ' private connection is opened here and released in Finally.
        If Not _Command Is Nothing Then
            _CurrentCommand = _Command
        Else
            _CurrentCommand.Connection = New SqlConnection(ConnString)
            _CurrentCommand.Connection.Open()
        End If

        Try
            Dim accountingSettings As DataRow
            Dim InvoiceNumber As Integer
            Dim sql As String
            ' Invoice -1 means no invoice number was chosen yet, so one is generated. Any other
            ' value is inserted as given.
            If ThinInvoice.Invoice = -1 Then
                Dim _dbManagerSettings As New JalriNo.DataAccess.DBManagerSettings(connectionString)
                accountingSettings = _dbManagerSettings.GetAccountingSettings(Nothing)

                ' The setting is parsed from its text. Boolean.Parse accepts "True" or "False" in
                ' any letter case and throws on any other text.
                If Boolean.Parse(CType(accountingSettings("UseInvoiceNumberUniqueKey"), String)) = True Then
                    UseInvoiceNumberUniqueKey = True
                End If

                If UseInvoiceNumberUniqueKey Then
                    ' When the setting is on, GetNextID gets only the table and column. Otherwise
                    ' it also gets the InvoiceTypeId column and this invoice's type.
                    InvoiceNumber = GetNextID("tblInvoices", "Invoice")
                Else
                    InvoiceNumber = GetNextID("tblInvoices", "Invoice", "InvoiceTypeId", ThinInvoice.InvoiceTypeId.ToString)
                End If
            Else
                InvoiceNumber = ThinInvoice.Invoice
            End If

            ' The same number is written to the Invoice column and then used as the object's Id,
            ' so after an insert Id and Invoice are equal.
            sql = " INSERT INTO TblInvoices (InvoiceTypeId,Invoice,Duedate,TotalAmount,CustomerId,ShipToId,CreatedBy,DateInvoiced,InvoicedBy) VALUES ("
            sql += FormatSQLString(ThinInvoice.InvoiceTypeId) + ","
            sql += FormatSQLString(InvoiceNumber) + ","
            sql += FormatSQLString(ThinInvoice.DueDate) + ","
            sql += FormatSQLString(ThinInvoice.TotalAmount) + ","
            sql += FormatSQLString(ThinInvoice.Customer.Id) + ","
            sql += FormatSQLString(ThinInvoice.ShipToId) + ","
            sql += FormatSQLString(ThinInvoice.CreatedBy) + ","
            sql += FormatSQLString(ThinInvoice.DateInvoiced) + ","
            sql += FormatSQLString(ThinInvoice.InvoiceBy) + ")"

            _CurrentCommand.CommandText = sql
            _CurrentCommand.ExecuteNonQuery()

            ThinInvoice.Id = InvoiceNumber
            ThinInvoice.Invoice = InvoiceNumber

        Catch ex As Exception
            ' With a caller's command, the caller's whole transaction is rolled back here before
            ' rethrowing. Everything the caller did earlier in that transaction is undone, not
            ' only this insert.
            If Not _Command Is Nothing Then
                _Command.Transaction.Rollback()

            End If
            Throw ex
        Finally
            ' Only a connection opened by this method is closed. A caller's command and connection
            ' are left open for the caller to finish.
            If _Command Is Nothing Then
                _CurrentCommand.Connection.Close()
                _CurrentCommand.Connection.Dispose()
                _CurrentCommand.Dispose()
            End If

        End Try

        Return ThinInvoice

    End Function

#End Region

End Class
