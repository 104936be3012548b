Imports JalriNo.Inventory.BusinessEntities

''' <summary> 
''' Represents the DataManagerAccountingReports Class, which delivers all procedures needed by the Base UI/BL for
''' reporting stage.
''' </summary> 
Public Class DataManagerAccountingReports
    Inherits DataManagerCommon

    ''' <summary>
    ''' Passes the connection string to DataManagerCommon; every report below runs its SQL text
    ''' through the inherited GetDataTable.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Method which fetches the information of payments and accounts payables made to a series of vendors
    ''' depending on a payment date range.
    ''' </summary>
    ''' <param name="Vendors">A list of ids which symbolizes the full list of vendors to retrieve their information.</param>
    ''' <param name="DateFrom">A date in short format which symbolizes the starting range of search.</param>
    ''' <param name="DateTo">A date in short format which symblizes the ending range of search.</param>
    ''' <returns>A Datatable object containing all payments information.</returns>
    Public Function GetAccountsPayablesAndPaymentsReport(ByVal Columns As String, Vendors As String, PaymentTypes As String,
                                                         PaymentMethods As String, DateFrom As String, DateTo As String,
                                                         Sortby As String, SortMode As String) As DataTable

        ' Columns becomes the whole select list as given, so the caller must pass a ready
        ' comma-separated list of columns from qryAccountsPayablesAndPayments; an empty value
        ' leaves "SELECT  FROM" and the server rejects the statement.
        Dim Query As String = "  SELECT " & Columns

        Query &= " FROM qryAccountsPayablesAndPayments "
        ' CDate parses DateFrom with the current culture, then the invariant yyyyMMdd format plus
        ' " 00:00" (and " 23:59" below) yields a locale-independent literal spanning whole days at
        ' both ends.
        Query &= " WHERE PaymentDate >= '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
        Query &= " AND PaymentDate <= '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "

        ' "-1" means "no vendor filter"; any other value must be a comma-separated id list, e.g.
        ' "4,7" adds "AND VendorId IN (4,7)".
        If Vendors <> "-1" Then
            Query &= "AND VendorId IN (" & Vendors & ") "
        End If

        If PaymentTypes <> "-1" Then
            Query &= " AND PaymentTypeId IN (" & PaymentTypes & ") "
        End If

        If PaymentMethods <> "-1" Then
            ' PaymentMethods is matched against the PaymentMethod column, with the same "-1"
            ' convention as the other filters.
            Query &= " AND PaymentMethod  IN (" & PaymentMethods & ") "
        End If

        ' Both sort arguments are always appended, so Sortby must name a column and SortMode must
        ' be empty, ASC or DESC for the statement to parse.
        Query &= " ORDER BY " & Sortby & " " & SortMode

        ' No second argument here, unlike the CSFI queries that pass 900.
        Return GetDataTable(Query)


    End Function

    ''' <summary>
    ''' Builds the same kind of statement as the payables report over qryCSFIInvoiceAndPayments;
    ''' DateType must be a date column name of that view and is used for both bounds, and each id
    ''' list follows the "-1" means no filter rule.
    ''' </summary>
    Public Function GetCSFIInvoiceAndPayments(DateType As String, Columns As String, Customers As String,
                                                        CustomerAccounts As String, AccountTypes As String,
                                                        PaymentMethods As String, DateFrom As String, DateTo As String,
                                                        GroupByColumns As String, SortBy As String, SortMode As String) As DataTable

        Dim Query As String = ""
        Query = "  SELECT " & Columns
        Query &= " FROM qryCSFIInvoiceAndPayments "
        Query &= " WHERE " & DateType & " >= '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
        Query &= " AND " & DateType & " <= '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "

        If Customers <> "-1" Then
            Query &= " AND CustomerId IN (" & Customers & ") "
        End If

        If CustomerAccounts <> "-1" Then
            Query &= " AND CustomerAccount IN (" & CustomerAccounts & ") "
        End If

        If AccountTypes <> "-1" Then
            Query &= " AND AccountType IN (" & AccountTypes & ") "
        End If

        If PaymentMethods <> "-1" Then
            ' PaymentMethods is matched against the view's PaymentType column.
            Query &= " AND PaymentType IN (" & PaymentMethods & ") "
        End If

        ' An empty GroupByColumns skips grouping; when given, every non-aggregate entry of Columns
        ' must appear in it, as SQL requires.
        If GroupByColumns <> "" Then
            Query &= " GROUP BY " & GroupByColumns
        End If

        Query &= " ORDER BY " & SortBy & " " & SortMode


        ' Passes 900 as the second argument to GetDataTable.
        Return GetDataTable(Query, 900)
    End Function

    ''' <summary>
    ''' Groups every invoice that still has a balance by customer and due month. Paid is derived as
    ''' SUM(TotalPaid) - SUM(TotalCredit) - SUM(TotalDiscount); e.g. paid 100, credit 10 and
    ''' discount 5 give Paid 85, with Credit 10 and Discount 5 shown separately.
    ''' </summary>
    Public Function GetCustomersMonthlyAging(CustomerIds As String) As DataTable
        Dim Query As String = "  SELECT "
        Query &= "  CustomerId, Customer, AccountNumber, YEAR(DueDate) AS DueYear, MONTH(DueDate) AS DueMonth, "
        Query &= "  DATENAME(mm,DueDate) AS DueMonthName, MIN(DueDate) AS MinDueDate, COUNT(*) AS Invoices, SUM(TotalAmount) AS Amount,"
        Query &= "  SUM(TotalPaid)- SUM(TotalCredit)- SUM(TotalDiscount) AS Paid, SUM(TotalCredit)AS Credit, SUM(TotalDiscount) AS Discount,SUM(Balance) AS Balance "
        Query &= " FROM qryInvoices "
        ' Balance > 0 keeps only invoices with an open balance, so months whose invoices are
        ' settled produce no row.
        Query &= " WHERE Balance > 0 "
        If CustomerIds <> "-1" Then
            Query &= " AND CustomerId IN (" & CustomerIds & ") "
        End If
        ' DATENAME is grouped only so it can be selected; it depends on the same month as
        ' MONTH(DueDate), so it adds no extra groups.
        Query &= " GROUP BY CustomerId, Customer, AccountNumber, YEAR(DueDate), MONTH(DueDate), DATENAME(mm,DueDate) "
        ' Orders by customer name, then chronologically by year and month number rather than by
        ' month name.
        Query &= " ORDER BY Customer, YEAR(DueDate), MONTH(DueDate) ASC"
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Lists the individual open invoices behind one customer/month row of
    ''' GetCustomersMonthlyAging, using the same Balance &gt; 0 rule; CustomerId -1 drops the
    ''' customer condition and returns that due month for every customer.
    ''' </summary>
    Public Function GetInvoicesBalancePending(CustomerId As Integer, DueYear As Integer, DueMonth As Integer) As DataTable
        ' Paid uses the same formula as the aging query, so these lines add up to the aging row's
        ' Paid total.
        Dim Query As String = "  SELECT * , (TotalPaid- TotalCredit- TotalDiscount) AS Paid"
        Query &= " FROM qryInvoices "
        Query &= " WHERE Balance > 0 "
        If CustomerId <> -1 Then
            Query &= " AND CustomerId = " & CustomerId.ToString
        End If
        Query &= " AND YEAR(DueDate) = " & DueYear.ToString
        Query &= " AND MONTH(DueDate) = " & DueMonth.ToString
        Query &= " ORDER BY Invoice ASC "
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Each of the five filters is optional ("-1" skips it). AnyCondition records whether WHERE has
    ''' been written, so the first active filter opens the WHERE and later ones use AND; e.g.
    ''' ReferenceNumber "-1", Customers "5", Invoices "9" yields "WHERE CustomerAccount IN(5) AND
    ''' InvoiceId IN(9)". With all five "-1" the sum covers the whole view.
    ''' </summary>
    Public Function GetCSFIAccountPayments(ReferenceNumber As String, Customers As String, Invoices As String, InvDates As String,
                                           AccountNumbers As String) As DataTable

        Dim Query As String
        Dim AnyCondition As Boolean = False

        Query = " SELECT CustomerAccount, InvoiceId, invYearMonth, AccountNumber, SUM(Amount) as TotalAmount "
        Query &= " FROM qryCSFIInvoiceAndPayments"

        ' AnyCondition is still False at this point, so the inner test always passes and this
        ' filter can only open the WHERE clause.
        If ReferenceNumber <> "-1" Then
            If Not AnyCondition Then
                Query &= " WHERE ReferenceNumber IN(" & ReferenceNumber & ")"
                AnyCondition = True
            End If
        End If

        If Customers <> "-1" Then
            If Not AnyCondition Then
                Query &= " WHERE CustomerAccount IN(" & Customers & ")"
                AnyCondition = True
            Else
                Query &= " AND CustomerAccount IN(" & Customers & ")"
            End If
        End If

        If Invoices <> "-1" Then
            If Not AnyCondition Then
                Query &= " WHERE InvoiceId IN(" & Invoices & ")"
                AnyCondition = True
            Else
                Query &= " AND InvoiceId IN(" & Invoices & ")"
            End If
        End If

        If InvDates <> "-1" Then
            If Not AnyCondition Then
                Query &= " WHERE InvYearMonth IN(" & InvDates & ")"
                AnyCondition = True
            Else
                Query &= " AND InvYearMonth IN(" & InvDates & ")"
            End If
        End If

        If AccountNumbers <> "-1" Then
            If Not AnyCondition Then
                Query &= " WHERE AccountNumber IN(" & AccountNumbers & ")"
                AnyCondition = True
            Else
                Query &= " AND AccountNumber IN(" & AccountNumbers & ")"
            End If
        End If

        ' The GROUP BY lists exactly the four non-aggregate columns of the select, so TotalAmount
        ' is SUM(Amount) per invoice, customer account, invoice month and account number.
        Query &= " GROUP BY InvoiceId, CustomerAccount, invYearMonth, AccountNumber"
        Query &= " ORDER BY CustomerAccount"

        Return GetDataTable(Query, 900)
    End Function

    ''' <summary>
    ''' No return type is declared, so the DataTable comes back typed as Object. DISTINCT folds
    ''' repeated reference numbers, and a NULL reference number appears as a single row.
    ''' </summary>
    Public Function GetReferenceNumber()
        Dim Query As String = "SELECT DISTINCT ReferenceNumber FROM tblInvoicesAndPayments ORDER BY ReferenceNumber ASC "
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' PONumber "-1" selects by DueDate range and optional customer list. Any other PONumber
    ''' matches that PO alone and ignores the dates and Customers. The date strings are used as
    ''' given, with no time suffix and no reformatting, so the server must be able to parse them as
    ''' written.
    ''' </summary>
    Public Function GetOrderAndCSFIInvoicesPaymentsByPONumber(PONumber As String, DateFrom As String, DateTo As String,
                                           Customers As String) As DataTable

        Dim Query As String = " SELECT AccountNumber,Invoice,DueDate,TotalAmount,TotalPaid,Balance,InvoiceId,CSFIAmount "
        Query &= " FROM qryOrdersAndCSFIInvoicesPaymentsStatus"
        Query &= " WHERE "
        If PONumber = "-1" Then
            Query &= " DueDate >= '" & DateFrom.Replace("'", "''") & "'"
            Query &= " AND DueDate <= '" & DateTo.Replace("'", "''") & "'"
            If Customers <> "-1" Then
                Query &= " AND CustomerId IN (" & Customers & ")"
            End If
        Else
            ' Doubling single quotes keeps a PO number that contains an apostrophe inside one SQL
            ' string literal.
            Query &= " PONumber = '" & PONumber.Replace("'", "''") & "'"
        End If
        Query &= " ORDER BY AccountNumber"

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Method which fetches the account payable line information from database regarding several accounts
    ''' payables by certain invoice date range.
    ''' </summary>
    ''' <param name="Vendors">A phrase with the ids of vendors to search an IN clause.</param>
    ''' <param name="InvDateFrom">A date as initial date to perform the search.</param>
    ''' <param name="InvDateTo">A date as the ending date to perform the search.</param>
    ''' <returns>A datatable containing all account payable lines related to the search criterias.</returns>
    Public Function GetAccountPayableLinesReport(Vendors As String,
                                                  InvDateFrom As Date, InvDateTo As Date,
                                                  BusinessType As String) As DataTable
        ' NetStems = UnitsPerBox * BoxesAccepted - StemsReturned, while Units uses BoxesReceived;
        ' e.g. 25 per box, 5 received, 4 accepted and 10 returned give Units 125 and NetStems 90.
        Dim Query As String = " SELECT *, (UnitsPerBox * BoxesAccepted) - StemsReturned AS NetStems, (UnitsPerBox*BoxesReceived) AS Units "
        Query &= " FROM qryAccountPayableLines "

        ' BusinessType is always filtered on. It is trimmed and its quotes doubled, and a Nothing
        ' value fails at Trim before any query runs.
        Query &= " WHERE BusinessType = '" & BusinessType.Trim.Replace("'", "''") & "'"

        ' Unlike the other reports, a null or empty Vendors is treated like "-1" and drops the
        ' vendor filter.
        If Not String.IsNullOrEmpty(Vendors) AndAlso Vendors <> "-1" Then
            Query &= " AND VendorId IN (" & Vendors & ") "
        End If

        ' The dates arrive as Date values, so no string parsing happens here; BETWEEN includes
        ' both bounds, from 00:00 of the first day to 23:59 of the last.
        Query &= " AND ( InvoiceDate BETWEEN '" & InvDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
        Query &= " AND '" & InvDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' )"

        Query &= " ORDER BY BusinessType DESC, VendorId ASC, Invoice ASC "

        Return GetDataTable(Query)


    End Function

    ''' <summary>
    ''' Method which fetches all invoice lines and shipment information according to a range of invoice date range
    ''' and some customers.
    ''' </summary>
    ''' <param name="Customers">A list of ids corresponding to the customers to make a IN clause search.</param>
    ''' <param name="DateFrom">Starting date range.</param>
    ''' <param name="DateTo">Ending Data Range.</param>
    ''' <returns>A data table containing all invoice lines and additional shipment information.</returns>
    Public Function GetInvoiceLinesAndShipmentsReport(Customers As String, DateFrom As String, DateTo As String,
                                                QueryColumns As String, GroupByColumns As String, SortBy As String,
                                                SortMode As String) As DataTable

        ' No comma is added after QueryColumns, so a non-empty value must end with one, e.g.
        ' "Customer, " gives "SELECT Customer,  TotalAmount = SUM(...)"; an empty value returns
        ' only the total.
        Dim Query As String = "SELECT " & QueryColumns
        Query &= " TotalAmount = SUM(qryInvoiceLinesAndShipment.TotalCost)"
        Query &= " FROM qryInvoiceLinesAndShipment"
        ' The date strings have their quotes doubled and get " 00:00" and " 23:59" appended, so
        ' they must be date-only text the server can parse with a time added.
        Query &= " WHERE qryInvoiceLinesAndShipment.DueDate >= '" & DateFrom.Replace("'", "''") & " 00:00' AND qryInvoiceLinesAndShipment.DueDate <= '" & DateTo.Replace("'", "''") & " 23:59' "

        If Customers <> "-1" Then
            Query &= " AND qryInvoiceLinesAndShipment.CustomerId IN (" & Customers & ") "
        End If

        ' GroupByColumns should repeat the columns of QueryColumns so that TotalAmount is summed
        ' per group; with neither, one grand total comes back.
        If GroupByColumns <> "" Then
            Query &= " GROUP BY " & GroupByColumns
        End If

        ' An empty SortBy skips ordering, and SortMode is then ignored.
        If SortBy <> "" Then
            Query &= " ORDER BY " & SortBy & " " & SortMode
        End If

        Return GetDataTable(Query)

    End Function

    ''' <summary>
    ''' Returns one row per invoice line and payment, each with a running paid total. FilterDate is
    ''' passed ByRef but is only read here.
    ''' </summary>
    Public Function GetInvoiceAndPaymentsReport(ByVal DateFrom As String, ByVal DateTo As String, ByRef FilterDate As String) As DataTable

        'FilterDate 0 = filter by Invoice Date
        'FilterDate 1 = filter by Payment Date
        'FilterDate 2 = filter only invoice lines without payments

        Dim WhereDate = ""

        ' The chosen condition is inserted twice below, into the payment-count subquery and into
        ' the main WHERE. Any FilterDate other than "0", "1" or "2" leaves WhereDate empty, and
        ' the generated SQL then fails to parse.
        Select Case FilterDate
            Case "0" 'Filter by Invoice Date
                WhereDate = "InvoiceDate >= '" & DateFrom.Replace("'", "''") & " 00:00' AND InvoiceDate <= '" & DateTo.Replace("'", "''") & " 23:59' "
            Case "1" 'Filter by Payment Date
                WhereDate = "PaymentDate >= '" & DateFrom.Replace("'", "''") & " 00:00' AND PaymentDate <= '" & DateTo.Replace("'", "''") & " 23:59' "
            Case "2" 'Filter invoice lines without payments
                WhereDate = "PaymentDate IS NULL"
        End Select

        ' qryFilter yields one row per invoice line and payment id. It numbers the payments within
        ' each line, makes Credit and Discount amounts negative, and renders the dates as
        ' mm/dd/yyyy text. The joined subquery counts the rows matching the date filter for each
        ' line. The CASE in the WHERE then drops null-amount rows when a line has more than one
        ' row, but keeps a line's lone row even without a payment.
        Dim Query As String = "WITH qry" &
                               "Filter AS (" &
                               "SELECT Qry.InvoiceLineId, OrderShipmentLineInvoiceLinePaymentId AS PaymentId, " &
                               "Row_Number() OVER(PARTITION BY  Qry.InvoiceLineId ORDER BY OrderShipmentLineInvoiceLinePaymentId asc) AS NumberPaymentId, " &
                               "CONVERT(VARCHAR, InvoiceDate, 101) AS InvoiceDate, CONVERT(VARCHAR, PaymentDate, 101) AS PaymentDate, " &
                               "MasterAWBNumber, HomeAWBNumber, Customer, CustomerAccountNumber, Invoice, " &
                               "PONumber, Item, ProductNameInvoice,VendorCode, " &
                               "Bunches, StemsPerBunch, InvoiceLineBoxes, SUM(BoxesPaid) AS BoxesPaid, " &
                               "PriceInvoice, InvoiceLineAmount, " &
                               "CASE PaymentAccountType " &
                               "WHEN 'Credit' THEN - SUM(AmountPaid) " &
                               "WHEN 'Payment' THEN SUM(AmountPaid) " &
                               "WHEN 'Discount' THEN - SUM(AmountPaid) " &
                               "END AS AmountPaid, PaymentAccountType, " &
                               "StatusPayment " &
                               "FROM qryOrderShipmentLineInvoiceLinesAndPayments AS Qry " &
                               "INNER JOIN (SELECT InvoiceLineId, count(*) AS TotalPayments FROM qryOrderShipmentLineInvoiceLinesAndPayments WHERE " & WhereDate & " group by InvoiceLineId) AS A ON A.InvoiceLineId = Qry.InvoiceLineId " &
                               "WHERE  " & WhereDate & " AND " &
                               "CASE " &
                               "WHEN A.TotalPayments =  0 THEN 0 " &
                               "WHEN A.TotalPayments = 1 THEN 1 " &
                               "WHEN A.TotalPayments > 1 AND AmountPaid IS NULL THEN -1 " &
                               "WHEN A.TotalPayments > 1 THEN A.TotalPayments END > -1 " &
                               "GROUP BY Qry.InvoiceLineId, OrderShipmentLineInvoiceLinePaymentId, " &
                               "A.TotalPayments, InvoiceDate, PaymentDate, MasterAWBNumber, HomeAWBNumber, " &
                               "Customer, CustomerAccountNumber, Invoice, PONumber, Item, " &
                               "ProductNameInvoice,VendorCode, Bunches, StemsPerBunch, " &
                               "InvoiceLineBoxes, PriceInvoice, InvoiceLineAmount, PaymentAccountType, " &
                               "PaymentAccountType, StatusPayment) " &
                               ", qryAccumulated AS (SELECT Qry1.InvoiceLineId, Qry1.PaymentId, Qry1.NumberPaymentId, " &
                               "Qry1.InvoiceDate, Qry1.PaymentDate, Qry1.MasterAWBNumber, Qry1.HomeAWBNumber, " &
                               "Qry1.Customer, Qry1.CustomerAccountNumber, Qry1.Invoice, Qry1.PONumber, Qry1.Item, Qry1.ProductNameInvoice, Qry1.VendorCode, Qry1.Bunches, " &
                               "Qry1.StemsPerBunch, Qry1.InvoiceLineBoxes, " &
                               "Qry1.BoxesPaid, Qry1.PriceInvoice, " &
                               "Qry1.InvoiceLineAmount, Qry1.AmountPaid, Qry1.PaymentAccountType, " &
                               "Qry1.StatusPayment, Sum(Qry2.AmountPaid) as AccumulatedPay " &
                               "FROM qryFilter Qry1 " &
                               "LEFT OUTER JOIN qryFilter Qry2 on (Qry1.InvoiceLineId = Qry2.InvoiceLineId) " &
                               "and (Qry1.PaymentId >= Qry2.PaymentId) " &
                               "GROUP BY Qry1.InvoiceLineId, Qry1.PaymentId, Qry1.NumberPaymentId, " &
                               "Qry1.InvoiceDate, Qry1.PaymentDate, Qry1.MasterAWBNumber, Qry1.HomeAWBNumber, " &
                               "Qry1.Customer, Qry1.CustomerAccountNumber, Qry1.Invoice, Qry1.PONumber, Qry1.Item, Qry1.ProductNameInvoice,Qry1.VendorCode, Qry1.Bunches, " &
                               "Qry1.StemsPerBunch, Qry1.InvoiceLineBoxes, " &
                               "Qry1.BoxesPaid, Qry1.PriceInvoice, " &
                               "Qry1.InvoiceLineAmount, Qry1.AmountPaid, Qry1.PaymentAccountType, " &
                               "Qry1.StatusPayment) " &
                               "SELECT * " &
                               "FROM qryAccumulated ORDER BY InvoiceLineId, PaymentDate ASC"

        ' qryAccumulated self-joins qryFilter on the same line with PaymentId at or below the
        ' current one, so AccumulatedPay is a running sum; e.g. Payment 100 (id 1) then Credit 20
        ' (id 2) give 100, then 80. A row with a NULL PaymentId matches nothing, so its
        ' AccumulatedPay is NULL.
        Return GetDataTable(Query)

    End Function
    ''' <summary>
    ''' Runs the three theoretical-invoice queries with the same filters and adds their results in a
    ''' fixed order: centers, order lines, then the FOB summary. Each new DataTable is immediately
    ''' replaced by the query result.
    ''' </summary>
    Public Function GetFixedPriceReport(ImporterId As Integer, productIds As String, salesProgram As Integer, dateFilter As String, Search As String, dateFrom As String, dateTo As String) As DataSet
        Dim ds As DataSet = New DataSet("dsFixedPriceReport")
        Dim dt As DataTable = New DataTable
        dt = GetCentersOfTheoricalInvoiceLines(ImporterId, productIds, salesProgram, dateFilter, Search, dateFrom, dateTo)
        dt.TableName = "dtCenters"
        ds.Tables.Add(dt)
        dt.Dispose()
        Dim dt1 As DataTable = New DataTable
        dt1 = GetOrderLinesOfTheoricalInvoiceLines(ImporterId, productIds, salesProgram, dateFilter, Search, dateFrom, dateTo)
        dt1.TableName = "dtOrderLines"
        ds.Tables.Add(dt1)
        dt1.Dispose()
        Dim dt2 As DataTable = New DataTable
        dt2 = GetTheoricalInvoiceLines(ImporterId, productIds, salesProgram, dateFilter, Search, dateFrom, dateTo)
        dt2.TableName = "dtTheoricalInvoiceLines"
        ds.Tables.Add(dt2)
        dt2.Dispose()
        Return ds
    End Function
    ''' <summary>
    ''' Lists the distinct centers for one importer, counting only rows with IsLastRecord = 1. The
    ''' filter block here is repeated in the two methods that follow, so a change must be made in
    ''' all three for the DataSet tables to agree.
    ''' </summary>
    Public Function GetCentersOfTheoricalInvoiceLines(ImporterId As Integer, productIds As String, salesProgram As Integer, dateFilter As String, Search As String, dateFrom As String, dateTo As String) As DataTable
        Dim query As String
        query = "SELECT  DISTINCT CenterIdentifier, center FROM qryTheoricalInvoiceLines WHERE IsLastRecord = 1"
        query += " AND CustomerId = " + ImporterId.ToString
        If productIds <> "-1" Then
            query += " AND ProductId IN (" + productIds.Trim + ")"
        End If
        ' -1 means "any sales program"; other values filter on that program number.
        If salesProgram <> -1 Then
            query += " AND SalesProgram = " + salesProgram.ToString.Trim
        End If
        ' Search is trimmed and its quotes doubled, then matched anywhere in Center; % or _ typed
        ' by the user act as LIKE wildcards.
        If Search <> "" Then
            query += " AND (Center LIKE '%" + Search.Trim.Replace("'", "''") + "%')"
        End If
        ' Only the exact text "DueDate" filters on due date; any other dateFilter, including
        ' empty, filters on DeliveryDate. The bounds carry no time part.
        If dateFilter = "DueDate" Then
            query = query + " AND DueDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DueDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        Else
            query = query + " AND DeliveryDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DeliveryDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        End If
        query = query + " ORDER BY Center"
        Return GetDataTable(query)
    End Function
    Public Function GetOrderLinesOfTheoricalInvoiceLines(ImporterId As Integer, productIds As String, salesProgram As Integer, dateFilter As String, Search As String, dateFrom As String, dateTo As String) As DataTable
        Dim query As String
        ' Inside the CTE, Stems = Boxes * Bunches * StemsPerBunch, and the Bunches column is
        ' redefined as Bunches * Boxes; e.g. 2 boxes of 10 bunches of 25 stems give Stems 500 and
        ' Bunches 20. LineId keeps DISTINCT from merging different lines.
        query = "WITH T AS( SELECT  DISTINCT LineId, ProductCode, CustomerId, CustomerName, Center, CenterIdentifier, FullBoxes, Boxes, Boxes * Bunches * StemsPerBunch AS Stems, Bunches * Boxes AS Bunches, NominalAmount FROM qryTheoricalInvoiceLines WHERE IsLastRecord = 1"
        query += " AND CustomerId = " + ImporterId.ToString
        If productIds <> "-1" Then
            query += " AND ProductId IN (" + productIds.Trim + ")"
        End If
        If salesProgram <> -1 Then
            query += " AND SalesProgram = " + salesProgram.ToString.Trim
        End If
        If Search <> "" Then
            query += " AND (Center LIKE '%" + Search.Trim.Replace("'", "''") + "%')"
        End If
        If dateFilter = "DueDate" Then
            query = query + " AND DueDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DueDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        Else
            query = query + " AND DeliveryDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DeliveryDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        End If
        ' The outer query totals the per-line figures per product and center.
        query += " ) SELECT ProductCode, CustomerId, CustomerName, Center, CenterIdentifier, SUM(FullBoxes) AS FullBoxes, SUM(Stems) AS Stems, SUM(Bunches) AS Bunches, SUM(NominalAmount) AS NominalAmount FROM T"
        query += " GROUP BY  ProductCode, CustomerId, CustomerName, Center, CenterIdentifier"
        Return GetDataTable(query)
    End Function
    Public Function GetTheoricalInvoiceLines(ImporterId As Integer, productIds As String, salesProgram As Integer, dateFilter As String, Search As String, dateFrom As String, dateTo As String) As DataTable
        Dim query, whereQuery As String
        ' whereQuery is a template; the <IsSubstitution> placeholder is filled with 0 and with 1
        ' below to build two CTEs that share every other filter.
        whereQuery = " SELECT ProductCode, CenterIdentifier, SUM(FOBCost) AS FOBCost FROM qryTheoricalInvoiceLines WHERE IsLastRecord = 1"
        whereQuery += " AND CustomerId = " + ImporterId.ToString
        If productIds <> "-1" Then
            whereQuery += " AND ProductId IN (" + productIds.Trim + ")"
        End If
        If salesProgram <> -1 Then
            whereQuery += " AND SalesProgram = " + salesProgram.ToString.Trim
        End If
        If Search <> "" Then
            whereQuery += " AND (Center LIKE '%" + Search.Trim.Replace("'", "''") + "%')"
        End If
        If dateFilter = "DueDate" Then
            whereQuery = whereQuery + " AND DueDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DueDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        Else
            whereQuery = whereQuery + " AND DeliveryDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DeliveryDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        End If
        whereQuery += " AND IsSubstitution = <IsSubstitution> GROUP BY ProductCode, CenterIdentifier"
        query = "WITH Unsubstituted AS( "
        query += whereQuery.Replace("<IsSubstitution>", "0")
        query += " ),Substituted AS("
        query += whereQuery.Replace("<IsSubstitution>", "1")
        ' The FULL OUTER JOIN pairs rows by center and product, and ISNULL(..., '-1') lets NULL
        ' keys match each other. SubstitutedFOB falls back to the unsubstituted cost. For example,
        ' 120 unsubstituted with no substitution gives 120, 120, flag 0; a substitution of 90
        ' alone gives 0, 90, flag 1.
        query += " ) SELECT ISNULL(Unsubstituted.ProductCode, Substituted.ProductCode) AS ProductCode, ISNULL(Unsubstituted.CenterIdentifier, Substituted.CenterIdentifier) AS CenterIdentifier"
        query += ", ISNULL(Unsubstituted.FOBCost, 0) AS UnsubstitutedFOB,  ISNULL(ISNULL(Substituted.FOBCost, Unsubstituted.FOBCost), 0)  AS SubstitutedFOB, CASE WHEN Substituted.FOBCost IS NULL THEN 0 ELSE 1 END  AS IsSubstitution"
        query += " FROM Unsubstituted FULL OUTER JOIN Substituted ON ISNULL(Unsubstituted.CenterIdentifier, '-1') = ISNULL(Substituted.CenterIdentifier, '-1') AND ISNULL(Unsubstituted.ProductCode, '-1') = ISNULL(Substituted.ProductCode, '-1')"
        Return GetDataTable(query)
    End Function
    ''' <summary>
    ''' Returns the detail lines behind one row of GetTheoricalInvoiceLines, keyed by product,
    ''' center and the 0/1 substitution flag; there is no productIds or Search filter here. Each
    ''' cost column adds its matching shrink cost.
    ''' </summary>
    Public Function GetFixedPriceDetail(ImporterId As Integer, salesProgram As Integer, dateFilter As String, dateFrom As String, dateTo As String, productCode As String, centerIdentifier As String, isSubstitution As Short) As DataTable
        Dim query As String
        query = "SELECT PriceLevelCode, DueDate, PONumber, Item, AccountNumber, Boxes, FullBoxes, Boxes * Bunches * StemsPerBunch AS Stems, VendorCode, NominalAmount, BoxCode, Bunches, (FlowersCost + FlowersShrinkCost) AS FlowersCost, (HardgoodsCost + HardgoodsShrinkCost) AS HardgoodsCost"
        query += ", (BoxHardgoodsCost + BoxHardgoodsShrinkCost) AS PackingCost, DirectLaborCost, OverheadCost, NetMargin, FOBCost"
        query = query + " FROM qryTheoricalInvoiceLines WHERE IsLastRecord = 1 AND CustomerId = " + ImporterId.ToString
        If salesProgram <> -1 Then
            query += " AND SalesProgram = " + salesProgram.ToString.Trim
        End If
        If dateFilter = "DueDate" Then
            query = query + " AND DueDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DueDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        Else
            query = query + " AND DeliveryDate >= '" + dateFrom.Trim.Replace("'", "''") + "' AND DeliveryDate <= '" + dateTo.Trim.Replace("'", "''") + "'"
        End If
        ' An empty productCode selects rows whose ProductCode is NULL, matching the summary rows
        ' whose product key was NULL.
        If productCode = "" Then
            query += " AND ProductCode IS NULL"
        Else
            query = query + " AND ProductCode = '" + productCode.Trim.Replace("'", "''") + "'"
        End If
        query = query + " AND CenterIdentifier = '" + Replace(centerIdentifier, "'", "''") + "' AND IsSubstitution = " + isSubstitution.ToString
        Return GetDataTable(query)
    End Function
End Class
