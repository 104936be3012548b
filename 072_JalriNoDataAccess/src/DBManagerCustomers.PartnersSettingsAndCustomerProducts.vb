' Reads and writes customer data in SQL Server: company partners, facilities, settings, carriers,
' customer groups, customer products, product slots, order-to-customer lookups and recipe
' identifier dates. Each public method opens its own SqlConnection from ConnString and runs a
' stored procedure or a SQL text command, returning a DataTable, a scalar or entities mapped from
' rows. GetCustomerApprovalRequired is the one exception: it runs on a command the caller hands
' in. The private helpers GetParameterizedDataTable and GetParameterizedScalar bind a single named
' parameter for the text queries that need one. The customer-product methods serialize a whole
' List(Of CustomerProduct) to XML, so one stored-procedure call receives the batch as a single
' string. Order lookups return -1 when nothing matches, and their UserId overloads then pass the
' customer through ValidateOrderByCustomerAndUsers.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerCustomers
    Inherits Common.DataAccess.DBManagerCommon

#Region "CRUD"
    ''' <summary>
    ''' Sends the four values as input parameters to the SaveCompanyPartner stored procedure and
    ''' returns nothing. Any exception is rethrown after the Finally block closes the connection and
    ''' disposes the command.
    ''' </summary>
    Public Sub SaveCompanyPartner(CompanyPartner As String, VatNumber As String, Validator As Integer, AccountNumber As String)
        Dim cmd As New SqlCommand
        Dim conn As New SqlConnection(ConnString)
        cmd.Connection = conn

        Try

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SaveCompanyPartner"

            Dim paramc = New SqlParameter()
            paramc.ParameterName = "@CompanyPartner"
            paramc.Direction = ParameterDirection.Input
            paramc.Value = CompanyPartner

            Dim paramv = New SqlParameter()
            paramv.ParameterName = "@VatNumber"
            paramv.Direction = ParameterDirection.Input
            paramv.Value = VatNumber

            Dim paraml = New SqlParameter()
            paraml.ParameterName = "@Validator"
            paraml.Direction = ParameterDirection.Input
            paraml.Value = Validator

            Dim paramAcc = New SqlParameter()
            paramAcc.ParameterName = "@AccountNumber"
            paramAcc.Direction = ParameterDirection.Input
            paramAcc.Value = AccountNumber

            cmd.Parameters.Add(paramc)
            cmd.Parameters.Add(paramv)
            cmd.Parameters.Add(paraml)
            cmd.Parameters.Add(paramAcc)

            ' The connection is opened only after every parameter is attached, so a failure while
            ' building parameters leaves nothing open.
            cmd.Connection.Open()

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ' The state check means Close runs only when Open succeeded.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            cmd.Dispose()
        End Try
    End Sub

#End Region

#Region "Get"

    ''' <summary>
    ''' Fills a fresh DataTable with the rows the GetCompanyPartner procedure returns for one
    ''' customer. An unknown customer gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetCompanyPartner(CustomerId As String) As Data.DataTable
        Try
            Dim dtResult As New DataTable
            Using oConn As New SqlConnection(ConnString)
                Using oCmd As SqlCommand = New SqlCommand("GetCompanyPartner", oConn)
                    ' SqlDataAdapter.Fill opens a closed connection itself and closes it again
                    ' afterwards, which is why this method never calls Open.
                    Using dap As SqlDataAdapter = New SqlDataAdapter(oCmd)
                        oCmd.CommandType = CommandType.StoredProcedure

                        Dim CustomerIdParam As New SqlParameter()
                        CustomerIdParam.ParameterName = "@CustomerId"
                        CustomerIdParam.Direction = ParameterDirection.Input
                        CustomerIdParam.Value = CustomerId
                        oCmd.Parameters.Add(CustomerIdParam)

                        dap.Fill(dtResult)
                    End Using
                End Using
            End Using
            Return dtResult
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "GetCustomerFacilitiesById"
    ''' <summary>
    ''' Maps every tblCustomerFacilities row of the customer to a CustomerFacility. When the
    ''' customer has no rows, an empty list is returned, never Nothing.
    ''' </summary>
    Public Function GetCustomerFacilitiesById(ByVal CustomerId As String) As List(Of CustomerFacility)
        Dim _customerFacilities As New List(Of CustomerFacility)
        Try
            Dim strSql As String = "SELECT CustomerFacilityId,FacilityId,CustomerId,DateFrom, DateTo FROM tblCustomerFacilities " +
                "WHERE CustomerId = @CustomerId"

            Dim dtResult As DataTable = GetParameterizedDataTable(strSql, "@CustomerId", CustomerId.ToString())
            If dtResult.Rows.Count > 0 Then
                For Each customerFacilityRow As DataRow In dtResult.Rows
                    Dim customerFacility As New CustomerFacility()
                    ' Integer.Parse gets each cell through an implicit conversion to String, so a
                    ' DBNull in any of these id columns makes it throw.
                    customerFacility.Id = Integer.Parse(customerFacilityRow("CustomerFacilityId"))
                    customerFacility.FacilityId = Integer.Parse(customerFacilityRow("FacilityId"))
                    customerFacility.CustomerId = Integer.Parse(customerFacilityRow("CustomerId"))
                    customerFacility.DateFrom = customerFacilityRow("DateFrom")
                    customerFacility.DateTo = customerFacilityRow("DateTo")
                    _customerFacilities.Add(customerFacility)
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return _customerFacilities
    End Function
