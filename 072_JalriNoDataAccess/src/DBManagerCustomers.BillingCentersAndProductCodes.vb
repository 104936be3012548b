' Provides customer lookups, maintenance of the links between customer groups, centers and stores,
' and retrieval of customer product codes (recipe identifiers). Methods follow one of two
' patterns. Some open and dispose their own SqlConnection. Others run on a caller-supplied
' SqlCommand, so they join the caller's connection and transaction: they overwrite its CommandText
' and leave its lifetime to the caller. Several queries go through the GetDataTable and GetScalar
' helpers. Recipe identifier rows become sale order lines, with private loaders building combo
' components. Small shared helpers normalize ID lists and sort text before they reach the IN and
' ORDER BY clauses.
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports GalviNor.Core
Imports System.Data.SqlTypes
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.DataAccess

Partial Public Class DBManagerCustomers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Methods"

    ''' <summary>
    ''' Joins tblCustomers twice. The final customer (aliased tblFinalCustomers) leads to its group,
    ''' and that group's ParentCustomerId leads to the parent customer and the parent's own group,
    ''' so one row carries both levels. Because every join is an inner join, a final customer whose
    ''' group has no matching parent customer yields an empty table.
    ''' </summary>
    Public Function GetFinalCustomerDataTable(ByVal FinalCustomerAccountNumber As String) As DataTable
        Dim sql As String
        ' The argument is trimmed and the stored column is right-trimmed, so trailing padding on
        ' either side does not prevent a match.
        sql = "SELECT tblFinalCustomers.CustomerId as FinalCustomerId, tblFinalCustomers.Name AS FinalCustomer, " + _
              " tblFinalCustomerGroups.GroupId AS FinalCustomerGroupId, tblFinalCustomerGroups.Name AS FinalCustomerGroup, " + _
              " tblCustomers.CustomerId AS CustomerId, tblCustomers.Name AS Customer, " + _
              " tblCustomerGroups.GroupId AS CustomerGroupId, tblCustomerGroups.Name AS CustomerGroup " + _
              " FROM tblCustomers AS tblFinalCustomers INNER JOIN tblCustomerGroups AS tblFinalCustomerGroups" + _
              " ON tblFinalCustomers.CustomerGroupId = tblFinalCustomerGroups.GroupId INNER JOIN " + _
              " tblCustomers ON tblFinalCustomerGroups.ParentCustomerId = tblCustomers.CustomerId INNER JOIN tblCustomerGroups" + _
              " ON tblCustomerGroups.GroupId = tblCustomers.CustomerGroupId " + _
              " WHERE RTRIM(tblFinalCustomers.AccountNumber) = " + DBManagerCommon.FormatSQLString(FinalCustomerAccountNumber.Trim())
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Each non-empty text argument adds a contains-match on its column, and each numeric argument
    ''' other than -1 adds an equality filter. Sorting follows the last text filter applied. For
    ''' example, AccountNumber "12" with CustomerName "Rose" sorts by Name. With only numeric
    ''' filters, no ORDER BY is added.
    ''' </summary>
    Public Function GetThinCustomer_Like(Optional ByVal AccountNumber As String = "", Optional ByVal CustomerName As String = "", Optional CustomerGroup As String = "", Optional Userid As Integer = -1, Optional CustomerType As Integer = -1, Optional GroupId As Integer = -1) As List(Of ThinCustomer)
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim sqlString As String
        Dim orderby As String
        Dim CustomerList As New List(Of ThinCustomer)

        sqlString = " SELECT *, ISNULL(Alias,'') AS Alias FROM qryCustomers "
        ' Customers with an empty name are never returned.
        sqlString += " WHERE Name <> '' "

        'For AutoComplete control
        If AccountNumber <> "" Then
            ' The % wildcards are concatenated in SQL around the parameter, so the typed text
            ' matches anywhere in the column while the value itself still travels as a parameter.
            sqlString += " AND AccountNumber like '%' + @AccountNumber + '%'"
            Command.Parameters.AddWithValue("@AccountNumber", AccountNumber)
            orderby = " AccountNumber,Name "
        End If

        If CustomerName <> "" Then
            sqlString += " AND Name like '%' + @CustomerName + '%'"
            Command.Parameters.AddWithValue("@CustomerName", CustomerName)
            orderby = " Name "
        End If

        If CustomerGroup <> "" Then
            sqlString += " AND CustomerGroup like '%' + @CustomerGroup + '%'"
            Command.Parameters.AddWithValue("@CustomerGroup", CustomerGroup)
            orderby = " CustomerGroup, Name "
        End If

        ' Integer filters are appended as literals; -1 is the value that means no filter.
        If CustomerType <> -1 Then
            sqlString += " AND CustomerType = " & CustomerType.ToString
        End If

        If GroupId <> -1 Then
            sqlString += " AND GroupId = " & GroupId.ToString
        End If

        If Userid <> -1 Then
            ' The parenthesis opened here closes at the end of the next line. This keeps the OR
            ' inside the AND chain, matching customers where the user is the salesperson or is
            ' linked through tblCustomersAndUsers.
            sqlString += " AND (SalesPersonId = " & Userid.ToString
            sqlString += " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & Userid.ToString & ")) "
        End If

        ' orderby is still Nothing when no text filter was set, which skips the ORDER BY clause.
        If Not String.IsNullOrEmpty(orderby) Then
            sqlString += " Order by " & orderby
        End If

        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = sqlString

        Try
            reader = Command.ExecuteReader()
            While reader.Read
                ' LoadThinCustomer maps the current reader row into a ThinCustomer.
                CustomerList.Add(LoadThinCustomer(reader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection and command are released.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return CustomerList

    End Function

    ''' <summary>
    ''' Runs on the caller's command and replaces its CommandText. If no customer matches,
    ''' ExecuteScalar gives Nothing, ToString then throws, and the catch returns Nothing. So a
    ''' missing customer, a NULL column and a failed query all produce Nothing.
    ''' </summary>
    Public Function GetInvoicingUnitOfMeasure(CustomerId As Integer, Command As SqlCommand) As String
        Dim unitOfMeasureStr As String

        Command.CommandText = " SELECT InvoicingUnitOfMeasure FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

        Try
            Dim unitOfMeasureObj As Object = Command.ExecuteScalar()

            If unitOfMeasureObj IsNot DBNull.Value Then
                unitOfMeasureStr = unitOfMeasureObj.ToString()
            End If
        Catch ex As Exception
            unitOfMeasureStr = Nothing
        End Try

        Return unitOfMeasureStr
    End Function

    ''' <summary>
    ''' Same pattern as GetInvoicingUnitOfMeasure but reads the combo column. A missing customer, a
    ''' NULL value or a query error all return Nothing.
    ''' </summary>
    Public Function GetComboInvoicingUnitOfMeasure(CustomerId As Integer, Command As SqlCommand) As String
        Dim unitOfMeasureStr As String

        Command.CommandText = " SELECT ComboInvoicingUnitOfMeasure FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

        Try
            Dim unitOfMeasureObj As Object = Command.ExecuteScalar()

            If unitOfMeasureObj IsNot DBNull.Value Then
                unitOfMeasureStr = unitOfMeasureObj.ToString()
            End If
        Catch ex As Exception
            unitOfMeasureStr = Nothing
        End Try

        Return unitOfMeasureStr
    End Function

    ''' <summary>
    ''' A customer counts as an EDI trading partner when its group's EdiTradingPartnerId exists in
    ''' tblEDITradingPartners. A query error is treated like a zero count, so the result is False.
    ''' </summary>
    Public Function IsCustomerEDITradingPartner(CustomerId As Integer, Command As SqlCommand) As Boolean
        Dim count As Integer = 0
        Dim isEdi As Boolean = False

        Command.CommandText = " SELECT COUNT (*) FROM tblCustomers WHERE CustomerGroupId IN "
        Command.CommandText += "(SELECT GroupId FROM tblCustomerGroups WHERE EdiTradingPartnerId IN "
        Command.CommandText += " (SELECT EdiTradingPartnerId FROM tblEDITradingPartners)) AND CustomerId = " & CustomerId.ToString

        Try
            count = Command.ExecuteScalar

        Catch ex As Exception
            count = 0
        End Try

        ' Any non-zero count means True.
        If count = 0 Then
            isEdi = False
        Else
            isEdi = True
        End If

        Return isEdi
    End Function

    'Mode:
    '1 - MultiStoreBillingMode
    '2 - UniqueStoreBillingMode
    Public Function GetCustomerMultiStoreBillingMode(CustomerId As Integer, Optional ContextCommand As SqlClient.SqlCommand = Nothing) As Integer
        ' When ContextCommand is supplied, the read runs on the caller's connection and
        ' transaction and leaves them open. Otherwise a private connection is opened here and
        ' released in Finally.
        Dim Connection As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand

        If ContextCommand IsNot Nothing Then
            Command = ContextCommand
        Else
            Connection = New SqlClient.SqlConnection(ConnString)
            Command = New SqlClient.SqlCommand

            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
        End If

        Dim CommandString As String
        Dim Reader As SqlClient.SqlDataReader
        Dim Mode As Integer

        Try
            CommandString = " SELECT MultiStoreBillingMode FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
            Command.CommandText = CommandString
            ' A missing customer makes ExecuteScalar return Nothing, which converts to 0, a value
            ' outside the modes listed above. A NULL column makes the Integer conversion fail, and
            ' that exception propagates to the caller.
            Mode = Command.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            ' Only the connection and command created by this method are released; a caller's
            ' command is left untouched.
            If ContextCommand Is Nothing Then
                Connection.Close()

                Command.Dispose()
                Connection.Dispose()
            End If

            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
        End Try

        Return Mode

    End Function

    ''' <summary>
    ''' Uses the same ContextCommand-or-own-connection pattern as GetCustomerMultiStoreBillingMode,
    ''' but returns a nullable Integer.
    ''' </summary>
    Public Function GetCustomerBillToId(CustomerId As Integer, Optional ContextCommand As SqlClient.SqlCommand = Nothing) As Integer?
        Dim Connection As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand

        If ContextCommand IsNot Nothing Then
            Command = ContextCommand
        Else
            Connection = New SqlClient.SqlConnection(ConnString)
            Command = New SqlClient.SqlCommand

            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = System.Data.CommandType.Text
        End If

        Dim CommandString As String
        Dim Reader As SqlClient.SqlDataReader

        Dim BillToId As Integer?

        Try
            CommandString = " SELECT BillToId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
            Command.CommandText = CommandString
            ' A missing row converts to an empty nullable. A NULL column or a query error ends in
            ' the catch, so each of these cases comes back as Nothing.
            BillToId = Command.ExecuteScalar
        Catch ex As Exception
            BillToId = Nothing
        Finally
            If ContextCommand Is Nothing Then
                Connection.Close()

                Command.Dispose()
                Connection.Dispose()
            End If

            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
        End Try

        Return BillToId

    End Function

    ''' <summary>
    ''' Looks up the group by its account number, trimming the argument before binding it as a
    ''' parameter. Unlike the lookups that return -1, a missing group raises an exception.
    ''' </summary>
    Public Function GetCustomerGroupId(AccountNumber As String) As Integer
        Dim conn As New SqlConnection(connectionString)
        Try

            Dim cmdString As String = "select GroupId from tblCustomerGroups where AccountNumber  = @AccountNumber"
            Dim cmd As New SqlCommand(cmdString, conn)
            cmd.Parameters.AddWithValue("@AccountNumber", AccountNumber.Trim)

            conn.Open()

            ' The scalar is read as a String. That lets an absent or NULL value be detected with
            ' IsNullOrEmpty before the implicit conversion to the Integer return type.
            Dim groupId As String = cmd.ExecuteScalar()
            If String.IsNullOrEmpty(groupId) Then

                ' The message includes the account number exactly as passed, before trimming.
                Throw New Exception("No se encuentra el grupo [" & AccountNumber & "] en jalrino")

            End If

            Return groupId


        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The account number searched is CustomerCode followed directly by DCName, with no separator.
    ''' For example, "C100" and "NORTH" search for "C100NORTH".
    ''' </summary>
    Public Function GetCustomerIdFromAccountNumber(CustomerCode As String, DCName As String) As Integer
        Dim conn As New SqlConnection(connectionString)
        Try

            Dim cmdString As String = "Select CustomerId from tblCustomers where AccountNumber = @AccountNumber"
            Dim cmd As New SqlCommand(cmdString, conn)
            cmd.Parameters.AddWithValue("@AccountNumber", CustomerCode & DCName)

            conn.Open()

            Dim customerId As String = cmd.ExecuteScalar()
            If String.IsNullOrEmpty(customerId) Then
                ' -1 signals that no customer has that account number.
                Return -1
            Else
                Return customerId
            End If


        Catch ex As Exception

            Throw ex

        Finally

            conn.Close()
            conn.Dispose()
        End Try

    End Function

#Region "CustomerGroupsAndCenters"

    ''' <summary>
    ''' Returns the group linked to a center, or -1 when the center has no row. If several rows
    ''' exist, ExecuteScalar takes the first one returned.
    ''' </summary>
    Public Function GetCustomerGroupsAndCentersGroupId(CenterId As Integer) As Integer
        Dim conn As New SqlConnection(connectionString)
        Try

            Dim cmdString As String = "Select GroupId from tblCustomerGroupsAndCenters where CenterId= " & CenterId
            Dim cmd As New SqlCommand(cmdString, conn)

            conn.Open()

            Dim groupId As String = cmd.ExecuteScalar()
            If String.IsNullOrEmpty(groupId) Then
                Return -1
            Else
                Return groupId
            End If


        Catch ex As Exception

            Throw ex

        Finally

            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' First counts rows that already pair this group with this center. If one exists, that count
    ''' is returned and nothing is written. Otherwise the center's existing row is moved to the
    ''' group, and the number of affected rows is returned. A result of 0 therefore means the center
    ''' had no row at all; InsertCustomerGroupsAndCenters is the method that creates one.
    ''' </summary>
    Public Function UpdateCustomerGroupsAndCenters(customerGroupId As Integer, centerId As Integer, contextCommand As SqlCommand) As Integer


        Try
            contextCommand.CommandText = "SELECT COUNT(*) FROM tblCustomerGroupsAndCenters WHERE GroupId = @CustomerGroupId AND CenterId = @CenterId"

            ' The shared command may carry parameters from earlier statements. Clearing them
            ' avoids duplicate parameter names when these two are added.
            contextCommand.Parameters.Clear()
            contextCommand.Parameters.Add(New SqlParameter("@CustomerGroupId", customerGroupId))

            contextCommand.Parameters.Add(New SqlParameter("@CenterId", centerId))

            ' ExecuteScalar returns the count as an Object; it is converted to text before
            ' Integer.Parse reads it.
            Dim result As Integer = Integer.Parse(contextCommand.ExecuteScalar())

            If result = 0 Then
                ' Reuses the same @CustomerGroupId and @CenterId parameters bound for the count
                ' query.
                contextCommand.CommandText = "UPDATE tblCustomerGroupsAndCenters SET GroupId = @CustomerGroupId WHERE CenterId = @CenterId"

                result = contextCommand.ExecuteNonQuery()
            End If

            Return result

        Catch ex As Exception
            Throw ex
        Finally
            ' Clears again so the caller's next statement on this command does not inherit these
            ' parameters.
            contextCommand.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Adds a group-center row on the caller's command. Both values are integers written straight
    ''' into the statement, and the affected-row count is returned.
    ''' </summary>
    Public Function InsertCustomerGroupsAndCenters(customerGroupId As Integer, centerId As Integer, contextCommand As SqlCommand) As Integer
        Dim cmdString As String
        Dim result As Integer

        Try
            cmdString = "Insert into tblCustomerGroupsAndCenters (GroupId, CenterId) Values(" & customerGroupId & " ," & centerId & ")"

            contextCommand.CommandText = cmdString

            result = contextCommand.ExecuteNonQuery() 'result must be 1

            Return result

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns every tblCustomerCentersAndStores row for the store; the table is empty when the
    ''' store has no link.
    ''' </summary>
    Public Function GetCustomerCentersAndStoresFromStoreId(StoreId As Integer) As DataTable
        Dim sqlString As String
        Dim dtbl As DataTable
        Try

            sqlString = "Select * from tblCustomerCentersAndStores where storeId = " & StoreId

            dtbl = GetDataTable(sqlString)
            Return dtbl
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Moves the store's link row to the given group and center. 0 is returned when the store has
    ''' no row to update.
    ''' </summary>
    Public Function UpdateCustomerCentersAndStores(customerGroupId As Integer, centerId As Integer, storeId As Integer, contextCommand As SqlCommand) As Integer
        Dim cmdString As String
        Dim result As Integer

        Try
            cmdString = "Update tblCustomerCentersAndStores set GroupId = " & customerGroupId & ",  CenterId= " & centerId & " where storeId = " & storeId

            contextCommand.CommandText = cmdString

            result = contextCommand.ExecuteNonQuery() 'result must be 1

            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Creates the store's link to a group and center on the caller's command and returns the
    ''' affected-row count.
    ''' </summary>
    Public Function InsertCustomerCentersAndStores(customerGroupId As Integer, centerId As Integer, storeId As Integer, contextCommand As SqlCommand) As Integer
        Dim cmdString As String
        Dim result As Integer
        Try
            cmdString = "Insert into tblCustomerCentersAndStores (GroupId, CenterId, StoreId) Values(" & customerGroupId & " ," & centerId & "," & storeId & ")"

            contextCommand.CommandText = cmdString

            result = contextCommand.ExecuteNonQuery() 'result must be 1

            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Maps a state to its country through tblStates and returns the trimmed country code.
    ''' </summary>
    Public Function GetCountryCode(StateId As String) As String
        Dim SqlString As String
        ' Single quotes in the state id are doubled so the value stays one T-SQL string literal.
        SqlString = "SELECT Code FROM tblCountries where CountryId = ( " & _
                    " SELECT CountryId FROM tblStates WHERE StateId = '" & StateId.Trim.Replace("'", "''") & "')"

        Dim CountryCode As String = GetScalar(SqlString)

        Return CountryCode.Trim
    End Function

    ''' <summary>
    ''' Returns the customers that belong to the '_Importers' customer group, ordered by name.
    ''' </summary>
    Public Function GetCustomerImporter() As DataTable
        ' LTRIM lets group names stored with leading spaces still match. SQL Server's equality
        ' comparison already ignores trailing spaces.
        Dim sqlString As String
        sqlString = " SELECT * FROM tblCustomers WHERE CustomerGroupId IN" & _
                    " (  SELECT GroupId FROM tblCustomerGroups WHERE LTRIM(Name)='_Importers')" & _
                    " ORDER BY Name"
        Return GetDataTable(sqlString)
    End Function

    ''' <summary>
    ''' Gets a customer name, knowing the ID
    ''' </summary>
    ''' <param name="CustomerId">The id of the customer we want to retreive the name</param>
    ''' <returns>The name of the customer selected, knowing the ID</returns>
    Public Function GetCustomerName(CustomerId As String) As String
        Dim SqlString As String
        ' CustomerId arrives as text and is compared as a quoted literal, with embedded quotes
        ' doubled.
        SqlString = "SELECT Name FROM tblCustomers WHERE CustomerId = '" & CustomerId.Replace("'", "''") & "'"

        Dim CustomerName As String = GetScalar(SqlString)

        Return CustomerName.Trim
    End Function

#Region "Customer Product Codes"

    ''' <summary>
    ''' CustomerIds is a comma-separated list. Any "-1" means every customer in the group, and the
    ''' token "NULL" selects identifiers that have no customer assigned. SearchText is a
    ''' contains-match over five columns, and the sort column and direction are normalized before
    ''' use.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiers(ByVal CustomerGroupId As Integer, ByVal CustomerIds As String, ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String) As DataTable

        Dim sqlString As String
        Dim isNull As String = ""

        sqlString = "SELECT tblCustomerRecipeIdentifiers.CustomerRecipeIdentifierId, dbo.GetProductFormat(tblCustomerRecipeIdentifiers.RecipeId, 5) AS ProductCode, tblCustomerRecipeIdentifiers.Name, "
        sqlString += "tblCustomerRecipeIdentifiers.Slot, tblCustomerRecipeIdentifiers.UPC, tblCustomerRecipeIdentifiers.ItemNumber, tblCustomerRecipeIdentifiers.Price, tblCustomerRecipeIdentifiers.RetailPrice, "
        sqlString += "tblCustomerRecipeIdentifiers.FinalPrice, tblCustomerRecipeIdentifiers.DefaultPack AS Pack, tblCustomerRecipeIdentifiers.VarianceDays, tblCustomerRecipeIdentifiers.UPCComments, tblEDIInternalVendorAccounts.Name AS EDIAccountNumber, tblCustomers.Name AS Customer "
        sqlString += "FROM tblCustomerRecipeIdentifiers LEFT OUTER JOIN tblEDIInternalVendorAccounts ON "
        sqlString += " tblCustomerRecipeIdentifiers.EDIInternalVendorAccountId = tblEDIInternalVendorAccounts.EDIInternalVendorAccountId "
        sqlString += "LEFT OUTER JOIN tblCustomers ON tblCustomerRecipeIdentifiers.CustomerId = tblCustomers.CustomerId "

        sqlString += " WHERE tblCustomerRecipeIdentifiers.CustomerGroupId = " & CustomerGroupId.ToString

        ' Contains checks the whole string, so a list such as "5,-1" also disables the customer
        ' filter.
        If Not CustomerIds.Contains("-1") Then

            sqlString += " AND ("
            ' Trace: "NULL,5,7" adds the IS NULL test, strips "NULL," to leave "5,7", then appends
            ' " OR ... in(5,7)". A lone "NULL" has no comma, so the Replace leaves it unchanged.
            ' It then equals "NULL" exactly and the IN part is skipped.
            If CustomerIds.Contains("NULL") Then
                sqlString += " tblCustomerRecipeIdentifiers.CustomerId IS NULL"
                isNull = "NULL"
                CustomerIds = Replace(CustomerIds, "NULL,", "")
            End If

            If CustomerIds <> "NULL" Then
                If isNull = "NULL" Then sqlString += " OR "
                ' FormatCustomerIdList re-parses each entry as an integer before it is placed in
                ' the IN list.
                sqlString += " tblCustomers.CustomerId in(" & FormatCustomerIdList(CustomerIds) & ") "
            End If

            sqlString += ") "

        End If

        If SearchText <> "" Then
            ' Quotes are doubled so the search text stays inside its LIKE literals.
            SearchText = Replace(SearchText, "'", "''")
            sqlString += " AND (RecipeId LIKE '%" & SearchText & "%' "
            sqlString += "OR tblCustomerRecipeIdentifiers.Name LIKE '%" & SearchText & "%' "
            sqlString += "OR Slot LIKE '%" & SearchText & "%' "
            sqlString += "OR UPC LIKE '%" & SearchText & "%' "
            sqlString += "OR ItemNumber LIKE'%" & SearchText & "%') "
        End If

        'Sorting
        sqlString += " ORDER BY " & QuoteSortColumn(SortBy) & " " & FormatSortDirection(SortMode)

        Return GetDataTable(sqlString)
    End Function

    ''' <summary>
    ''' Splits on commas and trims each entry. The token NULL is kept as written; every other entry
    ''' is parsed as an integer with the invariant culture and written back. For example, " 5, 07"
    ''' becomes "5,7". A non-numeric or empty entry, such as one left by a trailing comma, makes
    ''' Integer.Parse throw.
    ''' </summary>
    Private Shared Function FormatCustomerIdList(ByVal ids As String) As String
        Dim parts As New List(Of String)
        For Each part As String In ids.Split(","c)
            Dim value As String = part.Trim()
            If value = "NULL" Then
                parts.Add(value)
            Else
                parts.Add(Integer.Parse(value, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Splits on dots and wraps each part in brackets. Existing brackets are removed first and any
    ''' inner ] is doubled. For example, "tblCustomers.Name" becomes "[tblCustomers].[Name]",
    ''' "[Name]" stays "[Name]" and "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal column As String) As String
        Dim parts As New List(Of String)
        For Each part As String In If(column, "").Trim().Split("."c)
            Dim name As String = part.Trim()
            If name.Length >= 2 AndAlso name.StartsWith("[") AndAlso name.EndsWith("]") Then
                name = name.Substring(1, name.Length - 2).Replace("]]", "]")
            End If
            parts.Add("[" & name.Replace("]", "]]") & "]")
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Only "DESC", after trimming and in any letter case, gives a descending sort. Nothing or any
    ''' other text gives "ASC".
    ''' </summary>
    Private Shared Function FormatSortDirection(ByVal mode As String) As String
        If mode IsNot Nothing AndAlso mode.Trim().Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

    ''' <summary>
    ''' Runs one query per identifier on a single connection and builds one sale order line per row
    ''' found. Identifiers with no row are skipped, and the output keeps the input order. For
    ''' combos, component rows are loaded through GetDataTable and attached as UPCProducts.
    ''' </summary>
    Public Function GetSaleOrderLinesByCustomerRecipeIdentifiersIds(CustomerRecipeIdentifierIdS As List(Of Integer)) As List(Of JalriNo.BusinessEntities.SaleOrderLine)

        Dim connection As New SqlClient.SqlConnection(ConnString)
        Dim command As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim sqlString As String
        Dim recipeIdentifier As CustomerRecipeIdentifier
        Dim orderLine As SaleOrderLine
        Dim SaleOrderLineList As New List(Of SaleOrderLine)

        Dim ComponentProduct As ProductSpecification
        Dim comboProducts As DataTable

        Dim rowindex As Integer = 0

        connection.Open()
        command.Connection = connection


        Try

            For Each customerRecipeIdentifierId As Integer In CustomerRecipeIdentifierIdS

                sqlString = "  SELECT * "
                sqlString &= " FROM tblCustomerRecipeIdentifiers "
                sqlString &= " WHERE CustomerRecipeIdentifierId = " & customerRecipeIdentifierId.ToString

                command.CommandText = sqlString

                ' The reader is reused each iteration and closed at the end of the loop body. A
                ' connection can serve only one open reader at a time, so the next ExecuteReader
                ' needs it closed.
                reader = command.ExecuteReader()
                If reader.Read Then

                    orderLine = New SaleOrderLine
                    recipeIdentifier = LoadCustomerRecipeIdentifier(reader)

                    ' The line's product, UPC label number, price, slot (as SKU), default pack,
                    ' name and retail price all come from the customer's recipe identifier.
                    orderLine.Product = recipeIdentifier.Product
                    orderLine.UPCBox = New UPCLabel
                    orderLine.UPCBox.Number = recipeIdentifier.UPC
                    orderLine.Price = recipeIdentifier.Price
                    orderLine.SKU = recipeIdentifier.Slot
                    orderLine.Pack = recipeIdentifier.DefaultPack
                    orderLine.ProductName = recipeIdentifier.Name
                    orderLine.UPCBox.RetailPrice = recipeIdentifier.RetailPrice
                    orderLine.Product.IsCombo = recipeIdentifier.IsCombo


                    'validate combo
                    If orderLine.Product.IsCombo Then

                        ' Component rows are children that point back through
                        ' ParentCustomerRecipeIdentifierId. They are ordered by RecipeId and carry
                        ' the same computed ProductCode column as GetCustomerRecipeIdentifiers.
                        sqlString = "select *, dbo.GetProductFormat(tblCustomerRecipeIdentifiers.RecipeId, 5) AS ProductCode from tblCustomerRecipeIdentifiers where " & _
                            " ParentCustomerRecipeIdentifierId = " & customerRecipeIdentifierId.ToString & " order by RecipeId"

                        comboProducts = GetDataTable(sqlString)

                        orderLine.UPCProducts = New List(Of JalriNo.Products.BusinessEntities.ProductSpecification)

                        For Each row As DataRow In comboProducts.Rows

                            ComponentProduct = New JalriNo.Products.BusinessEntities.ProductSpecification
                            ' Each component gets both its UPC label and its product built from
                            ' the same row.
                            ComponentProduct.UPCLabel = LoadComboProductComponentUPCLabel(row)
                            ComponentProduct.Product = LoadComboProductComponentUPCProduct(row)
                            orderLine.UPCProducts.Add(ComponentProduct)

                        Next
                    End If

                    SaleOrderLineList.Add(orderLine)

                End If
                reader.Close()

            Next

        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try

        Return SaleOrderLineList

    End Function

    ''' <summary>
    ''' A ProductCode or DefaultPack that cannot be read from the row becomes an empty string.
    ''' RecipeId has no such guard, so the row must contain it.
    ''' </summary>
    Private Function LoadComboProductComponentUPCProduct(ByVal dataRow As DataRow) As JalriNo.Products.BusinessEntities.Product

        Dim ComponentProduct As New JalriNo.Products.BusinessEntities.Product
        Dim ProductCode As String
        Dim DefaultPack As String

        Try
            ProductCode = dataRow("ProductCode").ToString.Trim
        Catch ex As Exception
            ProductCode = ""
        End Try

        Try
            DefaultPack = dataRow("DefaultPack").ToString.Trim
        Catch ex As Exception
            DefaultPack = ""
        End Try

        ComponentProduct.ProductType.Code = ProductCode
        ComponentProduct.Pack = DefaultPack
        ComponentProduct.Id = dataRow("RecipeId")

        Return ComponentProduct
    End Function

    ''' <summary>
    ''' Only UPC, Name, RetailPrice and UPCComments are read from the row. Any of them that cannot
    ''' be read becomes an empty string.
    ''' </summary>
    Private Function LoadComboProductComponentUPCLabel(ByVal dataRow As DataRow) As JalriNo.Products.BusinessEntities.UPCLabel

        Dim ComponentUPCLabel As New JalriNo.Products.BusinessEntities.UPCLabel
        Dim UPCNumber As String
        Dim UPCName As String
        Dim RetailPrice As String
        Dim PullDate As String

        Dim UPCComments As String
        Dim AlternativeUPCName As String

        Try
            UPCNumber = dataRow("UPC").ToString.Trim
        Catch ex As Exception
            UPCNumber = ""
        End Try

        Try
            UPCName = dataRow("Name").ToString.Trim
        Catch ex As Exception
            UPCName = ""
        End Try

        Try
            ' Retail price is kept as the text form of the column value.
            RetailPrice = dataRow("RetailPrice").ToString.Trim
        Catch ex As Exception
            RetailPrice = ""
        End Try

        Try
            UPCComments = dataRow("UPCComments").ToString.Trim
        Catch ex As Exception
            UPCComments = ""
        End Try

        ComponentUPCLabel.Name = UPCName
        ComponentUPCLabel.Number = UPCNumber
        ComponentUPCLabel.RetailPrice = RetailPrice
        ComponentUPCLabel.PullDate = PullDate
        ComponentUPCLabel.Comments = UPCComments
        ComponentUPCLabel.AlternativeUPCName = AlternativeUPCName

        Return ComponentUPCLabel
    End Function

    ''' <summary>
    ''' Finds a customer from an integration code scoped to one EDI trading partner. IntegrationCode
    ''' and EdiTradingPartnerIdentifier are required, and a blank value throws before any database
    ''' work. Returns Nothing when no customer matches.
    ''' </summary>
    Public Function GetThinCustomerByIntegrationCode(StandardCode As String, CodeTypeCode As String, IntegrationCode As String, EdiTradingPartnerIdentifier As String) As ThinCustomer

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As IDataReader
        Dim ThinCust As ThinCustomer = Nothing

        If String.IsNullOrWhiteSpace(IntegrationCode) Then
            Throw New Exception("IntegrationCode value could not be null, white space or empty.")
        End If

        If String.IsNullOrWhiteSpace(EdiTradingPartnerIdentifier) Then
            Throw New Exception("EdiTradingPartnerIdentifier value could not be null, white space or empty.")
        End If

        Dim SqlString As String

        SqlString = "  SELECT * FROM tblCustomers "

        ' If either StandardCode or CodeTypeCode is blank, the integration code is matched against
        ' the account number. Otherwise it must match a qryCustomerCodes row with all three
        ' values.
        If String.IsNullOrWhiteSpace(StandardCode) OrElse String.IsNullOrWhiteSpace(CodeTypeCode) Then
            SqlString &= " WHERE RTRIM(AccountNumber) = @IntegrationCode "
        Else
            SqlString &= " WHERE CustomerId IN (SELECT CustomerId FROM qryCustomerCodes WHERE RTRIM(Code) = @IntegrationCode "
            SqlString &= "                      AND RTRIM(StandardCode) = @StandardCode "
            SqlString &= "                      AND RTRIM(CodeTypeCode) = @CodeTypeCode) "
            Command.Parameters.AddWithValue("@StandardCode", StandardCode.Trim)
            Command.Parameters.AddWithValue("@CodeTypeCode", CodeTypeCode.Trim)
        End If
        Command.Parameters.AddWithValue("@IntegrationCode", IntegrationCode.Trim)

        ' Both branches are then restricted to customers whose group belongs to the trading
        ' partner with this identifier.
        SqlString &= " AND CustomerGroupId IN ( "
        SqlString &= "     SELECT GroupId FROM tblCustomerGroups WHERE EDITradingPartnerId IN ( "
        SqlString &= "            SELECT EDITradingPartnerId FROM tblEDITradingPartners WHERE RTRIM(TradingPartnerIdentifier) = @EdiTradingPartnerIdentifier "
        SqlString &= "     ) "
        SqlString &= " ) "
        Command.Parameters.AddWithValue("@EdiTradingPartnerIdentifier", EdiTradingPartnerIdentifier.Trim)


        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = SqlString

            Reader = Command.ExecuteReader()

            ' Only the first matching row is used.
            If Reader.Read() Then

                ThinCust = LoadThinCustomer(Reader)

            Else

                ThinCust = Nothing

            End If

        Catch ex As Exception

            Throw ex

        Finally

            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If

            ' The connection is closed and disposed only if it reached the open state.
            If Connection IsNot Nothing AndAlso Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If

            Command.Dispose()

        End Try

        Return ThinCust

    End Function

#End Region

#End Region

End Class
