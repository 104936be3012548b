' Builds SQL Server queries for the weekly sale orders that come from a customer group's
' forecasts, and returns the results as DataTables. The period listings join weekly projections to
' the group calendar and to any linked orders. They then run one extra query per row to flag
' whether every projected store has a consensus. GetForecastAndSoldSlots chains temporary tables
' in a single batch to set each slot's goal beside last year's sales for the same period. The
' remaining methods look up or insert weekly sale order rows and query store daily sales and
' per-store goals, passing id strings through ToNumericLiteral or ToNumericList before they enter
' the SQL text.
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports System.Security.AccessControl
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess


Partial Public Class DataManagerVendorManagement
    Inherits DataManagerCommon

    ''' <summary>
    ''' Lists each calendar period from PeriodIdFrom to PeriodIdTo inclusive that has projections
    ''' for the group. Each row carries the number of distinct weeks the period was forecast in
    ''' (Executions), the latest such week, and the order linked through
    ''' tblForecastWeeklySaleOrders, if any. The left joins keep periods without an order, with
    ''' DBNull order columns. A period linked to several orders gives one row per order. Both bounds
    ''' go through ToNumericLiteral, so a non-numeric bound throws FormatException before any query
    ''' runs.
    ''' </summary>
    Public Function GetForecastsAndWeeklySaleOrders(PeriodIdFrom As String, PeriodIdTo As String, CustomerGroupId As Integer) As DataTable
        Dim Sql As String
        Dim Dt As DataTable
        ' Consensus starts as 0 on every row, and only the loop below raises it to 1.
        Sql = " SELECT tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.DateTo, tblCustomerGroupStoreWeeklySalesProjections.Period, " &
                " tblCustomerGroupStoreWeeklySalesProjections.PeriodWeek, tblCustomerGroupStoreWeeklySalesProjections.PeriodId, " &
                " COUNT(DISTINCT tblCustomerGroupStoreWeeklySalesProjections.WeekForecasted) AS Executions, MAX(tblCustomerGroupStoreWeeklySalesProjections.WeekForeCasted) AS LastWeekForeCasted, 0 AS Consensus," &
                " tblForecastWeeklySaleOrders.OrderId, tblOrders.DueDate, tblOrders.CreatedBy as OrderCreatedBy, tblOrders.DateCreated AS OrderDateCreated, " &
                " OrderCustomer.Name AS OrderCustomer " &
                " FROM tblCustomerGroupStoreWeeklySalesProjections INNER JOIN " &
                " tblCustomerGroupsCalendar ON tblCustomerGroupsCalendar.PeriodId = tblCustomerGroupStoreWeeklySalesProjections.PeriodId AND  " &
                " tblCustomerGroupsCalendar.CustomerGroupId = tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId LEFT OUTER JOIN " &
                " tblForecastWeeklySaleOrders ON  " &
                " tblCustomerGroupsCalendar.PeriodId = tblForecastWeeklySaleOrders.CustomerGroupCalendarPeriodId LEFT OUTER JOIN " &
                " tblOrders ON tblOrders.OrderId = tblForecastWeeklySaleOrders.OrderId LEFT OUTER JOIN tblCustomers AS OrderCustomer ON " &
                " tblOrders.CustomerId = OrderCustomer.CustomerId " &
                " WHERE (tblCustomerGroupsCalendar.PeriodId >=" & ToNumericLiteral(PeriodIdFrom) & " AND tblCustomerGroupsCalendar.PeriodId <= " & ToNumericLiteral(PeriodIdTo) & ")" &
                " AND tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.tostring() &
                " GROUP BY tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.DateTo, tblCustomerGroupStoreWeeklySalesProjections.Period,  " &
                " tblCustomerGroupStoreWeeklySalesProjections.PeriodWeek, tblCustomerGroupStoreWeeklySalesProjections.PeriodId,  " &
                " tblForecastWeeklySaleOrders.OrderId, tblOrders.DueDate, tblOrders.CreatedBy, tblOrders.DateCreated, OrderCustomer.Name "

        Dt = GetDataTable(Sql)
        'Evaluar si si han consensos para todas las tiendas en el mismo periodo y en la semana en que mas se ha pronosticado
        For Each dr As DataRow In dt.Rows
            ' Finds the stores that have a projection for this period in its last forecasted week
            ' but no consensus row for the same period and store. For example, if stores 10, 11
            ' and 12 were projected in week LastWeekForeCasted and only 10 and 11 have consensus
            ' rows, store 12 is returned and the flag stays 0.
            sql = " SELECT DISTINCT tblCustomerGroupStoreWeeklySalesProjections.StoreId " &
                    " FROM tblCustomerGroupStoreWeeklySalesProjections LEFT OUTER JOIN tblCustomerGroupStoreWeeklySalesConsensus ON " &
                    " tblCustomerGroupStoreWeeklySalesProjections.PeriodId = tblCustomerGroupStoreWeeklySalesConsensus.PeriodId AND " &
                    " tblCustomerGroupStoreWeeklySalesProjections.StoreId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId " &
                    " WHERE tblCustomerGroupStoreWeeklySalesProjections.PeriodId = " & dr.Item("PeriodId").ToString() &
                    " AND tblCustomerGroupStoreWeeklySalesProjections.WeekForeCasted = " & dr.Item("LastWeekForeCasted").ToString() &
                    " AND tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.ToString() &
                    " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IS NULL "
            'load the DataTable
            If GetDataTable(sql).Rows.Count = 0 Then
                ' No uncovered store was found, so every store projected in that week has a
                ' consensus for the period.
                dr.Item("Consensus") = 1
            End If
            ' AcceptChanges keeps the row Unchanged, so the computed flag does not show up as a
            ' pending edit to code that later checks RowState or updates from this table.
            dr.AcceptChanges()
        Next

        Return Dt
    End Function

    ''' <summary>
    ''' Gives the same listing for an explicit set of period ids. It also returns
    ''' ForecastWeeklySaleOrderId, which is part of the grouping, so each linked weekly sale order
    ''' record gets its own row. The list must hold at least one id: with none, PeriodIdValues stays
    ''' Nothing and the Remove call throws.
    ''' </summary>
    Public Function GetForecastsAndWeeklySaleOrders(PeriodIds As List(Of String), CustomerGroupId As Integer) As DataTable
        Dim Sql As String
        Dim Dt As DataTable
        Dim PeriodIdValues As String = Nothing
        For Each PeriodId As String In PeriodIds
            ' Each id is normalized by ToNumericLiteral and followed by a comma. For example,
            ' {"202401", " 202402"} builds "202401,202402,", and the next step strips the trailing
            ' comma.
            PeriodIdValues &= ToNumericLiteral(PeriodId) & ","
        Next
        PeriodIdValues = PeriodIdValues.Remove(PeriodIdValues.Length - 1, 1)
        Sql = " SELECT tblForecastWeeklySaleOrders.ForecastWeeklySaleOrderId, tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.DateTo, tblCustomerGroupStoreWeeklySalesProjections.Period, " &
               " tblCustomerGroupStoreWeeklySalesProjections.PeriodWeek, tblCustomerGroupStoreWeeklySalesProjections.PeriodId, " &
               " COUNT(DISTINCT tblCustomerGroupStoreWeeklySalesProjections.WeekForecasted) AS Executions, MAX(tblCustomerGroupStoreWeeklySalesProjections.WeekForeCasted) AS LastWeekForeCasted, 0 AS Consensus," &
               " tblForecastWeeklySaleOrders.OrderId, tblOrders.DueDate, tblOrders.CreatedBy as OrderCreatedBy, tblOrders.DateCreated AS OrderDateCreated, " &
               " OrderCustomer.Name AS OrderCustomer " &
               " FROM tblCustomerGroupStoreWeeklySalesProjections INNER JOIN " &
               " tblCustomerGroupsCalendar ON tblCustomerGroupsCalendar.PeriodId = tblCustomerGroupStoreWeeklySalesProjections.PeriodId AND  " &
               " tblCustomerGroupsCalendar.CustomerGroupId = tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId LEFT OUTER JOIN " &
               " tblForecastWeeklySaleOrders ON  " &
               " tblCustomerGroupsCalendar.PeriodId = tblForecastWeeklySaleOrders.CustomerGroupCalendarPeriodId LEFT OUTER JOIN " &
               " tblOrders ON tblOrders.OrderId = tblForecastWeeklySaleOrders.OrderId LEFT OUTER JOIN tblCustomers AS OrderCustomer ON " &
               " tblOrders.CustomerId = OrderCustomer.CustomerId " &
               " WHERE tblCustomerGroupsCalendar.PeriodId IN(" & PeriodIdValues & ") " &
               " AND tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.tostring() &
               " GROUP BY tblForecastWeeklySaleOrders.ForecastWeeklySaleOrderId, tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.DateTo, tblCustomerGroupStoreWeeklySalesProjections.Period,  " &
                " tblCustomerGroupStoreWeeklySalesProjections.PeriodWeek, tblCustomerGroupStoreWeeklySalesProjections.PeriodId,  " &
                " tblForecastWeeklySaleOrders.OrderId, tblOrders.DueDate, tblOrders.CreatedBy, tblOrders.DateCreated, OrderCustomer.Name "

        Dt = GetDataTable(Sql)
        'Evaluar si si han consensos para todas las tiendas en el mismo periodo y en la semana en que mas se ha pronosticado
        For Each dr As DataRow In dt.Rows
            ' Runs the same coverage check as the range overload: the period counts as having a
            ' consensus only when no store projected in its last forecasted week lacks a consensus
            ' row.
            sql = " SELECT DISTINCT tblCustomerGroupStoreWeeklySalesProjections.StoreId " &
                    " FROM tblCustomerGroupStoreWeeklySalesProjections LEFT OUTER JOIN tblCustomerGroupStoreWeeklySalesConsensus ON " &
                    " tblCustomerGroupStoreWeeklySalesProjections.PeriodId = tblCustomerGroupStoreWeeklySalesConsensus.PeriodId AND " &
                    " tblCustomerGroupStoreWeeklySalesProjections.StoreId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId " &
                    " WHERE tblCustomerGroupStoreWeeklySalesProjections.PeriodId = " & dr.Item("PeriodId").ToString() &
                    " AND tblCustomerGroupStoreWeeklySalesProjections.WeekForeCasted = " & dr.Item("LastWeekForeCasted").ToString() &
                    " AND tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.ToString() &
                    " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IS NULL "
            'load the DataTable
            If GetDataTable(sql).Rows.Count = 0 Then
                dr.Item("Consensus") = 1
            End If
            dr.AcceptChanges()
        Next

        Return Dt
    End Function



    ''' <summary>
    ''' Sends one batch that builds temporary tables step by step and ends with a single SELECT. The
    ''' returned table pairs each slot's goal units for the period with the sales of the same period
    ''' one year earlier, plus the recipe, combo flag and pack resolved for each sold UPC. All
    ''' statements run in one GetDataTable call, which keeps the # tables in one session for the
    ''' whole chain.
    ''' </summary>
    Public Function GetForecastAndSoldSlots(CustomerGroupId As Integer, PeriodId As String, PeriodHasConsensus As Boolean, Optional WeekForecasted As Integer = -1) As DataTable
        Dim Sql As String
        Dim Dm As New JalriNo.DataAccess.Datasets.DataManagerCustomers(Me.ConnectionString)
        ' The calendar row for the period supplies DateFrom and DateTo for the order-line window
        ' below. PeriodId must convert with CInt.
        Dim dr As DataRow = Dm.GetCustomerGroupsCalendarByPeriodId(CustomerGroupId, CInt(PeriodId))

        ' #Consensus holds consensus units per slot and product for the period, keeping only
        ' positive totals.
        Sql = " SELECT  PeriodId, BuyerItemCode AS Slot, ProductId, SUM(Units) AS Units " &
                " INTO #Consensus " &
                " FROM tblCustomerGroupStoreWeeklySalesConsensus " &
                " WHERE (PeriodId = " & PeriodId.ToString & ")" &
                " AND (CustomerGroupId = " & CustomerGroupId.ToString & ") " &
                " GROUP BY PeriodId, BuyerItemCode, ProductId " &
                " HAVING (SUM(Units) > 0) " &
                " ORDER BY PeriodId, Slot "

        ' #Forecast holds regression units per slot and product from the projections made in week
        ' WeekForecasted. With the default -1, the filter matches only rows stored with that week
        ' value.
        Sql &= " SELECT PeriodId, BuyerItemCode AS Slot, ProductId, SUM(UnitsRegression) AS Units " &
                " INTO #Forecast " &
                " FROM tblCustomerGroupStoreWeeklySalesProjections " &
                " WHERE (PeriodId = " & PeriodId.ToString & ")" &
                " AND (WeekForecasted = " & WeekForecasted.ToString & ")" &
                " AND (CustomerGroupId = " & CustomerGroupId.ToString & ") " &
                " GROUP BY PeriodId, BuyerItemCode, ProductId " &
                " HAVING (SUM(UnitsRegression) > 0) " &
                " ORDER BY PeriodId, Slot "

        ' #Goals merges both sets on period and right-trimmed slot, and where both exist the
        ' consensus units win through ISNULL. For example, slot A with a consensus of 120 and a
        ' forecast of 100 gives 120, while slot B with only a forecast of 80 gives 80.
        Sql &= " SELECT ISNULL(#Consensus.PeriodId,#Forecast.PeriodId) AS PeriodId, " &
                " ISNULL(#Consensus.ProductId,#Forecast.ProductId) AS ProductId, " &
                " ISNULL(#Consensus.Slot,#Forecast.Slot) AS Slot, " &
                " SUM(ISNULL(#Consensus.Units,#Forecast.Units)) AS Units " &
                " INTO #Goals " &
                " FROM #Forecast FULL OUTER JOIN #Consensus " &
                " ON #Forecast.PeriodId = #Consensus.PeriodId AND " &
                " RTRIM(#Forecast.Slot) = RTRIM(#Consensus.Slot) " &
                " GROUP BY " &
                " ISNULL(#Consensus.PeriodId,#Forecast.PeriodId), ISNULL(#Consensus.ProductId,#Forecast.ProductId), " &
                "ISNULL(#Consensus.Slot,#Forecast.Slot) " &
                " ORDER BY PeriodId, Slot, ProductId "

        ' #UPCSales holds last year's sales for the same period, one row per trimmed slot, product
        ' and UPC, skipping blank and 'NO UPC' codes. The prior period id is built by subtracting
        ' one from the first four characters and keeping the rest, so "202405" becomes "202305".
        ' PeriodId needs at least four leading digits, or Integer.Parse and Substring throw.
        Sql &= " SELECT tblCustomerGroupsCalendar.PeriodId, RTRIM(tblVendorManagementUPCStoreDailySales.BuyerItemCode) AS Slot, " &
                " tblVendorManagementUPCStoreDailySales.ProductId, " &
                " SUM(tblVendorManagementUPCStoreDailySales.QuantitySold) AS Units, tblVendorManagementUPCStoreDailySales.UPCCode, tblCustomerGroupsCalendar.DateFrom, tblCustomerGroupsCalendar.DateTo " &
                " INTO #UPCSales " &
                " FROM tblVendorManagementUPCStoreDailySales INNER JOIN " &
                " tblCustomerGroupsCalendar ON tblVendorManagementUPCStoreDailySales.DateSold >= tblCustomerGroupsCalendar.DateFrom AND " &
                " tblVendorManagementUPCStoreDailySales.DateSold <= tblCustomerGroupsCalendar.DateTo " &
                " WHERE (tblVendorManagementUPCStoreDailySales.DateSold >= tblCustomerGroupsCalendar.DateFrom AND " &
                "tblVendorManagementUPCStoreDailySales.DateSold  <= tblCustomerGroupsCalendar.DateTo) AND " &
                " (tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString & ") AND " &
                "(tblVendorManagementUPCStoreDailySales.CustomerGroupId = " & CustomerGroupId.ToString & ") AND " &
                "(tblCustomerGroupsCalendar.PeriodId = " & (Integer.Parse(PeriodId.Substring(0, 4)) - 1).ToString() & PeriodId.Substring(4, PeriodId.Length - 4) & ") " &
                " AND RTRIM(tblVendorManagementUPCStoreDailySales.UPCCode) <> '' AND RTRIM(tblVendorManagementUPCStoreDailySales.UPCCode) <> 'NO UPC' AND RTRIM(tblVendorManagementUPCStoreDailySales.UPCCode) IS NOT NULL " &
                " GROUP BY tblCustomerGroupsCalendar.PeriodId, RTRIM(tblVendorManagementUPCStoreDailySales.BuyerItemCode), " &
                " tblVendorManagementUPCStoreDailySales.ProductId, tblVendorManagementUPCStoreDailySales.UPCCode, tblCustomerGroupsCalendar.DateFrom, " &
                " tblCustomerGroupsCalendar.DateTo " &
                " ORDER BY tblCustomerGroupsCalendar.PeriodId, Slot "

        ' #SaleOrderLines holds every order line of the group's customers due within the current
        ' period, from 00:00 on DateFrom to 23:59 on DateTo. The dates are written as yyyyMMdd, a
        ' form SQL Server reads the same under any language setting.
        Sql &= " SELECT LineId, RecipeId, IsCombo, Pack, UPC, UPCBox " &
                " INTO #SaleOrderLines " &
                " FROM tblOrderLines INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblOrders.CustomerId " &
                " WHERE tblOrders.DueDate >='" & CDate(dr.Item("DateFrom")).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND tblOrders.DueDate<='" & CDate(dr.Item("DateTo")).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'" &
                " AND tblCustomers.CustomerGroupId = " & CustomerGroupId.tostring()

        ' For each UPC sale, #Sales takes RecipeId, IsCombo and Pack from the matching order line
        ' with the highest LineId, matching the UPC against either the unit UPC or the box UPC.
        ' The three subqueries share the same filter and order. A UPC with no matching line leaves
        ' all three NULL for the steps below.
        Sql &= " SELECT PeriodId, Slot, UPCCode, ProductId, " &
                " RecipeId = (SELECT TOP 1 RecipeId FROM #SaleOrderLines  " &
                " WHERE (RTRIM(#SaleOrderLines.UPC) = RTRIM(#UPCSales.UPCCode) OR RTRIM(#SaleOrderLines.UPCBox) = RTRIM(#UPCSales.UPCCode)) " &
                " ORDER BY #SaleOrderLines.LineId DESC), " &
                " IsCombo = (SELECT TOP 1 IsCombo FROM #SaleOrderLines " &
                " WHERE (RTRIM(#SaleOrderLines.UPC) = RTRIM(#UPCSales.UPCCode) OR RTRIM(#SaleOrderLines.UPCBox) = RTRIM(#UPCSales.UPCCode)) " &
                " ORDER BY #SaleOrderLines.LineId DESC),Units, " &
                " Pack = (SELECT TOP 1 Pack FROM #SaleOrderLines  " &
                " WHERE (RTRIM(#SaleOrderLines.UPC) = RTRIM(#UPCSales.UPCCode) OR RTRIM(#SaleOrderLines.UPCBox) = RTRIM(#UPCSales.UPCCode)) " &
                " ORDER BY #SaleOrderLines.LineId DESC) " &
                " INTO #Sales " &
                " FROM #UPCSales "

        ' Rows still lacking a recipe look up tblCustomerRecipeIdentifiers by slot and UPC for
        ' this group and take the newest identifier. Pack is not set here, so rows resolved this
        ' way keep Pack NULL and get it in the pack step two statements later.
        Sql &= " UPDATE #Sales SET " &
                " RecipeId = (SELECT TOP 1 RecipeId FROM tblCustomerRecipeIdentifiers WHERE Slot = #Sales.Slot AND RTRIM(UPC) = RTRIM(#Sales.UPCCode) " &
                " AND CustomerGroupId = " & CustomerGroupId.ToString & " ORDER BY CustomerRecipeIdentifierId DESC), " &
                " IsCombo = (SELECT TOP 1 IsCombo FROM tblCustomerRecipeIdentifiers WHERE Slot = #Sales.Slot AND RTRIM(UPC) = RTRIM(#Sales.UPCCode) " &
                " AND CustomerGroupId = " & CustomerGroupId.ToString & " ORDER BY CustomerRecipeIdentifierId DESC) " &
                " WHERE RecipeId IS NULL "

        ' Rows that neither source resolved get fixed values, including Pack 1, so the pack step
        ' below leaves them alone.
        Sql &= " UPDATE #Sales SET " &
                " RecipeId = 0, IsCombo = 0, Pack = 1, ProductId = 4" &
                " WHERE RecipeId IS NULL "

        ' Fills the remaining packs from the recipe's Pack or, for combos, from the combo's
        ' BunchesPerBox, using RecipeId as the combo id. Because this runs after the defaults, it
        ' only reaches rows resolved from tblCustomerRecipeIdentifiers or order lines whose Pack
        ' was NULL.
        Sql &= " UPDATE #Sales SET " &
                " Pack = (CASE WHEN IsCombo = 0 THEN (SELECT Pack FROM tblRecipes WHERE tblRecipes.RecipeId = #Sales.RecipeId) ELSE " &
                " (SELECT BunchesPerBox FROM tblCombos WHERE tblCombos.ComboId = #Sales.RecipeId) END) " &
                " WHERE Pack IS NULL "

        ' This is the batch's only result set, since the SELECT INTO and UPDATE statements return
        ' none. The full outer join on slot keeps slots with goals but no sales and slots with
        ' sales but no goals, with the missing side NULL. Slot falls back to the sales slot when
        ' there is no goal.
        Sql &= " SELECT #Goals.PeriodId AS ForecastPeriodId, #Goals.Slot AS ForecastSlot, #Goals.Units AS ForecastUnits, " &
                " #Sales.PeriodId AS SalesPeriodId, #Sales.Slot AS SalesSlot, #Sales.RecipeId, #Sales.IsCombo, " &
                " #Sales.Pack AS Pack, #Sales.Units AS SalesUnits, ISNULL(#Goals.Slot, #Sales.Slot) AS Slot, [#Sales].ProductId, #Sales.UPCCode " &
                " FROM #Goals FULL OUTER JOIN #Sales ON #Goals.Slot = #Sales.Slot "

        ' Dropping the temporary tables at the end lets a later batch on the same session create
        ' them again without a name clash.
        Sql &= " DROP TABLE #Consensus "
        Sql &= " DROP TABLE #Forecast "
        Sql &= " DROP TABLE #Goals "
        Sql &= " DROP TABLE #UPCSales "
        Sql &= " DROP TABLE #Sales "
        Sql &= " DROP TABLE #SaleOrderLines "

        Return GetDataTable(Sql, 3600)
    End Function

    ''' <summary>
    ''' Units per slot for a calendar period, on the caller's command: the consensus units when the period has a consensus,
    ''' otherwise the regression units forecast in week WeekForecasted.
    ''' </summary>
    Public Function GetForecastUnits(CustomerGroupId As Integer, PeriodId As Integer, PeriodHasConsensus As Boolean, Command As SqlClient.SqlCommand, Optional WeekForecasted As Integer = -1) As DataTable
        Dim dt As New DataTable
        ' The consensus query ignores WeekForecasted, while the projection query filters on it.
        ' With the default -1, the projection query matches only rows stored with week -1.
        If PeriodHasConsensus Then
            Command.CommandText = "SELECT BuyerItemCode AS Slot, SUM(Units) AS Units FROM tblCustomerGroupStoreWeeklySalesConsensus" &
                " WHERE PeriodId = @PeriodId AND CustomerGroupId = @CustomerGroupId GROUP BY BuyerItemCode"
        Else
            Command.CommandText = "SELECT BuyerItemCode AS Slot, SUM(UnitsRegression) AS Units FROM tblCustomerGroupStoreWeeklySalesProjections" &
                " WHERE PeriodId = @PeriodId AND CustomerGroupId = @CustomerGroupId AND WeekForecasted = @WeekForecasted GROUP BY BuyerItemCode"
        End If
        ' Parameters are cleared before binding and again after reading, so a command the caller
        ' reuses never carries these three into its next statement. @WeekForecasted is bound on
        ' both paths, though the consensus text does not refer to it.
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@PeriodId", PeriodId)
        Command.Parameters.AddWithValue("@CustomerGroupId", CustomerGroupId)
        Command.Parameters.AddWithValue("@WeekForecasted", WeekForecasted)
        ' The command runs on whatever connection and transaction the caller has set, and this
        ' method neither opens nor closes them. The reader is disposed right after Load, so the
        ' connection is free for the caller's next command.
        Using reader As SqlClient.SqlDataReader = Command.ExecuteReader()
            dt.Load(reader)
        End Using
        Command.Parameters.Clear()
        Return dt
    End Function

    ''' <summary>
    ''' Returns every weekly sale order record for the group at one calendar year, period and week,
    ''' or an empty table when none exists.
    ''' </summary>
    Public Function GetForecastWeeklySaleOrder(CustomerGroupId As Integer, Year As Integer, Period As Integer,
                                               PeriodWeek As Integer) As DataTable
        Dim Sql As String
        sql = " SELECT * " &
                " FROM tblForecastWeeklySaleOrders " &
                " WHERE CustomerGroupId = " & CustomerGroupId.tostring() & " AND CustomerGroupCalendarYear = " & Year.tostring() &
                " AND CustomerGroupCalendarPeriod = " & Period.tostring() & " AND CustomerGroupCalendarPeriodWeek = " & PeriodWeek.tostring()
        Return GetDataTable(Sql)
    End Function


    ''' <summary>
    ''' Walks from a store order to its order, then to the daily sale order that refers to that
    ''' order, and on to that daily record's weekly sale order. The nested join pairs weekly and
    ''' daily records first, then attaches the pair to the order by the daily record's OrderId.
    ''' Returns the first row found, or Nothing when there is no such chain. With several matches,
    ''' the row is whichever one the server returns first.
    ''' </summary>
    Public Function GetStoreOrderParentForecastWeeklySaleOrder(StoreOrderId As Integer) As DataRow
        Dim Sql As String
        Dim Dt As DataTable
        Sql = " SELECT tblForecastWeeklySaleOrders.* " &
                " FROM tblStoreOrders INNER JOIN " &
                " tblOrders ON tblStoreOrders.OrderId = tblOrders.OrderId INNER JOIN " &
                " tblForecastWeeklySaleOrders INNER JOIN " &
                " tblForecastDailySaleOrders ON " &
                " tblForecastWeeklySaleOrders.ForecastWeeklySaleOrderId = tblForecastDailySaleOrders.ForecastWeeklySaleOrderId ON  " &
                " tblOrders.OrderId = tblForecastDailySaleOrders.OrderId " &
                " WHERE tblStoreOrders.StoreOrderId = " & StoreOrderId.ToString()
        Dt = GetDataTable(Sql)
        If Dt.Rows.Count > 0 Then
            Return Dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts one tblForecastWeeklySaleOrders row on a connection that this method opens and owns.
    ''' LastWeekForecasted is stored as FromSequenceNumber through FormatSQLString.
    ''' </summary>
    Public Sub SaveForecastWeeklySaleOrder(OrderId As Integer, CustomerGroupId As Integer, Year As Integer, PeriodHasConsensus As Boolean, LastWeekForecasted As Integer, Period As Integer, PeriodWeek As Integer)
        Dim Cn As New SqlConnection(ConnectionString)
        Dim Cm As New SqlCommand
        Cn.Open()
        Cm.Connection = Cn
        Cm.CommandType = CommandType.Text
        Try
            Cm.CommandText = " INSERT INTO tblForecastWeeklySaleOrders (OrderId, CustomerGroupId, CustomerGroupCalendarYear, " &
                    " CustomerGroupCalendarPeriod, CustomerGroupCalendarPeriodWeek, FromSequenceNumber, IsFromConsensus) VALUES (" & OrderId.ToString & "," &
                    CustomerGroupId.ToString & "," & Year.ToString() & "," & Period.ToString() & "," & PeriodWeek.ToString() & "," & FormatSQLString(LastWeekForecasted) & "," & Math.Abs(CInt(PeriodHasConsensus)).ToString() & ")"
            Cm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ' The Finally block closes and disposes the connection and command whether or not the
            ' insert failed, and the Catch only rethrows.
            Cn.Close()
            Cm.Dispose()
            Cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sums store daily quantities sold per customer, district, weekday and slot for the group,
    ''' from DateFrom 00:00 to DateTo 23:59. Each id-list argument is either "-1", meaning no filter
    ''' on that column, or comma-separated ids. IIf evaluates both branches, so every list goes
    ''' through ToNumericList even when it is "-1", which parses as -1. An empty string throws
    ''' FormatException.
    ''' </summary>
    Public Function GetStoreDailySales(CustomerGroupId As Integer, DistrictIds As String, CustomerIds As String,
                                       ProductCategoryIds As String, ProductCategoryItemIds As String, DateFrom As DateTime,
                                       DateTo As DateTime) As DataTable
        Dim Sql As String
        ' The WHERE conditions on DateSold and the inner join on BuyerItemCode drop customers
        ' without matching sales, so every row has a sale. DATEPART(dw) numbers weekdays according
        ' to the session's DATEFIRST setting, so the same date can give a different DayOfweek
        ' under another setting.
        Sql = " SELECT tblCustomers.CustomerGroupId, tblCustomerGroups.Name AS CustomerGroup, tblDistricts.DistrictId, tblDistricts.Name AS District, " &
                " tblCustomers.CustomerId, tblCustomers.Name AS Customer, DATEPART(dw,tblVendorManagementGroupStoreDailySales.DateSold) AS DayOfweek, " &
                " tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId, tblVendorManagementGroupStoreDailySales.BuyerItemCode AS Slot, SUM(tblVendorManagementGroupStoreDailySales.QuantitySold) AS QuantitySold " &
                " FROM tblVendorManagementGroupStoreDailySales RIGHT OUTER JOIN " &
                " tblCustomers LEFT OUTER JOIN " &
                " tblCustomerGroups ON tblCustomers.CustomerGroupId = tblCustomerGroups.GroupId ON " &
                " tblVendorManagementGroupStoreDailySales.StoreId = tblCustomers.CustomerId LEFT OUTER JOIN " &
                " tblDistricts INNER JOIN " &
                " tblDistrictsAndStores ON tblDistricts.DistrictId = tblDistrictsAndStores.DistrictId ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN" &
                " tblCustomerGroupProductCategoryItems ON " &
                " tblVendorManagementGroupStoreDailySales.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
                " WHERE tblCustomers.CustomerGroupId = " & CustomerGroupId.ToString() &
                " AND tblVendorManagementGroupStoreDailySales.DateSold >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND " &
                " tblVendorManagementGroupStoreDailySales.DateSold <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' " &
                IIf(DistrictIds <> "-1", " AND tblDistricts.DistrictId IN(" & ToNumericList(DistrictIds) & ")", "") &
                IIf(CustomerIds <> "-1", " AND tblCustomers.CustomerId IN(" & ToNumericList(CustomerIds) & ")", "") &
                IIf(ProductCategoryIds <> "-1", " AND tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId IN(" & ToNumericList(ProductCategoryIds) & ")", "") &
                IIf(ProductCategoryItemIds <> "-1", " AND tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId IN(" & ToNumericList(ProductCategoryItemIds) & ")", "") &
                " GROUP BY tblCustomers.CustomerGroupId, tblCustomerGroups.Name, tblDistricts.DistrictId, tblDistricts.Name, tblCustomers.CustomerId, tblCustomers.Name, " &
                " DATEPART(dw, tblVendorManagementGroupStoreDailySales.DateSold), tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId, tblVendorManagementGroupStoreDailySales.BuyerItemCode "

        Return GetDataTable(Sql, 3600)
    End Function

    'VM GOALS

    Public Function GetGoals(CustomerGroupId As Integer, CustomerIds As List(Of Integer),
                             ProductCategoryIds As String,
                             ProductCategoryItemIds As String, PeriodId As Integer) As DataTable
        Dim Sql As String
        ' CustomerIds becomes a comma list, so {4, 9} gives "4,9". An empty list leaves an empty
        ' string, which skips the customer filter and includes every group customer with StatusId
        ' 1.
        Dim CustomerIdValues As String = ""
        For Each Customerid As Integer In CustomerIds
            CustomerIdValues &= Customerid.ToString() & ","
        Next
        If CustomerIdValues.Length > 0 Then
            CustomerIdValues = CustomerIdValues.Remove(CustomerIdValues.Length - 1, 1)
        End If
        ' The period's forecast info decides the source. When its Consensus flag is set, goals
        ' come from consensus units; otherwise they come from the regression units projected in
        ' the period's LastWeekForecasted week. Both queries return per-store, per-slot totals for
        ' this period, keep only positive sums, and take the same category and item filters, where
        ' "-1" means no filter.
        Dim dr As DataRow = GetPeriodLastForecastInfo(PeriodId, CustomerGroupId)
        If CBool(dr.Item("Consensus")) Then
            sql = " SELECT PeriodId, tblCustomerGroupStoreWeeklySalesConsensus.StoreId, tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode AS Slot, tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId, SUM(Units) AS Units " &
                    " FROM tblCustomerGroupStoreWeeklySalesConsensus INNER JOIN tblCustomers ON tblCustomerGroupStoreWeeklySalesConsensus.StoreId = tblCustomers.CustomerId " &
                    " INNER JOIN tblCustomerGroupProductCategoryItems ON tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
                    " WHERE PeriodId = " & PeriodId.ToString() & " AND tblCustomerGroupStoreWeeklySalesConsensus.CustomerGroupId = " & CustomerGroupId.tostring() & " AND tblCustomers.StatusId = 1 " &
                    IIf(CustomerIdValues <> "", " AND tblCustomers.CustomerId IN(" & CustomerIdValues & ") ", "") &
                    IIf(ProductCategoryIds <> "-1", "AND tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId IN(" & ToNumericList(ProductCategoryIds) & ")", "") &
                    IIf(ProductCategoryItemIds <> "-1", "AND tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId IN(" & ToNumericList(ProductCategoryItemIds) & ")", "") &
                    " GROUP BY PeriodId, tblCustomerGroupStoreWeeklySalesConsensus.StoreId, tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode, tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " &
                    " HAVING SUM(Units) > 0 " &
                    " ORDER BY PeriodId,tblCustomerGroupStoreWeeklySalesConsensus.BuyerItemCode  ASC "
        Else
            Sql = " SELECT PeriodId, tblCustomerGroupStoreWeeklySalesProjections.StoreId, tblCustomerGroupStoreWeeklySalesProjections.BuyerItemCode AS Slot, tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId, SUM(UnitsRegression) AS Units " &
                    " FROM tblCustomerGroupStoreWeeklySalesProjections INNER JOIN tblCustomers ON tblCustomerGroupStoreWeeklySalesProjections.StoreId = tblCustomers.CustomerId " &
                    " INNER JOIN tblCustomerGroupProductCategoryItems ON tblCustomerGroupStoreWeeklySalesProjections.BuyerItemCode = tblCustomerGroupProductCategoryItems.BuyerItemCode " &
                    " WHERE PeriodId = " & PeriodId.ToString() & " " &
                    " AND WeekForecasted = " & dr.Item("LastWeekForecasted").ToString() & " AND tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.tostring() & " AND tblCustomers.StatusId = 1 " &
                    IIf(CustomerIdValues <> "", " AND tblCustomers.CustomerId IN(" & CustomerIdValues & ") ", "") &
                    IIf(ProductCategoryIds <> "-1", "AND tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId IN(" & ToNumericList(ProductCategoryIds) & ")", "") &
                    IIf(ProductCategoryItemIds <> "-1", "AND tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId IN(" & ToNumericList(ProductCategoryItemIds) & ")", "") &
                    " GROUP BY PeriodId, tblCustomerGroupStoreWeeklySalesProjections.StoreId, tblCustomerGroupStoreWeeklySalesProjections.BuyerItemCode, tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " &
                    " HAVING SUM(UnitsRegression) > 0 " &
                    " ORDER BY PeriodId, tblCustomerGroupStoreWeeklySalesProjections.StoreId, tblCustomerGroupStoreWeeklySalesProjections.BuyerItemCode  ASC "
        End If

        Return GetDataTable(Sql, 3600)

    End Function

    ''' <summary>
    ''' Trims the text, parses it as a 64-bit whole number and prints it back in invariant form, so
    ''' only digits with an optional sign reach the SQL text. For example, " 042" becomes "42". Text
    ''' that is empty or non-numeric throws FormatException, and a number beyond the Long range
    ''' throws OverflowException.
    ''' </summary>
    Private Shared Function ToNumericLiteral(Value As String) As String
        Return Long.Parse(Value.Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Applies ToNumericLiteral to each comma-separated item and joins them again, so "3, 5,07"
    ''' gives "3,5,7". An empty item, such as one left by a trailing comma, throws, so the whole
    ''' list must be well formed.
    ''' </summary>
    Private Shared Function ToNumericList(Values As String) As String
        Dim Items As New List(Of String)
        For Each Value As String In Values.Split(","c)
            Items.Add(ToNumericLiteral(Value))
        Next
        Return String.Join(",", Items)
    End Function


End Class