#End Region

#Region "Get Customer Facility by DueDate"
    ''' <summary>
    ''' Picks the facility whose window covers DueDate. The row's DateFrom must equal the latest
    ''' DateFrom on or before DueDate, and its DateTo must equal the earliest DateTo on or after it,
    ''' both taken from this customer's rows. Example: windows day 1–90 and day 91–180 with DueDate
    ''' on day 130 give MAX = day 91 and MIN = day 180, so only the second row matches. If the two
    ''' bounds come from different rows, the table is empty.
    ''' </summary>
    Public Function GetCustomerFacility(ByVal CustomerId As Integer, ByVal DueDate As Date) As Data.DataTable
        Dim strSql As String = ""
        Dim _facility As DataTable

        ' TOP 1 keeps a single row when several assignments share both bounding dates.
        strSql = "SELECT TOP 1 tblFacilities.FacilityId,tblFacilities.Name,tblFacilities.Code FROM tblFacilities INNER JOIN tblCustomerFacilities ON tblFacilities.FacilityId = tblCustomerFacilities.FacilityId "
        ' CustomerId is an Integer, so its text is only digits and an optional sign.
        strSql += "WHERE CustomerId = " & CustomerId.ToString & " And tblCustomerFacilities.DateFrom = (Select MAX(tblCustomerFacilities.DateFrom) FROM tblCustomerFacilities WHERE "
        ' DueDate is turned into yyyyMMdd HH:mm:ss text, which SQL Server reads in any language.
        strSql += "tblCustomerFacilities.DateFrom <= '" & DueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND tblCustomerFacilities.CustomerId = " & CustomerId.ToString & ") AND "
        strSql += "tblCustomerFacilities.DateTo = (Select MIN(tblCustomerFacilities.DateTo) FROM tblCustomerFacilities WHERE tblCustomerFacilities.DateTo >= '" & DueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND tblCustomerFacilities.CustomerId = " & CustomerId.ToString & ")"

        _facility = GetDataTable(strSql)

        Return _facility
    End Function
#End Region

#Region "GetCustomerSettings"
    ''' <summary>
    ''' Same pattern as GetCompanyPartner, with an Integer id and no Try block, so exceptions from
    ''' Fill reach the caller directly.
    ''' </summary>
    Public Function GetCustomerSettings(CustomerId As Integer) As Data.DataTable
        Dim dtResult As New DataTable
        Using oConn As New SqlConnection(ConnString)
            Using oCmd As SqlCommand = New SqlCommand("GetCustomerSettings", oConn)
                Using dap As SqlDataAdapter = New SqlDataAdapter(oCmd)
                    oCmd.CommandType = CommandType.StoredProcedure

                    Dim CustomerIdParam As New SqlParameter()
                    CustomerIdParam.ParameterName = "@CustomerId"
                    CustomerIdParam.Direction = ParameterDirection.Input
                    CustomerIdParam.Value = CustomerId
                    oCmd.Parameters.Add(CustomerIdParam)

                    dap.Fill(dtResult)
                End Using
            End Using
        End Using
        Return dtResult
    End Function

    ''' <summary>
    ''' Runs the GetAllPrebookTypes procedure with no parameters and returns every row it yields.
    ''' </summary>
    Public Function GetAllPrebookTypes() As Data.DataTable
        Dim dtResult As New DataTable
        Using oConn As New SqlConnection(ConnString)
            Using oCmd As SqlCommand = New SqlCommand("GetAllPrebookTypes", oConn)
                Using dap As SqlDataAdapter = New SqlDataAdapter(oCmd)
                    oCmd.CommandType = CommandType.StoredProcedure

                    dap.Fill(dtResult)
                End Using
            End Using
        End Using
        Return dtResult
    End Function

    Public Function GetCustomerGroupSettings(CustomerGroupId As Integer) As Data.DataTable
        Dim dtResult As New DataTable
        Using oConn As New SqlConnection(ConnString)
            Using oCmd As SqlCommand = New SqlCommand("GetCustomerGroupSettings", oConn)
                Using dap As SqlDataAdapter = New SqlDataAdapter(oCmd)
                    oCmd.CommandType = CommandType.StoredProcedure

                    Dim CustomerGroupIdParam As New SqlParameter()
                    CustomerGroupIdParam.ParameterName = "@GroupId"
                    CustomerGroupIdParam.Direction = ParameterDirection.Input
                    CustomerGroupIdParam.Value = CustomerGroupId
                    oCmd.Parameters.Add(CustomerGroupIdParam)

                    dap.Fill(dtResult)
                End Using
            End Using
        End Using
        Return dtResult
    End Function

