' Data-access queries for weekly sales consensus and sold slots. They read consensus rows and
' their next sequence numbers, list sold buyer item codes that no customer group category claims,
' total sold bunches per slot, count forecasts and consensus entries, read approval dates, order
' lines and transit times, and update invoices for EDI orders. Each query is built as SQL text and
' run through GetDataTable, GetScalar or a SqlCommand. Comma-separated id lists pass through
' ToSQLIntegerList before they enter the SQL, and a "-1" in a filter argument drops that filter.
' Methods that take a SqlCommand overwrite its CommandText and run on the caller's connection and
' transaction.
Imports JalriNo.Tools
Imports System.Web
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.Runtime.Serialization.Formatters.Soap
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Security.Policy
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns the consensus row with the highest SequenceNumber for the store, product, buyer item
    ''' code and period, or Nothing when no row matches. TOP 1 with ORDER BY SequenceNumber DESC
    ''' picks the latest row when several share the key, so with rows numbered 0, 1 and 2 the row
    ''' numbered 2 comes back.
    ''' </summary>
    Public Function GetCustomerGroupStoreWeeklySalesConsensus(ByVal StoreId As Integer, ByVal ProductId As Integer, ByVal BuyerItemCode As String, ByVal PeriodId As Integer) As DataRow

        Dim SQL As String
        SQL = "SELECT TOP 1 * FROM tblCustomerGroupStoreWeeklySalesConsensus WHERE " _
            & " StoreId = " & StoreId.ToString _
            & " AND ProductId = " & ProductId.ToString _
            & " AND BuyerItemCode = " & FormatSQLString(BuyerItemCode) _
            & " AND PeriodId = " & PeriodId.ToString _
            & " ORDER BY SequenceNumber DESC "

        Dim DT As DataTable
        DT = GetDataTable(SQL, 900)

        If DT.Rows.Count > 0 Then
            Return DT.Rows(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Gives the sequence number the next historical consensus row should take: the current maximum
    ''' plus one, or 0 when there is no history yet. For example, stored numbers 0, 1 and 2 give 3.
    ''' It runs on the caller's command, so it sees uncommitted rows of the caller's transaction,
    ''' and it replaces that command's CommandText.
    ''' </summary>
    Public Function GetNextCustomerGroupStoreWeeklySalesHistoricalConsensusSequenceNumber(ByVal CustomerGroupStoreWeeklySalesConsensusId As Integer, ByRef Command As SqlCommand) As Integer
        Command.CommandText = "SELECT MAX(SequenceNumber) AS SequenceNumber FROM tblCustomerGroupStoreWeeklySalesHistoricalConsensus WHERE " _
            & " CustomerGroupStoreWeeklySalesConsensusId = " & CustomerGroupStoreWeeklySalesConsensusId.ToString

        Dim ReturnValue As Object = Command.ExecuteScalar()

        ' MAX over no rows yields SQL NULL, which arrives as DBNull, so both Nothing and DBNull
        ' fall through to 0 rather than reaching CInt.
        If Not ReturnValue Is Nothing AndAlso ReturnValue IsNot DBNull.Value Then
            Return CInt(ReturnValue) + 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Looks up the consensus id for the store, product, buyer item code and period on the caller's
    ''' command and returns -1 when no row matches. ExecuteScalar reads only the first column of the
    ''' first row, so if several rows share the key, one of them is returned.
    ''' </summary>
    Public Function GetCustomerGroupStoreWeeklySalesConsensusId(ByVal StoreId As Integer, ByVal ProductId As Integer, ByVal BuyerItemCode As String, ByVal PeriodId As Integer, ByRef Command As SqlCommand) As Integer

        Command.CommandText = "SELECT CustomerGroupStoreWeeklySalesConsensusId FROM tblCustomerGroupStoreWeeklySalesConsensus WHERE " _
            & " StoreId = " & StoreId.ToString _
            & " AND ProductId = " & ProductId.ToString _
            & " AND BuyerItemCode = " & FormatSQLString(BuyerItemCode) _
            & " AND [PeriodId] = " & PeriodId.ToString

        Dim ReturnValue As Object = Command.ExecuteScalar()

        If Not ReturnValue Is Nothing AndAlso ReturnValue IsNot DBNull.Value Then
            Return CInt(ReturnValue)
        Else
            Return -1
        End If

    End Function

    Public Function GetCustomerGroupStoreWeeklySalesConsensus(ByVal StoreId As Integer, ByVal ProductId As Integer, ByVal BuyerItemCode As String, ByVal PeriodId As Integer, ByRef Command As SqlCommand) As Integer

        Return 0
    End Function

    ''' <summary>
    ''' Lists distinct buyer item codes and category item names sold in a single week that have no
    ''' category item for their customer group. The week's PeriodId is the year followed by the
    ''' period and the week, each padded to two digits, so Year Y, Period 7, PeriodWeek 3 filters on
    ''' Y followed by 0703. A DistrictId or StoreId of -1 drops that filter.
    ''' </summary>
    Public Function GetSoldSlotsNamesNotInCategory(ByVal CustomerGroupId As Integer, _
                                       ByVal DistrictId As Integer, ByVal StoreId As Integer, _
                                       ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer, _
                                       ByVal ProductTypes As String, ByVal Slots As String) As DataTable

        Dim SQL As String

        Dim SQLSlots As String
        Dim DeliveryDate As DateTime

        Dim SQLWhere As String

        ' Any occurrence of "-1" in Slots stands for all slots. Otherwise each comma-separated
        ' code goes through FormatSQLString and is joined with commas, and the final Remove strips
        ' the trailing comma left by the loop.
        If Slots.IndexOf("-1") >= 0 Then
            SQLSlots = "-1"
        Else

            Dim Words As String()
            Words = Slots.Split(",")

            For Each Word In Words
                SQLSlots &= FormatSQLString(Word) & ","
            Next
            SQLSlots = SQLSlots.Remove(SQLSlots.Length - 1, 1)

        End If

        ' The correlated subquery looks for a category item with the same customer group and buyer
        ' item code, and IS NULL keeps only rows for which it finds none. The product filter is
        ' skipped when ProductTypes contains "-1" anywhere. The slot filter is skipped only when
        ' Slots is exactly "-1", and RTRIM lets padded codes match the quoted list.
        SQL = " SELECT DISTINCT BuyerItemCode, CategoryItemName" _
            & " FROM qryWeeklyTrackerReport WHERE   " _
            & "(SELECT tblCustomerGroupProductCategoryItems.BuyerItemCode " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE tblCustomerGroupProductCategories.CustomerGroupId = qryWeeklyTrackerReport.CustomerGroupId AND " _
           & " tblCustomerGroupProductCategoryItems.BuyerItemCode = qryWeeklyTrackerReport.BuyerItemCode) IS NULL " _
            & " AND qryWeeklyTrackerReport.CustomerGroupId = " & CustomerGroupId.ToString _
            & " AND qryWeeklyTrackerReport.CustomerGroupId IS NOT NULL " _
            & " AND qryWeeklyTrackerReport.PeriodId = " & Year.ToString & Format(Period, "#00") & Format(PeriodWeek, "#00") _
            & IIf(DistrictId = -1, "", " AND qryWeeklyTrackerReport.DistrictId = " & DistrictId.ToString) _
            & IIf(StoreId = -1, "", " AND qryWeeklyTrackerReport.StoreId = " & StoreId.ToString) _
            & If(ProductTypes.IndexOf("-1") = -1, " AND qryWeeklyTrackerReport.ProductId IN(" & ToSQLIntegerList(ProductTypes) & ")", "") _
            & IIf(Slots <> "-1", " AND RTRIM(BuyerItemCode) IN (" & SQLSlots & ")", "")

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Same category check as the single-week overload, but it matches any of the comma-separated
    ''' PeriodIds, returns ProductId as well, and keeps only rows whose StoreStatusId is 1.
    ''' PeriodIds must hold at least one integer, or ToSQLIntegerList throws before any query runs.
    ''' </summary>
    Public Function GetSoldSlotsNamesNotInCategory(ByVal CustomerGroupId As Integer, _
                                     ByVal DistrictId As Integer, ByVal StoreId As Integer, _
                                     ByVal PeriodIds As String, ByVal ProductTypes As String, _
                                     ByVal Slots As String) As DataTable

        Dim SQL As String

        Dim SQLSlots As String
        Dim DeliveryDate As DateTime

        Dim SQLWhere As String

        ' Builds the quoted slot list in the same way as the single-week overload.
        If Slots.IndexOf("-1") >= 0 Then
            SQLSlots = "-1"
        Else

            Dim Words As String()
            Words = Slots.Split(",")

            For Each Word In Words
                SQLSlots &= FormatSQLString(Word) & ","
            Next
            SQLSlots = SQLSlots.Remove(SQLSlots.Length - 1, 1)

        End If

        SQL = " SELECT DISTINCT ProductId, BuyerItemCode, CategoryItemName" _
            & " FROM qryWeeklyTrackerReport WHERE   " _
            & "(SELECT tblCustomerGroupProductCategoryItems.BuyerItemCode " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE tblCustomerGroupProductCategories.CustomerGroupId = qryWeeklyTrackerReport.CustomerGroupId AND " _
           & " tblCustomerGroupProductCategoryItems.BuyerItemCode = qryWeeklyTrackerReport.BuyerItemCode) IS NULL " _
            & " AND qryWeeklyTrackerReport.CustomerGroupId = " & CustomerGroupId.ToString _
            & " AND qryWeeklyTrackerReport.CustomerGroupId IS NOT NULL " _
            & " AND qryWeeklyTrackerReport.PeriodId IN(" & ToSQLIntegerList(PeriodIds) & ") " _
            & IIf(DistrictId = -1, "", " AND qryWeeklyTrackerReport.DistrictId = " & DistrictId.ToString) _
            & IIf(StoreId = -1, "", " AND qryWeeklyTrackerReport.StoreId = " & StoreId.ToString) _
            & " AND qryWeeklyTrackerReport.StoreStatusId = 1" _
            & If(ProductTypes.IndexOf("-1") = -1, " AND qryWeeklyTrackerReport.ProductId IN(" & ToSQLIntegerList(ProductTypes) & ")", "") _
            & IIf(Slots <> "-1", " AND RTRIM(BuyerItemCode) IN (" & SQLSlots & ")", "")

        Return GetDataTable(SQL, 3600)

    End Function

    ''' <summary>
    ''' Category check against qryStoreGoalsReport, filtered by Year and Period columns rather than
    ''' a PeriodId, with an optional list of stores. StoreIds drops its filter only when it is
    ''' exactly "-1", while ProductTypes drops its filter when "-1" appears anywhere in it.
    ''' </summary>
    Public Function GetSoldSlotsNamesNotInCategoryForStoreGoalsReport(ByVal CustomerGroupId As Integer, _
                                     ByVal DistrictId As Integer, ByVal StoreIds As String, _
                                     ByVal Year As Integer, ByVal Period As Integer, _
                                     ByVal ProductTypes As String, ByVal Slots As String) As DataTable

        Dim SQL As String

        Dim SQLSlots As String
        Dim DeliveryDate As DateTime

        Dim SQLWhere As String

        ' Builds the quoted slot list in the same way as the other slot queries.
        If Slots.IndexOf("-1") >= 0 Then
            SQLSlots = "-1"
        Else

            Dim Words As String()
            Words = Slots.Split(",")

            For Each Word In Words
                SQLSlots &= FormatSQLString(Word) & ","
            Next
            SQLSlots = SQLSlots.Remove(SQLSlots.Length - 1, 1)

        End If


        SQL = " SELECT DISTINCT ProductId, BuyerItemCode, CategoryItemName" _
            & " FROM qryStoreGoalsReport WHERE   " _
            & "(SELECT tblCustomerGroupProductCategoryItems.BuyerItemCode " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE tblCustomerGroupProductCategories.CustomerGroupId = qryStoreGoalsReport.CustomerGroupId AND " _
           & " tblCustomerGroupProductCategoryItems.BuyerItemCode = qryStoreGoalsReport.BuyerItemCode) IS NULL " _
            & " AND qryStoreGoalsReport.StoreStatusId = 1 " _
            & " AND qryStoreGoalsReport.CustomerGroupId = " & CustomerGroupId.ToString _
            & " AND qryStoreGoalsReport.CustomerGroupId IS NOT NULL " _
            & " AND qryStoreGoalsReport.Year = " & Year.ToString _
            & " AND qryStoreGoalsReport.Period = " & Period.ToString _
            & IIf(DistrictId = -1, "", " AND qryStoreGoalsReport.DistrictId = " & DistrictId.ToString) _
            & If(StoreIds <> "-1", " AND qryStoreGoalsReport.StoreId IN( " & ToSQLIntegerList(StoreIds) & ")", "") _
            & If(ProductTypes.IndexOf("-1") = -1, " AND qryStoreGoalsReport.ProductId IN(" & ToSQLIntegerList(ProductTypes) & ")", "") _
            & IIf(Slots <> "-1", " AND RTRIM(BuyerItemCode) IN (" & SQLSlots & ")", "")

        Return GetDataTable(SQL, 900)

    End Function

    ''' <summary>
    ''' Totals bunches sold per store, product, slot, district and calendar period for multi-store
    ''' orders that carry a slot. Each order line contributes Boxes times Bunches for every store it
    ''' was allocated to, so one line of 10 bunches sent as 3 boxes to one store and 2 boxes to
    ''' another gives that store 30 and the other 20.
    ''' </summary>
    Public Function GetSoldSlots(ByVal CustomerGroupId As Integer, _
                            ByVal DistrictId As Integer, ByVal StoreId As Integer, _
                         ByVal PeriodIds As String, ByVal ProductTypes As String, _
                         ByVal Slots As String) As DataTable


        Dim SQL As String

        Dim SQLSlots As String
        Dim DeliveryDate As DateTime

        Dim SQLWhere As String

        ' Builds the quoted slot list in the same way as the other slot queries; here it is
        ' matched against the trimmed order line slot.
        If Slots.IndexOf("-1") >= 0 Then
            SQLSlots = "-1"
        Else

            Dim Words As String()
            Words = Slots.Split(",")

            For Each Word In Words
                SQLSlots &= FormatSQLString(Word) & ","
            Next
            SQLSlots = SQLSlots.Remove(SQLSlots.Length - 1, 1)

        End If

        ' The calendar join places each store order in the customer group period whose DateFrom to
        ' DateTo range contains its EstimatedDelivery. Order line allocations are joined on both
        ' LineId and the store, so a line counts only for the stores it was allocated to. GROUP BY
        ' repeats every non-aggregated column of the SELECT list.
        SQL = " SELECT       tblStoreOrders.StoreId, tblOrderLines.ProductId, tblOrderLines.Slot, SUM(tblOrderLinesAndCustomers.Boxes * tblOrderLines.Bunches) AS Bunches, " _
            & " tblDistrictsAndStores.DistrictId, tblCustomerGroupsCalendar.PeriodId " _
            & " FROM tblOrders INNER JOIN tblStoreOrders ON tblOrders.OrderId = tblStoreOrders.OrderId INNER JOIN " _
            & " tblCustomerGroupsCalendar ON tblCustomerGroupsCalendar.DateFrom <= tblStoreOrders.EstimatedDelivery AND " _
            & " tblCustomerGroupsCalendar.DateTo >= tblStoreOrders.EstimatedDelivery INNER JOIN " _
            & " tblDistrictsAndStores ON tblStoreOrders.StoreId = tblDistrictsAndStores.CustomerId INNER JOIN " _
            & " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN " _
            & " tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId AND " _
            & " tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId INNER JOIN tblCustomers ON " _
            & " tblCustomers.CustomerId = tblStoreOrders.StoreId " _
            & " WHERE tblCustomers.StatusId = 1 AND (tblOrders.IsMultiStoreOrder = 1) AND Slot IS NOT NULL " _
            & " AND tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString _
            & " AND tblCustomerGroupsCalendar.PeriodId IN(" & ToSQLIntegerList(PeriodIds) & ") " _
            & IIf(DistrictId = -1, "", " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString) _
            & IIf(StoreId = -1, "", " AND tblStoreOrders.StoreId = " & StoreId.ToString) _
            & If(ProductTypes.IndexOf("-1") = -1, " AND tblOrderLines.ProductId IN(" & ToSQLIntegerList(ProductTypes) & ")", "") _
            & IIf(Slots <> "-1", " AND RTRIM(tblOrderLines.Slot) IN (" & SQLSlots & ") ", "") _
            & " GROUP BY  tblStoreOrders.StoreId, tblOrderLines.ProductId, tblOrderLines.Slot, tblDistrictsAndStores.DistrictId, tblcustomerGroupsCalendar.PeriodId "

        Return GetDataTable(SQL, 3600)
    End Function

    ''' <summary>
    ''' Returns the first qryInvoiceDocuments row for the id. The id must exist, because with an
    ''' empty result Rows(0) throws.
    ''' </summary>
    Public Function GetInvoiceDocument(ByVal InvoiceDocumentId As Integer) As DataRow

        Dim SQL As String
        SQL = " SELECT * FROM qryInvoiceDocuments WHERE InvoiceDocumentId = " & InvoiceDocumentId.ToString

        Dim DT As DataTable
        DT = GetDataTable(SQL)

        Return DT.Rows(0)
    End Function

    ''' <summary>
    ''' Counts the distinct WeekForecasted values projected for the store in the given year, period
    ''' and week, so several projections for the same forecast week count once.
    ''' </summary>
    Public Function GetNumberOfStoreForecastExecutedByPeriodWeek(ByVal StoreId As Integer, _
                                                             ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer) As Integer

        Dim SQL As String

        SQL = "  SELECT DISTINCT WeekForecasted "
        SQL &= " FROM tblCustomerGroupStoreWeeklySalesProjections "
        SQL &= " WHERE StoreId = " & StoreId.ToString
        SQL &= " AND [Year] = " & Year.ToString
        SQL &= " AND Period = " & Period.ToString
        SQL &= " AND PeriodWeek = " & PeriodWeek.ToString

        Dim DT As DataTable
        DT = GetDataTable(SQL)

        Return DT.Rows.Count

    End Function

    ''' <summary>
    ''' Counts distinct historical sequence numbers across the store's consensus rows for the week.
    ''' Because of the LEFT OUTER JOIN, consensus rows with no history add one NULL value to the
    ''' count. For example, one consensus with history 0 and 1 and another with history 0 gives 2.
    ''' </summary>
    Public Function GetNumberOfStoreConsensusEstablishedByPeriodWeek(ByVal StoreId As Integer, _
                                                                     ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer) As Integer

        Dim SQL As String

        SQL = "  SELECT  DISTINCT tblCustomerGroupStoreWeeklySalesHistoricalConsensus.SequenceNumber "
        SQL &= " FROM tblCustomerGroupStoreWeeklySalesConsensus LEFT OUTER JOIN "
        SQL &= " tblCustomerGroupStoreWeeklySalesHistoricalConsensus ON "
        SQL &= " tblCustomerGroupStoreWeeklySalesConsensus.CustomerGroupStoreWeeklySalesConsensusId = "
        SQL &= " tblCustomerGroupStoreWeeklySalesHistoricalConsensus.CustomerGroupStoreWeeklySalesConsensusId "
        SQL &= " WHERE tblCustomerGroupStoreWeeklySalesConsensus.StoreId = " & StoreId.ToString
        SQL &= " AND tblCustomerGroupStoreWeeklySalesConsensus.[Year] = " & Year.ToString
        SQL &= " AND tblCustomerGroupStoreWeeklySalesConsensus.Period = " & Period.ToString
        SQL &= " AND tblCustomerGroupStoreWeeklySalesConsensus.PeriodWeek = " & PeriodWeek.ToString

        Dim DT As DataTable
        DT = GetDataTable(SQL)

        Return DT.Rows.Count

    End Function

    ''' <summary>
    ''' Counts daily sales rows for the given DateSold. A null DateSold becomes an empty string, and
    ''' single quotes are doubled so the value stays inside the SQL literal.
    ''' </summary>
    Public Function GetNumberOfStoreConsensusEstablishedByPeriodDay(ByVal StoreId As Integer, _
                                                                    ByVal DateSold As String) As Integer

        Dim SQL As String
        SQL = " SELECT * FROM tblVendorManagementGroupStoreDailySales WHERE StoreId = 0 AND DateSold = '" & If(DateSold, "").Replace("'", "''") & "' "

        Dim DT As DataTable
        DT = GetDataTable(SQL)

        Return DT.Rows.Count

    End Function

    ''' <summary>
    ''' Counts UPC daily sales rows for the given DateSold, handling quotes and nulls the same way
    ''' as the group daily count.
    ''' </summary>
    Public Function GetNumberOfStoreConsensusUPCEstablishedByPeriodDay(ByVal StoreId As Integer, _
                                                                    ByVal DateSold As String) As Integer

        Dim SQL As String
        SQL = " SELECT * FROM tblVendorManagementUPCStoreDailySales WHERE StoreId = 0 AND DateSold = '" & If(DateSold, "").Replace("'", "''") & "' "

        Dim DT As DataTable
        DT = GetDataTable(SQL)

        Return DT.Rows.Count

    End Function

    ''' <summary>
    ''' Returns the DateCreated of the store's consensus approval for the week, or New Date(0) when
    ''' there is no row or the value is NULL. Callers can test for a missing approval by comparing
    ''' with New Date(0). GetScalar is expected to give the first row's first column, and the value
    ''' is turned into text before Date.Parse reads it.
    ''' </summary>
    Public Overloads Function GetDateConsensusApproved(ByVal StoreId As Integer, _
                                                       ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer) As Date

        Dim SQL As String

        Dim one As Object

        SQL = "  SELECT DateCreated FROM tblCustomerGroupWeeklySalesConsensusApprovals "
        SQL &= " WHERE StoreId = " & StoreId.ToString
        SQL &= " AND Year = " & Year.ToString
        SQL &= " AND Period = " & Period.ToString
        SQL &= " AND PeriodWeek = " & PeriodWeek.ToString

        one = GetScalar(SQL)

        If one Is DBNull.Value OrElse one Is Nothing Then
            Return New Date(0)
        Else
            Return Date.Parse(one)
        End If
    End Function

    ''' <summary>
    ''' Returns the DateClosed of the store's consensus approval for the week, with New Date(0)
    ''' meaning no row or no close date, just as for the approval date.
    ''' </summary>
    Public Overloads Function GetDateConsensusClosed(ByVal StoreId As Integer, _
                                                     ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer) As Date

        Dim SQL As String

        Dim one As Object

        SQL = "  SELECT DateClosed FROM tblCustomerGroupWeeklySalesConsensusApprovals "
        SQL &= " WHERE StoreId = " & StoreId.ToString
        SQL &= " AND Year = " & Year.ToString
        SQL &= " AND Period = " & Period.ToString
        SQL &= " AND PeriodWeek = " & PeriodWeek.ToString

        one = GetScalar(SQL)

        If one Is DBNull.Value OrElse one Is Nothing Then
            Return New Date(0)
        Else
            Return Date.Parse(one)
        End If
    End Function

    ''' <summary>
    ''' Returns the qryOrderLines rows for one line id, ordered by invoice and then by name.
    ''' </summary>
    Public Function GetInformationOrderLine(ByVal LineId As Integer) As DataTable

        Dim SQL As String

        SQL = "SELECT * FROM qryOrderLines WHERE LineId = " & LineId.ToString & ""
        SQL &= " ORDER BY InvoiceId, Name"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Same as the single-line query for a comma-separated list of line ids; the list must contain
    ''' at least one integer, or ToSQLIntegerList throws.
    ''' </summary>
    Public Function GetInformationOrderLines(ByVal LineIds As String) As DataTable

        Dim SQL As String

        SQL = "SELECT * FROM qryOrderLines WHERE LineId IN ( " & ToSQLIntegerList(LineIds) & ")"
        SQL &= " ORDER BY InvoiceId, Name"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns TransitTime1 plus TransitTime2 for the customer, or 0 when the customer is missing
    ''' or the sum is NULL. With 2 and 3 it returns 5, and if either column is NULL the SQL sum is
    ''' NULL, which gives 0. With a ContextCommand the query runs on the caller's connection and
    ''' transaction, and that command's CommandText is overwritten.
    ''' </summary>
    Public Function GetCustomerTransitTime(ByVal CustomerId As Integer, Optional ByVal ContextCommand As SqlCommand = Nothing) As Integer

        Dim TransactionCommand As SqlCommand
        Dim Command As SqlCommand
        Dim Connection As SqlConnection
        Dim One As Object
        Dim Value As Integer

        ' Without a context command, this method opens and owns its own connection. The Finally
        ' block closes it only in that case, so a caller's connection stays open.
        If ContextCommand Is Nothing Then

            Connection = New SqlConnection(KeyConnectionString)
            Command = New SqlCommand
            Connection.Open()
            Command.Connection = Connection
            TransactionCommand = Command

        Else

            Command = ContextCommand
            TransactionCommand = Command

        End If

        Command.CommandText = " SELECT TransitTime1 + TransitTime2 FROM tblCustomers " _
             & " WHERE CustomerId = " & CustomerId.ToString

        Try

            One = Command.ExecuteScalar()

            If One Is Nothing OrElse One Is DBNull.Value Then
                One = 0
            End If

        Catch ex As Exception

            Throw ex

        Finally
            If ContextCommand Is Nothing Then

                Connection.Close()
                Connection.Dispose()
                Command.Dispose()
            End If

        End Try

        ' Parses the value only after the connection is released. An integer sum or the 0 fallback
        ' both parse directly.
        Value = Integer.Parse(One)

        Return Value

    End Function

    ''' <summary>
    ''' Selects released orders for the company and trading partner that use invoice integration
    ''' codes, have no integration number yet and have EDIStatus 0, with a due date from the start
    ''' of DueDateFrom through the end of DueDateTo. Then, inside one transaction, it writes the
    ''' value in pc to InvoiceIntegrationNumber of each matching type-0 invoice.
    ''' </summary>
    Public Sub GetInvoiceIntegrationNumbers(ByVal CompanyId As Integer, ByVal EDITradingPartnerId As Integer, _
                                         ByVal DueDateFrom As String, ByVal DueDateTo As String)

        Dim SQL As String
        Dim DT As DataTable


        SQL = "  SELECT * FROM qryOrders "
        SQL &= " WHERE EDITradingPartnerId = " & EDITradingPartnerId.ToString
        SQL &= " AND UseInvoiceIntegrationCode = 1 "
        SQL &= " AND InvoiceIntegrationNumber IS NULL "
        SQL &= " AND Released = 1 AND CompanyId = " & CompanyId.ToString
        SQL &= " AND EDIStatus = 0 "
        ' DueDateFrom is treated as a day and compared from 00:00. When DueDateTo is empty there
        ' is no upper bound; otherwise it is compared up to 23:59 of that day.
        SQL &= " AND DueDate >= '" & If(DueDateFrom, "").Replace("'", "''") & " 00:00'"

        If Not DueDateTo = "" Then
            SQL &= " AND DueDate <= '" & DueDateTo.Replace("'", "''") & " 23:59'"
        End If
        DT = GetDataTable(SQL)

        Dim DR As DataRow

        Dim Command As SqlCommand = New SqlCommand

        Command.Connection = New SqlConnection(KeyConnectionString)
        Command.Connection.Open()
        ' One transaction covers every update, so a failure on any invoice rolls back those
        ' already written in the loop.
        Command.Transaction = Command.Connection.BeginTransaction

        Try
            For Each DR In DT.Rows

                Dim pc As String = "NULL"
                Command.CommandText = "  UPDATE tblInvoices SET InvoiceIntegrationNumber = " & pc & " "

                Command.CommandText &= " WHERE InvoiceTypeId = 0 AND Invoice = " & DR("Invoice").ToString
                Command.ExecuteNonQuery()

            Next

            Command.Transaction.Commit()

        Catch ex As Exception
            Command.Transaction.Rollback()
            Throw ex
        Finally

            ' Releases the transaction and then the connection this method opened, whether the
            ' updates were committed or rolled back.
            If Not Command.Transaction Is Nothing Then
                Command.Transaction.Dispose()
            End If

            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Turns a comma-separated string into a canonical integer list for an IN clause. Each part is
    ''' parsed with NumberStyles.Integer, which allows surrounding spaces and a sign, and written
    ''' back in the invariant culture, so " 4, 12" becomes "4,12". An empty string or a part that is
    ''' not an integer, such as "4,,5", makes Integer.Parse throw, and the exception reaches the
    ''' caller before any SQL runs.
    ''' </summary>
    Private Shared Function ToSQLIntegerList(ByVal Ids As String) As String
        Dim Parts As String() = Ids.Split(","c)
        For i As Integer = 0 To Parts.Length - 1
            Parts(i) = Integer.Parse(Parts(i), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", Parts)
    End Function

End Class
