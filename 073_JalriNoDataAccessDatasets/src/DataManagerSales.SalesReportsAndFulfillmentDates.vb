Imports JalriNo.General.DataAccess
Imports JalriNo.GS1.Controller
Imports JalriNo.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports JalriNo.Enums
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports GenCode128
Imports System.Drawing
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.AzureService
Imports JalriNo.Common.DataAccess
Imports JalriNo.EventGrid
Imports JalriNo.Odoo



Partial Public Class DataManagerSales : Inherits DataManagerCommon


#Region "Reports"

#Region "Estimates"
    ''' <summary>
    ''' Builds one grouped aggregate query over qrySalesLines and returns its rows. The same Columns
    ''' text goes into both the SELECT list and the GROUP BY clause, so each entry must be valid in
    ''' both places and carry no alias. A string filter whose value is exactly "-1", or an integer
    ''' filter equal to -1, adds no condition. The date range is always applied.
    ''' </summary>
    Public Function GetOrdersSalesReportForEstimates(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
                                        ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal FinalCustomerSubGroupId As Integer, _
                                        ByVal FinalCustomer As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, _
                                        ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
                                        ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim Query As String

        ' The aggregate list that follows begins with its own comma, so Columns must not end with
        ' one.
        Query = "SELECT " & Columns
        Query &= ", SUM(Goalunits) AS GoalUnits, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, SUM(BoxesAssigned) AS BoxesAssigned "
        Query &= ", SUM(FullBoxesAssigned) AS FullBoxesAssigned,  SUM(BoxesProduced) AS BoxesProduced "
        ' BoxesPending and PendingToProduced sum per-row differences. For example, rows with
        ' Boxes/BoxesAssigned of 10/4 and 5/5 give 6 + 0 = 6 pending boxes.
        Query &= ", SUM(Boxes - BoxesAssigned) AS BoxesPending, SUM(Boxes - BoxesProduced) AS PendingToProduced, SUM(BoxesInInventory) AS BoxesInInventory, SUM(BoxesShipped) AS BoxesShipped "
        ' Each line's product is cast to DECIMAL(28,2), which rounds it, before the lines are
        ' summed, so totals are sums of rounded line values. For example, two lines of 1 box ×
        ' pack 3 × price 0.335 give 1.005 each; each rounds to 1.01, for 2.02, where rounding the
        ' raw total of 2.010 would give 2.01.
        Query &= ", SUM(CAST((Boxes * Freight) AS DECIMAL(28,2))) AS Freight, SUM(CAST((Boxes * Pack * Price) AS DECIMAL(28,2))) AS Amount"
        Query &= " FROM qrySalesLines WHERE CompanyId = " & CompanyId.ToString
        ' The group filter takes a single integer but is written as IN (...) to match the list
        ' filters around it. -1 skips it.
        If CustomerGroupId <> -1 Then
            Query &= " AND GroupId IN (" & CustomerGroupId.ToString & ")"
        End If
        ' String filters are compared to the literal "-1" meaning "all". Any other value is passed
        ' through IdList before it goes inside IN (...).
        If Customers <> "-1" Then
            Query &= " AND CustomerId IN (" & IdList(Customers) & ")"
        End If
        If FinalCustomerSubGroupId <> -1 Then
            Query &= " AND CustomerSubGroupId IN (" & FinalCustomerSubGroupId.ToString() & ")"
        End If
        If FinalCustomer <> "-1" Then
            Query &= " AND FinalCustomerId IN (" & IdList(FinalCustomer) & ")"
        End If
        ' Lines match if their own sales person is in the list, or if their customer is linked to
        ' one of those users in tblCustomersAndUsers. The outer parentheses keep the OR from
        ' escaping the surrounding AND conditions.
        If SalesPeople <> "-1" Then
            Query &= " AND (SalesPersonId IN (" & IdList(SalesPeople) & ")"
            Query &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (" & IdList(SalesPeople) & ")))"
        End If
        ' The column compared is whatever SalesSqlIdentifiers returns for DateColumn. Both bounds
        ' are inclusive, and single quotes in the values are doubled so each value stays one
        ' string literal.
        Query &= " AND " & SalesSqlIdentifiers(DateColumn) & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
        Query &= " AND " & SalesSqlIdentifiers(DateColumn) & "  <= '" & Replace(DueDateTo, "'", "''") & "'"
        ' Any negative SaleTypeId, not only -1, means every sale type. Zero is a real filter
        ' value.
        If SaleTypeId >= 0 Then
            Query &= " AND SaleTypeId = " & SaleTypeId.ToString()
        End If
        If ProductTypes <> "-1" Then
            Query &= " AND ProductId IN (" & IdList(ProductTypes) & ")"
        End If
        Query &= " GROUP BY " & Columns
        ' Ordering is appended after GROUP BY, as SQL requires. OrderByClause supplies the text
        ' from SortBy and SortMode.
        Query &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same filters, sums and grouping as GetOrdersSalesReportForEstimates, but the source is
    ''' qrySalesLinesShipmentLines. A change to the filter or aggregate logic in one of them has to
    ''' be repeated in the other to keep the two reports comparable.
    ''' </summary>
    Public Function GetOrdersSalesReportForShipments(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
                                        ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal FinalCustomerSubGroupId As Integer, _
                                        ByVal FinalCustomer As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, _
                                        ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
                                        ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim Query As String

        Query = "SELECT " & Columns
        Query &= ", SUM(Goalunits) AS GoalUnits, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, SUM(BoxesAssigned) AS BoxesAssigned "
        Query &= ", SUM(FullBoxesAssigned) AS FullBoxesAssigned,  SUM(BoxesProduced) AS BoxesProduced "
        Query &= ", SUM(Boxes - BoxesAssigned) AS BoxesPending, SUM(Boxes - BoxesProduced) AS PendingToProduced, SUM(BoxesInInventory) AS BoxesInInventory, SUM(BoxesShipped) AS BoxesShipped "
        Query &= ", SUM(CAST((Boxes * Freight) AS DECIMAL(28,2))) AS Freight, SUM(CAST((Boxes * Pack * Price) AS DECIMAL(28,2))) AS Amount"
        Query &= " FROM qrySalesLinesShipmentLines WHERE CompanyId = " & CompanyId.ToString

        If CustomerGroupId <> -1 Then
            Query &= " AND GroupId IN (" & CustomerGroupId.ToString & ")"
        End If
        If Customers <> "-1" Then
            Query &= " AND CustomerId IN (" & IdList(Customers) & ")"
        End If
        If FinalCustomerSubGroupId <> -1 Then
            Query &= " AND CustomerSubGroupId IN (" & FinalCustomerSubGroupId.ToString() & ")"
        End If
        If FinalCustomer <> "-1" Then
            Query &= " AND FinalCustomerId IN (" & IdList(FinalCustomer) & ")"
        End If
        If SalesPeople <> "-1" Then
            Query &= " AND (SalesPersonId IN (" & IdList(SalesPeople) & ")"
            Query &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (" & IdList(SalesPeople) & ")))"
        End If
        Query &= " AND " & SalesSqlIdentifiers(DateColumn) & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
        Query &= " AND " & SalesSqlIdentifiers(DateColumn) & "  <= '" & Replace(DueDateTo, "'", "''") & "'"
        If SaleTypeId >= 0 Then
            Query &= " AND SaleTypeId = " & SaleTypeId.ToString()
        End If
        If ProductTypes <> "-1" Then
            Query &= " AND ProductId IN (" & IdList(ProductTypes) & ")"
        End If
        Query &= " GROUP BY " & Columns
        Query &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(Query)
    End Function



    ''' <summary>
    ''' A reduced form of the sales report. It has no group, sub-group or final-customer filters, no
    ''' production, inventory or shipping sums, and its date range is always on DueDate. Columns is
    ''' again reused verbatim in GROUP BY.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
                                    ByVal Customers As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, _
                                    ByVal DueDateFrom As String, ByVal DueDateTo As String, _
                                    ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim Query As String

        Query = "SELECT " & Columns
        Query &= ", SUM(GoalUnits) AS GoalUnits, SUM(Boxes) AS Boxes, SUM(BoxesAssigned) AS BoxesAssigned "
        Query &= ", SUM(FullBoxes) AS FullBoxes, SUM(FullBoxesAssigned) AS FullBoxesAssigned "
        Query &= ", SUM(CAST((Boxes * Freight) AS DECIMAL(28,2))) AS Freight, SUM(CAST((Boxes * Pack * Price) AS DECIMAL(28,2))) AS Amount"
        Query &= " FROM qrySalesLines WHERE CompanyId = " & CompanyId.ToString
        If Customers <> "-1" Then
            Query &= " AND CustomerId IN (" & IdList(Customers) & ")"
        End If
        If SalesPeople <> "-1" Then
            Query &= " AND (SalesPersonId IN (" & IdList(SalesPeople) & ")"
            Query &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (" & IdList(SalesPeople) & ")))"
        End If
        ' Unlike the two reports above, the date column here is fixed rather than chosen by the
        ' caller.
        Query &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        Query &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        If SaleTypeId >= 0 Then
            Query &= " AND SaleTypeId = " & SaleTypeId.ToString()
        End If
        If ProductTypes <> "-1" Then
            Query &= " AND ProductId IN (" & IdList(ProductTypes) & ")"
        End If
        Query &= " GROUP BY " & Columns
        Query &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Reads qryMultiStoreSalesLines. Keeps two copies of the column list because some SELECT
    ''' entries are aliased subqueries or function calls that cannot appear as-is in GROUP BY.
    ''' ColumnsGroup is the group-by copy.
    ''' </summary>
    Public Function GetMultiStoreOrdersReport(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, _
                                    ByVal Stores As String, ByVal Customers As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, _
                                    ByVal DueDateFrom As String, ByVal DueDateTo As String, _
                                    ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim Query As String
        Dim ColumnsGroup As String = Columns
        ' The bill-name subquery is grouped by its source column BillToId instead. This
        ' replacement only fires when Columns contains that exact text, spacing included.
        ColumnsGroup = Columns.Replace("ISNULL ((SELECT name FROM qryCustomers WHERE CustomerId=qryMultiStoreSalesLines.BillToId),'-') AS BillName", "BillToId")
        ' A sort requested on BillToId is redirected to the BillName alias, so the rows come out
        ' ordered by the looked-up name.
        SortBy = SortBy.Replace("BillToId", "BillName")
        ' The bare InvoiceintegrationNumber token becomes a function call on Invoice when
        ' InvoicingMode is 0 and on StoreInvoice otherwise. The SELECT copy keeps an alias and the
        ' group copy does not. Both copies start from the original Columns, because ColumnsGroup
        ' was taken before this line. Matching is case-sensitive.
        If Columns.IndexOf("InvoiceintegrationNumber") >= 0 Then Columns = Columns.Replace("InvoiceintegrationNumber", "dbo.GetInvoiceIntengrationNumber(CASE WHEN qryMultiStoreSalesLines.InvoicingMode = 0 THEN qryMultiStoreSalesLines.Invoice ELSE StoreInvoice END) AS InvoiceintegrationNumber")
        If ColumnsGroup.IndexOf("InvoiceintegrationNumber") >= 0 Then ColumnsGroup = ColumnsGroup.Replace("InvoiceintegrationNumber", "dbo.GetInvoiceIntengrationNumber(CASE WHEN qryMultiStoreSalesLines.InvoicingMode = 0 THEN qryMultiStoreSalesLines.Invoice ELSE StoreInvoice END)")
        Query = "SELECT " & Columns
        ' Bunches is Pack × StoreBoxes, and Amount multiplies MONEY-cast boxes and pack by Price.
        ' For example, 3 store boxes of pack 10 at 0.50 give 30 bunches and 15.00.
        Query &= ",SUM(GoalUnits) AS GoalUnits, SUM(Pack * StoreBoxes) AS Bunches, SUM(StoreBoxes) AS StoreBoxes, SUM(CAST(StoreBoxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount"
        Query &= "  FROM qryMultiStoreSalesLines    WHERE CompanyId = " & CompanyId.ToString
        ' The bounds are padded with 00:00 and 23:59 so a plain date in DueDateTo still covers
        ' that day's orders.
        Query &= " AND qryMultiStoreSalesLines.DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"
        Query &= " AND qryMultiStoreSalesLines.DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"

        If SaleTypeId >= 0 Then
            Query &= " AND SaleTypeId = " & SaleTypeId.ToString()
        End If
        ' Here the sales-person filter matches SalesPersonId only, without the
        ' tblCustomersAndUsers link used by the other reports.
        If SalesPeople <> "-1" Then
            Query &= " AND SalesPersonId IN (" & IdList(SalesPeople) & ")"
        End If
        ' Stores filters the store on each line (CustomerId). Customers filters the customer that
        ' placed the order (OrderCustomerId).
        If Stores <> "-1" Then
            Query &= " AND qryMultiStoreSalesLines.CustomerId IN (" & IdList(Stores) & ")"
        End If
        If Customers <> "-1" Then
            Query &= " AND qryMultiStoreSalesLines.OrderCustomerId IN (" & IdList(Customers) & ")"
        End If
        If ProductTypes <> "-1" Then
            Query &= " AND ProductId IN (" & IdList(ProductTypes) & ")"
        End If
        Query &= " GROUP BY " & ColumnsGroup
        Query &= OrderByClause(SortBy, SortMode)

        ' This is the only call in this class that passes a second argument (360) to GetDataTable.
        GetMultiStoreOrdersReport = GetDataTable(Query, 360)
    End Function

    ''' <summary>
    ''' Aggregates store-level shipped and returned quantities per order line. QueryColumns and
    ''' GroupByColumns are supplied separately. QueryColumns must end with a comma, because the
    ''' aggregate list is appended right after it with no separator. Placeholder column names in
    ''' both lists are expanded below before the query is built.
    ''' </summary>
    Public Function GetStoreOrderSalesReport(ByVal CustomerGroupId As Integer,
                                             ByVal Customers As String,
                                             ByVal DateFrom As String,
                                             ByVal ReturnsStatus As Integer,
                                             ByVal DateTo As String,
                                             ByVal Products As String, ByVal Districts As String, ByVal Merchandisers As String, ByVal QueryColumns As String, ByVal GroupByColumns As String, ByVal SalesPersonId As Integer, ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        ' Each "Name AS Name" placeholder becomes a CASE on tblOrders.InvoicingMode. Mode 0 fills
        ' OrderInvoice and OrderPONumber; mode 1 fills StoreOrderInvo and StorePONumber. The
        ' column for the other mode stays NULL.
        QueryColumns = QueryColumns.Replace("OrderInvoice AS OrderInvoice", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN [dbo].[GetMultistoreInvoice] (tblOrders.InvoicingMode,[qryStoreOrderReturns].OrderId, [qryStoreOrderReturns].StoreOrderId)  ELSE NULL END) AS OrderInvoice")
        QueryColumns = QueryColumns.Replace("StoreOrderInvo AS StoreOrderInvo", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN [dbo].[GetMultistoreInvoice] (tblOrders.InvoicingMode,[qryStoreOrderReturns].OrderId, [qryStoreOrderReturns].StoreOrderId)  ELSE NULL END) AS StoreOrderInvo")
        QueryColumns = QueryColumns.Replace("OrderPONumber AS OrderPONumber", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN tblOrders.PONumber ELSE NULL END) AS OrderPONumber")
        QueryColumns = QueryColumns.Replace("StorePONumber AS StorePONumber", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN qryStoreOrderReturns.StorePONumber ELSE NULL END) AS StorePONumber")
        ' The same expansions are applied to the grouping list without aliases, so grouped and
        ' selected expressions match text for text.
        GroupByColumns = GroupByColumns.Replace("OrderInvoice", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN [dbo].[GetMultistoreInvoice] (tblOrders.InvoicingMode,[qryStoreOrderReturns].OrderId, [qryStoreOrderReturns].StoreOrderId) ELSE NULL END)")
        GroupByColumns = GroupByColumns.Replace("StoreOrderInvo", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN [dbo].[GetMultistoreInvoice] (tblOrders.InvoicingMode,[qryStoreOrderReturns].OrderId, [qryStoreOrderReturns].StoreOrderId)  ELSE NULL END)")
        GroupByColumns = GroupByColumns.Replace("OrderPONumber", "(CASE WHEN tblOrders.InvoicingMode = 0 THEN tblOrders.PONumber ELSE NULL END)")
        GroupByColumns = GroupByColumns.Replace("StorePONumber", "(CASE WHEN tblOrders.InvoicingMode = 1 THEN qryStoreOrderReturns.StorePONumber ELSE NULL END)")
        ' Every expansion puts this text after "(CASE WHEN ", so its index is above zero.
        ' InvoicingMode is then added as a grouping column too, because the expanded CASE
        ' expressions refer to it.
        If GroupByColumns.IndexOf("tblOrders.InvoicingMode") > 0 Then GroupByColumns &= ",tblOrders.InvoicingMode"
        Dim Query As String = "SELECT " & QueryColumns
        Query &= " StemsShipped = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.StemsPerBunch), "
        Query &= " StemsReturned = SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.StemsPerBunch), "
        ' Invoiced stems are shipped minus returned, per row. For example, 10 bunches in and 2 out
        ' at 12 stems per bunch give 120 − 24 = 96.
        Query &= " StemsInvoiced = SUM((ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.StemsPerBunch) - (ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.StemsPerBunch)), "
        Query &= " GoalUnits = SUM(ISNULL(qryStoreOrderReturns.GoalUnits,0)), "
        Query &= " BunchesShipped = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0)), "
        Query &= " BunchesReturned = SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0)), "
        Query &= " BunchesInvoiced = SUM(ISNULL(qryStoreOrderReturns.BunchesIn, 0) - ISNULL(qryStoreOrderReturns.BunchesOut,0)), "
        Query &= " AmountShipped = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.Price), "
        Query &= " AmountReturned = SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.Price), "
        ' Computed as the difference of two sums. For example, 10 bunches in and 2 out at 1.50
        ' give 15.00 − 3.00 = 12.00.
        Query &= " AmountInvoiced = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) * qryStoreOrderReturns.Price) - SUM(ISNULL(qryStoreOrderReturns.BunchesOut,0) * qryStoreOrderReturns.Price), "
        ' Bunches are divided by the order line's Pack. When both are integers SQL Server
        ' truncates, so 25 bunches of pack 10 count as 2 boxes.
        Query &= " StoreBoxes = SUM(ISNULL(qryStoreOrderReturns.BunchesIn,0) / tblOrderLines.Pack) "
        ' Returns are inner-joined to their order and to the store's customer row. The order line
        ' and the customer group are attached by right outer joins, so return rows are kept
        ' without them. The district and merchandiser chain is left-joined on the store, so stores
        ' with no district assignment still appear unless a district or merchandiser filter is
        ' set.
        Query &= " FROM qryCustomersAndGroups RIGHT OUTER JOIN "
        Query &= " tblOrderLines RIGHT OUTER JOIN "
        Query &= " qryCustomers INNER JOIN "
        Query &= " qryStoreOrderReturns INNER JOIN "
        Query &= " tblOrders ON qryStoreOrderReturns.OrderId = tblOrders.OrderId ON qryCustomers.CustomerId = qryStoreOrderReturns.StoreId ON "
        Query &= " tblOrderLines.LineId = qryStoreOrderReturns.LineId LEFT OUTER JOIN "
        Query &= " tblMerchandisers INNER JOIN "
        Query &= " tblDistricts INNER JOIN "
        Query &= " tblDistrictsAndStores ON tblDistricts.DistrictId = tblDistrictsAndStores.DistrictId ON "
        Query &= " tblMerchandisers.MerchandiserId = tblDistrictsAndStores.MerchandiserId ON "
        Query &= " qryStoreOrderReturns.StoreId = tblDistrictsAndStores.CustomerId ON "
        Query &= " qryCustomersAndGroups.CustomerId = qryCustomers.CustomerId "

        ' DateFrom and DateTo are inserted as given and padded to span whole days.
        Query &= " WHERE tblOrders.DueDate >= '" & DateFrom.ToString() & " 00:00' AND tblOrders.DueDate <= '" & DateTo.ToString() & " 23:59' "

        If CustomerGroupId <> -1 Then
            Query &= " AND qryCustomersAndGroups.GroupId = " & CustomerGroupId.ToString()
        End If

        If Customers <> "-1" Then
            Query &= " AND qryStoreOrderReturns.StoreId IN (" & IdList(Customers) & ") "
        End If

        If Products <> "-1" Then
            Query &= " AND qryStoreOrderReturns.ProductId IN(" & IdList(Products) & ")"
        End If
        If Districts <> "-1" Then
            Query &= " AND tblDistricts.DistrictId IN(" & IdList(Districts) & ")"
        End If
        ' ReturnsStatus 0 keeps rows not yet invoiced (DateInvoiced is NULL), and 1 keeps invoiced
        ' rows. -1 and any other value add no condition.
        If ReturnsStatus <> -1 Then
            If (ReturnsStatus = 0) Then
                Query &= " AND qryStoreOrderReturns.DateInvoiced IS NULL "
            ElseIf (ReturnsStatus = 1) Then
                Query &= " AND qryStoreOrderReturns.DateInvoiced IS NOT NULL "
            End If
        End If
        ' A single sales person matches either the store's own SalesPersonId or a link in
        ' tblCustomersAndUsers. This mirrors the list form used by the sales reports.
        If SalesPersonId <> -1 Then
            Query &= " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString() & " OR "
            Query &= " qryCustomers.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString() & "))"
        End If

        If Merchandisers <> "-1" Then
            Query &= " AND tblMerchandisers.MerchandiserId IN(" & IdList(Merchandisers) & ")"
        End If

        ' With an empty GroupByColumns and an empty QueryColumns, the query returns a single row
        ' of grand totals.
        If GroupByColumns <> "" Then
            Query &= " GROUP BY " & GroupByColumns
        End If

        ' When bill-to is requested, the grouped query is wrapped in the derived table TEM. The
        ' inner column is renamed BillId so the outer SELECT can look up the customer name and
        ' expose it under the name BillToId. ORDER BY is added afterwards, so it applies to the
        ' outer query.
        If Query.Contains("qryCustomers.BillToId") Then
            Query = Query.Replace("qryCustomers.BillToId AS BillToId", "qryCustomers.BillToId AS BillId")
            Query = "SELECT *,ISNULL ((SELECT name FROM qryCustomers WHERE CustomerId=TEM.BillId),'-') AS BillToId FROM (" & Query & ") AS TEM"
        End If

        ' No ORDER BY is appended when SortBy is empty.
        If SortBy <> "" Then
            Query &= OrderByClause(SortBy, SortMode)
        End If

        Return GetDataTable(Query)

    End Function


    ''' <summary>
    ''' No return type is declared, so callers receive the DataTable typed as Object. Columns must
    ''' end with a comma, because " SUM(Units)" follows it directly. Rows are grouped only when
    ''' GroupByColumns is non-empty.
    ''' </summary>
    Public Function GetSpecialOrdersReport(ByVal Columns As String,
                                           ByVal GroupByColumns As String,
                                           ByVal DateFrom As Date,
                                           ByVal DateTo As Date,
                                           ByVal CustomerGroupId As Integer,
                                           ByVal DistrictIds As String,
                                           ByVal StoreIds As String,
                                           SearchText As String, ByVal SortBy As String, ByVal SortMode As String)
        Dim Query As String = " SELECT " & Columns & " SUM(Units) AS Units " & " FROM qryFloralRequestReport "
        ' The Date arguments are formatted as invariant yyyyMMdd and padded with 00:00 and 23:59.
        ' BETWEEN includes both ends.
        Query &= " WHERE DeliveryDate BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        Dim RequestNumber As Object

        If Not String.IsNullOrEmpty(SearchText) Then
            ' If SearchText parses as an integer, the parsed number is also matched inside
            ' SpecialOrderNumber. For example, "0042" becomes 42 and matches '%42%'. IIf evaluates
            ' both branches, so the number clause is always built but kept only when parsing
            ' succeeds. The trimmed text is also matched against ContactName and the ship-to
            ' customer's name.
            Query &= " AND (" & IIf(Integer.TryParse(SearchText, RequestNumber), " SpecialOrderNumber LIKE '%" & RequestNumber & "%' OR ", "") _
                & " ContactName LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR " _
                & " ShipToId IN (SELECT CustomerId FROM tblCustomers WHERE Name LIKE '%" & SearchText.Trim().Replace("'", "''") & "%'))"
        End If

        If CustomerGroupId <> -1 Then
            Query &= " AND CustomerGroupId = " & CustomerGroupId.ToString()
        End If
        ' These checks use Contains rather than equality. A list holding -1 anywhere, such as
        ' "3,-1", disables the filter entirely.
        If Not DistrictIds.Contains("-1") Then
            Query &= " AND DistrictId IN( " & IdList(DistrictIds) & ") "
        End If

        If Not StoreIds.Contains("-1") Then
            Query &= " AND CustomerId IN( " & IdList(StoreIds) & ") "
        End If

        ' The preceding fragments each end with a space, so GROUP BY can follow without a leading
        ' one.
        If GroupByColumns.Length > 0 Then
            Query &= "GROUP BY " & GroupByColumns
        End If

        Query &= OrderByClause(SortBy, SortMode) & " "

        Return GetDataTable(Query)

    End Function

#End Region

#End Region

#Region "Orders"
    ''' <summary>
    ''' Returns each distinct field name recorded in the order change log, with trailing spaces
    ''' removed.
    ''' </summary>
    Public Function GetChangesOrders() As DataTable
        GetChangesOrders = Nothing

        Dim Result As DataTable
        Dim Query As String = ""

        Query = "SELECT DISTINCT  RTRIM(FieldName) AS FieldName FROM tblOrdersAndChanges"

        Result = GetDataTable(Query)

        GetChangesOrders = Result
    End Function
    ''' <summary>
    ''' Same as GetChangesOrders but reads the standing-order request change log, trimming both
    ''' sides of each name.
    ''' </summary>
    Public Function GetChangesRequests() As DataTable
        GetChangesRequests = Nothing

        Dim Result As DataTable
        Dim Query As String = ""

        Query = "SELECT DISTINCT RTRIM(LTRIM(FieldName)) AS FieldName FROM tblStandingOrderRequestChanges"

        Result = GetDataTable(Query)

        GetChangesRequests = Result
    End Function

#Region "Sales Orders"

    ''' <summary>
    ''' Moves each order's fulfillment date inside one transaction. An order is updated only when
    ''' its DueDate is on or after the new date at midnight. For example, with a new date D, an
    ''' order due at D 08:00 is moved, while one due on the day before D is skipped without error.
    ''' Returns how many orders changed. An empty list returns 0 without opening a connection.
    ''' </summary>
    Public Function ChangeFulfillmentDate(ByVal OrderIds As List(Of Integer), ByVal FulfillmentDate As Date, ByVal UserFullName As String) As Integer
        If OrderIds.Count = 0 Then Return 0


        Dim Result As Integer
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand

        Connection.Open()
        Dim Transaction As SqlTransaction
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try
            ' One command object serves every statement in the loop. CommandText is set fresh for
            ' each query, so whatever InsertOrderChange leaves on it does not carry into the next
            ' order.
            For Each OrderId In OrderIds
                Dim LastFulfillmentDate As Date?

                Command.CommandText = "SELECT FulfillmentDate FROM tblOrders WHERE OrderId = " & OrderId.ToString
                ' The old date is read before the UPDATE so the change log can record the previous
                ' value.
                LastFulfillmentDate = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.DateTime, True)

                ' Any time part of FulfillmentDate is dropped, and the date is stored at 00:00.
                Command.CommandText = " UPDATE tblOrders SET FulfillmentDate = " & FormatSQLString(FulfillmentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") _
                    & " WHERE OrderId = " & OrderId.ToString() _
                    & " AND  DueDate >= " & FormatSQLString(FulfillmentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00")

                ' A row count other than 1 means the due-date condition excluded the order, so it
                ' is neither counted nor logged.
                If Command.ExecuteNonQuery = 1 Then
                    Result += 1
                    ' InsertOrderChange is given the same Command, which carries the open
                    ' transaction, so the log entry commits or rolls back together with the date
                    ' change.
                    InsertOrderChange(OrderId, UserFullName, "FulfillmentDate", FormatUIString(LastFulfillmentDate, "MM/dd/yyyy", "-"), FulfillmentDate.ToShortDateString(), "", -1, Command)
                End If
            Next

            Transaction.Commit()
        Catch ex As Exception
            ' A failure on any order undoes every order already changed in this call before the
            ' exception is rethrown.
            Transaction.Rollback()
            Throw ex
        Finally
            ' Runs on both success and failure, releasing the connection and command.
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Returns the required-column rows configured for one customer.
    ''' GetCustomersOrderLineRequiredColumnsDataTable below returns the rows for all customers.
    ''' </summary>
    Public Function GetCustomerOrderLineRequiredColumnsDataTable(CustomerId As Integer) As DataTable
        GetCustomerOrderLineRequiredColumnsDataTable = Nothing
        Dim Result As DataTable
        Dim Query As String = ""

        Query = "SELECT * FROM tblCustomersOrderLineRequiredColumns where CustomerId=" & FormatSQLString(CustomerId)
        Result = GetDataTable(Query)

        GetCustomerOrderLineRequiredColumnsDataTable = Result

    End Function
    Public Function GetCustomersOrderLineRequiredColumnsDataTable() As DataTable
        GetCustomersOrderLineRequiredColumnsDataTable = Nothing
        Dim Result As DataTable
        Dim Query As String = ""

        Query = "SELECT * FROM tblCustomersOrderLineRequiredColumns"
        Result = GetDataTable(Query)

        GetCustomersOrderLineRequiredColumnsDataTable = Result

    End Function

    ''' <summary>
    ''' Price statistics per customer for one recipe over a date range, ignoring zero-price lines.
    ''' avgCostProduct is the plain mean of line prices. AVGCostP is total Amount over total units,
    ''' where a zero Boxes or Pack counts as 1. For example, lines (2 boxes, pack 10, amount 30) and
    ''' (0 boxes, pack 5, amount 0) give 30 / (20 + 5) = 1.2. CustomerIds holds one id, and -1 means
    ''' all customers.
    ''' </summary>
    Public Function GetProductPricePerStem(ByVal RecipeId As Integer, ByVal CustomerIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim Query As String = "SELECT Customer, CustomerId, SUM(Boxes) AS Boxes, SUM(Price) AS Price,   " &
                                  " SUM(Pack) AS Packs, COUNT(*) AS Lines, MAX(Pack) AS maxPack, " &
                                  " MIN(pack) AS minPack, avgCostProduct = SUM(Price)/COUNT(*)," &
                                  " AVGCostP =(SUM(Amount)/SUM((CASE WHEN Boxes = 0 THEN 1 ELSE Boxes END)*(CASE WHEN Pack = 0 THEN 1 ELSE Pack END)))"
        ' The time part of each Date is kept as passed. DateTo must carry an end-of-day time for
        ' its whole day to be included.
        Query &= " FROM qryOrderLines WHERE Price <> 0.0 AND DueDate >= '" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Query &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Query &= " AND RecipeId = " & RecipeId.ToString
        If CustomerIds <> -1 Then
            Query &= " AND CustomerId IN  (" & CustomerIds.ToString() & ")"
        End If

        ' Groups by both name and id, and lists the lowest average line price first.
        Query &= " GROUP BY Customer, CustomerId  Order by avgCostProduct ASC"

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Returns the NumberOfOrders most recent non-zero-price lines for the recipe, newest DueDate
    ''' first. A count of 0 yields an empty table. The "*" is joined directly after the number.
    ''' </summary>
    Public Function GetTheLastNProductOrders(ByVal NumberOfOrders As Integer, ByVal RecipeId As Integer, ByVal CustomerIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim Query As String = " SELECT TOP " & NumberOfOrders.ToString() & "* "
        Query &= " FROM qryOrderLines WHERE Price <> 0.0 AND DueDate >= '" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Query &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Query &= " AND RecipeId = " & RecipeId.ToString
        If CustomerIds <> -1 Then
            Query &= " AND CustomerId IN  (" & CustomerIds.ToString() & ")"
        End If

        Query &= " ORDER BY DueDate DESC"
        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Uses the same statistics and filters as GetProductPricePerStem without grouping, so all
    ''' matching customers fold into a single row. The ORDER BY therefore has one row to sort.
    ''' </summary>
    Public Function GetProductPricePerStemAVG(ByVal RecipeId As Integer, ByVal CustomerIds As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim Query As String = "SELECT SUM(Boxes) AS Boxes, SUM(Price) AS Price, " &
                                " SUM(Pack) AS Packs, COUNT(*) AS Lines, MAX(Pack) AS maxPack, " &
                                " MIN(pack) AS minPack, avgCostProduct = SUM(Price)/COUNT(*), " &
                                " AVGCostP =(SUM(Amount)/SUM((CASE WHEN Boxes = 0 THEN 1 ELSE Boxes END)*(CASE WHEN Pack = 0 THEN 1 ELSE Pack END)))"
        Query &= " FROM qryOrderLines WHERE Price <> 0.0 AND DueDate >= '" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Query &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Query &= " AND RecipeId = " & RecipeId.ToString
        If CustomerIds <> -1 Then
            Query &= " AND CustomerId IN  (" & CustomerIds.ToString() & ")"
        End If

        Query &= "Order by avgCostProduct ASC"

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Writes each dictionary value (date text) as the FulfillmentDate of the order whose id is the
    ''' key. All updates share one transaction. Unlike ChangeFulfillmentDate, there is no due-date
    ''' check and no change log. Any failure rolls everything back and is rethrown, so a returned
    ''' value is always True.
    ''' </summary>
    Public Function UpdateFulfillmentDate(ByVal DicOrders As Dictionary(Of Integer, String)) As Boolean
        Dim Result As Boolean = True
        Dim Query As String = ""
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand

        Connection.Open()
        Dim Transaction As SqlTransaction
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try

            For Each Order In DicOrders

                Query = "UPDATE tblOrders Set  FulfillmentDate = " & FormatSQLString(Order.Value) _
                            & " WHERE OrderId=" & FormatSQLString(Order.Key)

                Command.CommandText = Query.Trim
                Command.ExecuteNonQuery()
            Next
            Transaction.Commit()

        Catch ex As Exception
            Result = False
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Same all-or-nothing pattern as UpdateFulfillmentDate, applied to AgreementDueDate. Keys are
    ''' order ids and values are date text.
    ''' </summary>
    Public Function UpdateAgreementDueDate(ByVal DicOrdersAndAgreements As Dictionary(Of Integer, String)) As Boolean
        Dim Result As Boolean = True
        Dim Query As String = ""
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand

        Connection.Open()
        Dim Transaction As SqlTransaction
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try

            For Each Order In DicOrdersAndAgreements

                Query = "UPDATE tblOrders Set AgreementDueDate = " & FormatSQLString(Order.Value) _
                        & "  WHERE OrderId=" & FormatSQLString(Order.Key)


                Command.CommandText = Query.Trim
                Command.ExecuteNonQuery()
            Next
            Transaction.Commit()

        Catch ex As Exception
            Result = False
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the first qryOrderLines row for the line id, or Nothing when no row matches.
    ''' </summary>
    Public Function GetOrderByOrderlineId(ByVal OrderLineId As Integer) As DataRow
        Dim Query As String
        Dim Result As New DataTable

        Query = "SELECT * FROM qryOrderLines WHERE LineId = " & OrderLineId.ToString
        Result = GetDataTable(Query)
        GetOrderByOrderlineId = Nothing
        If Result.Rows.Count > 0 Then GetOrderByOrderlineId = Result.Rows(0)
    End Function

#End Region
#End Region


End Class
