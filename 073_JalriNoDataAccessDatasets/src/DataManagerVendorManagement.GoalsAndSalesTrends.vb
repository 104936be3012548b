' Reads a customer group's weekly goals, a store's sold units for a slot, the status of the latest
' forecast run, and the weekly day-by-day sales trend rows, all from SQL Server. Most queries are
' built as strings and run through the inherited GetDataTable. The trend-range readers go through
' GetPeriodRangeDataTable instead, so that the period bounds are bound as parameters. Those
' readers fall back in stages: first the customer-specific rows, then the group default rows, and
' last a plain listing of calendar weeks with null trend columns. GetSoldUnitsBySlot reads two
' calendar rows through DataManagerCustomers before it opens its own connection.
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports JalriNo
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports Newtonsoft.Json
Imports JalriNo.SupplyChain.BusinessEntities
Imports System.Text.RegularExpressions
Imports System.Math

Partial Public Class DataManagerVendorManagement
    Inherits DataManagerCommon


#Region "Goals"
    ''' <summary>
    ''' Builds one SQL batch and runs it with a single GetDataTable call, so both temp tables exist
    ''' in the same session as the final join. Consensus units take precedence over forecast units
    ''' for the same period, store and slot. For example, consensus 12 and forecast 20 for store 5
    ''' slot A gives 12. A slot that has only a forecast of 8 gives 8.
    ''' </summary>
    Public Function GetGoals(ByVal CustomerGroupId As Integer, ByVal PeriodId As Integer, ByVal WeekForecasted As Integer) As DataTable
        Dim SQLString As String

        ' Totals consensus units for each period, store and slot of the group. The HAVING clause
        ' drops any combination whose total is zero or negative, so it never reaches the join.
        SQLString = " SELECT  PeriodId, StoreId, BuyerItemCode AS Slot, SUM(Units) AS Units " & _
            " INTO #Consensus " & _
            " FROM tblCustomerGroupStoreWeeklySalesConsensus " & _
            " WHERE (PeriodId = " & PeriodId.ToString & ") AND (CustomerGroupId = " & CustomerGroupId.ToString & ") " & _
            " GROUP BY PeriodId, StoreId, BuyerItemCode " & _
            " HAVING (SUM(Units) > 0) " & _
            " ORDER BY PeriodId, Slot "

        ' Only the forecast run identified by WeekForecasted is read. Runs from other weeks for
        ' the same period are ignored, and non-positive totals are dropped as above.
        SQLString &= " SELECT PeriodId, StoreId, BuyerItemCode AS Slot, SUM(UnitsRegression) AS Units " & _
            " INTO #Forecast " & _
            " FROM tblCustomerGroupStoreWeeklySalesProjections " & _
            " WHERE (PeriodId = " & PeriodId.ToString & ") AND (WeekForecasted = " & WeekForecasted.ToString & ") AND (CustomerGroupId = " & CustomerGroupId.ToString & ") " & _
            " GROUP BY PeriodId, StoreId, BuyerItemCode " & _
            " HAVING (SUM(UnitsRegression) > 0) " & _
            " ORDER BY PeriodId, StoreId, Slot "


        ' The full outer join keeps keys that exist on either side. ISNULL takes the consensus
        ' value first and uses the forecast value only where no consensus row matched. RTRIM on
        ' both slot values lets codes that differ only by trailing spaces pair up. The outer SUM
        ' merges any joined rows that collapse onto the same key.
        SQLString &= " SELECT ISNULL(#Consensus.PeriodId,#Forecast.PeriodId) AS PeriodId, " & _
            " ISNULL(#Consensus.StoreId,#Forecast.StoreId) AS StoreId, " & _
            " ISNULL(#Consensus.Slot,#Forecast.Slot) AS Slot, " & _
            " SUM(ISNULL(#Consensus.Units,#Forecast.Units)) AS Units " & _
            " FROM #Forecast FULL OUTER JOIN #Consensus " & _
            " ON #Forecast.PeriodId = #Consensus.PeriodId AND " & _
            " #Forecast.StoreId = #Consensus.StoreId AND " & _
            " RTRIM(#Forecast.Slot) = RTRIM(#Consensus.Slot) " & _
            " GROUP BY  ISNULL(#Consensus.PeriodId,#Forecast.PeriodId)," & _
            " ISNULL(#Consensus.StoreId,#Forecast.StoreId), ISNULL(#Consensus.Slot,#Forecast.Slot) " & _
            " ORDER BY PeriodId, StoreId, Slot "

        ' The temp tables are dropped at the end of the batch. Without this, a later batch on the
        ' same session would fail when it tries to create #Consensus again.
        SQLString &= " DROP TABLE #Consensus"
        SQLString &= " DROP TABLE #Forecast"

        Return Me.GetDataTable(SQLString)
    End Function
