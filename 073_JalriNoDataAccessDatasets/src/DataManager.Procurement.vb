' Reads and writes procurement data for flower, product and hardgood purchase orders. This covers
' order lists, demand analyses, planning balances for orders and inventory, assignment data for
' order lines, MRP inventory reservations, printable purchase-order documents, recipe substitution
' checks, returns and shipment air waybills. Two styles are used. Stored-procedure calls open
' their own SqlConnection from gs_ConnectionString and fill a DataTable or DataSet, while inline
' SQL strings are handed to the GetDataTable and GetScalar helpers. The stored-procedure readers
' that catch exceptions return Nothing on any failure, and the Boolean writers return False, so
' callers must tell Nothing apart from an empty table. No instance state is shared beyond the
' connection string, and the methods need no call order.
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.DataAccess.DataManagerProduct
Imports JalriNo.Products.DataAccess.DataManagerFarmsProducts
Imports JalriNo.Products.DataAccess.DataManagerProductPurchaseOrder
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "FlowerOrder"

    ''' <summary>
    ''' Lists the purchase orders of one PO number from qryFlowerOrders, optionally without rows
    ''' flagged IsRequest, sorted by one column chosen by the caller.
    ''' </summary>
    Public Function GetFlowerOrdersByPOReceiving(ByVal PONumber As Integer, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal ExcludeRequests As Boolean = False) As DataTable

        Dim SQLText As String = "SELECT  POId,FlowerOrderId, Vendor,Country,Reference,InvoiceNumber,Carrier,DueDate,TimeRequired,CreatedBy,DateCreated,DateReceived,DateClosed, POType, CostingSystemAcceptanceDate FROM qryFlowerOrders"
        ' PONumber is an Integer, so its ToString adds only digits and an optional minus sign to
        ' the statement.
        SQLText &= " WHERE POId = " & PONumber.ToString()
        ' IsRequest = 0 keeps only non-request rows; when ExcludeRequests is False no filter is
        ' added and both kinds come back.
        If ExcludeRequests Then SQLText &= " AND IsRequest = 0 "
        ' SortMode is trimmed and compared without regard to case, and anything other than DESC
        ' becomes ASC; " desc " gives DESC, while Nothing or "down" give ASC, so only those two
        ' keywords ever reach the SQL.
        Dim sortDirection As String = If(String.Equals(If(SortMode, String.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
        ' SortBy is wrapped in square brackets with each closing bracket doubled, so the text
        ' stays one quoted identifier; "Due]Date" becomes [Due]]Date]. A Nothing or blank SortBy
        ' yields [], which SQL Server refuses as an empty name, so a column of the view must be
        ' passed.
        SQLText &= " ORDER BY [" & If(SortBy, String.Empty).Trim().Replace("]", "]]") & "] " & sortDirection
        Return Me.GetDataTable(SQLText)
    End Function

    ''' <summary>
    ''' Runs GetCompactFlowerNeeds with every filter passed as text, so list filters such as
    ''' Customers or FlowerTypes reach the procedure in whatever delimited form the caller builds.
    ''' Returns the filled table, or Nothing if opening, executing or filling throws.
    ''' </summary>
    Public Function GetCompactFlowerNeeds(ByVal CompanyId As Integer, ByVal Customers As String, ByVal FinalCustomer As String, ByVal FlowerTypes As String, ByVal FlowerColors As String, ByVal FlowerGrades As String, ByVal FlowerVarieties As String, ByVal PONumber As String, ByVal ProductName As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String, ByVal DateType As String, ByVal Columns As String, ByVal OrderType As String, ByVal AnalisisType As String, ByVal ShowLocalMarket As Integer) As DataTable
        Dim dreResult As DataTable = New DataTable()
        ' Each call creates its own connection, and the Finally block closes and disposes it
        ' whether or not the fill succeeded, so no connection outlives the call.
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandText = ""
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetCompactFlowerNeeds"
            ' A string argument that is Nothing produces a parameter whose Value is Nothing, which
            ' SqlClient treats as not supplied; the procedure then applies its own default for it
            ' or fails, and a failure ends as a Nothing result.
            oCommand.Parameters.AddWithValue("@CompanyId", CompanyId)
            oCommand.Parameters.AddWithValue("@DateFrom", DateFrom)
            oCommand.Parameters.AddWithValue("@DateTo", DateTo)
            oCommand.Parameters.AddWithValue("@Customers", Customers)
            oCommand.Parameters.AddWithValue("@FinalCustomers", FinalCustomer)
            oCommand.Parameters.AddWithValue("@TypeId", FlowerTypes)
            oCommand.Parameters.AddWithValue("@ColorId", FlowerColors)
            oCommand.Parameters.AddWithValue("@GradeId", FlowerGrades)
            oCommand.Parameters.AddWithValue("@VarietyId", FlowerVarieties)
            oCommand.Parameters.AddWithValue("@ProductName", ProductName)
            oCommand.Parameters.AddWithValue("@PONumber", PONumber)
            oCommand.Parameters.AddWithValue("@SortBy", SortBy)
            oCommand.Parameters.AddWithValue("@SortMode", SortMode)
            oCommand.Parameters.AddWithValue("@DateType", DateType)
            oCommand.Parameters.AddWithValue("@Columns", Columns)
            oCommand.Parameters.AddWithValue("@OrderType", OrderType)
            ' The parameter name is spelled @AnalisysType, unlike the argument, and must match the
            ' procedure's declaration exactly.
            oCommand.Parameters.AddWithValue("@AnalisysType", AnalisisType)
            oCommand.Parameters.AddWithValue("@ShowLocalMarket", ShowLocalMarket)
            ' The connection is already open, so Fill uses it as is and leaves it open; closing is
            ' left to the Finally block.
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            ' Any exception discards rows already filled: the caller receives Nothing rather than
            ' an empty or partial table, and the exception detail is not kept.
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    ''' <summary>
    ''' Sends one XML parameter string to GetOrderNeedsBalanceForPlanning and returns every result
    ''' set it emits as a table of the DataSet, named Table, Table1 and so on in emission order.
    ''' </summary>
    Public Function GetOrderNeedsBalanceForPlanning(ByVal XmlParameters As String) As DataSet
        Dim dreResult As DataSet = New DataSet()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The timeout is raised from the SqlCommand default of 30 seconds to 600 seconds; a
            ' run longer than ten minutes throws and the method returns Nothing.
            oCommand.CommandTimeout = 600
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetOrderNeedsBalanceForPlanning"
            oCommand.Parameters.AddWithValue("@Parameters", XmlParameters)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    ''' <summary>
    ''' Same shape as the order-needs reader but calls GetInventoryBalanceForPlanning; the two run
    ''' on separate connections without a shared transaction, so their results do not come from one
    ''' snapshot of the data.
    ''' </summary>
    Public Function GetInventoryBalanceForPlanning(ByVal XmlParameters As String) As DataSet
        Dim dreResult As DataSet = New DataSet()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandTimeout = 600
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetInventoryBalanceForPlanning"
            oCommand.Parameters.AddWithValue("@Parameters", XmlParameters)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    ''' <summary>
    ''' Hands the whole reservation payload to InsertMRPInventoryReserving as one string, in
    ''' whatever format that procedure parses. Returns True only when ExecuteNonQuery completes
    ''' without throwing; the affected row count is ignored, so True does not prove that rows were
    ''' written.
    ''' </summary>
    Public Function InsertMRPInventoryReserving(ByVal data As String) As Boolean

        Dim lb_result As Boolean = False
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand

        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandTimeout = 600
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "InsertMRPInventoryReserving"
            oCommand.Parameters.AddWithValue("@data", data)
            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
            lb_result = True
        Catch ex As Exception
            lb_result = False
        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
        Return lb_result
    End Function

    ''' <summary>
    ''' Removes the reservations of one order line. The result is set through the function name
    ''' instead of a local: False first, True after execution and False again on any exception,
    ''' which is why there is no Return statement.
    ''' </summary>
    Public Function DeleteMRPInventoryReserving(ByVal LineId As String) As Boolean

        DeleteMRPInventoryReserving = False
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand

        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandTimeout = 600
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "DeleteMRPInventoryReserving"
            ' LineId is a String but is bound to @OrderLineId; AddWithValue types it as nvarchar
            ' and SQL Server converts it if the procedure declares another type, so a value that
            ' cannot convert fails there and the method returns False.
            oCommand.Parameters.AddWithValue("@OrderLineId", LineId)
            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
            DeleteMRPInventoryReserving = True
        Catch ex As Exception
            DeleteMRPInventoryReserving = False
        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the parameterless procedure GetAssignedInventory and discards any rows it returns; True
    ''' means only that execution finished within 600 seconds without an exception.
    ''' </summary>
    Public Function UpdateMRPInventoryReserving() As Boolean

        Dim lb_result As Boolean = False
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand

        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandTimeout = 600
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetAssignedInventory"
            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
            lb_result = True
        Catch ex As Exception
            lb_result = False
        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
        Return lb_result
    End Function

    ''' <summary>
    ''' Returns the order lines selected by a Parameters string passed unchanged to
    ''' GetOrderLinesForAssignment, or Nothing on failure. It keeps the default 30-second timeout,
    ''' unlike the planning readers.
    ''' </summary>
    Public Function GetOrderLinesForAssignment(ByVal Parameters As String) As DataTable
        Dim dreResult As DataTable = New DataTable()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetOrderLinesForAssignment"
            oCommand.Parameters.AddWithValue("@Parameters", Parameters)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    ''' <summary>
    ''' Fetches the flower explosion of a single order line by its integer id, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function GetFlowersExplosionForAssignment(ByVal OrderLineId As Integer) As DataTable
        Dim dreResult As DataTable = New DataTable()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetFlowersExplosionForAssignment"
            oCommand.Parameters.AddWithValue("@OrderLineId", OrderLineId)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    ''' <summary>
    ''' The whole OrderLines string goes in one parameter, so a set of lines is fetched in one round
    ''' trip rather than with one call per line.
    ''' </summary>
    Public Function GetFarmLinesForAssignmentOrderLines(ByVal OrderLines As String) As DataTable
        Dim dreResult As DataTable = New DataTable()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetFarmLinesForAssignmentOrderLines"
            oCommand.Parameters.AddWithValue("@OrderLines", OrderLines)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    ''' <summary>
    ''' Returns order lines together with their change data for a LogDate, or Nothing on failure.
    ''' </summary>
    Public Function GetOrdersAndChangesOrdersLines(ByVal OrderLines As String, ByVal LogDate As Date) As DataTable
        Dim dreResult As DataTable = New DataTable()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetOrdersAndChangesOrdersLines"
            ' The OrderLines string is bound to @OrderLineId, not to @OrderLines as in the
            ' neighbouring reader; the name must match what GetOrdersAndChangesOrdersLines
            ' declares.
            oCommand.Parameters.AddWithValue("@OrderLineId", OrderLines)
            ' LogDate is sent as a DateTime parameter, not as text, so no culture-dependent date
            ' formatting is involved.
            oCommand.Parameters.AddWithValue("@LogDate", LogDate)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function

    Public Function GetFlowersExplosionSummaryForAssignment(ByVal OrderLines As String) As DataTable
        Dim dreResult As DataTable = New DataTable()
        Dim oConnection As New SqlConnection(gs_ConnectionString)
        Dim oCommand As New SqlCommand
        Dim drReader As SqlDataReader
        Dim daAdapter As New SqlDataAdapter
        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "GetFlowersExplosionForAssignmentByLineIds"
            oCommand.Parameters.AddWithValue("@OrderLinesId", OrderLines)
            daAdapter.SelectCommand = oCommand
            daAdapter.Fill(dreResult)
            oCommand.Parameters.Clear()
            oCommand.CommandText = ""
        Catch ex As Exception
            dreResult = Nothing
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return dreResult
    End Function
    ''' <summary>
    ''' Returns the first row produced by GetSettingListCustomer. There is no Catch, and with an
    ''' empty result Rows(0) throws an IndexOutOfRangeException that reaches the caller.
    ''' </summary>
    Public Function GetSettingListCustomer() As DataRow
        Using oConnexion As New SqlClient.SqlConnection(gs_ConnectionString)
            Using oAdapter As New SqlClient.SqlDataAdapter
                Using oCommand As New SqlClient.SqlCommand("GetSettingListCustomer", oConnexion)
                    Using oDataTable As New DataTable
                        oCommand.CommandType = CommandType.StoredProcedure
                        ' oCommand.Connection is the same object as oConnexion. Opening it before
                        ' Fill means Fill leaves it open, and the outer Using closes it.
                        oCommand.Connection.Open()
                        oAdapter.SelectCommand = oCommand
                        oAdapter.Fill(oDataTable)
                        Return oDataTable.Rows(0)
                    End Using
                End Using
            End Using
        End Using
    End Function
    Public Sub UpdateFreightOfPurchaseOrders(ByVal poLines As List(Of Object), ByVal poType As POTypes, ByVal userId As Integer)
        Dim sProcedure As String = String.Empty
        ' A POTypes value other than Flowers, Products or Hardgoods leaves sProcedure empty, and
        ' the method then returns without touching the database or raising an error.
        Select Case poType
            Case POTypes.Flowers
                sProcedure = "UpdateFreightOfFlowerPurchaseOrders"
            Case POTypes.Products
                sProcedure = "UpdateFreightOfProductPurchaseOrders"
            Case POTypes.Hardgoods
                sProcedure = "UpdateFreightOfHardgoodPurchaseOrders"
        End Select

        If Not String.IsNullOrEmpty(sProcedure) Then
            Using oConnexion As New SqlClient.SqlConnection(gs_ConnectionString)
                Using oCommand As New SqlClient.SqlCommand(sProcedure, oConnexion)
                    oCommand.CommandType = CommandType.StoredProcedure
                    ' Json.NET writes the public properties of each poLines item as JSON keys, so
                    ' renaming those properties changes the payload the procedure reads; an empty
                    ' list is sent as [].
                    oCommand.Parameters.AddWithValue("@POLines", Newtonsoft.Json.JsonConvert.SerializeObject(poLines))
                    oCommand.Parameters.AddWithValue("@UserId", userId)

                    ' Nothing is caught here: connection and procedure errors propagate to the
                    ' caller, unlike the Boolean-returning methods above.
                    oCommand.Connection.Open()
                    oCommand.ExecuteNonQuery()
                End Using
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Builds the printable flower purchase order for one FlowerOrderId. Every line with Boxes
    ''' greater than zero is joined to the buying company, the vendor and an optional destination
    ''' company, and each row also repeats per-line subtotals and order-wide totals.
    ''' </summary>
    Public Function GetBulkPurchaseOrdersDocument(ByVal FlowerOrderId As Integer) As DataTable

        Dim SQLText As String

        ' BoxAndCode joins the box count and its code, so 5 and QB give 5QB. SubTotalStems is
        ' Boxes times StemsPerBox, so 5 boxes of 250 stems give 1250. The Total columns are
        ' correlated subqueries over all lines of the same order, so zero-box lines hidden by the
        ' WHERE still take part but add nothing. TotalAmount converts Boxes and Pack to float
        ' before multiplying by Cost and then rounds to two decimals: 3 boxes, Pack 10 and Cost
        ' 0.25 give 7.5. ISNULL falls back to the buying company when no destination company
        ' matches.
        SQLText = " SELECT	" &
                "qryFlowerOrderLines.*, convert(varchar(max),qryFlowerOrderLines.Boxes) + qryFlowerOrderLines.BoxCode AS  BoxAndCode, ROW_NUMBER() OVER(ORDER BY qryFlowerOrderLines.Name DESC) AS RowNumber," &
                "         CostUnitType = CASE qryFlowerOrderLines.CostUnit WHEN '1' THEN 'S' WHEN '2' THEN 'B' END," &
                "         SubTotalStems = (qryFlowerOrderLines.Boxes * qryFlowerOrderLines.StemsPerBox)," &
                "         SubTotalBunches = (qryFlowerOrderLines.Boxes * qryFlowerOrderLines.Pack)," &
                "         TotalStems = (SELECT SUM(qryAllLines.Boxes * qryAllLines.StemsPerBox) FROM qryFlowerOrderLines AS qryAllLines WHERE qryAllLines.FlowerOrderId = qryFlowerOrderLines.FlowerOrderId)," &
                "         TotalBunches = (SELECT SUM(Boxes * Pack) FROM tblFlowerOrderLines WHERE tblFlowerOrderLines.FlowerOrderId = qryFlowerOrderLines.FlowerOrderId)," &
                "         TotalBoxes = (SELECT SUM(Boxes) FROM tblFlowerOrderLines WHERE tblFlowerOrderLines.FlowerOrderId = qryFlowerOrderLines.FlowerOrderId)," &
                "         TotalAmount = ROUND((SELECT SUM(Convert(float,Boxes) * Convert(float,Pack) * Cost) FROM tblFlowerOrderLines WHERE tblFlowerOrderLines.FlowerOrderId = qryFlowerOrderLines.FlowerOrderId),2), " &
                "         tblCompanies.Name AS CompanyName, tblCompanies.Address AS CompanyAddress, " +
                "			RTRIM(tblCompanies.City) + ' - ' + RTRIM(tblCompanies.State) + ' - ' + RTRIM(tblCompanies.ZipCode) AS CompanyCity_State_Zip, " +
                "			tblCompanies.PhoneNumber AS CompanyPhone, tblVendors.City AS VendorCity, tblVendors.Address AS VendorAddress, tblVendors.Phone AS VendorPhone, " +
                "			ISNULL(tblDestinationCompany.Name, tblCompanies.Name) AS DestinationCompanyName, " +
                "			ISNULL(tblDestinationCompany.Address, tblCompanies.Address) AS DestinationCompanyAddress, ISNULL(tblDestinationCompany.City, tblCompanies.City) AS DestinationCompanyCity, " +
                "			ISNULL(tblDestinationCompany.PhoneNumber, tblCompanies.PhoneNumber) AS DestinationCompanyPhone, " &
                "         CostUnitName = CASE qryFlowerOrderLines.CostUnit WHEN 0 THEN 'Bunches' WHEN 1 THEN 'Stems' END " +
                "			FROM	qryFlowerOrderLines INNER JOIN " + _
                "			tblCompanies ON qryFlowerOrderLines.CompanyId = tblCompanies.CompanyId INNER JOIN " + _
                "	        tblVendors ON qryFlowerOrderLines.VendorId = tblVendors.VendorId LEFT OUTER JOIN " + _
                "	        tblCompanies AS tblDestinationCompany ON qryFlowerOrderLines.DestinationCompanyId = tblDestinationCompany.CompanyId " +
                " WHERE qryFlowerOrderLines.Boxes > 0 " + _
                " AND qryFlowerOrderLines.FlowerOrderId = " + FlowerOrderId.ToString()


        Return GetDataTable(SQLText)
    End Function

    ''' <summary>
    ''' Builds the printable product purchase order from qryFlowerOrderShipmentProductOrderLines for
    ''' one FlowerOrderId, ordered by POLineId, with the same company, vendor and destination joins
    ''' as the flower document; lines with zero boxes are kept here.
    ''' </summary>
    Public Function GetProductPurchaseOrdersDocument(ByVal FlowerOrderId As Integer) As DataTable

        Dim SQLText As String

        ' SubTotalUnits follows CostUnit: 0 gives Boxes times Pack, 1 gives Boxes times
        ' StemsPerBox, and any other value gives NULL. With 4 boxes, Pack 12 and 300 stems per
        ' box, that is 48 or 1200. TotalBoxes and TotalAmount are summed over tblProductOrderLines
        ' of the same FlowerOrderId. TotalAmount multiplies Boxes, Pack and Cost in float and
        ' rounds to two decimals.
        SQLText = " SELECT	qryFlowerOrderShipmentProductOrderLines.*, " & _
                "         SubTotalStems = (qryFlowerOrderShipmentProductOrderLines.Boxes * qryFlowerOrderShipmentProductOrderLines.StemsPerBox)," &
                "         SubTotalUnits = CASE qryFlowerOrderShipmentProductOrderLines.CostUnit WHEN 0 THEN (qryFlowerOrderShipmentProductOrderLines.Boxes * qryFlowerOrderShipmentProductOrderLines.Pack) WHEN 1 THEN (qryFlowerOrderShipmentProductOrderLines.Boxes * qryFlowerOrderShipmentProductOrderLines.StemsPerBox) END, " & _
                "           SubTotalBunches = (qryFlowerOrderShipmentProductOrderLines.Boxes * qryFlowerOrderShipmentProductOrderLines.Pack)," & _
                "         TotalBoxes = (SELECT SUM(Boxes) FROM tblProductOrderLines WHERE tblProductOrderLines.FlowerOrderId = qryFlowerOrderShipmentProductOrderLines.FlowerOrderId)," & _
                "         TotalAmount = ROUND((SELECT SUM(Convert(float,Boxes) * Convert(float,Pack) * Cost) FROM tblProductOrderLines WHERE tblProductOrderLines.FlowerOrderId = qryFlowerOrderShipmentProductOrderLines.FlowerOrderId),2), " & _
                "         tblCompanies.Name AS CompanyName, tblCompanies.Address AS CompanyAddress, " & _
                "			RTRIM(tblCompanies.City) + ' - ' + RTRIM(tblCompanies.State) + ' - ' + RTRIM(tblCompanies.ZipCode) AS CompanyCity_State_Zip, " & _
                "			tblCompanies.PhoneNumber AS CompanyPhone, tblVendors.City AS VendorCity, tblVendors.Address AS VendorAddress, tblVendors.Phone AS VendorPhone, " & _
                "			ISNULL(tblDestinationCompany.Name, tblCompanies.Name) AS DestinationCompanyName, " & _
                "			ISNULL(tblDestinationCompany.Address, tblCompanies.Address) AS DestinationCompanyAddress, ISNULL(tblDestinationCompany.City, tblCompanies.City) AS DestinationCompanyCity, " & _
                "			ISNULL(tblDestinationCompany.PhoneNumber, tblCompanies.PhoneNumber) AS DestinationCompanyPhone, " & _
                "         CostUnitName = CASE qryFlowerOrderShipmentProductOrderLines.CostUnit WHEN 0 THEN 'Bunches' WHEN 1 THEN 'Stems' END " & _
                "			FROM	qryFlowerOrderShipmentProductOrderLines INNER JOIN " & _
                "			tblCompanies ON qryFlowerOrderShipmentProductOrderLines.CompanyId = tblCompanies.CompanyId INNER JOIN " & _
                "	        tblVendors ON qryFlowerOrderShipmentProductOrderLines.VendorId = tblVendors.VendorId LEFT OUTER JOIN " & _
                "	        tblCompanies AS tblDestinationCompany ON qryFlowerOrderShipmentProductOrderLines.DestinationCompanyId = tblDestinationCompany.CompanyId " & _
                " WHERE   qryFlowerOrderShipmentProductOrderLines.FlowerOrderId = " + FlowerOrderId.ToString() + _
                " ORDER BY POLineId ASC"


        Return GetDataTable(SQLText)
    End Function

    ''' <summary>
    ''' Returns the lines with positive boxes of one standing purchase order from
    ''' qryProductPurchaseStandingOrderLines; the id is an Integer, so its ToString cannot bring
    ''' quotes or other SQL text into the statement.
    ''' </summary>
    Public Function GetStandingOrdersDocument(ByVal FlowerPurchaseStandingOrderId As Integer) As DataTable

        Dim SQLText As String

        SQLText = " SELECT * FROM qryProductPurchaseStandingOrderLines "
        SQLText &= " WHERE   qryProductPurchaseStandingOrderLines.FlowerPurchaseStandingOrderId = " & FlowerPurchaseStandingOrderId.ToString()
        SQLText &= " AND qryProductPurchaseStandingOrderLines.Boxes > 0 "
        SQLText &= " ORDER BY FlowerPurchaseStandingOrderId ASC"

        Return GetDataTable(SQLText)
    End Function

    ''' <summary>
    ''' True when the targeted order line has the given RecipeId and a non-null OriginalrecipeID;
    ''' COUNT over that column skips NULLs, so a matching line with no original recipe counts as
    ''' zero.
    ''' </summary>
    Public Function IsSustituteRecipeByFarmLinesId(ByVal OrderLineId As Integer, ByVal FarmSubLineId As Integer, ByVal RecipeId As Integer) As Boolean
        Dim varResult As Boolean
        Dim SQLText As String = ""
        ' A FarmSubLineId of -1 means no farm line, and OrderLineId is used directly; any other
        ' value ignores OrderLineId and finds the order line through tblFarmLines.SubLineId.
        If FarmSubLineId <> -1 Then
            ' If the sub-line subquery finds several rows, SQL Server raises an error that the
            ' Catch turns into False; if it finds none, LineId is compared with NULL, nothing
            ' matches and the count is 0.
            SQLText = " SELECT Count(OriginalrecipeID) FROM tblOrderLines WHERE  LineId=(SELECT LineId FROM tblFarmLines WHERE  SubLineId=" & FarmSubLineId.ToString().Trim() & ") AND RecipeId = " & RecipeId.ToString().Trim()
        Else
            SQLText = " SELECT Count(OriginalrecipeID) FROM tblOrderLines WHERE  LineId=" & OrderLineId.ToString().Trim() & " AND RecipeId = " & RecipeId.ToString().Trim()
        End If
        Try
            ' Any exception while running or converting the scalar is reported as False, the same
            ' answer as a zero count, so the caller cannot tell them apart.
            If CType(Me.GetScalar(SQLText), Integer) > 0 Then
                varResult = True
            Else
                varResult = False
            End If
        Catch ex As Exception
            varResult = False
        End Try
        Return varResult
    End Function


    ''' <summary>
    ''' Same check as the -1 branch of IsSustituteRecipeByFarmLinesId, without the farm-line lookup.
    ''' </summary>
    Public Function IsSustituteRecipeByOrderLinesId(ByVal OrderLineId As Integer, ByVal RecipeId As Integer) As Boolean
        Dim varResult As Boolean
        Dim SQLText As String = ""

        SQLText = " SELECT Count(OriginalrecipeID) FROM tblOrderLines WHERE  LineId=" & OrderLineId.ToString().Trim() & " AND RecipeId = " & RecipeId.ToString().Trim()
        Try
            If CType(Me.GetScalar(SQLText), Integer) > 0 Then
                varResult = True
            Else
                varResult = False
            End If
        Catch ex As Exception
            varResult = False
        End Try
        Return varResult
    End Function

    ''' <summary>
    ''' Lists flower order lines with returned stems whose due date lies between StartDate and
    ''' EndDate and whose return date lies between DateFrom and DateTo, all four bounds inclusive.
    ''' </summary>
    Public Function GetOrdersReturn(ByVal StartDate As Date, ByVal EndDate As Date, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim SQLText As String

        ' Dates are written as yyyyMMdd with the invariant culture, a form SQL Server reads the
        ' same way under any language or date-format setting of the session.
        SQLText = " SELECT * FROM qryFlowerOrderLines WHERE DueDate >= '" & StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        SQLText &= " AND DueDate <= '" & EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND StemsReturned > 0 "
        SQLText &= " AND DateReturned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND DateReturned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        Return GetDataTable(SQLText)
    End Function

    ''' <summary>
    ''' True when at least one shipment line of the given shipment and purchase order has a
    ''' DateLabelsPrinted value; COUNT skips NULLs, so lines never printed do not count.
    ''' </summary>
    Public Function HaveShipmentLinesPrinted(ByVal FlowerOrderShipmentId As Integer, ByVal PurchaseOrderId As Integer) As Boolean

        Dim dscResult As Integer
        Dim SQLText As String

        Dim cnnSQLServer As SqlConnection = New SqlConnection(gs_ConnectionString)
        Dim comSQLServer As SqlCommand = New SqlCommand
        Dim lb_Printed As Boolean = False

        ' Open sits before the Try, so a failure to connect propagates as an exception, while a
        ' failing query sets the count to 0 and the method returns False.
        cnnSQLServer.Open()

        Try
            comSQLServer.Connection = cnnSQLServer
            comSQLServer.CommandType = CommandType.Text


            SQLText = " SELECT COUNT(DateLabelsPrinted) AS DateLabelsPrinted " & _
            " FROM qryFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & " AND PurchaseOrderId = " & PurchaseOrderId.ToString()


            comSQLServer.CommandText = SQLText

            dscResult = CType(comSQLServer.ExecuteScalar(), Integer)

        Catch ex As Exception
            dscResult = 0
        Finally
            cnnSQLServer.Close()
            comSQLServer.Dispose()
            cnnSQLServer.Dispose()
        End Try

        If dscResult = 0 Then
            lb_Printed = False
        Else
            lb_Printed = True
        End If

        Return lb_Printed

    End Function

    ''' <summary>
    ''' Lists the distinct air waybill numbers, home AWBs and carrier names of shipments that carry
    ''' lines of one flower order. Shipment lines match by POLineId and by a PoTypeId equal to the
    ''' order's PoType, and the shipment-vendor row must belong to the order's vendor. The inner
    ''' joins drop shipments lacking any joined row, carrier included. ISNULL turns missing AWB
    ''' values into empty strings, so DISTINCT treats NULL and empty as the same.
    ''' </summary>
    Public Function GetFlowerOrderShipments(ByVal FlowerOrderId As Integer) As DataTable

        Dim SQLText As String = "SELECT DISTINCT ISNULL(tblFlowerOrderShipments.AWBNumber, '') AS AWBNumber, ISNULL(tblFlowerOrderShipmentsVendors.HomeAWB,'') AS HomeAWB, tblCarriers.Name As Carrier FROM"
        SQLText &= " tblFlowerOrders INNER JOIN tblFlowerOrderLines ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.Flowerorderid"
        SQLText &= " INNER JOIN tblFlowerorderShipmentLines ON tblFlowerorderLines.POLineid = tblFlowerordershipmentLines.PoLineId AND"
        SQLText &= " tblFlowerOrders.PoType = tblFlowerordershipmentLines.PoTypeId INNER JOIN tblFlowerOrderShipments ON "
        SQLText &= " tblFlowerorderShipmentLines.FlowerOrderShipmentId = tblFlowerorderShipments.FlowerOrderShipmentid INNER JOIN tblFlowerOrderShipmentsVendors ON"
        SQLText &= " tblFlowerOrderShipmentsVendors.FlowerOrderShipmentId = tblFlowerorderShipments.FlowerOrderShipmentId AND"
        SQLText &= " tblFlowerOrderShipmentsVendors.VendorId = tblFlowerOrders.VendorId INNER JOIN tblCarriers ON"
        SQLText &= " tblFlowerorderShipments.CarrierId = tblCarriers.CarrierId"
        SQLText &= " WHERE(tblFlowerOrders.FlowerOrderId = " & FlowerOrderId.ToString() & ")"

        Return GetDataTable(SQLText)
    End Function

#End Region

End Class