#End Region

#Region "GetCarriersByCustomerId"

    ''' <summary>
    ''' Joins two sources with UNION: carriers linked to the customer through
    ''' qryCustomersAndCarriers, and the customer's DefaultCarrierId looked up in tblCarriers. UNION
    ''' drops exact duplicates, so a default carrier that is also linked appears once. The result
    ''' columns take their names from the first SELECT, CarrierId and CarrierName.
    ''' </summary>
    Public Function GetCarriersByCustomerId(ByVal CustomerId As Integer) As Data.DataTable
        Dim _carrier As DataTable
        Dim strSql As String = ""

        strSql = "Select CarrierId, Carrier As CarrierName FROM qryCustomersAndCarriers WHERE CustomerId = " & CustomerId.ToString & " "
        strSql += "UNION Select DefaultCarrierId, tblCarriers.Name FROM tblCustomers INNER JOIN tblCarriers On tblCustomers.DefaultCarrierId = tblCarriers.CarrierId "
        strSql += "WHERE CustomerId = " & CustomerId.ToString

        _carrier = GetDataTable(strSql)
        Return _carrier
    End Function
#End Region

#Region "GetFacilityById"

    ''' <summary>
    ''' Reads tblBusinessUnitStructure, aliasing its key to FacilityId. When no row matches, a
    ''' Facility with default property values is returned instead of Nothing.
    ''' </summary>
    Public Function GetFacilityById(ByVal FacilityId As String) As Facility
        Dim _facility As New Facility
        Try
            Dim strSql As String = "Select BusinessUnitStructureId As FacilityId,Code,Name,_ParentId FROM tblBusinessUnitStructure WHERE BusinessUnitStructureId = @FacilityId"

            Dim dtResult As DataTable = GetParameterizedDataTable(strSql, "@FacilityId", FacilityId.ToString())
            If dtResult.Rows.Count > 0 Then
                ' Each pass overwrites the same Facility object, so if several rows matched, the
                ' last row's values would be the ones returned.
                For Each facilityRow As DataRow In dtResult.Rows
                    _facility.Id = Integer.Parse(facilityRow("FacilityId"))
                    _facility.Code = facilityRow("Code").ToString
                    _facility.Name = facilityRow("Name").ToString
                    ' -1 stands for no parent, as in GetBusinessUnitStructure.
                    _facility.ParentId = If(IsDBNull(facilityRow("_ParentId")), -1, Integer.Parse(facilityRow("_ParentId")))
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return _facility
    End Function

    ''' <summary>
    ''' Like GetFacilityById, but reads tblFacilities, which has no parent column here, so ParentId
    ''' keeps whatever default Facility gives it.
    ''' </summary>
    Public Function GetFacilityOpenMarketById(ByVal FacilityId As String) As Facility
        Dim _facility As New Facility
        Try
            Dim strSql As String = "Select FacilityId, Code, Name FROM tblFacilities WHERE FacilityId = @FacilityId"

            Dim dtResult As DataTable = GetParameterizedDataTable(strSql, "@FacilityId", FacilityId.ToString())
            If dtResult.Rows.Count > 0 Then
                For Each facilityRow As DataRow In dtResult.Rows
                    _facility.Id = Integer.Parse(facilityRow("FacilityId"))
                    _facility.Code = facilityRow("Code").ToString
                    _facility.Name = facilityRow("Name").ToString
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return _facility
    End Function

    ''' <summary>
    ''' Returns every tblBusinessUnitStructure row as a flat list. A caller can rebuild the
    ''' hierarchy from ParentId, where -1 marks a row whose parent is NULL.
    ''' </summary>
    Public Function GetBusinessUnitStructure() As List(Of Facility)
        Dim businessUnitStructures As New List(Of Facility)
        Dim _facility As Facility
        Try
            Dim strSql As String = "SELECT BusinessUnitStructureId,Code,Name,_ParentId FROM tblBusinessUnitStructure"

            Dim dtResult As DataTable = GetDataTable(strSql)
            If dtResult.Rows.Count > 0 Then
                For Each facilityRow As DataRow In dtResult.Rows
                    ' A new Facility is created for each row. Reusing one instance would fill the
                    ' list with references to a single object holding the last row's values.
                    _facility = New Facility()
                    _facility.Id = Integer.Parse(facilityRow("BusinessUnitStructureId"))
                    _facility.Code = facilityRow("Code").ToString
                    _facility.Name = facilityRow("Name").ToString
                    If (Not IsDBNull(facilityRow("_ParentId"))) Then
                        _facility.ParentId = Integer.Parse(facilityRow("_ParentId"))
                    Else
                        _facility.ParentId = -1
                    End If

                    businessUnitStructures.Add(_facility)
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return businessUnitStructures
    End Function

    ''' <summary>
    ''' Binds one named parameter with AddWithValue, which infers the SQL type from the .NET value
    ''' (a String becomes nvarchar), then fills a new table. The adapter opens and closes the
    ''' connection itself.
    ''' </summary>
    Private Function GetParameterizedDataTable(ByVal strSql As String, ByVal parameterName As String, ByVal parameterValue As Object) As DataTable
        Dim dtResult As New DataTable
        Using oConn As New SqlConnection(ConnString)
            Using oCmd As SqlCommand = New SqlCommand(strSql, oConn)
                oCmd.Parameters.AddWithValue(parameterName, parameterValue)
                Using dap As SqlDataAdapter = New SqlDataAdapter(oCmd)
                    dap.Fill(dtResult)
                End Using
            End Using
        End Using
        Return dtResult
    End Function

    ''' <summary>
    ''' Returns ExecuteScalar's result: the first column of the first row, Nothing when there are no
    ''' rows, or DBNull when that cell is NULL. Unlike the adapter path, this one has to open the
    ''' connection explicitly. The Using blocks still dispose everything when Return leaves them.
    ''' </summary>
    Private Function GetParameterizedScalar(ByVal strSql As String, ByVal parameterName As String, ByVal parameterValue As Object) As Object
        Using oConn As New SqlConnection(ConnString)
            Using oCmd As SqlCommand = New SqlCommand(strSql, oConn)
                oCmd.Parameters.AddWithValue(parameterName, parameterValue)
                oConn.Open()
                Return oCmd.ExecuteScalar()
            End Using
        End Using
    End Function
