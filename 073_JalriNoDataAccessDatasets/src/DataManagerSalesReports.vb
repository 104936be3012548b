Imports System.Data.SqlClient
Imports JalriNo.Tools.FormatText
Imports JalriNo.Tools.CommonTools
Imports JalriNo.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Enums

Partial Public Class DataManagerSalesReports
       Inherits DataManagerCommon

#Region "Constructors"
       ''' <summary>
       ''' Every query in this class runs through helpers inherited from DataManagerCommon, such as
       ''' GetDataTable and GetDataTableInStoredProcedure. The methods that open their own
       ''' SqlConnection read the inherited ConnString instead. The base constructor's second
       ''' argument is always an empty string here.
       ''' </summary>
       Public Sub New(ByVal ConnectionString As String)
           MyBase.New(ConnectionString, "")
       End Sub
#End Region

       ''' <summary>
       ''' Lists each customer that has at least one order due in the range, once per customer
       ''' because of DISTINCT, sorted by name. The dates go in as quoted text with quotes doubled
       ''' by EscapeSqlText, so they must be in a form the server reads as a date. BETWEEN includes
       ''' both ends. An empty CustomerIds adds no id filter. Any other value is passed to
       ''' CheckedList with the signed-integer pattern -?\d+, so only comma-separated whole numbers
       ''' belong in it.
       ''' </summary>
       Public Function GetCustomers(ByVal CustomerIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable
           Dim Sql As String

           Sql = "SELECT DISTINCT tblOrders.CustomerId, qryCustomers.Name AS Customer"
           Sql &= " FROM tblOrders INNER JOIN qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId"
           ' If DueDate holds a time of day, a DueDateTo with no time stops at midnight. Orders
           ' later on that last day then fall outside the range.
           Sql &= " WHERE tblOrders.DueDate BETWEEN '" & EscapeSqlText(DueDateFrom) & "' AND '" & EscapeSqlText(DueDateTo) & "'"
           If CustomerIds <> "" Then
               Sql &= " AND tblOrders.CustomerId IN (" & CheckedList(CustomerIds, "-?\d+") & ")"
           End If
           Sql &= " ORDER BY Customer"

           GetCustomers = GetDataTable(Sql)
       End Function


       ''' <summary>
       ''' Works like GetCustomers but joins on FinalCustomerId, so the names returned are those of
       ''' the final customers on the orders, not the ordering customers. FinalCustomerId is a comma
       ''' list despite its singular name. An empty string turns that filter off.
       ''' </summary>
       Public Function GetFinalCustomers(ByVal FinalCustomerId As String, ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable
           Dim Sql As String

           Sql = "SELECT DISTINCT tblOrders.FinalCustomerId, qryCustomers.Name AS Customer"
           Sql &= " FROM tblOrders INNER JOIN qryCustomers ON tblOrders.FinalCustomerId = qryCustomers.CustomerId"
           Sql &= " WHERE tblOrders.DueDate BETWEEN '" & EscapeSqlText(DueDateFrom) & "' AND '" & EscapeSqlText(DueDateTo) & "'"
           Sql &= " AND CustomerType = 1 " ' solo customers de venta
           If FinalCustomerId <> "" Then
               Sql &= " AND tblOrders.FinalCustomerId IN(" & CheckedList(FinalCustomerId, "-?\d+") & ")"
           End If
           Sql &= " ORDER BY Customer"
           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Totals released boxes per product grouping for one ordering customer. The three
       ''' GetProductsSold methods share the same result shape: IsCombo, then the caller's Columns,
       ''' then SUM(Boxes). CustomerId is always applied here. FinalCustomerId of -1 and
       ''' SalesPersonId of -1 each switch their filter off. BoxCodes and ProductTypes have no off
       ''' value, so the caller always supplies both lists.
       ''' </summary>
       Public Function GetProductsSold(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
               ByVal FinalCustomerId As Integer, ByVal SalesPersonId As Integer, ByVal BoxCodes As String, ByVal ProductTypes As String, _
               ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal Columns As String) As DataTable
           Dim Sql As String

           ' Price is rounded to three decimals both here and in the GROUP BY, so lines whose
           ' prices differ only past the third decimal merge into one row. The select and group
           ' expressions must match or the server rejects the query. The replace only fires on the
           ' text ',Price', so Price must follow another column in Columns. Example: a checked
           ' list 'ProductId,Price' yields SELECT IsCombo,ProductId,ROUND(Price,3) AS
           ' Price,SUM(Boxes) AS Boxes.
           Sql = "SELECT IsCombo," & CheckedList(Columns, SqlName).Replace(",Price", ",ROUND(Price,3) AS Price") & ",SUM(Boxes) AS Boxes"
           Sql &= " FROM qryOrderLines WHERE"
           Sql &= " CompanyId = " & CompanyId.ToString

           Sql &= " AND Released = 1"
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(DueDateFrom) & "' AND '" & EscapeSqlText(DueDateTo) & "'"
           Sql &= " AND CustomerId = " & CustomerId.ToString
           ' IIf evaluates both of its branches before choosing, so the IN text is built even when
           ' FinalCustomerId is -1. Only one id can go here, since the argument is a single
           ' Integer.
           Sql &= IIf(FinalCustomerId <> -1, " AND FinalCustomerId IN (" & FinalCustomerId.ToString & ")", "")
           If SalesPersonId <> -1 Then
               ' A sales person matches a line in two ways: as the recorded SalesPersonId, or
               ' through a tblCustomersAndUsers row linking that user to the line's customer. Both
               ' tests sit inside one pair of parentheses, so the OR stays inside the surrounding
               ' chain of ANDs. The same pattern recurs in the order and product queries below.
               Sql &= " AND (SalesPersonId = " & SalesPersonId.ToString
               Sql &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           ' Box codes may be signed integers or single-quoted strings with inner quotes doubled,
           ' as the pattern allows. For example, 12,'AB' and 'O''X' all fit. Product types are
           ' whole numbers only.
           Sql &= " AND BoxCode IN (" & CheckedList(BoxCodes, "-?\d+|'([^']|'')*'") & ")"
           Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           ' Boxes > 0 leaves out lines with zero or negative boxes, so no product row comes back
           ' with a zero or negative total.
           Sql &= " AND Boxes > 0 AND Released = 1"
           ' The GROUP BY repeats the caller's Columns with the same Price rounding, because every
           ' non-aggregate select expression has to appear in it. IsCombo is prepended in both
           ' places.
           Sql &= " GROUP BY IsCombo," & Columns.Replace(",Price", ",ROUND(Price,3)")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Same query as GetProductsSold, except that the ordering customer is optional. CustomerId
       ''' -1 drops the customer filter, and there is no final-customer filter at all.
       ''' </summary>
       Public Function GetProductsSoldByCustomer(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, ByVal BoxCodes As String, ByVal ProductTypes As String, _
               ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal Columns As String) As DataTable
           Dim Sql As String

           Sql = "SELECT IsCombo," & CheckedList(Columns, SqlName).Replace(",Price", ",ROUND(Price,3) AS Price") & ",SUM(Boxes) AS Boxes"
           Sql &= " FROM qryOrderLines WHERE"
           Sql &= " CompanyId = " & CompanyId.ToString
           Sql &= " AND Released = 1"
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(DueDateFrom) & "' AND '" & EscapeSqlText(DueDateTo) & "'"
           Sql &= IIf(CustomerId <> -1, " AND CustomerId IN (" & CustomerId.ToString & ")", "")
           If SalesPersonId <> -1 Then
               Sql &= " AND (SalesPersonId = " & SalesPersonId.ToString
               Sql &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           Sql &= " AND BoxCode IN (" & CheckedList(BoxCodes, "-?\d+|'([^']|'')*'") & ")"
           Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           Sql &= " AND Boxes > 0 AND Released = 1"
           Sql &= " GROUP BY IsCombo," & Columns.Replace(",Price", ",ROUND(Price,3)")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Same query as GetProductsSold keyed by final customer. FinalCustomerId is a comma list of
       ''' signed integers, and an empty string, not -1, drops that filter. The ordering customer is
       ''' never filtered here.
       ''' </summary>
       Public Function GetProductsSoldByFinalCustomer(ByVal CompanyId As Integer, ByVal FinalCustomerId As String, ByVal SalesPersonId As Integer, ByVal BoxCodes As String, ByVal ProductTypes As String, _
               ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal Columns As String) As DataTable
           Dim Sql As String

           Sql = "SELECT IsCombo," & CheckedList(Columns, SqlName).Replace(",Price", ",ROUND(Price,3) AS Price") & ",SUM(Boxes) AS Boxes"
           Sql &= " FROM qryOrderLines WHERE"
           Sql &= " CompanyId = " & CompanyId.ToString
           Sql &= " AND Released = 1"
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(DueDateFrom) & "' AND '" & EscapeSqlText(DueDateTo) & "'"
           Sql &= IIf(FinalCustomerId <> "", " AND FinalCustomerId IN (" & CheckedList(FinalCustomerId, "-?\d+") & ")", "")
           If SalesPersonId <> -1 Then
               Sql &= " AND (SalesPersonId = " & SalesPersonId.ToString
               Sql &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           Sql &= " AND BoxCode IN (" & CheckedList(BoxCodes, "-?\d+|'([^']|'')*'") & ")"
           Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           Sql &= " AND Boxes > 0 AND Released = 1"
           Sql &= " GROUP BY IsCombo," & Columns.Replace(",Price", ",ROUND(Price,3)")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Returns the total boxes on one order's lines. It returns zero when the order is not
       ''' released, has no lines, or no line passes the extra conditions. Each non-empty entry of
       ''' Conditions is appended verbatim as another AND clause against tblOrderLines, so it must
       ''' be valid SQL for that table. Empty entries are skipped. Example: OrderId 42 with
       ''' Conditions {"", "ProductId = 3"} adds only AND ProductId = 3.
       ''' </summary>
       Public Function GetBoxesSold(ByVal OrderId As Integer, ByVal Conditions() As String) As Integer
           Dim Sql As String
           Dim objDt As New DataTable
           Dim intRwi As Integer
           Dim i As Integer = 0
           ' ISNULL turns the NULL that SUM gives over zero rows into 0. An aggregate without
           ' GROUP BY always returns exactly one row, so the row-count check below only guards the
           ' read.
           Sql = "SELECT ISNULL(SUM(Boxes),0) AS Boxes FROM tblOrderLines"
           Sql &= " WHERE OrderId = " & OrderId.ToString
           ' The released test is a scalar subquery on tblOrders. When the order is not released,
           ' or no order has that id, the comparison is not true and every line is filtered out,
           ' giving 0.
           Sql &= " AND (SELECT Released FROM tblOrders WHERE OrderId = " & OrderId.ToString & " ) = 1"
           For intRwi = 0 To Conditions.Length - 1
               If Not Conditions(intRwi) = "" Then
                   Sql &= " AND " & Conditions(intRwi)
               End If
           Next
           objDt = MyBase.GetDataTable(Sql, 900)
           If objDt.Rows.Count > 0 Then
               ' The sum comes back in the column's numeric type and is converted to Integer on
               ' assignment.
               If Not objDt.Rows(0)("Boxes") Is DBNull.Value Then i = objDt.Rows(0)("Boxes")
               objDt.Dispose()
           End If
           Return i
       End Function

       ''' <summary>
       ''' Lists orders due in the range with their customer, final customer name, carrier short
       ''' name and sales person. TotalBoxes and TotalFarmBoxes come back as constant 0 columns, and
       ''' this method never fills them. The inner joins drop any order whose customer, final
       ''' customer or carrier row is missing. CustomerId and SalesPersonId use -1 for all, while
       ''' FinalCustomer uses the text '-1'.
       ''' </summary>
       Public Function GetOrders(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
               ByVal FinalCustomer As String, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
               ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT tblOrders.OrderId, tblOrders.CompanyId, tblOrders.CustomerId, tblFinalCustomers.Name as FinalCustomer, tblOrders.PONumber, tblOrders.DueDate,"
           Sql &= " tblCustomers.SalesPersonId, tblOrders.SalesPerson, tblCarriers.ShortName AS Carrier, 0 AS TotalBoxes, 0 as TotalFarmBoxes"
           Sql &= " FROM tblOrders INNER JOIN"
           Sql &= " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN"
           Sql &= " tblCustomers as tblFinalCustomers ON tblOrders.FinalCustomerId = tblFinalCustomers.CustomerId INNER JOIN"
           Sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
           ' The range is written as >= and <= on the raw text, inclusive at both ends like
           ' BETWEEN in the other queries. The same whole-day caveat applies when DueDate carries
           ' a time.
           Sql &= " WHERE DueDate >= '" & EscapeSqlText(DueDateFrom) & "'"
           Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & "'"
           If CustomerId <> -1 Then Sql &= " AND tblOrders.CustomerId = " & CustomerId.ToString
           If FinalCustomer <> "-1" Then Sql &= " AND tblOrders.FinalCustomerId IN( " & CheckedList(FinalCustomer, "-?\d+") & ")"
           If SalesPersonId <> -1 Then
               Sql &= " AND (tblCustomers.SalesPersonId = " & SalesPersonId.ToString
               Sql &= " OR tblCustomers.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           ' SortBy goes through CheckedList with no pattern argument, and SortMode only with ASC
           ' or DESC. When SortBy names several columns, the direction applies to the last one
           ' only. Example: SortBy 'Customer,DueDate' with DESC sorts customers ascending and due
           ' dates descending.
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Same as GetOrders without the final-customer filter. CustomerId -1 lists every customer.
       ''' </summary>
       Public Function GetOrdersByCustomer(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
               ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
               ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT tblOrders.OrderId, tblOrders.CompanyId, tblOrders.CustomerId, tblFinalCustomers.Name as FinalCustomer, tblOrders.PONumber, tblOrders.DueDate,"
           Sql &= " tblCustomers.SalesPersonId, tblOrders.SalesPerson, tblCarriers.ShortName AS Carrier, 0 AS TotalBoxes, 0 as TotalFarmBoxes"
           Sql &= " FROM tblOrders INNER JOIN"
           Sql &= " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN"
           Sql &= " tblCustomers as tblFinalCustomers ON tblOrders.FinalCustomerId = tblFinalCustomers.CustomerId INNER JOIN"
           Sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
           Sql &= " WHERE DueDate >= '" & EscapeSqlText(DueDateFrom) & "'"
           Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & "'"
           If CustomerId <> -1 Then Sql &= " AND tblOrders.CustomerId = " & CustomerId.ToString
           If SalesPersonId <> -1 Then
               Sql &= " AND (tblCustomers.SalesPersonId = " & SalesPersonId.ToString
               Sql &= " OR tblCustomers.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Same as GetOrders, filtered by final customer instead of ordering customer. An empty
       ''' FinalCustomer, not '-1', lists all of them.
       ''' </summary>
       Public Function GetOrdersByFinalCustomer(ByVal CompanyId As Integer, ByVal FinalCustomer As String, ByVal SalesPersonId As Integer, _
               ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT tblOrders.OrderId, tblOrders.CompanyId, tblOrders.CustomerId, tblFinalCustomers.Name as FinalCustomer, tblOrders.PONumber, tblOrders.DueDate,"
           Sql &= " tblCustomers.SalesPersonId, tblOrders.SalesPerson, tblCarriers.ShortName AS Carrier, 0 AS TotalBoxes, 0 as TotalFarmBoxes"
           Sql &= " FROM tblOrders INNER JOIN"
           Sql &= " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN"
           Sql &= " tblCustomers as tblFinalCustomers ON tblOrders.FinalCustomerId = tblFinalCustomers.CustomerId INNER JOIN"
           Sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
           Sql &= " WHERE DueDate >= '" & EscapeSqlText(DueDateFrom) & "'"
           Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & "'"
           If FinalCustomer <> "" Then Sql &= " AND tblOrders.FinalCustomerId IN ( " & CheckedList(FinalCustomer, "-?\d+") & ")"
           If SalesPersonId <> -1 Then
               Sql &= " AND (tblCustomers.SalesPersonId = " & SalesPersonId.ToString
               Sql &= " OR tblCustomers.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Aggregates sales lines from qrySalesLines grouped by the caller's columns. Each group
       ''' gets box counts (all and assigned, for boxes and full boxes), freight and amount.
       ''' Customers, SalesPeople and ProductTypes each take '-1' for all, and SaleTypeId filters
       ''' only when it is zero or more. Columns appears in both SELECT and GROUP BY, so it must
       ''' hold only plain grouping columns.
       ''' </summary>
       Public Function GetOrders(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String, _
               ByVal ProductTypes As String, ByVal SaleTypeId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, _
               ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT " & CheckedList(Columns, SqlName)
           Sql &= ", SUM(Boxes) AS Boxes, SUM(BoxesAssigned) AS BoxesAssigned "
           Sql &= ", SUM(FullBoxes) AS FullBoxes, SUM(FullBoxesAssigned) AS FullBoxesAssigned "
           ' Freight is multiplied by boxes and Price by boxes times pack, so freight reads as a
           ' per-box figure and price as a per-unit one. The casts to MONEY make the products run
           ' in money arithmetic instead of integer arithmetic. Example: 10 boxes of pack 12 at
           ' 0.50 with 2.00 freight per box give Amount 60.00 and Freight 20.00.
           Sql &= ", SUM(CAST(Boxes AS MONEY) * Freight) AS Freight, SUM(CAST(Boxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount "
           Sql &= " FROM qrySalesLines WHERE CompanyId = " & CompanyId.ToString

           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If SalesPeople <> "-1" Then
               ' Several sales people can be given. A line matches when its own sales person is in
               ' the list, or when any listed user is linked to the line's customer in
               ' tblCustomersAndUsers.
               Sql &= " AND (SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
               Sql &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (" & SalesPeople & ")))"
           End If
           Sql &= " AND DueDate >= '" & EscapeSqlText(DueDateFrom) & "'"
           Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & "'"
           ' A negative SaleTypeId, such as -1, leaves every sale type in.
           If SaleTypeId >= 0 Then Sql &= " AND SaleTypeId = " & SaleTypeId.ToString
           If ProductTypes <> "-1" Then Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           Sql &= " GROUP BY " & Columns
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           GetOrders = GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Returns every qryInvoices row with a positive balance, optionally limited to the listed
       ''' sales people and customers ('-1' means all). Rows are always ordered by Customer first.
       ''' SortBy adds a second key, and SortMode then applies to that second key only. Example:
       ''' SortBy 'DueDate' with 'DESC' gives ORDER BY Customer,DueDate DESC, so customers run
       ''' ascending and each customer's invoices newest first.
       ''' </summary>
       Public Function GetOutstandingInvoices(ByVal SalesPeople As String, ByVal Customers As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT * FROM qryInvoices"
           ' Balance > 0 drops paid and overpaid invoices, so only amounts still owed are listed.
           Sql &= " WHERE Balance > 0 "
           If SalesPeople <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If SortBy <> "" Then
               Sql &= " ORDER BY Customer," & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           Else
               ' With no SortBy, the direction applies to the customer name itself.
               Sql &= " ORDER BY Customer " & CheckedList(SortMode, "ASC|DESC")
           End If

           GetOutstandingInvoices = GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Runs the stored procedure [Accounting].[GetOutstandingInvoices], passing every filter as
       ''' a parameter rather than building SQL text. The id lists, sort column and sort mode go as
       ''' plain strings for the procedure to interpret. GroupAReAgingBy defaults to 0 when the
       ''' caller omits it.
       ''' </summary>
       Public Function GetOutstandingInvoices(ByVal SalesPeople As String, ByVal Customers As String, ByVal InvDateFrom As Date, ByVal InvDateTo As Date, ByVal AgingTo As Date, ByVal SortBy As String, ByVal SortMode As String, ByVal CustomerGroups As String, Optional ByVal GroupAReAgingBy As GroupAReAgingBy = 0) As DataTable
           Dim lstParams As New List(Of SqlParameter)
           lstParams.Add(New SqlParameter("@InvDateTo", InvDateTo))
           lstParams.Add(New SqlParameter("@AgingTo", AgingTo))
           lstParams.Add(New SqlParameter("@SalesPeople", SalesPeople))
           lstParams.Add(New SqlParameter("@Customers", Customers))
           lstParams.Add(New SqlParameter("@CustomerGroups", CustomerGroups))
           lstParams.Add(New SqlParameter("@GroupAReAgingBy", GroupAReAgingBy))
           lstParams.Add(New SqlParameter("@SortBy", SortBy))
           lstParams.Add(New SqlParameter("@SortMode", SortMode))

           ' Date is a value type, so comparing it with Nothing tests for the default Date value.
           ' When the caller leaves InvDateFrom at that default, the parameter is left out
           ' entirely. That works only if the procedure declares a default for @InvDateFrom.
           If Not InvDateFrom = Nothing Then lstParams.Add(New SqlParameter("@InvDateFrom", InvDateFrom))

           Return GetDataTableInStoredProcedure("[Accounting].[GetOutstandingInvoices]", lstParams.ToArray)
       End Function

       ''' <summary>
       ''' Returns a new table holding the rows of objDt in the order given by SortBy and SortMode,
       ''' for example 'Customer' and 'DESC'. The copy is built row by row from the DataView rather
       ''' than returned as the view, so the sort is fixed in the new table's row order.
       ''' </summary>
       Private Function SortDataTable(ByVal objDt As DataTable, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim objDv As DataView
           Dim objTable As DataTable

           objDv = New DataView(objDt)
           objDv.Sort = SortBy & " " & SortMode
           objTable = New DataTable()
           Dim objSrcDt As DataTable = objDv.Table

           For Each column As DataColumn In objSrcDt.Columns
               ' Columns.Add with only a name creates String columns, so every value in the copy
               ' is converted to text. Numeric or date columns lose their type, and any later sort
               ' or arithmetic on the copy works on strings.
               objTable.Columns.Add(column.ColumnName)
           Next

           Dim colIndex As Integer
           Dim colCount As Integer = objSrcDt.Columns.Count
           ' Enumerating the DataView yields rows in sorted order. Values are copied by column
           ' index, which lines up because the new columns were added in the source's order.
           For Each objView As DataRowView In objDv
               Dim objRow As DataRow = objTable.NewRow()
               For colIndex = 0 To colCount - 1
                   objRow(colIndex) = objView(colIndex)
               Next
               objTable.Rows.Add(objRow)
           Next
           Return objTable
       End Function

       ''' <summary>
       ''' Sums payment amounts from qryInvoicesAndPayments per the caller's columns over a payment
       ''' date range. The dates arrive as text, are parsed by CDate in the current culture, and are
       ''' written back as invariant yyyyMMdd with 00:00 and 23:59 to cover both end days. Each id
       ''' list takes '-1' for all.
       ''' </summary>
       Public Function GetPayments(ByVal Columns As String, ByVal Customers As String, ByVal ShipToIds As String, _
               ByVal AccountTypes As String, ByVal PaymentTypes As String, ByVal PaymentDateFrom As String, _
               ByVal PaymentDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           ' Balance is not a column of the source. Every occurrence of the text Balance in
           ' Columns is replaced by TotalAmount - TotalPaid, with an alias here and bare in the
           ' GROUP BY.
           Sql = "SELECT " & Columns.Replace("Balance", "TotalAmount - TotalPaid as Balance")
           Sql &= ", SUM(Amount) AS Amount"
           Sql &= " FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate >= '" & CDate(PaymentDateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
           Sql &= " AND PaymentDate <= '" & CDate(PaymentDateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If ShipToIds <> "-1" Then Sql &= " AND ShipToId IN (" & CheckedList(ShipToIds, "-?\d+") & ")"
           If AccountTypes <> "-1" Then Sql &= " AND AccountType IN (" & CheckedList(AccountTypes, "-?\d+") & ")"
           If PaymentTypes <> "-1" Then Sql &= " AND PaymentType IN (" & CheckedList(PaymentTypes, "-?\d+") & ")"
           ' The select list may carry a subquery that looks up the bill-to name. A subquery
           ' cannot be grouped on, so for the GROUP BY it is swapped for the BillToId it depends
           ' on. The text must match the caller's column exactly, including the two spaces before
           ' AS, or the swap does not happen.
           Columns = Columns.Replace("(SELECT Name FROM qryCustomers WHERE CustomerId=qryInvoicesAndPayments.BillToId)  AS BillName", "BillToId")
           Sql &= " GROUP BY  " & Columns.Replace("Balance", "TotalAmount - TotalPaid")
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function


       ''' <summary>
       ''' Lists invoice lines in a due date range with the caller's columns, two of which are
       ''' computed aliases. The GROUP BY is built from the same list after stripping those aliases
       ''' and swapping the bill-name subquery for BillToId. The order expression
       ''' ISNULL(StoreOrderId,orderId) is always grouped on as well.
       ''' </summary>
       Public Function GetDetailInvoices(ByVal Columns As String, ByVal Customers As String, ByVal ShipToIds As String, _
       ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String
           ' TypeProduct is the part of Code before the first dash. Example: in 'ROS-50' the dash
           ' is at position 4, so SUBSTRING takes 3 characters, 'ROS'. A code with no dash makes
           ' CHARINDEX return 0, the CASE gives length 0, and the result is an empty string.
           Columns = Columns.Replace("TypeProduct", "SUBSTRING(Code, 1, (CASE CHARINDEX ('-',Code) WHEN 0 THEN 0 ELSE CHARINDEX ('-',Code)-1 END)) AS TypeProduct")
           ' Orden shows the store order number when there is one and the order id otherwise.
           Columns = Columns.Replace("Orden", "ISNULL(StoreOrderId,orderId) AS Orden")
           Sql = "SELECT " & Columns
           Sql &= " FROM qryInvoiceLines"
           Sql &= " WHERE DueDate >= '" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
           Sql &= " AND DueDate <= '" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If ShipToIds <> "-1" Then Sql &= " AND ShipToId IN (" & CheckedList(ShipToIds, "-?\d+") & ")"
           Columns = Columns.Replace("ISNULL ((SELECT name FROM qryCustomers WHERE CustomerId=qryInvoiceLines.BillToId),'-') AS BillName", "BillToId")
           ' The select list exposes the name as BillName, so a request to sort by BillToId
           ' becomes a sort on the displayed name.
           SortBy = SortBy.Replace("BillToId", "BillName")
           ' Stripping the AS parts leaves the bare expressions, which is what GROUP BY needs.
           Columns = Columns.Replace("AS TypeProduct", "")
           Columns = Columns.Replace("AS Orden", "")
           ' The Orden expression is prepended even when Orden was not selected, so rows from
           ' different orders are never merged.
           Columns = "ISNULL(StoreOrderId,orderId)," & Columns
           Sql &= " GROUP BY  " & Columns
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function


       ''' <summary>
       ''' Lists adjustment rows from qryCreditAndDebitAdjustments in a claim date range. Filters
       ''' cover customer group, customers and bill-to, plus an optional text search over four
       ''' fields. WHERE 1=1 lets every later condition start with AND. The dates go through CDate
       ''' and invariant yyyyMMdd as in GetPayments.
       ''' </summary>
       Public Function GetCreditAndDebitAdjustments(ByVal Columns As String, ByVal Customers As String, ByVal Bill As String, ByVal CustomerGroup As String, ByVal ClaimDateFrom As String, _
       ByVal ClaimDateTo As String, ByVal txtSearch As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String = ""
           Sql += " Select " & Columns
           Sql += " FROM qryCreditAndDebitAdjustments "
           Sql += " WHERE 1=1 "
           Sql &= " AND ClaimDate >= '" & CDate(ClaimDateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
           Sql &= " AND ClaimDate <= '" & CDate(ClaimDateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
           ' CustomerGroup is compared with =, so exactly one group id is expected, not a list.
           Sql &= IIf(CustomerGroup = "-1", "", " AND CustomerGroupId = " & CheckedList(CustomerGroup, "-?\d+") & "")
           Sql &= IIf(Customers = "-1", "", " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")")
           ' Bill has three meanings. Empty or Nothing keeps only rows without a bill-to, '-1'
           ' keeps all rows, and any other list keeps rows with those bill-to ids.
           If String.IsNullOrEmpty(Bill) Then
               Sql &= "AND BillToId IS NULL "
           Else
               Sql &= IIf(Bill = "-1", "", " AND BillToId IN (" & CheckedList(Bill, "-?\d+") & ")")
           End If
           ' CompareTo returns an Integer that the If reads as a Boolean. An empty search gives 0
           ' and adds no filter; any other text gives a non-zero value and turns the search on.
           If txtSearch.CompareTo("") Then
               Sql &= " AND "
               Sql &= " ("
               ' The term is matched as a substring of each field. EscapeSqlText only doubles
               ' quotes, so % and _ in the search text still act as LIKE wildcards.
               Sql &= " ItemCode LIKE '%" & EscapeSqlText(txtSearch) & "%' OR"
               Sql &= " ItemDescription LIKE '%" & EscapeSqlText(txtSearch) & "%' OR"
               Sql &= " ClaimNumber LIKE '%" & EscapeSqlText(txtSearch) & "%' OR"
               Sql &= " EDITranno LIKE '%" & EscapeSqlText(txtSearch) & "%' "
               Sql &= " ) "
           End If
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function


       ''' <summary>
       ''' Fills seven totals for one day through ByRef arguments by running five separate queries.
       ''' Sales are split into flowers and freight, followed by debits, credits, payments and
       ''' discounts; Charges is always 0. CurDate must have no time part, because ' 00:00' and '
       ''' 23:59' are appended to span the day. Customers takes '-1' for all. Each read sits in a
       ''' Try, so the NULL that SUM gives over no rows becomes 0.
       ''' </summary>
       Public Sub GetSalesAndPayments(ByVal CompanyId As Integer, ByVal Customers As String, _
               ByVal CurDate As String, ByRef Flowers As Double, ByRef Freight As Double, ByRef Charges As Double, _
               ByRef Debits As Double, ByRef Credits As Double, ByRef Payments As Double, ByRef Discounts As Double)
           Dim Sql As String
           Dim dtData As DataTable

           ' Sales come from invoice totals joined to released orders by invoice number. Freight
           ' comes from the order side of the same join.
           Sql = "SELECT SUM(tblInvoices.TotalAmount) AS Sales, SUM(qryOrders.Freight) AS Freight"
           Sql &= " FROM qryOrders INNER JOIN"
           Sql &= " tblInvoices ON qryOrders.Invoice = tblInvoices.Invoice"
           Sql &= " WHERE (qryOrders.DueDate BETWEEN '" & EscapeSqlText(CurDate) & " 00:00' AND '" & EscapeSqlText(CurDate) & " 23:59') "
           Sql &= " AND qryOrders.Released = 1 "
           If Customers <> "-1" Then Sql &= " AND tblInvoices.CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           dtData = GetDataTable(Sql)
           Try
               If dtData.Rows(0)("Freight") Is DBNull.Value Then
                   Freight = 0
               Else
                   Freight = dtData.Rows(0)("Freight")
               End If
               ' Flowers is the invoice total less freight. Example: Sales 1200 and Freight 200
               ' give Flowers 1000. A NULL Sales makes the subtraction throw, and the Catch then
               ' sets both Flowers and Freight to 0.
               Flowers = dtData.Rows(0)("Sales") - Freight
           Catch
               Flowers = 0
               Freight = 0
           End Try
           Charges = 0

           ' The queries below reuse the customer list checked in the first one.
           Sql = "SELECT SUM(TotalAmount) AS Amount FROM tblInvoices"
           ' Invoice type 1 is the type PrintStatements prints with a D- prefix and labels Debit.
           ' Only those invoices feed Debits here.
           Sql &= " WHERE InvoiceTypeId = 1"
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(CurDate) & " 00:00' AND '" & EscapeSqlText(CurDate) & " 23:59' "
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           dtData = GetDataTable(Sql)
           Try
               Debits = dtData.Rows(0)("Amount")
           Catch
               Debits = 0
           End Try

           Sql = "SELECT SUM(Amount) AS Amount FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate BETWEEN '" & EscapeSqlText(CurDate) & " 00:00' AND '" & EscapeSqlText(CurDate) & " 23:59' "
           ' AccountType 0 rows are summed as credits; PrintStatements labels the same code
           ' Credit.
           Sql &= " AND AccountType = 0"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           dtData = GetDataTable(Sql)
           Try
               Credits = dtData.Rows(0)("Amount")
           Catch
               Credits = 0
           End Try

           Sql = "SELECT SUM(Amount) AS Amount FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate BETWEEN '" & EscapeSqlText(CurDate) & " 00:00' AND '" & EscapeSqlText(CurDate) & " 23:59' "
           ' Payments count AccountType 1 and 2, and PaymentType 1 is left out for both account
           ' types.
           Sql &= " AND (AccountType = 1 OR AccountType = 2)"
           Sql &= " AND PaymentType <> 1"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           dtData = GetDataTable(Sql)
           Try
               Payments = dtData.Rows(0)("Amount")
           Catch
               Payments = 0
           End Try

           Sql = "SELECT SUM(Amount) AS Amount FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate BETWEEN '" & EscapeSqlText(CurDate) & " 00:00' AND '" & EscapeSqlText(CurDate) & " 23:59' "
           ' AccountType 3 is the code PrintStatements labels Discount.
           Sql &= " AND AccountType = 3"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           dtData = GetDataTable(Sql)
           Try
               Discounts = dtData.Rows(0)("Amount")
           Catch
               Discounts = 0
           End Try

       End Sub

       ''' <summary>
       ''' Counts change-history rows from qryOrdersHistory, grouped by the caller's columns, within
       ''' a range on a chosen date column. Datetype names that column and defaults to LogDate, and
       ''' either way it gets whole-day bounds from 00:00:00 to 23:59:59. SalesPeople, Customers and
       ''' FieldNames take '-1' for all. SaleTypeId filters only when it is zero or more, and
       ''' OrderId narrows the result to one order when given.
       ''' </summary>
       Public Function GetOrdersHistory(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
               ByVal Customers As String, ByVal FieldNames As String, ByVal SaleTypeId As Integer, ByVal DateFrom As DateTime, _
               ByVal DateTo As DateTime, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal Datetype As String = Nothing, Optional ByVal OrderId As String = Nothing) As DataTable

           Dim Sql As String

           ' A caller-supplied date column goes through CheckedList with SqlName before it is
           ' placed in the SQL text, since it is a column name rather than a value.
           Dim strDateType As String = If(
               Datetype Is Nothing, "LogDate",
               CheckedList(Datetype, SqlName))
           Sql = "SELECT " & CheckedList(Columns, SqlName) & ", COUNT(*) AS Quantity "
           Sql &= " FROM qryOrdersHistory"
           Sql &= " WHERE CompanyId=" + CompanyId.ToString
           ' String.Format only places the column name; the formatted date and time are appended
           ' after it.
           Sql &= String.Format(" AND {0} >= '", strDateType) & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00'"
           Sql &= String.Format(" AND {0} <= '", strDateType) & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59'"
           If SaleTypeId >= 0 Then Sql &= " AND SaleTypeId = " & SaleTypeId.ToString
           If SalesPeople <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPeople.Trim, "-?\d+") & ")"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers.Trim, "-?\d+") & ")"
           ' FieldName is compared after RTRIM, so trailing padding in the stored name does not
           ' break the match. The list must be single-quoted strings, such as 'X','Y'.
           If FieldNames <> "-1" Then Sql &= " AND RTRIM(FieldName) IN (" & CheckedList(FieldNames.Trim, "'([^']|'')*'") & ")"
           ' IsNullOrEmpty already covers Nothing, so an empty or missing OrderId adds no filter.
           If Not OrderId Is Nothing AndAlso Not String.IsNullOrEmpty(OrderId) Then
               Sql &= String.Format(" AND OrderId = {0}", CheckedList(OrderId, "-?\d+"))
           End If
           Sql &= " GROUP BY " & Columns
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Returns, through ByRef arguments, the box count and money amount of sales lines in a date
       ''' range. The totals cover one sales person, or everyone when SalesPersonId is negative. It
       ''' opens its own connection and reader on ConnString instead of calling GetDataTable. The
       ''' Finally block closes the reader and releases the command and connection whether or not
       ''' the query fails.
       ''' </summary>
       Public Sub GetSales(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer, _
       ByVal DateFrom As String, ByVal DateTo As String, ByRef Boxes As Integer, ByRef Amount As Single)
           Dim sqlcnx As SqlConnection
           Dim sqlcmd As SqlCommand
           Dim Sql As String
           Dim dr As SqlDataReader

           sqlcnx = New SqlConnection(ConnString)

           ' Amount is Boxes times Pack times Price over all matching lines. ISNULL makes both
           ' values 0 when nothing matches, so the single aggregate row always reads cleanly.
           Sql = "SELECT ISNULL(SUM(Boxes),0) AS Boxes, ISNULL(SUM(Boxes*Pack*Price),0) AS Amount  FROM qrySalesLines"
           Sql &= " WHERE CompanyId = " & CompanyId.ToString
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(DateFrom) & "' AND '" & EscapeSqlText(DateTo) & "'"
           If SalesPersonId >= 0 Then Sql &= " AND SalesPersonId = " & SalesPersonId.ToString

           Try
               sqlcnx.Open()
               sqlcmd = New SqlCommand(Sql, sqlcnx)
               dr = sqlcmd.ExecuteReader

               If dr.Read Then
                   ' Boxes passes through Single before Integer. CInt rounds half to even, so a
                   ' fractional sum such as 12.5 would become 12.
                   Boxes = CInt(CSng(dr("Boxes")))
                   ' Amount is a Single, so large totals keep only about seven significant digits.
                   Amount = dr("Amount")
               End If

           Catch up_ex As Exception
               Throw up_ex
           Finally
               If Not dr Is Nothing Then
                   If Not dr.IsClosed Then
                       dr.Close()
                       dr.Dispose()
                   End If
               End If

               sqlcnx.Close()
               If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
               sqlcnx.Dispose()
           End Try
       End Sub


       ''' <summary>
       ''' Sums budget amounts over an inclusive range of whole months, for one sales person or for
       ''' all when SalesPersonId is negative. Both ends become the first day of their month. Each
       ''' budget row's Month and Year are rebuilt into a first-of-month date, so a month is in
       ''' range when its first day lies between the two ends. Example: MonthFrom 3 and MonthTo 5 of
       ''' the same year cover months 3, 4 and 5.
       ''' </summary>
       Public Function GetBudgets(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer, ByVal YearFrom As Integer, ByVal MonthFrom As Integer, ByVal YearTo As Integer, ByVal MonthTo As Integer) As Single
           Dim sqlcnx As SqlConnection
           Dim sqlcmd As SqlCommand
           Dim Sql As String
           Dim dr As SqlDataReader
           Dim dFrom As String
           Dim dTo As String
           Dim Budget As Single = 0

           sqlcnx = New SqlConnection(ConnString)

           ' New Date throws for a month outside 1 to 12, so invalid month arguments fail here,
           ' before any query runs.
           dFrom = New Date(YearFrom, MonthFrom, 1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
           dTo = New Date(YearTo, MonthTo, 1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

           Sql = "SELECT ISNULL(SUM(Budget),0) AS Budget FROM qrySalesBudget "
           Sql &= " WHERE CompanyId=" + CompanyId.ToString
           ' The rebuilt string has the form month/1/year. The CAST reads it correctly only when
           ' the server's date format is month first.
           Sql &= " AND CAST((CAST(Month AS VARCHAR) + '/1/' + CAST(Year AS VARCHAR)) AS DATETIME)"
           Sql &= " BETWEEN '" & dFrom & "' AND '" & dTo & "'"
           If SalesPersonId >= 0 Then Sql &= " AND SalespersonId = " & SalesPersonId.ToString

           Try
               sqlcnx.Open()
               sqlcmd = New SqlCommand(Sql, sqlcnx)
               dr = sqlcmd.ExecuteReader

               ' ISNULL makes the sum 0 when no budget rows match, and the value is narrowed to
               ' Single on assignment.
               If dr.Read Then Budget = dr("Budget")

           Catch up_ex As Exception
               Throw up_ex
           Finally
               If Not dr Is Nothing Then
                   If Not dr.IsClosed then
                       dr.Close()
                       dr.Dispose()
                   End If
               End If

               sqlcnx.Close()
               If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
               sqlcnx.Dispose()
           End Try
           Return Budget
          
       End Function

       ''' <summary>
       ''' Gives one row per customer with open credit and a net balance, which is the invoice
       ''' balances summed minus the customer's open credit. Example: balances of 300 and 200 with
       ''' an OpenCredit of 100 give Balance 400. OpenCredit is a grouping column, so it must hold
       ''' the same value on every invoice row of a customer or that customer splits into several
       ''' rows.
       ''' </summary>
       Public Function GetStatementsSummary(ByVal SalespersonId As Integer, ByVal Status As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String = ""

           Sql = "SELECT CustomerId, Customer, SalespersonId, SalesPerson, OpenCredit, SUM(Balance) - OpenCredit AS Balance"
           Sql &= " FROM qryInvoices"
           ' SalespersonId -1 lists every sales person's customers.
           If SalespersonId <> -1 Then Sql &= " WHERE SalespersonId = " & SalespersonId.ToString
           Sql &= " GROUP BY CustomerId, Customer, SalespersonId, SalesPerson, OpenCredit "
           ' Status 1 keeps customers whose net balance is not zero, 2 keeps those at exactly
           ' zero, and any other value keeps all. The expression is repeated in HAVING because a
           ' select alias cannot be used there.
           Select Case Status
               Case 1
                   Sql &= " HAVING SUM(Balance) - OpenCredit <> 0"
               Case 2
                   Sql &= " HAVING SUM(Balance) - OpenCredit = 0"
           End Select

           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           GetStatementsSummary = GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Same summary as GetStatementsSummary, grouped by bill-to account. Invoices of customers
       ''' with a bill-to are counted under the bill-to customer, name and sales person; the rest
       ''' count under their own. Open credit is summed, through a correlated subquery, over every
       ''' customer whose bill-to (or own id, when it has none) equals the group's key.
       ''' </summary>
       Public Function GetStatementsSummaryByBillTo(ByVal SalespersonId As Integer, ByVal Status As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String = ""
           ' The open-credit subquery is kept as text so the HAVING filters below can repeat it,
           ' since HAVING cannot refer to the OpenCredit alias.
           Dim Opencredit As String = "(
                SELECT SUM(ISNULL(a.OpenCredit,0)) FROM tblCustomers a WHERE ISNULL(a.BillToId,a.CustomerId) = ISNULL(qryInvoicesBill.BillCustomerId, qryInvoicesBill.CustomerId )
                 )"
           Sql = "SELECT ISNULL(BillCustomerId, CustomerId ) CustomerId, ISNULL(BillCustomer, Customer) AS Customer , ISNULL(BillSalesPersonId, SalesPersonId) SalespersonId, ISNULL(BillSalesPerson, SalesPerson) SalesPerson, 
                (
                SELECT SUM(ISNULL(a.OpenCredit,0)) FROM tblCustomers a WHERE ISNULL(a.BillToId,a.CustomerId) = ISNULL(qryInvoicesBill.BillCustomerId, qryInvoicesBill.CustomerId )
                 ) OpenCredit

                , SUM(Balance) - (SELECT ISNULL(SUM(a.OpenCredit),0) FROM tblCustomers a WHERE ISNULL(a.BillToId,a.CustomerId) = ISNULL(qryInvoicesBill.BillCustomerId, qryInvoicesBill.CustomerId )) AS Balance "
           Sql &= " FROM qryInvoicesBill"
           ' The sales person filter uses the bill-to's sales person when there is one, and the
           ' customer's own otherwise.
           If SalespersonId <> -1 Then Sql &= " WHERE ISNULL(BillSalesPersonId, SalesPersonId) = " & SalespersonId.ToString
           Sql &= " GROUP BY ISNULL(BillCustomerId, CustomerId ), ISNULL(BillCustomer, Customer), ISNULL(BillSalesPersonId, SalesPersonId), ISNULL(BillSalesPerson, SalesPerson)  "
           Select Case Status
               Case 1
                   Sql &= " HAVING SUM(Balance) - " & Opencredit & " <> 0"
               Case 2
                   Sql &= " HAVING SUM(Balance) - " & Opencredit & " = 0"
           End Select

           ' With no SortBy, rows are ordered by the displayed bill-to or customer name.
           If SortBy <> "" Then
               Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           Else
               Sql &= " ORDER BY ISNULL(BillCustomer, Customer) " & CheckedList(SortMode, "ASC|DESC")
           End If

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Builds one HTML string of monthly statements, one statement for each customer id in the
       ''' comma-separated Customers text, with page breaks between customers and between pages. For
       ''' each customer it gathers open credit, aging buckets, bill-to details and statement lines
       ''' from GetOpenCredit, GetAging and GetStatementLines. It then writes the lines in pages of
       ''' 30 with running totals. The AR setting GroupAReStatementsBy decides whether everything is
       ''' keyed by the customer alone or by bill-to account.
       ''' </summary>
       Public Function PrintStatements(ByVal CompanyId As Integer, ByVal Customers As String, _
       ByVal Year As Integer, ByVal Month As Integer) As String
           Dim customerItems As String()
           Dim marginLeft As Single
           Dim allPages As Integer
           Dim page As Integer
           Dim dtCompany As DataTable
           Dim dr As DataRow
           Dim dtStatement As DataTable
           Dim dr2 As DataRow
           Dim CompanyAddress As String
           Dim CompanyCity As String
           Dim CompanyState As String
           Dim CompanyTollFree As String
           Dim CompanyPhone As String
           Dim CompanyFax As String
           Dim CompanyZipCode As String
           Dim CompanyLogo As String
           Dim data As String
           Dim datacommons As String
           Dim i As Integer
           Dim CustomerId As Integer
           Dim objSal As New DataManagerSales(ConnString)
           Dim objCom As New DataManagerCompanies(ConnString)
           Dim objCus As New DataManagerCustomers(ConnString)
           ' Rows per page. Only statement rows count toward this limit; the extra total and
           ' open-credit lines do not.
           Dim productsByPage As Integer = 30
           Dim indexPage As Integer
           Dim itemsPage As Integer
           Dim itemItems As Integer
           Dim totalFlowers As Double
           Dim totalDebits As Double
           Dim totalCredits As Double
           Dim minimalCredits As Double
           Dim itemCharges As Double
           Dim itemDebits As Double
           Dim itemCredits As Double
           Dim itemBalance As Double
           Dim openCredit As Double
           Dim balance As Double
           Dim creditAux As Double
           Dim Current As Double
           Dim Over30 As Double
           Dim Over60 As Double
           Dim Over90 As Double
           Dim CustomerNumber As String
           Dim BillToName As String
           Dim BillToAddress As String
           Dim BillToCity As String
           Dim BillToState As String
           Dim BillToZipCode As String
           Dim BillTo As Integer
           ' Month abbreviations, indexed by Month - 1 for the footer caption.
           Dim months() As String = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
           ' DateFrom and DateTo span the whole statement month. DateTo is the cut-off for open
           ' credit and aging.
           Dim DateFrom As New Date(Year, Month, 1)
           Dim DateTo As New Date(Year, Month, Date.DaysInMonth(Year, Month))
           Dim GroupAReStatementsBy As Integer
           ' DataManagerSettings is given this instance's connection string through a class-level
           ' property before its accounting settings are read.
           DataManagerSettings.ConnString = ConnString
           GroupAReStatementsBy = DataManagerSettings.GetAccountingSettings.Item("GroupAReStatementsBy")

           Dim LastUpdated As String = Format(Date.Now, "MM/dd/yyyy HH:mm")
           Dim printTypes() As String = {"Credit", "Open Credit", "Payment", "Discount", "Sale", "Debit"}

           customerItems = Customers.Split(",")

           'Compañia
           dtCompany = objCom.GetCompanyInfo(CompanyId)
           ' Company address lines come from the billing address when one is set, and otherwise
           ' from the main address, phone and fax. State and ZipCode come from the main columns in
           ' both branches.
           dr = dtCompany.Rows(0)
           If dr("BillAddress") Is DBNull.Value Then
               CompanyAddress = CStr(dr("Address")).Trim
               CompanyCity = CStr(dr("City")).Trim
               CompanyState = CStr(dr("State")).Trim
               If Not dr("TollFreeNumber") Is DBNull.Value Then
                   CompanyTollFree = CStr(dr("TollFreeNumber")).Trim
               Else
                   CompanyTollFree = ""
               End If
               CompanyPhone = CStr(dr("PhoneNumber")).Trim
               CompanyFax = CStr(dr("Fax")).Trim
               CompanyZipCode = CStr(dr("ZipCode")).Trim
               CompanyLogo = dr("Logo").ToString.Trim
           Else
               CompanyAddress = dr("BillAddress").ToString.Trim
               CompanyCity = dr("BillCity").ToString.Trim
               CompanyState = dr("State").ToString.Trim
               CompanyZipCode = dr("ZipCode").ToString.Trim
               CompanyTollFree = dr("BillTollFreeNumber").ToString.Trim
               CompanyPhone = dr("BillPhoneNumber").ToString.Trim
               CompanyFax = dr("BillFax").ToString.Trim
               CompanyLogo = dr("Logo").ToString.Trim
           End If

           data = ""
           Dim openCreditTotal As Double
           marginLeft = 0

           ' Totals and per-customer buffers are reset inside this loop; only data keeps growing
           ' across customers.
           For i = 0 To customerItems.Length - 1
               CustomerId = customerItems(i)

               ' openCreditTotal is the open credit up to the month's last day, for the customer
               ' alone or for its bill-to account depending on the setting. openCredit is what
               ' GetOpenCredit returns for the statement year and month. Their difference is
               ' printed as the carried-in credit line on the first row.
               If GroupAReStatementsBy = Enums.GroupAReStatementsBy.CustomerId Then
                   openCreditTotal = objSal.GetOpenCredit(CustomerId, DateTo)

               Else
                   openCreditTotal = objSal.GetOpenCreditByBillToIdOrCustomerId(CustomerId, DateTo)
               End If
               ' GetAging returns the total balance due as of DateTo and fills the four aging
               ' buckets by reference.
               balance = GetAging(CustomerId, DateTo, Current, Over30, Over60, Over90, GroupAReStatementsBy)
               openCredit = objSal.GetOpenCredit(CustomerId, Year, Month)

               ' datacommons is the aging box printed in the footer, and its Total subtracts open
               ' credit from the aged balance. Example: balance 500 and openCreditTotal 120 print
               ' Open Credit -$120.00 and Total $380.00.
               datacommons = "<table style='background-color:gray;font-size:8pt' border='0' cellspacing='1'>"
               datacommons &= "<tr align='center'>"
               datacommons &= "<td align='center' class='aging' width='90'>Current</td>"
               datacommons &= "<td align='center' class='aging' width='90'>Over 30</td>"
               datacommons &= "<td align='center' class='aging' width='90'>Over 60</td>"
               datacommons &= "<td align='center' class='aging' width='90'>Over 90</td>"
               datacommons &= "<td align='center' class='aging' width='90'>Open Credit</td>"
               datacommons &= "<td align='center' class='aging' width='90'><b>Total</b></td>"
               datacommons &= "</tr>"
               datacommons &= "<tr style='background-color:white;'>"
               datacommons &= "<td align='right'>$" & Format(Current, "#,###,##0.00") & "</td>"
               datacommons &= "<td align='right'>$" & Format(Over30, "#,###,##0.00") & "</td>"
               datacommons &= "<td align='right'>$" & Format(Over60, "#,###,##0.00") & "</td>"
               datacommons &= "<td align='right'>$" & Format(Over90, "#,###,##0.00") & "</td>"
               datacommons &= "<td align='right'>-$" & Format(openCreditTotal, "#,###,##0.00") & "</td>"
               datacommons &= "<td align='right'><b>$" & Format(balance - openCreditTotal, "#,###,##0.00") & "</b></td>"
               datacommons &= "</tr>"
               datacommons &= "</table>"

               'Customer 
               dtCompany = objCus.GetCustomer(CustomerId)
               dr = dtCompany.Rows(0)
               CustomerNumber = CStr(dr("AccountNumber")).Trim
               ' With a bill-to set, the name comes from the customer's BillName and falls back to
               ' the bill-to customer's Name when blank. dr then switches to the bill-to row, so
               ' the address fields below are read from the bill-to customer. A failed read of
               ' BillName, such as a DBNull that CStr cannot convert, yields a non-breaking space
               ' instead.
               If Not dr("BillToId") Is DBNull.Value Then
                   Try
                       BillToName = CStr(dr(("BillName"))).Trim
                   Catch
                       BillToName = "&nbsp;"
                   End Try
                   BillTo = dr("BillToId")
                   dtCompany = objCus.GetCustomer(BillTo)
                   dr = dtCompany.Rows(0)
                   If BillToName = "" Then BillToName = CStr(dr("Name")).Trim
               Else
                   ' Without a bill-to, the customer's own BillName is used, or its Name when that
                   ' read throws.
                   Try
                       BillToName = CStr(dr(("BillName"))).Trim
                   Catch
                       BillToName = CStr(dr("Name")).Trim
                   End Try
               End If
               ' Each address part falls back to &nbsp; when the column is missing or null, so the
               ' HTML cell is never empty.
               Try
                   BillToAddress = CStr(dr("BillAddress")).Trim
               Catch
                   BillToAddress = "&nbsp;"
               End Try
               Try
                   BillToCity = CStr(dr("BillCity")).Trim
               Catch
                   BillToCity = "&nbsp;"
               End Try
               Try
                   BillToState = CStr(dr("BillState")).Trim
               Catch
                   BillToState = "&nbsp;"
               End Try
               Try
                   BillToZipCode = CStr(dr("BillZipCode")).Trim
               Catch
                   BillToZipCode = "&nbsp;"
               End Try

               'Lineas del reporte
               dtStatement = GetStatementLines(CustomerId, Year, Month, GroupAReStatementsBy)
               ' One extra slot is added to the row count before dividing by the page size.
               ' Example: 29 rows make 1 page, while 30 rows make 2, where the second page carries
               ' headers and the totals but no rows. With no rows at all there is still one page,
               ' but the open-credit lines, which are written inside the row loop, do not appear.
               allPages = CInt(Math.Ceiling((dtStatement.Rows.Count + 1) / productsByPage))
               itemsPage = 0
               totalCredits = 0
               totalDebits = 0
               totalFlowers = 0
               minimalCredits = 0
               creditAux = 0

               ' A page break separates customers; the first customer starts without one.
               If i > 0 Then
                   data &= "<div style='display:block;page-break-before: always;'></div>"
               End If

               ' Each page repeats the company header, account number, page count and bill-to
               ' block before its rows.
               For page = 1 To allPages
                   If page > 1 Then data &= "<div style='display:block;page-break-before: always;'></div>"
                   data &= "<table border='0' cellspacing='0' style='width:100%;'><tr><td>"
                   data &= "<br>"
                   data &= "<br>"

                   data &= "<table border='0' cellspacing='0' width='100%'>"
                   data &= "<tr>"
                   ' The logo path is relative, so it resolves two folders above the page that
                   ' displays this HTML.
                   data &= "<td rowspan='6' width='230'><img src='../../Images/Logos/" & CompanyLogo & "' style='width:210px;height:100px;'></td>"
                   data &= "<td align='center'>" & CompanyAddress & "</td>"
                   data &= "<td colspan='2' style='font-weight:bold;'>STATEMENTS</td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td align='center'>" & CompanyCity & ", " & CompanyState & " " & CompanyZipCode & "</td>"
                   data &= "<td width='100'><b>Account</b></td><td width='120'>" & CustomerNumber & "</td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td></td>"
                   data &= "<td><b>Page No.</b></td><td>" & page.ToString & " of " & allPages.ToString & "</td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td align='center'>Phone " & CompanyPhone & "</td>"
                   data &= "<td></td><td></td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td align='center'>Fax " & CompanyFax & "</td>"
                   data &= "<td></td><td></td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   If CompanyTollFree <> "" Then
                       data &= "<td align='center'>Toll Free " & CompanyTollFree & "</td>"
                   Else
                       data &= "<td></td>"
                   End If
                   data &= "<td></td><td></td>"
                   data &= "</tr>"
                   data &= "</table>"

                   data &= "<br>"
                   data &= "<br>"
                   data &= "<br>"

                   data &= "<table border='0' cellspacing='0' width='100%'>"
                   data &= "<tr>"
                   data &= "<td width='50%' align='center'>"

                   data &= "<table border='0' cellspacing='1' width='300' height='90'>"
                   data &= "<tr>"
                   data &= "<td><b>Bill To:</b></td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td>" & BillToName & "</td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td>" & BillToAddress & "</td>"
                   data &= "</tr>"
                   data &= "<tr>"
                   data &= "<td>" & BillToCity & ", " & BillToState & " " & BillToZipCode & "</td>"
                   data &= "</tr>"
                   data &= "</table>"

                   data &= "</td>"
                   data &= "<td width='50%' align='center'>"

                   data &= "</td>"
                   data &= "</tr>"
                   data &= "</table>"

                   data &= "<br>"
                   data &= "<br>"

                   data &= "<table cellspacing='1' width='100%'>"
                   data &= "<tr align='center' style='font-size:8pt;background-color:gray;'>"
                   data &= "<td width='80' class='header'>Invoice</td>"
                   data &= "<td width='75' class='header'>Date</td>"
                   data &= "<td width='110' class='header'>Reference</td>"
                   data &= "<td class='header'>Transaction</td>"
                   data &= "<td width='105' class='header'>Debits</td>"
                   data &= "<td width='105' class='header'>Credits</td>"
                   data &= "<td width='105' class='header'>Balance</td>"
                   data &= "</tr>"

                   ' itemItems counts statement rows printed on the current page.
                   itemItems = 0
                   ' Each page resumes at itemsPage, the index just after the last row printed on
                   ' the previous page.
                   For indexPage = itemsPage To dtStatement.Rows.Count - 1
                       ' Only the very first statement row, on page 1, can trigger the carried-in
                       ' open credit line. Its amount is openCreditTotal less openCredit, and it
                       ' is added to totalCredits. If that first row is already an invoice (Type
                       ' 2), there are no credit rows, so the Total Credits line is printed at
                       ' once.
                       If indexPage = 0 AndAlso (openCreditTotal - openCredit) <> 0 Then

                           data &= "<tr style='font-size:8pt;color:darkblue;' valign='top'>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='left'>Open Credit Comes</td>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='right'>$" & Format(openCreditTotal - openCredit, "#,###,###,##0.00") & "&nbsp;&nbsp;</td>"
                           data &= "<td align='center'>-</td>"
                           data &= "</tr>"
                           totalCredits += (openCreditTotal - openCredit)
                           If dtStatement.Rows(indexPage)("Type") = 2 Then
                               data &= "<tr style='font-size:8pt;'>"
                               data &= "<td colspan='5' align='right'><b>Total Credits:</b></td>"
                               data &= "<td align='right'><b>$</font>" & Format(totalCredits, "#,###,###,##0.00") & "</b>&nbsp;&nbsp;</td>"
                               data &= "<td>&nbsp;</td>"
                               data &= "</tr>"
                           End If
                       End If
                       dr2 = dtStatement.Rows(indexPage)
                       data &= "<tr style='font-size:8pt;' valign='top'>"

                       ' Types 0 and 1 are the credit rows from GetStatementLines: single credits
                       ' or discounts, and payments summed by reference. They fill only the
                       ' Credits column and add to totalCredits.
                       If dr2("Type") = 0 Or dr2("Type") = 1 Then
                           If dr2("Invoice") Is DBNull.Value Then
                               data &= "<td align='center'>-</td>"
                           Else
                               ' Invoice numbers print as six digits for regular invoices (type 0
                               ' or missing) and as D- plus five digits for type 1. Example: 1234
                               ' prints as 001234 or D-01234.
                               If dr2("InvoiceTypeId") Is DBNull.Value Then
                                   data &= "<td align='center'>" & Format(dr2("Invoice"), "000000") & "</td>"
                               ElseIf dr2("InvoiceTypeId") = 0 Then
                                   data &= "<td align='center'>" & Format(dr2("Invoice"), "000000") & "</td>"
                               ElseIf dr2("InvoiceTypeId") = 1 Then
                                   data &= "<td align='center'>D-" & Format(dr2("Invoice"), "00000") & "</td>"
                               End If
                           End If
                           data &= "<td align='center'>" & Format(dr2("PaymentDate"), "MM/dd/yyyy") & "</td>"
                           If dr2("ReferenceNumber") Is DBNull.Value Then
                               data &= "<td align='center'>-</td>"
                           Else
                               data &= "<td align='center'>" & CStr(dr2("ReferenceNumber")).Trim & "</td>"
                           End If
                           ' AccountType indexes printTypes: 0 Credit, 1 Open Credit, 2 Payment, 3
                           ' Discount, 4 Sale, 5 Debit. GetStatementLines sets 2 on payment rows
                           ' and 4 or 5 on invoice rows.
                           data &= "<td align='left'>" & printTypes(dr2("AccountType")).Trim & "</td>"
                           itemCredits = dr2("Credits")
                           totalCredits += itemCredits
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='right'>$" & Format(itemCredits, "#,###,###,##0.00") & "&nbsp;&nbsp;</td>"
                           data &= "<td align='center'>-</td>"
                       ElseIf dr2("Type") = 2 Then
                           If dr2("PaymentDate") Is DBNull.Value Then
                               data &= "<td align='center' colspan='2'>&nbsp;</td>"
                               If dr2("ReferenceNumber") Is DBNull.Value Then
                                   data &= "<td align='center'>-</td>"
                               Else
                                   data &= "<td align='center'>" & CStr(dr2("ReferenceNumber")).Trim & "</td>"
                               End If
                               data &= "<td align='center' colspan='4'>&nbsp;</td>"
                           Else
                               If dr2("Invoice") Is DBNull.Value Then
                                   data &= "<td align='center'>-</td>"
                               Else
                                   If dr2("InvoiceTypeId") Is DBNull.Value Then
                                       data &= "<td align='center'>" & Format(dr2("Invoice"), "000000") & "</td>"
                                   ElseIf dr2("InvoiceTypeId") = 0 Then
                                       data &= "<td align='center'>" & Format(dr2("Invoice"), "000000") & "</td>"
                                   ElseIf dr2("InvoiceTypeId") = 1 Then
                                       data &= "<td align='center'>D-" & Format(dr2("Invoice"), "00000") & "</td>"
                                   End If
                               End If
                               data &= "<td align='center'>" & Format(dr2("PaymentDate"), "MM/dd/yyyy") & "</td>"

                               If dr2("ReferenceNumber") Is DBNull.Value Then
                                   data &= "<td align='center'>-</td>"
                               Else
                                   data &= "<td align='center'>" & CStr(dr2("ReferenceNumber")).Trim & "</td>"
                               End If
                               data &= "<td align='left'>" & printTypes(dr2("AccountType")).Trim & "</td>"

                               ' On an invoice row, Debits holds what was owed at the start of the
                               ' month and Credits what was paid during it. Here the names swap:
                               ' itemCharges is the owed amount and itemDebits the payment. A
                               ' payment above the owed amount is capped and the excess kept.
                               ' Example: owed 100 and paid 130 show 100 paid and balance 0, and
                               ' add 30 to creditAux; owed 100 and paid 40 show balance 60.
                               itemDebits = dr2("Credits")
                               itemCharges = dr2("Debits")
                               If itemDebits > itemCharges Then
                                   ' openCredit, first set from GetOpenCredit, is overwritten here
                                   ' for each invoice. It is read as the month's open credit only
                                   ' at the first row, before any invoice row has been printed.
                                   openCredit = ((itemDebits - itemCharges))
                                   itemDebits = itemCharges
                               Else
                                   openCredit = 0
                               End If
                               itemBalance = itemCharges - itemDebits
                               ' minimalCredits sums the capped payments, totalFlowers the
                               ' remaining invoice balances and totalDebits the owed amounts.
                               ' These three feed the totals row on the last page.
                               minimalCredits += itemDebits
                               totalFlowers += (itemCharges - itemDebits)
                               totalDebits += itemCharges
                               creditAux += openCredit
                               data &= "<td align='right'>$" & Format(itemCharges, "#,###,###,##0.00") & "&nbsp;&nbsp;</td>"
                               data &= "<td align='right'>$" & Format(itemDebits, "#,###,###,##0.00") & "&nbsp;-</td>"
                               data &= "<td align='right'>$" & Format(itemBalance, "#,###,###,##0.00") & "&nbsp;&nbsp;</td>"
                           End If
                       End If
                       data &= "</tr>"

                       ' A Total Credits line closes the credit section. It appears after a
                       ' payment row (Type 1) that is followed by an invoice row, or after a final
                       ' row that is a payment.
                       If indexPage < dtStatement.Rows.Count - 1 Then
                           If dtStatement.Rows(indexPage)("Type") = 1 AndAlso dtStatement.Rows(indexPage + 1)("Type") = 2 Then
                               data &= "<tr style='font-size:8pt;'>"
                               data &= "<td colspan='5' align='right'><b>Total Credits:</b></td>"
                               data &= "<td align='right'><b>$</font>" & Format(totalCredits, "#,###,###,##0.00") & "</b>&nbsp;&nbsp;</td>"
                               data &= "<td>&nbsp;</td>"
                               data &= "</tr>"
                           End If
                       Else
                           If dtStatement.Rows(indexPage)("Type") = 1 Then
                               data &= "<tr style='font-size:8pt;'>"
                               data &= "<td colspan='5' align='right'><b>Total Credits:</b></td>"
                               data &= "<td align='right'><b>$</font>" & Format(totalCredits, "#,###,###,##0.00") & "</b>&nbsp;&nbsp;</td>"
                               data &= "<td>&nbsp;</td>"
                               data &= "</tr>"
                           End If
                       End If
                       ' After the last row, a positive openCreditTotal is shown as a credit and a
                       ' negative balance, matching the footer's Open Credit cell.
                       If indexPage = dtStatement.Rows.Count - 1 AndAlso openCreditTotal > 0 Then
                           data &= "<tr style='font-size:8pt;' style='color:darkblue;'>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='center'>-</td>"
                           data &= "<td align='left'>Open Credit</td>"
                           data &= "<td align='right'>-</td>"
                           data &= "<td align='right'>$" & Format(openCreditTotal, "#,###,###,##0.00") & "&nbsp;-</td>"
                           data &= "<td align='right'>-$" & Format(openCreditTotal, "#,###,###,##0.00") & "&nbsp;&nbsp;</td>"
                           data &= "</tr>"
                       End If

                       ' Only statement rows count toward the page limit. Once it is reached,
                       ' itemsPage records where the next page begins and the row loop ends.
                       itemItems = itemItems + 1
                       If itemItems = productsByPage Then
                           itemsPage = indexPage + 1
                           Exit For
                       End If
                   Next
                   data &= "</table>"

                   ' The totals row appears once, on the last page. Open credit is added to the
                   ' credits column and taken off the balance. Example: totalFlowers 500 and
                   ' openCreditTotal 120 give a balance total of 380, matching the footer Total
                   ' when the aged balance is also 500.
                   If page = allPages Then
                       minimalCredits += openCreditTotal
                       data &= "<table border='0' cellspacing='0' width='100%'>"
                       data &= "<tr style='font-size:8pt;'>"
                       data &= "<td align='right'><b>Total:</b></td>"
                       data &= "<td width='103' align='right' style='border-style:ridge;border-width:2px;'><b>$" & _
                           Format(totalDebits, "#,###,###,##0.00") & "&nbsp;&nbsp;</b></td>"
                       data &= "<td width='102' align='right' style='border-style:ridge;border-width:2px;'><b>$" & _
                           Format(minimalCredits, "#,###,###,##0.00") & "&nbsp;-</b></td>"
                       data &= "<td width='102' align='right' style='border-style:ridge;border-width:2px;'><b>$" & _
                           Format(totalFlowers - openCreditTotal, "#,###,###,##0.00") & "&nbsp;&nbsp;</b></td>"
                       data &= "</tr>"
                       data &= "</table>"
                       totalCredits = 0
                   End If

                   data &= "</td></tr>"
                   data &= "<tr><td>"
                   data &= "<table border='0' cellspacing='0' width='100%' style='font-size:6pt;'>"
                   data &= "<tr valign='top'>"
                   Try
                       ' In customer mode the aging box repeats on every page; in bill-to mode it
                       ' is printed only on the last page.
                       If GroupAReStatementsBy = Enums.GroupAReStatementsBy.CustomerId Then
                           data &= "<td>" _
                               & datacommons _
                               & "<br>" & _
                       "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Printed : " & Today.ToShortDateString _
                       & " &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Statements: " & months(Month - 1) & "-" & Year.ToString & "</td>"
                       Else
                           If page = allPages Then
                               data &= "<td>" _
                                & datacommons _
                                & "<br>" & _
                        "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Printed : " & Today.ToShortDateString _
                        & " &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Statements: " & months(Month - 1) & "-" & Year.ToString & "</td>"
                           End If
                       End If
                   Catch
                       ' Any failure while building this footer leaves an empty cell instead of
                       ' stopping the whole document.
                       data &= "<td></td>"
                   End Try
                   data &= "</tr>"
                   data &= "</table>"
                   data &= "</td></tr>"
                   data &= "</table>"

                   marginLeft += 10.679

               Next

           Next

           PrintStatements = data
       End Function


       ''' <summary>
       ''' Builds one month's statement rows in the order PrintStatements prints them. First come
       ''' the month's individual credits and discounts (Type 0), then payments summed per reference
       ''' and date (Type 1). Then comes one row per invoice with a balance at the start of the
       ''' month (Type 2), each followed by rows for any extra payment references. The grouping mode
       ''' decides whether rows match on CustomerId or on the bill-to account, with the customer
       ''' itself as fallback.
       ''' </summary>
       Public Function GetStatementLines(ByVal CustomerId As Integer, ByVal Year As Integer, _
       ByVal Month As Integer, Optional ByVal GroupAReStatementsByEnum As Enums.GroupAReStatementsBy = Enums.GroupAReStatementsBy.ShipTo) As DataTable
           'Obtiene las lineas de la factura (creditos y factura del mes)
           Dim Sql As String
           Dim dtLines As DataTable
           Dim dtPayments As DataTable
           Dim dr As DataRow
           Dim NewRow As DataRow
           Dim Reference() As String
           Dim i As Integer
           Dim PartialLast As Double
           Dim PartialCurrent As Double
           Dim DaysMonth As Integer
           Dim DateFrom As String
           Dim DateTo As String
           ' DaysInMonth gives the real last day, 28 to 31, leap years included, so DateTo closes
           ' the month exactly.
           DaysMonth = Date.DaysInMonth(Year, Month)
           DateFrom = New Date(Year, Month, 1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
           DateTo = New Date(Year, Month, DaysMonth).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

           'Get Credits First
           Sql = "  SELECT ReferenceNumber, PaymentDateYYYYMMDD AS PaymentDate, AccountType, Amount AS Credits, Invoice, InvoiceTypeId, 0 AS Type "
           Sql &= " FROM qryInvoicesAndPayments "
           If GroupAReStatementsByEnum = Enums.GroupAReStatementsBy.CustomerId Then
               Sql &= " WHERE CustomerId = " + CustomerId.ToString
           Else
               Sql &= " WHERE ISNULL(BillToId,CustomerId) = " + CustomerId.ToString
           End If
           ' AccountType 0 and 3 rows are listed one by one and keep their own invoice numbers.
           Sql &= " AND (AccountType=0 OR AccountType=3)"
           Sql &= " AND (PaymentDate BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59') "
           Sql &= " UNION ALL "
           ' Payments are summed per reference and date, get AccountType 2 whatever their source,
           ' and carry no invoice. One payment spread over several invoices therefore prints as a
           ' single line.
           Sql &= " SELECT ReferenceNumber, PaymentDateYYYYMMDD, 2 AS AccountType, SUM(Amount) AS Credits, NULL AS Invoice, NULL AS InvoiceTypeId, 1 AS Type "
           Sql &= " FROM qryInvoicesAndPayments "
           If GroupAReStatementsByEnum = Enums.GroupAReStatementsBy.CustomerId Then
               Sql &= " WHERE CustomerId = " + CustomerId.ToString
           Else
               Sql &= " WHERE ISNULL(BillToId,CustomerId) = " + CustomerId.ToString
           End If
           Sql &= " AND (AccountType=1 OR (AccountType=2 AND PaymentType<>1))"
           Sql &= " AND (PaymentDate BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59')"
           Sql &= " GROUP BY ReferenceNumber, PaymentDateYYYYMMDD "
           ' In a UNION, the ORDER BY sorts the combined rows using the first select's column
           ' names. Type puts every single credit before every payment, then AccountType places
           ' credits (0) before discounts (3), and dates order within each.
           Sql &= " ORDER BY Type, AccountType, PaymentDate ASC "

           dtLines = GetDataTable(Sql)
           ' Debits is not part of the query. It is added for the invoice rows below and stays
           ' null on credit rows.
           dtLines.Columns.Add("Debits", Type.GetType("System.Double"))

           dtPayments = GetInvoicesStatement(CustomerId, Year, Month, GroupAReStatementsByEnum)
           ' GetStatementLine overwrites PartialLast, PartialCurrent and Reference for every
           ' invoice, so nothing carries over between invoices.
           For Each dr In dtPayments.Rows
               GetStatementLine(dr("Invoice"), dr("InvoiceTypeId"), Year, Month, PartialLast, PartialCurrent, Reference)
               NewRow = dtLines.NewRow
               NewRow("ReferenceNumber") = Reference(0)
               ' Invoice rows carry their due date in the PaymentDate column, so they print under
               ' the same Date heading as payments.
               NewRow("PaymentDate") = dr("DueDate")
               ' Regular invoices get AccountType 4 and debit invoices 5, printed as Sale and
               ' Debit.
               If dr("InvoiceTypeId") = 0 Then
                   NewRow("AccountType") = 4
               ElseIf  dr("InvoiceTypeId") = 1 Then
                   NewRow("AccountType") = 5
               End If
               ' Debits is the invoice total less everything paid before the month, and Credits is
               ' what was paid within it. Example: a 1000 invoice with 400 paid earlier and 250
               ' this month gets Debits 600 and Credits 250, and PrintStatements shows a balance
               ' of 350.
               NewRow("Debits") = CDbl(dr("TotalAmount") - PartialLast)
               NewRow("Credits") = PartialCurrent
               NewRow("Invoice") = dr("Invoice")
               NewRow("Type") = 2
               dtLines.Rows.Add(NewRow)
               ' The first reference rides on the invoice row. Each further reference gets its own
               ' row holding only the reference and Type 2, which PrintStatements recognises by
               ' the empty PaymentDate.
               If Reference.Length > 1 Then
                   For i = 1 To Reference.Length - 1
                       NewRow = dtLines.NewRow
                       NewRow("ReferenceNumber") = Reference(i)
                       NewRow("Type") = 2
                       dtLines.Rows.Add(NewRow)
                   Next
               End If
           Next

           Return dtLines
       End Function

       ''' <summary>
       ''' Both sources are filtered on their own CustomerId column; bill-to mode reads
       ''' qryInvoicesAgingBillTo instead of qryInvoicesAging. Invoices due after the month end are
       ''' left out. Example: a 500 invoice with 300 paid before the month is kept with Balance 200;
       ''' with 500 paid it is dropped.
       ''' </summary>
       Private Function GetInvoicesStatement(ByVal CustomerId As Integer, ByVal Year As Integer, _
    ByVal Month As Integer, Optional ByVal GroupAReStatementsByEnum As Enums.GroupAReStatementsBy = Enums.GroupAReStatementsBy.ShipTo) As DataTable
           'Obtiene las facturas con pagos en el mes, solo las que no han sido pagadas en su totalidad
           Dim Sql As String = ""
           Dim DaysMonth As Integer
           Dim DateFrom As String
           Dim DateTo As String
           DaysMonth = Date.DaysInMonth(Year, Month)
           DateFrom = New Date(Year, Month, 1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
           DateTo = New Date(Year, Month, DaysMonth).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

           Sql = "SELECT Invoice, InvoiceTypeId, OrderId, TotalAmount, DueDate, "
           Sql &= " MAX(PaymentDate) AS MaxPaymentDate "
           Sql &= ", SUM(CASE WHEN PaymentDate<'" & DateFrom & " 00:00' THEN AmountPaid ELSE 0 END) AS TotalPaid " 'todos los pagos anteriores a la fecha de corte (fecha inicial segun parámetros), para calcular los créditos totales hasta el mes actual 
           Sql &= ", TotalAmount - SUM(CASE WHEN PaymentDate<'" & DateFrom & " 00:00' THEN AmountPaid ELSE 0 END) AS Balance " 'balance inicial de la factura para el mes actual 
           If GroupAReStatementsByEnum = Enums.GroupAReStatementsBy.CustomerId Then
               Sql &= " FROM qryInvoicesAging WHERE CustomerId = " + CustomerId.ToString
           Else
               Sql &= " FROM qryInvoicesAgingBillTo WHERE CustomerId = " + CustomerId.ToString
           End If

           ' Only invoices due on or before the month's last minute are included; later ones
           ' belong to a later statement.
           Sql &= " AND DueDate <='" & DateTo & " 23:59'"

           ' Grouping on the invoice columns gives one row per invoice, with its payment rows
           ' summed.
           Sql &= " GROUP BY Invoice, InvoiceTypeId, OrderId, TotalAmount, DueDate"
           'Si la suma de los pagos antes del mes actual es 
           '- igual al valor total de la factura, la factura ya se a cancelado y no aplica
           '- inferior al valor total de la factura, la factura muestra un balance debido
           Sql &= " HAVING TotalAmount > SUM(CASE WHEN PaymentDate <'" & DateFrom & " 00:00' THEN AmountPaid ELSE 0 END)"
           Sql &= " ORDER BY Invoice ASC"

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Fills three outputs for one invoice: the distinct payment references used in the month,
       ''' the sum paid in the month, and the sum paid before it. Every output is assigned on every
       ''' path, including zero or a single '-' reference when nothing is found. That lets
       ''' GetStatementLines reuse the same variables invoice after invoice.
       ''' </summary>
       Private Sub GetStatementLine(ByVal Invoice As Integer, ByVal InvoiceTypeId As Integer, ByVal Year As Integer, _
               ByVal Month As Integer, ByRef LastPayment As Double, ByRef CurrentPayment As Double, ByRef Reference() As String)
           'Referencia(s) y valor pagado en el mes a la factura
           'y valor abonado a la factura antes del mes actual
           Dim Sql As String = ""
           Dim dt As DataTable
           Dim dr As DataRow
           Dim DateFrom As String
           Dim DateTo As String
           Dim i As Integer
           DateFrom = New Date(Year, Month, 1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
           DateTo = New Date(Year, Month, Date.DaysInMonth(Year, Month)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

           'Distinct porque para el pago parcial, se duplican las lineas si hubo cruce con unidades dañadas
           Sql = " SELECT DISTINCT ReferenceNumber "
           Sql &= " FROM tblInvoicesAndPayments "
           ' The invoice is identified by its number together with its type in all three queries.
           Sql &= " WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
           Sql &= " AND Invoice = " & Invoice.ToString
           Sql &= " AND (PaymentDate BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59')"

           dt = GetDataTable(Sql)
           If dt.Rows.Count > 0 Then
               ' ReDim resizes the caller's array to one slot per reference. += on the new empty
               ' slot just stores the trimmed reference.
               ReDim Reference(dt.Rows.Count - 1)
               i = 0
               For Each dr In dt.Rows
                   Reference(i) += CStr(dr("ReferenceNumber")).Trim
                   i += 1
               Next
           Else
               ' With no references in the month, a single '-' keeps Reference(0) valid for the
               ' invoice row.
               ReDim Reference(0)
               Reference(0) = "-"
           End If

           Sql = " SELECT Invoice, InvoiceTypeId, SUM(Amount) AS TotalPaid"
           Sql &= " FROM tblInvoicesAndPayments"
           Sql &= " WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
           Sql &= " AND Invoice = " & Invoice.ToString
           Sql &= " AND (PaymentDate BETWEEN '" & DateFrom & " 00:00' AND '" & DateTo & " 23:59')"
           Sql &= " GROUP BY Invoice, InvoiceTypeId"

           dt = GetDataTable(Sql)

           If dt.Rows.Count > 0 Then
               CurrentPayment = dt.Rows(0)("TotalPaid")
           Else
               CurrentPayment = 0
           End If

           Sql = " SELECT Invoice, InvoiceTypeId, SUM(Amount) AS TotalPaid"
           Sql &= " FROM tblInvoicesAndPayments"
           Sql &= " WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
           Sql &= " AND Invoice = " & Invoice.ToString
           ' The cut-off is strictly before the month's first minute, so payments made in the
           ' month are not also counted as earlier payments.
           Sql &= " AND PaymentDate < '" & DateFrom & " 00:00'"
           Sql &= " GROUP BY Invoice, InvoiceTypeId"

           dt = GetDataTable(Sql)

           If dt.Rows.Count > 0 Then
               LastPayment = dt.Rows(0)("TotalPaid")
           Else
               LastPayment = 0
           End If
       End Sub

       ''' <summary>
       ''' Splits a customer's positive invoice balances into four age ranges, counted from DueDate
       ''' to the server's current date, and returns their sum. Days are DATEDIFF plus one, so an
       ''' invoice due today is day 1. Days 1 to 30 go to Current, 31 to 60 to Bal1_30, 61 to 90 to
       ''' Bal31_60, and over 90 to Over60. Invoices due in the future also land in Current.
       ''' Example: due 45 days ago gives 46, counted in Bal1_30.
       ''' </summary>
       Public Function GetAging(ByVal CustomerId As Integer, ByRef Current As Double, ByRef Bal1_30 As Double, _
               ByRef Bal31_60 As Double, ByRef Over60 As Double) As Double
           Dim Sql As String
           Dim dt As DataTable
           Dim dr As DataRow
           Dim totalBalance As Double

           Sql = "SELECT ISNULL(SUM(Balance),0) AS Balance, 1 AS Aging"
           Sql &= " FROM qryInvoices"
           Sql &= " WHERE CustomerId = " & CustomerId.ToString
           Sql &= " AND (DATEDIFF(DAY,DueDate,GETDATE())+1) <= 30"
           Sql &= " AND Balance>0"
           ' UNION removes duplicate rows, but the constant Aging column makes each row distinct,
           ' and each aggregate yields one row. Four rows therefore always come back.
           Sql &= " UNION "
           Sql &= "SELECT ISNULL(SUM(Balance),0) AS Balance, 2 AS Aging"
           Sql &= " FROM qryInvoices"
           Sql &= " WHERE CustomerId = " & CustomerId.ToString
           Sql &= " AND (DATEDIFF(DAY,DueDate,GETDATE())+1) BETWEEN 31 AND 60"
           Sql &= " AND Balance>0"
           Sql &= " UNION "
           Sql &= "SELECT ISNULL(SUM(Balance),0) AS Balance, 3 AS Aging"
           Sql &= " FROM qryInvoices"
           Sql &= " WHERE CustomerId = " & CustomerId.ToString
           Sql &= " AND (DATEDIFF(DAY,DueDate,GETDATE())+1) BETWEEN 61 AND 90"
           Sql &= " AND Balance>0"
           Sql &= " UNION "
           Sql &= "SELECT ISNULL(SUM(Balance),0) AS Balance, 4 AS Aging"
           Sql &= " FROM qryInvoices"
           Sql &= " WHERE CustomerId = " & CustomerId.ToString
           Sql &= " AND (DATEDIFF(DAY,DueDate,GETDATE())+1) > 90"
           Sql &= " AND Balance>0"
           Sql &= " ORDER BY Aging ASC"

           dt = GetDataTable(Sql)

           ' The ByRef outputs are zeroed before summing, so earlier values in the caller's
           ' variables are discarded.
           Current = 0
           Bal1_30 = 0
           Bal31_60 = 0
           Over60 = 0
           ' Each row's Aging code picks which output its balance is added to.
           For Each dr In dt.Rows
               Select Case CInt(dr("Aging"))
                   Case 1
                       Current += dr("Balance")
                   Case 2
                       Bal1_30 += dr("Balance")
                   Case 3
                       Bal31_60 += dr("Balance")
                   Case 4
                       Over60 += dr("Balance")
               End Select
           Next

           totalBalance = Current + Bal1_30 + Bal31_60 + Over60

           Return totalBalance
       End Function


       ''' <summary>
       ''' Rebuilds the aging as of DateTo. Only payments made by that day count, only invoices due
       ''' by then are included, and an invoice is kept while its total exceeds those payments. Each
       ''' kept invoice's remaining balance goes into a bucket by days from DueDate to DateTo plus
       ''' one, using the same ranges as the other GetAging. All of them are added to the returned
       ''' total. PrintStatements calls this with the month's last day.
       ''' </summary>
       Public Function GetAging(ByVal CustomerId As Integer, ByVal DateTo As Date, ByRef Current As Double, ByRef Bal1_30 As Double, _
               ByRef Bal31_60 As Double, ByRef Over60 As Double, Optional ByVal GroupAReStatementsByEnum As Enums.GroupAReStatementsBy = Enums.GroupAReStatementsBy.ShipTo) As Double
           'Reporte historico de cartera hasta una fecha determinada
           Dim Sql As String
           Dim dt As DataTable
           Dim dr As DataRow
           Dim totalBalance As Double
           Dim Days As Integer

           'Toma todos los registros de facturación y pagos realizados antes
           'o hasta una fecha determinada
           Sql = "SELECT Invoice, InvoiceTypeId, OrderId, TotalAmount, DueDate, "
           Sql &= " MAX(PaymentDate) AS MaxPaymentDate "
           Sql &= ", SUM(CASE WHEN PaymentDate<= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' THEN AmountPaid ELSE 0 END) AS TotalPaid "
           Sql &= ", TotalAmount - SUM(CASE WHEN PaymentDate<='" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' THEN AmountPaid ELSE 0 END) AS Balance "
           If GroupAReStatementsByEnum = Enums.GroupAReStatementsBy.CustomerId Then
               Sql &= " FROM qryInvoicesAging WHERE CustomerId = " + CustomerId.ToString
           Else
               Sql &= " FROM qryInvoicesAgingBillTo WHERE CustomerId = " + CustomerId.ToString
           End If
           Sql &= " AND DueDate <='" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
           Sql &= " GROUP BY Invoice, InvoiceTypeId, OrderId, TotalAmount, DueDate"
           'Si la suma de los pagos antes del mes actual que coincidan
           '- igual al valor total de la factura, la factura ya se a cancelado y no aplica
           '- inferior al valor total de la factura, la factura muestra un balance debido
           Sql &= " HAVING TotalAmount > SUM(CASE WHEN PaymentDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' THEN AmountPaid ELSE 0 END)"

           dt = GetDataTable(Sql)

           Current = 0
           Bal1_30 = 0
           Bal31_60 = 0
           Over60 = 0
           totalBalance = 0

           For Each dr In dt.Rows
               ' TotalDays can be fractional when DueDate carries a time, and CInt rounds to the
               ' nearest whole day. Example: DateTo at midnight and a DueDate 75 days earlier give
               ' 76, counted in Bal31_60.
               Days = CInt(DateTo.Subtract(CDate(dr("DueDate"))).TotalDays + 1)
               Select Case Days
                   Case 1 To 30
                       Current += dr("Balance")
                   Case 31 To 60
                       Bal1_30 += dr("Balance")
                   Case 61 To 90
                       Bal31_60 += dr("Balance")
                   Case Is > 90
                       Over60 += dr("Balance")
               End Select

               ' Every kept invoice counts toward the total, whichever bucket it fell in.
               totalBalance += dr("Balance")
           Next

           Return totalBalance
       End Function

       ''' <summary>
       ''' Compares actual and quoted costs for selected rows of a grouped sales summary. It groups
       ''' qrySalesLines by the caller's columns, then for each index in Lines finds the matching
       ''' qryProfitQuoteValues lines, using every grouping value as a filter. It sums their quote
       ''' figures and asks DataManagerInventory and DataManagerProduction for the actual flower
       ''' cost and direct labour of those line ids. Only rows named in Lines appear, in the order
       ''' of Lines.
       ''' </summary>
       Public Function GetProfitResults(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
               ByVal Customers As String, ByVal ProductTypes As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
               ByVal SortBy As String, ByVal SortMode As String, ByVal Lines() As Integer) As DataTable
           Dim Sql As String
           Dim idLine As Integer
           Dim dtFill As DataTable
           Dim dtProfitAnalyzer As DataTable
           Dim dr As DataRow
           Dim newDr As DataRow
           Dim drProfit As DataTable
           Dim drLine As DataRow
           Dim column As DataColumn
           Dim dmProduction As New DataManagerProduction(ConnString)
           Dim dmInventory As New DataManagerInventory(ConnString)
           Dim quoteFlowersCost As Double
           Dim quoteShrinkage As Double
           Dim quoteHardgoodsCost As Double
           Dim quotePackingCost As Double
           Dim quoteDirectLabor As Double
           Dim quoteDirectCost As Double
           Dim quoteGrossMargin As Double
           Dim quoteOverhead As Double
           Dim quoteNetMargin As Double
           Dim quoteFOBPrice As Double
           Dim quoteFreight As Double
           Dim quoteDeliveryPrice As Double
           Dim lotes As String
           Dim IsQuote As Boolean
           Dim EnableDueDate As Boolean
           Dim flowersCost As Double

           ' The summary query gives the grouping columns plus Boxes, Units (boxes times pack),
           ' Freight and Amount, with the same per-box freight and money arithmetic as GetOrders.
           Sql = "SELECT " & CheckedList(Columns, SqlName)
           Sql &= ", SUM(Boxes) AS Boxes, SUM(Boxes * Pack) AS Units, SUM(CAST(Boxes AS MONEY) * Freight) AS Freight, SUM(CAST(Boxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount"
           Sql &= " FROM qrySalesLines WHERE CompanyId = " & CompanyId.ToString
           Sql &= " AND DueDate >= '" & EscapeSqlText(DueDateFrom) & "'"
           Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & "'"
           If SalesPeople <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If ProductTypes <> "-1" Then Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           Sql &= " GROUP BY " & Columns
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           dtFill = GetDataTable(Sql)
           ' Clone copies only the schema, so the result starts empty and gets one row per
           ' requested index.
           dtProfitAnalyzer = dtFill.Clone()

           'Real values
           dtProfitAnalyzer.Columns.Add("RealFlowersCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealShrinkage", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealHardgoodsCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealPackingCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealDirectLabor", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealDirectCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealGrossMargin", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealOverhead", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealNetMargin", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealFOBPrice", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealFreight", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("RealDeliveryPrice", Type.GetType("System.Double"))
           'Quote values
           dtProfitAnalyzer.Columns.Add("QuoteFlowersCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteShrinkage", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteHardgoodsCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuotePackingCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteDirectLabor", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteDirectCost", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteGrossMargin", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteOverhead", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteNetMargin", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteFOBPrice", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteFreight", Type.GetType("System.Double"))
           dtProfitAnalyzer.Columns.Add("QuoteDeliveryPrice", Type.GetType("System.Double"))

           For Each idLine In Lines
               ' Lines holds zero-based positions in the summary, so the caller's indices must
               ' refer to this same query, filters and sort order.
               dr = dtFill.Rows(idLine)
               newDr = dtProfitAnalyzer.NewRow

               Sql = "SELECT LineId, QuoteLineId, FlowersCost, Shrinkage, HardgoodsCost, PackingCost,"
               Sql &= " DirectLabor, DirectCost, GrossMargin, Overhead, NetMargin, FOBPrice, Freight, DeliveryPrice "
               Sql &= " FROM qryProfitQuoteValues WHERE CompanyId = " & CompanyId.ToString
               ' The lists were checked in the first query above.
               If SalesPeople <> "-1" Then Sql &= " AND SalesPersonId IN (" & SalesPeople & ")"
               If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
               If ProductTypes <> "-1" Then Sql &= " AND ProductId IN (" & ProductTypes & ")"
               EnableDueDate = False
               ' Every grouping column is copied over and turned into an equality filter on the
               ' quote view. The four totals are skipped because they are sums rather than
               ' grouping values.
               For Each column In dtFill.Columns
                   If column.ColumnName <> "Boxes" AndAlso column.ColumnName <> "Units" _
                   AndAlso column.ColumnName <> "Freight" AndAlso column.ColumnName <> "Amount" Then
                       newDr(column.ColumnName) = dr(column.ColumnName)
                       Select Case column.ColumnName

                           Case "DueDate"
                               ' When DueDate is a grouping column, its exact value is matched and
                               ' the date range is not added. Its text comes from CStr and so
                               ' follows the current culture.
                               Sql &= " AND DueDate = '" & CStr(dr("DueDate")) & "'"
                               EnableDueDate = True
                           Case Else
                               ' A null grouping value needs IS NULL, since = NULL never matches a
                               ' row.
                               If dr(column.ColumnName) Is DBNull.Value Then
                                   Sql &= " AND " & column.ColumnName & " IS NULL "
                               Else


                                   ' Strings are trimmed and quote-escaped, dates are written as
                                   ' invariant yyyyMMdd HH:mm:ss, and any other value is inserted
                                   ' as its trimmed text.
                                   If column.DataType.ToString = "System.String" Then
                                       Sql &= " AND " & column.ColumnName & " = '" & EscapeSqlText(CStr(dr(column.ColumnName)).Trim) & "'"
                                   ElseIf column.DataType.ToString = "System.DateTime" Then
                                       Sql &= " AND " & column.ColumnName & " = '" & CDate(dr(column.ColumnName)).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
                                   Else
                                       Sql &= " AND " & column.ColumnName & " = " & CStr(dr(column.ColumnName)).Trim

                                   End If
                               End If
                       End Select
                   End If
               Next
               ' When the summary was not grouped by date, the quote lines are limited to the same
               ' due date range as the summary.
               If Not EnableDueDate Then
                   Sql &= " AND DueDate >= '" & EscapeSqlText(DueDateFrom) & "'"
                   Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & "'"

               End If
               drProfit = GetDataTable(Sql)

               ' The totals come straight from the summary row; the quote view adds nothing to
               ' them.
               newDr("Boxes") = dr("Boxes")
               newDr("Units") = dr("Units")

               newDr("Freight") = dr("Freight")
               newDr("Amount") = dr("Amount")

               quoteFlowersCost = 0
               quoteShrinkage = 0
               quoteHardgoodsCost = 0
               quotePackingCost = 0
               quoteDirectLabor = 0
               quoteDirectCost = 0
               quoteGrossMargin = 0
               quoteOverhead = 0
               quoteNetMargin = 0
               quoteFOBPrice = 0
               quoteFreight = 0
               quoteDeliveryPrice = 0
               lotes = ""
               ' IsQuote starts true and turns false as soon as any matching line lacks a
               ' QuoteLineId. The quote columns are then left null for the whole row.
               If drProfit.Rows.Count > 0 Then
                   IsQuote = True
                   For Each drLine In drProfit.Rows
                       lotes &= CStr(drLine("LineId")) & ","
                       If Not drLine("QuoteLineId") Is DBNull.Value Then
                           ' Each quote figure is added in its own Try, so a null value only skips
                           ' that figure on that line and the rest still add up.
                           Try
                               quoteFlowersCost += drLine("FlowersCost")
                           Catch
                           End Try
                           Try
                               quoteShrinkage += drLine("Shrinkage")
                           Catch
                           End Try
                           Try
                               quoteHardgoodsCost += drLine("HardgoodsCost")
                           Catch
                           End Try
                           Try
                               quotePackingCost += drLine("PackingCost")
                           Catch
                           End Try
                           Try
                               quoteDirectLabor += drLine("DirectLabor")
                           Catch
                           End Try
                           Try
                               quoteDirectCost += drLine("DirectCost")
                           Catch
                           End Try
                           Try
                               quoteGrossMargin += drLine("GrossMargin")
                           Catch
                           End Try
                           Try
                               quoteOverhead += drLine("Overhead")
                           Catch
                           End Try
                           Try
                               quoteNetMargin += drLine("NetMargin")
                           Catch
                           End Try
                           Try
                               quoteFOBPrice += drLine("FOBPrice")
                           Catch
                           End Try
                           Try
                               quoteFreight += drLine("Freight")
                           Catch
                           End Try
                           Try
                               quoteDeliveryPrice += drLine("DeliveryPrice")
                           Catch
                           End Try
                       Else
                           IsQuote = False
                       End If
                   Next
                   ' Drops the trailing comma, so lotes is a plain comma list of line ids such as
                   ' 11,12,15.
                   lotes = lotes.Substring(0, lotes.Length - 1)
                   flowersCost = dmInventory.GetFlowerCost(CompanyId, lotes)
                   ' A negative flower cost from GetFlowerCost leaves RealFlowersCost null and
                   ' skips the direct cost and margins. The FOB, freight and delivery values are
                   ' still filled.
                   If flowersCost >= 0 Then
                       newDr("RealFlowersCost") = flowersCost
                   Else
                       newDr("RealFlowersCost") = DBNull.Value
                   End If
                   newDr("RealShrinkage") = 0
                   newDr("RealHardgoodsCost") = 0
                   newDr("RealPackingCost") = 0
                   ' Direct labour for the same line ids comes from DataManagerProduction. The
                   ' other real cost parts stay at 0.
                   newDr("RealDirectLabor") = dmProduction.GetDirectLabor(lotes)
                   newDr("RealOverhead") = 0
                   If flowersCost >= 0 Then
                       ' Real direct cost is flowers plus labour. Gross margin is amount less
                       ' freight less direct cost, and net margin equals gross since overhead is
                       ' 0. Example: Amount 1000, Freight 150, flowers 400 and labour 100 give
                       ' direct cost 500, gross and net margin 350, FOB 850 and delivery 1000.
                       newDr("RealDirectCost") = newDr("RealFlowersCost") + newDr("RealShrinkage") + newDr("RealHardgoodsCost") + newDr("RealPackingCost") + newDr("RealDirectLabor")
                       newDr("RealGrossMargin") = dr("Amount") - dr("Freight") - newDr("RealDirectCost")
                       newDr("RealNetMargin") = newDr("RealGrossMargin") - newDr("RealOverhead")
                   End If
                   newDr("RealFOBPrice") = dr("Amount") - dr("Freight")
                   newDr("RealFreight") = dr("Freight")
                   newDr("RealDeliveryPrice") = dr("Amount")

               Else

                   ' Without any matching quote line, every real and quote column is null; only
                   ' the copied grouping values and totals remain.
                   newDr("RealFlowersCost") = DBNull.Value
                   newDr("RealShrinkage") = DBNull.Value
                   newDr("RealHardgoodsCost") = DBNull.Value
                   newDr("RealPackingCost") = DBNull.Value
                   newDr("RealDirectLabor") = DBNull.Value
                   newDr("RealDirectCost") = DBNull.Value
                   newDr("RealGrossMargin") = DBNull.Value
                   newDr("RealOverhead") = DBNull.Value
                   newDr("RealNetMargin") = DBNull.Value
                   newDr("RealFOBPrice") = DBNull.Value
                   newDr("RealFreight") = DBNull.Value
                   newDr("RealDeliveryPrice") = DBNull.Value

                   newDr("QuoteFlowersCost") = DBNull.Value
                   newDr("QuoteShrinkage") = DBNull.Value
                   newDr("QuoteHardgoodsCost") = DBNull.Value
                   newDr("QuotePackingCost") = DBNull.Value
                   newDr("QuoteDirectLabor") = DBNull.Value
                   newDr("QuoteDirectCost") = DBNull.Value
                   newDr("QuoteGrossMargin") = DBNull.Value
                   newDr("QuoteOverhead") = DBNull.Value
                   newDr("QuoteNetMargin") = DBNull.Value
                   newDr("QuoteFOBPrice") = DBNull.Value
                   newDr("QuoteFreight") = DBNull.Value
                   newDr("QuoteDeliveryPrice") = DBNull.Value
                   IsQuote = False
               End If
               If IsQuote Then
                   newDr("QuoteFlowersCost") = quoteFlowersCost
                   newDr("QuoteShrinkage") = quoteShrinkage
                   newDr("QuoteHardgoodsCost") = quoteHardgoodsCost
                   newDr("QuotePackingCost") = quotePackingCost
                   newDr("QuoteDirectLabor") = quoteDirectLabor
                   newDr("QuoteDirectCost") = quoteDirectCost
                   newDr("QuoteGrossMargin") = quoteGrossMargin
                   newDr("QuoteOverhead") = quoteOverhead
                   newDr("QuoteNetMargin") = quoteNetMargin
                   newDr("QuoteFOBPrice") = quoteFOBPrice
                   newDr("QuoteFreight") = quoteFreight
                   newDr("QuoteDeliveryPrice") = quoteDeliveryPrice
               End If
               dtProfitAnalyzer.Rows.Add(newDr)
           Next

           Return dtProfitAnalyzer
       End Function

       ''' <summary>
       ''' Returns boxes and amount per ProductId over a due date range, one row per product in
       ''' product order. Every filter takes '-1' for all. Customer groups may be given as numbers
       ''' or as quoted names.
       ''' </summary>
       Public Function GetSales(ByVal CompanyId As Integer, ByVal CustomerGroups As String, ByVal Customers As String, _
               ByVal SalesTypes As String, ByVal ProductTypes As String, ByVal SalesPersons As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
           Dim sqlcnx As SqlConnection
           Dim Sql As String

           sqlcnx = New SqlConnection(ConnString)

           Sql = "SELECT ISNULL(SUM(Boxes),0) AS Boxes, ISNULL(SUM(Boxes*Pack*Price),0) AS Amount, ProductId  FROM qrySalesLines"
           Sql &= " WHERE CompanyId = " & CompanyId.ToString
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(DateFrom) & "' AND '" & EscapeSqlText(DateTo) & "'"
           If CustomerGroups <> "-1" Then Sql &= " AND CustomerGroup IN (" & CheckedList(CustomerGroups, "-?\d+|'([^']|'')*'") & ")"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If SalesTypes <> "-1" Then Sql &= " AND SaleTypeId IN (" & CheckedList(SalesTypes, "-?\d+") & ")"
           If ProductTypes <> "-1" Then Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           If SalesPersons <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPersons, "-?\d+") & ")"
           Sql &= "Group by Productid Order by Productid "
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Adds to Balance the unpaid part of each invoice whose payments recorded up to DateTo fall
       ''' short of its total. Balance is only added to, never reset, so the caller must start it at
       ''' zero. Example: remaining balances of 100 and 50 added to a Balance of 0 give 150.
       ''' </summary>
       Public Function GetInvoiceAging(ByVal CompanyId As Integer, ByVal CustomerGroups As String, ByVal Customers As String, _
               ByVal SalesPersons As String, ByVal SalesTypes As String, ByVal DateTo As String, ByRef Balance As Double)
           'Retorna el total de Creditos hechos sobre la factura para un rango de fechas
           'determinado
           Dim Sql As String
           Dim dt As DataTable
           Dim dr As DataRow

           Sql = "SELECT Invoice,TotalAmount, SUM(AmountPaid ) AS TotalPaid , "
           Sql &= " TotalAmount - SUM( AmountPaid ) AS Balance"
           Sql &= " FROM qryInvoicesAging "
           Sql &= " WHERE PaymentDate <='" & EscapeSqlText(DateTo) & " 23:59'"
           If CustomerGroups <> "-1" Then Sql &= " AND CustomerGroup IN (" & CheckedList(CustomerGroups, "-?\d+|'([^']|'')*'") & ")"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If SalesPersons <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPersons, "-?\d+") & ")"
           If SalesTypes <> "-1" Then Sql &= " AND SaleTypeId IN (" & CheckedList(SalesTypes, "-?\d+") & ")"
           Sql &= " GROUP BY Invoice,TotalAmount "
           ' HAVING keeps only invoices whose summed payments are below the total, so fully paid
           ' ones add nothing.
           Sql &= " HAVING TotalAmount > SUM(AmountPaid)"

           dt = GetDataTable(Sql)
           For Each dr In dt.Rows
               Balance += dr("Balance")
           Next

       End Function

       ''' <summary>
       ''' Sets TotalAmount to the sum of AccountType 0 amounts in the payment date range, or 0 when
       ''' the sum is null. It uses its own connection with a 900-second command timeout. Each
       ''' filter takes '-1' for all.
       ''' </summary>
       Public Function GetInvoiceCredits(ByVal CompanyId As Integer, ByVal CustomerGroups As String, ByVal Customers As String, _
               ByVal SalesPersons As String, ByVal SalesTypes As String, ByVal DateFrom As String, ByVal DateTo As String, ByRef TotalAmount As Double)
           'Retorna el total de Creditos hechos sobre la factura para un rango de fechas
           'determinado
           Dim cnx As New SqlConnection(ConnString)
           Dim Sql As String
           Dim dr As SqlDataReader
           Dim cmd As SqlCommand
           Sql = "SELECT SUM(Amount) AS TotalAmount"
           Sql &= " FROM qryInvoicesAndPayments WHERE  "
           Sql &= " PaymentDate >= '" & EscapeSqlText(DateFrom) & "'"
           Sql &= " AND PaymentDate <= '" & EscapeSqlText(DateTo) & "'"
           Sql &= " AND AccountType = 0"
           If CustomerGroups <> "-1" Then Sql &= " AND CustomerGroup IN (" & CheckedList(CustomerGroups, "-?\d+|'([^']|'')*'") & ")"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If SalesPersons <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPersons, "-?\d+") & ")"
           If SalesTypes <> "-1" Then Sql &= " AND SaleTypeId IN (" & CheckedList(SalesTypes, "-?\d+") & ")"
           Try
               cnx.Open()
               cmd = New SqlCommand(Sql, cnx)
               cmd.CommandTimeout = 900
               dr = cmd.ExecuteReader
               If dr.Read Then
                   ' SUM over no rows is NULL, which is mapped to 0 here rather than thrown on
                   ' assignment.
                   If dr("TotalAmount") Is DBNull.Value Then
                       TotalAmount = 0
                   Else
                       TotalAmount = dr("TotalAmount")
                   End If
               End If
           Catch ex As Exception
               Throw ex
           Finally
               If Not dr Is Nothing Then
                   If Not dr.IsClosed Then
                       dr.Close()
                       dr.Dispose()
                   End If
               End If

               cnx.Close()
               If cmd IsNot Nothing Then cmd.Dispose()
               cnx.Dispose()
           End Try
       End Function


       ''' <summary>
       ''' Groups multi-store sales lines by the caller's columns and returns bunches (pack times
       ''' store boxes), store boxes and amount. Stores filter the line's CustomerId, while
       ''' Customers filter OrderCustomerId, the customer on the order; both take '-1' for all. The
       ''' date bounds get 00:00 and 23:59 appended, so the dates must come without a time.
       ''' </summary>
       Public Function GetMultiStoreOrders(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
               ByVal Stores As String, ByVal Customers As String, ByVal ProductTypes As String, _
               ByVal SaleTypeId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
               ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT " & CheckedList(Columns, SqlName)
           ' Example: 4 store boxes of pack 10 at 1.25 give 40 bunches and Amount 50.00.
           Sql &= ",SUM(Pack * StoreBoxes) AS Bunches, SUM(StoreBoxes) AS StoreBoxes, SUM(CAST(StoreBoxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount "
           Sql &= " FROM qryMultiStoreSalesLines WHERE CompanyId = " & CompanyId.ToString
           Sql &= " AND DueDate >= '" & EscapeSqlText(DueDateFrom) & " 00:00'"
           Sql &= " AND DueDate <= '" & EscapeSqlText(DueDateTo) & " 23:59'"
           If SaleTypeId >= 0 Then Sql &= " AND SaleTypeId = " & SaleTypeId.ToString
           If SalesPeople <> "-1" Then Sql &= " AND SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
           If Stores <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Stores, "-?\d+") & ")"
           If Customers <> "-1" Then Sql &= " AND OrderCustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           If ProductTypes <> "-1" Then Sql &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           Sql &= " GROUP BY " & Columns
           Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)

       End Function

       ''' <summary>
       ''' Builds a store returns report from qryStoreOrderReturns joined to orders, lines,
       ''' customers, invoices, districts and merchandisers. It sums stems, bunches and amounts
       ''' shipped, returned and invoiced. Four placeholder names in QueryColumns and GroupByColumns
       ''' are swapped for expressions chosen by the order's InvoicingMode. The remaining filters
       ''' use -1 or '-1' for all.
       ''' </summary>
       Public Function GetStoreOrderSalesReport(ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal DateFrom As String, _
       ByVal ReturnsStatus As Integer, ByVal DateTo As String, ByVal Products As String, ByVal Districts As String, _
        ByVal Merchandisers As String, ByVal QueryColumns As String, ByVal GroupByColumns As String, _
        ByVal SalesPersonId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

           ' In mode 0, invoice and PO number come from the order; in mode 1 they come from the
           ' store order, and the other column is null. QueryColumns must hold each placeholder in
           ' the exact form 'Name AS Name' for the swap. It must also end with a comma, because
           ' the sums are appended straight after it.
           QueryColumns = QueryColumns.Replace("OrderInvoice AS OrderInvoice", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN tblInvoices_1.Invoice ELSE NULL END) AS OrderInvoice")
           QueryColumns = QueryColumns.Replace("StoreOrderInvo AS StoreOrderInvo", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN tblInvoices_2.Invoice ELSE NULL END) AS StoreOrderInvo")
           QueryColumns = QueryColumns.Replace("OrderPONumber AS OrderPONumber", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN tblOrders.PONumber ELSE NULL END) AS OrderPONumber")
           QueryColumns = QueryColumns.Replace("StorePONum AS StorePONum", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN qryStoreOrderReturns.PONumber ELSE NULL END) AS StorePONum")

           GroupByColumns = CheckedList(GroupByColumns, SqlName).Replace("OrderInvoice", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN tblInvoices_1.Invoice ELSE NULL END)")
           GroupByColumns = GroupByColumns.Replace("StoreOrderInvo", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN tblInvoices_2.Invoice ELSE NULL END)")
           GroupByColumns = GroupByColumns.Replace("OrderPONumber", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN tblOrders.PONumber ELSE NULL END)")
           GroupByColumns = GroupByColumns.Replace("StorePONum", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN qryStoreOrderReturns.PONumber ELSE NULL END)")
           ' Once a placeholder has been expanded, InvoicingMode is grouped on as well, so the
           ' CASE expressions remain valid under GROUP BY.
           If (GroupByColumns.IndexOf("tblOrders.InvoicingMode") > 0) Then
               GroupByColumns = GroupByColumns & ",tblOrders.InvoicingMode"
           End If

           Dim Query As String = "SELECT " & QueryColumns
           Query &= " StemsShipped = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.StemsPerBunch), "
           Query &= " StemsReturned = SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.StemsPerBunch), "
           ' Invoiced is shipped minus returned. Example: 10 bunches in, 2 out, 25 stems per bunch
           ' and 3.00 per bunch give 250 stems shipped, 50 returned and 200 invoiced, with amounts
           ' 30.00, 6.00 and 24.00.
           Query &= " StemsInvoiced = SUM((ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.StemsPerBunch) - (ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.StemsPerBunch)), "
           Query &= " BunchesShipped = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0)), "
           Query &= " BunchesReturned = SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0)), "
           Query &= " BunchesInvoiced = SUM(ISNULL(qryStoreOrderReturns.BunchesIn, 0) - ISNULL(qryStoreOrderReturns.BunchesOut,0)), "
           Query &= " AmountShipped = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.Price), "
           Query &= " AmountReturned = SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.Price), "
           Query &= " AmountInvoiced = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.Price) - SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.Price), "
           ' If BunchesIn and Pack are both integer columns, the division is integer and drops the
           ' remainder: 10 bunches of pack 4 count as 2 boxes.
           Query &= " StoreBoxes = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) / tblOrderLines.Pack) "
           ' The nested ON clauses attach districts and merchandisers through an outer join.
           ' Stores without a district or merchandiser stay in the result unless a district or
           ' merchandiser filter is given.
           Query &= " FROM qryCustomersAndGroups RIGHT OUTER JOIN "
           Query &= " tblOrderLines RIGHT OUTER JOIN "
           Query &= " qryCustomers INNER JOIN "
           Query &= " qryStoreOrderReturns INNER JOIN "
           Query &= " tblOrders ON qryStoreOrderReturns.OrderId = tblOrders.OrderId ON qryCustomers.CustomerId = qryStoreOrderReturns.StoreId ON "
           Query &= " tblOrderLines.LineId = qryStoreOrderReturns.LineId LEFT OUTER JOIN tblInvoices AS tblInvoices_1 ON "
           Query &= " qryStoreOrderReturns.OrderId = tblInvoices_1.OrderId LEFT OUTER JOIN tblInvoices AS tblInvoices_2 ON "
           Query &= " tblInvoices_2.StoreOrderId = qryStoreOrderReturns.StoreOrderId LEFT OUTER JOIN "
           Query &= " tblMerchandisers INNER JOIN "
           Query &= " tblDistricts INNER JOIN "
           Query &= " tblDistrictsAndStores ON tblDistricts.DistrictId = tblDistrictsAndStores.DistrictId ON "
           Query &= " tblMerchandisers.MerchandiserId = tblDistrictsAndStores.MerchandiserId ON "
           Query &= " qryStoreOrderReturns.StoreId = tblDistrictsAndStores.CustomerId ON "
           Query &= " qryCustomersAndGroups.CustomerId = qryCustomers.CustomerId "

           Query &= " WHERE tblOrders.DueDate >= '" & EscapeSqlText(DateFrom.ToString) & " 00:00' AND tblOrders.DueDate <= '" & EscapeSqlText(DateTo.ToString) & " 23:59' "
           If CustomerGroupId <> -1 Then
               Query &= " AND qryCustomersAndGroups.GroupId = " & CustomerGroupId.ToString
           End If
           If Not Customers = "-1" Then
               Query &= " AND qryStoreOrderReturns.StoreId IN (" & CheckedList(Customers, "-?\d+") & ") "
           End If
           If Not Products = "-1" Then
               Query &= " AND qryStoreOrderReturns.ProductId IN(" & CheckedList(Products, "-?\d+") & ")"
           End If
           If Not Districts = "-1" Then
               Query &= " AND tblDistricts.DistrictId IN(" & CheckedList(Districts, "-?\d+") & ")"
           End If
           ' ReturnsStatus 0 keeps lines not yet invoiced and 1 keeps those already invoiced. -1
           ' and any other value add no filter.
           If Not ReturnsStatus = -1 Then
               If ReturnsStatus = 0 Then
                   Query &= " AND qryStoreOrderReturns.DateInvoiced IS NULL "
               ElseIf ReturnsStatus = 1 Then
                   Query &= " AND qryStoreOrderReturns.DateInvoiced IS NOT NULL "
               End If
           End If
           If Not SalesPersonId = -1 Then
               ' The sales person matches through the store customer's own SalesPersonId or
               ' through a tblCustomersAndUsers link to that store.
               Query &= " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString & " OR "
               Query &= " qryCustomers.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
           End If
           If Not Merchandisers = "-1" Then
               Query &= " AND tblMerchandisers.MerchandiserId IN(" & CheckedList(Merchandisers, "-?\d+") & ")"
           End If
           If GroupByColumns <> "" Then
               Query &= " GROUP BY " & GroupByColumns
           End If
           If SortBy <> "" Then
               Query &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           End If

           Return GetDataTable(Query)

       End Function
       ''' <summary>
       ''' Returns five daily series for a date range instead of single totals. Sales come from the
       ''' GetSalesAndPayments stored procedure. Debits, credits, payments and discounts are summed
       ''' per day with the same account type rules as the single-day overload.
       ''' </summary>
       Public Sub GetSalesAndPayments(ByVal CompanyId As Integer, ByVal Customers As String, _
       ByVal DateFrom As String, ByVal DateTo As String, ByRef dtSales As DataTable, ByRef dtDebits As DataTable, _
             ByRef dtCredits As DataTable, ByRef dtPayments As DataTable, ByRef dtDiscounts As DataTable)
           Dim Sql As String

           ' The procedure receives the raw Customers text, including '-1' when no customer filter
           ' is wanted, and the dates as given.
           Sql = String.Format("EXEC GetSalesAndPayments '{0}', '{1}', '{2}'", EscapeSqlText(DateFrom), EscapeSqlText(DateTo), EscapeSqlText(Customers))
           dtSales = GetDataTable(Sql)

           ' Rebuilding the date from month, day and year and casting it back to smalldatetime
           ' drops the time of day, so the sums group per calendar day. The cast reads the
           ' month/day/year text correctly only when the server's date format is month first.
           Sql = "SELECT CAST(CAST(MONTH(DueDate) AS varchar)+ '/' + CAST(DAY(DueDate) AS varchar) + '/' + CAST(YEAR(DueDate) AS varchar) AS smalldatetime) AS DueDate, SUM(TotalAmount) AS Debits FROM tblInvoices"
           Sql &= " WHERE InvoiceTypeId = 1"
           Sql &= " AND DueDate BETWEEN '" & EscapeSqlText(DateFrom) & " 00:00' AND '" & EscapeSqlText(DateTo) & " 23:59' "
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           Sql &= " GROUP BY CAST(CAST(MONTH(DueDate) AS varchar)+ '/' + CAST(DAY(DueDate) AS varchar) + '/' + CAST(YEAR(DueDate) AS varchar) AS smalldatetime)"
           dtDebits = GetDataTable(Sql)

           ' The queries below reuse the customer list checked in the debits query.
           Sql = "SELECT CAST(CAST(MONTH(PaymentDate) AS varchar)+ '/' + CAST(DAY(PaymentDate) AS varchar) + '/' + CAST(YEAR(PaymentDate) AS varchar) AS smalldatetime) AS PaymentDate, SUM(Amount) AS Credits FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate BETWEEN '" & EscapeSqlText(DateFrom) & " 00:00' AND '" & EscapeSqlText(DateTo) & " 23:59' "
           Sql &= " AND AccountType = 0"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           Sql &= " GROUP BY CAST(CAST(MONTH(PaymentDate) AS varchar)+ '/' + CAST(DAY(PaymentDate) AS varchar) + '/' + CAST(YEAR(PaymentDate) AS varchar) AS smalldatetime)"
           dtCredits = GetDataTable(Sql)

           Sql = "SELECT CAST(CAST(MONTH(PaymentDate) AS varchar)+ '/' + CAST(DAY(PaymentDate) AS varchar) + '/' + CAST(YEAR(PaymentDate) AS varchar) AS smalldatetime) AS PaymentDate, SUM(Amount) AS Payments FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate BETWEEN '" & EscapeSqlText(DateFrom) & " 00:00' AND '" & EscapeSqlText(DateTo) & " 23:59' "
           Sql &= " AND (AccountType = 1 OR AccountType = 2)"
           Sql &= " AND PaymentType <> 1"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           Sql &= " GROUP BY CAST(CAST(MONTH(PaymentDate) AS varchar)+ '/' + CAST(DAY(PaymentDate) AS varchar) + '/' + CAST(YEAR(PaymentDate) AS varchar) AS smalldatetime)"
           dtPayments = GetDataTable(Sql)

           Sql = "SELECT CAST(CAST(MONTH(PaymentDate) AS varchar)+ '/' + CAST(DAY(PaymentDate) AS varchar) + '/' + CAST(YEAR(PaymentDate) AS varchar) AS smalldatetime) AS PaymentDate, SUM(Amount) AS Discounts FROM qryInvoicesAndPayments"
           Sql &= " WHERE PaymentDate BETWEEN '" & EscapeSqlText(DateFrom) & " 00:00' AND '" & EscapeSqlText(DateTo) & " 23:59' "
           Sql &= " AND AccountType = 3"
           If Customers <> "-1" Then Sql &= " AND CustomerId IN (" & Customers & ")"
           Sql &= " GROUP BY CAST(CAST(MONTH(PaymentDate) AS varchar)+ '/' + CAST(DAY(PaymentDate) AS varchar) + '/' + CAST(YEAR(PaymentDate) AS varchar) AS smalldatetime)"
           dtDiscounts = GetDataTable(Sql)

       End Sub

       ''' <summary>
       ''' Lists rows of qryGuesstimateLinesAndOrderLines from DateFrom on, with an optional end
       ''' date (empty means open-ended) and group, customer, final customer and product filters.
       ''' Columns is the select list and may contain aggregates, while GroupByColumns is passed
       ''' separately and must cover every non-aggregate column in it.
       ''' </summary>
       Public Function GetGuesstimatesAndOrderLinesReport(ByVal GroupByColumns As String, ByVal Columns As String,
       ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal FinalCustomers As String, ByVal ProductTypes As String, ByVal DateFrom As String, _
        ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

           Dim Sql As String = ""
           Sql += " SELECT " & Columns
           Sql += " FROM qryGuesstimateLinesAndOrderLines WHERE "
           Sql += " DueDate >= '" & EscapeSqlText(DateFrom) & " 00:00'"
           If Not DateTo = "" Then
               Sql += " AND DueDate <= '" & EscapeSqlText(DateTo) & " 23:59'"
           End If
           ' Comparing the text '-1' works the same as testing CustomerGroupId <> -1.
           If Not CustomerGroupId.ToString = "-1" Then
               Sql += " AND GroupId = " & CustomerGroupId.ToString
           End If
           If Not Customers = "-1" Then
               Sql += " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
           End If
           If Not FinalCustomers = "-1" Then
               Sql += " AND FinalCustomerId IN (" & CheckedList(FinalCustomers, "-?\d+") & ")"
           End If
           If Not ProductTypes = "-1" Then
               Sql += " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
           End If
           Sql += " GROUP BY " & CheckedList(GroupByColumns, SqlName)
           Sql += " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           Return GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Searches store orders whose account number contains the given text anywhere, using the
       ''' caller's select list with optional grouping and sort. EscapeSqlText only doubles quotes,
       ''' so % and _ in the text still act as wildcards.
       ''' </summary>
       Public Function GetStoreOrdersReportAccountNumber(ByVal StoreAccountNumber As String, ByVal QueryColumns As String,
                                               ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable


           Dim Sql As String
           Sql = "SELECT " & QueryColumns
           Sql += " FROM qryStoreOrders "
           Sql += " WHERE StoreAccountNumber LIKE '%" & EscapeSqlText(StoreAccountNumber) & "%'"

           If GroupByColumns <> "" Then
               Sql &= " GROUP BY " & CheckedList(GroupByColumns, SqlName)
           End If
           If SortBy <> "" Then
               Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           End If

           GetStoreOrdersReportAccountNumber = GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Same search on the PO number, also a substring match.
       ''' </summary>
       Public Function GetStoreOrdersReportPONumber(ByVal PONumber As String, ByVal QueryColumns As String,
                                               ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable


           Dim Sql As String
           Sql = "SELECT " & QueryColumns
           Sql += " FROM qryStoreOrders "
           Sql += " WHERE PONumber LIKE '%" & EscapeSqlText(PONumber) & "%'"

           If GroupByColumns <> "" Then
               Sql &= " GROUP BY " & CheckedList(GroupByColumns, SqlName)
           End If
           If SortBy <> "" Then
               Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           End If

           GetStoreOrdersReportPONumber = GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Filters qryStoreOrders by due date range, sales program, customers, carrier groups and
       ''' box codes, with -1 or '-1' meaning no filter. The dates arrive as Date values and are
       ''' written as invariant yyyyMMdd with whole-day bounds, so no culture parsing is involved.
       ''' </summary>
       Public Function GetStoreOrdersReport(ByVal SalesProgram As Integer,
       ByVal CustomerIds As String, ByVal CarrierGroupIds As String, ByVal BoxCode As String, ByVal DueDateFrom As Date, _
                                               ByVal DueDateTo As Date, ByVal QueryColumns As String, _
                                               ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

           Dim Sql As String
           Sql = "SELECT " & QueryColumns
           Sql += " FROM qryStoreOrders "
           Sql += " WHERE DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
           Sql += " AND DueDate <= '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"

           If SalesProgram <> -1 Then
               Sql += " AND SalesProgram = " & SalesProgram.ToString
           End If
           If CustomerIds <> "-1" Then
               Sql += " AND CustomerId IN(" & CheckedList(CustomerIds, "-?\d+") & ")"
           End If
           If CarrierGroupIds <> "-1" Then
               Sql += " AND CarrierGroupId IN(" & CheckedList(CarrierGroupIds, "-?\d+") & ")"
           End If
           If BoxCode <> "-1" Then
               Sql += " AND BoxCode IN(" & CheckedList(BoxCode, "-?\d+|'([^']|'')*'") & ")"
           End If

           If GroupByColumns <> "" Then
               Sql &= " GROUP BY " & CheckedList(GroupByColumns, SqlName)
           End If
           If SortBy <> "" Then
               Sql &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           End If

           GetStoreOrdersReport = GetDataTable(Sql)
       End Function

       ''' <summary>
       ''' Reads qrySingleAndMultiStoreSales with a required start date and an optional end date,
       ''' customers, stores, products, sale types and grouping. The statement is one expression of
       ''' IIf calls. IIf evaluates both branches before choosing, so CheckedList is called on each
       ''' list even when its value is '-1' or empty.
       ''' </summary>
       Public Function GetSingleAndMultiStoreSales(ByVal Customers As String, ByVal Stores As String, _
       ByVal Products As String, ByVal SaleTypes As String, ByVal DueDateFrom As String, _
       ByVal DueDateTo As String, ByVal Columns As String, ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
           Dim Sql As String

           Sql = "SELECT " & Columns & " FROM qrySingleAndMultiStoreSales " & _
                 " WHERE DueDate >= '" & EscapeSqlText(DueDateFrom) & " 00:00' " & _
                 IIf(DueDateTo <> "", " AND DueDate <='" & EscapeSqlText(DueDateTo) & " 23:59'", "") & _
                 IIf(Customers <> "-1", " AND CustomerId IN(" & CheckedList(Customers, "-?\d+") & ")", "") & _
                 IIf(Stores <> "-1", " AND StoreId IN(" & CheckedList(Stores, "-?\d+") & ")", "") & _
                 IIf(Products <> "-1", " AND ProductId IN(" & CheckedList(Products, "-?\d+") & ")", "") & _
                 IIf(SaleTypes <> "-1", " AND SaleTypeId IN(" & CheckedList(SaleTypes, "-?\d+") & ")", "") & _
                 IIf(GroupByColumns <> "", " GROUP BY " & CheckedList(GroupByColumns, SqlName), "") & _
                 " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           ' This report, like several below, passes 900 as the second GetDataTable argument.
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Reads one week of the tracker for a customer group, optionally narrowed by district,
       ''' store, product and buyer item codes. The week is found through PeriodId, formed from the
       ''' year followed by the two-digit period and the two-digit week. Example: Period 3 and
       ''' PeriodWeek 2 append 0302 to the year's digits.
       ''' </summary>
       Public Function GetWeeklyTrackerReport(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal StoreId As Integer, _
       ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer, ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           ' The text -1 anywhere in Slots means all slots. Otherwise each comma-separated slot
           ' goes through FormatSQLString and the results are rejoined with commas. strSlots
           ' starts as Nothing, which VB's &= treats as an empty string.
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               ' Removes the comma left after the last slot.
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT * " & _
                 " FROM qryWeeklyTrackerReport  WHERE CustomerGroupId = " & CustomerGroupId.ToString & _
                 " AND PeriodId = " & Year.ToString & Format(Period, "#00") & Format(PeriodWeek, "#00") & _
                 IIf(DistrictId <> -1, " AND DistrictId = " & DistrictId.ToString, "") & _
                 IIf(StoreId <> -1, " AND StoreId = " & StoreId.ToString, "") & _
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") & _
                 IIf(Not strSlots = "-1", " AND BuyerItemCode IN(" & strSlots & ")", "")

           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Returns daily store sales between two dates, with whole-day bounds cast to DateTime on
       ''' the server. Filters cover product types, buyer item codes, customer group, districts and
       ''' stores, each with -1 or '-1' for all. Slots here go through CheckedList and may be
       ''' numbers or quoted strings, unlike the FormatSQLString loop in the tracker methods.
       ''' </summary>
       Public Function GetVendorManagementGroupStoreDailySales(ByVal ProductTypes As String, ByVal Slots As String, ByVal CustomerGroupId As Integer, _
       ByVal DistrictIds As String, ByVal StoreIds As String, ByVal DateFrom As Date, ByVal DateTo As Date)
           Dim strSql As String

           strSql = "SELECT *  FROM qryVendorManagementGroupStoreDailySales " &
                    " WHERE DateSold BETWEEN  cast('" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' as DateTime) AND cast('" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' as DateTime) " &
           IIf(ProductTypes <> "-1", " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ") ", "") &
           IIf(Slots <> "-1", " AND BuyerItemCode IN (" & CheckedList(Slots, "-?\d+|'([^']|'')*'") & ") ", "") &
           IIf(CustomerGroupId <> -1, " AND CustomerGroupId = " & CustomerGroupId.ToString & " ", "") &
           IIf(DistrictIds <> "-1", " AND DistrictId IN (" & CheckedList(DistrictIds, "-?\d+") & ") ", "") &
           IIf(StoreIds <> "-1", " AND StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "")

           Return GetDataTable(strSql)
       End Function


       ''' <summary>
       ''' Multi-period form of the tracker, limited to active stores (StoreStatusId 1). The
       ''' district list has no all value here and is always applied. PeriodIds, ProductTypes and
       ''' slots are each skipped when empty or when they signal all with -1.
       ''' </summary>
       Public Function GetWeeklyTrackerReport(ByVal CustomerGroupId As Integer, ByVal DistrictIds As String, ByVal StoreId As Integer,
                                               ByVal PeriodIds As String, ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT *  FROM qryWeeklyTrackerReport  WHERE CustomerGroupId = " & CustomerGroupId.ToString &
                   " AND StoreStatusId = 1 " &
                 " AND DistrictId IN (" & CheckedList(DistrictIds, "-?\d+") & ")" &
                 IIf(StoreId <> -1, " AND StoreId = " & StoreId.ToString, "")
           If Not PeriodIds.ToString = "" Then
               Sql &= IIf(Not PeriodIds.ToString = "-1", " AND PeriodId IN(" & CheckedList(PeriodIds, "-?\d+") & ")", "")
           End If

           If Not ProductTypes.ToString = "" Then
               Sql &= IIf(ProductTypes.IndexOf("-1") = -1, " AND ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "")
           End If
           If Not strSlots.ToString = "" Then
               Sql &= IIf(Not strSlots.ToString = "-1", " AND BuyerItemCode IN(" & strSlots & ")", "")
           End If
           ' This query passes 3600 to GetDataTable instead of the 900 used by the single-week
           ' form.
           Return GetDataTable(Sql, 3600)
       End Function

       ''' <summary>
       ''' Reads the goals report of active stores for a customer group, year and period, with the
       ''' same optional district, store, product and slot filters as the tracker.
       ''' </summary>
       Public Function GetStoreGoalsReport(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal StoreIds As String,
                                               ByVal Year As Integer, ByVal Period As Integer,
                                               ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT *  FROM qryStoreGoalsReport  WHERE StoreStatusId = 1 AND CustomerGroupId = " & CustomerGroupId.ToString &
                 " AND Year = " & Year.ToString & " AND Period = " & Period.ToString &
                 IIf(DistrictId <> -1, " AND DistrictId = " & DistrictId.ToString, "") &
                 IIf(Not StoreIds = "-1", " AND StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "") &
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
                 IIf(Not strSlots = "-1", " AND BuyerItemCode IN(" & strSlots & ")", "")
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Totals quantity sold per store and day for a customer group and period, ordered by
       ''' district, store number and date. Here the product filter applies to ProductCategoryId and
       ''' the slot filter to CustomerGroupProductCategoryItemId, not the ProductId and
       ''' BuyerItemCode used elsewhere. DistrictCode is matched as text through FormatSQLString.
       ''' </summary>
       Public Function GetEDIDaiLySales(ByVal CustomerGroupId As Integer, ByVal DistrictCode As String, ByVal StoreIds As String,
                                       ByVal PeriodId As Integer,
                                       ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT DistrictCode,District,Store,StoreNumber,Store,ISNULL(SUM(QuantitySold),0) AS QuantitySold, DateSold " &
           " FROM qryVendorManagementGroupStoreDailySales " &
           " WHERE  CustomerGroupId = " & CustomerGroupId.ToString & " AND PeriodId = " & PeriodId.ToString &
                 IIf(DistrictCode <> "-1", " AND DistrictCode = " & DataManagerCommon.FormatSQLString(DistrictCode), "") &
                 IIf(Not StoreIds = "-1", " AND StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "") &
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND ProductCategoryId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
                 IIf(Not strSlots = "-1", " AND CustomerGroupProductCategoryItemId IN(" & strSlots & ")", "") &
                 "Group BY DistrictCode,District,Store,StoreNumber,Store, DateSold " &
                 " Order by District, StoreNumber, DateSold"
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Returns the district's row, or Nothing when no district has that id, so callers must
       ''' check before reading fields.
       ''' </summary>
       Public Function GetDistrict(ByVal DistrictId As Integer) As DataRow
           Dim Sql As String
           Dim objDt As DataTable
           Sql = "  SELECT * FROM tblDistricts WHERE DistrictId=" & DataManagerCommon.FormatSQLString(DistrictId)
           objDt = GetDataTable(Sql)
           If objDt.Rows.Count > 0 Then
               Return objDt.Rows(0)
           Else
               Return Nothing
           End If
       End Function

       ''' <summary>
       ''' Sums weekly sales of active stores for a customer group, year and period, per product,
       ''' buyer item code and period id, returning quantity and amount. Nulls count as 0 in both
       ''' sums. Example: 4 units at 2.50 add 10.00 to SoldAmount. A store must have a district row
       ''' to appear, because the joins are inner joins.
       ''' </summary>
       Public Function GetStoreGoalsReportLYData(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal StoreIds As String,
                                               ByVal Year As Integer, ByVal Period As Integer,
                                               ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT tblVendorManagementStoreWeeklySales.ProductId, tblVendorManagementStoreWeeklySales.BuyerItemCode, " & _
" tblVendorManagementStoreWeeklySales.PeriodId, SUM(ISNULL(tblVendorManagementStoreWeeklySales.QuantitySold, 0)) AS QuantitySold, " & _
" SUM(ISNULL(tblVendorManagementStoreWeeklySales.QuantitySold, 0) * ISNULL(tblVendorManagementStoreWeeklySales.Price, 0)) AS SoldAmount " & _
" FROM tblDistrictsAndStores INNER JOIN " & _
" tblCustomers ON tblDistrictsAndStores.CustomerId = tblCustomers.CustomerId INNER JOIN " & _
" tblVendorManagementStoreWeeklySales ON tblCustomers.CustomerId = tblVendorManagementStoreWeeklySales.StoreId " & _
   " WHERE tblCustomers.StatusId = 1 AND tblVendorManagementStoreWeeklySales.CustomerGroupId = " & CustomerGroupId.ToString & _
             " AND tblVendorManagementStoreWeeklySales.YearSold = " & Year.ToString & " AND tblVendorManagementStoreWeeklySales.Period = " & Period.ToString & _
             IIf(DistrictId <> -1, " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString, "") &
             IIf(Not StoreIds = "-1", " AND tblVendorManagementStoreWeeklySales.StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "") &
             IIf(ProductTypes.IndexOf("-1") = -1, " AND tblVendorManagementStoreWeeklySales.ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
             IIf(Not strSlots = "-1", " AND tblVendorManagementStoreWeeklySales.BuyerItemCode IN(" & strSlots & ")", "") &
       " GROUP BY tblVendorManagementStoreWeeklySales.ProductId, tblVendorManagementStoreWeeklySales.BuyerItemCode, " &
       " tblVendorManagementStoreWeeklySales.PeriodId "
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Same sums over a list of period ids. That list has no all value and is always applied.
       ''' </summary>
       Public Function GetStoreGoalsReportLYData(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal StoreIds As String,
                                               ByVal PeriodIds As String,
                                               ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT tblVendorManagementStoreWeeklySales.ProductId, tblVendorManagementStoreWeeklySales.BuyerItemCode, " & _
" tblVendorManagementStoreWeeklySales.PeriodId, SUM(ISNULL(tblVendorManagementStoreWeeklySales.QuantitySold, 0)) AS QuantitySold, " & _
" SUM(ISNULL(tblVendorManagementStoreWeeklySales.QuantitySold, 0) * ISNULL(tblVendorManagementStoreWeeklySales.Price, 0)) AS SoldAmount " & _
" FROM tblDistrictsAndStores INNER JOIN " & _
" tblCustomers ON tblDistrictsAndStores.CustomerId = tblCustomers.CustomerId INNER JOIN " & _
" tblVendorManagementStoreWeeklySales ON tblCustomers.CustomerId = tblVendorManagementStoreWeeklySales.StoreId " & _
   " WHERE tblCustomers.StatusId = 1 AND tblVendorManagementStoreWeeklySales.CustomerGroupId = " & CustomerGroupId.ToString & _
             " AND tblVendorManagementStoreWeeklySales.PeriodId in( " & CheckedList(PeriodIds, "-?\d+") & ")" &
             IIf(DistrictId <> -1, " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString, "") &
             IIf(Not StoreIds = "-1", " AND tblVendorManagementStoreWeeklySales.StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "") &
             IIf(ProductTypes.IndexOf("-1") = -1, " AND tblVendorManagementStoreWeeklySales.ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
             IIf(Not strSlots = "-1", " AND tblVendorManagementStoreWeeklySales.BuyerItemCode IN(" & strSlots & ")", "") &
       " GROUP BY tblVendorManagementStoreWeeklySales.ProductId, tblVendorManagementStoreWeeklySales.BuyerItemCode, " &
       " tblVendorManagementStoreWeeklySales.PeriodId "
           Return GetDataTable(Sql, 900)
       End Function


       ''' <summary>
       ''' Returns consensus units and amount per store, item and week for active stores of a
       ''' customer group, year and period. Each row also carries the week's start and end dates
       ''' from the group calendar and the category item name. Rows are not summed, and the amount
       ''' is units times price with nulls as 0. Inner joins drop consensus rows that lack a
       ''' calendar period, a district link or a category item.
       ''' </summary>
       Public Function GetStoreGoalsReportConsensus(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal StoreIds As String,
                                               ByVal Year As Integer, ByVal Period As Integer,
                                               ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT  tblCustomerGroupsCalendar.DateFrom AS WeekDateFrom, tblCustomerGroupsCalendar.DateTo AS WeekDateTo, tblDistrictsAndStores.DistrictId,  " & _
                   "tblCustomers.CustomerGroupId, tblCustomerGroupStoreWeeklySalesConsensus.StoreId, tblCustomerGroupStoreWeeklySalesConsensus.ProductId,  " & _
                   "tblCustomerGroupProductCategoryItems.Name AS CategoryItemName, tblCustomers.AccountNumber AS StoreNumber,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode, tblCustomerGroupStoreWeeklySalesConsensus.Year,  " & _
                   "tblCustomerGroupsCalendar.YearWeek AS Week, tblCustomerGroupStoreWeeklySalesConsensus.Period, ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) AS ConsensusUnits,  " & _
                   "ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) * ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Price, 0) AS ConsensusAmount,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.PeriodId, tblCustomerGroupStoreWeeklySalesConsensus.PeriodWeek  " & _
                   "FROM tblCustomers INNER JOIN  " & _
                   "tblDistrictsAndStores ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus INNER JOIN  " & _
                   "tblCustomerGroupsCalendar ON tblCustomerGroupStoreWeeklySalesConsensus.PeriodId = tblCustomerGroupsCalendar.PeriodId ON  " & _
                   "tblCustomers.CustomerId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId INNER JOIN  " & _
                   "tblCustomerGroupProductCategoryItems ON  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
             " WHERE tblCustomers.StatusId = 1 AND tblCustomerGroupStoreWeeklySalesConsensus.CustomerGroupId = " & CustomerGroupId.ToString &
             " AND tblCustomerGroupStoreWeeklySalesConsensus.Year = " & Year.ToString & " AND tblCustomerGroupStoreWeeklySalesConsensus.Period = " & Period.ToString &
                 IIf(DistrictId <> -1, " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString, "") &
                 IIf(Not StoreIds = "-1", " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "") &
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND tblCustomerGroupStoreWeeklySalesConsensus.ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
                 IIf(Not strSlots = "-1", " AND tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode IN(" & strSlots & ")", "")
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Same consensus rows over a list of period ids, always applied.
       ''' </summary>
       Public Function GetStoreGoalsReportConsensus(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal StoreIds As String,
                                               ByVal PeriodIds As String,
                                               ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT  tblCustomerGroupsCalendar.DateFrom AS WeekDateFrom, tblCustomerGroupsCalendar.DateTo AS WeekDateTo, tblDistrictsAndStores.DistrictId,  " & _
                   "tblCustomers.CustomerGroupId, tblCustomerGroupStoreWeeklySalesConsensus.StoreId, tblCustomerGroupStoreWeeklySalesConsensus.ProductId,  " & _
                   "tblCustomerGroupProductCategoryItems.Name AS CategoryItemName, tblCustomers.AccountNumber AS StoreNumber,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode, tblCustomerGroupStoreWeeklySalesConsensus.Year,  " & _
                   "tblCustomerGroupsCalendar.YearWeek AS Week, tblCustomerGroupStoreWeeklySalesConsensus.Period, ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) AS ConsensusUnits,  " & _
                   "ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) * ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Price, 0) AS ConsensusAmount,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.PeriodId, tblCustomerGroupStoreWeeklySalesConsensus.PeriodWeek  " & _
                   "FROM tblCustomers INNER JOIN  " & _
                   "tblDistrictsAndStores ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus INNER JOIN  " & _
                   "tblCustomerGroupsCalendar ON tblCustomerGroupStoreWeeklySalesConsensus.PeriodId = tblCustomerGroupsCalendar.PeriodId ON  " & _
                   "tblCustomers.CustomerId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId INNER JOIN  " & _
                   "tblCustomerGroupProductCategoryItems ON  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
             " WHERE tblCustomers.StatusId = 1 AND tblCustomerGroupStoreWeeklySalesConsensus.CustomerGroupId = " & CustomerGroupId.ToString &
             " AND tblCustomerGroupStoreWeeklySalesConsensus.PeriodId in (" & CheckedList(PeriodIds, "-?\d+") & ")" &
                 IIf(DistrictId <> -1, " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString, "") &
                 IIf(Not StoreIds = "-1", " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IN (" & CheckedList(StoreIds, "-?\d+") & ")", "") &
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND tblCustomerGroupStoreWeeklySalesConsensus.ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
                 IIf(Not strSlots = "-1", " AND tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode IN(" & strSlots & ")", "")
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Consensus rows for one week of a period. Unlike the other consensus queries, it has no
       ''' active-store filter, so stores of any status appear.
       ''' </summary>
       Public Function GetWeeklyTrackingReportConsensus(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, _
       ByVal StoreId As Integer, ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer, _
       ByVal ProductTypes As String, ByVal Slots As String) As DataTable


           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT  tblCustomerGroupsCalendar.DateFrom AS WeekDateFrom, tblCustomerGroupsCalendar.DateTo AS WeekDateTo, tblDistrictsAndStores.DistrictId,  " & _
                   "tblCustomers.CustomerGroupId, tblCustomerGroupStoreWeeklySalesConsensus.StoreId, tblCustomerGroupStoreWeeklySalesConsensus.ProductId,  " & _
                   "tblCustomerGroupProductCategoryItems.Name AS CategoryItemName, tblCustomers.AccountNumber AS StoreNumber,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode, tblCustomerGroupStoreWeeklySalesConsensus.Year,  " & _
                   "tblCustomerGroupsCalendar.YearWeek AS Week, tblCustomerGroupStoreWeeklySalesConsensus.Period, ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) AS ConsensusUnits,  " & _
                   "ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) * ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Price, 0) AS ConsensusAmount,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.PeriodId, tblCustomerGroupStoreWeeklySalesConsensus.PeriodWeek  " & _
                   "FROM tblCustomers INNER JOIN  " & _
                   "tblDistrictsAndStores ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus INNER JOIN  " & _
                   "tblCustomerGroupsCalendar ON tblCustomerGroupStoreWeeklySalesConsensus.PeriodId = tblCustomerGroupsCalendar.PeriodId ON  " & _
                   "tblCustomers.CustomerId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId INNER JOIN  " & _
                   "tblCustomerGroupProductCategoryItems ON  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
           " WHERE tblCustomerGroupStoreWeeklySalesConsensus.CustomerGroupId = " & CustomerGroupId.ToString &
             " AND tblCustomerGroupStoreWeeklySalesConsensus.Year = " & Year.ToString & " AND tblCustomerGroupStoreWeeklySalesConsensus.Period = " & Period.ToString & _
             " AND tblCustomerGroupStoreWeeklySalesConsensus.PeriodWeek = " & PeriodWeek.ToString & _
                 IIf(DistrictId <> -1, " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString, "") &
                 IIf(StoreId <> -1, " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IN (" & StoreId.ToString & ")", "") &
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND tblCustomerGroupStoreWeeklySalesConsensus.ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
                 IIf(Not strSlots = "-1", " AND tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode IN(" & strSlots & ")", "")
           Return GetDataTable(Sql, 900)
       End Function

       ''' <summary>
       ''' Multi-period form of the weekly consensus, limited to active stores, passing 3600 to
       ''' GetDataTable like the multi-period tracker.
       ''' </summary>
       Public Function GetWeeklyTrackingReportConsensus(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, _
       ByVal StoreId As Integer, ByVal PeriodIds As String, ByVal ProductTypes As String, ByVal Slots As String) As DataTable

           Dim Sql As String
           Dim strSlots As String
           If Slots.IndexOf("-1") >= 0 Then
               strSlots = "-1"
           Else
               Dim arrSlots() As String = Slots.Split(",")
               For Each slot As String In arrSlots
                   strSlots &= DataManagerCommon.FormatSQLString(slot) & ","
               Next
               strSlots = strSlots.Remove(strSlots.Length - 1, 1)
           End If
           Sql = " SELECT  tblCustomerGroupsCalendar.DateFrom AS WeekDateFrom, tblCustomerGroupsCalendar.DateTo AS WeekDateTo, tblDistrictsAndStores.DistrictId,  " & _
                   "tblCustomers.CustomerGroupId, tblCustomerGroupStoreWeeklySalesConsensus.StoreId, tblCustomerGroupStoreWeeklySalesConsensus.ProductId,  " & _
                   "tblCustomerGroupProductCategoryItems.Name AS CategoryItemName, tblCustomers.AccountNumber AS StoreNumber,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode, tblCustomerGroupStoreWeeklySalesConsensus.Year,  " & _
                   "tblCustomerGroupsCalendar.YearWeek AS Week, tblCustomerGroupStoreWeeklySalesConsensus.Period, ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) AS ConsensusUnits,  " & _
                   "ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Units, 0) * ISNULL(tblCustomerGroupStoreWeeklySalesConsensus.Price, 0) AS ConsensusAmount,  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.PeriodId, tblCustomerGroupStoreWeeklySalesConsensus.PeriodWeek  " & _
                   "FROM tblCustomers INNER JOIN  " & _
                   "tblDistrictsAndStores ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus INNER JOIN  " & _
                   "tblCustomerGroupsCalendar ON tblCustomerGroupStoreWeeklySalesConsensus.PeriodId = tblCustomerGroupsCalendar.PeriodId ON  " & _
                   "tblCustomers.CustomerId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId INNER JOIN  " & _
                   "tblCustomerGroupProductCategoryItems ON  " & _
                   "tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
           " WHERE tblCustomers.StatusId = 1 AND tblCustomerGroupStoreWeeklySalesConsensus.CustomerGroupId = " & CustomerGroupId.ToString &
            " AND tblCustomerGroupStoreWeeklySalesConsensus.PeriodId IN(" & CheckedList(PeriodIds, "-?\d+") & ") " &
                 IIf(DistrictId <> -1, " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString, "") &
                 IIf(StoreId <> -1, " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IN (" & StoreId.ToString & ")", "") &
                 IIf(ProductTypes.IndexOf("-1") = -1, " AND tblCustomerGroupStoreWeeklySalesConsensus.ProductId IN(" & CheckedList(ProductTypes, "-?\d+") & ")", "") &
                 IIf(Not strSlots = "-1", " AND tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode IN(" & strSlots & ")", "")

           Return GetDataTable(Sql, 3600)
       End Function

       ''' <summary>
       ''' Reads order sub-lines from DateFrom on, with an optional end date, customers, products
       ''' and grouping. The sort is always applied, so SortBy must name a column.
       ''' </summary>
       Public Function GetOrderSubLinesReport(ByVal CustomerIds As String,
       ByVal ProductIds As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal ColumnsSelected As String,
       ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

           Dim Sql As String

           Sql = "SELECT " & ColumnsSelected & " FROM qryOrderSubLines " & _
                 " WHERE DueDate >= '" & EscapeSqlText(DateFrom) & " 00:00' " & _
                 IIf(DateTo <> "", " AND DueDate <='" & EscapeSqlText(DateTo) & " 23:59'", "") & _
                 IIf(CustomerIds <> "-1", " AND CustomerId IN(" & CheckedList(CustomerIds, "-?\d+") & ")", "") & _
                 IIf(ProductIds <> "-1", " AND ProductId IN(" & CheckedList(ProductIds, "-?\d+") & ")", "") & _
                 IIf(GroupByColumns <> "", " GROUP BY " & CheckedList(GroupByColumns, SqlName), "") & _
                 " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           GetOrderSubLinesReport = GetDataTable(Sql)

       End Function

       ''' <summary>
       ''' Same report for one exact PO number in place of the customer and product filters.
       ''' </summary>
       Public Function GetOrderSubLinesReportByPONumber(ByVal PONumber As String,
       ByVal DateFrom As String, ByVal DateTo As String, ByVal ColumnsSelected As String,
       ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

           Dim Sql As String

           Sql = "SELECT " & ColumnsSelected & " FROM qryOrderSubLines " & _
                 " WHERE PONumber = '" & EscapeSqlText(PONumber) & "' AND DueDate >= '" & EscapeSqlText(DateFrom) & " 00:00' " & _
                 IIf(DateTo <> "", " AND DueDate <='" & EscapeSqlText(DateTo) & " 23:59'", "") & _
                 IIf(GroupByColumns <> "", " GROUP BY " & CheckedList(GroupByColumns, SqlName), "") & _
                 " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

           GetOrderSubLinesReportByPONumber = GetDataTable(Sql)

       End Function
       ''' <summary>
       ''' Lists rows of JalreRia.qryPoscosechaOtrasSalidas with SubTotal, Ajustes and Total always
       ''' appended, so ColumnsSelected must end with a comma. A non-empty SearchText switches to a
       ''' free-text search over four fields and ignores order type, customer type and dates.
       ''' </summary>
       Public Function GetOtherSalesOutputs(ByVal OrderType As String, ByVal ColumnsSelected As String, ByVal DateFrom As String, _
       ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String, ByVal CustomerType As String) As DataTable
           Dim strSql As String


           strSql = "SELECT " & ColumnsSelected & " SubTotal,Ajustes,Total FROM JalreRia.qryPoscosechaOtrasSalidas WHERE 1=1 "

           If SearchText.Trim() <> "" Then
               ' AND binds tighter than OR, so the condition reads (1=1 AND Referencia LIKE ...)
               ' OR Cliente LIKE ... OR ..., which keeps any row matching one of the four fields.
               strSql &= " AND Referencia LIKE '%" & EscapeSqlText(SearchText) & "%' OR "
               strSql &= " Cliente LIKE '%" & EscapeSqlText(SearchText) & "%' OR "
               strSql &= " Empleado LIKE '%" & EscapeSqlText(SearchText) & "%' OR "
               strSql &= " NumeroDeOrden LIKE '%" & EscapeSqlText(SearchText) & "%'"
           Else

               If OrderType <> "-1" Then
                   ' OrderType arrives as SQL conditions and loses its last three characters
                   ' before being wrapped in parentheses. Example: 'A = 1 OR B = 2 OR ' becomes 'A
                   ' = 1 OR B = 2 '. CustomerType is likewise a ready-made condition added as is.
                   OrderType = OrderType.Substring(0, OrderType.Length - 3)
                   strSql &= " AND ( " & OrderType.Trim() & ")"

               End If
               If CustomerType.Trim() <> "" Then
                   strSql &= " AND " & CustomerType.Trim()
               End If
               ' The dates are used as given, with no time appended, so the upper bound is
               ' DateTo's own time, or midnight when it has none.
               strSql &= " AND FechaHora BETWEEN  '" & EscapeSqlText(DateFrom.ToString().Trim()) & "' AND '" & EscapeSqlText(DateTo.ToString().Trim()) & "'"


           End If

           If SortBy <> "" Then
               strSql &= "ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")
           End If

           Return GetDataTable(strSql)

       End Function
       ''' <summary>
       ''' Returns how many colour rows tblFlowerTypesAndColors holds for the flower type with the
       ''' given name, or 0 when no type has that name. Return Nothing in an Integer function yields
       ''' 0, so 0 covers both an unknown name and a type with no colours.
       ''' </summary>
       Public Function ValidateColorType(ByVal FlowerTypeName As String) As Integer
           Dim strSQL As String
           Dim cnn As New SqlConnection(ConnString)
           Dim sqlCmd As New SqlCommand
           Dim Result As Integer
           Dim P_TypeiD As Integer
           strSQL = "SELECT TypeId from tblFlowerTypes where Name = '" & EscapeSqlText(FlowerTypeName) & "'"
           sqlCmd.Connection = cnn
           sqlCmd.Connection.Open()
           sqlCmd.CommandText = strSQL
           sqlCmd.CommandType = CommandType.Text
           ' ExecuteScalar returns Nothing when no row matches, which converts to 0 here. A name
           ' shared by several types yields the first row's id.
           P_TypeiD = sqlCmd.ExecuteScalar
           sqlCmd.Dispose()
           cnn.Close()
           If P_TypeiD > 0 Then
               strSQL = ""
               strSQL = "SELECT COUNT(*)  from dbo.tblFlowerTypesAndColors where TypeiD = " & P_TypeiD.ToString()
               sqlCmd.Connection.Open()
               sqlCmd.Connection = cnn
               sqlCmd.CommandText = strSQL
               sqlCmd.CommandType = CommandType.Text
               Result = sqlCmd.ExecuteScalar
               sqlCmd.Dispose()
               cnn.Close()
               Return Result
           Else
               Return Nothing
           End If
       End Function

       ''' <summary>
       ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example,
       ''' Baby's Breath becomes Baby''s Breath. Nothing comes back as Nothing. It leaves LIKE
       ''' wildcards and all other characters alone, so it only suits text placed between quotes.
       ''' </summary>
       Private Shared Function EscapeSqlText(ByVal Value As String) As String
           If Value Is Nothing Then Return Value
           Return Value.Replace("'", "''")
       End Function

       ''' <summary>
       ''' Values follow declaration order from 0, so Units is 0 and Totals is 1. Reordering the
       ''' members changes what any stored or passed number means.
       ''' </summary>
       Public Enum ProfitAnalyzeBy
           Units
           Totals
       End Enum
       ''' <summary>
       ''' Declaration order gives RealValues 0, QuoteValues 1, BothSeparated 2 and BothCompared 3.
       ''' </summary>
       Public Enum ProfitDisplayMode
           RealValues
           QuoteValues
           BothSeparated
           BothCompared
       End Enum

       ''' <summary>
       ''' Runs the stored procedure GetITradeBoxesDifference with every argument as a parameter and
       ''' returns its result set. The adapter opens and closes the connection itself, and the Using
       ''' block disposes it. Any failure is rethrown as a new Exception that carries only the
       ''' original message.
       ''' </summary>
       Public Function GetITradeBoxesDifference(ByVal ProductIds As String, ByVal CustomerIds As String, ByVal ReportType As Integer, ByVal FromDate As String, ByVal ToDate As String, ByVal DateType As String, ByVal OrderBy As String, ByVal SortMode As String) As DataTable
           Try

               Dim dtValue As New DataTable
               Dim sqlCmd As New SqlCommand()

               Using sqlCnx As New SqlConnection(ConnString)
                   sqlCmd.Connection = sqlCnx
                   ' CommandTimeout is in seconds: 500 here, instead of the 30-second default.
                   sqlCmd.CommandTimeout = 500
                   sqlCmd.CommandText = "GetITradeBoxesDifference"

                   sqlCmd.CommandType = CommandType.StoredProcedure
                   ' AddWithValue infers each parameter's type from the .NET value, so the dates
                   ' go as text exactly as the caller passed them.
                   sqlCmd.Parameters.AddWithValue("@ProductIds", ProductIds)
                   sqlCmd.Parameters.AddWithValue("@CustomerIds", CustomerIds)
                   sqlCmd.Parameters.AddWithValue("@ReportType", ReportType)
                   sqlCmd.Parameters.AddWithValue("@StartDate", FromDate)
                   sqlCmd.Parameters.AddWithValue("@EndDate", ToDate)
                   sqlCmd.Parameters.AddWithValue("@DateType", DateType)
                   sqlCmd.Parameters.AddWithValue("@OrderBy", OrderBy)
                   sqlCmd.Parameters.AddWithValue("@SortMode", SortMode)
                   Dim saTmp As New SqlDataAdapter(sqlCmd)
                   saTmp.Fill(dtValue)
                   sqlCnx.Close()
               End Using

               Return dtValue
           Catch ex As Exception
               Throw (New Exception(ex.Message))
           End Try
       End Function
   End Class
