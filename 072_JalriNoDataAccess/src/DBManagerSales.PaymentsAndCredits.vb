' Applies customer payments and credits to invoices inside one SQL transaction per call, writing
' payment rows, per-order-line and per-PO-line allocation rows, invoice TotalPaid increases and
' customer OpenCredit changes. ApplyPayment spends a running payment total across invoices in
' order and books any remainder as open credit on the last invoice. ApplyPaymentByLines handles
' each entry on its own and turns each invoice's overpayment into open credit at once. ApplyCredit
' applies a single credit to one invoice. Each method reuses one SqlCommand for every statement:
' it reads the invoice balance and order first, then inserts the payment row and uses its
' SCOPE_IDENTITY to link child rows. Reference number, comments and user text go through
' SetPaymentTextParameter, while numbers, ids and the date are formatted with the invariant
' culture into the SQL text, and modification report items for invoices that have an order are
' saved through the same command before commit.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Spends one payment amount across a list of invoice entries in order, all within one
    ''' transaction. If any entry asks for more than its invoice balance, it rolls back and raises
    ''' an exception. Money left after the loop becomes open credit on the last invoice processed
    ''' unless PaymentType is 1.
    ''' </summary>
    Public Sub ApplyPayment(ByVal CustomerId As Integer, ByVal RefNumber As String, ByVal PaymentType As Integer, ByVal Payment As Double, ByVal Payments As List(Of Payment), ByVal Comments As String, ByVal ReferenceDate As Date, Optional ByVal UserTransaction As String = Nothing)
        Dim strSQL As String
        Dim i As Integer
        Dim RealBalance As Double
        Dim PayAmount As Double
        Dim LastInvoice As Integer
        Dim LastInvoiceType As Integer
        ' The connection, command and transaction live for the whole call and are disposed in
        ' Finally; every statement below shares cm so that it runs inside t.
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim t As SqlTransaction
        ' The reference date is written as ISO 8601 text with the invariant culture, so SQL Server
        ' reads it the same way whatever the server's language or date format settings.
        Dim PayoffStr As String = ReferenceDate.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Dim IsNullOrderId As Object, OrderId As Integer?
        Dim ModificationReport As New List(Of ModificationReportItem)
        ' The formatted date text is passed through FormatSQLString and then concatenated into the
        ' INSERT statements, unlike the text values that are sent as parameters.
        PayoffStr = FormatSQLString(PayoffStr)
        cn.Open()
        ' The transaction is committed only after all inserts, updates and the report save
        ' succeed.
        t = cn.BeginTransaction
        With cm
            .Connection = cn
            .Transaction = t
            .CommandType = CommandType.Text
        End With
        Try
            ' With Payments Nothing, nothing is written and the empty transaction is committed.
            If Payments IsNot Nothing Then
                i = 0
                ' The loop stops when the remaining Payment, rounded to cents, reaches zero or the
                ' list ends, so entries after the money runs out are not touched. Example: Payment
                ' 100 with entries of 100 and 30 applies only the first.
                While Math.Round(Payment, 2) > 0 AndAlso i < Payments.Count
                    '###########################################################
                    '##         GETS AND SETS THE REAL BALANCE                ##
                    '###########################################################
                    strSQL = "SELECT Balance FROM qryInvoices WHERE InvoiceTypeId = " & Payments(i).InvoiceTypeId.ToString
                    strSQL &= " AND Invoice = " & Payments(i).Invoice.ToString
                    cm.CommandText = strSQL
                    ' If no invoice row matches, ExecuteScalar gives Nothing and CDbl yields 0,
                    ' which makes any positive amount fail the check below; a DBNull balance makes
                    ' CDbl throw.
                    RealBalance = Math.Round(CDbl(cm.ExecuteScalar), 2)
                    strSQL = "SELECT OrderId FROM qryInvoices WHERE InvoiceTypeId = " & Payments(i).InvoiceTypeId.ToString
                    strSQL &= " AND Invoice = " & Payments(i).Invoice.ToString
                    cm.CommandText = strSQL
                    ' OrderId ends up Nothing both when the column is NULL and when no row
                    ' matches, since CType of Nothing to Integer? gives Nothing.
                    IsNullOrderId = cm.ExecuteScalar
                    If IsNullOrderId Is DBNull.Value Then
                        OrderId = Nothing
                    Else
                        OrderId = CType(IsNullOrderId, Integer?)
                    End If
                    ' An entry asking for more than the rounded balance aborts the whole call, and
                    ' the Catch block rolls back everything applied so far.
                    If RealBalance < Payments(i).Amount Then
                        Throw New Exception("Balance less than payment amount. Inv# :" & Payments(i).Invoice)
                    End If
                    ' Because larger amounts already threw, this branch is taken only when the
                    ' amount equals the balance; otherwise the amount rounded to cents is used.
                    ' Example: balance 100.00 and amount 99.996 give PayAmount 100.00.
                    If Payments(i).Amount >= RealBalance Then
                        PayAmount = RealBalance
                    Else
                        PayAmount = Math.Round(Payments(i).Amount, 2)
                    End If
                    '########################################################
                    '##       Apply payment  audit(Modification Changes)	        ##
                    '########################################################
                    If PaymentType = 1 Then
                        'Update Balance and total invoices
                        strSQL = "UPDATE tblCustomers SET OpenCredit = OpenCredit - " & PayAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        ' With PaymentType 1 the payment is drawn from the customer's open credit,
                        ' so OpenCredit drops by each applied amount and no leftover credit is
                        ' created after the loop.
                        strSQL &= " WHERE CustomerId = " & CustomerId.ToString
                        cm.CommandText = strSQL
                        cm.ExecuteNonQuery()
                    End If
                    ' The applied row uses AccountType 2. PaymentDate is computed on the server
                    ' from GETUTCDATE through dbo.GetDateApplyingOffsetTimeZone, while
                    ' ReferenceDate is the caller's date.
                    strSQL = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, UserTransaction) VALUES "
                    strSQL &= "(" & Payments(i).InvoiceTypeId.ToString & "," & Payments(i).Invoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & PayoffStr & ",@RefNumber"
                    strSQL &= "," & PaymentType.ToString & ",2," & PayAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",@Comments,@UserTransaction)"
                    cm.CommandText = strSQL
                    ' The parameters are replaced on each pass because cm is reused for every
                    ' entry and statement.
                    SetPaymentTextParameter(cm, "@RefNumber", RefNumber)
                    SetPaymentTextParameter(cm, "@Comments", Comments)
                    SetPaymentTextParameter(cm, "@UserTransaction", UserTransaction)
                    ' CommandText is reset with the SCOPE_IDENTITY query appended, so the batch
                    ' returns the id of the row just inserted; lastId links the order-line rows
                    ' below to this payment.
                    cm.CommandText = strSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int)"
                    Dim lastId As Integer = CType(cm.ExecuteScalar, Integer)
                    ' The report item records the applied amount as currency; it is only collected
                    ' here and saved once after the loop.
                    If OrderId IsNot Nothing Then
                        Dim ori As New ModificationReportItem
                        ori.Id = OrderId
                        ori.CreatedBy = UserTransaction
                        ori.FieldName = "Payment"
                        ori.NewValue = FormatCurrency(PayAmount, 2)
                        ModificationReport.Add(ori)
                    End If
                    'Update Balance and total invoices
                    strSQL = "UPDATE tblInvoices SET "
                    ' TotalPaid grows by the same PayAmount written to the payment row, which
                    ' keeps the two in step.
                    strSQL &= " TotalPaid = TotalPaid + " & PayAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= " WHERE InvoiceTypeId = " & Payments(i).InvoiceTypeId.ToString
                    strSQL &= " AND Invoice = " & Payments(i).Invoice.ToString
                    cm.CommandText = strSQL
                    cm.ExecuteNonQuery()

                    ' Order-line allocations of zero or less are skipped. Positive amounts are
                    ' rounded to cents in place on the caller's objects before they are written.
                    For Each oPayment As OrderLinePayment In Payments(i).OrderLinePayments
                        If oPayment.Amount > 0 Then
                            oPayment.Amount = Math.Round(oPayment.Amount, 2)
                            strSQL = "INSERT INTO tblInvoicePaymentsAndOrderLines (PaymentId, OrderLineId, StoreId, Amount) VALUES "
                            strSQL &= "(" & lastId.ToString & "," & oPayment.OrderLineId.ToString & ","
                            ' A StoreId of -1 is written as SQL NULL.
                            If oPayment.StoreId = -1 Then
                                strSQL &= "NULL,"
                            Else
                                strSQL &= oPayment.StoreId.ToString & ","
                            End If
                            strSQL &= oPayment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                            ' Each order-line row's own identity becomes the parent id of its PO
                            ' invoice line rows.
                            cm.CommandText = strSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int)"

                            'Get the last ID
                            Dim LastOrderLinePaymentId As Integer = CType(cm.ExecuteScalar, Integer)

                            'Now the PO Invoice Line payments
                            For Each PoLinePayment As InvoicedPOLinePayment In oPayment.InvoicedPOLinePayments
                                ' PO line allocations follow the same rule: only positive amounts
                                ' are written, rounded in place.
                                If PoLinePayment.Amount > 0 Then
                                    PoLinePayment.Amount = Math.Round(PoLinePayment.Amount, 2)
                                    strSQL = "INSERT INTO tblInvoicePaymentsAndInvoicedPOLines (OrderLinePaymentId, POInvoiceId, POInvoiceLineId, Amount) VALUES "
                                    strSQL &= "(" & LastOrderLinePaymentId.ToString & "," & PoLinePayment.POInvoiceId.ToString & "," & PoLinePayment.POInvoiceLineId.ToString & "," & PoLinePayment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                                    cm.CommandText = strSQL
                                    cm.ExecuteNonQuery()
                                End If
                            Next
                        End If
                    Next
                    ' The last processed invoice is remembered so that any leftover credit after
                    ' the loop is booked against it.
                    LastInvoice = Payments(i).Invoice
                    LastInvoiceType = Payments(i).InvoiceTypeId
                    ' Payment can go negative when the entries add up to more than it; the loop
                    ' condition then ends processing.
                    Payment = Payment - PayAmount
                    i += 1
                End While
                ' Leftover credit is created only for payment types other than 1. Example: Payment
                ' 150 with entries of 100 and 30 leaves 20, which is inserted as an AccountType 1
                ' row on the second invoice and added to OpenCredit.
                If Math.Round(Payment, 2) > 0 And (Not (PaymentType = 1)) Then ' there is a credit
                    Payment = Math.Round(Payment, 2)
                    strSQL = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments) VALUES "
                    strSQL &= "(" & LastInvoiceType.ToString & "," & LastInvoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & PayoffStr & ",@RefNumber"
                    strSQL &= "," & PaymentType.ToString & ",1," & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",@Comments)"
                    cm.CommandText = strSQL
                    SetPaymentTextParameter(cm, "@RefNumber", RefNumber)
                    SetPaymentTextParameter(cm, "@Comments", Comments)
                    cm.ExecuteNonQuery()

                    'Update Balance and total invoices
                    strSQL = "UPDATE tblCustomers SET OpenCredit = OpenCredit + " & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= " WHERE CustomerId = " & CustomerId.ToString
                    ' This Open Credit report item uses the OrderId of the last invoice read in
                    ' the loop.
                    If OrderId IsNot Nothing Then
                        Dim ori As New ModificationReportItem
                        ori.Id = OrderId
                        ori.CreatedBy = UserTransaction
                        ori.FieldName = "Open Credit"
                        ori.NewValue = FormatCurrency(Payment, 2)
                        ModificationReport.Add(ori)
                    End If

                    cm.CommandText = strSQL
                    cm.ExecuteNonQuery()
                End If
            End If
            ' The collected report items are saved when any invoice processed has an order.
            If ModificationReport.Count > 0 Then
                ' The report items are written through cm, so they share the transaction and roll
                ' back with the rest.
                SaveModificationReportItems(ModificationReport, cm)
            End If
            t.Commit()
        Catch ex As Exception
            ' Rollback undoes every insert and balance update; the last SQL text built is attached
            ' to the exception data under SQLString before it is rethrown.
            t.Rollback()
            ex.Data.Add("SQLString", strSQL)
            Throw ex
        Finally
            ' Cleanup runs on success and on failure alike.
            cn.Close()
            t.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Processes every entry regardless of the Payment total. Any overpayment on an invoice becomes
    ''' open credit for that invoice immediately, before its applied row is written.
    ''' </summary>
    Public Sub ApplyPaymentByLines(ByVal CustomerId As Integer, ByVal RefNumber As String, ByVal PaymentType As Integer, ByVal Payment As Double, ByVal Payments As List(Of Payment),
                          ByVal Comments As String, ByVal ReferenceDate As Date, ByVal CustomerGroupId As Integer, Optional ByVal UserTransaction As String = "NULL")
        ' The default UserTransaction is the text NULL. In the parameters below it becomes a
        ' database NULL and Nothing becomes an empty string, but the report items receive the
        ' value as passed.
        Dim strSQL As String
        Dim i As Integer
        Dim RealBalance As Double
        Dim PayAmount As Double
        Dim PayoffAmount As Double
        Dim LastInvoice As Integer
        Dim LastInvoiceType As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim t As SqlTransaction
        Dim PayoffStr As String = ReferenceDate.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Dim IsNullOrderId As Object, OrderId As Integer?
        Dim ModificationReport As New List(Of ModificationReportItem)

        PayoffStr = FormatSQLString(PayoffStr)
        cn.Open()
        t = cn.BeginTransaction
        With cm
            .Connection = cn
            .Transaction = t
            .CommandType = CommandType.Text
            ' A 900-second timeout applies to every statement, because one command runs them all.
            .CommandTimeout = 900
        End With
        Try
            If Payments IsNot Nothing Then
                i = 0
                While i < Payments.Count
                    '###########################################################
                    '##         GETS AND SETS THE REAL BALANCE                ##
                    '###########################################################
                    strSQL = "SELECT Balance FROM qryInvoices WHERE InvoiceTypeId = " & Payments(i).InvoiceTypeId.ToString
                    strSQL &= " AND Invoice = " & Payments(i).Invoice.ToString
                    cm.CommandText = strSQL
                    RealBalance = Math.Round(CDbl(cm.ExecuteScalar), 2)
                    ' OrderId is read from tblInvoices here, while the balance still comes from
                    ' qryInvoices.
                    strSQL = "SELECT OrderId FROM tblInvoices WHERE InvoiceTypeId = " & Payments(i).InvoiceTypeId.ToString
                    strSQL &= " AND Invoice = " & Payments(i).Invoice.ToString
                    cm.CommandText = strSQL
                    IsNullOrderId = cm.ExecuteScalar
                    If IsNullOrderId Is DBNull.Value Then
                        OrderId = Nothing
                    Else
                        OrderId = CType(IsNullOrderId, Integer?)
                    End If
                    ' An amount above the balance is not an error here: the balance is applied and
                    ' the excess becomes PayoffAmount. Example: amount 120 and balance 100 give
                    ' PayAmount 100 and PayoffAmount 20.
                    If Payments(i).Amount > RealBalance Then
                        PayAmount = RealBalance
                        LastInvoice = Payments(i).Invoice
                        LastInvoiceType = Payments(i).InvoiceTypeId
                        PayoffAmount = Payments(i).Amount - RealBalance
                        ' With PaymentType 1 the excess is computed but nothing is written for it;
                        ' only the balance is applied and taken from OpenCredit below.
                        If Not (PaymentType = 1) Then ' there is a credit
                            PayoffAmount = Math.Round(PayoffAmount, 2)
                            strSQL = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, UserTransaction) VALUES "
                            strSQL &= "(" & LastInvoiceType.ToString & "," & LastInvoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & PayoffStr & ",@RefNumber"
                            strSQL &= "," & PaymentType.ToString & ",1," & PayoffAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",@Comments,@UserTransaction)"
                            cm.CommandText = strSQL
                            SetPaymentTextParameter(cm, "@RefNumber", RefNumber)
                            SetPaymentTextParameter(cm, "@Comments", Comments)
                            ' The text NULL maps to a database NULL through the helper, and
                            ' Nothing maps to an empty string.
                            SetPaymentTextParameter(cm, "@UserTransaction", If(UserTransaction = "NULL", Nothing, If(UserTransaction, String.Empty)))
                            cm.ExecuteNonQuery()

                            'Update Balance and total invoices
                            strSQL = "UPDATE tblCustomers SET OpenCredit = OpenCredit + " & PayoffAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            strSQL &= " WHERE CustomerId = " & CustomerId.ToString
                            cm.CommandText = strSQL
                            cm.ExecuteNonQuery()
                            If OrderId IsNot Nothing Then
                                Dim ori As New ModificationReportItem
                                ori.Id = OrderId
                                ori.CreatedBy = UserTransaction
                                ori.FieldName = "Open Credit"
                                ori.NewValue = FormatCurrency(PayoffAmount, 2)
                                ModificationReport.Add(ori)
                            End If
                        End If
                    Else
                        ' Amounts up to the balance are applied as given, rounded to cents.
                        PayAmount = Math.Round(Payments(i).Amount, 2)
                    End If
                    '########################################################
                    '##       Apply payment  audit(Modification Changes)	        ##
                    '########################################################
                    If PaymentType = 1 Then
                        'Update Balance and total invoices
                        strSQL = "UPDATE tblCustomers SET OpenCredit = OpenCredit - " & PayAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        ' For PaymentType 1 the applied amount, capped at the balance, is taken
                        ' from the customer's OpenCredit.
                        strSQL &= " WHERE CustomerId = " & CustomerId.ToString
                        cm.CommandText = strSQL
                        cm.ExecuteNonQuery()

                    End If
                    strSQL = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, UserTransaction) VALUES "
                    strSQL &= "(" & Payments(i).InvoiceTypeId.ToString & "," & Payments(i).Invoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & PayoffStr & ",@RefNumber"
                    strSQL &= "," & PaymentType.ToString & ",2," & PayAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",@Comments,@UserTransaction)"
                    ' The identity query is appended before the parameters are set; the order does
                    ' not matter because nothing runs until ExecuteScalar.
                    cm.CommandText = strSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int)"
                    SetPaymentTextParameter(cm, "@RefNumber", RefNumber)
                    SetPaymentTextParameter(cm, "@Comments", Comments)
                    SetPaymentTextParameter(cm, "@UserTransaction", If(UserTransaction = "NULL", Nothing, If(UserTransaction, String.Empty)))
                    Dim lastId As Integer = CType(cm.ExecuteScalar, Integer)

                    'Update Balance and total invoices
                    strSQL = "UPDATE tblInvoices SET "
                    strSQL &= " TotalPaid = TotalPaid + " & PayAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= " WHERE InvoiceTypeId = " & Payments(i).InvoiceTypeId.ToString
                    strSQL &= " AND Invoice = " & Payments(i).Invoice.ToString
                    cm.CommandText = strSQL
                    cm.ExecuteNonQuery()

                    ' Allocation rows are written as in ApplyPayment: positive amounts only,
                    ' rounded in place and linked to lastId.
                    For Each oPayment As OrderLinePayment In Payments(i).OrderLinePayments
                        If oPayment.Amount > 0 Then
                            oPayment.Amount = Math.Round(oPayment.Amount, 2)
                            strSQL = "INSERT INTO tblInvoicePaymentsAndOrderLines (PaymentId, OrderLineId, StoreId, Amount) VALUES "
                            strSQL &= "(" & lastId.ToString & "," & oPayment.OrderLineId.ToString & ","
                            If oPayment.StoreId = -1 Then
                                strSQL &= "NULL,"
                            Else
                                strSQL &= oPayment.StoreId.ToString & ","
                            End If
                            strSQL &= oPayment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                            cm.CommandText = strSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int)"

                            'Get the last ID
                            Dim LastOrderLinePaymentId As Integer = CType(cm.ExecuteScalar, Integer)

                            'Now the PO Invoice Line payments
                            For Each PoLinePayment As InvoicedPOLinePayment In oPayment.InvoicedPOLinePayments
                                If PoLinePayment.Amount > 0 Then
                                    PoLinePayment.Amount = Math.Round(PoLinePayment.Amount, 2)
                                    strSQL = "INSERT INTO tblInvoicePaymentsAndInvoicedPOLines (OrderLinePaymentId, POInvoiceId, POInvoiceLineId, Amount) VALUES "
                                    strSQL &= "(" & LastOrderLinePaymentId.ToString & "," & PoLinePayment.POInvoiceId.ToString & "," & PoLinePayment.POInvoiceLineId.ToString & "," & PoLinePayment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                                    cm.CommandText = strSQL
                                    cm.ExecuteNonQuery()
                                End If
                            Next
                        End If
                    Next
                    ' The Payment item joins any Open Credit item added above for the same
                    ' invoice, so both are saved within this iteration.
                    If OrderId IsNot Nothing Then
                        Dim ori As New ModificationReportItem
                        ori.Id = OrderId
                        ori.CreatedBy = UserTransaction
                        ori.FieldName = "Payment"
                        ori.NewValue = FormatCurrency(PayAmount, 2)
                        ModificationReport.Add(ori)
                        ' The report list is cleared after each save, so each call receives only
                        ' the items collected since the previous save.
                        SaveModificationReportItems(ModificationReport, cm)
                        ModificationReport.Clear()
                    End If

                    i += 1
                End While
            End If

            ' Commit happens only after every entry and every per-invoice report save has
            ' succeeded.
            t.Commit()
        Catch ex As Exception
            t.Rollback()
            ex.Data.Add("SQLString", strSQL)
            Throw ex
        Finally
            cn.Close()
            t.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Applies one credit to the invoice in Credit and reports success as a Boolean: any exception
    ''' rolls back and returns False instead of propagating. CreditAmount is capped at the invoice
    ''' balance; with EnableCreditsBiggerThanInvoice the part above the balance is also booked as
    ''' open credit for the customer.
    ''' </summary>
    Function ApplyCredit(ByVal CustomerId As Integer, ByVal RefNumber As String, ByVal CreditTypeId As Integer, ByVal CreditAmount As Double, ByVal Credit As Payment, ByVal Comments As String, ByVal ReferenceDate As Date, Optional EnableCreditsBiggerThanInvoice As Boolean = False, Optional ByVal UserTransaction As String = "NULL") As Boolean
        Dim strSQL As String
        Dim RealBalance As Double
        ' AuxType is the SubTypeId text placed in the SQL; it stays the literal NULL unless
        ' CreditTypeId is zero or more.
        Dim AuxType As String = "NULL"
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim t As SqlTransaction
        Dim PayOffDate As String = ReferenceDate.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Dim IsNullOrderId As Object, OrderId As Integer?
        Dim DifferentCreditAmount As Decimal
        Dim ModificationReport As New List(Of ModificationReportItem)

        ' Keeps the unrounded original amount.
        Dim CreditAmountBack As Decimal = New Decimal(CreditAmount)

        PayOffDate = FormatSQLString(PayOffDate)
        ' The credit amount is compared and written rounded to cents.
        CreditAmount = Math.Round(CreditAmount, 2)

        Try
            ' Open is inside Try, so a failed open leaves t as Nothing; the Catch and Finally
            ' blocks check for that.
            cn.Open()
            t = cn.BeginTransaction
            With cm
                .Connection = cn
                .Transaction = t
                .CommandType = CommandType.Text
                .CommandTimeout = 300
            End With

            '###########################################################
            '##         GETS AND SETS THE REAL BALANCE                ##
            '###########################################################
            strSQL = "SELECT Balance FROM qryInvoices WHERE InvoiceTypeId = " & Credit.InvoiceTypeId.ToString
            strSQL &= " AND Invoice = " & Credit.Invoice.ToString
            cm.CommandText = strSQL
            ' The balance is not rounded here, unlike in the payment methods.
            RealBalance = CDbl(cm.ExecuteScalar)

            'Get Order Id
            strSQL = "SELECT OrderId FROM tblInvoices WHERE InvoiceTypeId = " & Credit.InvoiceTypeId.ToString
            strSQL &= " AND Invoice = " & Credit.Invoice.ToString
            cm.CommandText = strSQL
            IsNullOrderId = cm.ExecuteScalar
            If IsNullOrderId Is DBNull.Value Then
                OrderId = Nothing
            Else
                OrderId = CType(IsNullOrderId, Integer?)
            End If

            '###########################################################
            '##             Prepare for open credit                   ##
            '###########################################################
            If EnableCreditsBiggerThanInvoice = False Then
                ' Without the option, the credit is capped at the balance. Example: credit 130 and
                ' balance 100 apply 100, and the other 30 is not written anywhere.
                If RealBalance < CreditAmount Then
                    CreditAmount = RealBalance
                End If
            Else
                If RealBalance < CreditAmount Then
                    ' With the option, the excess is kept as a Decimal and the applied amount is
                    ' reduced to the balance. Example: credit 130 and balance 100 give 30 of
                    ' excess and 100 applied.
                    DifferentCreditAmount = CreditAmount - RealBalance
                    CreditAmount = CreditAmount - DifferentCreditAmount
                End If
            End If

            ' Nothing is written when the capped amount is zero or below, and that includes the
            ' excess. For example, a zero balance with the option enabled writes no rows.
            If CreditAmount > 0 Then
                If CreditTypeId >= 0 Then
                    ' The Integer is converted to its text form by this assignment.
                    AuxType = CreditTypeId
                End If

                ' Writes the excess only when the rounded amount exceeds the balance.
                If EnableCreditsBiggerThanInvoice = True AndAlso DifferentCreditAmount > 0 Then

                    ' The excess row uses PaymentType 0 and AccountType 1, and the same amount is
                    ' added to the customer's OpenCredit.
                    strSQL = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, SubTypeId, UserTransaction) VALUES "
                    strSQL &= "(" & Credit.InvoiceTypeId.ToString & "," & Credit.Invoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & PayOffDate & ",@RefNumber"
                    strSQL &= ", 0, 1," & DifferentCreditAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",@Comments," & AuxType & ",@UserTransaction)"
                    cm.CommandText = strSQL
                    SetPaymentTextParameter(cm, "@RefNumber", RefNumber)
                    SetPaymentTextParameter(cm, "@Comments", Comments)
                    SetPaymentTextParameter(cm, "@UserTransaction", If(UserTransaction = "NULL", Nothing, If(UserTransaction, String.Empty)))
                    cm.ExecuteNonQuery()

                    strSQL = "UPDATE tblCustomers SET OpenCredit = OpenCredit + " & DifferentCreditAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= " WHERE CustomerId = " & CustomerId.ToString
                    cm.CommandText = strSQL
                    cm.ExecuteNonQuery()

                    ' The report item is added only when the invoice has an order.
                    If OrderId IsNot Nothing Then
                        Dim ori As New ModificationReportItem
                        ori.Id = OrderId.Value
                        ori.CreatedBy = UserTransaction
                        ori.FieldName = "Open Credit"
                        ori.NewValue = FormatCurrency(DifferentCreditAmount.ToString, 2)
                        ModificationReport.Add(ori)
                    End If

                End If

                ' The applied row uses PaymentType 0 and AccountType 0 with the capped amount; its
                ' identity links the order-line rows below.
                strSQL = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, SubTypeId, UserTransaction) VALUES "
                strSQL &= "(" & Credit.InvoiceTypeId.ToString & "," & Credit.Invoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & PayOffDate & ",@RefNumber"
                strSQL &= ", 0, 0," & CreditAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",@Comments," & AuxType & ",@UserTransaction)"

                cm.CommandText = strSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int)"
                SetPaymentTextParameter(cm, "@RefNumber", RefNumber)
                SetPaymentTextParameter(cm, "@Comments", Comments)
                SetPaymentTextParameter(cm, "@UserTransaction", If(UserTransaction = "NULL", Nothing, If(UserTransaction, String.Empty)))
                Dim lastId As Integer = CType(cm.ExecuteScalar, Integer)

                'Update Balance and total invoices
                strSQL = "UPDATE tblInvoices SET "
                ' TotalPaid grows only by the capped amount, not by the excess.
                strSQL &= " TotalPaid = TotalPaid + " & CreditAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " WHERE InvoiceTypeId = " & Credit.InvoiceTypeId.ToString
                strSQL &= " AND Invoice = " & Credit.Invoice.ToString
                cm.CommandText = strSQL
                cm.ExecuteNonQuery()

                ' Order-line and PO-line amounts are written as given, without the rounding that
                ' the payment methods apply.
                For Each oPayment As OrderLinePayment In Credit.OrderLinePayments
                    If oPayment.Amount > 0 Then
                        strSQL = "INSERT INTO tblInvoicePaymentsAndOrderLines (PaymentId, OrderLineId, StoreId, Amount) VALUES "
                        strSQL &= "(" & lastId.ToString & "," & oPayment.OrderLineId.ToString & ","
                        If oPayment.StoreId = -1 Then
                            strSQL &= "NULL,"
                        Else
                            strSQL &= oPayment.StoreId.ToString & ","
                        End If
                        strSQL &= oPayment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                        cm.CommandText = strSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int)"

                        'Get the last ID
                        Dim LastOrderLinePaymentId As Integer = CType(cm.ExecuteScalar, Integer)

                        'Now the PO Invoice Line payments
                        For Each PoLinePayment As InvoicedPOLinePayment In oPayment.InvoicedPOLinePayments
                            If PoLinePayment.Amount > 0 Then
                                strSQL = "INSERT INTO tblInvoicePaymentsAndInvoicedPOLines (OrderLinePaymentId, POInvoiceId, POInvoiceLineId, Amount) VALUES "
                                strSQL &= "(" & LastOrderLinePaymentId.ToString & "," & PoLinePayment.POInvoiceId.ToString & "," & PoLinePayment.POInvoiceLineId.ToString & "," & PoLinePayment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                                cm.CommandText = strSQL
                                cm.ExecuteNonQuery()
                            End If
                        Next
                    End If
                Next
            End If

            ' The Credits item is saved whenever the invoice has an order, even when nothing was
            ' applied; in that case it shows the capped amount, such as 0.
            If OrderId IsNot Nothing Then
                Dim ori As New ModificationReportItem
                ori.Id = OrderId
                ori.CreatedBy = UserTransaction
                ori.FieldName = "Credits"
                ori.NewValue = FormatCurrency(CreditAmount, 2)
                ModificationReport.Add(ori)
                SaveModificationReportItems(ModificationReport, cm)
            End If

            t.Commit()
            Return True

        Catch ex As Exception
            ' Errors are swallowed after rollback, so the caller only sees False.
            If t IsNot Nothing Then t.Rollback()
            Return False
        Finally
            cn.Close()
            If t IsNot Nothing Then t.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds a text value as an nvarchar(max) parameter and sends DBNull when the value is Nothing.
    ''' Any existing parameter with the same name is removed first, because each method reuses one
    ''' SqlCommand across loop passes and statements and each name must carry only its latest value.
    ''' </summary>
    Private Shared Sub SetPaymentTextParameter(ByVal cm As SqlCommand, ByVal name As String, ByVal value As String)
        If cm.Parameters.Contains(name) Then
            cm.Parameters.RemoveAt(name)
        End If
        cm.Parameters.Add(name, SqlDbType.NVarChar, -1).Value = If(value Is Nothing, CObj(DBNull.Value), value)
    End Sub

End Class