#End Region


#Region "GetCustomerApprovalRequired"
    ''' <summary>
    ''' Runs on the caller's command, so it shares that command's connection and any transaction set
    ''' on it. The command must already be connected and open, and passing Nothing fails at the
    ''' CommandText assignment. The command's CommandText is left set to this query afterwards.
    ''' </summary>
    Function GetCustomerApprovalRequired(CustomerId As Integer, Optional ContextCommand As SqlCommand = Nothing) As Boolean
        Dim strSql As String = ""
        strSql = " Select ApprovalRequired FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
        ContextCommand.CommandText = strSql
        Dim bolApprovalRequired As Boolean
        Try
            ' The scalar is converted implicitly to Boolean. Nothing, which comes back when no
            ' customer row exists, converts to False.
            bolApprovalRequired = ContextCommand.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
        End Try

        Return bolApprovalRequired
    End Function
#End Region

#Region "SaveCustomersProducts"
    ''' <summary>
    ''' Sends the whole list in one call as the XML string XmlSerializer produces: a root
    ''' ArrayOfCustomerProduct element with one CustomerProduct element per item. The stored
    ''' procedure has to read exactly that shape, so renaming CustomerProduct or its public
    ''' properties changes what it receives. The function is declared without As and has no Return,
    ''' so it yields Nothing.
    ''' </summary>
    Function SaveCustomersProducts(ByVal CustomersProducts As List(Of CustomerProduct))
        Dim cmd As New SqlCommand
        Dim obj As New DBManagerProcurement(ConnString)
        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "SaveCustomersProducts"

        ' Serialize the list of customer products to XML to be passed as a parameter to the stored procedure
        Dim xmlRequestsSerializer As New XmlSerializer(GetType(List(Of CustomerProduct)))
        Dim xmlRequestsWriter As New StringWriter()
        ' A StringWriter reports UTF-16 as its encoding, so the XML declaration it gets says
        ' utf-16.
        xmlRequestsSerializer.Serialize(xmlRequestsWriter, CustomersProducts)
        xmlRequestsWriter.Close()

        ' StringWriter.ToString still reads its buffer after Close, so closing the writer first
        ' loses nothing.
        Dim strCustomersProducts As String = xmlRequestsWriter.ToString

        Dim paramCustomersProducts = New SqlParameter()
        paramCustomersProducts.ParameterName = "@CustomersProducts"
        paramCustomersProducts.Direction = ParameterDirection.Input
        paramCustomersProducts.Value = strCustomersProducts

        ' Add the parameters to the command
        cmd.Parameters.Add(paramCustomersProducts)

        Try
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try

    End Function
