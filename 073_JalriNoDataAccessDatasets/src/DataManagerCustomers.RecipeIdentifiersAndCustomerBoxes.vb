' Reads and writes customer data: group calendar periods, shipping days with a computed delivery
' weekday, recipe identifiers by slot, group or customer, standard codes, boxes, and
' product-category daily contribution percentages. Most readers build a SQL string and pass it to
' GetDataTable from the inherited base class. Where values arrive as SqlParameter objects, they go
' to the private FillDataTable instead. A few lookups open their own SqlConnection for a single
' scalar and close it in Finally. The save methods run on a SqlCommand the caller passes in
' already connected, and each one deletes the existing rows for its scope before inserting the new
' ones. The recipe identifier readers then fill an empty DefaultPack from the latest order line
' for that recipe.
Imports System.Data.SqlClient
Imports GalviNor.Tools
Imports JalriNo.Tools
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

    ''' <summary>   Gets the customer groups calendar. </summary>
    ''' <returns>   The customer groups calendar. </returns>
    Public Function GetCustomerGroupsCalendar(ByVal PeriodIdFrom As String, ByVal PeriodIdTo As String, ByVal CustomerGroupId As Integer, ByVal CustomerGroupCalendarIds As String) As DataTable
        ' Returns the group's calendar rows whose PeriodId lies between the two bounds, inclusive,
        ' and drops the calendar ids listed in CustomerGroupCalendarIds; the bounds go in as
        ' parameters, while the group id and the id list are written into the text.
        Dim SQL As String

        SQL = " SELECT CustomerGroupCalendarId,CustomerGroupId, Year, PeriodWeek, Period, DateTo, PeriodId FROM tblCustomerGroupsCalendar"
        SQL = SQL + " WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND PeriodId >= @PeriodIdFrom AND PeriodId <= @PeriodIdTo AND"
        SQL = SQL + " CustomerGroupCalendarId NOT IN (" + FormatIdList(CustomerGroupCalendarIds) + ")"

        ' The If operator turns a Nothing bound into an empty string, so each parameter always
        ' carries a value; FillDataTable then runs the query on its own connection.
        Return FillDataTable(SQL, New SqlParameter("@PeriodIdFrom", If(PeriodIdFrom, String.Empty)), New SqlParameter("@PeriodIdTo", If(PeriodIdTo, String.Empty)))

    End Function

    Public Function GetCutomerGroupsCalendarPeriodsNotDefined(ByVal PeriodIdFrom As String, ByVal PeriodIdTo As String, ByVal CustomerGroupId As Integer, ByVal PeriodIds As String) As DataTable
        ' Uses the same range and group filter as GetCustomerGroupsCalendar, but excludes by
        ' PeriodId instead of by calendar id and returns only the period columns, giving the
        ' periods in range that are not in PeriodIds.
        Dim SQL As String

        SQL = " SELECT  Year, PeriodWeek, Period, DateTo, PeriodId FROM tblCustomerGroupsCalendar"
        SQL = SQL + " WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND PeriodId >= @PeriodIdFrom AND PeriodId <= @PeriodIdTo AND"
        SQL = SQL + " PeriodId NOT IN (" + FormatIdList(PeriodIds) + ")"

        Return FillDataTable(SQL, New SqlParameter("@PeriodIdFrom", If(PeriodIdFrom, String.Empty)), New SqlParameter("@PeriodIdTo", If(PeriodIdTo, String.Empty)))

    End Function

    ''' <summary>   Gets the customers and shipping days. </summary>
    ''' <param name="CustomerGroupId">  Identifier for the customer group. </param>
    ''' <returns>   The customers and shipping days. </returns>
    Public Function GetCustomersAndShippingDays(ByVal CustomerGroupId As Integer) As DataTable
        ' With CustomerGroupId -1 the WHERE clause is left out and the shipping days of every
        ' customer are returned.
        Dim SQL As String

        ' DeliveryDay adds the transit time (Null counts as 0) to the shipping day and wraps sums
        ' above 6 with modulo 7: Day 5 with TransitTime 3 gives 8, and 8 % 7 = 1; Day 2 with
        ' TransitTime 3 stays 5.
        SQL = "SELECT *, CASE WHEN (ISNULL(TransitTime, 0) + [Day]) <= 6 THEN (ISNULL(TransitTime, 0) + [Day]) ELSE ((ISNULL(TransitTime, 0) + [Day]) % 7) END AS DeliveryDay FROM tblCustomersAndShippingDays INNER JOIN tblCustomers ON tblCustomersAndShippingDays.CustomerId = tblCustomers.CustomerId "
        If CustomerGroupId <> -1 Then
            SQL = SQL + " WHERE tblCustomers.CustomerGroupId = " + CustomerGroupId.ToString
        End If
        ' Sorting on 7 in place of Day 0 puts day 0 after day 6 within each customer, so a
        ' customer's rows come out as days 1 to 6 and then 0.
        SQL += " ORDER BY tblCustomers.CustomerId, (CASE [Day] WHEN 0 THEN 7 ELSE [Day] END) ASC"

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Returns the same joined rows and DeliveryDay value as GetCustomersAndShippingDays for all
    ''' customers, but with no ORDER BY, so row order is left to the server.
    ''' </summary>
    Public Function GetAllCustomersAndShippingDays() As DataTable
        Dim SQL As String

        SQL = "SELECT *, CASE WHEN (ISNULL(TransitTime, 0) + [Day]) <= 6 THEN (ISNULL(TransitTime, 0) + [Day]) ELSE ((ISNULL(TransitTime, 0) + [Day]) % 7) END AS DeliveryDay FROM tblCustomersAndShippingDays INNER JOIN tblCustomers ON tblCustomersAndShippingDays.CustomerId = tblCustomers.CustomerId "

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Narrows the same shipping-day query to one customer; the rows are not sorted.
    ''' </summary>
    Public Function GetCustomersAndShippingDaysByCustomer(ByVal CustomerId As Integer) As DataTable
        Dim SQL As String

        SQL = "SELECT *, CASE WHEN (ISNULL(TransitTime, 0) + [Day]) <= 6 THEN (ISNULL(TransitTime, 0) + [Day]) ELSE ((ISNULL(TransitTime, 0) + [Day]) % 7) END AS DeliveryDay FROM tblCustomersAndShippingDays INNER JOIN tblCustomers ON tblCustomersAndShippingDays.CustomerId = tblCustomers.CustomerId "
        SQL = SQL + " WHERE tblCustomers.CustomerId = " + CustomerId.ToString

        Return GetDataTable(SQL)
    End Function

    Public Function GetHeadquarterByCustomerGroup(ByVal CustomerGroupId As Integer) As Integer?
        ' The connection is opened inside the Try and is closed and disposed in Finally whether or
        ' not the lookup succeeds.
        Dim Connection As New SqlConnection(BuildConnString(False))
        Dim Command As New SqlCommand
        Dim HeadquarterId As Integer?
        Try
            Connection.Open()
            Command.Connection = Connection

            Command.CommandText = "SELECT HeadquarterId FROM tblCustomerGroups " & " WHERE GroupId = " + CustomerGroupId.ToString
            ' ExecuteScalar yields Nothing when the group has no row; CStr turns that into an
            ' empty string, Integer.Parse throws, and the Catch makes the result Nothing. A Null
            ' HeadquarterId also ends as Nothing, because CStr cannot convert DBNull.
            HeadquarterId = Integer.Parse(CStr(Command.ExecuteScalar()))
        Catch ex As Exception

            HeadquarterId = Nothing
        Finally
            Connection.Close()

            Command.Dispose()
            Connection.Dispose()

        End Try

        Return HeadquarterId

    End Function

    Public Function GetCustomerRecipeIdentifiers(ByVal CustomerGroupId As Integer) As DataTable
        Dim SQL As String

        ' Returns only group-level identifiers: rows tied to a specific customer (CustomerId not
        ' Null) are excluded.
        SQL = "SELECT * FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = " & CustomerGroupId.ToString() & " AND CustomerId IS NULL"

        Return Me.GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns every recipe identifier in the given slot across all groups and customers, joined to
    ''' qryAllProducts for product type and name; the value returned is the DataTable, even though
    ''' no return type is declared.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiersBySlot(ByVal Slot As String, ByVal SortBy As String, ByVal SortMode As String)
        Dim SQL As String
        Dim dtDefaultPacks As DataTable
        Dim dtProducts As DataTable
        dtDefaultPacks = New DataTable

        SQL = " SELECT tblCustomerRecipeIdentifiers.RecipeId, tblCustomerRecipeIdentifiers.UPC, tblCustomerRecipeIdentifiers.DefaultPack, "
        SQL = SQL + " tblCustomerRecipeIdentifiers.Slot, tblCustomerRecipeIdentifiers.RetailPrice, tblCustomerRecipeIdentifiers.Price, "
        SQL = SQL + " qryAllProducts.ProductType, qryAllProducts.Name"
        SQL = SQL + " FROM tblCustomerRecipeIdentifiers INNER JOIN "
        SQL = SQL + " qryAllProducts ON"
        SQL = SQL + " tblCustomerRecipeIdentifiers.RecipeId = qryAllProducts.Code"
        SQL = SQL + " WHERE tblCustomerRecipeIdentifiers.Slot = @Slot"
        ' FormatOrderBy supplies the ORDER BY suffix from the caller's sort column and direction.
        SQL = SQL + FormatOrderBy(SortBy, SortMode)

        dtProducts = FillDataTable(SQL, New SqlParameter("@Slot", If(Slot, String.Empty)))

        ' Runs one extra query for each row whose DefaultPack is Null and takes the Pack of that
        ' recipe's order line with the highest LineId; rows whose recipe has no order lines keep
        ' Null.
        For Each drProduct As DataRow In dtProducts.Rows
            If drProduct.Item("DefaultPack") Is DBNull.Value Then
                SQL = " SELECT TOP 1 LineId, Pack "
                SQL = SQL + " FROM tblOrderLines "
                SQL = SQL + " WHERE RecipeId = " + drProduct.Item("RecipeId").ToString
                SQL = SQL + " ORDER BY LineId DESC"
                dtDefaultPacks = GetDataTable(SQL)

                If dtDefaultPacks.Rows.Count > 0 Then
                    drProduct.Item("DefaultPack") = dtDefaultPacks.Rows(0)("Pack").ToString
                    ' AcceptChanges marks the filled-in value as original, so the row is not
                    ' reported as modified.
                    drProduct.AcceptChanges()
                End If
            End If
        Next

        Return dtProducts

    End Function

    ''' <summary>
    ''' Runs the same query and DefaultPack fill as GetCustomerRecipeIdentifiersBySlot, limited to
    ''' one group's group-level rows (CustomerId Null) in the slot.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiersByCustomerGroup(ByVal CustomerGroupId As Integer, ByVal Slot As String, ByVal SortBy As String, ByVal SortMode As String)
        Dim SQL As String
        Dim dtDefaultPacks As DataTable
        Dim dtProducts As DataTable
        dtDefaultPacks = New DataTable

        SQL = " SELECT tblCustomerRecipeIdentifiers.RecipeId, tblCustomerRecipeIdentifiers.UPC, tblCustomerRecipeIdentifiers.DefaultPack, "
        SQL = SQL + " tblCustomerRecipeIdentifiers.Slot, tblCustomerRecipeIdentifiers.RetailPrice, tblCustomerRecipeIdentifiers.Price, "
        SQL = SQL + " qryAllProducts.ProductType, qryAllProducts.Name"
        SQL = SQL + " FROM tblCustomerRecipeIdentifiers INNER JOIN "
        SQL = SQL + " qryAllProducts ON"
        SQL = SQL + " tblCustomerRecipeIdentifiers.RecipeId = qryAllProducts.Code"
        SQL = SQL + " WHERE tblCustomerRecipeIdentifiers.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerRecipeIdentifiers.Slot = @Slot AND tblCustomerRecipeIdentifiers.CustomerId IS NULL "
        SQL = SQL + FormatOrderBy(SortBy, SortMode)

        dtProducts = FillDataTable(SQL, New SqlParameter("@Slot", If(Slot, String.Empty)))

        For Each drProduct As DataRow In dtProducts.Rows
            If drProduct.Item("DefaultPack") Is DBNull.Value Then
                SQL = " SELECT TOP 1 LineId, Pack "
                SQL = SQL + " FROM tblOrderLines "
                SQL = SQL + " WHERE RecipeId = " + drProduct.Item("RecipeId").ToString
                SQL = SQL + " ORDER BY LineId DESC"
                dtDefaultPacks = GetDataTable(SQL)

                If dtDefaultPacks.Rows.Count > 0 Then
                    drProduct.Item("DefaultPack") = dtDefaultPacks.Rows(0)("Pack").ToString
                    drProduct.AcceptChanges()
                End If
            End If
        Next

        Return dtProducts

    End Function

    ''' <summary>
    ''' Reads recipe identifiers through qryCustomerRecipeIdentifiers for one group; the customer
    ''' filter, the optional text search and the sort all come from SearchParam.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiersByParam(ByVal SearchParam As SearchCustomerRecipeIdentifiersParam) As DataTable
        Dim SQL As String
        Dim dtDefaultPacks As DataTable
        Dim dtProducts As DataTable
        dtDefaultPacks = New DataTable

        SQL = "SELECT qryCustomerRecipeIdentifiers.*, qryAllProducts.ProductType, qryAllProducts.Name "
        SQL = SQL + " FROM qryCustomerRecipeIdentifiers INNER JOIN "
        SQL = SQL + " qryAllProducts ON qryCustomerRecipeIdentifiers.RecipeId = qryAllProducts.Code LEFT OUTER JOIN "
        SQL = SQL + " qryCustomers ON qryCustomerRecipeIdentifiers.CustomerId = qryCustomers.CustomerId"
        SQL = SQL + " WHERE qryCustomerRecipeIdentifiers.CustomerGroupId = " + SearchParam.CustomerGroupId.ToString
        ' A CustomerIds value of "-1" selects the group-level rows that have no customer; any
        ' other value goes through FormatIdList into an IN filter on CustomerId.
        If SearchParam.CustomerIds.ToString <> "-1" Then
            SQL += " AND qryCustomerRecipeIdentifiers.CustomerId IN (" + FormatIdList(SearchParam.CustomerIds.ToString) + ")"
        Else
            SQL += " AND qryCustomerRecipeIdentifiers.CustomerId IS NULL "
        End If
        Dim SearchParameters As New List(Of SqlParameter)
        ' A non-empty SearchText is matched as a substring of UPC, Slot, RecipeId or product name.
        ' The text travels as one parameter used four times; with no search text the parameter
        ' list stays empty.
        If SearchParam.SearchText.ToString <> "" Then
            SQL = SQL + " AND (qryCustomerRecipeIdentifiers.UPC LIKE '%' + @SearchText + '%'"
            SQL = SQL + " OR qryCustomerRecipeIdentifiers.SLOT LIKE '%' + @SearchText + '%'"
            SQL = SQL + " OR qryCustomerRecipeIdentifiers.RecipeId LIKE '%' + @SearchText + '%'"
            SQL = SQL + " OR qryAllProducts.Name LIKE '%' + @SearchText + '%')"
            SearchParameters.Add(New SqlParameter("@SearchText", SearchParam.SearchText.ToString))
        End If
        SQL = SQL + FormatOrderBy(SearchParam.SortBy.ToString, SearchParam.SortMode.ToString)
        dtProducts = FillDataTable(SQL, SearchParameters.ToArray())

        ' Fills a Null DefaultPack from the recipe's most recent order line, as the other recipe
        ' identifier readers do. If that order line's Pack is itself Null, it is skipped and
        ' DefaultPack stays Null.
        For Each drProduct As DataRow In dtProducts.Rows
            If drProduct.Item("DefaultPack") Is DBNull.Value Then
                SQL = " SELECT TOP 1 LineId, Pack "
                SQL = SQL + " FROM tblOrderLines "
                SQL = SQL + " WHERE RecipeId = " + drProduct.Item("RecipeId").ToString
                SQL = SQL + " ORDER BY LineId DESC"
                dtDefaultPacks = GetDataTable(SQL)

                If dtDefaultPacks.Rows.Count > 0 Then
                    If dtDefaultPacks.Rows(0)("Pack") IsNot DBNull.Value Then
                        drProduct.Item("DefaultPack") = dtDefaultPacks.Rows(0)("Pack").ToString
                        drProduct.AcceptChanges()
                    End If
                End If
            End If
        Next

        Return dtProducts

    End Function

    ''' <summary>
    ''' CustomerIds is used here as a list of CustomerRecipeIdentifierId values, not customer ids,
    ''' and no DefaultPack fill is done.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiers(ByVal SearchParam As SearchCustomerRecipeIdentifiersParam) As DataTable
        Dim SQL As String

        ' The constant columns give the returned table VendorId and Code columns, with -1 and an
        ' empty string on every row.
        SQL = "SELECT qryCustomerRecipeIdentifiers.*, qryAllProducts.ProductType, qryAllProducts.Name, -1 AS VendorId, '' AS Code"
        SQL = SQL + " FROM qryCustomerRecipeIdentifiers INNER JOIN "
        SQL = SQL + " qryAllProducts ON qryCustomerRecipeIdentifiers.RecipeId = qryAllProducts.Code LEFT OUTER JOIN "
        SQL = SQL + " qryCustomers ON qryCustomerRecipeIdentifiers.CustomerId = qryCustomers.CustomerId"
        SQL = SQL + " WHERE qryCustomerRecipeIdentifiers.CustomerRecipeIdentifierId IN (" + FormatIdList(SearchParam.CustomerIds.ToString) + ")"
        SQL = SQL + FormatOrderBy(SearchParam.SortBy.ToString, SearchParam.SortMode.ToString)

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Looks up the calendar id by PeriodId alone, with no group filter, so if several rows share
    ''' the period, the first value ExecuteScalar returns is used.
    ''' </summary>
    Public Function GetCustomerGroupCalendarId(ByVal PeriodId As Integer) As Integer
        Dim Connection As New SqlConnection(BuildConnString(False))
        Dim Command As New SqlCommand
        Dim CustomerGroupCalendarId As Integer
        Try
            Connection.Open()
            Command.Connection = Connection

            Command.CommandText = "SELECT CustomerGroupCalendarId FROM tblCustomerGroupsCalendar " & " WHERE PeriodId = " + PeriodId.ToString
            ' If no row matches or the query fails, the empty Catch leaves the variable at its
            ' default and the method returns 0.
            CustomerGroupCalendarId = Integer.Parse(CStr(Command.ExecuteScalar()))

        Catch ex As Exception

        Finally
            Connection.Close()

            Command.Dispose()
            Connection.Dispose()

        End Try

        Return CustomerGroupCalendarId
    End Function

    ''' <summary>
    ''' Collects the calendar ids of one group whose periods lie wholly inside the date range. A
    ''' period from day 3 to day 9 qualifies for the range day 1 to day 10; one from day 8 to day 14
    ''' does not, because its DateTo passes the upper bound.
    ''' </summary>
    Public Function GetCustomerGroupCalendarIds(ByVal CustomerGroupId As Integer, ByVal DateInPeriodFrom As Date, ByVal DateInPeriodTo As Date) As List(Of Integer)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader = Nothing
        Dim CustomerGroupCalendarIds As New List(Of Integer)

        Command.Connection = New SqlConnection(BuildConnString(False))

        Try
            Command.Connection.Open()

            Command.CommandText = " SELECT CustomerGroupCalendarId FROM tblCustomerGroupsCalendar " & " WHERE CustomerGroupId = " + CustomerGroupId.ToString & " AND DateFrom >= @DateInPeriodFrom AND DateTo <= @DateInPeriodTo"
            Command.Parameters.AddWithValue("@DateInPeriodFrom", DateInPeriodFrom)
            Command.Parameters.AddWithValue("@DateInPeriodTo", DateInPeriodTo)

            Reader = Command.ExecuteReader

            While Reader.Read
                CustomerGroupCalendarIds.Add(Integer.Parse(CStr(Reader.Item("CustomerGroupCalendarId"))))
            End While

        Catch ex As Exception
            ' Errors are passed to the caller, and the Finally block still closes the reader
            ' before the connection it reads from.
            Throw ex
        Finally
            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader = Nothing
                End If
            End If

            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()

        End Try

        Return CustomerGroupCalendarIds

    End Function

    ''' <summary>
    ''' Builds the IN list by appending each period id with a trailing comma, then dropping the last
    ''' character: ids 3 and 5 give "PeriodId IN (3,5)". The rows of every group with those periods
    ''' are returned.
    ''' </summary>
    Public Function GetCustomerGroupCalendarIds(ByVal SelectedPeriodIds As List(Of Integer)) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblCustomerGroupsCalendar WHERE PeriodId IN ("
        For Each intperiodId As Integer In SelectedPeriodIds
            SQL = SQL + intperiodId.ToString + ","
        Next
        SQL = SQL.Remove(SQL.Length - 1, 1)
        SQL = SQL + ")"

        Return GetDataTable(SQL)
    End Function

    Public Function GetActiveCustomersByCustomerGroup(ByVal CustomerGroupId As Integer) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblCustomers WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND StatusId = 1"
        Return GetDataTable(SQL)
    End Function
    ''' <summary>   Gets the active customers by customer group and district. </summary>
    ''' <param name="CustomerGroupId">  Identifier for the customer group. </param>
    ''' <param name="DistrictId">       Identifier for the district. </param>
    ''' <returns>   The active customer by customer group and district. </returns>
    Function GetActiveCustomerByCustomerGroupAndDistrict(ByVal CustomerGroupId As Integer, DistrictId As Integer) As DataTable
        ' The stored procedure does the filtering. The Using blocks dispose the adapter, command
        ' and connection, and Fill opens and closes the connection itself.
        Dim dtCustomers = New DataTable
        Using connection As New SqlClient.SqlConnection(BuildConnString(False))
            Using Command As New SqlClient.SqlCommand("[dbo].[GetActiveCustomerByCustomerGroupAndDistrict]", connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddWithValue("@CustomerGroupId", CustomerGroupId)
                Command.Parameters.AddWithValue("@DistrictId", DistrictId)
                Using da As New SqlClient.SqlDataAdapter(Command)
                    da.Fill(dtCustomers)
                End Using
            End Using
        End Using
        Return dtCustomers

    End Function

    ''' <summary>   Customer group has projection. </summary>
    ''' <param name="CustomerGroupId">  Identifier for the customer group. </param>
    ''' <param name="PeriodId">         Identifier for the period. </param>
    ''' <returns>   True if it succeeds, false if it fails. </returns>
    Public Function CustomerGroupHasProjection(ByVal CustomerGroupId As Integer, ByVal PeriodId As Integer) As Boolean
        ' The connection is opened before the Try, so a failure to open reaches the caller, while
        ' a failed count only turns the result into False.
        Dim Connection As New SqlConnection(BuildConnString(False))
        Dim Command As New SqlCommand
        Dim result As Integer

        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandText = "SELECT COUNT (*) FROM tblCustomerGroupStoreDailySalesProjections " &
                                    " WHERE CustomerGroupId = " + CustomerGroupId.ToString +
                                    " AND PeriodId = " + PeriodId.ToString

            result = Integer.Parse(CStr(Command.ExecuteScalar()))
        Catch ex As Exception
            result = 0
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        ' Any count above zero means at least one projection row exists for that group and period.
        If result = 0 Then
            Return False
        End If
        Return True

    End Function

    Public Function GetCustomersByGroupId(ByVal CompanyId As Integer, ByVal GroupId As Integer) As DataTable
        Dim SQL As String
        SQL = "  SELECT * FROM qryCustomers "
        SQL += " WHERE CompanyId = " + CompanyId.ToString
        SQL += " AND GroupId =  " + GroupId.ToString
        SQL += " ORDER BY Name"

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Returns one row per code type of every standard, holding this customer's code where one
    ''' exists and a Null code otherwise.
    ''' </summary>
    Function GetCustomerStandardCodes(ByVal CustomerId As Integer) As DataTable
        Dim Sql As String
        Dim dtStandardCodes As DataTable
        Dim dtEmptyStandardCodes As DataTable
        Sql = "SELECT     tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, "
        Sql = Sql + "tblCodeTypes.CodeTypeId, tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, "
        Sql = Sql + " tblCustomerCodes.CustomerCodeId, tblCustomerCodes.Code, "
        Sql = Sql + " tblCustomerCodes.CustomerId "
        Sql = Sql + " FROM         tblStandards INNER JOIN tblCodeTypes ON "
        Sql = Sql + " tblStandards.StandardId = tblCodeTypes.StandardId LEFT OUTER JOIN "
        ' Despite the outer join, the WHERE on CustomerId keeps only the code types that already
        ' have a code for this customer; the second query supplies the rest.
        Sql = Sql + " tblCustomerCodes ON tblCodeTypes.CodeTypeId = tblCustomerCodes.CodeTypeId WHERE CustomerId=  " + CustomerId.ToString + " order by CodeTypeCode asc"

        dtStandardCodes = GetDataTable(Sql)
        Sql = " SELECT tblStandards.StandardId, tblStandards.Code AS StandardCode, tblStandards.Name AS StandardName, "
        Sql = Sql + " tblCodeTypes.CodeTypeId, tblCodeTypes.Code AS CodeTypeCode, tblCodeTypes.Name AS CodeTypeName, "
        ' Every standard and code type pair comes back with Null CustomerCodeId and Code and with
        ' the customer id written in as a constant, so the columns match the first query and rows
        ' can be imported.
        Sql = Sql + " NULL AS CustomerCodeId, CAST(NULL AS Varchar) AS Code " + "," + CustomerId.ToString + " AS CustomerId "
        Sql = Sql + " FROM tblStandards INNER JOIN tblCodeTypes ON "
        Sql = Sql + " tblStandards.StandardId = tblCodeTypes.StandardId "
        dtEmptyStandardCodes = GetDataTable(Sql)

        For Each drrow As DataRow In dtEmptyStandardCodes.Rows

            ' A code type is added only when the first result has no row for it. For example, a
            ' customer with codes for types 1 and 3, out of types 1 to 4, gets blank rows for 2
            ' and 4 appended after the sorted existing rows.
            If dtStandardCodes.Select("CodeTypeId = " + drrow.Item("CodeTypeId").ToString).Length = 0 Then

                dtStandardCodes.ImportRow(drrow)

            End If

        Next
        Return dtStandardCodes

    End Function

    Function GetCustomerGroupPullDateType(ByVal CustomerId As Integer) As Integer
        Dim sqlToGetCustomerGroup As String
        Dim dtToGetCustomerGroup As DataTable

        ' Finds the customer's group through qryGroupsAndCustomers and reads its PullDateType; the
        ' method returns -1 when no group row is found.
        sqlToGetCustomerGroup = "SELECT PullDateType FROM tblCustomerGroups WHERE GroupId = (SELECT GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " + CustomerId.ToString + ")"

        dtToGetCustomerGroup = GetDataTable(sqlToGetCustomerGroup)
        If dtToGetCustomerGroup.Rows.Count > 0 Then
            Return CInt(dtToGetCustomerGroup.Rows(0)("PullDateType"))
        Else
            Return -1
        End If


    End Function


    Function GetCustomerBoxes(ByVal CustomerId As Integer) As DataTable


        Dim sqlToGetBoxes As String

        sqlToGetBoxes = " SELECT * FROM tblCustomersBoxes WHERE CustomerId = " + CustomerId.ToString


        Return GetDataTable(sqlToGetBoxes)

    End Function
    Function GetBoxesSize() As DataTable
        Dim SQL As String


        SQL = "SELECT * FROM tblBoxSizes "
        SQL += " ORDER BY Type, FullEquivalent ASC"

        Return GetDataTable(SQL)

    End Function
    Function GetBoxes() As DataTable
        Dim SQL As String


        SQL = "Select * FROM tblBoxes "

        Return GetDataTable(SQL)

    End Function
    ''' <summary>
    ''' Replaces all boxes of a customer by deleting the existing rows and then inserting one row
    ''' for each row of dt. All of this runs on the caller's command, so it shares that command's
    ''' connection and any transaction set on it.
    ''' </summary>
    Sub SaveCustomerBoxes(ByVal CustomerId As Integer, ByVal dt As DataTable, ByRef Command As SqlCommand)
        Dim SQL As String
        Dim CustomerBoxId As Integer
        Try
            SQL = "DELETE FROM tblCustomersBoxes WHERE CustomerId = " + CustomerId.ToString

            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            For Each drr As DataRow In dt.Rows
                ' Each insert asks GetNextID for a new CustomerBoxId on the same command, so ids
                ' are taken one at a time as rows are written.
                CustomerBoxId = GetNextID("tblCustomersBoxes", "CustomerBoxId", Command)
                SQL = "INSERT INTO tblCustomersBoxes (CustomerBoxId, CustomerId, BoxSizeCode, BoxCode) VALUES(" + CustomerBoxId.ToString + "," + CustomerId.ToString + ",@BoxSizeCode,@BoxCode)"
                Command.CommandText = SQL
                ' BoxSizeCode and BoxCode go in as parameters converted with ToString, so a Null
                ' cell becomes an empty string.
                Dim BoxSizeCodeParameter As SqlParameter = Command.Parameters.AddWithValue("@BoxSizeCode", drr.Item("BoxSizeCode").ToString)
                Dim BoxCodeParameter As SqlParameter = Command.Parameters.AddWithValue("@BoxCode", drr.Item("BoxCode").ToString)
                Try
                    Command.ExecuteNonQuery()
                Finally
                    ' Removing both parameters after each insert lets the next row add parameters
                    ' with the same names; otherwise the command would carry two parameters under
                    ' each name. Doing it in Finally means a failed insert does not leave them on
                    ' the caller's command.
                    Command.Parameters.Remove(BoxSizeCodeParameter)
                    Command.Parameters.Remove(BoxCodeParameter)
                End Try
            Next
        Catch ex As Exception
            ' The bare Throw passes the original exception on with its stack trace.
            Throw
        End Try



    End Sub

    Function GetRegularCustomers(ByVal CompanyId As Integer) As DataTable
        Dim SQL As String
        SQL = "  SELECT * FROM qryCustomers "
        ' Keeps the company's customers of CustomerType 0, ordered by name.
        SQL += " WHERE CompanyId = " + CompanyId.ToString + " AND CustomerType = 0 "
        SQL += " ORDER BY Name ASC "

        Return GetDataTable(SQL)

    End Function

    Function GetRegularCustomers(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer) As DataTable
        Dim SQL As String
        SQL = "  SELECT * FROM qryCustomers "
        SQL += " WHERE CompanyId = " + CompanyId.ToString + " AND CustomerType = 0 "
        ' SalesPersonId -1 means no restriction. Otherwise a customer qualifies if it has that
        ' SalesPersonId or is linked to that id as a user in tblCustomersAndUsers.
        If SalesPersonId <> -1 Then
            SQL += " AND (SalesPersonId = " + SalesPersonId.ToString
            SQL += " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " + SalesPersonId.ToString + ")) "
        End If

        SQL += " ORDER BY Name ASC "

        Return GetDataTable(SQL)

    End Function

    Function GetCustomerProductCategoryDailyContribution(ByVal CustomerGroupId As Integer?, ByVal CustomerId As Integer?)
        Dim Sql As String

        Sql = " SELECT tblProductTypes.ProductTypeId, tblProductTypes.Code, tblProductTypes.Name, "
        Sql += " tblCustomersProductCategoriesDailyContribution.CustomerProductCategoryDailyContributionId,"
        Sql += " tblCustomersProductCategoriesDailyContribution.CustomerGroupId, tblCustomersProductCategoriesDailyContribution.CustomerId,"
        Sql += " tblCustomersProductCategoriesDailyContribution.DayOfWeek, tblCustomersProductCategoriesDailyContribution.PercentageOfContribution "
        ' With no filter, product types that have no contribution rows still appear, with Null
        ' contribution columns; once a WHERE on the joined table applies, those rows drop out.
        Sql += " FROM  tblProductTypes LEFT OUTER JOIN "
        Sql += " tblCustomersProductCategoriesDailyContribution ON "
        Sql += "tblProductTypes.ProductTypeId = tblCustomersProductCategoriesDailyContribution.ProductTypeId"

        ' The ids given decide which rows are read. Both ids match that exact pair; a customer
        ' alone matches rows with no group; a group alone matches rows with no customer; with
        ' neither, no filter is added.
        If CustomerGroupId.HasValue And CustomerId.HasValue Then
            Sql += " WHERE tblCustomersProductCategoriesDailyContribution.CustomerGroupId = " & CustomerGroupId.ToString() & " AND tblCustomersProductCategoriesDailyContribution.CustomerId = " & CustomerId.ToString()
        ElseIf CustomerId.HasValue Then
            Sql += " WHERE tblCustomersProductCategoriesDailyContribution.CustomerId = " & CustomerId.ToString() & " AND CustomerGroupId IS NULL"
        ElseIf CustomerGroupId.HasValue Then
            Sql += " WHERE tblCustomersProductCategoriesDailyContribution.CustomerGroupId = " & CustomerGroupId.ToString() & " AND CustomerId IS NULL"
        End If

        Sql += " ORDER BY tblProductTypes.ProductTypeId ASC"

        Return GetDataTable(Sql)


    End Function

    Function GetCustomerProductCategoryDailyContributionStandard() As DataTable

        Dim Sql As String

        ' Lists every product type with its code and name and no contribution data.
        Sql += " SELECT [ProductTypeId], [Code], [Name] FROM [tblProductTypes] "

        Return GetDataTable(Sql)



    End Function

    ''' <summary>
    ''' Replaces the contribution rows of one scope (a group, a customer, or a group and customer
    ''' pair) on the caller's command: it deletes first, then inserts one row for each row of the
    ''' table.
    ''' </summary>
    Sub SaveCustomerGroupProductCategoriesDailyContribution(ByVal CustomerGroupId As Integer?, ByVal CustomerId As Integer?, ByVal dtCustomerGroupProductCategoryDailyContribution As DataTable, ByRef command As SqlCommand)
        Dim Sql As String = ""

        ' A Nothing table is treated as empty, and an empty table skips both the delete and the
        ' inserts, so the existing rows stay in place.
        If dtCustomerGroupProductCategoryDailyContribution Is Nothing Then
            dtCustomerGroupProductCategoryDailyContribution = New DataTable
        End If

        If dtCustomerGroupProductCategoryDailyContribution.Rows.Count > 0 Then
            'Part I: delete records

            Sql = " DELETE FROM tblCustomersProductCategoriesDailyContribution "

            ' The delete scope follows the same rules as the read filter in
            ' GetCustomerProductCategoryDailyContribution, so the saved rows replace what that
            ' method reads back for the same ids.
            If CustomerGroupId.HasValue And CustomerId.HasValue Then
                Sql = Sql & " WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId = " & CustomerId.ToString()
            ElseIf CustomerGroupId.HasValue Then
                Sql = Sql & " WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"
            ElseIf CustomerId.HasValue Then
                Sql = Sql & " WHERE CustomerId = " & CustomerId.ToString & " AND CustomerGroupId IS NULL"
            End If

            command.CommandText = Sql
            command.ExecuteNonQuery()

            'Part II: insert records

            For Each rowDRCRI As DataRow In dtCustomerGroupProductCategoryDailyContribution.Rows
                Sql = "INSERT INTO tblCustomersProductCategoriesDailyContribution " & _
                            "(CustomerGroupId, CustomerId, ProductTypeId, DayOfWeek, PercentageOfContribution) " & _
                            "VALUES("

                ' A missing id is written as SQL NULL, which matches the IS NULL tests in the
                ' delete and read filters.
                If CustomerGroupId.HasValue Then
                    Sql = Sql & CustomerGroupId.ToString & ","
                Else
                    Sql = Sql & "NULL" & ","
                End If

                If CustomerId.HasValue Then
                    Sql = Sql & CustomerId.ToString & ","
                Else
                    Sql = Sql & "NULL" & ","
                End If

                ' Each row value goes through FormatSQLString before it is placed into the
                ' statement text.
                Sql = Sql & DataManagerCommon.FormatSQLString(rowDRCRI("ProductTypeId")) & ","
                Sql = Sql & DataManagerCommon.FormatSQLString(rowDRCRI("DayOfWeek")) & ","
                Sql = Sql & DataManagerCommon.FormatSQLString(rowDRCRI("PercentageOfContribution"))

                Sql = Sql & ")"
                command.CommandText = Sql
                command.ExecuteNonQuery()

            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs the same projection count as CustomerGroupHasProjection and returns True for a count
    ''' above zero, and False for zero or a failed query.
    ''' </summary>
    Function CustomerHasDefineCustomerGroup(ByVal CustomerGroupId As Integer, ByVal PeriodId As Integer) As Boolean
        Dim Connection As New SqlConnection(BuildConnString(False))
        Dim Command As New SqlCommand
        Dim result As Integer

        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandText = "SELECT COUNT (*) FROM tblCustomerGroupStoreDailySalesProjections " &
                                    " WHERE CustomerGroupId = " + CustomerGroupId.ToString +
                                    " AND PeriodId = " + PeriodId.ToString
            result = Integer.Parse(CStr(Command.ExecuteScalar()))
        Catch ex As Exception
            result = 0
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        If result = 0 Then
            Return False
        End If
        Return True
    End Function


    Function GetCustomerGroupIdByCustomerId(ByVal CustomerId As Integer, ByRef Command As SqlCommand) As Integer
        Dim dt As DataTable
        Dim CustomerGroupIdSQL As String
        Dim rs As Object
        Dim GroupId As Integer = -1

        ' Reads the customer's CustomerGroupId on the caller's command through GetScalar; the
        ' method returns -1 when the customer has no row or a Null group.
        CustomerGroupIdSQL = _
            "SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " + CustomerId.ToString
        rs = GetScalar(CustomerGroupIdSQL, Command)
        If rs Is Nothing OrElse rs Is DBNull.Value Then
            GroupId = -1
        Else
            GroupId = Integer.Parse(CStr(rs))
        End If

        Return GroupId
    End Function

    Function GetCustomerBoxesByCustomerIdAndBoxSizeCode(ByVal CustomerId As Integer, ByVal BoxSizeCode As String) As DataTable


        Dim sqlToGetBoxes As String

        ' BoxSizeCode is written into the text through FormatSQLString, and CustomerId goes in as
        ' a number.
        sqlToGetBoxes = " SELECT * FROM tblCustomersBoxes WHERE CustomerId = " + CustomerId.ToString + " AND " + " BoxSizeCode=" + DataManagerCommon.FormatSQLString(BoxSizeCode)

        Return GetDataTable(sqlToGetBoxes)

    End Function

    Private Function FillDataTable(ByVal SQL As String, ByVal ParamArray Parameters() As SqlParameter) As DataTable
        ' Runs a parameterized query on a connection of its own. The Using blocks dispose the
        ' connection, command and adapter, and Fill opens and closes the connection. Callers
        ' create new SqlParameter objects for each call because a parameter can belong to only one
        ' command's collection.
        Dim dt As New DataTable
        Using Connection As New SqlConnection(BuildConnString(False))
            Using Command As New SqlCommand(SQL, Connection)
                Command.Parameters.AddRange(Parameters)
                Using Adapter As New SqlDataAdapter(Command)
                    Adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

End Class
