' Builds SQL text against the customer, customer-group, store, recipe-identifier, phone and
' calendar tables and runs it, mostly through GetDataTable, GetScalar and FillDataTable inherited
' from DataManagerCommon, returning DataTables or single values. Comma-separated id lists and sort
' clauses from callers first pass through SqlValueList and SqlOrderBy, which throw
' ArgumentException before any query runs when the text falls outside a fixed grammar; integer
' arguments are appended through ToString. Some lookups open their own SqlConnection from the
' inherited _conn and close it in Finally, while SaveCustomerOrderLineRequiredColumns and
' SavePhone write through a SqlCommand the caller supplies. In the group filters, GroupType 0
' selects regular groups and GroupType 1 selects final groups, and -1 usually switches a filter
' off.
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Tools
Imports JalriNo.Enums

''' <summary>
''' Class that handles the Customers in the system.
''' </summary>
Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

#Region "Functions"

#Region "Private methods"

    ''' <summary>
    ''' Replaces a customer's set of required order-line columns in two steps: it deletes every
    ''' existing row for CustomerId, then inserts one row for each entry in ValidationColumns. Both
    ''' steps run on the caller's command, so they share its connection and any transaction attached
    ''' to it. An empty list leaves the customer with no rows, and duplicate entries are inserted as
    ''' given. The INSERT names no columns, so the order of the values must match the table's column
    ''' order.
    ''' </summary>
    Private Sub SaveCustomerOrderLineRequiredColumns(ByVal ValidationColumns As List(Of String), ByVal CustomerId As Integer, ByVal ObjCommand As SqlCommand)

        ''Delete
        Dim StrCommand As String = "DELETE FROM tblCustomersOrderLineRequiredColumns WHERE CustomerId=" & DataManagerCommon.FormatSQLString(CustomerId)
        ObjCommand.CommandText = StrCommand
        ObjCommand.ExecuteNonQuery()

        ''Insert
        If ValidationColumns.Count > 0 Then
            For Each ValidationColumn As String In ValidationColumns
                ''Insert
                StrCommand = "INSERT INTO tblCustomersOrderLineRequiredColumns  VALUES (" & (CustomerId).ToString() & ",'" & Replace(ValidationColumn, "'", "''") & "')"
                ObjCommand.CommandText = StrCommand
                ObjCommand.ExecuteNonQuery()
            Next
        End If


    End Sub

    ''' <summary>
    ''' Returns Values unchanged only when it is a comma-separated list whose items are integers (a
    ''' leading minus is allowed) or single-quoted strings with inner quotes doubled. Whitespace is
    ''' allowed around the commas. Nothing, an empty string or any other text throws
    ''' ArgumentException. For example, "3, -1,'a''b'" passes, while "3;x" and "" both throw.
    ''' Callers splice the result directly into IN (...) and = clauses.
    ''' </summary>
    Private Shared Function SqlValueList(ByVal Values As String) As String
        If Values Is Nothing OrElse Not Regex.IsMatch(Values, "^\s*(?:'(?:[^']|'')*'|-?\d+)(?:\s*,\s*(?:'(?:[^']|'')*'|-?\d+))*\s*$") Then
            Throw New ArgumentException("Invalid value list.")
        End If
        Return Values
    End Function

    ''' <summary>
    ''' Builds the text " ORDER BY &lt;SortBy&gt; &lt;SortMode&gt;" after validating both parts,
    ''' case-insensitively. SortBy must hold one or more comma-separated columns, each optionally
    ''' followed by ASC or DESC. SortMode may be Nothing, blank, ASC or DESC. For example, SortBy
    ''' "tblCustomers.Name" with SortMode "desc" gives " ORDER BY tblCustomers.Name desc". A Nothing
    ''' SortMode concatenates as empty text, while a Nothing SortBy throws.
    ''' </summary>
    Private Shared Function SqlOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        ' Each column part is either a bracketed name or an identifier that starts with a letter
        ' or underscore. Parts may be joined by dots, so [dbo].Name passes.
        Const Column As String = "(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)(?:\.(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))*"
        Const Item As String = Column & "(?:\s+(?:ASC|DESC))?"
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^\s*" & Item & "(?:\s*,\s*" & Item & ")*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort column.")
        End If
        If SortMode IsNot Nothing AndAlso Not Regex.IsMatch(SortMode, "^\s*(?:ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.")
        End If
        Return " ORDER BY " & SortBy & " " & SortMode
    End Function

    ''' <summary>
    ''' Returns the company's regular groups (GroupType 0) from tblCustomerGroups. Invalid sort
    ''' arguments throw inside SqlOrderBy before GetDataTable runs.
    ''' </summary>
    Public Function GetRegularCustomerGroups(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblCustomerGroups WHERE CompanyId = " & CompanyId.ToString & " AND GroupType = 0"
        strSQL &= SqlOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    '''Gets the final customer groups (type =1) for a specific company. 
    ''' </summary>
    ''' <param name="CompanyId">The id of the company</param>
    ''' <param name="SortBy">Name of the column to order by</param>
    ''' <param name="SortMode">Asc or Desc</param>
    Public Function GetFinalCustomerGroups(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblCustomerGroups WHERE CompanyId = " & CompanyId.ToString & " AND GroupType = 1"
        strSQL &= SqlOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Gets the customers that are assigned to a regular customer group
    ''' </summary>
    Public Function GetCustomersInRegularCustomerGroups(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        ' Selects the company's customers whose group has GroupType 0, always ordered by Name. The
        ' subquery does not filter groups by company, so the company restriction comes only from
        ' the customer's own CompanyId.
        strSQL = "  SELECT * FROM tblCustomers "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString & " AND CustomerGroupId IN(SELECT GroupId FROM tblCustomerGroups WHERE "
        strSQL &= " GroupType = 0) "
        strSQL &= " ORDER BY Name ASC "

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Gets the customers that are assigned to a final customer group
    ''' </summary>
    Public Function GetCustomersInFinalCustomerGroups(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT * FROM tblCustomers "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString & " AND CustomerGroupId IN(SELECT GroupId FROM tblCustomerGroups WHERE "
        strSQL &= " GroupType = 1) "
        strSQL &= " ORDER BY Name ASC "

        Return GetDataTable(strSQL)

    End Function

    Public Function GetCustomersInFinalCustomerGroups(ByVal CustomerSubGroupId As String, ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        ' The LEFT OUTER JOIN uses StoreId as the customer side, so customers with no store link
        ' are kept when no center filter is added. When CustomerSubGroupId is not "-1", it must
        ' pass SqlValueList. In that case the query keeps only stores of that center and appends
        ' the center's own customer row with UNION ALL. For example, "42" gives the final-group
        ' stores of center 42 plus customer 42. With "-1", neither addition is made.
        strSQL = "  SELECT tblCustomers.* FROM tblCustomers LEFT OUTER JOIN tblCustomerCentersAndStores ON tblCustomers.CustomerId = tblCustomerCentersAndStores.StoreId "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString & " AND CustomerGroupId IN(SELECT GroupId FROM tblCustomerGroups WHERE "
        strSQL &= " GroupType = 1) "

        If (CustomerSubGroupId <> "-1") Then
            strSQL &= " AND tblCustomerCentersAndStores.CenterId = " & SqlValueList(CustomerSubGroupId)
        End If
        If (CustomerSubGroupId <> "-1") Then
            strSQL &= " UNION ALL SELECT * FROM tblCustomers WHERE CustomerId = " & SqlValueList(CustomerSubGroupId)
        End If

        ' This ORDER BY sorts the combined result when the UNION ALL has been appended.
        strSQL &= " ORDER BY Name ASC "

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns customers that appear as centers of final groups (GroupType 1). When the CustomersId
    ''' text contains "-1" anywhere, every final group qualifies. Otherwise the text must pass
    ''' SqlValueList as a list of parent customer ids, and only final groups whose parentcustomerid
    ''' is in that list are used.
    ''' </summary>
    Public Function GetCustomerByParentCustomerId(ByVal CustomersId As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "SELECT TblCustomers.* FROM TblCustomers INNER JOIN  TblCustomerGroupsAndCenters ON tblCustomers.CustomerId = TblCustomerGroupsAndCenters.CenterId "

        If CustomersId.Contains("-1") Then
            strSQL &= " WHERE TblCustomerGroupsAndCenters.GroupId IN (Select GroupId FROM TblCustomerGroups WHERE  GroupType = 1)"
        Else
            strSQL &= " WHERE TblCustomerGroupsAndCenters.GroupId IN (Select GroupId FROM TblCustomerGroups WHERE parentcustomerid IN ( " & SqlValueList(CustomersId) & ") AND  GroupType = 1 ) "
        End If

        strSQL &= " ORDER BY Name ASC"

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Returns the centers of final groups, narrowed by two independent filters that are joined
    ''' with AND. A ParentCustomerGroupId other than -1 keeps groups whose parent customer belongs
    ''' to that customer group. ParentCustomerIds either lists the parent customer ids or, when it
    ''' contains "-1", allows every final group. For example, (5, "-1") gives the centers of final
    ''' groups whose parents are customers of group 5.
    ''' </summary>
    Public Function GetFinalCustomersSubGroups(ByVal ParentCustomerGroupId As Integer, ByVal ParentCustomerIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "SELECT tblCustomers.* FROM tblCustomers INNER JOIN  tblCustomerGroupsAndCenters ON tblCustomers.CustomerId = tblCustomerGroupsAndCenters.CenterId "
        ' WHERE 1=1 lets each optional filter below start with AND, whichever of them are added.
        strSQL &= " WHERE 1=1 "
        If Not (ParentCustomerGroupId = -1) Then
            strSQL &= " AND tblCustomerGroupsAndCenters.GroupId IN (SELECT  GroupId FROM tblCustomerGroups WHERE Parentcustomerid IN ((SELECT CustomerId FROM tblCUstomers WHERE CustomerGroupId = " & ParentCustomerGroupId.ToString() & ")) AND  GroupType = 1) "
        End If

        If ParentCustomerIds.Contains("-1") Then
            strSQL &= " AND tblCustomerGroupsAndCenters.GroupId IN (Select GroupId FROM TblCustomerGroups WHERE  GroupType = 1)"
        Else
            strSQL &= " AND tblCustomerGroupsAndCenters.GroupId IN (Select GroupId FROM TblCustomerGroups WHERE parentcustomerid IN ( " & SqlValueList(ParentCustomerIds) & ") AND  GroupType = 1 ) "
        End If

        strSQL &= " ORDER BY Name ASC"

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' This is the store-level form of GetFinalCustomersSubGroups and filters on the customer's own
    ''' CustomerGroupId. A CustomerSubGroupId other than "-1" also limits rows to stores linked to
    ''' the listed centers. The UNION always adds the customers whose ids appear in
    ''' CustomerSubGroupId, so "-1" adds a lookup of CustomerId -1. Unlike UNION ALL, UNION removes
    ''' duplicate rows, and the final ORDER BY sorts the whole union.
    ''' </summary>
    Public Function GetFinalCustomersFiltered(ByVal CustomerGroupId As Integer, ByVal ParentCustomerIds As String, ByVal CustomerSubGroupId As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "  SELECT tblCustomers.* FROM tblCustomers LEFT OUTER JOIN tblCustomerCentersAndStores ON tblCustomers.CustomerId = tblCustomerCentersAndStores.StoreId "

        strSQL &= " WHERE 1=1 "
        If Not (CustomerGroupId = -1) Then
            strSQL &= " AND tblCustomers.CustomerGroupId IN (SELECT  GroupId FROM tblCustomerGroups WHERE Parentcustomerid IN ((SELECT CustomerId FROM tblCUstomers WHERE CustomerGroupId = " & CustomerGroupId.ToString() & ")) AND  GroupType = 1) "
        End If

        If ParentCustomerIds.Contains("-1") Then
            strSQL &= " AND tblCustomers.CustomerGroupId IN (Select GroupId FROM TblCustomerGroups WHERE  GroupType = 1)"
        Else
            strSQL &= " AND tblCustomers.CustomerGroupId IN (Select GroupId FROM TblCustomerGroups WHERE parentcustomerid IN ( " & SqlValueList(ParentCustomerIds) & ") AND  GroupType = 1 ) "
        End If

        If (CustomerSubGroupId <> "-1") Then
            strSQL &= " AND tblCustomerCentersAndStores.CenterId IN ( " & SqlValueList(CustomerSubGroupId) & ")"
        End If

        strSQL &= " UNION SELECT * FROM tblCustomers WHERE CustomerId IN ( " & SqlValueList(CustomerSubGroupId) & ")"

        strSQL &= " ORDER BY Name ASC "

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' This follows the same steps as GetFinalCustomersFiltered but takes a single integer center
    ''' id. That id is appended through ToString both in the center filter and in the unioned
    ''' customer lookup.
    ''' </summary>
    Public Function GetCustomersInFinalCustomerGroups(ByVal CustomerGroupId As Integer, ByVal ParentCustomerIds As String, ByVal CustomerSubGroupId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT tblCustomers.* FROM tblCustomers LEFT OUTER JOIN tblCustomerCentersAndStores ON tblCustomers.CustomerId = tblCustomerCentersAndStores.StoreId "

        strSQL &= " WHERE 1=1 "
        If Not (CustomerGroupId = -1) Then
            strSQL &= " AND tblCustomers.CustomerGroupId IN (SELECT  GroupId FROM tblCustomerGroups WHERE Parentcustomerid IN ((SELECT CustomerId FROM tblCUstomers WHERE CustomerGroupId = " & CustomerGroupId.ToString() & ")) AND  GroupType = 1) "
        End If

        If ParentCustomerIds.Contains("-1") Then
            strSQL &= " AND tblCustomers.CustomerGroupId IN (Select GroupId FROM TblCustomerGroups WHERE  GroupType = 1)"
        Else
            strSQL &= " AND tblCustomers.CustomerGroupId IN (Select GroupId FROM TblCustomerGroups WHERE parentcustomerid IN ( " & SqlValueList(ParentCustomerIds) & ") AND  GroupType = 1 ) "
        End If

        If (CustomerSubGroupId <> "-1") Then
            strSQL &= " AND tblCustomerCentersAndStores.CenterId = " & CustomerSubGroupId.ToString
        End If

        strSQL &= " UNION SELECT * FROM tblCustomers WHERE CustomerId = " & CustomerSubGroupId.ToString

        strSQL &= " ORDER BY Name ASC "

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns customers linked as stores. The store link must match the group-and-center row on
    ''' both GroupId and CenterId. GroupIds and CustomersIds must both pass SqlValueList. For
    ''' example, GroupIds "1,2" with CustomersIds "10" returns the stores under center 10 in groups
    ''' 1 or 2. SELECT * returns the columns of all three joined tables.
    ''' </summary>
    Public Function GetCustomerStores(ByVal GroupIds As String, ByVal CustomersIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM TblCustomers INNER JOIN  TblCustomerCentersAndStores on TblCustomers.CustomerId = StoreId "
        strSQL &= " INNER JOIN TblCustomerGroupsAndCenters ON TblCustomerCentersAndStores.GroupId = TblCustomerGroupsAndCenters.GroupId AND "
        strSQL &= " TblCustomerCentersAndStores.CenterId = TblCustomerGroupsAndCenters.CenterId "

        strSQL &= " WHERE TblCustomerGroupsAndCenters.GroupId IN (" & SqlValueList(GroupIds) & ") AND TblCustomerGroupsAndCenters.CenterId IN (" & SqlValueList(CustomersIds) & ")"

        strSQL &= " ORDER BY TblCustomers.Name ASC"

        Return GetDataTable(strSQL)

    End Function


    Public Function GetEDIVendorAccounts() As DataTable
        Dim strSQL As String

        ' Returns every EDI internal vendor account with no filter or ordering.
        strSQL = "SELECT * FROM tblEDIInternalVendorAccounts"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns True when the customer belongs to a group whose EdiTradingPartnerId exists in
    ''' tblEDITradingPartners. Any error inside Try sets the count to 0, so a failed query also
    ''' returns False. The connection is opened before Try, so a failure to open it propagates to
    ''' the caller.
    ''' </summary>
    Public Function IsCustomerEDITradingPartner(ByVal CustomerId As Integer) As Boolean
        Dim objConnection As New SqlConnection(Me._conn)
        Dim objCommand As New SqlCommand()
        Dim nCustomers As Integer = 0
        Dim isCustomerEdit As Boolean = False


        objConnection.Open()
        objCommand.Connection = objConnection

        Try
            objCommand.CommandText = " SELECT COUNT (*) FROM tblCustomers WHERE CustomerGroupId IN "

            objCommand.CommandText += "(SELECT GroupId FROM tblCustomerGroups WHERE EdiTradingPartnerId IN "
            objCommand.CommandText += " (SELECT EdiTradingPartnerId FROM tblEDITradingPartners)) AND CustomerId = " & CustomerId.ToString()

            ' COUNT(*) always yields exactly one row, so the value here is a number and is never
            ' Nothing.
            nCustomers = CInt(objCommand.ExecuteScalar())

        Catch Ex As Exception
            nCustomers = 0
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        If nCustomers = 0 Then
            isCustomerEdit = False
        Else
            isCustomerEdit = True
        End If
        Return isCustomerEdit
    End Function

    ''' <summary>Gets only the basic info of the Customers</summary>
    Public Function GetCustomersBasicInfo(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT CustomerId, AccountNumber, Name, CustomerGroupId, OwnerCompanyId FROM tblCustomers WHERE CompanyId = " & CompanyId.ToString
        strSQL &= SqlOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL, 1000)

    End Function


    ''' <summary>
    ''' Gets the Customers of the parent company filtered by Customer
    ''' </summary>
    ''' <param name="CompanyId">The id of the parent company</param>
    Public Function GetSalePersonCustomersBasicInfo(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer) As DataTable
        ' With SalesPersonId -1, all of the company's customers are returned. Otherwise a customer
        ' qualifies when this person is its SalesPersonId or is linked to it as a UserId in
        ' tblCustomersAndUsers.
        Dim strSQL As String

        strSQL = "  SELECT CustomerId, AccountNumber, Name, CustomerGroupId, OwnerCompanyId FROM tblCustomers "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        If SalesPersonId <> -1 Then
            ' The parentheses around the OR keep the CompanyId condition applied to both
            ' alternatives.
            strSQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            strSQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString() & ")) "
        End If
        strSQL &= " ORDER BY Name"

        Return GetDataTable(strSQL, 1000)

    End Function

    ''' <summary>
    ''' Returns the customer's StoreCategory. When no row matches, ExecuteScalar gives Nothing, and
    ''' the result is Nothing. Any exception, including a failed conversion of the scalar, is caught
    ''' and also produces Nothing.
    ''' </summary>
    Public Function GetCustomerStoreCategory(ByVal CustomerId As Integer) As Integer?
        Dim objConnection As New SqlConnection(Me._conn)
        Dim objCommand As New SqlCommand()
        Dim StoreCategory As Integer?

        objConnection.Open()
        objCommand.Connection = objConnection
        Try
            objCommand.CommandText = " SELECT StoreCategory FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString()

            StoreCategory = CType(objCommand.ExecuteScalar, Integer?)

        Catch Ex As Exception
            StoreCategory = Nothing
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return StoreCategory
    End Function

    ''' <summary>The customer's shipping label type (tblCustomers.ShippingLabelTypeId), -1 when the customer has none.</summary>
    Public Function GetShippingLabelTypeId(ByVal CustomerId As Integer) As Integer
        ' The Using block disposes both the connection and the command even when ExecuteScalar
        ' throws, and errors propagate to the caller. The customer id is passed as a parameter.
        Using objConnection As New SqlConnection(Me._conn), objCommand As New SqlCommand("SELECT ShippingLabelTypeId FROM tblCustomers WHERE CustomerId = @CustomerId", objConnection)
            objCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            objConnection.Open()
            Dim Value As Object = objCommand.ExecuteScalar()
            ' A missing row (Nothing) and a NULL column (DBNull) both map to -1.
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return -1
            Return CInt(Value)
        End Using
    End Function

    ''' <summary>The variance days set on the customer's recipe identifier for the slot, Nothing when none is set.</summary>
    Public Function GetVarianceDaysRecipeIdentifier(ByVal CustomerId As Integer, ByVal Slot As String) As Integer?
        ' A Nothing slot is passed as String.Empty rather than as a null parameter. TOP 1 has no
        ' ORDER BY, so when several rows match, which one is returned is not specified.
        Dim dt As DataTable = FillDataTable("SELECT TOP 1 VarianceDays FROM tblCustomerRecipeIdentifiers WHERE CustomerId = @CustomerId AND Slot = @Slot AND VarianceDays IS NOT NULL",
                                           New SqlParameter("@CustomerId", CustomerId), New SqlParameter("@Slot", If(Slot, String.Empty)))
        If dt.Rows.Count = 0 Then Return Nothing
        Return CInt(dt.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Gets the CustomerGroups CalendarPeriods that are linked to a particular Year
    ''' </summary>
    ''' <param name="Year">The year by which the data will be filtered</param>
    Public Function GetCustomerGroupsCalendarPeriods(ByVal Year As Integer, ByVal CustomerGroup As Integer) As DataTable
        Dim sql As String

        ' Returns the distinct period ids and end dates of one group's calendar for the given
        ' year, earliest DateTo first.
        sql = "SELECT DISTINCT PeriodId, DateTo FROM tblCustomerGroupsCalendar"
        sql = sql & "  WHERE Year = " & Year.ToString & " AND CustomerGroupid=" & DataManagerCommon.FormatSQLString(CustomerGroup)
        sql &= "  ORDER BY DateTo ASC "

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Gets the CustomerGroups CalendarPeriodsByid
    ''' </summary>
    ''' <param name="PeriodId">The period id</param>
    Public Function GetCustomerGroupsCalendarPeriod(ByVal CustomerGroup As Integer, ByVal PeriodId As Integer) As DataTable
        Dim sql As String

        ' Returns every column of the calendar rows for one group and period, ordered by DateTo.
        sql = "SELECT *  FROM tblCustomerGroupsCalendar"
        sql = sql & "  WHERE customerGroupId = " & CustomerGroup.ToString & " AND PeriodId=" & DataManagerCommon.FormatSQLString(PeriodId)
        sql &= "  ORDER BY DateTo ASC "

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Gets the Customers that don't belong to any of the AllocationSubgroups that are linked to a 
    ''' particular CustomerGroup
    ''' </summary>
    ''' <param name="CustomerGroupId">The customer group by which the data will be filtered</param>
    Public Function GetCustomersNotInAllocationSubGroups(ByVal CustomerGroupId As Integer) As DataTable

        Dim strSQL As String

        ' Keeps the group's customers that are not listed in any allocation subgroup belonging to
        ' that same group.
        strSQL = "SELECT CustomerId, AccountNumber, Name, CustomerGroupId, OwnerCompanyId FROM tblCustomers WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND "
        strSQL &= "CustomerId NOT IN (SELECT CustomerId FROM tblAllocationSubGroupCustomers INNER JOIN tblAllocationSubGroups ON "
        strSQL &= "tblAllocationSubGroupCustomers.AllocationSubGroupId = tblAllocationSubGroups.AllocationSubGroupId "
        strSQL &= "WHERE tblAllocationSubGroups.CustomerGroupId = " & CustomerGroupId.ToString & ")"

        Return GetDataTable(strSQL)

    End Function

    Private Function GetStateNameById(ByVal StateId As Integer) As String

        Dim strSQL As String
        Dim dt As DataTable

        ' ISNULL turns a NULL state name into empty text. Rows(0) throws when no state has this
        ' id.
        strSQL = "SELECT ISNULL(Name,'') AS NAME FROM tblStates WHERE StateId = " + StateId.ToString.Trim

        Return GetDataTable(strSQL).Rows(0)("NAME").ToString.Trim
    End Function

    ''' <summary>Gets only the basic info of the Customers</summary>
    Public Function GetCustomersBasicInfoSSO(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String, ByVal CustomerGroupIds As String) As DataTable

        Dim strSQL As String
        Dim dt As DataTable

        ' First looks for active (StatusId 1) company customers in the listed groups.
        ' CustomerGroupIds must pass SqlValueList.
        strSQL = "SELECT CustomerId, AccountNumber, Name, CustomerGroupId, OwnerCompanyId FROM tblCustomers WHERE CompanyId = " & CompanyId.ToString & " AND StatusId=1"
        strSQL &= " AND CustomerGroupId in(" + SqlValueList(CustomerGroupIds) + ")"
        strSQL &= SqlOrderBy(SortBy, SortMode)

        dt = GetDataTable(strSQL, 1000)

        ' When no customer matches, the method falls back to active company customers that have no
        ' group. For example, if group 7 has no active customers, the call returns the ungrouped
        ' ones. Both queries apply the same validated sort.
        If dt.Rows.Count.Equals(0) Then
            strSQL = "SELECT CustomerId, AccountNumber, Name, CustomerGroupId, OwnerCompanyId FROM tblCustomers WHERE CompanyId = " & CompanyId.ToString & " AND StatusId=1"
            strSQL &= " AND CustomerGroupId is NULL"
            strSQL &= SqlOrderBy(SortBy, SortMode)
            dt = GetDataTable(strSQL, 1000)
        End If

        Return dt

    End Function

    Public Function getStockCustomerRecipeIdentifiers(ByVal RecipeId As Integer, ByVal CustomerId As Integer) As Integer

        Dim strSQL As String
        Dim dt As DataTable
        ' Rows with CustomerId IS NULL are group-level identifiers for the customer's group. The
        ' method returns the Stock of the first matching row, or 0 when the recipe has none.
        strSQL = "SELECT * FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = "
        strSQL &= " (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString() & ") "
        strSQL &= " AND CustomerId IS NULL AND RecipeId = " & RecipeId.ToString()

        dt = GetDataTable(strSQL)
        Dim Stock As Integer = 0
        If Not dt Is Nothing AndAlso dt.Rows.Count() > 0 Then
            Stock = dt.Rows(0)("Stock").ToString()
        End If

        Return Stock

    End Function

    Public Function IsActivateRecipeId(ByVal CustomerId As Integer, ByVal RecipeId As Integer) As Boolean
        Dim dt As DataTable
        Dim isActivate As Boolean = False
        Dim strSQL As String

        ' Returns True when the customer's group has at least one group-level identifier row for
        ' this recipe.
        strSQL = " SELECT RecipeId FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = "
        strSQL &= " (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString() & ") "
        strSQL &= " AND CustomerId IS NULL AND RecipeId = " & RecipeId.ToString()

        dt = GetDataTable(strSQL)

        If Not dt Is Nothing AndAlso dt.Rows.Count() > 0 Then
            isActivate = True
        End If

        Return isActivate

    End Function

    Public Function GetRecipeIdByItemNumber(ByVal CustomerId As Integer, ByVal itemNumber As String) As Integer
        Dim dt As DataTable
        Dim RecipeId As Integer = -1
        Dim strSQL As String

        strSQL = " SELECT RecipeId FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = "
        strSQL &= " (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString() & ") "
        ' The item number is quoted with inner quotes doubled. The method returns the RecipeId of
        ' the first matching group-level row, or -1 when there is none.
        strSQL &= " AND CustomerId IS NULL AND ItemNumber = '" & Replace(itemNumber, "'", "''") + "'"

        dt = GetDataTable(strSQL)

        If Not dt Is Nothing AndAlso dt.Rows.Count() > 0 Then
            RecipeId = CInt(dt.Rows(0)("RecipeId").ToString())
        End If

        Return RecipeId

    End Function

    Public Function GetRecipeIdBySlotAndCustomerId(ByVal CustomerId As Integer, ByVal Solt As String) As Integer
        Dim dt As DataTable
        Dim RecipeId As Integer = -1
        Dim strSQL As String

        strSQL = " SELECT RecipeId FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = "
        strSQL &= " (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString() & ") "
        ' The slot is trimmed before comparison. The method returns the first matching RecipeId,
        ' or -1 when there is none.
        strSQL &= " AND CustomerId IS NULL AND Slot = '" & Replace(Solt.Trim(), "'", "''") + "'"

        dt = GetDataTable(strSQL)

        If Not dt Is Nothing AndAlso dt.Rows.Count() > 0 Then
            RecipeId = dt.Rows(0)("RecipeId").ToString()
        End If

        Return RecipeId

    End Function

    ''' <summary>
    ''' Lowers the Stock of the group-level identifier row for each RecipeId(index) by Boxes(index),
    ''' so the two lists are paired by position. For example, Stock 5 with Boxes 7 becomes -2,
    ''' because the UPDATE applies no lower limit. If Boxes is shorter than RecipeId, the index
    ''' error is caught and the method returns False. Each UPDATE runs separately with no
    ''' transaction on this command, so a failure partway through leaves the earlier decrements
    ''' applied. The Object flag is converted to Boolean on return.
    ''' </summary>
    Public Function UpdateStock(RecipeId As List(Of Integer), Boxes As List(Of Integer), ByVal CustomerId As Integer) As Boolean
        Dim IsUpdated As Object = True
        Dim objConnection As New SqlConnection(Me._conn)
        Dim objCommand As New SqlCommand()

        objConnection.Open()
        objCommand.Connection = objConnection

        Try
            For index = 0 To RecipeId.Count - 1
                objCommand.CommandText = " UPDATE tblCustomerRecipeIdentifiers SET Stock = Stock - " & Boxes(index).ToString() & " "
                objCommand.CommandText &= " WHERE CustomerGroupId =  (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString() & ")  "
                objCommand.CommandText &= " AND CustomerId IS NULL AND RecipeId = " & RecipeId(index).ToString()
                objCommand.ExecuteNonQuery()
            Next
        Catch e As Exception
            IsUpdated = False
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return IsUpdated
    End Function


    Public Function GetCustomerId(ByVal AccountNumber As String) As Integer
        Dim strSQL As String
        ' The argument is trimmed on both sides, while the stored number is only left-trimmed
        ' through LTRIM, so stored trailing spaces still matter.
        strSQL = "SELECT CustomerId FROM tblCustomers WHERE LTRIM(AccountNumber) = '" & Replace(AccountNumber.Trim(), "'", "''") & "'"

        Dim CustomerId As Integer = CInt(GetScalar(strSQL).ToString)
        Return CustomerId
    End Function

    Public Function GetCustomerIds(ByVal AccountNumbers As String) As List(Of Integer)
        Dim CustomerIds As New List(Of Integer)
        Dim strSQL As String
        ' AccountNumbers must pass SqlValueList, so text values need quotes, as in "'A1','B2'".
        ' Unmatched numbers are left out, and the ids come back in the order the database returns
        ' them.
        strSQL = "SELECT CustomerId FROM tblCustomers WHERE AccountNumber IN(" & SqlValueList(AccountNumbers.Trim()) & ")"
        Dim DT As DataTable = GetDataTable(strSQL)

        For Each Row As DataRow In DT.Rows
            CustomerIds.Add(CInt(Row("CustomerId").ToString))
        Next
        Return CustomerIds
    End Function

    Public Function GetCustomerRecipeIdentifiersDataTableByCustomerGroup(ByVal CustomerGroupId As Integer) As DataTable
        Dim strSQL As String
        ' Returns the group-level rows (CustomerId IS NULL) of the identifier view for one
        ' customer group.
        strSQL = "SELECT *  FROM qryCustomerRecipeIdentifiers WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"
        Return GetDataTable(strSQL)
    End Function

    Public Function GetActiveCustomers(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer) As DataTable
        Dim strSQL As String

        ' Returns active customers from the qryCustomers view, using the same sales-person filter
        ' as GetSalePersonCustomersBasicInfo.
        strSQL = "  SELECT * FROM qryCustomers "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString & " AND StatusId = 1"
        If SalesPersonId <> -1 Then
            strSQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            strSQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString() & ")) "
        End If
        strSQL &= " ORDER BY Name"

        Return GetDataTable(strSQL, 1000)

    End Function

    Public Function GetActiveCustomers(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM qryCustomers WHERE CompanyId = " + CompanyId.ToString() + " AND StatusId = 1 "
        strSQL &= SqlOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL, 1000)

    End Function

    Public Function GetActiveCustomersByGroupIds(ByVal CompanyId As Integer, ByVal CustomerGroupIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "SELECT DISTINCT * FROM qryCustomers WHERE CompanyId = " + CompanyId.ToString() + " AND StatusId = 1 "
        ' An empty or "-1" list skips the group filter. Nothing also skips it, because VB string
        ' comparison treats Nothing as equal to "". DISTINCT removes duplicate rows from the view.
        If CustomerGroupIds <> "" And CustomerGroupIds <> "-1" Then
            strSQL &= " AND GroupId IN (" & SqlValueList(CustomerGroupIds) & ")"
        End If
        strSQL &= SqlOrderBy(SortBy, SortMode)
        Return GetDataTable(strSQL)
    End Function

    Public Function GetInvoicingUnitOfMeasure(ByVal CustomerId As Integer) As String

        Dim InvoicingUnitOfMeasure As String
        ' Returns the trimmed value, or "" when the column is NULL. The result stays Nothing when
        ' the customer has no row or when the query throws.
        Dim strSql As String = " SELECT InvoicingUnitOfMeasure FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString()
        Dim dt As DataTable

        Try
            dt = GetDataTable(strSql)
            If dt.Rows.Count > 0 Then
                InvoicingUnitOfMeasure = dt.Rows(0)("InvoicingUnitOfMeasure").ToString.Trim
            End If
        Catch ex As Exception
            InvoicingUnitOfMeasure = Nothing
        End Try

        Return InvoicingUnitOfMeasure
    End Function

    Public Function GetComboInvoicingUnitOfMeasure(ByVal CustomerId As Integer) As String

        Dim ComboInvoicingUnitOfMeasure As String
        ' Follows the same rules as GetInvoicingUnitOfMeasure, applied to the
        ' ComboInvoicingUnitOfMeasure column.
        Dim strSql As String = " SELECT ComboInvoicingUnitOfMeasure FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
        Dim dt As DataTable

        Try
            dt = GetDataTable(strSql)
            If dt.Rows.Count > 0 Then
                ComboInvoicingUnitOfMeasure = dt.Rows(0)("ComboInvoicingUnitOfMeasure").ToString.Trim
            End If
        Catch ex As Exception
            ComboInvoicingUnitOfMeasure = Nothing
        End Try

        Return ComboInvoicingUnitOfMeasure
    End Function

    ''' <summary>Gets only the basic info of the Facility</summary>
    Public Function GetFacilities() As DataTable

        ' The Name column reads "Code - Name" when the name is not blank after RTRIM, and just the
        ' code otherwise. For example, code F1 with name North gives "F1 - North". A NULL name
        ' also falls to the ELSE branch, because the comparison is not true. ShortName carries the
        ' raw name.
        Dim strSQL As String = " SELECT Code,FacilityId, CASE WHEN RTRIM(Name) <> '' THEN code+ ' - ' + Name ELSE Code END AS Name , Name As ShortName FROM tblfacilities "
        Dim dt As DataTable

        Try
            dt = GetDataTable(strSQL)
        Catch ex As Exception
            Throw ex
        End Try

        Return dt

    End Function

    Public Function GetHeadquarters() As DataTable
        ' Returns the groups that have both a GroupId and a HeadquarterId.
        Dim strSQL As String = "SELECT HeadquarterId, GroupId FROM tblCustomerGroups WHERE GroupId IS NOT NULL and HeadQuarterId IS NOT NULL"
        Dim dt As DataTable
        Try
            dt = GetDataTable(strSQL)
        Catch ex As Exception
            Throw ex
        End Try
        Return dt
    End Function

    Public Function GetSalesPersonIds() As DataTable
        ' Returns one row for each customer, pairing it with its SalesPersonId.
        Dim strSQL As String = "SELECT SalesPersonId, CustomerId FROM tblCustomers"
        Dim dt As DataTable
        Try
            dt = GetDataTable(strSQL)
        Catch ex As Exception
            Throw ex
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Compares the group of the customer that owns the order holding LineId with the group of
    ''' customerId. Both strings must pass SqlValueList before they are used. The result is False
    ''' when either lookup has no row or either group is NULL. For example, if the line's order
    ''' belongs to a customer in group 4 and customer 9 is also in group 4, the result is True.
    ''' </summary>
    Public Function CustomerBelongToCustomerGroup(ByVal customerId As String, ByVal LineId As String) As Boolean
        Dim belongs As Boolean = False
        Try
            Dim strSQL As String = " select tblCustomers.CustomerGroupId from tblOrderlines"
            strSQL &= " inner Join tblOrders on tblOrderLines.orderid = tblOrders.orderid"
            strSQL &= " inner join tblCustomers on tblOrders.CustomerId = tblCustomers.CustomerId"
            strSQL &= " where tblorderLines.LineId = " & SqlValueList(LineId)
            Dim dtLine As DataTable = GetDataTable(strSQL)
            strSQL = "select CustomerGroupId from tblcustomers where customerId = " & SqlValueList(customerId)
            Dim dtCustomer As DataTable = GetDataTable(strSQL)
            If dtLine.Rows.Count > 0 Then
                If dtCustomer.Rows.Count > 0 Then
                    ' AndAlso runs both null checks first, so the equality is only evaluated on
                    ' two non-null values.
                    If Not IsDBNull(dtLine.Rows(0)("CustomerGroupId")) AndAlso Not IsDBNull(dtCustomer.Rows(0)("CustomerGroupId")) AndAlso dtLine.Rows(0)("CustomerGroupId") = dtCustomer.Rows(0)("CustomerGroupId") Then
                        belongs = True
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return belongs
    End Function

    Public Function GetBllByGroupId(ByVal CompanyId As Integer, ByVal GroupId As Integer) As DataTable
        Dim strSQL As String = "  SELECT * FROM "
        ' The RIGHT JOIN keeps every BillToId of the group's company customers, even when no
        ' customer has that id, in which case BillId is NULL and Name is '-'. GROUP BY then
        ' collapses several customers sharing one bill-to into a single row.
        strSQL &= "(SELECT Cus.Customerid AS BillId ,ISNULL(Cus.Name,'-') AS Name FROM qryCustomers Cus RIGHT JOIN "
        strSQL &= "(SELECT BillToId FROM qryCustomers "
        strSQL &= "WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND GroupId =  " & GroupId.ToString
        strSQL &= ") AS Bill ON Cus.CustomerId= Bill.BillToId GROUP BY Cus.Customerid,Cus.Name ) BILL ORDER BY Name"
        Return GetDataTable(strSQL)
    End Function

    Public Function GetPhoneByCustomer(ByVal CustomerId As Integer) As DataTable
        Dim strSQL As String = "SELECT * FROM tblCustomerPhones WHERE CustomerId = " & CustomerId.ToString()
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Replaces the customer's phone numbers by deleting them all and then inserting the
    ''' PhoneNumber of each row in dt. Both steps run on the caller's command, so a caller
    ''' transaction covers them.
    ''' </summary>
    Public Sub SavePhone(ByVal CustomerId As Integer, ByVal dt As DataTable, ByRef Command As SqlCommand)
        Dim strSQL As String
        Try
            ''Deletes
            strSQL = "DELETE FROM tblCustomerPhones WHERE CustomerId = " & CustomerId.ToString()
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            ''Inserts
            For Each dr As DataRow In dt.Rows
                strSQL = "INSERT INTO tblCustomerPhones (CustomerId, PhoneNumber) VALUES(" & CustomerId.ToString() & ", '" & Replace(dr("PhoneNumber").ToString, "'", "''") & "')"
                Command.CommandText = strSQL
                Command.ExecuteNonQuery()
            Next
        Catch ex As Exception
            If Not ex Is Nothing And Not ex.Message Is Nothing And ex.Message.Contains("UNIQUE KEY") Then
                ' A unique-key violation is rethrown with the text between the first "(" and the
                ' last ")" of the database message. For example, a message containing "(abc)"
                ' becomes "The value abc is already assigned."
                Throw New Exception("The value " & ex.Message.Substring(ex.Message.IndexOf("("c) + 1, ex.Message.LastIndexOf(")"c) - ex.Message.IndexOf("("c) - 1) & " is already assigned.")
            Else
                Throw ex
            End If
        End Try
    End Sub

    Public Function ValidateExistsStoreNumber(ByVal CustomerId As Integer, ByVal CustomerCode As String, ByVal CodeTypeId As Integer) As Boolean
        Try
            Dim exists As Boolean = False
            ' Calls the scalar function dbo.ValidateExistsStoreNumber with the id, the quoted code
            ' (inner quotes doubled) and the type id, then converts its result to Boolean. Any
            ' exception is rethrown with Throw, which keeps the original stack trace.
            Dim sql As String = String.Format("SELECT [dbo].[ValidateExistsStoreNumber] ( {0}, '{1}', {2} )", CustomerId.ToString(), Replace(CustomerCode, "'", "''"), CodeTypeId)
            exists = CType(GetScalar(sql), Boolean)

            Return exists
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#End Region

End Class
