' Reads customer, customer-group, recipe-identifier, trading-partner and shipping lookups from SQL
' Server, and writes facility rows and customer-to-facility links. Each method either builds its
' own command on a fresh connection and closes and disposes it in a Finally block, or hands the
' SQL text to the inherited GetScalar and GetDataTable helpers, so no connection outlives a call.
' Reader rows become business entities through LoadThinAllocationSubGroup and the inherited
' LoadThinCustomer and LoadThinCustomerGroup loaders. The weight and item-number lookups first ask
' the products manager which product model is active and choose their query from the answer.
' Scalar lookups mostly swallow errors and return 0 or an empty string, while list loaders, entity
' loaders and writers rethrow.
Imports System.Data.SqlClient

Partial Public Class DBManagerCustomers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Returns the group's IntegrationBillTo. With no matching row ExecuteScalar yields Nothing,
    ''' which converts to 0. A database NULL fails the Integer conversion and the Catch also returns
    ''' 0, so callers cannot tell a missing group, a NULL value and a stored 0 apart.
    ''' </summary>
    Public Function GetCustomerGroupIntegrationBillTo(ByVal CustomerGroupId As Integer) As Integer
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        cmd.CommandText = _
        " SELECT IntegrationBillTo FROM tblCustomerGroups " & _
        " WHERE GroupId = " & CustomerGroupId.ToString

        ' The connection is opened before the Try, so a failure to connect reaches the caller as
        ' an exception rather than being turned into 0.
        cmd.Connection.Open()
        Try
            Dim IntegrationBillTo As Integer = cmd.ExecuteScalar()
            Return IntegrationBillTo
        Catch ex As Exception
            Return 0
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every allocation subgroup of one customer group, one entity per row, in whatever order
    ''' the database returns them because the query has no ORDER BY. A group with no subgroups gives
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Function GetThinAllocationSubGroups(
        ByVal CustomerGroupId As Integer
        ) As System.Collections.Generic.List(Of BusinessEntities.ThinAllocationSubGroup)
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim r As BusinessEntities.ThinAllocationSubGroup
        Dim SqlStatement As String
        Dim Results As New System.Collections.Generic.List(Of BusinessEntities.ThinAllocationSubGroup)
        SqlStatement = "SELECT * FROM tblAllocationSubGroups WHERE CustomerGroupId = " & CustomerGroupId.ToString
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = SqlStatement
        Try
            dr = cmd.ExecuteReader()
            While dr.Read()
                Results.Add(LoadThinAllocationSubGroup(dr))
            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' dr is still Nothing when ExecuteReader itself threw, so it is checked before Close
            ' is called.
            If (dr IsNot Nothing AndAlso Not dr.IsClosed) Then dr.Close()
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return Results
    End Function

    ''' <summary>
    ''' Maps the reader's current row into a ThinAllocationSubGroup through the inherited Cast
    ''' helper. The caller must already have moved the reader onto a row with Read. Works with any
    ''' IDataReader that exposes the AllocationSubGroupId, CustomerGroupId, Name and DateCreated
    ''' columns; DateCreated fills CreationDate.
    ''' </summary>
    Protected Function LoadThinAllocationSubGroup(ByVal DataReader As IDataReader) As BusinessEntities.ThinAllocationSubGroup
        Dim result As New BusinessEntities.ThinAllocationSubGroup
        result.Id = Cast(DataReader.Item("AllocationSubGroupId"), System.TypeCode.Int32, False)
        result.CustomerGroupId = Cast(DataReader.Item("CustomerGroupId"), System.TypeCode.Int32, False)
        result.Name = Cast(DataReader.Item("Name"), System.TypeCode.String, False)
        result.CreationDate = Cast(DataReader.Item("DateCreated"), System.TypeCode.DateTime, False)
        Return result
    End Function

    ''' <summary>
    ''' Looks up a customer's group id by the string customer id and returns it trimmed. Single
    ''' quotes are doubled so the value stays inside the SQL literal, e.g. O'Hara is sent as
    ''' 'O''Hara'.
    ''' </summary>
    Function GetCustomerGroup(ByVal CustomerId As String) As String

        Dim sSQL As String
        sSQL = "SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = '" + CustomerId.Replace("'", "''") + "'"
        Dim Result As String = GetScalar(sSQL)
        Return Result.Trim
    End Function

    ''' <summary>
    ''' Returns the first group whose Name matches, quoted by the inherited FormatSQLString. When
    ''' nothing matches, the freshly constructed empty ThinCustomerGroup is returned instead of
    ''' Nothing, so callers must inspect its fields to detect a miss.
    ''' </summary>
    Public Function GetThinCustomerGroupByName(ByVal Name As String) As BusinessEntities.ThinCustomerGroup
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim Result As New BusinessEntities.ThinCustomerGroup
        Dim SqlStatement As String
        SqlStatement = "SELECT * FROM tblCustomerGroups" & _
                       " WHERE Name = " & FormatSQLString(Name)
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = SqlStatement
        Try
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                Result = LoadThinCustomerGroup(dr)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If (dr IsNot Nothing AndAlso Not dr.IsClosed) Then dr.Close()
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Same pattern as GetThinCustomerGroupByName but against tblCustomers. A miss returns a new
    ''' empty ThinCustomer, not Nothing.
    ''' </summary>
    Public Function GetThinCustomerByName(ByVal Name As String) As BusinessEntities.ThinCustomer
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim Result As New BusinessEntities.ThinCustomer
        Dim SqlStatement As String
        SqlStatement = "SELECT * FROM tblCustomers" & _
                       " WHERE Name = " & FormatSQLString(Name)
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = SqlStatement
        Try
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                Result = LoadThinCustomer(dr)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If (dr IsNot Nothing AndAlso Not dr.IsClosed) Then dr.Close()
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the customer's shipping days sorted ascending by the stored Day number. Each number
    ''' is cast straight to DayOfWeek, whose values run from 0 for Sunday to 6 for Saturday, so
    ''' stored rows 1 and 5 come back as Monday and Friday. A customer with no rows gives an empty
    ''' list.
    ''' </summary>
    Public Function GetCustomersShippingDays(ByVal CustomerId As Integer) As System.Collections.Generic.List(Of DayOfWeek)
        Dim CustomersShippingDaysDataReader As SqlClient.SqlDataReader
        Dim CustomersShippingDays As New System.Collections.Generic.List(Of DayOfWeek)()
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        cmd.CommandType = CommandType.Text
        cmd.Connection.Open()
        Try
            cmd.CommandText = _
               " SELECT Day" & _
               " FROM tblCustomersAndShippingDays " & _
               " WHERE CustomerId = " & CustomerId.ToString & _
               " ORDER BY tblCustomersAndShippingDays.Day ASC "

            CustomersShippingDaysDataReader = cmd.ExecuteReader

            While CustomersShippingDaysDataReader.Read
                CustomersShippingDays.Add(CType(CustomersShippingDaysDataReader("Day"), DayOfWeek))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return CustomersShippingDays
    End Function

    ''' <summary>
    ''' Returns the group-level weight for a recipe, reading only identifier rows where CustomerId
    ''' IS NULL. ISNULL turns a NULL weight into 0, and a query with no row yields Nothing, which
    ''' also becomes 0. Any exception during open or execution returns 0 as well.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierWeight(ByVal CustomerGroupId As Integer, ByVal RecipeId As Integer) As Decimal
        Dim cmd As New SqlClient.SqlCommand()
        Dim Weight As Decimal
        Dim DBProducts As New Products.DataAccess.DBManagerProducts(ConnString)

        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        Dim ActiveProductModel As Enums.ActiveProductModel
        ' The active model is read through the products manager before this method's own
        ' connection is opened, and outside the Try, so a failure there propagates instead of
        ' returning 0.
        ActiveProductModel = DBProducts.GetActiveProductModel
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        ' Under the Original model the recipe id is looked up directly. Otherwise the id is
        ' treated as a combo id in tblOrderLines and joined through tblCombos to the parent recipe
        ' that owns the identifier row. That join can yield several rows, and ExecuteScalar keeps
        ' only the first column of the first row.
        If ActiveProductModel = Enums.ActiveProductModel.Original Then
            cmd.CommandText = "SELECT ISNULL(Weight,0) FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND CustomerId IS NULL AND RecipeId = " + RecipeId.ToString + ""
        Else
            cmd.CommandText = " SELECT ISNULL(Weight,0) " & _
                               " AS ItemNumber " & _
                                " FROM tblOrderLines" & _
                                " INNER JOIN tblCombos ON tblCombos.ComboId = tblOrderLines.RecipeId " & _
                                " INNER JOIN tblCustomerRecipeIdentifiers ON tblCombos.ParentRecipeId = tblCustomerRecipeIdentifiers.RecipeId " & _
                                " WHERE CustomerGroupId = " + CustomerGroupId.ToString + " And CustomerId Is NULL AND  tblOrderLines.RecipeId = " + RecipeId.ToString + ""
        End If

        ' Unlike most neighbouring lookups, the connection is opened inside the Try here, so a
        ' failed connection also returns 0.
        Try
            cmd.Connection.Open()
            Weight = cmd.ExecuteScalar()
            Return Weight
        Catch ex As Exception
            Return 0
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the group-level slot for a recipe. ISNULL maps a NULL slot to an empty string. A
    ''' missing row makes ExecuteScalar return Nothing, and calling ToString on it throws. That
    ''' exception is caught and also gives "", so both cases look the same to callers.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierSlot(ByVal CustomerGroupId As Integer, ByVal RecipeId As Integer) As String
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        cmd.CommandText = "SELECT ISNULL(Slot,'') FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND CustomerId IS NULL AND RecipeId = " + RecipeId.ToString + ""
        cmd.Connection.Open()
        Try
            Dim Slot As String = cmd.ExecuteScalar().ToString
            Return Slot
        Catch ex As Exception
            Return ""
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Returns the group-level item number for a recipe. It switches on the active product model
    ''' exactly as GetCustomerRecipeIdentifierWeight does, so outside the Original model the recipe
    ''' id is resolved as a combo id through tblOrderLines and tblCombos.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierItemNumber(ByVal CustomerGroupId As Integer, ByVal RecipeId As Integer) As String
        Dim DBProducts As New Products.DataAccess.DBManagerProducts(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim ItemNumber As String
        Dim ActiveProductModel As Enums.ActiveProductModel
        ActiveProductModel = DBProducts.GetActiveProductModel
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        If ActiveProductModel = Enums.ActiveProductModel.Original Then
            cmd.CommandText = "SELECT ISNULL(ItemNumber,'') " & _
                          " AS ItemNumber" & _
                          " FROM tblCustomerRecipeIdentifiers" & _
                          " WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND CustomerId IS NULL" & _
                          " AND RecipeId = " + RecipeId.ToString + ""
        Else
            cmd.CommandText = " SELECT ISNULL(ItemNumber,'') " & _
                                " AS ItemNumber " & _
                                " FROM tblOrderLines" & _
                                " INNER JOIN tblCombos ON tblCombos.ComboId = tblOrderLines.RecipeId " & _
                                " INNER JOIN tblCustomerRecipeIdentifiers ON tblCombos.ParentRecipeId = tblCustomerRecipeIdentifiers.RecipeId " & _
                                " WHERE CustomerGroupId = " + CustomerGroupId.ToString + " And CustomerId Is NULL AND  tblOrderLines.RecipeId = " + RecipeId.ToString + ""

        End If
        ' A missing row leaves ExecuteScalar returning Nothing, and ToString then throws. The
        ' Catch turns that into "", the same value ISNULL gives for a NULL item number.
        cmd.Connection.Open()
        Try
            ItemNumber = cmd.ExecuteScalar().ToString
            Return ItemNumber
        Catch ex As Exception
            Return ""
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all group-level recipe identifiers, those with CustomerId IS NULL, as a table
    ''' through the inherited GetDataTable. A NULL Stock becomes 0 and a NULL ItemNumber becomes an
    ''' empty string, while Slot and ProductId are returned as stored.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiersDataTable(ByVal CustomerGroupId As Integer) As DataTable
        Dim sqlCommand As String
        sqlCommand = "Select RecipeId, ISNULL(Stock, 0)  As Stock, ProductId, Slot, ISNULL(ItemNumber,'') AS ItemNumber " &
                     "FROM qryCustomerRecipeIdentifiers " &
                     "WHERE CustomerGroupId = " + CustomerGroupId.ToString + " AND CustomerId IS NULL"
        Return GetDataTable(sqlCommand)
    End Function

    ''' <summary>
    ''' Returns the payment condition's name with surrounding spaces trimmed. A missing id makes
    ''' ToString throw on Nothing, and the Catch returns "".
    ''' </summary>
    Public Function GetPaymentConditionName(ByVal PaymentConditionId As Integer) As String
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        cmd.CommandText = "SELECT Name FROM tblPaymentConditions WHERE PaymentConditionId = " + PaymentConditionId.ToString
        cmd.Connection.Open()
        Try
            Dim resultData As String = cmd.ExecuteScalar().ToString.Trim
            Return resultData
        Catch ex As Exception
            Return ""
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads ThinCustomer entities from qryCustomers for the given ids, one per matching row. Ids
    ''' that match no customer are silently skipped. A duplicated id still yields one entity,
    ''' because IN matches each row only once.
    ''' </summary>
    Public Function GetThinCustomersByIds(ByVal CustomerIds As List(Of Integer)) As System.Collections.Generic.List(Of BusinessEntities.ThinCustomer)
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim r As BusinessEntities.ThinCustomer
        Dim sqlcommand As String
        Dim Results As New System.Collections.Generic.List(Of BusinessEntities.ThinCustomer)

        ' Builds the IN list by appending "id," for each element and then cutting the final comma,
        ' e.g. [3, 7, 9] gives "3,7,9," and then "3,7,9".
        Dim CustomerIdsQuery As String = ""
        For Each id As Integer In CustomerIds
            CustomerIdsQuery &= id.ToString + ","
        Next
        ' An empty id list returns the empty result before the connection is opened, because "IN
        ' ()" would not be valid SQL.
        If Not CustomerIdsQuery.Length > 0 Then Return Results
        CustomerIdsQuery = CustomerIdsQuery.Substring(0, CustomerIdsQuery.Length - 1)

        sqlcommand = " SELECT * FROM qryCustomers "
        sqlcommand &= " WHERE CustomerId IN (" & CustomerIdsQuery & ")"
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sqlcommand
        Try
            dr = cmd.ExecuteReader()

            While dr.Read
                r = LoadThinCustomer(dr)
                Results.Add(r)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If (dr IsNot Nothing AndAlso Not dr.IsClosed) Then dr.Close()
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return Results
    End Function

    ''' <summary>
    ''' Returns a CustomerId and AccountNumber table for the given ids. It uses the same comma-list
    ''' building as GetThinCustomersByIds, but runs the query through GetDataTable.
    ''' </summary>
    Public Function GetCustomersAccountNumberDataTable(ByVal CustomerIds As List(Of Integer)) As DataTable
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim sqlcommand As String
        Dim CustomerIdsQuery As String = ""
        Dim CustomersAccountNumbers As New DataTable()

        For Each id As Integer In CustomerIds
            CustomerIdsQuery &= id.ToString + ","
        Next

        ' An empty input list returns a new DataTable with no columns, so callers should not
        ' expect the CustomerId and AccountNumber columns in that case.
        If Not CustomerIdsQuery.Length > 0 Then Return CustomersAccountNumbers
        CustomerIdsQuery = CustomerIdsQuery.Substring(0, CustomerIdsQuery.Length - 1)

        sqlcommand = " SELECT CustomerId, AccountNumber FROM tblCustomers "
        sqlcommand &= " WHERE CustomerId IN (" & CustomerIdsQuery & ")"
        CustomersAccountNumbers = GetDataTable(sqlcommand)

        Return CustomersAccountNumbers

    End Function

    ''' <summary>
    ''' Resolves account numbers to customer ids, returning CustomerId and AccountNumber rows.
    ''' Account numbers with no customer produce no row, and an empty input list returns a table
    ''' with no columns.
    ''' </summary>
    Public Function GetCustomerIdsByAccountNumberList(ByVal AccountNumberList As List(Of String)) As DataTable
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim sqlcommand As String
        Dim AccountNumbersQuery As String = ""
        Dim CustomersAccountNumbers As New DataTable()

        For Each AccountNumber As String In AccountNumberList
            ' Each value is quoted with its single quotes doubled, e.g. ["A1", "B'2"] builds
            ' 'A1','B''2', plus a trailing comma.
            AccountNumbersQuery &= "'" + AccountNumber.Replace("'", "''") + "',"
        Next

        If Not AccountNumbersQuery.Length > 0 Then Return CustomersAccountNumbers
        ' TrimEnd strips the one trailing comma; every element ends with a quote, so no other
        ' commas sit at the end.
        AccountNumbersQuery = AccountNumbersQuery.TrimEnd(","c)

        sqlcommand = " SELECT CustomerId, AccountNumber FROM tblCustomers "
        sqlcommand &= " WHERE AccountNumber IN (" & AccountNumbersQuery & ")"
        CustomersAccountNumbers = GetDataTable(sqlcommand)

        Return CustomersAccountNumbers

    End Function

    ''' <summary>
    ''' Lists the carrier shipping methods linked to one customer, returning carrier short name,
    ''' customer name, method code and description. A customer with no linked methods gives an empty
    ''' table.
    ''' </summary>
    Public Function GetCarriersShippingMethods(ByVal CustomerId As Integer) As DataTable
        Dim sqlCommand As String


        sqlCommand = ""
        sqlCommand &= "SELECT tblCarriers.ShortName AS Carrier, tblCustomers.Name AS Customer, tblCarriersShippingMethods.Code, tblCarriersShippingMethods.Description "
        sqlCommand &= "FROM tblCarriersShippingMethods  "
        sqlCommand &= "INNER JOIN tblCarriersShippingMethodsAndCustomers ON tblCarriersShippingMethodsAndCustomers.CarrierShippingMethodId = tblCarriersShippingMethods.CarrierShippingMethodId "
        sqlCommand &= "INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblCarriersShippingMethodsAndCustomers.CustomerId "
        sqlCommand &= "INNER JOIN tblCarriers ON tblcarriers.CarrierId = tblCarriersShippingMethods.CarrierId "
        sqlCommand &= "WHERE tblCarriersShippingMethodsAndCustomers.CustomerId = " + CustomerId.ToString

        Return GetDataTable(sqlCommand)
    End Function

    ''' <summary>
    ''' Returns the trading partner's default customer id, with the identifier passed as a
    ''' parameter. No matching partner converts Nothing to 0. A NULL DefaultCustomerId fails the
    ''' conversion and the Catch also returns 0.
    ''' </summary>
    Public Function GetDefaultCustomerIdByTradingPartnerIdentifier(ByVal TradingPartnerIdentifier As String) As Integer
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        cmd.CommandText = " SELECT DefaultCustomerId FROM tblEDITradingPartners WHERE TradingPartnerIdentifier = @TradingPartnerIdentifier"
        cmd.Parameters.AddWithValue("@TradingPartnerIdentifier", TradingPartnerIdentifier.ToString)
        cmd.Connection.Open()
        Try
            Dim DefaultCustomerId As Integer = cmd.ExecuteScalar()
            Return DefaultCustomerId
        Catch ex As Exception
            Return 0
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the partner's DayCutOffTime formatted by TimeSpan.ToString, e.g. 14:30 becomes
    ''' "14:30:00". If the cast fails, for example when no partner matches or the value is NULL, the
    ''' Catch has no Return, so the function yields Nothing.
    ''' </summary>
    Public Function GetCutOffTimeByTradingPartnerIdentifier(ByVal TradingPartnerIdentifier As String) As String
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Connection = New SqlClient.SqlConnection(ConnString)
        cmd.CommandText = " SELECT DayCutOffTime FROM tblEDITradingPartners WHERE TradingPartnerIdentifier = @TradingPartnerIdentifier"
        cmd.Parameters.AddWithValue("@TradingPartnerIdentifier", TradingPartnerIdentifier.ToString)
        cmd.Connection.Open()
        Try
            Dim sDayCutOffTime = CType(cmd.ExecuteScalar(), TimeSpan).ToString
            Return sDayCutOffTime
        Catch ex As Exception

        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds a customer id by account number within one group. It throws when the account number is
    ''' empty and returns -1 when nothing matches. It never returns Nothing, even though the return
    ''' type allows it.
    ''' </summary>
    Public Function GetCustomerIdByAccountNumberAndGroup(ByVal AccountNumber As String, ByVal CustomerGroupId As Integer) As Integer?
        If String.IsNullOrEmpty(AccountNumber) Then
            Throw New Exception("AccountNumber could not be null or empty.")
        End If
        Dim sSQLSentence As String = "SELECT CustomerId FROM tblCustomers "
        ' Any non-negative value, including 0, is treated as a real group id. A negative value
        ' instead searches customers that have no group.
        If CustomerGroupId >= 0 Then
            sSQLSentence &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            sSQLSentence &= " WHERE CustomerGroupId Is Null "
        End If
        ' The input is trimmed on both ends and the stored value is right-trimmed, so an input of
        ' " 123 " matches a stored "123  ". Leading spaces in the stored value still prevent a
        ' match.
        sSQLSentence &= " AND RTrim(AccountNumber) = '" & AccountNumber.Trim.Replace("'", "''") & "'"
        Try
            Dim dt As DataTable = GetDataTable(sSQLSentence)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' When several customers share the account number, only the first row GetDataTable
                ' returns is used. The id goes through ToString and CInt, so a NULL CustomerId
                ' would throw here.
                Return CInt(dt.Rows(0)("CustomerId").ToString)
            Else
                Return -1
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same as GetCustomerIdByAccountNumberAndGroup but across all groups. Accounts reused in
    ''' several groups resolve to whichever row comes first, and a miss returns -1.
    ''' </summary>
    Public Function GetCustomerIdByAccountNumber(ByVal AccountNumber As String) As Integer?
        If String.IsNullOrEmpty(AccountNumber) Then
            Throw New Exception("AccountNumber could not be null or empty.")
        End If
        Dim sSQLSentence As String = "SELECT CustomerId FROM tblCustomers "
        sSQLSentence &= " WHERE RTrim(AccountNumber) = '" & AccountNumber.Trim.Replace("'", "''") & "'"
        Try
            Dim dt As DataTable = GetDataTable(sSQLSentence)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return CInt(dt.Rows(0)("CustomerId").ToString)
            Else
                Return -1
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the name of the order's final customer, joined through FinalCustomerId and only when
    ''' that customer has CustomerType = 1. Convert.ToString turns Nothing or DBNull into "", so a
    ''' missing order, a missing customer or another type all give "".
    ''' </summary>
    Public Function GetFinalCustomerNameByOrderId(ByVal OrderId As Integer) As String
        Dim sql As String = ""
        sql = "SELECT RTRIM(tblCustomers.Name) FROM tblOrders INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblOrders.FinalCustomerId WHERE CustomerType = 1 AND OrderId = " + OrderId.ToString
        Return Convert.ToString(GetScalar(sql))
    End Function
#Region "Customers"
    ''' <summary>
    ''' Returns the trimmed name of the customer the order is booked to, through
    ''' tblOrders.CustomerId. A missing order yields "" through Convert.ToString.
    ''' </summary>
    Public Function GetCustomerNameByOrderId(ByVal OrderId As Integer) As String
        Dim sql As String = ""
        sql = "SELECT RTRIM(tblCustomers.Name) FROM tblOrders INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblOrders.CustomerId WHERE OrderId = " + OrderId.ToString
        Return Convert.ToString(GetScalar(sql))
    End Function


#End Region

#Region "Facilities"

    ''' <summary>
    ''' Saves a facility from its id. The id -1 inserts a new row with IsBuiltIn set to False and
    ''' DateCreated taken from the local clock. A non-negative id updates Name, Code and CreatedBy
    ''' while leaving DateCreated and IsBuiltIn unchanged.
    ''' </summary>
    Public Sub SaveFacility(ByVal FacilityId As Integer, ByVal Name As String, ByVal Code As String, ByVal CreatedBy As String)
        Dim sSQLSentence As String
        Dim cmd As New SqlClient.SqlCommand()
        Dim cn As New SqlClient.SqlConnection()
        cn.ConnectionString = connectionString
        Try
            cn.Open()
            cmd.Connection = cn

            If FacilityId = -1 Then
                sSQLSentence = _
                " INSERT INTO tblfacilities(Code,Name,DateCreated,CreatedBy,IsBuiltIn)" & _
                "VALUES(@Code,@Name,@CreationDate,@CreatedBy,@IsBuiltIn)"

                cmd.Parameters.Add("@Code", Code)
                cmd.Parameters.Add("@Name", Name)
                cmd.Parameters.Add("@CreationDate", DateTime.Now)
                cmd.Parameters.Add("@CreatedBy", CreatedBy)
                cmd.Parameters.Add("@IsBuiltIn", False)
                cmd.CommandText = sSQLSentence
            Else
                If FacilityId > -1 Then
                    sSQLSentence = _
                        " UPDATE tblfacilities" & _
                        " SET Name = @Name," & _
                        " Code = @Code ," & _
                        " CreatedBy = @CreatedBy" & _
                        " WHERE FacilityId = " & FacilityId.ToString
                    cmd.Parameters.Add("@Name", Name)
                    cmd.Parameters.Add("@code", Code)
                    cmd.Parameters.Add("@CreatedBy", CreatedBy)
                    cmd.CommandText = sSQLSentence
                End If
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the facility row by id. A missing id affects no rows and raises no error, and
    ''' database errors such as a constraint violation are rethrown.
    ''' </summary>
    Public Sub DeleteFacility(ByVal FacilityId As Integer)
        Dim sSQLSentence As String
        Dim cmd As New SqlClient.SqlCommand()
        Dim cn As New SqlClient.SqlConnection()
        cn.ConnectionString = connectionString
        Try
            cn.Open()
            cmd.Connection = cn
            sSQLSentence = _
              " DELETE FROM tblfacilities" & _
              " WHERE FacilityId = " & FacilityId.ToString
            cmd.CommandText = sSQLSentence
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Applies pending customer-to-facility link changes in list order on one connection without a
    ''' transaction, so a failure partway through leaves earlier inserts and deletes committed.
    ''' Added items are inserted and Deleted items are removed by Id. Items in any other state are
    ''' skipped.
    ''' </summary>
    Public Sub SaveCustomerFacilities(ByVal listCustomerLocations As List(Of BusinessEntities.CustomerFacility), ByVal ModifiedBy As String)
        Dim SQLCommand As String
        Dim cmd As New SqlClient.SqlCommand()
        Dim cn As New SqlClient.SqlConnection()
        cn.ConnectionString = connectionString

        Try
            cn.Open()
            cmd.Connection = cn
            For i As Integer = 0 To listCustomerLocations.Count - 1
                If listCustomerLocations.Item(i).ObjectState = JalriNo.Enums.ObjectState.Added Then
                    SQLCommand =
                        " INSERT INTO tblCustomerBusinessUnitStructure(BusinessUnitStructureId,CustomerId,DateFrom,DateTo,CreationDate,CreatedBy)" & _
                       "VALUES(@FacilityId,@CustomerId,@DateFrom,@DateTo,@CreationDate,@CreatedBy)"


                    ' The facility id is written into the BusinessUnitStructureId column of the
                    ' link table.
                    cmd.Parameters.Add("@FacilityId", listCustomerLocations.Item(i).FacilityId)
                    cmd.Parameters.Add("@CustomerId", listCustomerLocations.Item(i).CustomerId)
                    ' .Date drops the time of day, so both link dates are stored at midnight.
                    cmd.Parameters.Add("@DateFrom", listCustomerLocations.Item(i).DateFrom.Date)
                    cmd.Parameters.Add("@DateTo", listCustomerLocations.Item(i).DateTo.Date)
                    cmd.Parameters.Add("@CreationDate", DateTime.Now)
                    ' ModifiedBy is recorded as CreatedBy on each inserted link.
                    cmd.Parameters.Add("@CreatedBy", ModifiedBy.ToString)
                    cmd.CommandText = SQLCommand
                    cmd.ExecuteNonQuery()
                    ' The same command object is reused on every iteration, so its parameters must
                    ' be cleared after each execution. Otherwise the next Add would repeat a
                    ' parameter name and the command would fail.
                    cmd.Parameters.Clear()
                Else


                    If listCustomerLocations.Item(i).ObjectState = JalriNo.Enums.ObjectState.Deleted Then
                        SQLCommand = "" & _
                                " DELETE FROM tblCustomerBusinessUnitStructure" & _
                                " WHERE CustomerBusinessUnitStructureId = @CustomerBusinessUnitStructureId"


                        cmd.Parameters.Add("@CustomerBusinessUnitStructureId", listCustomerLocations.Item(i).Id)
                        cmd.CommandText = SQLCommand
                        cmd.ExecuteNonQuery()
                        ' This clear is needed for the same reason when a deleted item is followed
                        ' by another item in the list.
                        cmd.Parameters.Clear()
                    End If
                End If
            Next ' Item in customer location.
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Sub
#End Region


End Class
