' Builds and stores weekly store sales figures, and the consensus forecasts based on them, for a
' customer group, using the group's own calendar of years, periods and period weeks.
' SaveVendorManagementGroupStoreWeeklySalesFromDailySales rolls daily sales for one store, slot
' and calendar week into the weekly table, inserting or updating one record at a time on the
' caller's command. GetStoreWeeklySalesConsensus reads the consensus view for a three-period
' window from GetPeriodsCondition, then merges in the matching last-year weeks. The projection
' getters read the newest projection row for a key, and SaveCustomerGroupStoreWeeklySalesConsensus
' writes edited consensus rows, their history and order updates inside one transaction.
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.GS1.Controller

Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.General.BusinessEntities


Imports JalriNo.General.DataAccess
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Tools
Imports JalriNo.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Rolls up the daily sales of one store and slot for the calendar week that contains DateSold.
    ''' Each weekly record is written with its own INSERT or UPDATE through the caller's Command, so
    ''' the work joins whatever connection and transaction that command carries.
    ''' </summary>
    Public Sub SaveVendorManagementGroupStoreWeeklySalesFromDailySales(ByVal CustomerGroupId As Integer, ByVal DateSold As Date, ByVal Slot As String, ByVal StoreNumber As String, ByRef Command As SqlClient.SqlCommand)
        Dim objDataManagerCustomers As New DataManagerCustomers(GetConnectionString)
        Dim strSQL, strColumns, strValues, strUpdate As String
        Dim objResult As Object
        ' These names are never written to the weekly table. PeriodId is a result column but is
        ' still skipped, so the PeriodId used in the lookup below is not written into inserted or
        ' updated rows by this code.
        Dim arrColumnsToExclude As String() = {"VendorManagementStoreWeeklySaleId", "DateCreated", "DateModified", "PeriodId"}


        ' The calendar row found for DateSold supplies the PeriodId that limits the daily sales
        ' query to that one calendar entry for this customer group.
        Dim drwCustomerGroupCalendar As DataRow = objDataManagerCustomers.GetCustomerGroupsCalendarWeekByDate(DateSold, CustomerGroupId)
        Dim strCustomerCalendarWHERE As String = " (tblCustomerGroupsCalendar.PeriodId = " & drwCustomerGroupCalendar("PeriodId").ToString() & ")"

        ' Getting the 1st sub-group at Daily Sales Table to verify if this combination (CustomerGroupId | StoreId | BuyerItemCode | DateSold) is unique to make the sums
        strSQL = " SELECT tblVendorManagementGroupStoreDailySales.CustomerGroupId, tblVendorManagementGroupStoreDailySales.StoreId, " & _
            " tblVendorManagementGroupStoreDailySales.ProductId, tblVendorManagementGroupStoreDailySales.CategoryId, " & _
            " (SELECT Code FROM tblCustomerGroupProductCategoryItems WHERE BuyerItemCode = tblVendorManagementGroupStoreDailySales.BuyerItemCode AND CustomerGroupId = tblVendorManagementGroupStoreDailySales.CustomerGroupId) AS CategoryCode, " & _
            " tblVendorManagementGroupStoreDailySales.StoreNumber, tblVendorManagementGroupStoreDailySales.BuyerItemCode, " & _
            " tblCustomerGroupsCalendar.Year AS YearSold, tblCustomerGroupsCalendar.YearWeek AS WeekSold, " & _
            " SUM(SUM(tblVendorManagementGroupStoreDailySales.QuantitySold)) OVER (PARTITION BY tblVendorManagementGroupStoreDailySales.StoreId, tblCustomerGroupsCalendar.PeriodId, tblVendorManagementGroupStoreDailySales.BuyerItemCode) AS QuantitySold, tblVendorManagementGroupStoreDailySales.Price, NULL AS RetailPrice, " & _
            " tblCustomerGroupsCalendar.Period, tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.PeriodId " & _
            " FROM tblVendorManagementGroupStoreDailySales INNER JOIN " & _
            " tblCustomerGroupsCalendar ON tblCustomerGroupsCalendar.DateFrom <= tblVendorManagementGroupStoreDailySales.DateSold AND " & _
            " tblCustomerGroupsCalendar.DateTo >= tblVendorManagementGroupStoreDailySales.DateSold " & _
            " WHERE " & strCustomerCalendarWHERE & _
            " AND tblVendorManagementGroupStoreDailySales.CustomerGroupId = " & CustomerGroupId.ToString() & _
            " AND tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString() & _
            " AND tblVendorManagementGroupStoreDailySales.BuyerItemCode = " & DataManagerCommon.FormatSQLString(Slot) & _
            " AND RTRIM(tblVendorManagementGroupStoreDailySales.StoreNumber) = " & DataManagerCommon.FormatSQLString(StoreNumber) & _
            " GROUP BY tblVendorManagementGroupStoreDailySales.CustomerGroupId, tblVendorManagementGroupStoreDailySales.StoreId, " & _
            " tblVendorManagementGroupStoreDailySales.ProductId, tblVendorManagementGroupStoreDailySales.CategoryId, " & _
            " tblVendorManagementGroupStoreDailySales.StoreNumber, tblVendorManagementGroupStoreDailySales.BuyerItemCode, " & _
            " tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.YearWeek, tblVendorManagementGroupStoreDailySales.Price, " & _
            " tblCustomerGroupsCalendar.Period, tblCustomerGroupsCalendar.PeriodWeek, tblCustomerGroupsCalendar.PeriodId "

        ' Each row is one week per store, product, category, slot and price, carrying the
        ' week's QuantitySold total for the store and slot. The weekly record is looked up by StoreId, PeriodId and BuyerItemCode only.
        ' Result rows that differ only by ProductId, CategoryId or Price therefore write to
        ' the same record one after another.
        Dim dtbPeriodVendorManagementDailySales As DataTable = GetDataTable(strSQL, Command)
        ' Example: if one store has slot rows at Price 1.99 with 3 units and at Price 2.49 with 5
        ' units in the same period, the windowed sum gives QuantitySold 8 on both rows. Both rows
        ' then write to the same weekly record, so the quantity stays 8 and the second row's Price
        ' is the one left stored.
        For Each rowDaily As DataRow In dtbPeriodVendorManagementDailySales.Rows
            Try
                '===>> Verifying if the record exists in the tblVendorManagementStoreWeeklySales table
                Command.CommandText = " SELECT VendorManagementStoreWeeklySaleId FROM tblVendorManagementStoreWeeklySales WHERE " & _
                " StoreId = " & rowDaily("StoreId").ToString() & " AND " & _
                " PeriodId = " & rowDaily("PeriodId").ToString() & " AND " & _
                " BuyerItemCode = " & DataManagerCommon.FormatSQLString(rowDaily("BuyerItemCode").ToString())

                ' ExecuteScalar returns Nothing when no weekly record matches, and that Nothing is
                ' what selects the INSERT branch.
                objResult = Command.ExecuteScalar()
                '===>> If the record doesn´t exist I'll execute an INSERT
                If objResult Is Nothing Then
                    strSQL = " INSERT INTO tblVendorManagementStoreWeeklySales( "
                    strColumns = ""
                    strValues = ""
                    For Each objColumn As DataColumn In dtbPeriodVendorManagementDailySales.Columns
                        ' The column list is taken from the query result, so any column added to
                        ' the SELECT above is also written to the weekly table, unless it is
                        ' listed in arrColumnsToExclude.
                        If Array.IndexOf(arrColumnsToExclude, objColumn.ColumnName) = -1 Then
                            strColumns &= objColumn.ColumnName & ","
                            strValues &= DataManagerCommon.FormatSQLString(rowDaily(objColumn)) & ","
                        End If
                    Next
                    ' Each column and value was added with a trailing comma, and the last comma is
                    ' removed before the lists are closed.
                    strSQL &= strColumns.Remove(strColumns.Length - 1, 1) & ")"
                    strSQL &= " VALUES ("
                    strSQL &= strValues.Remove(strValues.Length - 1, 1) & ")"

                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()
                Else
                    '===>> otherwise, if the record exists, I'll execute an UPDATE
                    strSQL = " UPDATE tblVendorManagementStoreWeeklySales SET "
                    strUpdate = ""
                    For Each objColumn As DataColumn In dtbPeriodVendorManagementDailySales.Columns
                        If Array.IndexOf(arrColumnsToExclude, objColumn.ColumnName) = -1 Then
                            strUpdate &= objColumn.ColumnName & " = " & DataManagerCommon.FormatSQLString(rowDaily(objColumn)) & ","
                        End If
                    Next
                    strSQL &= strUpdate
                    ' DateModified comes after the loop, so the trailing comma of the last SET
                    ' item is followed by a valid assignment and no trimming is needed.
                    strSQL &= " DateModified = GETDATE() "
                    ' objResult holds the id of the existing weekly record found by the lookup
                    ' above, so only that one row is updated.
                    strSQL &= " WHERE VendorManagementStoreWeeklySaleId = " & objResult.ToString()

                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()
                End If
            Catch objException As Exception
                Throw objException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the consensus rows for one store across the window built by GetPeriodsCondition.
    ''' Each row also carries its last-year figures in the *LY columns. Last-year weeks that have no
    ''' current-year row are added as new rows that hold only last-year data, current projections
    ''' and catalogue prices.
    ''' </summary>
    Public Function GetStoreWeeklySalesConsensus(ByVal CustomerGroupId As Integer, _
                                                 ByVal ProductIds As String, _
                                                 ByVal DistrictId As Integer, _
                                                 ByVal CustomerId As Integer, _
                                                 ByVal Year As Integer, _
                                                 ByVal Period As Integer, _
                                                 ByVal Slots As String) As DataTable

        Dim objDataManagerCustomers As New DataManagerCustomers(GetConnectionString)
        Dim intCustomerStoreCategory As Integer? = objDataManagerCustomers.GetCustomerStoreCategory(CustomerId)

        Dim strSlots As String = ""
        ' If the slot list contains the text -1 anywhere, the BuyerItemCode filter is left out and
        ' all slots are returned. Otherwise each entry is quoted separately for the IN list.
        If Slots.IndexOf("-1") >= 0 Then
            strSlots = "-1"
        Else
            For Each strSlot As String In Slots.Split(","c)
                strSlots &= DataManagerCommon.FormatSQLString(strSlot) & ","
            Next
            ' Removes the comma added after the last quoted slot.
            strSlots = strSlots.Remove(strSlots.Length - 1, 1)
        End If

        Dim lstProductIds As New List(Of String)
        ' Only entries that parse as integers go into the ProductId IN list. The filter is left
        ' out entirely when ProductIds contains -1.
        For Each strProductId As String In ProductIds.Split(","c)
            Dim intProductId As Integer
            If Integer.TryParse(strProductId, intProductId) Then
                lstProductIds.Add(intProductId.ToString())
            End If
        Next

        ' The <PeriodsCondition> placeholder lets the same filter text run twice: once with the
        ' current window and once with the last-year PeriodId list. The StoreId filter uses the
        ' CustomerId argument.
        Dim strSQL As String = " SELECT * FROM qryStoreWeeklySalesConsensus WHERE " & _
            " GroupId = " & CustomerGroupId.ToString() & " AND " & _
            " DistrictId = " & DistrictId.ToString() & " AND " & _
            IIf(strSlots <> "-1", " BuyerItemCode IN(" & strSlots & ") AND ", "") & _
            " StoreId = " & CustomerId.ToString() & " AND " & _
            IIf(ProductIds.IndexOf("-1") = -1, " ProductId IN(" & String.Join(",", lstProductIds) & ") AND ", "") & _
            " (<PeriodsCondition>) "


        ' Example: Period 1 of year Y gives Period 1 of Y, Period 13 of Y-1, and the last two
        ' PeriodWeeks of Period 12 of Y-1.
        Dim strPeriodsCondition As String = GetPeriodsCondition(Period, Year, CustomerGroupId)
        Dim dtbPeriodStoreWeeklySalesConsensus As DataTable = GetDataTable(strSQL.Replace("<PeriodsCondition>", strPeriodsCondition), 900)
        ' The calendar table names its year column Year while the view uses YearSold, so the same
        ' condition is renamed before it is used here. These calendar rows map each current
        ' PeriodId to its LastYearPeriodId.
        Dim dtbCustomerGroupsCalendar As DataTable = GetDataTable("SELECT * FROM tblCustomerGroupsCalendar WHERE (" & strPeriodsCondition.Replace("YearSold", "Year") & ") AND CustomerGroupId = " & CustomerGroupId.ToString())


        ' Getting the results for the "Last Year" Information
        Dim strLastYearWHERE As String = ""
        ' Collects the LastYearPeriodId of every calendar row in the window into an OR list. Rows
        ' with a null LastYearPeriodId add nothing.
        For Each drwCalendar As DataRow In dtbCustomerGroupsCalendar.Rows
            If Not drwCalendar("LastYearPeriodId") Is DBNull.Value Then
                If strLastYearWHERE <> "" Then
                    strLastYearWHERE &= " OR "
                End If
                strLastYearWHERE &= "PeriodId = " & drwCalendar("LastYearPeriodId").ToString()
            End If
        Next
        Dim dtbLYPeriodStoreWeeklySalesConsensus As DataTable
        ' When no calendar row has a last-year period, an empty table is used, so the merge loop
        ' below does nothing and only current-year rows are returned.
        If strLastYearWHERE <> "" Then
            dtbLYPeriodStoreWeeklySalesConsensus = GetDataTable(strSQL.Replace("<PeriodsCondition>", strLastYearWHERE), 900)
        Else
            dtbLYPeriodStoreWeeklySalesConsensus = New DataTable()
        End If
        ' The group's category items supply ItemPrice and CategoryPrice for last-year rows that
        ' have no current-year row.
        Dim dtCustomerGroupsProductCategoryItems = objDataManagerCustomers.GetCustomerGroupsProductCategoryItemsByGroupId(CustomerGroupId)

        ' In order to make the respective aggregating of the "Last Year" Data 
        ' and the "Current Year" Data, I'll execute a fixation 
        ' of the results for the "Last Year"
        FixLYStoreWeeklySalesConsensusDataTable(dtbLYPeriodStoreWeeklySalesConsensus)


        Dim strPeriodId As String
        Dim drwCustomerGroupSalesConsensus() As DataRow
        Dim drwProductCategoryItem() As DataRow
        Dim strWhere As String

        ' I'll match each record of the "Last Year" with the current year
        ' I'll match the information using the LastYearPeriodId column
        For Each drwLY As DataRow In dtbLYPeriodStoreWeeklySalesConsensus.Rows
            ' obtaining the current period Id for the "LY"
            strPeriodId = Convert.ToInt32(dtbCustomerGroupsCalendar.Select("LastYearPeriodId = " & drwLY("PeriodId").ToString()).FirstOrDefault()("PeriodId"))

            ' A last-year row matches a current row when GroupId, StoreId, ProductId,
            ' BuyerItemCode and DistrictId are equal and the PeriodId is the current period that
            ' maps back to the last-year period.
            strWhere = "GroupId = " & drwLY("GroupId").ToString() & " AND " & _
            " StoreId = " & drwLY("StoreId").ToString() & " AND " & _
            " ProductId = " & drwLY("ProductId").ToString() & " AND " & _
            " BuyerItemCode = '" & drwLY("BuyerItemCode").ToString() & "' AND " & _
            " PeriodId = " & strPeriodId & " AND " & _
            " DistrictId = " & drwLY("DistrictId").ToString()


            ' In the case the record doesn´t exists in the WK table
            drwCustomerGroupSalesConsensus = dtbPeriodStoreWeeklySalesConsensus.Select(strWhere)
            ' When nothing matches, the last-year row is relabelled as the current period and
            ' added to the result. Its current-year figures are already zero because
            ' FixLYStoreWeeklySalesConsensusDataTable moved them into the LY columns.
            If drwCustomerGroupSalesConsensus.Length = 0 Then
                ' In the case the record doesn´t exists with the current Year I'll create a new Row (with only the LY info)
                drwLY("PeriodId") = strPeriodId
                ' Reads the PeriodId as eight digits: year, then period, then period week. For
                ' example, 12340305 gives YearSold 1234, Period 03 and PeriodWeek 05.
                drwLY("Period") = strPeriodId.Substring(4, 2)
                drwLY("PeriodWeek") = strPeriodId.Substring(6, 2)
                drwLY("YearSold") = strPeriodId.Substring(0, 4)
                ' DateTo is taken from the current calendar row, so the new row shows the current
                ' week's end rather than last year's.
                drwLY("DateTo") = dtbCustomerGroupsCalendar.Select("PeriodId = " & strPeriodId).FirstOrDefault()("DateTo")

                Dim strGetProjectionSQL = "select * from tblCustomerGroupStoreWeeklySalesProjections where " & _
                " StoreId = " & drwLY("StoreId").ToString() & " AND " & _
                " ProductId = " & drwLY("ProductId").ToString() & " AND " & _
                " BuyerItemCode = " & DataManagerCommon.FormatSQLString(drwLY("BuyerItemCode").ToString()) & " AND " & _
                " PeriodId = " & strPeriodId
                Dim dtProjectionResult As DataTable = GetDataTable(strGetProjectionSQL)
                ' If a projection exists for this store, product, slot and current period, its
                ' regression and trend units replace the zeros. If none exists, they stay at zero.
                If (Not dtProjectionResult Is Nothing AndAlso dtProjectionResult.Rows.Count > 0) Then
                    drwLY("UnitsRegression") = dtProjectionResult.Rows(0)("UnitsRegression")
                    drwLY("Units04WeeksTrend") = dtProjectionResult.Rows(0)("Units04WeeksTrend")
                    drwLY("Units52WeeksTrend") = dtProjectionResult.Rows(0)("Units52WeeksTrend")
                End If


                ' Prices are set only when the slot is in the group's category items. Otherwise
                ' ItemPrice and CategoryPrice keep the values from the last-year row.
                drwProductCategoryItem = dtCustomerGroupsProductCategoryItems.Select("BuyerItemCode='" & drwLY("BuyerItemCode").ToString() & "'")
                If drwProductCategoryItem.Count > 0 Then
                    If intCustomerStoreCategory.HasValue Then
                        ' An AwaitingCooler store, or a customer with no store category, gets
                        ' Price and CategoryPrice. Any other category gets the NonDepot prices.
                        If intCustomerStoreCategory = CustomerStoreCategory.AwaitingCooler Then
                            drwLY("ItemPrice") = drwProductCategoryItem(0)("Price")
                            drwLY("CategoryPrice") = drwProductCategoryItem(0)("CategoryPrice")
                        Else
                            drwLY("ItemPrice") = drwProductCategoryItem(0)("NonDepotPrice")
                            drwLY("CategoryPrice") = drwProductCategoryItem(0)("CategoryNonDepotPrice")
                        End If
                    Else
                        drwLY("ItemPrice") = drwProductCategoryItem(0)("Price")
                        drwLY("CategoryPrice") = drwProductCategoryItem(0)("CategoryPrice")
                    End If
                End If

                ' ImportRow copies the row into the current-year table, because a DataRow cannot
                ' belong to two tables.
                dtbPeriodStoreWeeklySalesConsensus.ImportRow(drwLY)
            Else
                ' In the case the record already exists with the current Year I'll add or updated the LY info to the current year info

                drwCustomerGroupSalesConsensus(0)("QuantitySoldLY") = drwLY("QuantitySoldLY")
                drwCustomerGroupSalesConsensus(0)("UnitsRegressionLY") = drwLY("UnitsRegressionLY")
                drwCustomerGroupSalesConsensus(0)("Units04WeeksTrendLY") = drwLY("Units04WeeksTrendLY")
                drwCustomerGroupSalesConsensus(0)("Units52WeeksTrendLY") = drwLY("Units52WeeksTrendLY")
                ' The matched current row receives only the four LY columns and keeps its own
                ' current-year values. AcceptChanges then marks it unchanged, so these merged
                ' values do not show up as pending edits in the returned table.
                drwCustomerGroupSalesConsensus(0).AcceptChanges()
            End If

        Next


        ' The returned table holds current rows with LY data merged in, followed by imported
        ' last-year-only rows. The code does not re-sort them.
        Return dtbPeriodStoreWeeklySalesConsensus

    End Function

    ''' <summary>
    ''' Maps each given PeriodId of the group to its LastYearPeriodId. Any query failure returns an
    ''' empty table instead of throwing.
    ''' </summary>
    Public Function GetLastYearPeriodIds(ByVal CustomerGroupId As Integer, ByVal PeriodIds As List(Of Integer)) As DataTable
        Dim strPeriods As String = ""

        For Each intPeriodId As Integer In PeriodIds
            If strPeriods <> "" Then
                strPeriods &= ","
            End If
            strPeriods &= intPeriodId.ToString()
        Next

        Try
            ' An empty PeriodIds list produces "in()", which fails in the database, so the caller
            ' gets an empty table.
            Return GetDataTable("SELECT DISTINCT PeriodId, LastYearPeriodId FROM tblCustomerGroupsCalendar WHERE PeriodId in(" & strPeriods & ") AND CustomerGroupId = " & CustomerGroupId.ToString())
        Catch ex As Exception
            Return New DataTable()
        End Try

    End Function

    ''' <summary>
    ''' Same mapping as the list overload, but for every calendar row in one period of one year.
    ''' Failures also give an empty table.
    ''' </summary>
    Public Function GetLastYearPeriodIds(ByVal CustomerGroupId As Integer, ByVal Year As Integer, ByVal Period As Integer) As DataTable
        Try
            Return GetDataTable("SELECT DISTINCT PeriodId, LastYearPeriodId FROM tblCustomerGroupsCalendar WHERE Period = " & Period.ToString() & " AND Year = " & Year.ToString() & " AND CustomerGroupId = " & CustomerGroupId.ToString())
        Catch ex As Exception
            Return New DataTable()
        End Try


    End Function

    ''' <summary>
    ''' Returns the UnitsRegression value of the newest projection row for the period, store,
    ''' product and slot. YearForecasted is not used in the query.
    ''' </summary>
    Public Function GetStoreWeeklySalesProjection(ByVal PeriodId As Integer, _
                                                  ByVal StoreId As Integer, _
                                                  ByVal ProductId As Integer, _
                                                  ByVal BuyerItemCode As String, _
                                                  ByVal YearForecasted As Integer) As Integer
        Dim objConnection As New SqlClient.SqlConnection(GetConnectionString)
        Dim objCommand As New SqlClient.SqlCommand

        objConnection.Open()
        objCommand.Connection = objConnection
        ' Ordering by the identity column in descending order with TOP 1 selects the newest of
        ' several projections saved for the same key.
        objCommand.CommandText = " SELECT TOP 1 UnitsRegression FROM tblCustomerGroupStoreWeeklySalesProjections WHERE " & _
            " PeriodId = " & PeriodId.ToString() & " AND " & _
            " StoreId = " & StoreId.ToString() & " AND " & _
            " ProductId = " & ProductId.ToString() & " AND " & _
            " BuyerItemCode = " & DataManagerCommon.FormatSQLString(BuyerItemCode) & _
            " ORDER BY CustomerGroupStoreWeeklySalesProjectionId DESC"

        Try
            ' If no row is found, ExecuteScalar gives Nothing and CInt returns 0. A null value or
            ' any database error is caught and also returns 0, so callers cannot tell these cases
            ' apart. The connection is closed in every case.
            Return CInt(objCommand.ExecuteScalar())
        Catch objException As Exception
            Return 0
        Finally
            objConnection.Close()
            objCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like GetStoreWeeklySalesProjection but returns Units04WeeksTrend, with the same 0
    ''' result when no row is found or the query fails.
    ''' </summary>
    Public Function GetStoreWeeklySales04WeeksProjection(ByVal PeriodId As Integer, _
                                                         ByVal StoreId As Integer, _
                                                         ByVal ProductId As Integer, _
                                                         ByVal BuyerItemCode As String, _
                                                         ByVal YearForecasted As Integer) As Integer
        Dim objConnection As New SqlClient.SqlConnection(GetConnectionString)
        Dim objCommand As New SqlClient.SqlCommand

        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = " SELECT TOP 1 Units04WeeksTrend FROM tblCustomerGroupStoreWeeklySalesProjections WHERE " & _
            " PeriodId = " & PeriodId.ToString() & " AND " & _
            " StoreId = " & StoreId.ToString() & " AND " & _
            " ProductId = " & ProductId.ToString() & " AND " & _
            " BuyerItemCode = " & DataManagerCommon.FormatSQLString(BuyerItemCode) & _
            " ORDER BY CustomerGroupStoreWeeklySalesProjectionId DESC "

        Try
            Return CInt(objCommand.ExecuteScalar())
        Catch objException As Exception
            Return 0
        Finally
            objConnection.Close()
            objCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like GetStoreWeeklySalesProjection but returns Units52WeeksTrend, with the same 0
    ''' result when no row is found or the query fails.
    ''' </summary>
    Public Function GetStoreWeeklySales52WeeksProjection(ByVal PeriodId As Integer, _
                                                         ByVal StoreId As Integer, _
                                                         ByVal ProductId As Integer, _
                                                         ByVal BuyerItemCode As String, _
                                                         ByVal YearForecasted As Integer) As Integer
        Dim objConnection As New SqlClient.SqlConnection(GetConnectionString)
        Dim objCommand As New SqlClient.SqlCommand

        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = " SELECT TOP 1 Units52WeeksTrend FROM tblCustomerGroupStoreWeeklySalesProjections WHERE " & _
            " PeriodId = " & PeriodId.ToString() & " AND " & _
            " StoreId = " & StoreId.ToString() & " AND " & _
            " ProductId = " & ProductId.ToString() & " AND " & _
            " BuyerItemCode = " & DataManagerCommon.FormatSQLString(BuyerItemCode) & _
            " ORDER BY CustomerGroupStoreWeeklySalesProjectionId DESC "

        Try
            Return CInt(objCommand.ExecuteScalar())
        Catch objException As Exception
            Return 0
        Finally
            objConnection.Close()
            objCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds an SQL OR condition over the columns Period, YearSold and PeriodWeek. It covers
    ''' InitialPeriod in Year, the period before it, and the last two weeks of the period before
    ''' that, moving back into the previous year where needed.
    ''' </summary>
    Private Function GetPeriodsCondition(ByVal InitialPeriod As Integer, ByVal Year As Integer, ByVal CustomerGroupId As Integer) As String
        Dim sbrPeriodsCondition As String
        sbrPeriodsCondition = ""

        sbrPeriodsCondition &= "(Period = " & InitialPeriod.ToString() & " AND YearSold = " & Year.ToString() & ") OR "
        ' There are 13 periods per year: stepping back from Period 1 goes to Period 13 of the
        ' previous year, while any later period just decreases by one.
        If InitialPeriod > 1 Then
            InitialPeriod -= 1
        Else
            InitialPeriod = 13
            Year -= 1
        End If
        sbrPeriodsCondition &= "(Period = " & InitialPeriod.ToString() & " AND YearSold = " & Year.ToString() & ") OR "
        If InitialPeriod > 1 Then
            InitialPeriod -= 1
        Else
            InitialPeriod = 13
            Year -= 1
        End If
        sbrPeriodsCondition &= "(Period = " & InitialPeriod.ToString() & " AND YearSold = " & Year.ToString()
        ' The oldest period is limited to the PeriodWeeks equal to the calendar maximum and one
        ' less, so only its final two weeks are included, whatever number of weeks that period
        ' has.
        sbrPeriodsCondition &= " AND PeriodWeek IN((SELECT MAX(PeriodWeek) From tblCustomerGroupsCalendar WHERE (Period = " & InitialPeriod.ToString() & " AND Year = " & Year.ToString() & " AND CustomerGroupId = " & CustomerGroupId.ToString() & "))"
        sbrPeriodsCondition &= ",(SELECT MAX(PeriodWeek)-1 From tblCustomerGroupsCalendar WHERE (Period = " & InitialPeriod.ToString() & " AND Year = " & Year.ToString() & " AND CustomerGroupId = " & CustomerGroupId.ToString() & ")))) "

        Return sbrPeriodsCondition
    End Function

    ''' <summary>
    ''' Moves the current quantity, regression and trend values of each last-year row into the
    ''' matching LY columns and sets the originals to 0. This lets the rows be merged or imported
    ''' next to current-year rows without mixing the two years.
    ''' </summary>
    Private Sub FixLYStoreWeeklySalesConsensusDataTable(ByRef dtLYStoreWeeklySalesConsensus As DataTable)
        For Each drwLYItem As DataRow In dtLYStoreWeeklySalesConsensus.Rows
            drwLYItem("QuantitySoldLY") = drwLYItem("QuantitySold")
            drwLYItem("UnitsRegressionLY") = drwLYItem("UnitsRegression")
            drwLYItem("Units04WeeksTrendLY") = drwLYItem("Units04WeeksTrend")
            drwLYItem("Units52WeeksTrendLY") = drwLYItem("Units52WeeksTrend")

            drwLYItem("QuantitySold") = 0
            drwLYItem("UnitsRegression") = 0
            drwLYItem("Units04WeeksTrend") = 0
            drwLYItem("Units52WeeksTrend") = 0

            ' Marks each edited row as unchanged, and the table-level call that follows does the
            ' same for the whole table.
            drwLYItem.AcceptChanges()
        Next
        dtLYStoreWeeklySalesConsensus.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Returns the newest projection row for the group, store, product, year and week, or Nothing
    ''' when there is none.
    ''' </summary>
    Public Function GetCustomerGroupStoreWeeklySalesProjection(ByVal CustomerGroupId As Integer, _
                                                               ByVal StoreId As Integer, _
                                                               ByVal ProductId As Integer, _
                                                               ByVal Year As Integer, _
                                                               ByVal Week As Integer) As DataRow
        Dim strSQL As String = "SELECT TOP 1 * FROM tblCustomerGroupStoreWeeklySalesProjections WHERE " & _
            " CustomerGroupId = " & CustomerGroupId.ToString() & " AND " & _
            " StoreId = " & StoreId.ToString() & " AND " & _
            " ProductId = " & ProductId.ToString() & " AND " & _
            " Year = " & Year.ToString() & " AND " & _
            " Week = " & Week.ToString() & _
            " ORDER BY CustomerGroupStoreWeeklySalesProjectionId DESC"

        Dim dtbCustomerGroupStoreWeeklySalesProjection As DataTable = GetDataTable(strSQL)

        If dtbCustomerGroupStoreWeeklySalesProjection.Rows.Count > 0 Then
            Return dtbCustomerGroupStoreWeeklySalesProjection.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Saves each consensus row as an insert or an update, clears open approvals for its store and
    ''' period, and adds a history record. It then updates weekly sale orders. All of this runs in
    ''' one transaction, so either every change is kept or none is.
    ''' </summary>
    Public Sub SaveCustomerGroupStoreWeeklySalesConsensus(ByVal ConsensusPeriods As List(Of Integer), ByVal dtCustomerGroupStoreWeeklySalesConsensus As DataTable, ByVal UserFullName As String)

        Dim objConnection As New SqlClient.SqlConnection(GetConnectionString)
        Dim objTransaction As SqlClient.SqlTransaction
        Dim objCommand As New SqlClient.SqlCommand
        Dim intSequenceNumber, intCustomerGroupStoreWeeklySalesConsensusId As Integer

        Dim lstCustomerGroupStoreWeeklySalesConsensusId As New List(Of Integer)

        objConnection.Open()
        ' Every command below, including the helper lookups and UpdateWeeklySaleOrders, uses
        ' objCommand and therefore this transaction.
        objTransaction = objConnection.BeginTransaction()
        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Dim intCustomerId As Integer
        Try
            For Each drwConsensus As DataRow In dtCustomerGroupStoreWeeklySalesConsensus.Rows
                intCustomerGroupStoreWeeklySalesConsensusId = GetCustomerGroupStoreWeeklySalesConsensusId(drwConsensus("StoreId"), drwConsensus("ProductId"), drwConsensus("BuyerItemCode").ToString(), drwConsensus("PeriodId"), objCommand)
                ' An id of -1 means no consensus record exists yet for this store, product, slot
                ' and period. A new record is inserted, and its SequenceNumber comes from the
                ' helper before the insert.
                If intCustomerGroupStoreWeeklySalesConsensusId = -1 Then
                    intSequenceNumber = GetNextCustomerGroupStoreWeeklySalesHistoricalConsensusSequenceNumber(intCustomerGroupStoreWeeklySalesConsensusId, objCommand)
                    ' Save the StoreWeeklySalesConsensus
                    objCommand.CommandText = "INSERT INTO tblCustomerGroupStoreWeeklySalesConsensus(CustomerGroupId, StoreId, ProductId, CategoryCode, BuyerItemCode, Year, Period, PeriodWeek, Units, Price, SequenceNumber, CreatedBy)" & _
                        " VALUES(" & drwConsensus("CustomerGroupId").ToString() & "," & _
                            drwConsensus("StoreId").ToString() & "," & _
                            drwConsensus("ProductId").ToString() & "," & _
                            DataManagerCommon.FormatSQLString(drwConsensus("CategoryCode").ToString()) & "," & _
                            DataManagerCommon.FormatSQLString(drwConsensus("BuyerItemCode").ToString()) & "," & _
                            drwConsensus("Year").ToString() & "," & _
                            drwConsensus("Period").ToString() & "," & _
                            drwConsensus("PeriodWeek").ToString() & "," & _
                            IIf(Not IsDBNull(drwConsensus("Units")), drwConsensus("Units").ToString(), "NULL") & "," & _
                            IIf(Not IsDBNull(drwConsensus("Price")), System.Convert.ToString(drwConsensus("Price"), System.Globalization.CultureInfo.InvariantCulture), "NULL") & "," & _
                            intSequenceNumber.ToString() & "," & _
                            DataManagerCommon.FormatSQLString(UserFullName) & ")"

                    objCommand.ExecuteNonQuery()

                    ' Reads the identity just generated on this connection so that the history
                    ' record below can reference the new consensus row.
                    objCommand.CommandText = "SELECT @@IDENTITY"
                    intCustomerGroupStoreWeeklySalesConsensusId = objCommand.ExecuteScalar()

                Else
                    objCommand.CommandText = "UPDATE tblCustomerGroupStoreWeeklySalesConsensus SET " & _
                                             " Units = " & IIf(Not IsDBNull(drwConsensus("Units")), drwConsensus("Units").ToString(), "NULL") & "," & _
                                             " Price = " & IIf(Not IsDBNull(drwConsensus("Price")), System.Convert.ToString(drwConsensus("Price"), System.Globalization.CultureInfo.InvariantCulture), "NULL") & _
                                             " WHERE CustomerGroupStoreWeeklySalesConsensusId = " & intCustomerGroupStoreWeeklySalesConsensusId.ToString()

                    objCommand.ExecuteNonQuery()
                End If

                ' Now I have to remove the existing consensus approvals for this Store | Period
                objCommand.CommandText = "DELETE FROM tblCustomerGroupWeeklySalesConsensusApprovals WHERE " & _
                                         " StoreId = " & drwConsensus("StoreId").ToString() & " AND " & _
                                         " PeriodId = " & drwConsensus("PeriodId").ToString() & _
                                            " AND DateClosed IS NULL "


                ' Deleting only the approvals with no DateClosed means any saved change to a store
                ' and period reopens its pending approval, while closed approvals are kept.
                objCommand.ExecuteNonQuery()

                ' Every save, whether an insert or an update, adds a history row with the next
                ' sequence number for this consensus id. Units and Price are written as NULL when
                ' empty, and Price uses the invariant culture so the decimal separator is always a
                ' dot.
                intSequenceNumber = GetNextCustomerGroupStoreWeeklySalesHistoricalConsensusSequenceNumber(intCustomerGroupStoreWeeklySalesConsensusId, objCommand)

                ' Save the Historical record
                objCommand.CommandText = "INSERT INTO tblCustomerGroupStoreWeeklySalesHistoricalConsensus(CustomerGroupStoreWeeklySalesConsensusId, Units, Price, " & _
                                            " SequenceNumber, DateCreated, CreatedBy) " & _
                    " VALUES (" & intCustomerGroupStoreWeeklySalesConsensusId.ToString() & "," & _
                    IIf(Not IsDBNull(drwConsensus("Units")), drwConsensus("Units").ToString(), "NULL") & "," & _
                    IIf(Not IsDBNull(drwConsensus("Price")), System.Convert.ToString(drwConsensus("Price"), System.Globalization.CultureInfo.InvariantCulture), "NULL") & "," & _
                    intSequenceNumber.ToString() & "," & _
                    "GETDATE()," & _
                    DataManagerCommon.FormatSQLString(UserFullName) & ")"

                objCommand.ExecuteNonQuery()

                ' Keeps the CustomerGroupId of the last row processed. If the table is empty, the
                ' value stays 0 when it is passed to UpdateWeeklySaleOrders.
                intCustomerId = drwConsensus("CustomerGroupId")

            Next

            ' Update the weekly sale orders for the consensus periods.
            UpdateWeeklySaleOrders(intCustomerId, ConsensusPeriods, 0, objCommand)

            ' The commit happens only after all rows and the order update succeed.
            objTransaction.Commit()
        Catch objException As Exception
            ' Any failure undoes every insert, update and delete made in this call, and the
            ' exception is thrown again to the caller.
            objTransaction.Rollback()
            Throw objException
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Sub

End Class
