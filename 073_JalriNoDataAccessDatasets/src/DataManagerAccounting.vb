Imports JalriNo.DataAccess.Datasets.DataManagerAccounting
Imports System.Data.SqlClient
Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon


    ''' <summary>
    ''' Fixed label lists shared by every instance; because the arrays are Public Shared and
    ''' mutable, a change to an element anywhere is seen by all callers.
    ''' </summary>
    Public Shared EDIPaymentStatuses As String() = New String() {"Pending", "Approved", "Applied"}
    Public Shared PaymentMethodsArray As String() = New String() {"Credit", "From Open Credit", "Cash", "Check", "Wire", "Discount"}
    Public Shared AccountTypesArray As String() = New String() {"Credit", "Open Credit", "Payment", "Discount"}

    ''' <summary>
    ''' Sums the P&amp;L columns of qryProfitAndLossStatement per production plant and customer
    ''' group, so each plant/group pair yields one row whose amounts cover every due date in the
    ''' range.
    ''' </summary>
    Public Function GetProfitAndLossStatementReport(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = " SELECT ProductionPlantId, ProductionPlant, CustomerGroupId, CustomerGroup, SUM(TotalAmount) AS TotalAmount, SUM(TotalShrinkAmount) AS TotalShrinkAmount, "
        Query &= " SUM(DeliveryAmount) as DeliveryAmount, SUM(SingleOrderFreight) AS SingleOrderFreight, "
        Query &= " SUM(MultiStoreFreight) AS MultiStoreFreight, SUM(TotalFreight) AS TotalFreight, "
        Query &= " SUM(FOBSales) AS FOBSales, SUM(CreditsAmount) AS CreditsAmount, SUM(DiscountsAmount) AS DiscountsAmount, SUM(NetSales) AS NetSales "
        ' DateFrom and DateTo must be date-only strings the server can parse, because " 00:00" and
        ' " 23:59" are appended to span whole days; the upper bound stops at minute 23:59 itself.
        Query &= " FROM qryProfitAndLossStatement WHERE Duedate >= '" & DateFrom & " 00:00' AND DueDate<='" & DateTo & " 23:59' "
        Query &= " GROUP BY ProductionPlantId, ProductionPlant, CustomerGroupId, CustomerGroup "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Returns plant ids with NickName exposed under the column name ProductionPlant, matching the
    ''' column name the report queries above use.
    ''' </summary>
    Public Function GetUsedProductionPlants() As DataTable
        Dim Query As String = ""

        Query = "SELECT ProductionPlantId, NickName AS ProductionPlant FROM qryProductionPlants "
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Returns one row per invoice line group with summed amounts and full boxes from the view,
    ''' plus the total already paid against that invoice.
    ''' </summary>
    Public Function GetOrderAndZALRINOInvoicesPaymentsByPONumber(ByVal PONumber As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal Customers As String) As DataTable
        Dim Query As String

        Query = " SELECT AccountNumber,Invoice,PONumber,DueDate,TotalAmount,TotalPaid,Balance,InvoiceId,InvDate,SUM(ZALRINOAmount) as ZALRINOAmount, SUM(ZALRINOFullBoxes) as ZALRINOBoxes, FullBoxes,"
        ' Correlated subquery: for each output row it sums Amount from
        ' qryZALRINOInvoiceAndPayments where both Invoice and InvoiceId match, and ISNULL turns
        ' "no payment rows" into 0 instead of NULL.
        Query &= "Paid = ISNULL((Select SUM(Amount)"
        Query &= "           From        qryZALRINOInvoiceAndPayments "
        Query &= "          Where Invoice = qryOrdersAndZALRINOInvoicesPaymentsStatusByPONumber.Invoice "
        Query &= "           And InvoiceId = qryOrdersAndZALRINOInvoicesPaymentsStatusByPONumber.InvoiceId),0),StoreOrderId        "
        Query &= " FROM qryOrdersAndZALRINOInvoicesPaymentsStatusByPONumber"
        Query &= " WHERE "
        ' An empty PONumber switches to the date-range search; a non-empty one ignores dates and
        ' customers entirely. Customers "-1" means no customer filter.
        If PONumber = "" Then
            Query &= " DueDate >= '" & DateFrom.ToString & "'"
            Query &= " AND DueDate <= '" & DateTo.ToString & "'"
            If Customers <> "-1" Then
                Query &= " AND CustomerId IN (" & Customers & ")"
            End If
        Else
            ' PONumber is placed inside IN (...) as given, so the caller must pass a ready-made
            ' comma-separated list, with quotes already around any text values.
            Query &= " PONumber IN (" & PONumber & ") "
        End If
        ' Every non-aggregated column in the SELECT appears here, so rows split only when one of
        ' these values differs; the two SUMs add up across the remaining view rows.
        Query &= " GROUP BY InvoiceId,AccountNumber,Invoice,PONumber,DueDate,TotalAmount,TotalPaid,Balance,InvDate,FullBoxes,StoreOrderId"
        Query &= " ORDER BY AccountNumber,Invoice"
        ' 900 (15 * 60) is passed as GetDataTable's second argument, unlike the one-argument calls
        ' elsewhere in this class.
        Return GetDataTable(Query, 15 * 60)
    End Function

    ''' <summary>
    ''' Builds an invoice-centred view: per invoice and store order it sums picked boxes and
    ''' amounts, and adds invoice-wide totals and payments through correlated subqueries.
    ''' </summary>
    Public Function GetOrderAndZALRINOInvoicesPaymentsByInvoice(ByVal InvoiceIds As String, DateFrom As Date, DateTo As Date, ByVal Customers As String) As DataTable
        Dim Query As String

        Query = " SELECT CustomerAccount,ZALRINOInvoiceId,InvDate, "
        ' These subqueries read tblInvoicedPOLines directly, so FullBoxes and InvAmount are totals
        ' for the whole invoice and repeat on every row of that invoice, while BoxesPicked and
        ' Amount are per group row.
        Query &= " FullBoxes = (Select SUM(FullBoxes) From tblInvoicedPOLines Where InvoiceId = ZALRINOInvoiceId), "
        Query &= " InvAmount = (Select SUM(TotalInvAmount) From tblInvoicedPOLines Where InvoiceId = ZALRINOInvoiceId), "
        Query &= " Paid = ISNULL((Select SUM(amount) From tblInvoicePaymentsAndInvoicedPOLines Where POInvoiceId = ZALRINOInvoiceId),0), "
        Query &= " AccountNumber, Invoice, PONumber, DueDate, SUM(FullBoxes) As BoxesPicked,SUM(Amount) AS Amount, StoreOrderId, "
        ' Same payment lookup as in the PONumber variant, but matched on this view's
        ' ZALRINOInvoiceId; ISNULL gives 0 when nothing has been paid.
        Query &= " JalsaRelPaid = IsNull((Select SUM(Amount) "
        Query &= "                      From qryZALRINOInvoiceAndPayments "
        Query &= "                      Where Invoice = qryShippingPickOrderLinesBoxesPickedAndZALRINOInvoiceLines.Invoice "
        Query &= "                      And InvoiceId = qryShippingPickOrderLinesBoxesPickedAndZALRINOInvoiceLines.ZALRINOInvoiceId),0), "
        Query &= " ISNULL(SUM(OrderFullBoxesAmount),0) AS OrderFullBoxesAmount"
        Query &= " FROM qryShippingPickOrderLinesBoxesPickedAndZALRINOInvoiceLines WHERE "
        If InvoiceIds = "" Then
            ' Dates are formatted as yyyyMMdd with the invariant culture, a form SQL Server reads
            ' the same way under any language or date-format setting, then padded to the first and
            ' last minute of the day.
            Query &= " InvDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
            Query &= " AND InvDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            If Customers <> "-1" Then
                Query &= " AND CustomerAccount IN (" & Customers & ")"
            End If
        Else
            ' InvoiceIds must be a comma-separated list of numeric ids; when given, the date and
            ' customer filters are skipped.
            Query &= " ZALRINOInvoiceId IN (" & InvoiceIds & ")"
        End If
        ' CustomerId is grouped on though not selected, so two customers sharing the other values
        ' still produce separate rows.
        Query &= " GROUP BY AccountNumber,Invoice,PONumber,DueDate,CustomerAccount,ZALRINOInvoiceId,InvDate,CustomerId,StoreOrderId "
        Query &= " ORDER BY CustomerAccount,ZALRINOInvoiceId"
        Return GetDataTable(Query, 15 * 60)
    End Function


    ''' <summary>
    ''' Here "-1", not an empty string, means "no PO filter", unlike the PONumber variant above.
    ''' </summary>
    Public Function GetOrderAndZALRINOInvoicesPaymentsByInvoiceZALRINO(ByVal PONumber As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal Customers As String) As DataTable
        Dim Query As String

        Query = " SELECT InvoiceId,SUM(TotalInvAmount) "
        Query &= " FROM tbl"
        Query &= " WHERE "
        If PONumber = "-1" Then
            Query &= " DueDate >= '" & DateFrom.ToString & "'"
            Query &= " AND DueDate <= '" & DateTo.ToString & "'"
            If Customers <> "-1" Then
                Query &= " AND CustomerId IN (" & Customers & ")"
            End If
        Else
            ' PONumber is compared as a single quoted value; doubling each apostrophe keeps a PO
            ' containing ' inside the literal.
            Query &= " PONumber = '" & PONumber.Replace("'", "''") & "'"
        End If
        Query &= " ORDER BY AccountNumber"
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' A null or empty CustomerAccounts returns every distinct account; otherwise the string goes
    ''' into IN (...) as given and must already be a quoted, comma-separated list.
    ''' </summary>
    Public Function GetZALRINOCustomerAccounts(ByVal CustomerAccounts As String) As DataTable
        Dim Query As String = ""

        Query = " SELECT DISTINCT CustomerAccount FROM tblInvoicedPOLines "
        If Not String.IsNullOrEmpty(CustomerAccounts) Then
            Query &= " WHERE CustomerAccount IN (" & CustomerAccounts & ") "
        End If

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Returns one row per account, invoice and invoice date with summed amount and full boxes,
    ''' limited to whole days from DateFrom through DateTo.
    ''' </summary>
    Public Function GetZALRINOInvoicesByCustomerAccount(ByVal CustomerAccount As String, DateFrom As Date, DateTo As Date) As DataTable
        Dim Query As String = " SELECT CustomerAccount, InvoiceId, InvDate, SUM(TotalInvAmount) AS Amount, " &
                              " SUM(FullBoxes) AS FullBoxes " &
                              " FROM tblInvoicedPOLines WHERE InvDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " &
                              " AND InvDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ' LIKE lets the caller pass % or _ wildcards for partial matches; without them it behaves
        ' as an exact match. Apostrophes are doubled to stay inside the literal.
        If Not String.IsNullOrEmpty(CustomerAccount) Then Query &= " AND CustomerAccount LIKE '" & Replace(CustomerAccount, "'", "''") & "' "
        Query &= " GROUP BY CustomerAccount, InvoiceId, InvDate " &
                 " ORDER BY CustomerAccount, InvoiceId, InvDate ASC"

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same shape as GetZALRINOInvoicesByCustomerAccount, but filters on an exact invoice id and a
    ''' list of accounts instead of a pattern.
    ''' </summary>
    Public Function GetZALRINOInvoices(ByVal CustomerAccounts As String, ByVal InvoiceId As Integer, DateFrom As Date, DateTo As Date) As DataTable
        Dim Query As String = " SELECT CustomerAccount, InvoiceId, InvDate, SUM(TotalInvAmount) AS Amount, " &
                              " SUM(FullBoxes) AS FullBoxes " &
                              " FROM tblInvoicedPOLines WHERE InvDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " &
                              " AND InvDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ' InvoiceId -1 means any invoice; any other value adds an exact match.
        If InvoiceId <> -1 Then Query &= " AND InvoiceId = " & InvoiceId.ToString
        If Not String.IsNullOrEmpty(CustomerAccounts) Then Query &= " AND CustomerAccount IN (" & CustomerAccounts & ") "
        Query &= " GROUP BY CustomerAccount, InvoiceId, InvDate " &
                 " ORDER BY CustomerAccount, InvoiceId, InvDate ASC"

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Breaks one invoice down by PO and store invoice, giving boxes picked and their share of the
    ''' invoice line cost.
    ''' </summary>
    Public Function GetStoreOrdersByZALRINOInvoice(ByVal ZALRINOInvoiceId As Integer) As DataTable
        ' Cost is boxes picked times the line's price per box: a line of 1000 for 50 boxes gives
        ' 20 per box, so 12 boxes picked cost 240.
        Dim Query As String = " SELECT PONumber, Invoice, DueDate, SUM(FullBoxes) AS FullBoxes, " &
                              " SUM(FullBoxes*(ZALRINOInvoiceLineTotalAmount/ZALRINOInvoiceLineFullBoxes)) AS FullBoxesCost " &
                              " FROM qryShippingPickOrderLinesBoxesPickedAndZALRINOInvoiceLines " &
                              " WHERE ZALRINOInvoiceId = " & ZALRINOInvoiceId.ToString &
                              " GROUP BY PONumber, Invoice, DueDate " &
                              " ORDER BY PONumber, Invoice ASC"

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Filters on ZALRINOInvoiceId but groups and returns InvoiceId from the joined view, one row
    ''' per account, invoice and date with summed full boxes.
    ''' </summary>
    Public Function GetZALRINOAndWebFlowerReport(ByVal ZALRINOInvoiceId As Integer) As DataTable
        Dim Query As String = " SELECT CustomerAccount, InvoiceId, InvDate, SUM(FullBoxes) AS FullBoxes " &
                              " FROM qryShippingPickOrderLinesBoxesPickedAndZALRINOInvoiceLinesAndZALRINOInvoiceLines " &
                              " WHERE ZALRINOInvoiceId = " & ZALRINOInvoiceId.ToString
        Query &= " GROUP BY CustomerAccount, InvoiceId, InvDate " &
                 " ORDER BY CustomerAccount, InvoiceId, InvDate ASC"

        Return GetDataTable(Query)
    End Function


    ''' <summary>
    ''' Filtered search over EDI payment transactions by paid date; "-1" for CustomerGroups or
    ''' CustomerIds skips that filter, and EDIPaymentStatus.All skips the status filter.
    ''' </summary>
    Public Function GetEDIPaymentsTransactions(ByVal Status As EDIPaymentStatus, ByVal CustomerGroups As String, ByVal CustomerIds As String, ByVal DatePaidFrom As String, ByVal DatePaidTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Query As String = "SELECT * FROM qryEDIPaymentsTransactions "
        Query = Query & " WHERE DatePaid >= '" & DatePaidFrom & " 00:00' AND DatePaid <= '" & DatePaidTo & " 23:59' "

        If CustomerGroups <> "-1" Then Query = Query & " AND CustomerGroupId IN (" & CustomerGroups & ") "
        If CustomerIds <> "-1" Then Query = Query & " AND CustomerId IN (" & CustomerIds & ") "
        ' The enum's integer value is compared with the view's numeric Status column.
        If Status <> EDIPaymentStatus.All Then Query = Query & " AND Status = " & CInt(Status)
        ' SortBy and SortMode are appended as given, so they must be a valid column expression and
        ' ASC or DESC.
        Query = Query & " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Looks up transactions by reference number using LIKE, so wildcards in ReferenceNumber widen
    ''' the match; apostrophes are doubled.
    ''' </summary>
    Public Function GetEDIPaymentsTransactions(ByVal ReferenceNumber As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Query As String = "SELECT * FROM qryEDIPaymentsTransactions "
        Query = Query & " WHERE TransactionRefNumber LIKE '" & Replace(ReferenceNumber, "'", "''") & "' "
        Query = Query & " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(Query)
    End Function
    Public Function GetEDIPaymentsTransactions(ByVal EDIPaymentId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Query As String = "SELECT * FROM qryEDIPaymentsTransactions "
        Query = Query & " WHERE EDIPaymentId = " & EDIPaymentId.ToString
        ' Rows are ordered by EDIPaymentId first, so SortBy only orders rows within the same
        ' payment.
        Query = Query & " ORDER BY EDIPaymentId, " & SortBy & " " & SortMode
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Returns EDI payment headers with the sum of their transactions' AmountPaid and a derived
    ''' Status, filtered by transaction date and optionally by status, group and customer.
    ''' </summary>
    Public Function GetEDIPayments(ByVal Status As EDIPaymentStatus, ByVal CustomerGroups As String, ByVal CustomerIds As String, ByVal TransactionDateFrom As String, ByVal TransactionDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Query As String = ""
        ' Status is '1' when the count of transactions with Status 1 equals the total count, else
        ' '0'; a payment with no transactions gives 0 = 0 and so reads as '1'.
        Query = " SELECT tblEDIPayments.*, TotalTransactionsAmount = (SELECT SUM(AmountPaid) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId),  " & _
                " Status = CASE WHEN (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.Status = 1 AND qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId) = " & _
                " (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId) THEN '1' ELSE '0' END "
        Query = Query & "FROM tblEDIPayments "
        Query = Query & " WHERE TransactionDate >='" & TransactionDateFrom & " 00:00' AND TransactionDate <='" & TransactionDateTo & " 23:59' "
        ' Applied keeps payments whose transactions all have Status 1; Pending keeps those with at
        ' least one Status 0 transaction; any other status adds no condition.
        If Status = EDIPaymentStatus.Applied Then
            Query = Query & " AND ((SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.Status = " & 1 & " AND qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId) = "
            Query = Query & " (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId)) "
        ElseIf Status = EDIPaymentStatus.Pending Then
            Query = Query & " AND ((SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.Status = " & 0 & " AND qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId) > 0) "
        End If

        ' A payment passes when at least one of its transactions belongs to a listed group or
        ' customer, even if its other transactions do not.
        If CustomerGroups <> "-1" Then Query = Query & " AND (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId AND qryEDIPaymentsTransactions.CustomerGroupId IN (" & CustomerGroups & ")) > 0 "
        If CustomerIds <> "-1" Then Query = Query & " AND (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId AND qryEDIPaymentsTransactions.CustomerId IN (" & CustomerIds & ")) > 0 "
        Query = Query & " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Header lookup by reference number with the same computed total and Status columns as the
    ''' filtered overload; LIKE allows wildcards.
    ''' </summary>
    Public Function GetEDIPayments(ByVal ReferenceNumber As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Query As String = " SELECT tblEDIPayments.*, TotalTransactionsAmount = (SELECT SUM(AmountPaid) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId), " & _
                              " Status = CASE WHEN (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.Status = 1 AND qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId) = " & _
                              " (SELECT COUNT(*) FROM qryEDIPaymentsTransactions WHERE qryEDIPaymentsTransactions.EDIPaymentId = tblEDIPayments.EDIPaymentId) THEN '1' ELSE '0' END "
        Query = Query & "FROM tblEDIPayments "
        Query = Query & " WHERE TransactionRefNumber LIKE '" & Replace(ReferenceNumber, "'", "''") & "' "
        Query = Query & " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(Query)
    End Function
    Public Function ApplyEDIPayment(ByVal TransactionId As Integer, ByVal Invoice As Integer, CustomerId As Integer, ByVal RefNumber As String, ByVal PaymentAmount As Double, ByVal Balance As Double, ByVal Comments As String) As Boolean
        Return ApplyEDIPayment(TransactionId, Invoice, CustomerId, RefNumber, PaymentAmount, Balance, Comments, Nothing)
    End Function
    ''' <summary>
    ''' Runs the ApplyEDIPayment stored procedure on its own connection and returns its scalar
    ''' result as the success flag; any exception yields False.
    ''' </summary>
    Public Function ApplyEDIPayment(ByVal TransactionId As Integer, ByVal Invoice As Integer, CustomerId As Integer, ByVal RefNumber As String, ByVal PaymentAmount As Double, ByVal Balance As Double, ByVal Comments As String, userId As Integer?) As Boolean
        Dim successful As Boolean = False

        ' The amount is made positive and rounded to cents before sending, so -50.456 is sent as
        ' 50.46.
        PaymentAmount = Math.Abs(PaymentAmount)
        PaymentAmount = Math.Round(PaymentAmount, 2)

        Dim AccountType As DataManagerAccounting.AccountType = DataManagerAccounting.AccountType.Payment

        Try
            Using oConn As SqlConnection = New SqlConnection(_strConn)
                Using oCmd As SqlCommand = New SqlCommand("[dbo].[ApplyEDIPayment]", oConn)
                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.Connection.Open()
                    oCmd.Parameters.AddWithValue("@TransactionId", TransactionId)
                    oCmd.Parameters.AddWithValue("@Invoice", Invoice)
                    oCmd.Parameters.AddWithValue("@CustomerId", CustomerId)
                    oCmd.Parameters.AddWithValue("@RefNumber", RefNumber)
                    oCmd.Parameters.AddWithValue("@PaymentAmount", PaymentAmount)
                    oCmd.Parameters.AddWithValue("@Comments", Comments)
                    ' Payment type is always Check and account type always Payment here, whatever
                    ' the transaction's own data.
                    oCmd.Parameters.AddWithValue("@PaymentType", PaymentMethods.Check)
                    oCmd.Parameters.AddWithValue("@AccountType", AccountType)
                    oCmd.Parameters.AddWithValue("@UserId", userId)

                    ' The procedure's single returned value is converted to Boolean by Visual
                    ' Basic's implicit conversion.
                    successful = oCmd.ExecuteScalar()
                End Using
            End Using
        Catch
        End Try
        Return successful
    End Function

    ''' <summary>
    ''' Looks for an existing invoice-type-0 payment row with the same invoice, reference, amount
    ''' and account type, returning its PaymentId or -1.
    ''' </summary>
    Public Function FindEquivalentPaymentId(ByVal Invoice As Integer, ByVal ReferenceNumber As String, ByVal Amount As Single, ByVal AccountType As DataManagerAccounting.AccountType) As Integer
        Dim Conection As New SqlConnection(_strConn)
        Dim Command As New SqlCommand
        Dim Query As String

        Try
            Conection.Open()

            Command.Connection = Conection
            Command.CommandType = CommandType.Text

            ' ISNULL covers a matching row with no PaymentId; when no row matches, ExecuteScalar
            ' returns Nothing, which also maps to -1, as does any exception.
            Query = "SELECT ISNULL(PaymentId, -1) FROM tblInvoicesAndPayments WHERE Invoice = " & Invoice.ToString
            ' ReferenceNumber is inserted without added quotes, so the caller must pass it already
            ' in SQL literal form; Amount uses the invariant culture so the decimal separator is
            ' always a dot.
            Query = Query & " AND InvoiceTypeId = 0 AND ReferenceNumber = " & ReferenceNumber & " AND Amount = " & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Query = Query & "  AND AccountType = " & AccountType
            Command.CommandText = Query
            Dim Result As Object = Command.ExecuteScalar()
            If Result Is Nothing Then
                Return -1
            Else
                Return CInt(Result)
            End If
        Catch ex As Exception
            Return -1
        Finally
            Conection.Close()
            Command.Dispose()
            Conection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks one EDI transaction as Status 1 without creating any payment; returns True even when
    ''' no row has that id, since the affected row count is not checked.
    ''' </summary>
    Public Function ApproveEDIPayment(ByVal TransactionId As Integer) As Boolean

        Dim Conection As New SqlConnection(_strConn)
        Dim Command As New SqlCommand
        Dim Query As String

        Try
            Conection.Open()

            Command.Connection = Conection
            Command.CommandType = CommandType.Text

            Query = "UPDATE tblEDIPaymentTransactions SET Status = 1"
            Query = Query & " WHERE EDIPaymentTransactionId = " & TransactionId.ToString
            Command.CommandText = Query
            Command.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            Conection.Close()
            Command.Dispose()
            Conection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records an EDI transaction as a credit against an invoice inside one SQL transaction, or
    ''' links it to a matching credit that already exists when the balance is too small.
    ''' </summary>
    Public Function ApplyEDIAdjustment(ByVal TransactionId As Integer, ByVal Invoice As Integer, ByVal VendorId As Integer, ByVal RefNumber As String, ByVal PaymentAmount As Double, ByVal Comments As String, ByVal CreatedBy As String) As Boolean
        Dim Conection As New SqlConnection(_strConn)
        Dim Command As New SqlCommand
        Dim Query As String
        Dim Result As Boolean
        Dim Transaction As SqlTransaction = Nothing
        Dim DataMgr As New DataManagerSales(_strConn)

        Dim CreditType As DataManagerAccounting.AccountType
        Dim CurrentBalance As Single
        Dim SubTypeId As String = "NULL"
        ' A VendorId of -1 becomes the SQL keyword NULL, so the UPDATE below clears VendorId
        ' instead of storing -1.
        Dim ApproverVendorId As String = IIf(VendorId <> -1, VendorId.ToString, "NULL")
        Dim PaymentId As Integer = -1

        CreditType = DataManagerAccounting.AccountType.Credit

        ' RefNumber and Comments are formatted once here and then placed into the SQL text without
        ' further quoting, including the later FindEquivalentPaymentId call.
        RefNumber = DataManagerGeneral.FormatSQLString(RefNumber)
        Comments = DataManagerGeneral.FormatSQLString(Comments)

        ' Example: -75.005 becomes 75.005, then 75 under Math.Round's default to-even rounding;
        ' the later comparisons and inserts use this value.
        PaymentAmount = Math.Abs(PaymentAmount)
        PaymentAmount = Math.Round(PaymentAmount, 2)

        Try
            Conection.Open()
            Transaction = Conection.BeginTransaction()

            Command.Connection = Conection
            Command.Transaction = Transaction
            Command.CommandType = CommandType.Text

            ' Balance of invoice type 0, read through DataManagerSales rather than through this
            ' command and its transaction.
            CurrentBalance = DataMgr.GetBalance(Invoice, 0)

            ' With balance 100 and amount 60 a new credit is written; with balance 40 and amount
            ' 60 the code falls to the lookup branch. A zero amount is rejected in both branches.
            If CurrentBalance >= PaymentAmount Then
                If PaymentAmount > 0 Then
                    ' The insert runs first because its new identity, returned by SCOPE_IDENTITY
                    ' in the same batch, becomes the PaymentId stored on the EDI transaction
                    ' below.
                    Query = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, SubTypeId) VALUES "
                    Query = Query & "(" & CStr(CreditType) & " ," & Invoice.ToString & ",GETDATE(), GETDATE()," & RefNumber
                    Query = Query & "," & CInt(PaymentMethods.Check).ToString & "," & CInt(AccountType.Credit).ToString & "," & PaymentAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Comments & "," & SubTypeId & ")"
                    'Get the Id for the Check
                    Command.CommandText = Query & "; SELECT CAST(SCOPE_IDENTITY() AS int)"
                    PaymentId = Command.ExecuteScalar

                    ' TotalPaid is raised by the credited amount so the invoice balance reflects
                    ' the new row.
                    Query = "UPDATE tblInvoices SET "
                    Query = Query & " TotalPaid = TotalPaid + " & PaymentAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Query += " WHERE InvoiceTypeId = 0 "
                    Query = Query & " AND Invoice= " & Invoice.ToString
                    Command.CommandText = Query
                    Command.ExecuteNonQuery()

                    ' Only after the payment row and invoice total exist is the EDI transaction
                    ' marked Status 1 and linked to them; all three statements commit or roll back
                    ' together.
                    Query = "UPDATE tblEDIPaymentTransactions SET Status = 1, PaymentId = " & PaymentId.ToString & ", VendorId = " & ApproverVendorId
                    Query = Query & " WHERE EDIPaymentTransactionId = " & TransactionId.ToString
                    Command.CommandText = Query
                    Command.ExecuteNonQuery()

                    Result = True
                Else
                    Result = False
                End If
            Else
                If PaymentAmount > 0 Then
                    ' FindEquivalentPaymentId opens its own connection, so it runs outside this
                    ' transaction and sees only committed rows.
                    Dim paymentNewId As Integer = FindEquivalentPaymentId(Invoice, RefNumber, PaymentAmount, AccountType.Credit)
                    If paymentNewId <> -1 Then
                        Query = "UPDATE tblEDIPaymentTransactions SET Status = 1, PaymentId = " & paymentNewId.ToString
                        Query = Query & " WHERE EDIPaymentTransactionId = " & TransactionId.ToString
                        Command.CommandText = Query
                        Command.ExecuteNonQuery()

                        Result = True
                    Else
                        Result = False
                    End If
                Else
                    Result = False
                End If
            End If

            ' Commit also runs on the False paths; those paths have issued no writes, so nothing
            ' changes.
            Transaction.Commit()
            Return Result
        Catch ex As Exception
            ' Any failure rolls back the insert and both updates, so a partial credit is never
            ' left behind.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Return False
        Finally
            Conection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Conection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals boxes and sales value of work orders assigned in the date range; value is boxes ×
    ''' pack × price, so 10 boxes of pack 25 at 0.4 give 100.
    ''' </summary>
    Public Function GetProductionAndSalesTotals(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = " SELECT SUM(tblWorkOrders.Boxes) AS TotalBoxes, SUM(tblWorkOrders.Boxes * tblOrderLines.Pack * tblOrderLines.Price) AS TotalAmount "
        Query &= " FROM tblOrderLines INNER JOIN  tblWorkOrders ON tblOrderLines.LineId = tblWorkOrders.LineId "
        ' BETWEEN is inclusive at both ends. With no matching rows the query still returns one
        ' row, with NULL totals.
        Query &= " WHERE tblWorkOrders.DateAssigned BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59' "
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same totals as GetProductionAndSalesTotals but from production work order lines, using
    ''' BoxesProduced and the production order's DateAssigned.
    ''' </summary>
    Public Function GetPWOProductionAndSalesTotals(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = " SELECT SUM(tblProductionWorkOrderLines.BoxesProduced) as TotalBoxes, SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price) AS TotalAmount"
        Query &= " FROM tblProductionWorkOrders INNER JOIN"
        Query &= " tblProductionWorkOrderLines ON "
        Query &= " tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId INNER JOIN"
        Query &= " tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId"
        Query &= " WHERE tblProductionWorkOrders.DateAssigned BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59' "
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Same production totals, but the date range applies to the order's DueDate instead of the
    ''' work order's assignment date.
    ''' </summary>
    Public Function GetPWOProductionAndSalesTotalsProducts(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = " SELECT SUM(tblProductionWorkOrderLines.BoxesProduced) as TotalBoxes, SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price) AS TotalAmount"
        Query &= " FROM tblProductionWorkOrders INNER JOIN"
        Query &= " tblProductionWorkOrderLines ON "
        Query &= " tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId INNER JOIN"
        Query &= " tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN"
        Query &= " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId"
        Query &= " WHERE tblOrders.DueDate BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59' "
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Boxes, value and freight for one customer group's work orders; freight is boxes times the
    ''' line's Freight.
    ''' </summary>
    Public Function GetCustomerGroupProductionAndSalesTotals(ByVal CustomerGroupId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = " SELECT SUM(tblWorkOrders.Boxes) AS Boxes, SUM(tblWorkOrders.Boxes * tblOrderLines.Pack * tblOrderLines.Price) AS Amount, "
        Query &= " SUM(tblWorkOrders.Boxes * tblOrderLines.Freight) AS Freight "
        Query &= " FROM tblOrderLines INNER JOIN tblWorkOrders ON tblOrderLines.LineId = tblWorkOrders.LineId INNER JOIN "
        Query &= " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN "
        Query &= " qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId "
        ' -2 selects orders whose customer has no group, which the LEFT OUTER JOIN yields as NULL
        ' GroupId; any other value must equal GroupId, which drops the unmatched rows.
        Query += " WHERE qryGroupsAndCustomers.GroupId " + IIf(CustomerGroupId = -2, "IS NULL", " = " & CustomerGroupId.ToString)
        Query &= " AND tblWorkOrders.DateAssigned BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59' "
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Production work order version of the group totals, with the same -2 rule for customers
    ''' without a group and the date range on the production order's DateAssigned.
    ''' </summary>
    Public Function GetPWOCustomerGroupProductionAndSalesTotals(ByVal CustomerGroupId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = " SELECT SUM(tblProductionWorkOrderLines.BoxesProduced) AS Boxes, "
        Query &= " SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price) AS Amount, "
        Query &= " SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Freight) AS Freight"
        Query &= " FROM tblOrderLines INNER JOIN"
        Query &= " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
        Query &= " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
        Query &= " tblProductionWorkOrders ON "
        Query &= " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId LEFT OUTER JOIN"
        Query &= " qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId"
        Query &= " WHERE qryGroupsAndCustomers.GroupId "
        If CustomerGroupId = -2 Then
            Query &= " IS NULL"
        Else
            Query &= " = " & CustomerGroupId.ToString
        End If

        Query &= " AND tblProductionWorkOrders.DateAssigned BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59' "
        Return GetDataTable(Query)
    End Function
End Class
