' Reads and writes customer-related rows in SQL Server: customers due to ship on a weekday,
' distribution-center checks, lookups by account number, group or EDI trading partner, state and
' country ids, and customer lists for reports. Each public method opens its own connection from
' the shared ConnString, runs one command, and closes the reader, connection and command in a
' Finally block. GetCustomersToShip first asks IsDistributionCenter whether to narrow the query,
' then passes the collected ids to GetThinCustomers. The report queries pass caller-supplied group
' lists and sort options through FormatGroupIdList and FormatOrderBy before joining them into the
' SQL text.
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports GalviNor.Core.DBManagers
Imports GalviNor.Core.Objects

Partial Public Class DBManagerCustomers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "GetCustomersToShip"

    ''' <summary>
    ''' Returns thin customers in CustomerGroupId whose shipping day matches Day, as stored in
    ''' tblCustomersAndShippingDays. When CustomerId is a center of that group, only its stores are
    ''' kept. Day is written as its enum number, so DayOfWeek.Monday becomes "Day = 1" and Sunday
    ''' becomes "Day = 0".
    ''' </summary>
    Public Function GetCustomersToShip(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal Day As System.DayOfWeek) As List(Of ThinCustomer)
        ' Arrange data selection
        Dim SelectSql As String = ""
        Dim DbConn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim CustomersIds As New List(Of Integer)

        ' Need see if is a distribution center
        Dim IsADistributionCenter As Boolean = IsDistributionCenter(CustomerId, CustomerGroupId)

        ' All
        SelectSql = " SELECT CustomerId FROM tblCustomersAndShippingDays WHERE Day = " & CType(Day, Integer)
        ' The correlated subquery looks up each customer's group in qryCustomersAndGroups. A
        ' customer with no row there yields NULL, the comparison is not true, and that customer is
        ' left out.
        SelectSql = SelectSql & " AND (SELECT GroupId FROM qryCustomersAndGroups WHERE CustomerId = tblCustomersAndShippingDays.CustomerId) = " & CustomerGroupId.ToString

        ' Filter by center
        If IsADistributionCenter Then
            ' The IN subquery is opened here and closed by the ")" appended on the next line, so
            ' both lines must stay together.
            SelectSql = SelectSql & " AND CustomerId IN(SELECT StoreId FROM tblCustomerCentersAndStores WHERE CenterId = " & CustomerId.ToString
            SelectSql = SelectSql & " AND GroupId = " & CustomerGroupId.ToString & ")"
        End If

        ' Open connection
        DbConn.Open()
        DbCmd.Connection = DbConn
        DbCmd.CommandText = SelectSql

        Try
            ' Run sql
            DataReader = DbCmd.ExecuteReader

            ' Each row's CustomerId is parsed as an integer in reader order. No rows leaves the
            ' list empty.
            Do Until Not DataReader.Read
                ' Serialize
                CustomersIds.Add(Integer.Parse(DataReader("CustomerId")))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            ' DEsCarga de Datos
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            DbConn.Close()
            DbConn.Dispose()
            DbCmd.Dispose()
        End Try

        ' The connection is already closed at this point. The id list, possibly empty, is handed
        ' to GetThinCustomers to load the full thin customers.
        Return GetThinCustomers(CustomersIds)
    End Function

#End Region

