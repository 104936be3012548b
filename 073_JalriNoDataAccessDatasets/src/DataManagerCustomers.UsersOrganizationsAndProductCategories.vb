' Reads and writes customer-related data: consolidation points, user links to customers and
' customer groups, shipping and billing addresses, organizations, and customer-group product
' categories and items. Most readers build SQL text by concatenation, optionally add a sort
' through OrderByClause, and hand the text to the inherited GetDataTable. Scalar lookups and
' writes open their own SqlConnection from the inherited ConnectionString, and close and dispose
' it in Finally or through Using. No state is kept between calls, so methods can be called in any
' order. DeleteOrganization is the only method here that wraps its statements in a transaction.
Imports System.Data.SqlClient
Imports JalriNo.Enums

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

	''' <summary>
	''' Selects every column of the consolidation point whose id matches, so the returned table
	''' holds only rows with that id.
	''' </summary>
	Public Function GetConsolidationPoint(ConsolidationPointId As Int32) As DataTable
		Dim sql As String
		sql = "SELECT * FROM tblConsolidationPoints WHERE ConsolidationPointId = " & ConsolidationPointId.ToString
		Return GetDataTable(sql)
	End Function
	''' <summary>
	''' Lists a company's consolidation points. When SortBy is empty no ORDER BY is added, SortMode
	''' is ignored and row order is left to the server.
	''' </summary>
	Public Function GetConsolidationPoints(ByVal CompanyId As Integer,
										 ByVal SortBy As String,
										 ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = "SELECT * FROM tblConsolidationPoints WHERE CompanyId = " & CompanyId.ToString
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function
    ''' <summary>
    ''' Same query as the overload above, with an optional substring filter on Name. An empty Name
    ''' returns every point of the company.
    ''' </summary>
    Public Function GetConsolidationPoints(ByVal CompanyId As Integer,
                                         ByVal Name As String,
                                           ByVal SortBy As String,
                                         ByVal SortMode As String) As DataTable
        Dim dt As New DataTable
        Dim sql As String
        sql = "SELECT * FROM tblConsolidationPoints WHERE CompanyId = " & CompanyId.ToString
        If Name <> "" Then
            ' Single quotes are doubled so the value stays inside the literal, for example O'Hara
            ' becomes O''Hara. The % on both sides makes "ridge" match "Oakridge Depot". Other
            ' LIKE wildcards in Name, such as % or _, are not escaped and keep their wildcard
            ' meaning.
            sql += " AND Name LIKE '%" & Name.Replace("'", "''") & "%' "
        End If
        If SortBy <> "" Then
            sql += OrderByClause(SortBy, SortMode)
        End If
        dt = GetDataTable(sql)
        Return dt
    End Function
	''' <summary>
	''' Lists the users linked to one customer, with the customer name, the user name and the user's
	''' group name.
	''' </summary>
	Public Function GetCustomerUsers(ByVal CustomerId As Integer,
                                    ByVal SortBy As String,
                                    ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = "SELECT tblCustomersAndUsers.CustomerId, tblCustomersAndUsers.UserId, qryCustomers.Name AS Customer"
		sql += ", tblUsers.Name AS CompleteName, tblUsers.UserGroupId, tblUserGroups.Name AS UserGroup"
		sql += " FROM qryCustomers INNER JOIN"
		sql += " tblCustomersAndUsers ON qryCustomers.CustomerId = tblCustomersAndUsers.CustomerId INNER JOIN"
		' The inner joins drop link rows whose customer is absent from qryCustomers or whose user
		' is absent from tblUsers. The left join keeps users with no matching user group, and
		' their UserGroup column comes back NULL.
		sql += " tblUsers ON tblCustomersAndUsers.UserId = tblUsers.UserId LEFT OUTER JOIN"
		' The user-group join also matches CompanyId, so a UserGroupId only resolves within the
		' user's own company.
		sql += " tblUserGroups ON tblUsers.UserGroupId = tblUserGroups.UserGroupId AND tblUsers.CompanyId = tblUserGroups.CompanyId"
		sql += " WHERE tblCustomersAndUsers.CustomerId =" & CustomerId.ToString
		' In VB, a SortBy of Nothing also compares equal to "", so OrderByClause never receives
		' Nothing from these callers.
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function

	''' <summary>
	''' Lists the users linked to one customer group. The joins follow the same rules as
	''' GetCustomerUsers, but no customer name column is returned.
	''' </summary>
	Public Function GetCustomerGroupUsers(ByVal CustomerGroupId As Integer,
										   ByVal SortBy As String,
										   ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = " SELECT tblCustomerGroupsUsers.CustomerGroupId, tblCustomerGroupsUsers.UserId, tblUsers.Name AS CompleteName, tblUsers.UserGroupId, "
		sql += " tblUserGroups.Name AS UserGroup"
		sql += " FROM tblCustomerGroupsUsers INNER JOIN"
		sql += " tblUsers ON tblCustomerGroupsUsers.UserId = tblUsers.UserId LEFT OUTER JOIN"
		sql += " tblUserGroups ON tblUsers.UserGroupId = tblUserGroups.UserGroupId AND tblUsers.CompanyId = tblUserGroups.CompanyId"
		sql += " WHERE tblCustomerGroupsUsers.CustomerGroupId = " & CustomerGroupId.ToString
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function
	''' <summary>
	''' Works in the reverse direction: lists every customer group that one user belongs to, adding
	''' the group's Name and GroupId to the user columns.
	''' </summary>
	Public Function GetCustomerGroupByUsers(ByVal UserId As Integer,
									   ByVal SortBy As String,
									   ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = " SELECT tblCustomerGroupsUsers.CustomerGroupId, tblCustomerGroupsUsers.UserId, tblUsers.Name AS CompleteName, tblUsers.UserGroupId, "
		sql += "  tblUserGroups.Name AS UserGroup, tblCustomerGroups.Name, tblCustomerGroups.GroupId"
		sql += " FROM tblCustomerGroupsUsers INNER JOIN"
		sql += " tblUsers ON tblCustomerGroupsUsers.UserId = tblUsers.UserId INNER JOIN"
		' Because this is an inner join, links pointing to a GroupId that is absent from
		' tblCustomerGroups are left out of the result.
		sql += "  tblCustomerGroups ON tblCustomerGroupsUsers.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN"
		sql += " tblUserGroups ON tblUsers.UserGroupId = tblUserGroups.UserGroupId AND tblUsers.CompanyId = tblUserGroups.CompanyId"
		sql += " WHERE tblCustomerGroupsUsers.UserId = " & UserId.ToString
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function

	''' <summary>
	''' Returns the company's users with UserGroupId 2 that are not yet linked to the given
	''' customer, such as candidates for an assignment list.
	''' </summary>
	Public Function GetSalePersonAvailables(ByVal CompanyId As Integer,
                                    ByVal CustomerId As Integer,
                                    ByVal SortBy As String,
                                    ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = "SELECT * FROM qryUsers WHERE CompanyId = " & CompanyId.ToString
		sql += " AND UserGroupId = 2 "
		' A CustomerId of -1 skips the exclusion, so every UserGroupId 2 user of the company is
		' returned.
		If CustomerId <> -1 Then
			sql += " AND UserId NOT IN (SELECT UserId FROM tblCustomersAndUsers WHERE CustomerId = " & CustomerId.ToString & ")"
		End If
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function
	''' <summary>
	''' Same as GetSalePersonAvailables, but it excludes users already linked to the customer group
	''' instead of to a customer. A CustomerGroupId of -1 disables the exclusion.
	''' </summary>
	Public Function GetSalePersonAvailablesCustomerGroup(ByVal CompanyId As Integer,
								ByVal CustomerGroupId As Integer,
								ByVal SortBy As String,
								ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = "SELECT * FROM qryUsers WHERE CompanyId = " & CompanyId.ToString
		sql += " AND UserGroupId = 2 "
		If CustomerGroupId <> -1 Then
			sql += " AND UserId NOT IN (SELECT UserId FROM tblCustomerGroupsUsers WHERE CustomerGroupId = " & CustomerGroupId.ToString & ")"
		End If
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function
	''' <summary>
	''' Like GetSalePersonAvailablesCustomerGroup, but without the UserGroupId filter, so users of
	''' every group in the company are candidates.
	''' </summary>
	Public Function GetAllUsersAvailablesCustomerGroup(ByVal CompanyId As Integer,
								ByVal CustomerGroupId As Integer,
								ByVal SortBy As String,
								ByVal SortMode As String) As DataTable
		Dim dt As New DataTable
		Dim sql As String
		sql = "SELECT * FROM qryUsers WHERE CompanyId = " & CompanyId.ToString
		If CustomerGroupId <> -1 Then
			sql += " AND UserId NOT IN (SELECT UserId FROM tblCustomerGroupsUsers WHERE CustomerGroupId = " & CustomerGroupId.ToString & ")"
		End If
		If SortBy <> "" Then
			sql += OrderByClause(SortBy, SortMode)
		End If
		dt = GetDataTable(sql)
		Return dt
	End Function
	''' <summary>
	''' Returns the GroupId of the customer's first row in qryCustomersAndGroups. When no row
	''' exists, ExecuteScalar gives Nothing and the assignment to the Integer leaves 0. A NULL
	''' GroupId cannot convert to Integer, and that exception is rethrown.
	''' </summary>
	Public Function GetGroupCustomer(ByVal CustomerId As Integer) As Integer
		Dim sqlconnect As New SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlCommand
		Dim sql As String
		Dim result As Integer
		sql = "SELECT GroupId FROM qryCustomersAndGroups WHERE CustomerId = " & CustomerId.ToString
		Try
			sqlconnect.Open()
			sqlcommand.Connection = sqlconnect
			sqlcommand.CommandType = CommandType.Text
			sqlcommand.CommandText = sql
			result = sqlcommand.ExecuteScalar
		Catch ex As Exception
			Throw ex
		Finally
			sqlconnect.Close()
			sqlcommand.Dispose()
			sqlconnect.Dispose()
		End Try
		Return result
	End Function
	''' <summary>
	''' Returns a group's HeadquarterId, mapping a NULL column to -1. When the group does not exist,
	''' ExecuteScalar returns Nothing, which is not DBNull, so Nothing converts to 0. For example,
	''' an existing group with no headquarter returns -1, while an unknown GroupId returns 0.
	''' </summary>
	Public Function GetHeadquarterId(ByVal GroupId As Integer) As Integer
		Dim sqlconnect As New SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlCommand
		Dim sql As String
		Dim result As Object
		sql = "SELECT HeadquarterId FROM tblCustomerGroups WHERE GroupId = " & GroupId.ToString
		Try
			sqlconnect.Open()
			sqlcommand.Connection = sqlconnect
			sqlcommand.CommandType = CommandType.Text
			sqlcommand.CommandText = sql
			result = sqlcommand.ExecuteScalar
		Catch ex As Exception
			Throw ex
		Finally
			sqlconnect.Close()
			sqlconnect.Dispose()
			sqlcommand.Dispose()
		End Try
		If result Is DBNull.Value Then
			Return -1
		Else
			Return result
		End If
	End Function
	''' <summary>
	''' Reports whether any customer other than IgnoreCustomerId already uses the account number.
	''' Pass -1 when checking a new customer. When editing, pass the edited customer's own id so its
	''' current number does not count as a duplicate.
	''' </summary>
	Public Function ExistAccountNumber(ByVal AccountNumber As String,
									   ByVal IgnoreCustomerId As Integer) As Boolean
		Dim sqlconnect As New SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlCommand
		Dim sql As String = ""
		Dim result As Boolean = False
        sql = " SELECT CustomerId FROM tblCustomers WHERE AccountNumber = " & DataManagerGeneral.FormatSQLString(AccountNumber.ToString)
		If IgnoreCustomerId <> -1 Then
			sql += " AND CustomerId <> " & IgnoreCustomerId.ToString
		End If
		Try
			sqlconnect.Open()
			sqlcommand.Connection = sqlconnect
			sqlcommand.CommandText = sql
			' Any returned row counts as a match. ExecuteScalar gives Nothing only when no
			' customer matched.
			If Not sqlcommand.ExecuteScalar Is Nothing Then
				result = True
			Else
				result = False
			End If
		Catch ex As Exception
			Throw ex
		Finally
			sqlconnect.Close()
			sqlcommand.Dispose()
			sqlconnect.Dispose()
		End Try
		Return result
	End Function


    ''' <summary>
    ''' Starts at 1 and falls back to 1 on any query or conversion error. For example, a NULL
    ''' ShippingLabelsQuantity fails the DBNull-to-Integer conversion and returns 1. An unknown
    ''' customer gives Nothing, which converts to 0.
    ''' </summary>
    Public Function GetShippingLabelsQuantity(ByVal CustomerId As Integer) As Integer
        Dim result As Integer = 1
        Dim sql As String = "SELECT ShippingLabelsQuantity FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
        Dim sqlcommand As New SqlCommand(sql, New SqlConnection(ConnectionString))
        ' Open runs before the Try, so a connection failure propagates to the caller instead of
        ' returning the default of 1.
        sqlcommand.Connection.Open()
        Try
            result = sqlcommand.ExecuteScalar
        Catch ex As Exception
            result = 1
        Finally
            sqlcommand.Connection.Close()
            sqlcommand.Connection.Dispose()
            sqlcommand.Dispose()
        End Try
        Return result
    End Function

	''' <summary>
	''' Builds the customer's shipping address from qryCustomers, or returns Nothing when the
	''' customer is not found. Each text field is trimmed, and a NULL column becomes "", so callers
	''' never see DBNull.
	''' </summary>
	Public Function GetShippingAddress(ByVal CustomerId As Integer) As DataManagerCompanies.Address
		Dim result As DataManagerCompanies.Address
		Dim sql As String
		Dim dt As New DataTable
		Dim dt1 As New DataTable
		sql = "SELECT * FROM qryCustomers WHERE CustomerId = " & CustomerId.ToString
		dt = GetDataTable(sql)
		If dt.Rows.Count = 0 Then
			Return Nothing
		End If
		Dim dr As DataRow = dt.Rows(0)
		result = New DataManagerCompanies.Address
		If dr.Item("Name") IsNot DBNull.Value Then
			result.Name = CStr(dr.Item("Name")).Trim
		Else
			result.Name = ""
		End If
		If dr.Item("AccountNumber") IsNot DBNull.Value Then
			result.AccountNumber = CStr(dr.Item("AccountNumber")).Trim
		Else
			result.AccountNumber = ""
		End If
		If dr.Item("Address") IsNot DBNull.Value Then
			result.Street = CStr(dr.Item("Address")).Trim
		Else
			result.Street = ""
		End If


		If dr.Item("City") IsNot DBNull.Value Then
			result.City = CStr(dr.Item("City")).Trim
		Else
			result.City = ""
		End If

		If dr.Item("State") IsNot DBNull.Value Then
			result.State = CStr(dr.Item("State")).Trim
		Else
			result.State = ""
		End If

		If dr.Item("StateCode") IsNot DBNull.Value Then
			result.StateCode = CStr(dr.Item("StateCode")).Trim
		Else
			result.StateCode = ""
		End If

		If dr.Item("ZipCode") IsNot DBNull.Value Then
			result.ZipCode = CStr(dr.Item("ZipCode")).Trim
		Else
			result.ZipCode = ""
		End If

		If dr.Item("Phone") IsNot DBNull.Value Then
			result.Phone = CStr(dr.Item("Phone")).Trim
		Else
			result.Phone = ""
		End If
		If dr.Item("Fax") IsNot DBNull.Value Then
			result.Fax = CStr(dr.Item("Fax")).Trim
		Else
			result.Fax = ""
		End If
		' Carrier is preset to "" so that a NULL DefaultCarrierId, an unknown carrier id or a NULL
		' carrier name all leave it empty. A found name is trimmed and upper-cased, so " Fast
		' Freight" becomes "FAST FREIGHT".
		result.Carrier = ""
		If dr.Item("DefaultCarrierId") IsNot DBNull.Value Then
			sql = "SELECT [Name] FROM tblCarriers WHERE CarrierId = " & CStr(dr.Item("DefaultCarrierId")).Trim
			dt1 = GetDataTable(sql)
			If dt1.Rows.Count > 0 Then
				If dt1.Rows(0).Item("Name") IsNot DBNull.Value Then
					result.Carrier = CStr(dt1.Rows(0).Item("Name")).Trim.ToUpper
				Else
					result.Carrier = ""
				End If
			End If
		End If
		' Mobile and TollFree are never read from the customer row here and are always returned
		' empty.
		result.Mobile = ""
		result.TollFree = ""
		Return result
	End Function
	''' <summary>
	''' Builds the billing address. Name is taken from the customer's own BillName. When BillToId is
	''' set and that customer exists, every remaining field comes from the bill-to customer's row
	''' instead. Returns Nothing when the customer itself is not found.
	''' </summary>
	Public Function GetBillingAddress(ByVal CustomerId As Integer) As DataManagerCompanies.Address
		Dim result As DataManagerCompanies.Address
		Dim sql As String
		Dim dt As New DataTable
		Dim dt1 As New DataTable
		sql = "SELECT * FROM qryCustomers WHERE CustomerId = " & CustomerId.ToString
		dt = GetDataTable(sql)
		If dt.Rows.Count = 0 Then
			Return Nothing
		End If
		Dim dr As DataRow = dt.Rows(0)
		result = New DataManagerCompanies.Address
		If dr.Item("BillName") IsNot DBNull.Value Then
			result.Name = CStr(dr.Item("BillName")).Trim
		Else
			result.Name = ""
		End If
		If dr.Item("BillToId") IsNot DBNull.Value Then
			sql = "SELECT * FROM qryCustomers WHERE CustomerId = " & dr.Item("BillToId").ToString
			dt1 = GetDataTable(sql)
			If dt1.Rows.Count > 0 Then
				' From here on, dr may point at the bill-to customer. The fields below therefore
				' describe that customer, including CustomerGroup.
				dr = dt1.Rows(0)
			End If
		End If
		' The fallback also applies when BillName is blank after trimming. For example, customer
		' 12 with an empty BillName and BillToId 5 gets customer 5's Name, BillAddress and
		' BillCity.
		If String.IsNullOrEmpty(result.Name) Then
			If dr.Item("Name") IsNot DBNull.Value Then
				result.Name = CStr(dr.Item("Name")).Trim
			Else
				result.Name = ""
			End If
		End If
		If dr.Item("BillAddress") IsNot DBNull.Value Then
			result.Street = CStr(dr.Item("BillAddress")).Trim
		Else
			result.Street = ""
		End If
		If dr.Item("BillCity") IsNot DBNull.Value Then
			result.City = CStr(dr.Item("BillCity")).Trim
		Else
			result.City = ""
		End If
		If dr.Item("BillState") IsNot DBNull.Value Then
			result.State = CStr(dr.Item("BillState")).Trim
		Else
			result.State = ""
		End If
		If dr.Item("BillStateCode") IsNot DBNull.Value Then
			result.StateCode = CStr(dr.Item("BillStateCode")).Trim
		Else
			result.StateCode = ""
		End If
		If dr.Item("BillZipCode") IsNot DBNull.Value Then
			result.ZipCode = CStr(dr.Item("BillZipCode")).Trim
		Else
			result.ZipCode = ""
		End If
		If dr.Item("CustomerGroup") IsNot DBNull.Value Then
			result.CustomerGroup = CStr(dr.Item("CustomerGroup")).Trim
		Else
			result.CustomerGroup = ""
		End If
		' Phone, Fax, Mobile and TollFree are always empty on billing addresses.
		result.Phone = ""
		result.Fax = ""
		result.Mobile = ""
		result.TollFree = ""
		Return result
	End Function

	''' <summary>
	''' Reads the StoreAllocationEnabled flag of the group the customer belongs to, and uses only
	''' the first row if several match. ISNULL turns a NULL flag into 0 (false). A customer with no
	''' group gives Nothing, and CBool(Nothing) is False. Any query error also yields False, but a
	''' failed Open, which runs before the Try, propagates.
	''' </summary>
	Public Function HasStoreAllocationEnabled(ByVal CustomerId As Integer) As Boolean

		Dim sqlconnect As New SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlCommand
		Dim sql As String
		Dim result As Boolean = False
		sql = " SELECT ISNULL(StoreAllocationEnabled, 0) AS StoreAllocationEnabled "
		sql += " FROM tblCustomerGroups INNER JOIN qryGroupsAndCustomers ON "
		sql += " tblCustomerGroups.GroupId = qryGroupsAndCustomers.GroupId "
		sql += " WHERE qryGroupsAndCustomers.CustomerId = " & CustomerId.ToString

		sqlconnect.Open()
		sqlcommand.Connection = sqlconnect
		sqlcommand.CommandText = sql
		Try
			' The scalar is fetched once for the DBNull test and again for the conversion, so the
			' query runs twice.
			If Not sqlcommand.ExecuteScalar Is DBNull.Value Then
				result = CBool(sqlcommand.ExecuteScalar)
			Else
				result = False
			End If
		Catch ex As Exception
			result = False
		Finally
			sqlconnect.Close()
			sqlconnect.Dispose()
			sqlcommand.Dispose()
		End Try
		Return result

	End Function
	''' <summary>
	''' Returns every organization row, unfiltered and unsorted.
	''' </summary>
	Public Function GetOrganizations() As DataTable
		Dim sql = "SELECT * FROM tblOrganizations"
		Return GetDataTable(sql)
	End Function
	''' <summary>
	''' Deletes an organization after detaching it from customer groups, and returns False instead
	''' of throwing on failure.
	''' </summary>
	Public Function DeleteOrganization(ByVal OrganizationId As Integer) As Boolean
		Dim sqlconnect As New SqlClient.SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlClient.SqlCommand
		Dim sqltransaction As SqlClient.SqlTransaction
		Dim sql As String
		Try
			sqlconnect.Open()
			sqltransaction = sqlconnect.BeginTransaction
			sqlcommand.Connection = sqlconnect
			sqlcommand.Transaction = sqltransaction
			sqlcommand.CommandType = CommandType.Text
			' Clearing OrganizationId first, in the same transaction, means no customer group is
			' left pointing at the removed organization. If the delete fails, the rollback also
			' restores the group links.
			sql = " UPDATE tblCustomerGroups SET OrganizationId = NULL "
			sql += " WHERE OrganizationId = " & OrganizationId.ToString
			sqlcommand.CommandText = sql
			sqlcommand.ExecuteNonQuery()
			sql = "DELETE FROM tblOrganizations"
			sql += " WHERE OrganizationId = " & OrganizationId.ToString
			sqlcommand.CommandText = sql
			sqlcommand.ExecuteNonQuery()
			sqltransaction.Commit()
			' Returns True even when no organization had that id, because affected row counts are
			' not checked.
			Return True
		Catch ex As Exception
			' sqltransaction is still Nothing when Open or BeginTransaction failed, so there is
			' nothing to roll back.
			If sqltransaction IsNot Nothing Then sqltransaction.Rollback()
			Return False
		Finally
			sqlconnect.Close()
			If sqltransaction IsNot Nothing Then sqltransaction.Dispose()
			sqlcommand.Dispose()
			sqlconnect.Dispose()
		End Try
	End Function
	''' <summary>
	''' Adds an organization by name and returns True if the statement ran, or False on any
	''' exception. The new id is not returned.
	''' </summary>
	Public Function InsertOrganization(ByVal Name As String) As Boolean
		Dim sqlconnect As New SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlCommand
		Dim sql As String
		Try
			sqlconnect.Open()
			sqlcommand.Connection = sqlconnect
			sqlcommand.CommandType = CommandType.Text
			sql = "INSERT INTO tblOrganizations (Name) VALUES "
			' The output of FormatSQLString is placed directly as the VALUES item.
			sql += "(" & FormatSQLString(Name) & ")"
			sqlcommand.CommandText = sql
			sqlcommand.ExecuteNonQuery()
			Return True
		Catch ex As Exception
			Return False
		Finally
			sqlconnect.Close()
			sqlcommand.Dispose()
			sqlconnect.Dispose()
		End Try
	End Function
	''' <summary>
	''' Renames an organization. With no declared return type the function returns Object holding
	''' True or False. True is returned even when no row matched the id.
	''' </summary>
	Public Function UpdateOrganization(ByVal OrganizationId As Integer,
								  ByVal Name As String)
		Dim sqlconnect As New SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlCommand
		Dim sql As String
		Try
			sqlconnect.Open()
			sqlcommand.Connection = sqlconnect
			sqlcommand.CommandType = CommandType.Text
			sql = "UPDATE tblOrganizations SET"
			sql += " Name = " & FormatSQLString(Name)
			sql += " WHERE OrganizationId = " & OrganizationId.ToString
			sqlcommand.CommandText = sql
			sqlcommand.ExecuteNonQuery()
			Return True
		Catch ex As Exception
			Return False
		Finally
			sqlconnect.Close()
			sqlcommand.Dispose()
			sqlconnect.Dispose()
		End Try
	End Function
    ''' <summary>
    ''' Inserts a new product category for a customer group when the id is -1, otherwise updates the
    ''' existing row. It returns the id used. A Price or NonDepotPrice without a value is written as
    ''' SQL NULL.
    ''' </summary>
    Public Function SaveCustomerGroupProductCategory(ByVal CustomerGroupProductCategoryId As Integer, ByVal CustomerGroupId As Integer, ByVal ProductType As DataManagerProducts.ProductTypes, ByVal Code As String, Name As String, ByVal Price As Single?, ByVal NonDepotPrice As Single?) As Integer
        Dim sqlconnect As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlcommand As New SqlClient.SqlCommand
        Dim sql As New System.Text.StringBuilder
        Dim SqlPriceValue, SqlNonDepoPriceValue As String
        sqlconnect.Open()
        sqlcommand.Connection = sqlconnect
        Try
            If Price.HasValue Then
                SqlPriceValue = FormatSQLString(Price)
            Else
                SqlPriceValue = "NULL"
            End If
            If NonDepotPrice.HasValue Then
                SqlNonDepoPriceValue = FormatSQLString(NonDepotPrice)
            Else
                SqlNonDepoPriceValue = "NULL"
            End If
            If CustomerGroupProductCategoryId = -1 Then
                ' The new id comes from GetNextID, which is given this same command and therefore
                ' runs on this connection before the INSERT.
                CustomerGroupProductCategoryId = GetNextID("tblCustomerGroupProductCategories", "CustomerGroupProductCategoryId", sqlcommand)
                sql.Append("INSERT INTO tblCustomerGroupProductCategories (CustomerGroupProductCategoryId,CustomerGroupId, ProductId, Code, Name, Price, NonDepotPrice) VALUES")
                sql.AppendFormat("({0},{1},{2},{3},{4},{5},{6})",
                                 CustomerGroupProductCategoryId.ToString,
                                 CustomerGroupId.ToString,
                                 CType(ProductType, Integer).ToString,
                                 DataManagerCommon.FormatSQLString(Code),
                                 DataManagerCommon.FormatSQLString(Name),
                                 SqlPriceValue,
                                 SqlNonDepoPriceValue)
            Else
                ' The update leaves CustomerGroupId unchanged, so a category cannot be moved to
                ' another group through this method.
                sql.Append("UPDATE tblCustomerGroupProductCategories SET ")
                sql.AppendFormat(" ProductId = {0},", CType(ProductType, Integer).ToString)
                sql.AppendFormat(" Code = {0},", DataManagerCommon.FormatSQLString(Code))
                sql.AppendFormat(" Name = {0},", DataManagerCommon.FormatSQLString(Name))
                sql.AppendFormat(" Price = {0},", SqlPriceValue)
                sql.AppendFormat(" NonDepotPrice = {0}", SqlNonDepoPriceValue)
                sql.AppendFormat("  WHERE CustomerGroupProductCategoryId = {0}",
                                 CustomerGroupProductCategoryId.ToString)
            End If
            sqlcommand.CommandText = sql.ToString
            sqlcommand.ExecuteNonQuery()
        Catch ex As Exception
            ' The -1 is never returned because the exception is rethrown right after.
            CustomerGroupProductCategoryId = -1
            Throw ex
        Finally
            sqlconnect.Close()
            sqlcommand.Dispose()
            sqlconnect.Dispose()
        End Try
        Return CustomerGroupProductCategoryId
    End Function
    ''' <summary>
    ''' Saves a product category item through a stored procedure and returns the id that was passed
    ''' in unchanged. When that id is new, the caller does not learn any id from this method.
    ''' </summary>
    Public Function SaveCustomerGroupProductCategoryItem(ByVal CustomerGroupId As Integer,
                                                         ByVal CustomerGroupProductCategoryItemId As Integer,
                                                         ByVal CustomerGroupProductCategoryId As Integer,
                                                         ByVal Code As String,
                                                         ByVal BuyerItemCode As String,
                                                         ByVal Name As String,
                                                         ByVal Price As Single,
                                                         ByVal DefaultRecipeId As Integer,
                                                         ByVal NonDepotPrice As Single?,
                                                         ByVal Grouped As Boolean,
                                                         ByVal DepotBoxCode As String,
                                                         ByVal RegularBoxCode As String) As Integer
        Dim sqlconnect As New SqlClient.SqlConnection(ConnectionString)
        sqlconnect.Open()
        Dim sqlcommand As New SqlClient.SqlCommand("[dbo].[SaveCustomerGroupProductCategoryItem]", sqlconnect)
        sqlcommand.Connection = sqlconnect
        Try
            sqlcommand.CommandType = CommandType.StoredProcedure
            With sqlcommand.Parameters
                .AddWithValue("@CustomerGroupProductCategoryItemId", CustomerGroupProductCategoryItemId)
                .AddWithValue("@CustomerGroupId", CustomerGroupId)
                .AddWithValue("@CustomerGroupProductCategoryId", CustomerGroupProductCategoryId)
                .AddWithValue("@Code", Code)
                .AddWithValue("@BuyerItemCode", BuyerItemCode)
                .AddWithValue("@Name", Name)
                .AddWithValue("@DefaultRecipeId", DefaultRecipeId)
                ' Grouped is sent as 1 or 0.
                .AddWithValue("@Grouped", IIf(Grouped, 1, 0))
            End With
            ' Optional values are left out of the parameter list instead of being sent as NULL: a
            ' Price of -1, a NonDepotPrice without a value and empty box codes. How omitted values
            ' are handled is up to the procedure.
            If Price <> -1 Then
                sqlcommand.Parameters.AddWithValue("@Price", Price)
            End If
            If NonDepotPrice.HasValue Then
                sqlcommand.Parameters.AddWithValue("@NonDepotPrice", NonDepotPrice)
            End If
            If Not String.IsNullOrEmpty(DepotBoxCode) Then
                sqlcommand.Parameters.AddWithValue("@DepotBoxCode", DepotBoxCode)
            End If
            If Not String.IsNullOrEmpty(RegularBoxCode) Then
                sqlcommand.Parameters.AddWithValue("@RegularBoxCode", RegularBoxCode)
            End If
            sqlcommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlconnect.Close()
            sqlcommand.Dispose()
            sqlconnect.Dispose()
        End Try
        Return CustomerGroupProductCategoryItemId
    End Function
    ''' <summary>
    ''' Flips the Grouped flag of one item and returns its id.
    ''' </summary>
    Public Function ChangeCustomerGroupProductCategoryItemGrouped(ByVal CustomerGroupProductCategoryItemId As Integer) As Integer
        Dim sqlconnect As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlcommand As New SqlClient.SqlCommand
        Dim sql As New System.Text.StringBuilder
        sqlconnect.Open()
        sqlcommand.Connection = sqlconnect
        Try
            sql.Append(" UPDATE tblCustomerGroupProductCategoryItems SET ")
            ' The IIF makes 1 become 0, and makes 0 or NULL become 1, because NULL = 1 is not
            ' true.
            sql.AppendFormat(" Grouped = IIF(Grouped = 1,0,1)")
            sql.AppendFormat(" WHERE CustomerGroupProductCategoryItemId = {0}", CustomerGroupProductCategoryItemId.ToString)
            sqlcommand.CommandText = sql.ToString
            sqlcommand.ExecuteNonQuery()
        Catch ex As Exception
            CustomerGroupProductCategoryItemId = -1
            Throw ex
        Finally
            sqlconnect.Close()
            sqlcommand.Dispose()
            sqlconnect.Dispose()
        End Try
        Return CustomerGroupProductCategoryItemId
    End Function
    ''' <summary>
    ''' Removes one category row only. Items linked to it are not touched by this statement.
    ''' </summary>
    Public Sub DeleteCustomerGroupProductCategory(ByVal CustomerGroupProductCategoryId As Integer)
        Dim sqlconnect As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlcommand As New SqlClient.SqlCommand
        sqlconnect.Open()
        sqlcommand.Connection = sqlconnect
        Try
            sqlcommand.CommandText = "DELETE FROM tblCustomerGroupProductCategories WHERE CustomerGroupProductCategoryId = " & CustomerGroupProductCategoryId.ToString
            sqlcommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlconnect.Close()
            sqlcommand.Dispose()
            sqlconnect.Dispose()
        End Try
	End Sub

	''' <summary>
	''' Removes a single category item by id.
	''' </summary>
	Public Sub DeleteCustomerGroupProductCategoryItem(ByVal CustomerGroupProductCategoryItemId As Integer)
		Dim sqlconnect As New SqlClient.SqlConnection(ConnectionString)
		Dim sqlcommand As New SqlClient.SqlCommand
		sqlconnect.Open()
		sqlcommand.Connection = sqlconnect
		Try
			sqlcommand.CommandText = "DELETE FROM tblCustomerGroupProductCategoryItems WHERE CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString
			sqlcommand.ExecuteNonQuery()
		Catch ex As Exception
			Throw ex
		Finally
			sqlconnect.Close()
			sqlcommand.Dispose()
			sqlconnect.Dispose()
		End Try
    End Sub
    ''' <summary>
    ''' Runs a stored procedure that deletes a UPC product entry, and returns whatever result set
    ''' the procedure selects.
    ''' </summary>
    Public Function DeleteAndReturnCustomerGroupUPCProduct(ByVal CustomerGroupUPCProductId As Integer) As DataTable
        Using sqlconnect As New SqlConnection(ConnectionString)
            Using sqldaCustomerGroupUPCProduct As New SqlClient.SqlDataAdapter
                Using sqlcommand As New SqlCommand("[AFS].[DeleteCustomerGroupUPCProduct]", sqlconnect)
                    Using dt As New DataTable
                        'define command parameters
                        sqlcommand.CommandType = CommandType.StoredProcedure
                        sqlcommand.Parameters.AddWithValue("@CustomerGroupUPCProductId", CustomerGroupUPCProductId)
                        'fill the datatable
                        If sqlcommand.Connection.State = ConnectionState.Closed Then
                            sqlcommand.Connection.Open()
                        End If
                        sqldaCustomerGroupUPCProduct.SelectCommand = sqlcommand
                        sqldaCustomerGroupUPCProduct.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Turns a caller-supplied column list into an ORDER BY clause with each name part
    ''' bracket-quoted. SortMode must be empty, ASC or DESC in any case, otherwise an
    ''' ArgumentException is thrown.
    ''' </summary>
    Private Shared Function OrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim mode As String = If(SortMode, "").Trim.ToUpperInvariant
        If mode <> "" AndAlso mode <> "ASC" AndAlso mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Dim columns As New System.Collections.Generic.List(Of String)
        ' Commas separate columns and dots separate name parts, even inside brackets. An empty
        ' part, as in "Name," or "a..b", throws.
        For Each column As String In SortBy.Split(","c)
            Dim parts As New System.Collections.Generic.List(Of String)
            For Each part As String In column.Trim.Split("."c)
                Dim name As String = part.Trim
                ' Existing brackets are removed and ]] inside them is unescaped. The closing
                ' bracket is then re-escaped by doubling, so "[a]]b]" comes back out as "[a]]b]".
                If name.Length > 1 AndAlso name.StartsWith("[") AndAlso name.EndsWith("]") Then
                    name = name.Substring(1, name.Length - 2).Replace("]]", "]")
                End If
                If name = "" Then
                    Throw New ArgumentException("Invalid sort expression.", "SortBy")
                End If
                parts.Add("[" & name.Replace("]", "]]") & "]")
            Next
            columns.Add(String.Join(".", parts))
        Next
        ' The mode is appended once, after the last column, so earlier columns keep the default
        ' ascending order. For example, "Name, dbo.[Zip]" with "desc" gives " ORDER BY [Name],
        ' [dbo].[Zip] DESC". A direction written inside SortBy, such as "Name DESC", becomes part
        ' of the column name, "[Name DESC]".
        Return " ORDER BY " & String.Join(", ", columns) & " " & mode
    End Function
End Class