#End Region

#Region "DeleteCustomersProducts"
    ''' <summary>
    ''' Identical to SaveCustomersProducts except for the procedure name. What deleting means for
    ''' the rows is decided inside DeleteCustomersProducts.
    ''' </summary>
    Function DeleteCustomersProducts(ByVal CustomersProducts As List(Of CustomerProduct))
        Dim cmd As New SqlCommand
        Dim obj As New DBManagerProcurement(ConnString)
        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "DeleteCustomersProducts"

        ' Serialize the list of customer products to XML to be passed as a parameter to the stored procedure
        Dim xmlRequestsSerializer As New XmlSerializer(GetType(List(Of CustomerProduct)))
        Dim xmlRequestsWriter As New StringWriter()
        xmlRequestsSerializer.Serialize(xmlRequestsWriter, CustomersProducts)
        xmlRequestsWriter.Close()

        Dim strCustomersProducts As String = xmlRequestsWriter.ToString

        Dim paramCustomersProducts = New SqlParameter()
        paramCustomersProducts.ParameterName = "@CustomersProducts"
        paramCustomersProducts.Direction = ParameterDirection.Input
        paramCustomersProducts.Value = strCustomersProducts

        ' Add the parameters to the command
        cmd.Parameters.Add(paramCustomersProducts)

        Try
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try

    End Function
#End Region

#Region "RemoveCustomersProducts"
    ''' <summary>
    ''' Identical to SaveCustomersProducts except for the procedure name. How removing differs from
    ''' deleting is decided inside RemoveCustomersProducts.
    ''' </summary>
    Function RemoveCustomersProducts(ByVal CustomersProducts As List(Of CustomerProduct))
        Dim cmd As New SqlCommand
        Dim obj As New DBManagerProcurement(ConnString)
        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "RemoveCustomersProducts"

        ' Serialize the list of customer products to XML to be passed as a parameter to the stored procedure
        Dim xmlRequestsSerializer As New XmlSerializer(GetType(List(Of CustomerProduct)))
        Dim xmlRequestsWriter As New StringWriter()
        xmlRequestsSerializer.Serialize(xmlRequestsWriter, CustomersProducts)
        xmlRequestsWriter.Close()

        Dim strCustomersProducts As String = xmlRequestsWriter.ToString

        Dim paramCustomersProducts = New SqlParameter()
        paramCustomersProducts.ParameterName = "@CustomersProducts"
        paramCustomersProducts.Direction = ParameterDirection.Input
        paramCustomersProducts.Value = strCustomersProducts

        ' Add the parameters to the command
        cmd.Parameters.Add(paramCustomersProducts)

        Try
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try

    End Function