#Region "IsDistributionCenter"

    ''' <summary>
    ''' Verify if customer is a distribution center 
    ''' </summary>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    Public Function IsDistributionCenter(ByVal CustomerId As Integer, ByVal CustomerGroupId As Integer) As Boolean
        Dim SQL As String
        Dim DbConn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd = New SqlClient.SqlCommand
        Dim IsCenter As Boolean = False

        DbConn.Open()
        DbCmd.Connection = DbConn

        Try
            ' Any row whose CenterId equals the customer in that group is enough. TOP 1 limits the
            ' result, and ExecuteScalar returns Nothing when no row exists, which leaves IsCenter
            ' False.
            SQL = "SELECT TOP 1 CenterId FROM tblCustomerCentersAndStores WHERE CenterId = " & CustomerId.ToString & " AND GroupId = " & CustomerGroupId.ToString
            DbCmd.CommandText = SQL
            If DbCmd.ExecuteScalar IsNot Nothing Then IsCenter = True
        Catch ex As Exception
            Throw ex
        Finally
            DbConn.Close()
            DbCmd.Dispose()
        End Try

        Return IsCenter
    End Function

#End Region

    ''' <summary>
    ''' Verify if customer account number exists
    ''' </summary>
    Public Function ExistsCustomer(ByVal AccountNumber As String) As Boolean
        Dim SQL As String
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DbResult As Object
        Dim RetrurnValue As Boolean = False

        Dbconn.Open()
        DbCmd.Connection = Dbconn
        SQL = "SELECT CustomerId FROM tblCustomers WHERE AccountNumber = @AccountNumber"
        DbCmd.CommandText = SQL
        ' A Nothing account number is sent as an empty string, so the parameter always carries a
        ' value.
        DbCmd.Parameters.AddWithValue("@AccountNumber", If(AccountNumber, ""))

        Try
            DbResult = DbCmd.ExecuteScalar

            ' A match requires a non-null CustomerId. Both "no row" (Nothing) and a NULL column
            ' (DBNull) count as not found.
            If Not DbResult Is Nothing AndAlso Not DbResult Is DBNull.Value Then
                RetrurnValue = True
            Else
                RetrurnValue = False
            End If
        Catch ex As Exception
            ' Errors while executing the query report False instead of raising. Open runs before
            ' the Try, so a failure to connect still throws.
            RetrurnValue = False
        Finally
            Dbconn.Close()
            DbCmd.Dispose()
            Dbconn.Dispose()
        End Try

        Return RetrurnValue
    End Function

    ''' <summary>
    ''' Get a specific customer by account number
    ''' </summary>
    Public Function GetCustomer(ByVal AccountNumber As String) As Customer
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DbReader As IDataReader
        ' Variable to return 
        Dim Returnedcustomer As New Customer
        ' Variable to load Sql
        Dim Sql As String = "SELECT * FROM tblCustomers WHERE AccountNumber = @AccountNumber"
        ' Open connection
        Dbconn.Open()
        DbCmd.Connection = Dbconn

        DbCmd.CommandText = Sql
        DbCmd.Parameters.AddWithValue("@AccountNumber", If(AccountNumber, ""))

        Try
            DbReader = DbCmd.ExecuteReader
            ' Serialize
            If DbReader.Read Then
                ' Only the first matching row is loaded. Further rows with the same account number
                ' are ignored.
                Returnedcustomer = LoadCustomer(DbReader)
            Else
                ' The placeholder Customer created above is replaced by Nothing, so callers get
                ' Nothing when the account is unknown.
                Returnedcustomer = Nothing
            End If
        Catch Ex As Exception
            Throw Ex
        Finally
            If DbReader IsNot Nothing AndAlso Not DbReader.IsClosed Then DbReader.Close()
            Dbconn.Close()
            Dbconn.Dispose()
            DbCmd.Dispose()
        End Try

        Return Returnedcustomer
    End Function

    ''' <summary>
    ''' Get customer by Account Number and Group
    ''' </summary>
    Public Function GetCustomerByAccountNumberAndGroup(ByVal AccountNumber As String, ByVal CustomerGroupId As Integer) As Customer
        Dim dbConn As New SqlClient.SqlConnection(ConnString)
        Dim dbCmd As New SqlClient.SqlCommand
        Dim dbDataReader As IDataReader
        Dim customer As Customer = Nothing

        ' The check runs before any connection is opened, so a missing account number costs no
        ' database round trip.
        If String.IsNullOrEmpty(AccountNumber) Then
            Throw New Exception("AccountNumber could not be null or empty.")
        End If

        ' Arrange Sql
        Dim sql As String = "SELECT * FROM tblCustomers "
        ' A negative group id selects customers with no group. For example, -1 produces "WHERE
        ' CustomerGroupId Is Null", while 4 produces "WHERE CustomerGroupId = 4".
        If CustomerGroupId >= 0 Then
            sql &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            sql &= " WHERE CustomerGroupId Is Null "
        End If
        ' RTrim on the column and Trim on the parameter let "A100 " match a stored "A100" padded
        ' with trailing blanks. Leading blanks in the stored value are not removed.
        sql &= " AND RTrim(AccountNumber) = @AccountNumber"
        dbCmd.Parameters.AddWithValue("@AccountNumber", AccountNumber.Trim)

        dbConn.Open()

        Try
            dbCmd.Connection = dbConn
            dbCmd.CommandText = sql
            dbDataReader = dbCmd.ExecuteReader()

            If dbDataReader.Read Then
                customer = LoadCustomer(dbDataReader)
            Else
                customer = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Close connection
            If Not dbDataReader Is Nothing Then
                If Not dbDataReader.IsClosed Then
                    dbDataReader.Close()
                End If
            End If
            dbConn.Close()
            dbConn.Dispose()
            dbCmd.Dispose()
        End Try

        Return customer
    End Function

    ''' <summary>
    ''' Get customer by Account Number and Edi trading partner
    ''' </summary>
    Public Function GetCustomerByAccountNumberAndEdiTradingPartner(ByVal AccountNumber As String, ByVal EdiTradingPartnerIdentifier As String) As Customer
        Dim dbConn As New SqlClient.SqlConnection(ConnString)
        Dim dbCmd As New SqlClient.SqlCommand
        Dim dbDataReader As IDataReader
        Dim customer As Customer = Nothing

        If String.IsNullOrEmpty(AccountNumber) Then
            Throw New Exception("AccountNumber could not be null or empty.")
        End If

        ' Arrange Sql
        Dim sql As String = "  SELECT * FROM tblCustomers "
        ' The customer's group must belong to the trading partner whose identifier matches after
        ' trailing blanks are trimmed. The inner "= (" subquery must yield at most one trading
        ' partner for the identifier, or SQL Server raises an error that is rethrown.
        sql &= " WHERE RTrim(AccountNumber) = @AccountNumber "
        sql &= " AND CustomerGroupId IN ( "
        sql &= "     SELECT CustomerGroupId FROM tblCustomerGroups WHERE EDITradingPartnerId = ("
        sql &= "            SELECT EDITradingPartnerId FROM tblEDITradingPartners WHERE RTrim(TradingPartnerIdentifier) = @TradingPartnerIdentifier "
        sql &= "     ) "
        sql &= " ) "
        dbCmd.Parameters.AddWithValue("@AccountNumber", AccountNumber.Trim)
        ' EdiTradingPartnerIdentifier must not be Nothing. Trim is called on it before the
        ' connection opens.
        dbCmd.Parameters.AddWithValue("@TradingPartnerIdentifier", EdiTradingPartnerIdentifier.Trim)

        dbConn.Open()

        Try
            dbCmd.Connection = dbConn
            dbCmd.CommandText = sql
            dbDataReader = dbCmd.ExecuteReader()

            If dbDataReader.Read Then
                customer = LoadCustomer(dbDataReader)
            Else
                customer = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Close connection
            If Not dbDataReader Is Nothing Then
                If Not dbDataReader.IsClosed Then
                    dbDataReader.Close()
                End If
            End If
            dbConn.Close()
            dbConn.Dispose()
            dbCmd.Dispose()
        End Try

        Return customer
    End Function


    ''' <summary>
    ''' Get a specific Thin customer by account number
    ''' </summary>
    Public Function GetThinCustomer(ByVal AccountNumber As String) As ThinCustomer
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DbReader As SqlClient.SqlDataReader
        Dim ReturnThinCustomer As ThinCustomer

        ' Variable to load Sql
        Dim Sql As String = " SELECT *, ISNULL(Alias,'') AS Alias FROM qryCustomers "
        Sql &= " WHERE AccountNumber = @AccountNumber"

        ' Open connection
        Dbconn.Open()
        DbCmd.Connection = Dbconn

        DbCmd.CommandText = Sql
        ' As in the other account lookups, Nothing is sent as an empty string and matches no
        ' normal account.
        DbCmd.Parameters.AddWithValue("@AccountNumber", If(AccountNumber, ""))

        Try
            DbReader = DbCmd.ExecuteReader
            ' Serialize
            If DbReader.Read Then
                ' LoadThinCustomer maps the first row only. The method returns Nothing when the
                ' view has no such account.
                ReturnThinCustomer = LoadThinCustomer(DbReader)
            Else
                ReturnThinCustomer = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Close connection
            If DbReader IsNot Nothing AndAlso Not DbReader.IsClosed Then DbReader.Close()
            Dbconn.Close()
            Dbconn.Dispose()
            DbCmd.Dispose()
        End Try

        Return ReturnThinCustomer
    End Function

    ''' <summary>
    ''' Get a specific Thin customer by id; Nothing when not found.
    ''' </summary>
    Public Function GetThinCustomer(ByVal CustomerId As Integer) As ThinCustomer
        ' Delegates to the list-based lookup with a one-element list. FirstOrDefault yields
        ' Nothing when the id is not found.
        Return GetThinCustomersByIds(New List(Of Integer) From {CustomerId}).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Get state ID by state code
    ''' </summary>
    ''' <param name="StateCode">State code</param>
    ''' <returns>State id</returns>
    Public Function GetStateId(ByVal StateCode As String) As Integer
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DbResult As Object
        Dim Sql As String = ""

        Sql = "SELECT TOP 1 StateId FROM tblStates WHERE Code = @Code"
        ' The code is uppercased and trimmed before the query, so " ny" is sent as "NY". StateCode
        ' must not be Nothing.
        DbCmd.Parameters.AddWithValue("@Code", StateCode.ToUpper.Trim)

        Dbconn.Open()
        DbCmd.Connection = Dbconn
        DbCmd.CommandText = Sql

        Try
            DbResult = DbCmd.ExecuteScalar
            ' ExecuteScalar returns Nothing when no state has the code, and -1 marks "not found".
            If DbResult Is Nothing Then DbResult = -1
        Catch
            ' Any query failure also yields -1, so callers cannot tell a missing state from an
            ' error. Open is outside the Try and can still throw.
            DbResult = -1
        Finally
            Dbconn.Close()
            DbCmd.Dispose()
            Dbconn.Dispose()
        End Try

        ' DbResult is an Object and is converted to Integer on return. Both the -1 sentinel and
        ' the StateId value take this path.
        Return DbResult
    End Function

    ''' <summary>
    ''' Get state ID by state code and country code
    ''' </summary>
    ''' <param name="StateCode">State code</param>
    ''' <param name="CountryCode">Country code</param>
    ''' <returns>State id</returns>
    Public Function GetStateId(ByVal StateCode As String, ByVal CountryCode As String) As Integer
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DbResult As Object
        Dim Sql As String = ""

        ' Both codes are compared after RTRIM on the stored columns. An unknown country makes the
        ' subquery NULL, no state matches, and -1 is returned. Several countries sharing a code
        ' cause an error, which is also caught and returned as -1.
        Sql = "SELECT TOP 1 StateId FROM tblStates WHERE RTRIM(Code) = @Code AND  CountryId = (SELECT CountryId FROM tblCountries WHERE RTRIM(Code) = @CountryCode)"
        DbCmd.Parameters.AddWithValue("@Code", StateCode.ToUpper.Trim)
        ' Unlike the state code, the country code is sent as given, without uppercasing or
        ' trimming.
        DbCmd.Parameters.AddWithValue("@CountryCode", If(CountryCode, ""))

        Dbconn.Open()
        DbCmd.Connection = Dbconn
        DbCmd.CommandText = Sql

        Try
            DbResult = DbCmd.ExecuteScalar
            If DbResult Is Nothing Then DbResult = -1
        Catch
            DbResult = -1
        Finally
            Dbconn.Close()
            DbCmd.Dispose()
            Dbconn.Dispose()
        End Try

        Return DbResult
    End Function

    ''' <summary>
    ''' Get an country ID by Country code 
    ''' </summary>
    Public Function GetCountryId(ByVal Country As String) As Integer
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim DbResult As Object
        Dim Sql As String = ""

        Sql = "SELECT TOP 1 CountryId FROM tblCountries WHERE Code = @Code"
        ' The code is uppercased but not trimmed, and Country must not be Nothing. A missing
        ' country returns -1, as in GetStateId.
        DbCmd.Parameters.AddWithValue("@Code", Country.ToUpper)

        Dbconn.Open()
        DbCmd.Connection = Dbconn
        DbCmd.CommandText = Sql

        Try
            DbResult = DbCmd.ExecuteScalar

            If DbResult Is Nothing Then DbResult = -1
        Catch
            DbResult = -1
        Finally
            Dbconn.Close()
            Dbconn.Dispose()
            DbCmd.Dispose()
        End Try

        Return DbResult
    End Function

    ''' <summary>
    ''' Inserts a copy of State under a freshly allocated id. It returns that copy, or Nothing when
    ''' the insert fails.
    ''' </summary>
    Public Function InsertState(ByVal State As General.BusinessEntities.State) As General.BusinessEntities.State
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim Sql As String

        ' Keep newState 
        Dim newState As General.BusinessEntities.State = CType(State.DeepClone(), General.BusinessEntities.State)

        ' Get Next State Id
        newState.Id = CInt(GetNextID("tblStates", "StateId"))

        ' Arrange sql
        Sql = "INSERT INTO tblStates (StateId, CountryId, Name, Code) VALUES ("
        Sql &= newState.Id.ToString & ","
        ' newState.Country must be set, since its Id is written directly into the VALUES list.
        Sql &= newState.Country.Id.ToString & ","
        Sql &= "@Name,"
        Sql &= "@Code)"
        DbCmd.Parameters.AddWithValue("@Name", If(newState.Name, ""))
        DbCmd.Parameters.AddWithValue("@Code", If(newState.Code, ""))

        Dbconn.Open()

        DbCmd.Connection = Dbconn
        DbCmd.CommandText = Sql

        Try
            DbCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Insert errors are swallowed and reported as a Nothing result.
            newState = Nothing
        Finally
            Dbconn.Close()
            Dbconn.Dispose()
            DbCmd.Dispose()
        End Try

        Return newState
    End Function

    ''' <summary>
    ''' Same pattern as InsertState: clone, take the next CountryId from GetNextID, insert, and
    ''' return the clone or Nothing on failure.
    ''' </summary>
    Public Function InsertCountry(ByVal Country As General.BusinessEntities.Country) As General.BusinessEntities.Country
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand
        Dim Sql As String

        ' Keep new Country
        Dim newCountry As General.BusinessEntities.Country = CType(Country.DeepClone(), General.BusinessEntities.Country)

        ' Get Next Country Id
        newCountry.Id = CInt(GetNextID("tblCountries", "CountryId"))

        ' Arrange sql
        Sql = "INSERT INTO tblCountries (CountryId, Name, Code) VALUES ("
        Sql &= newCountry.Id.ToString & ","
        Sql &= "@Name,"
        Sql &= "@Code)"
        DbCmd.Parameters.AddWithValue("@Name", If(newCountry.Name, ""))
        DbCmd.Parameters.AddWithValue("@Code", If(newCountry.Code, ""))

        Dbconn.Open()

        DbCmd.Connection = Dbconn
        DbCmd.CommandText = Sql

        Try
            DbCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Insert errors are swallowed. The caller only sees Nothing, not the exception.
            newCountry = Nothing
        Finally
            Dbconn.Close()
            Dbconn.Dispose()
            DbCmd.Dispose()
        End Try

        Return newCountry
    End Function

#Region "Add & delete Carrier filter"

    ''' <summary>
    ''' Maps the current reader row to a CustomerAndCarrier. The reader must already be on a row and
    ''' expose every column read here. Day columns are loaded as strings, and rates as doubles,
    ''' through the FormatLoadEntitie helpers.
    ''' </summary>
    Private Function LoadCustomerAndCarrier(ByVal DataReader As IDataReader) As CustomerAndCarrier
        Dim newCustomerAndCarrier As New CustomerAndCarrier

        newCustomerAndCarrier.Id = FormatLoadEntitieInteger(DataReader("Id"))
        newCustomerAndCarrier.CustomerId = FormatLoadEntitieInteger(DataReader("CustomerId"))
        newCustomerAndCarrier.CarrierId = FormatLoadEntitieInteger(DataReader("CarrierId"))
        newCustomerAndCarrier.Sunday = FormatLoadEntitieString(DataReader("Sunday"))
        newCustomerAndCarrier.Monday = FormatLoadEntitieString(DataReader("Monday"))
        newCustomerAndCarrier.Tuesday = FormatLoadEntitieString(DataReader("Tuesday"))
        newCustomerAndCarrier.Wednesday = FormatLoadEntitieString(DataReader("Wednesday"))
        newCustomerAndCarrier.Thursday = FormatLoadEntitieString(DataReader("Thursday"))
        newCustomerAndCarrier.Friday = FormatLoadEntitieString(DataReader("Friday"))
        newCustomerAndCarrier.Saturday = FormatLoadEntitieString(DataReader("Saturday"))
        newCustomerAndCarrier.AccountNumber = FormatLoadEntitieString(DataReader("AccountNumber"))
        newCustomerAndCarrier.CubicRate = FormatLoadEntitieDouble(DataReader("CubicRate"))
        newCustomerAndCarrier.TruckLoadedRate = FormatLoadEntitieDouble(DataReader("TruckLoadedRate"))

        Return newCustomerAndCarrier
    End Function

