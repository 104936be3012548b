' Reads and writes customer records in a SQL Server database through ADO.NET, returning
' DataTables, single rows, scalars or success flags. Most query methods build a SELECT as text
' over qryCustomers or the customer tables, adding one condition per filter argument whose
' sentinel (mostly -1) means no filter, then pass the text to GetDataTable or GetScalar. Integer
' ids go in through ToString, comma-separated id lists through FormatIdList and sort input through
' FormatOrderBy, and both helpers throw rather than pass malformed text into the statement. A few
' methods open their own SqlConnection from mstrConnectionString to call stored procedures or to
' rewrite carrier rows inside a transaction.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports JalriNo.DataAccess

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

#Region "Constructors & Destructors"
    ''' <summary>
    ''' Hands the connection string to DataManagerCommon with an empty second argument; the queries
    ''' below reach the database through members not declared in this file.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Turns a value into a SQL literal in place. An empty string becomes the bare keyword NULL,
    ''' and so does Nothing, because VB compares Nothing equal to "". Anything else is wrapped in
    ''' single quotes with each apostrophe swapped for a backtick, so "O'Neil" becomes 'O`Neil'.
    ''' Because the parameter is ByRef the caller's variable changes, so each value must pass
    ''' through here exactly once.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" & strVar.Replace("'", "`") & "'"
        End If
    End Sub

    ''' <summary>
    ''' Normalizes a comma-separated id list for an IN (...) clause by parsing each trimmed piece as
    ''' an Integer and writing it back in invariant form, so " 3, -7,12" yields "3,-7,12". A piece
    ''' that is not a whole number throws FormatException, and one outside Integer range throws
    ''' OverflowException. An empty or Nothing list splits into one empty piece, so it also throws.
    ''' Duplicates are kept.
    ''' </summary>
    Private Function FormatIdList(ByVal Ids As String) As String
        Dim values As New List(Of String)
        For Each item As String In If(Ids, "").Split(","c)
            values.Add(Integer.Parse(item.Trim, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' Builds the ORDER BY suffix after checking SortBy term by term. Each comma-separated term
    ''' must be a plain or [bracketed] name, optionally dotted like tbl.Name, optionally followed by
    ''' ASC or DESC. For example, SortBy "tblA.Name" with SortMode "desc" gives " ORDER BY tblA.Name
    ''' desc". An empty SortBy fails the pattern and throws, so every caller must pass at least one
    ''' column.
    ''' </summary>
    Private Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        For Each term As String In If(SortBy, "").Split(","c)
            ' \w accepts letters, digits and underscore, and the bracket form accepts any name
            ' without a closing bracket, such as [Account No].
            If Not Regex.IsMatch(term, "^\s*(\[[^\]]+\]|\w+)(\s*\.\s*(\[[^\]]+\]|\w+))*(\s+(ASC|DESC))?\s*$", RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("Invalid sort expression.", "SortBy")
            End If
        Next
        ' SortMode may be empty, or ASC or DESC in any case. Surrounding spaces are ignored for
        ' the check, and anything else throws ArgumentException before any SQL is built.
        Dim mode As String = If(SortMode, "").Trim
        If mode <> "" AndAlso Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        ' Nothing for SortMode concatenates as empty text, leaving just the validated column list.
        Return " ORDER BY " & SortBy & " " & SortMode
    End Function
#End Region

#Region "Customers"
    Public Function GetCustomersByCustomerIds(ByVal CustomerIds As String) As DataTable

        ' The ids pass through FormatIdList, so an empty string throws instead of producing an
        ' empty IN list.
        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CustomerId IN (" & FormatIdList(CustomerIds) & ")"

        Return GetDataTable(strSQL)


    End Function
    Public Function GetAccountNumbersByCustomerIds(ByVal CustomersIds As String) As DataTable

        ' Returns account numbers only, sorted, with the same id list rules as
        ' GetCustomersByCustomerIds.
        Dim strSQL As String = "SELECT AccountNumber FROM tblCustomers WHERE CustomerId IN (" & FormatIdList(CustomersIds) & ") ORDER BY AccountNumber "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Reads the base table rather than the qryCustomers view, with no company filter.
    ''' </summary>
    Public Function GetCustomers() As DataTable

        Dim strSQL As String = "SELECT * FROM tblCustomers ORDER BY Name "

        Return GetDataTable(strSQL)


    End Function
    ''' <summary>
    ''' Calls the parameterless stored procedure of the same name. The connection is opened before
    ''' Fill, so the adapter uses it as it is, and the Using blocks close it when the method
    ''' returns.
    ''' </summary>
    Public Function GetNewListCustomerProcurement() As DataTable

        Using cnn As New SqlConnection(mstrConnectionString)
            Using adaptor As New SqlDataAdapter
                Using command As New SqlCommand("GetNewListCustomerProcurement", cnn)
                    Using dt As New DataTable
                        command.CommandType = CommandType.StoredProcedure
                        command.Connection.Open()
                        adaptor.SelectCommand = command
                        adaptor.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using

    End Function
    ''' <summary>
    ''' SalesPersonId -1 returns every customer of the company. Any other id keeps customers whose
    ''' own SalesPersonId matches, or who are linked to that user in tblCustomersAndUsers.
    ''' </summary>
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT * FROM qryCustomers "
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        If Not SalesPersonId = -1 Then
            ' The parenthesis opened here and closed at the end of the next line keeps the OR
            ' inside the salesperson condition, so it cannot bypass the CompanyId filter.
            strSQL += " AND (SalesPersonId = " & SalesPersonId.ToString
            strSQL += " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ")) "
        End If

        strSQL += " ORDER BY Name"

        Return GetDataTable(strSQL, 1000)


    End Function
    ''' <summary>
    ''' Keeps only rows with CustomerType = 1, sorted by name.
    ''' </summary>
    Public Function GetFinalCustomers(ByVal CompanyId As Integer) As DataTable
        Dim strSQL As String

        strSQL = "  SELECT * FROM qryCustomers "
        strSQL += " WHERE CompanyId = " & CompanyId.ToString & " AND CustomerType = 1 "
        strSQL += " ORDER BY Name ASC "
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Uses the same company filter with caller-chosen ordering; invalid sort input throws from
    ''' FormatOrderBy.
    ''' </summary>
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString
        strSQL += FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL, 1000)


    End Function
    ''' <summary>
    ''' CustomerGroupId -1 skips the group condition; any other value must equal GroupId.
    ''' </summary>
    Public Function GetCustomersByCustomerGroup(ByVal CompanyId As Integer, ByVal CustomerGroupId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString
        If CustomerGroupId <> -1 Then
            strSQL &= " AND GroupId = " & CustomerGroupId.ToString
        End If
        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function
    Public Function GetDistrictCustomers(ByVal CompanyId As Integer, ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal DistrictManagerId As Integer, ByVal MerchandiserId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' The DistrictId column is a correlated subquery that takes one row of
        ' tblDistrictsAndStores per customer, so it is NULL for a customer with no district row.
        ' Only customers with StatusId = 1 are returned.
        Dim strSQL As String = "SELECT qryCustomers.*, DistrictId = (SELECT TOP 1 DistrictId FROM tblDistrictsAndStores WHERE CustomerId = qryCustomers.CustomerId) "
        strSQL &= " FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString & " AND StatusId = 1 "

        ' Each of the four ids uses -1 to mean no filter, and the filters that remain are joined
        ' with AND. For example, giving both a district and a manager keeps only customers that
        ' satisfy both.
        If CustomerGroupId <> -1 Then
            strSQL &= " AND GroupId = " & CustomerGroupId.ToString
        End If

        If DistrictId <> -1 Then
            strSQL &= " AND CustomerId IN(SELECT CustomerId FROM tblDistrictsAndStores WHERE DistrictId = " & DistrictId.ToString & ") "
        End If

        If DistrictManagerId <> -1 Then
            ' Goes through tblDistricts to find every district this manager runs, then every
            ' customer in any of those districts.
            strSQL &= " AND CustomerId IN(SELECT CustomerId FROM tblDistrictsAndStores WHERE DistrictId IN(SELECT DistrictId FROM tblDistricts WHERE ManagerId = " & DistrictManagerId.ToString & ")) "
        End If

        If MerchandiserId <> -1 Then
            ' Matches a customer when the id is either the Merchandiser or the SuplentMerchandiser
            ' on any of its district rows.
            strSQL &= " AND CustomerId IN(SELECT CustomerId FROM tblDistrictsAndStores WHERE Merchandiser = " & MerchandiserId.ToString & " OR SuplentMerchandiser = " & MerchandiserId.ToString & ") "
        End If

        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal Type As CustomerType, ByVal SortBy As String, _
                                 ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT * FROM qryCustomers "
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        ' CustomerType.All skips the type filter; otherwise the integer value of the enum is
        ' compared.
        If Type <> CustomerType.All Then
            strSQL += " AND CustomerType = " & CInt(Type).ToString
        End If

        strSQL += FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal Type As CustomerType, ByVal SortBy As String, _
                                 ByVal SortMode As String, ByVal StatusId As String) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT * FROM qryCustomers "
        strSQL += " WHERE CompanyId = " & CompanyId.ToString
        ' StatusId arrives as text but is parsed as a signed integer first. So "1" or " 1 " work,
        ' "" or "active" throw FormatException, and Nothing throws on Trim.
        strSQL += " AND StatusId = " & Integer.Parse(StatusId.Trim, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)

        If Type <> CustomerType.All Then
            strSQL += " AND CustomerType = " & CInt(Type).ToString
        End If

        strSQL += FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    Public Function GetLocalMarketCustomers(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "  SELECT * FROM qryCustomers "
        strSQL += " WHERE CompanyId = " & CompanyId.ToString
        ' An empty VatNumber still passes this condition; only NULL is excluded.
        strSQL += " AND VatNumber IS NOT NULL "
        strSQL += FormatOrderBy(SortBy, SortMode)
        Return GetDataTable(strSQL)
    End Function
    Public Function GetTotalCustomers(ByVal CompanyId As Integer, ByVal Type As CustomerType) As Integer

        Dim strSQL As String

        ' Counts tblCustomers directly, not the view, and CInt converts the scalar that COUNT
        ' returns.
        strSQL = "  SELECT COUNT(0) FROM tblCustomers "
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        If Type <> CustomerType.All Then
            strSQL += " AND CustomerType = " & CInt(Type).ToString
        End If

        Return CInt(GetScalar(strSQL))

    End Function
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal CustomerGroupIds As String, ByVal SalesPersonId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Puts FullName ahead of all view columns: the trimmed account number, then " - ", then
        ' the trimmed name. For example, "A100 " and "Acme " give "A100 - Acme".
        Dim strSQL As String = "SELECT RTrim(AccountNumber) + ' - ' + RTrim(Name) As FullName,* FROM qryCustomersAndGroups WHERE CompanyId = " & CompanyId.ToString
        ' An empty string, Nothing or "-1" skips the group filter, since VB compares Nothing as
        ' "". Any other value must be a valid id list, or FormatIdList throws.
        If CustomerGroupIds <> "" And CustomerGroupIds <> "-1" Then
            strSQL &= " AND GroupId IN (" & FormatIdList(CustomerGroupIds) & ")"
        End If

        If Not SalesPersonId = -1 Then
            strSQL &= " AND (SalesPersonId = " & SalesPersonId.ToString & " OR "
            strSQL &= " CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If
        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString

        If Not SalesPersonId = -1 Then
            strSQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            strSQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ")) "
        End If

        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Returns the same rows as GetCustomersByCustomerIds, ordered by name.
    ''' </summary>
    Public Function GetCustomersById(ByVal CustomerIds As String) As DataTable
        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CustomerId IN (" & FormatIdList(CustomerIds) & ")"
        strSQL &= " ORDER BY Name ASC "

        Return GetDataTable(strSQL)

    End Function
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal Name As String, ByVal State As String, ByVal CustomerGroupId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString

        If Name <> "" Then
            ' Name may match anywhere in Name, but only at the end of AccountNumber because that
            ' pattern has no trailing %. Apostrophes are doubled, so "O'Brien" becomes
            ' '%O''Brien%'. Any % or _ in the input still acts as a LIKE wildcard.
            strSQL &= " AND (Name LIKE '%" & Name.Replace("'", "''") & "%' OR AccountNumber LIKE '%" & Name.Replace("'", "''") & "') "
        End If

        ' State "-1" means any state; other values are formatted by
        ' DataManagerGeneral.FormatSQLString.
        If State <> "-1" Then
            strSQL &= " AND State = " & DataManagerGeneral.FormatSQLString(State)
        End If

        ' -2 selects customers with no group, -1 applies no group filter, and any other value
        ' selects that one group.
        If CustomerGroupId = -2 Then
            strSQL &= " AND GroupId IS NULL "
        ElseIf CustomerGroupId <> -1 Then
            strSQL &= " AND GroupId = " & CustomerGroupId.ToString
        End If

        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal Name As String, ByVal State As String, ByVal CustomerGroupId As Integer, _
                                 ByVal SalesPersonId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString

        If Not SalesPersonId = -1 Then
            strSQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            strSQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ")) "
        End If

        If Name <> "" Then
            ' Unlike the previous overload, this one searches Name only, not AccountNumber.
            strSQL &= " AND Name LIKE '%" & Name.Replace("'", "''") & "%'"
        End If

        If State <> "-1" Then
            strSQL &= " AND State = " & DataManagerGeneral.FormatSQLString(State)
        End If

        If CustomerGroupId = -2 Then
            strSQL &= " AND GroupId IS NULL "
        ElseIf CustomerGroupId <> -1 Then
            strSQL &= " AND GroupId = " & CustomerGroupId.ToString
        End If

        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function
    Public Function GetCustomersByGroupIds(ByVal CompanyId As Integer, ByVal CustomerGroupIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' DISTINCT drops rows of the view that are identical in every column.
        Dim strSQL As String = "SELECT DISTINCT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString
        If CustomerGroupIds <> "" And CustomerGroupIds <> "-1" Then
            strSQL &= " AND GroupId IN (" & FormatIdList(CustomerGroupIds) & ")"
        End If

        strSQL &= FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    Public Function GetCustomersByUserId(ByVal CompanyId As Integer, _
                                         ByVal UserId As Integer, _
                                         ByVal Type As CustomerType, _
                                         ByVal SortBy As String, _
                                         ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM qryCustomers "
        strSQL &= "WHERE CompanyId = " & CompanyId.ToString

        If Type <> CustomerType.All Then
            strSQL += " AND CustomerType = " & CInt(Type).ToString
        End If

        ' UserId -1 means all users; otherwise the same salesperson-or-linked-user condition
        ' applies.
        If Not UserId = -1 Then
            strSQL += " AND (SalesPersonId = " & UserId.ToString
            strSQL += " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & UserId.ToString & ")) "
        End If

        strSQL += FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    Public Function GetCustomerGroupsByUserId(ByVal UserId As Integer) As DataTable

        Dim strSQL As String

        ' Lists the groups assigned to a user through tblCustomerGroupsUsers, repeating the user
        ' id on each row.
        strSQL = " SELECT tblCustomerGroups.GroupId, tblCustomerGroups.Name, tblCustomerGroupsUsers.UserId "
        strSQL &= "FROM tblCustomerGroups "
        strSQL &= "INNER JOIN tblCustomerGroupsUsers on tblCustomerGroups.GroupId = tblCustomerGroupsUsers.CustomerGroupId "
        strSQL &= "WHERE tblCustomerGroupsUsers.UserId = " & UserId.ToString

        Return GetDataTable(strSQL)


    End Function

    Public Function GetCustomersByUserAndGroupId(ByVal CompanyId As Integer, _
                                                 ByVal UserId As Integer, _
                                                 ByVal GroupId As Integer, _
                                                 ByVal Type As CustomerType, _
                                                 ByVal SortBy As String, _
                                                 ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM qryCustomers "
        strSQL &= "WHERE CompanyId = " & CompanyId.ToString

        If Type <> CustomerType.All Then
            strSQL += " AND CustomerType = " & CInt(Type).ToString
        End If

        ' The group filter on customerGroupId is always applied here, with no -1 shortcut, so -1
        ' matches only a row stored with that value.
        strSQL += " AND customerGroupId = " & GroupId.ToString

        If Not UserId = -1 Then
            strSQL += " AND (SalesPersonId = " & UserId.ToString
            strSQL += " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & UserId.ToString & ")) "
        End If

        strSQL += FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(strSQL)


    End Function

    Public Function GetTotalCustomersByUserId(ByVal CompanyId As Integer, _
                                              ByVal UserId As Integer, _
                                              ByVal Type As CustomerType) As Integer

        Dim strSQL As String

        ' Applies the same filters as GetCustomersByUserId, but counts rows of tblCustomers
        ' instead of returning them.
        strSQL = "SELECT COUNT(0) FROM tblCustomers "
        strSQL &= "WHERE CompanyId = " & CompanyId.ToString

        If Type <> CustomerType.All Then
            strSQL += " AND CustomerType = " & CInt(Type).ToString
        End If

        If Not UserId = -1 Then
            strSQL += " AND (SalesPersonId = " & UserId.ToString
            strSQL += " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & UserId.ToString & ")) "
        End If

        Return CInt(GetScalar(strSQL))

    End Function

    Public Function GetCustomer(ByVal Id As Integer) As DataTable

        ' An unknown id returns an empty table rather than Nothing.
        Dim strSQL As String = "SELECT * FROM qryCustomers WHERE CustomerId = " & Id.ToString

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Runs the stored procedure with the id as a string parameter and converts its single result
    ''' to Boolean. CBool turns a missing result (Nothing) into False. The Finally block closes and
    ''' disposes the connection and command even after the Return inside Try.
    ''' </summary>
    Public Function ValidateCustomerRouteIsAssigned(ByVal CustomerId As String) As Boolean

        Dim cnn As SqlConnection = New SqlConnection(Me.mstrConnectionString)
        Dim command As SqlCommand = New SqlCommand()

        Try
            cnn.Open()

            command.Connection = cnn
            command.CommandText = "ValidateCustomerRouteIsAssigned"
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.AddWithValue("@CustomerId", CustomerId)

            Return CBool(command.ExecuteScalar())
        Finally
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
            End If
            command.Dispose()
            cnn.Dispose()
        End Try
    End Function

    Public Function GetCustomerByAccountNumber(ByVal AccountNumber As String, _
                                               Optional ByVal PreferentCustomerGroupId As Integer = -1) As DataRow

        Dim strSQL As String

        ' RTRIM on the column and Trim on the input make trailing spaces irrelevant. For example,
        ' a stored "A100  " matches the input " A100 ", but a stored value with leading spaces
        ' never matches.
        strSQL = "SELECT * FROM qryCustomers WHERE RTRIM(AccountNumber) = " & FormatSQLString(AccountNumber.Trim)

        Dim resp As DataTable = GetDataTable(strSQL)

        ' Several customers can share an account number. With PreferentCustomerGroupId -1, the
        ' first row returned wins. Otherwise only a row in that group is returned, and the result
        ' is Nothing when there is none, even if other rows matched.
        If resp.Rows.Count > 0 Then
            If Not PreferentCustomerGroupId = -1 Then
                If resp.Select("GroupId = " & PreferentCustomerGroupId.ToString).Length > 0 Then
                    Return resp.Select("GroupId = " & PreferentCustomerGroupId.ToString)(0)
                Else
                    Return Nothing
                End If
            Else
                Return resp.Rows(0)
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetCustomerByNumericAccountNumber(ByVal AccountNumber As Integer, _
                                               Optional ByVal PreferentCustomerGroupId As Integer = -1) As DataRow

        Dim strSQL As String

        ' Compares numerically, so for 123 the rows stored as "123", "0123" or "123.0" all match.
        ' ISNUMERIC skips non-numeric account numbers, and TRY_CAST yields NULL instead of an
        ' error for any value that still does not convert to float.
        strSQL = "SELECT * FROM qryCustomers WHERE ISNUMERIC(AccountNumber) = 1 AND TRY_CAST(AccountNumber AS float) = " & FormatSQLString(AccountNumber)

        Dim resp As DataTable = GetDataTable(strSQL)

        If resp.Rows.Count > 0 Then
            ' Uses the same group preference and Nothing rules as GetCustomerByAccountNumber.
            If Not PreferentCustomerGroupId = -1 Then
                If resp.Select("GroupId = " & PreferentCustomerGroupId.ToString).Length > 0 Then
                    Return resp.Select("GroupId = " & PreferentCustomerGroupId.ToString)(0)
                Else
                    Return Nothing
                End If
            Else
                Return resp.Rows(0)
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the trimmed user name, or "(Not Defined)" when no tblUsers row has the id.
    ''' </summary>
    Public Function GetSalesPerson(ByVal UserId As Integer) As String

        Dim resp As String = ""
        Dim strSQL As String
        Dim dt As New DataTable

        strSQL = "SELECT Name FROM tblUsers"
        strSQL &= " WHERE UserId = " & UserId.ToString

        dt = GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            resp = CStr(dt.Rows(0).Item("Name")).Trim
        Else
            resp = "(Not Defined)"
        End If

        dt.Dispose()

        Return resp

    End Function

    Public Function GetSalesPersons() As DataTable

        Dim resp As String = ""
        Dim strSQL As String
        Dim dt As New DataTable

        ' Lists every user with the name trimmed on both sides, in no particular order.
        strSQL = "SELECT RTRIM(LTRIM(Name)) AS Name, UserId FROM tblUsers"
        dt = GetDataTable(strSQL)
        dt.Dispose()
        Return dt

    End Function

    ''' <summary>
    ''' Returns distinct salesperson id and name pairs from active (StatusId = 1) customers that
    ''' have a salesperson. "-1" covers all customers; anything else must be a valid id list, so an
    ''' empty string throws.
    ''' </summary>
    Public Function GetSalesPersons(ByVal CustomerIds As String) As DataTable

        Dim strSQL As String = ""

        strSQL = "SELECT DISTINCT SalesPersonId, SalesPerson  FROM qryCustomers WHERE SalesPerson IS NOT NULL AND StatusId = 1 "
        If CustomerIds <> "-1" Then
            strSQL &= " AND CustomerId IN (" & FormatIdList(CustomerIds) & ") "
        End If
        strSQL &= " ORDER By SalesPerson "
        Return GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' The table is declared outside the Using blocks and filled by the stored procedure
    ''' GetSalesPersonsByUserId, so it is still returned after the connection is closed and
    ''' disposed.
    ''' </summary>
    Public Function GetSalesPersonsByUserDefinition(ByVal UserId As Integer) As DataTable

        Dim dt As New DataTable
        Using cnn As New SqlConnection(mstrConnectionString)
            Using da As New SqlDataAdapter
                Using cmd As New SqlCommand("GetSalesPersonsByUserId", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@UserId", UserId)
                    cmd.Connection.Open()
                    da.SelectCommand = cmd
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function
    Public Function GetSalesPeople(ByVal CompanyId As Integer) As DataTable

        Dim strSQL As String

        ' GROUP BY removes duplicate salesperson pairs; ids below zero and NULL names are
        ' excluded.
        strSQL = "Select SalesPerson, SalespersonId FROM qryCustomers"
        strSQL &= " WHERE SalespersonId >= 0 And SalesPerson Is Not NULL"
        strSQL &= " And CompanyId = " & CompanyId.ToString
        strSQL &= " GROUP BY SalesPerson, SalespersonId"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns -1 when the customer does not exist or has no salesperson.
    ''' </summary>
    Public Function GetSalesPersonId(ByVal CustomerId As Integer) As Integer

        Dim resp As Integer = -1
        Dim strSQL As String
        Dim dt As New DataTable

        strSQL = "Select SalesPersonId FROM tblCustomers"
        strSQL &= " WHERE CustomerId = " & CustomerId.ToString
        dt = GetDataTable(strSQL)

        If dt.Rows.Count < 1 Then Return resp

        If Not dt.Rows(0).Item("SalesPersonId") Is System.DBNull.Value Then
            resp = CInt(dt.Rows(0).Item("SalesPersonId"))
        End If

        dt.Dispose()

        Return resp

    End Function

    ''' <summary>
    ''' Returns the customer's OrderTypeId. A NULL OrderTypeId makes CInt throw, which the Catch
    ''' turns into -1. No matching customer makes ExecuteScalar return Nothing, which CInt turns
    ''' into 0. The connection is opened before the Try, so a failure to connect reaches the caller.
    ''' </summary>
    Public Function GetCustomerDefaultOrderTypeId(ByVal CustomerId As Integer) As Integer

        Dim ret As Integer = -1

        Dim cnn As New SqlClient.SqlConnection(mstrConnectionString)
        Dim cmd As New SqlClient.SqlCommand

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandType = CommandType.Text

        cmd.CommandText = "Select OrderTypeId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

        Try
            ret = CInt(cmd.ExecuteScalar)
        Catch ex As Exception
            ret = -1
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try

        Return ret

    End Function

    Public Function GetSalesBudget(ByVal CustomerId As Integer, ByVal Year As Integer) As DataTable
        Dim strSQL As String = "Select * FROM tblSalesBudget"
        strSQL &= " WHERE CustomerId = " & CustomerId.ToString
        strSQL &= " And Year = " & Year.ToString
        ' Year is fixed by the filter, so the rows come back in Month order.
        strSQL &= " ORDER BY Year, Month ASC"
        Return GetDataTable(strSQL)
    End Function

#End Region

#Region "Customer Carriers"

    ''' <summary>
    ''' Removes the customer's carrier rows without a transaction. Any exception is swallowed and
    ''' reported as False, and the Finally block releases the connection either way.
    ''' </summary>
    Public Function DeleteCustomerCarriers(ByVal CustomerId As Integer) As Boolean

        Dim cnn As New SqlClient.SqlConnection(mstrConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim strSQL As String

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            strSQL = "DELETE FROM tblCustomersAndCarriers"
            strSQL &= " WHERE CustomerId = " & CustomerId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception

            Return False

        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces the customer's carrier rows as one unit: the old rows are deleted and each element
    ''' of Carriers is inserted inside a single transaction. Any failure rolls everything back and
    ''' returns False. An empty array commits only the delete, leaving the customer with no
    ''' carriers.
    ''' </summary>
    Public Function InsertCustomerCarriers(ByVal CustomerId As Integer, _
                                           ByVal Carriers() As CarrierDefinition) As Boolean

        Dim cnn As New SqlClient.SqlConnection(mstrConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tra As SqlClient.SqlTransaction = Nothing
        Dim strSQL As String
        Dim i, Count As Integer

        ' An empty array gives -1, so the loop does not run. Nothing throws here, before the Try,
        ' straight to the caller.
        Count = Carriers.Length - 1

        Try
            cnn.Open()
            tra = cnn.BeginTransaction

            cmd.Connection = cnn
            cmd.Transaction = tra

            cmd.CommandType = CommandType.Text

            strSQL = "DELETE FROM tblCustomersAndCarriers"
            strSQL &= " WHERE CustomerId = " & CustomerId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            For i = 0 To Count

                ' The account number is rewritten inside the caller's array element: empty becomes
                ' NULL, otherwise apostrophes become backticks and the value is quoted, so "AB'1"
                ' becomes 'AB`1'. The seven day fields get the same treatment through FormatToSQL.
                If Carriers(i).AccountNumber = "" Then
                    Carriers(i).AccountNumber = "NULL"
                Else
                    Carriers(i).AccountNumber = Carriers(i).AccountNumber.Replace("'", "`")
                    Carriers(i).AccountNumber = "'" & Carriers(i).AccountNumber & "'"
                End If

                FormatToSQL(Carriers(i).Monday)
                FormatToSQL(Carriers(i).Tuesday)
                FormatToSQL(Carriers(i).Wednesday)
                FormatToSQL(Carriers(i).Thursday)
                FormatToSQL(Carriers(i).Friday)
                FormatToSQL(Carriers(i).Saturday)
                FormatToSQL(Carriers(i).Sunday)

                strSQL = "INSERT INTO tblCustomersAndCarriers (Id, CustomerId, CarrierId, AccountNumber,"
                strSQL &= "CubicRate, TruckLoadedRate, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Sunday) VALUES "
                ' The row Id comes from the caller rather than the database. Numeric values are
                ' added with ToString, and the already-quoted text fields are inserted as they
                ' are.
                strSQL &= "(" & Carriers(i).id.ToString & "," & CustomerId.ToString & "," & Carriers(i).CarrierId.ToString
                strSQL &= "," & Carriers(i).AccountNumber & "," & Carriers(i).CubicRate.ToString & "," & Carriers(i).TruckLoadedRate.ToString
                strSQL &= "," & Carriers(i).Monday & "," & Carriers(i).Tuesday & "," & Carriers(i).Wednesday
                strSQL &= "," & Carriers(i).Thursday & "," & Carriers(i).Friday & "," & Carriers(i).Saturday
                strSQL &= "," & Carriers(i).Sunday & ")"

                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

            Next

            tra.Commit()

            Return True

        Catch ex As Exception

            ' tra is Nothing only when Open or BeginTransaction failed, in which case there is
            ' nothing to roll back.
            If tra IsNot Nothing Then tra.Rollback()

            Return False

        Finally
            ' Runs after success and failure alike, releasing the transaction, the command and the
            ' connection.
            cnn.Close()
            If tra IsNot Nothing Then tra.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function

#End Region

End Class