#End Region

#Region "AddCustomersProducts"
    ''' <summary>
    ''' Passes the group id, customer id and product ids as strings to AddCustomersProducts and
    ''' returns whatever rows the procedure selects. ProductIds travels as one string whose format
    ''' the procedure defines.
    ''' </summary>
    Function AddCustomersProducts(ByVal CustomerGroupId As String, ByVal CustomerId As String, ByVal ProductIds As String) As DataTable
        Dim cmd As New SqlCommand
        Dim obj As New DBManagerProcurement(ConnString)
        Dim dtResult As New DataTable
        Dim da As New SqlDataAdapter
        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "AddCustomersProducts"

        ' Add the @CustomerGroupId parameter
        Dim paramCustomerGroupId = New SqlParameter()
        paramCustomerGroupId.ParameterName = "@CustomerGroupId"
        paramCustomerGroupId.Direction = ParameterDirection.Input
        paramCustomerGroupId.Value = CustomerGroupId
        cmd.Parameters.Add(paramCustomerGroupId)

        ' Add the @CustomerId parameter
        Dim paramCustomerId = New SqlParameter()
        paramCustomerId.ParameterName = "@CustomerId"
        paramCustomerId.Direction = ParameterDirection.Input
        paramCustomerId.Value = CustomerId
        cmd.Parameters.Add(paramCustomerId)

        ' Add the @ProductIds parameter
        Dim paramProductIds = New SqlParameter()
        paramProductIds.ParameterName = "@ProductIds"
        paramProductIds.Direction = ParameterDirection.Input
        paramProductIds.Value = ProductIds
        cmd.Parameters.Add(paramProductIds)

        Try
            ' The connection is already open before Fill, so the adapter leaves it open, and
            ' closing it falls to the Finally block.
            cmd.Connection.Open()
            da.SelectCommand = cmd
            da.Fill(dtResult)
            ' Clearing the parameters and text happens after Fill has produced dtResult, so it
            ' does not affect the returned rows.
            cmd.Parameters.Clear()
            cmd.CommandText = ""
        Catch ex As Exception
            Throw ex
        Finally
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try
        Return dtResult
    End Function
#End Region

#Region "CustomerGroups"

    ''' <summary>
    ''' SortBy and SortMode are placed into ORDER BY as text, so they are checked first. SortBy may
    ''' hold only word characters, brackets, dots, commas and spaces, and SortMode may only be ASC,
    ''' DESC or blank, in any case. Example: "Name, [GroupId]" with "desc" becomes "ORDER BY Name,
    ''' [GroupId] desc". A Nothing or empty SortBy fails the + pattern and throws ArgumentException,
    ''' while an empty SortMode passes.
    ''' </summary>
    Function GetCustomerGroups(ByVal SortBy As String, ByVal SortMode As String) _
    As DataTable
        Dim strSQL As String
        Dim _customerGroupsList As DataTable

        If Not Regex.IsMatch(If(SortBy, ""), "^[\w\[\]\., ]+$") OrElse
            Not Regex.IsMatch(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort expression.")
        End If

        strSQL = "Select * FROM tblCustomerGroups "

        strSQL += " ORDER BY " & SortBy & " " & SortMode
        _customerGroupsList = GetDataTable(strSQL)

        Return _customerGroupsList

    End Function

#End Region

#Region "GetCustomerProductSlot"
    ''' <summary>
    ''' Returns the slot text from GetCustomerProductSlot, or "" when the procedure returns NULL. If
    ''' the procedure returns no rows, ExecuteScalar gives Nothing, which is not DBNull, so the
    ''' method returns Nothing.
    ''' </summary>
    Function GetCustomerProductSlot(ByVal CustomerId As Integer, ByVal ProductId As Integer, ByVal BoxSize As String) As String
        Dim cmd As New SqlCommand
        Dim strSlot As String = ""
        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "GetCustomerProductSlot"

        cmd.Parameters.AddWithValue("@CustomerId", CustomerId)
        cmd.Parameters.AddWithValue("@ProductId", ProductId)
        cmd.Parameters.AddWithValue("@BoxSize", BoxSize)

        Try
            cmd.Connection.Open()
            Dim objResult As Object
            objResult = cmd.ExecuteScalar()

            If IsDBNull(objResult) Then
                strSlot = ""
            Else
                strSlot = objResult
            End If
        Catch ex As Exception
            Throw ex
        Finally
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try
        Return strSlot
    End Function
#End Region

#Region "GetCustomerIdByOrderId"
    ''' <summary>
    ''' Runs the query twice: once to test for Nothing, which yields -1, and once more to read the
    ''' value for Convert.ToInt32.
    ''' </summary>
    Public Function GetCustomerIdByOrderId(ByVal OrderId As Integer) As Integer
        Dim strSql As String = ""
        strSql = "Select CustomerId FROM tblOrders WHERE OrderId = " & OrderId.ToString

        If GetScalar(strSql) Is Nothing Then
            Return -1
        Else
            Return Convert.ToInt32(GetScalar(strSql))
        End If
    End Function
    ''' <summary>
    ''' Finds the order's customer the same way, then passes it through
    ''' ValidateOrderByCustomerAndUsers. The result is therefore also -1 when the user is not linked
    ''' to that customer.
    ''' </summary>
    Public Function GetCustomerIdByOrderId(ByVal OrderId As Integer, ByVal UserId As Integer) As Integer
        Dim strSql As String = ""
        strSql = "Select CustomerId FROM tblOrders WHERE OrderId = " & OrderId.ToString

        If GetScalar(strSql) Is Nothing Then
            Return -1
        Else
            Dim CustomerId As Integer

            CustomerId = Convert.ToInt32(GetScalar(strSql))
            Return ValidateOrderByCustomerAndUsers(CustomerId, UserId)
        End If
    End Function
#End Region

#Region "GetCustomerIdByOrderReference"
    Public Function GetCustomerIdByOrderReference(ByVal OrderReference As String) As Integer
        Dim strSql As String = ""
        strSql = "Select CustomerId FROM tblOrders WHERE OrderReference = @OrderReference"

        If GetParameterizedScalar(strSql, "@OrderReference", OrderReference.ToString) Is Nothing Then
            Return -1
        Else
            Return Convert.ToInt32(GetParameterizedScalar(strSql, "@OrderReference", OrderReference.ToString))
        End If
    End Function
    ''' <summary>
    ''' Same lookup by reference, followed by the per-user check in ValidateOrderByCustomerAndUsers.
    ''' </summary>
    Public Function GetCustomerIdByOrderReference(ByVal OrderReference As String, ByVal UserId As Integer) As Integer
        Dim strSql As String = ""
        strSql = "Select CustomerId FROM tblOrders WHERE OrderReference = @OrderReference"

        If GetParameterizedScalar(strSql, "@OrderReference", OrderReference.ToString) Is Nothing Then
            Return -1
        Else
            Dim CustomerId As Integer

            CustomerId = Convert.ToInt32(GetParameterizedScalar(strSql, "@OrderReference", OrderReference.ToString))
            Return ValidateOrderByCustomerAndUsers(CustomerId, UserId)
        End If
    End Function

    ''' <summary>
    ''' Asks dbo.GetUserProductsRestricted about the user. If the answer is false, _result becomes 1
    ''' and CustomerId passes through. If it is true, the number of tblCustomersAndUsers rows
    ''' linking that user to that customer decides the outcome. Example: a restricted user with one
    ''' link row to customer 42 gets a count of 1, so 42 is returned. With no link row the count is
    ''' 0, so -1 is returned.
    ''' </summary>
    Private Function ValidateOrderByCustomerAndUsers(ByVal CustomerId As Integer, ByVal UserId As Integer) As Integer
        Dim strSQL As String
        Dim result As Object
        Dim _result As Integer

        result = GetScalar("SELECT [dbo].[GetUserProductsRestricted](" + UserId.ToString() + ")")

        ' _result starts at 1 for unrestricted users so the final test passes. For restricted
        ' users it is replaced by the link count below.
        _result = If(CBool(result), 0, 1)

        If CBool(result) Then
            ' Check to see if this customer has been set up for this user
            strSQL = "SELECT COUNT(CustomerId) FROM tblCustomersAndUsers WHERE UserId = " + UserId.ToString + " AND CustomerId = " + CustomerId.ToString + ""
            result = ExecuteScalar(strSQL)
            _result = Integer.Parse(result)
        End If

        Return If(_result > 0, CustomerId, -1)
    End Function
#End Region

#Region "GetCustomerStandingApprovalRequired"
    ''' <summary>
    ''' ISNULL turns an unset flag into 0, so an existing customer without a value reads as False.
    ''' Return Nothing in a Boolean function is also False, so a missing customer gives False as
    ''' well. The query runs twice, like GetCustomerIdByOrderId.
    ''' </summary>
    Public Function GetCustomerStandingApprovalRequired(ByVal CustomerId As Integer) As Boolean
        Dim strSql As String = ""
        strSql = "SELECT ISNULL(StandingOrderApprovalRequired, 0) FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

        If GetScalar(strSql) Is Nothing Then
            Return Nothing
        Else
            Return GetScalar(strSql)
        End If
    End Function
#End Region

#Region "UpdateCustomerStatus"
    ''' <summary>
    ''' Sets StatusId to 0 for the customer and returns True once ExecuteNonQuery completes. The
    ''' affected-row count is not checked, so True comes back even when no row matched. On failure
    ''' the exception is rethrown, so the False assigned in Catch never reaches the caller.
    ''' </summary>
    Public Function UpdateCustomerStatus(CustomerId As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        connection.Open()

        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            Dim strSql As String = " UPDATE tblCustomers SET "
            strSql += " StatusId = @Status "
            strSql += " WHERE CustomerId = @CustomerId "
            command.Parameters.AddWithValue("@Status", 0)
            command.Parameters.AddWithValue("@CustomerId", CustomerId)
            command.CommandText = strSql
            command.ExecuteNonQuery()
            bResult = True
        Catch ex As Exception
            bResult = False
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
        Return bResult
    End Function
#End Region

#Region "GetCustomerRecipeIdentifierDate"
    ''' <summary>
    ''' With TOP 1 at most one row is read, so a found row gives a list of exactly two strings:
    ''' StartDate, then EndDate, each in yyyy-MM-dd form. When there is no row, the list is never
    ''' created and Nothing is returned.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierDates(CustomerRecipeIdentifierId As Integer) As List(Of String)

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim reader As SqlDataReader
        Dim sPrebookDates As List(Of String)
        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            Dim strSql As String = "SELECT TOP 1 * FROM tblCustomerRecipeIdentifierDates" +
                " WHERE CustomerRecipeIdentifierId = @CustomerRecipeIdentifierId"
            command.Parameters.AddWithValue("@CustomerRecipeIdentifierId", CustomerRecipeIdentifierId)
            command.CommandText = strSql
            connection.Open()
            reader = command.ExecuteReader()
            If (reader.HasRows) Then
                sPrebookDates = New List(Of String)
                While reader.Read()
                    ' Each value goes through text and Date.Parse before being reformatted. The
                    ' hyphens in the format are literal, so the output shape does not depend on
                    ' culture.
                    sPrebookDates.Add(Date.Parse(reader("StartDate")).ToString("yyyy-MM-dd"))
                    sPrebookDates.Add(Date.Parse(reader("EndDate")).ToString("yyyy-MM-dd"))
                End While
            End If
        Catch ex As Exception
            sPrebookDates = Nothing
            Throw ex
        Finally
            ' The Nothing check covers a failure that happens before ExecuteReader has assigned
            ' the reader.
            If reader IsNot Nothing Then
                reader.Close()
            End If
            connection.Close()
            command.Dispose()
            If reader IsNot Nothing Then
                reader.Dispose()
            End If
            connection.Dispose()
        End Try
        Return sPrebookDates
    End Function
#End Region
End Class