#End Region

    ''' <summary>
    ''' Returns the units sold of one slot at one store; CustomerId is matched against StoreId in
    ''' the daily sales table. The date window depends on where CurrentDate falls relative to
    ''' PeriodId. In the current period on a Friday, it is the current week to date. In a period
    ''' already past, it is the whole period. Any other case returns 0 without querying sales.
    ''' </summary>
    Public Function GetSoldUnitsBySlot(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, _
                                       ByVal Slot As String, ByVal PeriodId As Integer, ByVal CurrentDate As DateTime) As Integer
        Dim AdminDataManager As New DataManagerCustomers(ConnectionString)
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand

        Dim CurrentCustomerGroupWeek As DataRow
        Dim CustomerGroupLastPeriod As DataRow
        Dim Result As Integer

        ' Both rows are needed before the branch below: the calendar week containing CurrentDate,
        ' and the calendar row for the requested period.
        CurrentCustomerGroupWeek = AdminDataManager.GetCustomerGroupsCalendarWeekByDate(CurrentDate, CustomerGroupId)
        CustomerGroupLastPeriod = AdminDataManager.GetCustomerGroupsCalendarByPeriodId(CustomerGroupId, PeriodId)

        Connection.Open()
        Command.Connection = Connection
        ' Slot is bound as a parameter, unlike the other values. If Slot is Nothing it is replaced
        ' with an empty string, because a parameter whose value is Nothing is treated as not
        ' supplied.
        Command.Parameters.AddWithValue("@Slot", If(Slot, String.Empty))

        Try
            ' Example: CurrentDate is a Friday in period 300 and PeriodId is 300. Sales are summed
            ' from the DateFrom of the week row through Friday 23:59. On the Thursday of that same
            ' week, the call falls through to the final branch and returns 0.
            If CurrentCustomerGroupWeek("PeriodId") = CustomerGroupLastPeriod("PeriodId") And CurrentDate.DayOfWeek = DayOfWeek.Friday Then
                ' Dates are written as yyyyMMdd using the invariant culture, so SQL Server reads
                ' them the same way whatever the local culture. The window runs from 00:00 of the
                ' start day to 23:59 of CurrentDate.
                Command.CommandText = "SELECT SUM(QuantitySold) FROM tblVendorManagementUPCStoreDailySales WHERE " & _
                    " StoreId = " & CustomerId.ToString & _
                    " AND  BuyerItemCode = @Slot AND DateSold >='" & _
                    CDate(CurrentCustomerGroupWeek("DateFrom")).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" & _
                    " AND  DateSold <='" & CurrentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
                ' SUM returns NULL when no sales rows match, so ExecuteScalar can yield DBNull.
                ' The value is converted through DataManagerCommon.TryParse rather than cast
                ' directly.
                Result = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.Int32, False)
            ElseIf CurrentCustomerGroupWeek("PeriodId") > CustomerGroupLastPeriod("PeriodId") Then
                ' The requested period has already ended, so its full DateFrom to DateTo range
                ' from the calendar row is used.
                Command.CommandText = "SELECT SUM(QuantitySold) FROM tblVendorManagementUPCStoreDailySales WHERE " & _
                    " StoreId = " & CustomerId.ToString & _
                    " AND  BuyerItemCode = @Slot AND DateSold >='" & _
                    CDate(CustomerGroupLastPeriod("DateFrom")).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" & _
                    " AND  DateSold <='" & CDate(CustomerGroupLastPeriod("DateTo")).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
                Result = DataManagerCommon.TryParse(Command.ExecuteScalar, TypeCode.Int32, False)
            Else
                ' Reached when the requested period lies in the future, or when it is current but
                ' the day is not Friday.
                Result = 0
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on both success and failure, so the connection opened above is always closed.
            Connection.Close()
            Command.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns one row describing the forecast runs of a period for a group. Executions counts the
    ''' distinct WeekForecasted values, and LastWeekForeCasted is the highest of them. Consensus
    ''' starts as the literal 0 and becomes 1 only when every store in the latest run has at least
    ''' one consensus row. If the period has no projections, it returns Nothing.
    ''' </summary>
    Public Function GetPeriodLastForecastInfo(ByVal PeriodId As Integer, ByVal CustomerGroupId As Integer) As DataRow
        Dim SQLString As String

        SQLString = " SELECT tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.DateTo," & _
            " tblCustomerGroupStoreWeeklySalesProjections.Period, " & _
            " tblCustomerGroupStoreWeeklySalesProjections.PeriodWeek," & _
            " tblCustomerGroupStoreWeeklySalesProjections.PeriodId, " & _
            " COUNT(DISTINCT tblCustomerGroupStoreWeeklySalesProjections.WeekForecasted) AS Executions, " & _
            " MAX(tblCustomerGroupStoreWeeklySalesProjections.WeekForecasted) AS LastWeekForeCasted, 0 AS Consensus " & _
            " FROM tblCustomerGroupStoreWeeklySalesProjections INNER JOIN " & _
            " tblCustomerGroupsCalendar ON tblCustomerGroupsCalendar.PeriodId = tblCustomerGroupStoreWeeklySalesProjections.PeriodId AND " & _
            " tblCustomerGroupsCalendar.CustomerGroupId = tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId " & _
            " WHERE (tblCustomerGroupsCalendar.PeriodId = " & PeriodId.ToString & ") AND" & _
            " (tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.ToString & " ) " & _
            " GROUP BY tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.DateTo," & _
            " tblCustomerGroupStoreWeeklySalesProjections.Period, " & _
            " tblCustomerGroupStoreWeeklySalesProjections.PeriodWeek," & _
            " tblCustomerGroupStoreWeeklySalesProjections.PeriodId "

        ' The query has no ORDER BY. If the grouping yields several rows, the row returned below
        ' is whichever the server lists first.
        Dim ResultTable As DataTable = Me.GetDataTable(SQLString)

        For Each Row As DataRow In ResultTable.Rows
            ' A store counts as covered if any consensus row exists for the same period and
            ' store, whatever its slot or customer group. Only this group's stores from the latest
            ' run are checked.
            SQLString = " SELECT DISTINCT tblCustomerGroupStoreWeeklySalesProjections.StoreId " & _
                        " FROM tblCustomerGroupStoreWeeklySalesProjections LEFT OUTER JOIN tblCustomerGroupStoreWeeklySalesConsensus ON " & _
                        " tblCustomerGroupStoreWeeklySalesProjections.PeriodId = tblCustomerGroupStoreWeeklySalesConsensus.PeriodId AND " & _
                        " tblCustomerGroupStoreWeeklySalesProjections.StoreId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId " & _
                        " WHERE tblCustomerGroupStoreWeeklySalesProjections.PeriodId = " & Row("PeriodId").ToString & " AND" & _
                        " tblCustomerGroupStoreWeeklySalesProjections.WeekForeCasted = " & Row("LastWeekForeCasted").ToString & " AND" & _
                        " tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.ToString & " AND" & _
                        " tblCustomerGroupStoreWeeklySalesConsensus.StoreId IS NULL "
            ' No store from the latest run is missing consensus data, so the period is marked as
            ' fully agreed.
            If Me.GetDataTable(SQLString).Rows.Count = 0 Then
                Row("Consensus") = 1
            End If
            ' Marks the edited row unchanged, so the in-memory change is not seen as a pending
            ' modification by anything that later inspects row state.
            Row.AcceptChanges()
        Next

        If ResultTable.Rows.Count > 0 Then
            Return ResultTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function


    Private Function GetPeriodRangeDataTable(ByVal SQLString As String, ByVal PeriodIdFrom As String, ByVal PeriodIdTo As String) As DataTable
        Dim Result As New DataTable
        Using Connection As New SqlConnection(ConnectionString)
            Using Command As New SqlCommand(SQLString, Connection)
                Command.Parameters.AddWithValue("@PeriodIdFrom", If(PeriodIdFrom, String.Empty))
                Command.Parameters.AddWithValue("@PeriodIdTo", If(PeriodIdTo, String.Empty))
                Using Adapter As New SqlDataAdapter(Command)
                    Adapter.Fill(Result)
                End Using
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Returns an empty table with typed columns for per-store, per-weekday slot and UPC units and
    ''' trend values. No rows are filled in here.
    ''' </summary>
    Private Function GetWeeksTrendDataTableStructure() As DataTable
        Dim Result As New DataTable
        Result.Columns.Add(New DataColumn("StoreId", Type.GetType("System.Int32")))
        Result.Columns.Add(New DataColumn("DayOfWeek", Type.GetType("System.Int32")))
        Result.Columns.Add(New DataColumn("Slot", Type.GetType("System.String")))
        Result.Columns.Add(New DataColumn("UPC", Type.GetType("System.String")))
        Result.Columns.Add(New DataColumn("Units", Type.GetType("System.Decimal")))
        Result.Columns.Add(New DataColumn("Trend", Type.GetType("System.Single")))
        Result.Columns.Add(New DataColumn("OverridenTrend", Type.GetType("System.Boolean")))
        Result.Columns.Add(New DataColumn("PeriodsCount", Type.GetType("System.Int32")))

        Return Result
    End Function

    ''' <summary>
    ''' With CustomerId -1, only rows where the trend CustomerId is null are returned. This also
    ''' keeps calendar weeks that have no trend row at all, since the outer join leaves their trend
    ''' columns null. With a customer given, that customer's rows are returned together with default
    ''' rows that have no OverrideWeek.
    ''' </summary>
    Public Function GetWeekDailySalesTrend(ByVal PeriodIdFrom As String, ByVal PeriodIdTo As String, _
                                           ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer) As DataTable
        Dim SQLString As String

        SQLString = " SELECT tblCustomerGroupsCalendar.CustomerGroupCalendarId, tblCustomerGroupsCalendar.CustomerGroupId, tblCustomerGroupsCalendar.Year, " & _
            " tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.Period, dbo.tblCustomerGroupsCalendar.DateTo, " & _
            " tblCustomerGroupsCalendar.PeriodId, tblWeekDailySalesTrends.TrendCustomerGroupCalendarId, " & _
            " tblWeekDailySalesTrends.OverrideWeek, tblWeekDailySalesTrends.Mon, tblWeekDailySalesTrends.Tue,  " & _
            " tblWeekDailySalesTrends.Wed, dbo.tblWeekDailySalesTrends.Thu, dbo.tblWeekDailySalesTrends.Fri, dbo.tblWeekDailySalesTrends.Sat, tblWeekDailySalesTrends.Sun, " & _
            " tblWeekDailySalesTrends.WeekDailySaleTrendId, tblWeekDailySalesTrends.CustomerId, tblCustomerGroupsCalendar.PeriodId AS CalendarPeriodId " & _
            " FROM tblCustomerGroupsCalendar " & _
            " LEFT OUTER JOIN " & _
            " tblWeekDailySalesTrends ON tblCustomerGroupsCalendar.CustomerGroupCalendarId = tblWeekDailySalesTrends.CustomerGroupCalendarId " & _
            " WHERE tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.PeriodId >= @PeriodIdFrom AND tblCustomerGroupsCalendar.PeriodId <= @PeriodIdTo"
        ' Filtering on the outer-joined table in WHERE drops weeks whose only trend rows belong to
        ' other customers. Example: week 3 has a row only for customer 7 and customer 9 is
        ' requested, so week 3 disappears from the result.
        If CustomerId <> -1 Then
            SQLString &= " AND (tblWeekDailySalesTrends.CustomerId = " & CustomerId.ToString & " OR (tblWeekDailySalesTrends.CustomerId IS NULL AND tblWeekDailySalesTrends.OverrideWeek IS NULL)) "
        Else
            SQLString &= " AND tblWeekDailySalesTrends.CustomerId IS NULL "
        End If

        Dim Result As DataTable = Me.GetPeriodRangeDataTable(SQLString, PeriodIdFrom, PeriodIdTo)


        ' The fallback runs only when every week in the range was filtered out. It lists each
        ' calendar week once, using DISTINCT because no trend columns are selected. The trend
        ' fields are null, and CustomerId is filled with the requested id, or null for -1.
        If Result.Rows.Count = 0 Then
            SQLString = " SELECT DISTINCT tblCustomerGroupsCalendar.CustomerGroupCalendarId, tblCustomerGroupsCalendar.CustomerGroupId, tblCustomerGroupsCalendar.Year, " & _
            " tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.Period, dbo.tblCustomerGroupsCalendar.DateTo, " & _
            " tblCustomerGroupsCalendar.PeriodId, NULL AS TrendCustomerGroupCalendarId, " & _
            " NULL AS OverrideWeek, NULL AS Mon, NULL AS Tue,  " & _
            " NULL AS Wed, NULL AS Thu, NULL AS Fri, NULL AS Sat, NULL AS Sun, " & _
            " NULL AS WeekDailySaleTrendId, " & If(CustomerId <> -1, CustomerId.ToString, "NULL") & " AS CustomerId, tblCustomerGroupsCalendar.PeriodId AS CalendarPeriodId " & _
            " FROM tblCustomerGroupsCalendar " & _
            " LEFT OUTER JOIN " & _
            " tblWeekDailySalesTrends ON tblCustomerGroupsCalendar.CustomerGroupCalendarId = tblWeekDailySalesTrends.CustomerGroupCalendarId " & _
            " WHERE tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.PeriodId >= @PeriodIdFrom AND tblCustomerGroupsCalendar.PeriodId <= @PeriodIdTo"

            Result = Me.GetPeriodRangeDataTable(SQLString, PeriodIdFrom, PeriodIdTo)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Narrows the trend rows by product category item as well. Here -1 for either id means that
    ''' column must be null. The lookup runs in up to three passes: the exact customer and category,
    ''' then the group default for the same category, then a bare calendar listing.
    ''' </summary>
    Public Function GetWeekDailySalesTrend(ByVal PeriodIdFrom As String, ByVal PeriodIdTo As String, _
                                           ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, _
                                           ByVal CustomerGroupProductCategoryItemId As Integer) As DataTable
        Dim SQLString, SQLQuery, QualifierCustGroupProdCatString, QualifierCustomerString As String

        SQLString = " SELECT tblCustomerGroupsCalendar.CustomerGroupCalendarId, tblCustomerGroupsCalendar.CustomerGroupId, tblCustomerGroupsCalendar.Year, " & _
            " tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.Period, dbo.tblCustomerGroupsCalendar.DateTo, " & _
            " tblCustomerGroupsCalendar.PeriodId, tblWeekDailySalesTrends.TrendCustomerGroupCalendarId, " & _
            " tblWeekDailySalesTrends.OverrideWeek, tblWeekDailySalesTrends.Mon, tblWeekDailySalesTrends.Tue,  " & _
            " tblWeekDailySalesTrends.Wed, dbo.tblWeekDailySalesTrends.Thu, dbo.tblWeekDailySalesTrends.Fri, dbo.tblWeekDailySalesTrends.Sat, tblWeekDailySalesTrends.Sun, " & _
            " tblWeekDailySalesTrends.CustomerGroupProductCategoryItemId, tblWeekDailySalesTrends.WeekDailySaleTrendId," & _
            " tblWeekDailySalesTrends.CustomerId, tblCustomerGroupsCalendar.PeriodId AS CalendarPeriodId " & _
            " FROM tblCustomerGroupsCalendar " & _
            " LEFT OUTER JOIN " & _
            " tblWeekDailySalesTrends ON tblCustomerGroupsCalendar.CustomerGroupCalendarId = tblWeekDailySalesTrends.CustomerGroupCalendarId " & _
            " WHERE tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.PeriodId >= @PeriodIdFrom AND tblCustomerGroupsCalendar.PeriodId <= @PeriodIdTo"
        ' When a category item is given, the equality test also excludes calendar weeks without
        ' any trend row, because their category value is null.
        If CustomerGroupProductCategoryItemId <> -1 Then
            QualifierCustGroupProdCatString = " AND tblWeekDailySalesTrends.CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString
        Else
            QualifierCustGroupProdCatString = " AND tblWeekDailySalesTrends.CustomerGroupProductCategoryItemId IS NULL "
        End If
        If CustomerId <> -1 Then
            QualifierCustomerString = " AND tblWeekDailySalesTrends.CustomerId = " & CustomerId.ToString
        Else
            QualifierCustomerString = " AND tblWeekDailySalesTrends.CustomerId IS NULL "
        End If
        '-- add qualifiers
        SQLQuery = SQLString & QualifierCustGroupProdCatString & QualifierCustomerString

        ' With a customer given, this pass returns only weeks that have a row for that exact
        ' customer, so weeks without one are absent rather than null-filled.
        Dim Result As DataTable = Me.GetPeriodRangeDataTable(SQLQuery, PeriodIdFrom, PeriodIdTo)

        '-- if no result it means the customer owuld be taking default trend
        '-- qualify by customer group prod category item and customer group
        If Result.Rows.Count = 0 And CustomerId <> -1 Then
            ' Second pass, only for a specific customer: group-wide rows with a null CustomerId
            ' and a matching CustomerGroupId. Calendar weeks with no trend row are excluded here
            ' too, since their CustomerGroupId is null.
            QualifierCustomerString = " AND tblWeekDailySalesTrends.CustomerId IS NULL AND " & _
                " tblWeekDailySalesTrends.CustomerGroupId = " & CustomerGroupId.ToString
            SQLQuery = SQLString & QualifierCustGroupProdCatString & QualifierCustomerString
            Result = Me.GetPeriodRangeDataTable(SQLQuery, PeriodIdFrom, PeriodIdTo)
        End If


        If Result.Rows.Count = 0 Then
            ' Last pass, reached when neither earlier pass found rows. It lists the calendar weeks
            ' in range with null trend values. This select has no
            ' CustomerGroupProductCategoryItemId column, so the returned schema differs from the
            ' earlier passes.
            SQLQuery = " SELECT DISTINCT tblCustomerGroupsCalendar.CustomerGroupCalendarId, tblCustomerGroupsCalendar.CustomerGroupId, tblCustomerGroupsCalendar.Year, " & _
            " tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.Period, dbo.tblCustomerGroupsCalendar.DateTo, " & _
            " tblCustomerGroupsCalendar.PeriodId, NULL AS TrendCustomerGroupCalendarId, " & _
            " NULL AS OverrideWeek, NULL AS Mon, NULL AS Tue,  " & _
            " NULL AS Wed, NULL AS Thu, NULL AS Fri, NULL AS Sat, NULL AS Sun, " & _
            " NULL AS WeekDailySaleTrendId, " & If(CustomerId <> -1, CustomerId.ToString, "NULL") & " AS CustomerId, tblCustomerGroupsCalendar.PeriodId AS CalendarPeriodId " & _
            " FROM tblCustomerGroupsCalendar " & _
            " LEFT OUTER JOIN " & _
            " tblWeekDailySalesTrends ON tblCustomerGroupsCalendar.CustomerGroupCalendarId = tblWeekDailySalesTrends.CustomerGroupCalendarId " & _
            " WHERE tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.PeriodId >= @PeriodIdFrom AND tblCustomerGroupsCalendar.PeriodId <= @PeriodIdTo"

            Result = Me.GetPeriodRangeDataTable(SQLQuery, PeriodIdFrom, PeriodIdTo)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Reads the trend row or rows of a single calendar week for the group, with no fallback. A
    ''' specific customer with no row for that week gives an empty table. With -1, the result is the
    ''' default rows, or the week itself with null trend columns if it has no trend row at all.
    ''' </summary>
    Public Function GetSelectedWeekDailySalesTrend(ByVal CustomerId As Integer, ByVal CustomerGroupId As Integer, _
                                                   ByVal CustomerGroupCalendarId As Integer) As DataTable
        Dim SQLString As String

        SQLString = " SELECT tblCustomerGroupsCalendar.CustomerGroupCalendarId, tblCustomerGroupsCalendar.CustomerGroupId, tblCustomerGroupsCalendar.Year, " & _
            " tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.Period, dbo.tblCustomerGroupsCalendar.DateTo, " & _
            " tblCustomerGroupsCalendar.PeriodId, tblWeekDailySalesTrends.TrendCustomerGroupCalendarId, " & _
            " tblWeekDailySalesTrends.OverrideWeek, tblWeekDailySalesTrends.Mon, tblWeekDailySalesTrends.Tue,  " & _
            " tblWeekDailySalesTrends.Wed, dbo.tblWeekDailySalesTrends.Thu, dbo.tblWeekDailySalesTrends.Fri, dbo.tblWeekDailySalesTrends.Sat, tblWeekDailySalesTrends.Sun, " & _
            " tblWeekDailySalesTrends.WeekDailySaleTrendId, tblWeekDailySalesTrends.CustomerId " & _
            " FROM tblCustomerGroupsCalendar " & _
            " LEFT OUTER JOIN " & _
            " tblWeekDailySalesTrends ON tblCustomerGroupsCalendar.CustomerGroupCalendarId = tblWeekDailySalesTrends.CustomerGroupCalendarId " & _
            " WHERE tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.CustomerGroupCalendarId = " & CustomerGroupCalendarId.ToString & ""
        If CustomerId <> -1 Then
            SQLString &= " AND tblWeekDailySalesTrends.CustomerId = " & CustomerId.ToString
        Else
            SQLString &= " AND tblWeekDailySalesTrends.CustomerId IS NULL"
        End If

        Return Me.GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' Adds a category item filter to the single-week read; -1 for either id requires that column
    ''' to be null. A specific id excludes the week when it has no matching trend row, and no
    ''' fallback follows, so an empty table is a normal result.
    ''' </summary>
    Public Function GetSelectedWeekDailySalesTrend(ByVal CustomerId As Integer, ByVal CustomerGroupId As Integer, _
                                                   ByVal CustomerGroupCalendarId As Integer, ByVal CustomerGroupProductCategoryItemId As Integer) As DataTable
        Dim SQLString, QualifierCustGroupProdCatString, QualifierCustomerString As String
        SQLString = " SELECT tblCustomerGroupsCalendar.CustomerGroupCalendarId, tblCustomerGroupsCalendar.CustomerGroupId, tblCustomerGroupsCalendar.Year, " & _
            " tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.Period, dbo.tblCustomerGroupsCalendar.DateTo, " & _
            " tblCustomerGroupsCalendar.PeriodId, tblWeekDailySalesTrends.TrendCustomerGroupCalendarId, " & _
            " tblWeekDailySalesTrends.OverrideWeek, tblWeekDailySalesTrends.Mon, tblWeekDailySalesTrends.Tue,  " & _
            " tblWeekDailySalesTrends.Wed, dbo.tblWeekDailySalesTrends.Thu, dbo.tblWeekDailySalesTrends.Fri, dbo.tblWeekDailySalesTrends.Sat, tblWeekDailySalesTrends.Sun, " & _
            " tblWeekDailySalesTrends.WeekDailySaleTrendId, tblWeekDailySalesTrends.CustomerId " & _
            " FROM tblCustomerGroupsCalendar " & _
            " LEFT OUTER JOIN " & _
            " tblWeekDailySalesTrends ON tblCustomerGroupsCalendar.CustomerGroupCalendarId = tblWeekDailySalesTrends.CustomerGroupCalendarId " & _
            " WHERE tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.CustomerGroupCalendarId = " & CustomerGroupCalendarId.ToString & ""

        '-- qualifiers
        If CustomerId <> -1 Then
            QualifierCustomerString = " AND tblWeekDailySalesTrends.CustomerId = " & CustomerId.ToString
        Else
            QualifierCustomerString = " AND tblWeekDailySalesTrends.CustomerId IS NULL"
        End If
        If CustomerGroupProductCategoryItemId <> -1 Then
            QualifierCustGroupProdCatString = " AND tblWeekDailySalesTrends.CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString
        Else
            QualifierCustGroupProdCatString = " AND tblWeekDailySalesTrends.CustomerGroupProductCategoryItemId IS NULL"
        End If
        SQLString = SQLString & QualifierCustomerString & QualifierCustGroupProdCatString


        Return Me.GetDataTable(SQLString)
    End Function

End Class
