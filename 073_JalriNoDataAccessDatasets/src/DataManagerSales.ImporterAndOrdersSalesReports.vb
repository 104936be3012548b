Imports System.Data.SqlClient
Imports JalriNo.Integration.Core.GlobalValues
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums


Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns one row per distinct product line sold for a company within an inclusive due-date
    ''' range. Boxes are summed across the matching order lines, and the highest LineId is kept as
    ''' the row's LineId. Lines with zero or negative Boxes are left out. SearchText must not be
    ''' Nothing, because ToString is called on it.
    ''' </summary>
    Public Function GetProductsSold(ByVal CompanyId As Integer, ByVal FinalCustomerId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim str As String

        ' ISNULL(OriginalRecipeId, RecipeId) reports the original recipe whenever one is recorded,
        ' so lines whose recipe was replaced group together with lines sold under the original.
        ' The same expression must appear again in GROUP BY.
        str = "SELECT MAX(LineId) AS LineId, ProductId, ISNULL(OriginalRecipeId, RecipeId) AS RecipeId , Name, BoxCode, Slot, UPCName, UPC, RetailPrice,VendorCode, IntegrationCode,"
        str &= "Pack, Price, Stems, ISNULL(OriginalRecipeIsCombo, IsCombo) AS IsCombo, FinalCustomer, PackUnit, CostUnit, UPCBox, RetailPriceBox, SUM(Boxes) AS Boxes FROM qryOrderLines WHERE "
        str &= " CompanyId = " & CompanyId.ToString
        ' A FinalCustomerId of -1 turns off the final-customer filter; any other value restricts
        ' rows to that customer.
        str &= IIf(FinalCustomerId <> -1, " AND FinalCustomerId = " & FinalCustomerId.ToString, "")
        str &= " AND Boxes > 0"
        str &= " AND DueDate BETWEEN '" & Replace(DueDateFrom, "'", "''") & "' AND '" & Replace(DueDateTo, "'", "''") & "'"
        ' One search term is matched as a substring against four columns. An empty term produces
        ' '%%' patterns, which match every row where at least one of the four columns is non-null.
        str &= " AND (Slot LIKE '%" & Replace(SearchText.ToString, "'", "''") & "%' OR UPC LIKE '%" & Replace(SearchText.ToString, "'", "''") & "%' OR Name LIKE '%" & Replace(SearchText.ToString, "'", "''") & "%' OR IntegrationCode LIKE '%" & Replace(SearchText.ToString, "'", "''") & "%')"
        str &= " GROUP BY ProductId, ISNULL(OriginalRecipeId, RecipeId) , Name, BoxCode, Slot, UPCName, UPC, RetailPrice,VendorCode, IntegrationCode, Pack, Price, Stems, ISNULL(OriginalRecipeIsCombo, IsCombo), FinalCustomer, PackUnit, CostUnit, UPCBox, RetailPriceBox "
        ' SortBy and SortMode are checked by the validators at the end of this class, which raise
        ' ArgumentException when the values are malformed instead of letting them reach the
        ' database.
        str &= " ORDER BY " & SalesSqlIdentifiers(SortBy) & " " & SalesSqlSortMode(SortMode)
        ' The second argument, 360, is handed to GetDataTable, unlike the single-argument calls
        ' used by the other ad hoc queries here.
        Return GetDataTable(str, 360)
    End Function


    ''' <summary>
    ''' Counts top-level identifiers with the given UPC (rows whose ParentCustomerrecipeIdentifierId
    ''' is NULL) and returns True when at least one exists. Child identifiers carrying the same UPC
    ''' are not counted.
    ''' </summary>
    Public Function IsExistUpc(ByVal Upc As String) As Boolean
        Dim sql As String
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand

        IsExistUpc = True

        Try

            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = "SELECT count(UPC) FROM tblCustomerRecipeIdentifiers WHERE UPC=@Upc AND ParentCustomerrecipeIdentifierId IS NULL"
            ' The UPC goes in as a command parameter, so quotes inside it need no escaping.
            cmd.Parameters.AddWithValue("@Upc", Upc.ToString)
            Dim intResult As Integer
            intResult = cmd.ExecuteScalar
            If intResult > 0 Then
                Return True
            Else
                Return False

            End If

        Catch ex As Exception
            ' Errors are rethrown unchanged, and the Finally block still closes and disposes the
            ' connection and command.
            Throw

        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the order line matching an account number, PO number, vendor code and box code,
    ''' joining lines, orders and customers. Returns the first row found, or Nothing when none
    ''' match. There is no ORDER BY, so when several lines share these four values the database
    ''' decides which row comes first.
    ''' </summary>
    Public Function GetJalreRiaOrdelines(ByVal AccountNumber As String, ByVal PONumber As String, ByVal VendorCode As String, ByVal BoxCode As String) As DataRow
        Dim dt As New DataTable
        Dim str As String

        str = " SELECT tblOrderLines.LineId,tblOrderLines.RecipeId,tblCustomers.AccountNumber, tblOrders.PONumber, "
        str &= " tblOrderLines.BoxCode, tblOrderLines.VendorCode, tblOrderLines.Bunches"
        str &= " FROM tblOrderLines INNER JOIN "
        str &= " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
        str &= " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId "
        str &= " WHERE tblCustomers.AccountNumber = " & FormatSQLString(AccountNumber) & " AND tblOrders.PONumber = " & FormatSQLString(PONumber)
        str &= " AND tblOrderLines.VendorCode = " & FormatSQLString(VendorCode) & " AND tblOrderLines.BoxCode = " & FormatSQLString(BoxCode)


        dt = GetDataTable(str)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Lists the store orders of one store whose order due date falls inside the given calendar
    ''' period, with both bounds included.
    ''' </summary>
    Public Function GetStoreOrderDueDatesInPeriod(ByVal StoreId As Integer, ByVal PeriodId As Integer) As DataTable
        Dim str As String
        str = " SELECT tblStoreOrders.StoreOrderId, tblStoreOrders.OrderId, tblStoreOrders.StoreId, "
        str &= " tblOrders.DueDate, tblStoreOrders.EstimatedDelivery "
        str &= " FROM tblStoreOrders INNER JOIN tblOrders "
        str &= "  ON tblStoreOrders.OrderId = tblOrders.OrderId "
        ' The inner join to tblCustomers drops store orders whose StoreId has no customer row.
        str &= "  INNER JOIN tblCustomers "
        str &= "  ON tblStoreOrders.StoreId = dbo.tblCustomers.CustomerId "
        str &= " WHERE tblStoreOrders.StoreId = " & StoreId.ToString
        ' Both bounds come from subqueries on tblCustomerGroupsCalendar. If PeriodId matches no
        ' row, they yield NULL, every comparison fails and the result is empty.
        str &= " AND tblOrders.DueDate >= (SELECT DateFrom FROM tblCustomerGroupsCalendar WHERE PeriodId = " & PeriodId.ToString & ") "
        str &= " AND tblOrders.DueDate <= (SELECT DateTo FROM tblCustomerGroupsCalendar WHERE PeriodId = " & PeriodId.ToString & ") "
        Return GetDataTable(str)
    End Function

    ''' <summary>
    ''' Rebuilds the per-period UPC share of sales for the calendar periods between the weeks
    ''' holding DateSoldFrom and DateSoldTo. CustomerGroupId is used only to map those two dates to
    ''' calendar rows through DataManagerCustomers.
    ''' </summary>
    Public Sub UpdateVendorManagementStoreUPCSalesContribution(ByVal CustomerGroupId As Integer, ByVal DateSoldFrom As Date, ByVal DateSoldTo As Date)
        Dim DMC As New DataManagerCustomers(ConnectionString)
        Dim conn As New SqlConnection(ConnectionString)
        Dim tran As SqlTransaction
        Dim cmd As New SqlCommand
        ' Both week rows are read before the connection opens, and their PeriodId values bound
        ' both the delete and the rebuild.
        Dim drFrom As DataRow = DMC.GetCustomerGroupsCalendarWeekByDate(DateSoldFrom, CustomerGroupId)
        Dim drTo As DataRow = DMC.GetCustomerGroupsCalendarWeekByDate(DateSoldTo, CustomerGroupId)


        conn.Open()
        ' The delete and the insert share this transaction, so the table is never left with the
        ' range emptied but not refilled. On failure the rollback restores the deleted rows.
        tran = conn.BeginTransaction
        cmd.Connection = conn
        cmd.Transaction = tran
        cmd.CommandTimeout = 3000

        Try

            ' Clears existing contributions for the whole PeriodId range, bounds included, so
            ' rerunning over the same dates replaces rows instead of duplicating them.
            cmd.CommandText = "DELETE FROM tblVendorManagementStoreUPCSalesContributions WHERE PeriodId >= " & drFrom.Item("PeriodId").ToString & " AND " & _
                " PeriodId <= " & drTo.Item("PeriodId").ToString
            cmd.ExecuteNonQuery()

            Dim str As String

            ' This is the first statement of one batch. Daily sales are mapped to every calendar
            ' period whose DateFrom..DateTo covers DateSold, then summed into #DailySales per
            ' period, store, buyer item code and UPC. Rows are skipped when the UPC is NULL or its
            ' trimmed value is 'NO UPC', 'NO' or empty.
            str = "SELECT tblCustomerGroupsCalendar.PeriodId, tblVendorManagementUPCStoreDailySales.StoreId, tblVendorManagementUPCStoreDailySales.BuyerItemCode, " & _
                " tblVendorManagementUPCStoreDailySales.UPCCode, SUM(QuantitySold) AS Units " & _
                " INTO #DailySales " & _
                " FROM tblVendorManagementUPCStoreDailySales " & _
                " INNER JOIN tblCustomerGroupsCalendar ON tblVendorManagementUPCStoreDailySales.DateSold>=tblCustomerGroupsCalendar.DateFrom AND " & _
                " tblVendorManagementUPCStoreDailySales.DateSold<=tblCustomerGroupsCalendar.DateTo " & _
                " WHERE (tblCustomerGroupsCalendar.PeriodId >= " & drFrom.Item("PeriodId").ToString & " AND tblCustomerGroupsCalendar.PeriodId <= " & drTo.Item("PeriodId").ToString & ") " & _
                " AND tblVendorManagementUPCStoreDailySales.UPCCode IS NOT NULL AND  RTRIM(tblVendorManagementUPCStoreDailySales.UPCCode) NOT IN('NO UPC','NO','')  " & _
                    " GROUP BY tblCustomerGroupsCalendar.PeriodId, tblVendorManagementUPCStoreDailySales.StoreId, tblVendorManagementUPCStoreDailySales.BuyerItemCode, " & _
                    " tblVendorManagementUPCStoreDailySales.UPCCode "

            ' Each #DailySales row is written with its Units divided by the total Units of the
            ' same period, store and trimmed BuyerItemCode, cast to DECIMAL(28,8). For example,
            ' UPC rows of 30 and 10 units under one item share a denominator of 40. A zero total
            ' gives 0 instead of dividing, and CustomerGroupProductCategoryItemId is left NULL.
            str &= " INSERT INTO tblVendorManagementStoreUPCSalesContributions " & _
                " SELECT PeriodId, StoreId, NULL AS CustomerGroupProductCategoryItemId, BuyerItemCode, UPCCode, Units, " & _
                " CASE WHEN (SELECT SUM(Units) FROM #DailySales AS SlotSales WHERE  SlotSales.PeriodId = #DailySales.PeriodId AND SlotSales.StoreId = #DailySales.StoreId AND " & _
                " RTRIM(SlotSales.BuyerItemCode) = RTRIM(#DailySales.BuyerItemCode)) > 0 THEN " & _
                " CAST((Units / " & _
                " (SELECT SUM(Units) FROM #DailySales AS SlotSales WHERE  SlotSales.PeriodId = #DailySales.PeriodId AND SlotSales.StoreId = #DailySales.StoreId AND " & _
                " RTRIM(SlotSales.BuyerItemCode) = RTRIM(#DailySales.BuyerItemCode))) AS DECIMAL(28,8)) ELSE " & _
                " 0 END AS UPCPercentageOfContribution" & _
                " FROM #DailySales "

            ' The temp table is dropped in the same batch, so it is removed on the session that
            ' created it before the connection closes.
            str &= " DROP TABLE #DailySales "
            cmd.CommandText = str
            ' All three statements run in this one call, and the CommandTimeout of 3000 set
            ' earlier applies to the whole batch.
            cmd.ExecuteNonQuery()

            tran.Commit()


        Catch ex As Exception
            ' Rolls back both the delete and the rebuild before the exception leaves the method.
            tran.Rollback()
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()

        End Try

    End Sub


    ''' <summary>
    ''' Returns the boxes a store holds on an order line. When the store has no row for the line, it
    ''' returns 0 if the store has a store order for the line's order, and Nothing if it does not.
    ''' </summary>
    Public Function GetStoreOrderLineBoxes(ByVal LineId As Integer, ByVal StoreId As Integer) As Integer?
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim result As Integer?

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandText = "SELECT Boxes FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString & " AND CustomerId = " & StoreId.ToString
            ' A missing tblOrderLinesAndCustomers row makes ExecuteScalar return Nothing, which
            ' leaves result without a value and leads to the fallback check.
            result = cmd.ExecuteScalar
            If Not result.HasValue Then
                ' The fallback finds the order through the line's OrderId and then looks for that
                ' store's entry in tblStoreOrders.
                cmd.CommandText = "SELECT StoreOrderId FROM tblStoreOrders WHERE OrderId = (SELECT OrderId FROM tblOrderLines WHERE LineId = " & LineId.ToString & ") AND StoreId = " & StoreId.ToString
                If cmd.ExecuteScalar Is Nothing Or cmd.ExecuteScalar Is DBNull.Value Then
                    Return Nothing
                End If
                ' A store that is on the order but has no boxes row for this line is reported as 0
                ' rather than Nothing.
                result = 0
            End If


        Catch ex As Exception

            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Builds the importer sales report through the GetImporterOrdersSalesReport stored procedure.
    ''' The only local work is taking TotalStems out of the column list and passing it as a separate
    ''' flag.
    ''' </summary>
    Public Function GetImporterOrdersSalesReport(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String, ByVal ProductTypes As String, ByVal OrderTypeId As Integer, ByVal GrowerVal As Integer, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String, ByVal GroupColumns As String, ByVal GroupId As String, ByVal ApprovalStatus As String, ByVal UserId As Integer) As DataTable


        Dim hasTotalStems As Boolean = False
        Dim fullCount As Boolean = True
        Dim colsFixed As Object = Columns.Split(",")
        Dim sp As Integer
        Dim DBMS As New DBManagerSettings(ConnectionString)
        Dim dt As DataTable

        sp = DBMS.GetProductsSettings("ActiveProductModel")

        ' The comma list is rebuilt without TotalStems; for example, "Customer,TotalStems,Product"
        ' becomes "Customer,Product" and hasTotalStems is set.
        Columns = ""
        For Each col As String In colsFixed
            If col = "TotalStems" Then
                hasTotalStems = True
            Else
                If Columns <> "" Then
                    Columns &= ","
                End If
                Columns &= col
            End If
        Next

        ' Every filter, date and sort value is passed as a SqlParameter, so how "-1" and empty
        ' values are treated is decided inside the procedure.
        dt = GetDataTableInStoredProcedure("GetImporterOrdersSalesReport", New SqlParameter("@ApprovalStatus", ApprovalStatus), New SqlParameter("@DateFrom", DueDateFrom), New SqlParameter("@DateTo", DueDateTo), New SqlParameter("@Columns", Columns), New SqlParameter("@Customers", Customers), New SqlParameter("@DateColumn", DateColumn), New SqlParameter("@CompanyId", CompanyId), New SqlParameter("@HasTotalStems", hasTotalStems), New SqlParameter("@GroupId", GroupId), _
     New SqlParameter("@GroupColumns", GroupColumns), New SqlParameter("@GrowerVal", GrowerVal), New SqlParameter("@OrderTypeId", OrderTypeId), New SqlParameter("@ProductTypes", ProductTypes), New SqlParameter("@SalesPeople", SalesPeople), New SqlParameter("@SortBy", SortBy), New SqlParameter("@SortMode", SortMode), New SqlParameter("@UserId", UserId))

        Return dt
    End Function

    ''' <summary>
    ''' Builds the SO importer report as dynamic SQL over qrySOImporterSalesReport. The query
    ''' selects the requested columns followed by fixed box, freight and amount sums, and groups by
    ''' GroupColumns when any column is requested. A value of "-1" in Customers, GroupId,
    ''' SalesPeople or ProductTypes, or an empty AccountManager, turns that filter off.
    ''' </summary>
    Public Function GetSOImporterOrdersSalesReport(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String, ByVal ProductTypes As String, ByVal SortBy As String, ByVal SortMode As String, ByVal GroupColumns As String, ByVal GroupId As String, ByVal searchText As String, ByVal FilterDay As String, ByVal SelectedDays As String, ByVal AccountManager As String) As DataTable
        Dim str As String
        Dim hasTotalStems As Boolean = False
        Dim fullCount As Boolean = True
        Dim colsFixed As Object = Columns.Split(",")
        Dim sp As Integer

        ' TotalStems is removed from the column list because it is emitted below as
        ' SUM(TotalStems) rather than as a grouping column.
        Columns = ""
        For Each col As String In colsFixed
            If col = "TotalStems" Then
                hasTotalStems = True
            Else
                If Columns <> "" Then
                    Columns &= ","
                End If
                Columns &= col
            End If
        Next

        str = "SELECT " & Columns

        If hasTotalStems = True Then
            ' With no other columns, the SUM is written without a leading comma, and fullCount is
            ' cleared so the next aggregate gets one. For example, "TotalStems" alone yields
            ' "SELECT SUM(TotalStems) AS TotalStems , SUM(Boxes) ...", while "Customer,TotalStems"
            ' yields "SELECT Customer, SUM(TotalStems) ...".
            If Columns = "" And fullCount = True Then
                str &= "SUM(TotalStems) AS TotalStems "
                fullCount = False
            Else
                str &= ", SUM(TotalStems) AS TotalStems "
            End If
        End If

        ' The comma is skipped only when nothing at all comes before the Boxes sum, that is, when
        ' there are no columns and no TotalStems.
        str &= IIf(Columns = "" And fullCount = True, "", ", ") & "SUM(Boxes) AS Boxes, SUM(BoxesAssigned) AS BoxesAssigned "
        str &= ", ISNULL(SUM(FullBoxes),0) AS FullBoxes, ISNULL(SUM(FullBoxesAssigned),0) AS FullBoxesAssigned "
        ' Freight is multiplied by Boxes and cast to DECIMAL(28,2) per row before summing. Amount,
        ' TotalStems times StemPrice, is handled the same way.
        str &= ", SUM(CAST((Boxes * Freight) AS DECIMAL(28,2))) AS Freight, "
        str &= " SUM(CAST(((TotalStems) * StemPrice) AS DECIMAL(28,2))) AS Amount "


        str &= " FROM qrySOImporterSalesReport WHERE CompanyId = " & CompanyId.ToString
        If Not Customers = "-1" Then
            ' List filters go through SalesSqlValueList, which accepts only comma-separated
            ' integers or quoted strings and throws ArgumentException for anything else.
            str &= " AND CustomerId IN (" & SalesSqlValueList(Customers) & ")"
        End If
        If Not GroupId = "-1" Then
            str &= " AND GroupId IN (" & SalesSqlValueList(GroupId) & ")"
        End If
        If Not SalesPeople = "-1" Then
            ' The SalesPeople filter keeps customers linked to those users in
            ' tblCustomersAndUsers; it does not use a salesperson column on the row.
            str &= " AND CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (" & SalesSqlValueList(SalesPeople) & "))"
        End If

        If Not String.IsNullOrEmpty(AccountManager) Then
            str &= " AND AccountManager IN (" & SalesSqlValueList(AccountManager) & ")"
        End If

        If Not ProductTypes = "-1" Then
            str &= " AND ProductId IN (" & SalesSqlValueList(ProductTypes) & ")"
        End If

        ' FilterDay "Ship" filters ShippingDay and "Due" filters WeekDay against SelectedDays. Any
        ' other value, or an empty SelectedDays, adds no day filter.
        If Not FilterDay = "" Then
            If FilterDay = "Ship" Then
                If Not SelectedDays = "" Then
                    str &= " AND ShippingDay IN (" & SalesSqlValueList(SelectedDays) & ")"
                End If
            ElseIf FilterDay = "Due" Then
                If Not SelectedDays = "" Then
                    str &= " AND WeekDay IN (" & SalesSqlValueList(SelectedDays) & ")"
                End If
            End If
        End If

        If Not String.IsNullOrWhiteSpace(searchText) Then
            ' Search terms are comma separated. Two-character terms are matched against GrowerCode
            ' and longer ones against OrderReference, so "AB,PO123" finds grower AB or reference
            ' PO123. One-character terms match nothing.
            str &= " AND (GrowerCode IN (SELECT Data FROM dbo.split('" & Replace(searchText, "'", "''") & "', ',') WHERE LEN(Data) = 2)"
            str &= " OR OrderReference IN (SELECT Data FROM dbo.split('" & Replace(searchText, "'", "''") & "', ',') WHERE LEN(Data) > 2))"
        End If

        ' GROUP BY is added only when Columns is non-empty; with only aggregates, the query
        ' returns a single total row.
        If Columns <> "" Then
            str &= " GROUP BY " & SalesSqlIdentifiers(GroupColumns)
        End If

        str &= " ORDER BY " & SalesSqlIdentifiers(SortBy) & " " & SalesSqlSortMode(SortMode)

        Return GetDataTable(str, 360)
    End Function

    ''' <summary>
    ''' Runs the GetDetailImporterSalesReport stored procedure with a command timeout of 600 and
    ''' returns its first result set in a new DataTable. Unlike the other importer report,
    ''' hasTotalStems comes from the caller rather than being derived from Columns.
    ''' </summary>
    Public Function GetImporterDetailOrdersSalesReport(ByVal CompanyId As Integer, ByVal hasTotalStems As Boolean, ByVal Columns As String, ByVal GroupColumns As String, ByVal GroupId As String, ByVal SalesPeople As String, ByVal Customers As String, ByVal ProductTypes As String, ByVal OrderTypeId As Integer, ByVal GrowerVal As Integer, ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim dt As New DataTable
        Dim fullCount As Boolean = True
        Dim sp As Integer
        Dim DBMS As New DBManagerSettings(ConnectionString)

        sp = DBMS.GetProductsSettings("ActiveProductModel")

        Dim conn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim da As New SqlClient.SqlDataAdapter

        Try
            conn.Open()

            cmd.Connection = conn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600

            cmd.CommandText = "GetDetailImporterSalesReport"
            ' The numeric ids are sent as strings through AddWithValue, so they travel as text
            ' parameters and SQL Server does the conversion.
            cmd.Parameters.AddWithValue("@CompanyId", CompanyId.ToString)
            cmd.Parameters.AddWithValue("@hasTotalStems", hasTotalStems)
            cmd.Parameters.AddWithValue("@Columns", Columns)
            cmd.Parameters.AddWithValue("@GroupColumns", GroupColumns)
            cmd.Parameters.AddWithValue("@GroupId", GroupId)
            cmd.Parameters.AddWithValue("@SalesPeople", SalesPeople)
            cmd.Parameters.AddWithValue("@Customers", Customers)
            cmd.Parameters.AddWithValue("@ProductTypes", ProductTypes)
            cmd.Parameters.AddWithValue("@OrderTypeId", OrderTypeId.ToString)
            cmd.Parameters.AddWithValue("@GrowerVal", GrowerVal.ToString)
            cmd.Parameters.AddWithValue("@DateColumn", DateColumn)
            cmd.Parameters.AddWithValue("@DateFrom", DateFrom)
            cmd.Parameters.AddWithValue("@DateTo", DateTo)
            cmd.Parameters.AddWithValue("@SortBy", SortBy)
            cmd.Parameters.AddWithValue("@SortMode", SortMode)

            da.SelectCommand = cmd
            ' The connection is already open, so the adapter uses it as it is and leaves it open
            ' for the Finally block to close.
            da.Fill(dt)

            cmd.Parameters.Clear()
            cmd.CommandText = ""

        Catch ex As Exception
            Throw ex

        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return dt

    End Function

    Public Function GetOrdersSalesReport(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String, ByVal FinalCustomer As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal Status As String, ByVal transferred As Int16, ByVal SortBy As String, ByVal SortMode As String, ByVal GroupColumns As String) As DataTable
        Dim hasStemsReturned As Boolean = False
        Dim hasTotalStems As Boolean = False
        Dim hasNetStems As Boolean = False
        Dim fullCount As Boolean = True
        Dim colsFixed As Object = Columns.Split(",")
        Dim sp As Integer
        Dim DBMS As New DBManagerSettings(ConnectionString)
        Dim dt As DataTable

        sp = DBMS.GetProductsSettings("ActiveProductModel")

        Columns = ""
        ' The list is split and joined again with commas, so it reaches the procedure as given,
        ' except that leading empty entries are dropped.
        For Each col As String In colsFixed
            If col = "StemsReturned" Then
                hasStemsReturned = True
            ElseIf col = "TotalStems" Then
                hasTotalStems = True
            ElseIf col = "NetStems" Then
                hasNetStems = True
            End If

            If Columns <> "" Then
                Columns &= ","
            End If
            Columns &= col

        Next

        dt = GetDataTableInStoredProcedure("GetOrdersSalesReport", New SqlParameter("@DateFrom", DueDateFrom), New SqlParameter("@DateTo", DueDateTo), New SqlParameter("@Columns", Columns), New SqlParameter("@Customers", Customers), New SqlParameter("@DateColumn", DateColumn), New SqlParameter("@CompanyId", CompanyId), New SqlParameter("@FinalCustomer", FinalCustomer), New SqlParameter("@HasStemsReturned", hasStemsReturned), New SqlParameter("@HasTotalStems", hasTotalStems), New SqlParameter("@HasNetStems", hasNetStems), _
                              New SqlParameter("@GroupColumns", GroupColumns), New SqlParameter("@ProductTypes", ProductTypes), New SqlParameter("@SalesPeople", SalesPeople), New SqlParameter("@SaleTypeId", SaleTypeId), New SqlParameter("@Status", Status), New SqlParameter("@SortBy", SortBy), New SqlParameter("@SortMode", SortMode), New SqlParameter("@Transferred", transferred))

        Return dt
    End Function

    Public Function GetOrdersSalesReportWithFilterOrderStructureType(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String, ByVal FinalCustomer As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal Status As String, ByVal transferred As Int16, ByVal SortBy As String, ByVal SortMode As String, ByVal GroupColumns As String, ByVal OrderStructureType As OrderStructureType) As DataTable
        Dim hasStemsReturned As Boolean = False
        Dim hasTotalStems As Boolean = False
        Dim hasNetStems As Boolean = False
        Dim colsFixed As Object = Columns.Split(",")
        Dim sp As Integer
        Dim DBMS As New DBManagerSettings(ConnectionString)
        Dim dt As DataTable

        sp = DBMS.GetProductsSettings("ActiveProductModel")

        Columns = ""
        For Each col As String In colsFixed
            If col = "StemsReturned" Then
                hasStemsReturned = True
            ElseIf col = "TotalStems" Then
                hasTotalStems = True
            ElseIf col = "NetStems" Then
                hasNetStems = True
            End If

            If Columns <> "" Then
                Columns &= ","
            End If
            Columns &= col

        Next

        dt = GetDataTableInStoredProcedure("GetOrdersSalesReport", New SqlParameter("@DateFrom", DueDateFrom), New SqlParameter("@DateTo", DueDateTo), New SqlParameter("@Columns", Columns), New SqlParameter("@Customers", Customers), New SqlParameter("@DateColumn", DateColumn), New SqlParameter("@CompanyId", CompanyId), New SqlParameter("@FinalCustomer", FinalCustomer), New SqlParameter("@HasStemsReturned", hasStemsReturned), New SqlParameter("@HasTotalStems", hasTotalStems), New SqlParameter("@HasNetStems", hasNetStems), _
                              New SqlParameter("@GroupColumns", GroupColumns), New SqlParameter("@ProductTypes", ProductTypes), New SqlParameter("@SalesPeople", SalesPeople), New SqlParameter("@SaleTypeId", SaleTypeId), New SqlParameter("@Status", Status), New SqlParameter("@SortBy", SortBy), New SqlParameter("@SortMode", SortMode), New SqlParameter("@Transferred", transferred), _
                              New SqlParameter("@OrderStructureType", OrderStructureType))

        Return dt
    End Function
    ''' <summary>
    ''' Builds a sales report over qrySalesTableWithAptdeaReport with order adjustments left-joined
    ''' by OrderId. AtpdeaAmount sums the adjustment amounts and AtpdeaWithAmount adds them to the
    ''' sales Amount, with missing adjustments counting as 0.
    ''' </summary>
    Public Function GetOrdersSalesWithAptdeaReport(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String, ByVal FinalCustomer As String, ByVal ProductTypes As String, ByVal SaleTypeId As Integer, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim str As String
        Dim sp As Integer

        Dim DBGeneral As New DBManagerGeneral(ConnectionString)
        ' FirstOrDefault leaves adjusmentType as Nothing when no type is found, and atdeaTypeId
        ' then stays 0.
        Dim adjusmentType As AdjustmentType = DBGeneral.GetAdjustmentTypes("APTDEA", "MonetaryAdjustmentTypeId", "ASC").ToList().FirstOrDefault()
        Dim atdeaTypeId As Integer
        If adjusmentType IsNot Nothing Then
            atdeaTypeId = adjusmentType.Id
        End If
        ' The validated column list is used in both SELECT and GROUP BY, so every requested column
        ' must be groupable.
        Columns = SalesSqlIdentifiers(Columns)
        str = "SELECT " & Columns
        str &= ", SUM (GoalUnits) AS GoalUnits " & _
               ", SUM (Boxes) AS Boxes " & _
               ", SUM(BoxesAssigned) AS BoxesAssigned "
        str &= ", SUM(FullBoxes) AS FullBoxes, SUM(FullBoxesAssigned) AS FullBoxesAssigned "
        str &= ", SUM(Freight) AS Freight, SUM(qrySalesTableWithAptdeaReport.Amount) AS  Amount, "
        str &= " ISNULL(SUM(tblOrdersAdjustments.Amount),0) AS  AtpdeaAmount,ISNULL((SUM(qrySalesTableWithAptdeaReport.Amount) + ISNULL(SUM( tblOrdersAdjustments.Amount),0)),0) AS  AtpdeaWithAmount "
        str &= " FROM qrySalesTableWithAptdeaReport LEFT JOIN "
        str &= " tblOrdersAdjustments ON qrySalesTableWithAptdeaReport.Orderid = tblOrdersAdjustments.OrderId   "
        str &= " WHERE CompanyId = " & CompanyId.ToString
        If Not Customers = "-1" Then
            str &= " AND CustomerId IN (" & SalesSqlValueList(Customers) & ")"
        End If
        If Not FinalCustomer = "-1" Then
            str &= " AND FinalCustomerId IN (" & SalesSqlValueList(FinalCustomer) & ")"
        End If
        If Not SalesPeople = "-1" Then
            ' A sales person matches either as the row's SalesPersonId or through a customer
            ' linked to that user.
            str &= " AND (SalesPersonId IN (" & SalesSqlValueList(SalesPeople) & ")"
            str &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (" & SalesSqlValueList(SalesPeople) & ")))"
        End If
        ' DateColumn is validated as an identifier, and both bounds are inclusive comparisons
        ' against quoted values with embedded quotes doubled.
        str &= " AND " & SalesSqlIdentifiers(DateColumn) & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
        str &= " AND " & SalesSqlIdentifiers(DateColumn) & "  <= '" & Replace(DueDateTo, "'", "''") & "'"

        ' A negative SaleTypeId turns off the sale-type filter; zero and above filter on that
        ' exact value.
        If Not SaleTypeId < 0 Then
            str &= " AND SaleTypeId = " & SaleTypeId.ToString
        End If
        If Not ProductTypes = "-1" Then
            str &= " AND ProductId IN (" & SalesSqlValueList(ProductTypes) & ")"
        End If
        str &= " GROUP BY  " & Columns

        str &= " ORDER BY " & SalesSqlIdentifiers(SortBy) & " " & SalesSqlSortMode(SortMode)

        Return GetDataTable(str)
    End Function


    ''' <summary>
    ''' Accepts a comma-separated list of names made of word characters, dots and brackets, each
    ''' optionally followed by ASC or DESC in any case. For example, "[tblOrders].DueDate DESC,
    ''' Name" passes, while "Name;X", "Name + 1" or Nothing throws ArgumentException.
    ''' </summary>
    Private Shared Function SalesSqlIdentifiers(ByVal value As String) As String
        If value Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(value, "^\s*[\w\.\[\]]+(\s+(?i:ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(?i:ASC|DESC))?)*\s*$") Then
            Throw New ArgumentException("Invalid column list.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' A blank or Nothing value returns an empty string, so ORDER BY falls back to ascending. "
    ''' desc " returns "desc", trimmed with its case kept, and any other word throws
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function SalesSqlSortMode(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Select Case value.Trim().ToUpperInvariant()
            Case "ASC", "DESC"
                Return value.Trim()
        End Select
        Throw New ArgumentException("Invalid sort mode.")
    End Function

    ''' <summary>
    ''' Accepts comma-separated items that are each digits with an optional minus sign, or a
    ''' single-quoted string with inner quotes doubled. For example, "12, -1, 'AB'" passes, while
    ''' "12,AB" or Nothing throws ArgumentException. A valid string is returned unchanged.
    ''' </summary>
    Private Shared Function SalesSqlValueList(ByVal value As String) As String
        If value Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(value, "^\s*(-?\d+|'([^']|'')*')(\s*,\s*(-?\d+|'([^']|'')*'))*\s*$") Then
            Throw New ArgumentException("Invalid value list.")
        End If
        Return value
    End Function

End Class