#End Region

#Region "Reports"

    ''' <summary>
    ''' Returns qryCustomers as a DataTable, optionally limited to a comma-separated list of group
    ''' ids and always ordered by the given columns.
    ''' </summary>
    Public Function GetCustomers(ByVal CustomerGroupIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Sql As String

        ' Load basic customer information 
        Dim Dbconn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand()

        ' Arrange sql
        Sql = "SELECT * FROM qryCustomers "
        ' An empty list or "-1" means all groups. Any other value is rebuilt by FormatGroupIdList
        ' before it enters the SQL text.
        If CustomerGroupIds <> "" AndAlso CustomerGroupIds <> "-1" Then Sql = Sql & " WHERE GroupId IN (" & FormatGroupIdList(CustomerGroupIds) & ")"
        ' ORDER BY is always appended, so FormatOrderBy must return at least one column.
        Sql = Sql & " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        ' Run Query
        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Like the DataTable overload, but limited to CompanyId and loaded into Customer objects
    ''' through LoadCustomer, in the query's sort order.
    ''' </summary>
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal CustomerGroupIds As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of Customer)
        Dim Customers As New List(Of Customer)
        Dim NewCustomer As Customer
        Dim Sql As String

        ' Load basic customer information 
        Dim DbConn As New SqlClient.SqlConnection(ConnString)
        Dim DbCmd As New SqlClient.SqlCommand()

        ' Arrange sql
        Sql = "SELECT * FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString
        ' The group filter is joined with AND here, because the company condition already opened
        ' the WHERE clause.
        If CustomerGroupIds <> "" AndAlso CustomerGroupIds <> "-1" Then Sql = Sql & " AND GroupId IN (" & FormatGroupIdList(CustomerGroupIds) & ")"
        Sql = Sql & " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        ' Open and run query
        DbConn.Open()
        DbCmd.Connection = DbConn
        DbCmd.CommandText = Sql

        Dim DataReader As SqlClient.SqlDataReader

        Try
            ' RUN sql
            DataReader = DbCmd.ExecuteReader
            ' Rows are added in reader order, which follows the ORDER BY built above.
            Do Until Not DataReader.Read
                ' Serialize
                NewCustomer = LoadCustomer(DataReader)
                Customers.Add(NewCustomer)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            ' Close Connection
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            DbConn.Close()
            DbConn.Dispose()
            DbCmd.Dispose()
        End Try

        Return Customers
    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated id list from parsed integers, so " 3, 7" becomes "3,7". Any part
    ''' that is not an integer, including an empty part as in "3,,7", raises a FormatException.
    ''' </summary>
    Private Function FormatGroupIdList(ByVal CustomerGroupIds As String) As String
        Dim Ids As New List(Of String)
        For Each Part As String In CustomerGroupIds.Split(","c)
            Ids.Add(Integer.Parse(Part.Trim).ToString)
        Next
        Return String.Join(",", Ids)
    End Function

    ''' <summary>
    ''' Turns a comma-separated column list into quoted identifiers followed by an optional
    ''' direction. For example, "[Name], City" with "desc" gives "[Name], [City] DESC".
    ''' </summary>
    Private Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Columns As New List(Of String)
        Using Builder As New SqlClient.SqlCommandBuilder
            For Each Part As String In If(SortBy, "").Split(","c)
                Dim Column As String = Part.Trim
                ' One outer pair of brackets is removed first, so a caller's "[Name]" is not
                ' quoted a second time by QuoteIdentifier.
                If Column.Length > 1 AndAlso Column.StartsWith("[") AndAlso Column.EndsWith("]") Then Column = Column.Substring(1, Column.Length - 2)
                Columns.Add(Builder.QuoteIdentifier(Column))
            Next
        End Using
        Dim Mode As String = If(SortMode, "").Trim.ToUpperInvariant
        ' Only ASC or DESC (any case) are kept. Anything else leaves the direction blank, so SQL
        ' Server's default ascending order applies.
        If Mode <> "ASC" AndAlso Mode <> "DESC" Then Mode = ""
        Return String.Join(", ", Columns) & " " & Mode
    End Function

#End Region

End Class
