Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.Edi.BusinessEntities

Imports JalriNo.SupplyChain.BusinessEntities
Imports GalviNor.Azure.EventGridV4


Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "Store Order Screen Query Info"

    ''' <summary>
    ''' Returns one page of store orders whose PO number or order PO number contains the given text.
    ''' The rows are numbered in a session temp table in the requested sort order, and then only the
    ''' requested page is read back.
    ''' </summary>
    Public Function GetStoreOrdersByPONumber(PONumber As String, _
    ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Doubles each single quote so the text stays inside the quoted LIKE literals below.
        PONumber = Replace(PONumber, "'", "''")

        ' IndexId is an identity that starts at 1, so after the insert it is the row's position in
        ' the sorted result and can be used for paging.
        Dim Sql As String = " CREATE TABLE #tempQryStoreOrders (IndexId int IDENTITY (1, 1) NOT NULL,"
        Sql &= " StoreOrderId int, StoreId int, OrderId int, CarrierId int, Carrier varchar(50), "
        Sql &= " StoreAccountNumber varchar(17), SalesProgram int, DueDate smalldatetime, "
        Sql &= " CarrierGroupId int, CarrierGroup varchar(50), PONumber varchar(50), OrderPONumber varchar(50), "
        Sql &= " TotalAmount money, TotalBoxes int, ZipCode varchar(11), Store varchar(150), "
        Sql &= " Customer varchar(50), InvoiceId int, TotalItems int NULL) "

        Sql &= " INSERT INTO #tempQryStoreOrders "
        Sql &= " SELECT "
        Sql &= "  StoreOrderId, StoreId, OrderId, CarrierId, Carrier, "
        Sql &= "  StoreAccountNumber, SalesProgram, DueDate, "
        Sql &= "  CarrierGroupId, CarrierGroup, PONumber, OrderPONumber, "
        Sql &= "  TotalAmount, TotalBoxes, ZipCode, Store, "
        Sql &= "  Customer, InvoiceId, NULL AS TotalItems "
        ' A match on either PONumber or OrderPONumber selects the row, and the text may appear
        ' anywhere in the value.
        Sql &= " FROM qryStoreOrders WHERE (PONumber LIKE '%" & PONumber & "%' OR OrderPONumber LIKE '%" & PONumber & "%')"
        ' The ORDER BY belongs to the INSERT ... SELECT, so SQL Server assigns IndexId values in
        ' this order. Without it the page contents would not follow SortBy. BuildOrderBy throws
        ' before any SQL runs if SortBy or SortMode fails its check.
        Sql &= BuildOrderBy(SortBy, SortMode)

        ' Writes the total row count into TotalItems, but only on the first row of the requested
        ' page. Callers read the count from that row, and every other row keeps NULL. If the page
        ' lies past the end, no row gets the count.
        Sql &= " UPDATE #tempQryStoreOrders SET "
        Sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryStoreOrders) "
        Sql &= " WHERE IndexId = " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)

        Sql &= " SELECT * FROM #tempQryStoreOrders "
        ' Page window, for example with PageNumber 3 and ItemsPerPage 20: IndexId 41 through 60.
        ' PageNumber 1 starts at IndexId 1.
        Sql &= " WHERE IndexId >= " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)
        Sql &= " AND IndexId <= " & CStr(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage)

        ' The batch's last statement is the page SELECT, and the returned DataTable holds only
        ' that page's rows.
        Return GetDataTable(Sql)

    End Function


    ''' <summary>
    ''' Same paging scheme as the PO search, but it matches StoreAccountNumber by substring and can
    ''' optionally restrict the due date range.
    ''' </summary>
    Public Function GetStoreOrdersByStoreNumber(StoreNumber As String, DueDateFrom As Date, DueDateTo As Date, _
    ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Doubles single quotes so the store number stays inside the LIKE literal.
        StoreNumber = Replace(StoreNumber, "'", "''")

        Dim Sql As String = " CREATE TABLE #tempQryStoreOrders (IndexId int IDENTITY (1, 1) NOT NULL,"
        Sql &= " StoreOrderId int, StoreId int, OrderId int, CarrierId int, Carrier varchar(50), "
        Sql &= " StoreAccountNumber varchar(17), SalesProgram int, DueDate smalldatetime, "
        Sql &= " CarrierGroupId int, CarrierGroup varchar(50), PONumber varchar(50), OrderPONumber varchar(50), "
        Sql &= " TotalAmount money, TotalBoxes int, ZipCode varchar(11), Store varchar(150), "
        Sql &= " Customer varchar(50), InvoiceId int, TotalItems int NULL) "

        Sql &= " INSERT INTO #tempQryStoreOrders"
        Sql &= " SELECT "
        Sql &= "  StoreOrderId, StoreId, OrderId, CarrierId, Carrier, "
        Sql &= "  StoreAccountNumber, SalesProgram, DueDate, "
        Sql &= "  CarrierGroupId, CarrierGroup, PONumber, OrderPONumber, "
        Sql &= "  TotalAmount, TotalBoxes, ZipCode, Store, "
        Sql &= "  Customer, InvoiceId, NULL AS TotalItems "
        Sql &= " FROM qryStoreOrders WHERE StoreAccountNumber LIKE '%" & StoreNumber & "%'"

        ' A Date left as Nothing equals Date.MinValue. The range is added only when both ends are
        ' given, so a single bound is ignored.
        If Not DueDateFrom = Nothing And Not DueDateTo = Nothing Then
            ' The invariant-culture yyyyMMdd form does not depend on the server's language or date
            ' settings. DueDate is smalldatetime, which stores whole minutes, so 00:00 through
            ' 23:59 covers every value on both end days.
            Sql &= " AND DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            Sql &= " AND DueDate <= '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        End If

        Sql &= BuildOrderBy(SortBy, SortMode)

        Sql &= " UPDATE #tempQryStoreOrders SET "
        Sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryStoreOrders) "
        Sql &= " WHERE IndexId = " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)

        Sql &= " SELECT * FROM #tempQryStoreOrders "
        Sql &= " WHERE IndexId >= " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)
        Sql &= " AND IndexId <= " & CStr(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage)

        Return GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Funcion para obtener las tiendas de una orden.
    ''' </summary>
    Public Function GetStoreOrders(ByVal SalesProgram As Integer, _
    ByVal CustomerId As Integer, ByVal StoreId As Integer, _
    ByVal CarrierGroupId As Integer, ByVal CarrierId As Integer, _
    ByVal DueDateFrom As Date, ByVal DueDateTo As Date, _
    ByVal ItemsPerPage As Integer, _
    ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Paged store-order query filtered by a required due date range plus optional ids. The
        ' caller passes -1 for an id it does not want to filter on.
        Dim Sql As String = " CREATE TABLE #tempQryStoreOrders (IndexId int IDENTITY (1, 1) NOT NULL,"
        Sql &= " StoreOrderId int, StoreId int, OrderId int, CarrierId int, Carrier varchar(50), "
        Sql &= " StoreAccountNumber varchar(17), SalesProgram int, DueDate smalldatetime, "
        Sql &= " CarrierGroupId int, CarrierGroup varchar(50), PONumber varchar(50), OrderPONumber varchar(50), "
        Sql &= " TotalAmount money, TotalBoxes int, ZipCode varchar(11), Store varchar(150), "
        Sql &= " Customer varchar(50), InvoiceId int, TotalItems int NULL) "

        Sql &= " INSERT INTO #tempQryStoreOrders "
        Sql &= " SELECT "
        Sql &= "  StoreOrderId, StoreId, OrderId, CarrierId, Carrier, "
        Sql &= "  StoreAccountNumber, SalesProgram, DueDate, "
        Sql &= "  CarrierGroupId, CarrierGroup, PONumber, OrderPONumber, "
        Sql &= "  TotalAmount, TotalBoxes, ZipCode, Store, "
        Sql &= "  Customer, InvoiceId, NULL AS TotalItems "
        Sql &= " FROM qryStoreOrders "

        ' Both due date bounds are always applied here, so callers must pass real dates. A Date
        ' left as Nothing would become a bound far in the past.
        Sql &= " WHERE DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
        Sql &= " AND DueDate <= '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ' Passing -1 skips the carrier group, customer, store or sales program filter. Any other
        ' value becomes an equality test.
        If Not CarrierGroupId = -1 Then Sql &= " AND CarrierGroupId = " & CarrierGroupId.ToString
        ' A CarrierId of -4 selects orders with no carrier. Any value above -4, including -3
        ' through -1, is compared for equality, and a value below -4 adds no carrier filter.
        If CarrierId = -4 Then
            Sql &= " AND CarrierId IS NULL "
        ElseIf CarrierId > -4 Then
            Sql &= " AND CarrierId = " & CarrierId.ToString
        End If
        If Not CustomerId = -1 Then Sql &= " AND CustomerId = " & CustomerId.ToString
        If Not StoreId = -1 Then Sql &= " AND StoreId = " & StoreId.ToString
        If Not SalesProgram = -1 Then Sql &= " AND SalesProgram = " & SalesProgram.ToString

        Sql &= BuildOrderBy(SortBy, SortMode)

        Sql &= " UPDATE #tempQryStoreOrders SET "
        Sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryStoreOrders) "
        Sql &= " WHERE IndexId = " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)

        Sql &= " SELECT * FROM #tempQryStoreOrders "
        Sql &= " WHERE IndexId >= " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)
        Sql &= " AND IndexId <= " & CStr(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage)

        ' Drops the temp table at the end of the batch, after the page SELECT has produced its
        ' rows.
        Sql &= " DROP TABLE #tempQryStoreOrders "

        Return GetDataTable(Sql)

    End Function

#End Region

#Region "Store Order Lines Queries"

    ''' <summary>
    ''' Lines of one store order, excluding lines with zero or negative boxes, in LineId order.
    ''' </summary>
    Public Function GetStoreOrderLines(StoreOrderId As Integer) As DataTable
        Dim Sql As String
        Sql = "  SELECT * FROM qryStoreOrderLines "
        Sql &= " WHERE Boxes > 0 AND StoreOrderId = " & StoreOrderId.ToString
        Sql &= " ORDER BY LineId ASC "
        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Returns the same rows as GetStoreOrderLines. Here the id is passed as a typed Int parameter,
    ''' and the rows are read through GetDataTableReader.
    ''' </summary>
    Public Function GetBOLStoreOrderLines(StoreOrderId As Integer) As DataTable
        Dim Sql As String
        Dim SqlParams As List(Of SqlParameter) = New List(Of SqlParameter) From {New SqlParameter() With {.ParameterName = "@StoreOrderId", .SqlDbType = SqlDbType.Int, .Value = StoreOrderId}}
        Sql = " SELECT * FROM qryStoreOrderLines" & _
              " WHERE Boxes > 0 AND StoreOrderId = @StoreOrderId " & _
              " ORDER BY LineId ASC "
        Return GetDataTableReader(Sql, SqlParams)
    End Function

#End Region

#Region "Store Orders and Invoices"
    ''' <summary>
    ''' Decides whether a store order's invoice may still be changed by comparing the due date with
    ''' the current local date. It reads only the first row returned by GetStoreOrderReturns.
    ''' </summary>
    Public Function AllowModifyStoreOrderInvoice(ByVal StoreOrderId As Integer) As Boolean
        Dim oVendorManagementManager As New DataManagerVendorManagement(ConnectionString)
        Dim bAllowInvoicing As Boolean = False
        Dim dt As DataTable = oVendorManagementManager.GetStoreOrderReturns(StoreOrderId)

        ' A due date in an earlier year, or in an earlier month of the current year, blocks
        ' changes. A due date in the current month or any later month allows them. For example, a
        ' due date in the previous month returns False, and one dated next year returns True.
        If CType(dt.Rows(0)("DueDate"), Date).Year < Now.Year Or _
            (CType(dt.Rows(0)("DueDate"), Date).Year = Now.Year And CType(dt.Rows(0)("DueDate"), Date).Month < Now.Month) Then
            'La factura pertence a un mes anterior.
            bAllowInvoicing = False
        Else
            bAllowInvoicing = True
        End If
        Return bAllowInvoicing
    End Function
#End Region

#Region "MultiStore Orders"

    ''' <summary>
    ''' Creates tblStoreOrders rows for each sale order in the list, one row for each distinct store
    ''' (CustomerId) on the order's lines, all inside one transaction. Returns True if at least one
    ''' row was inserted. It returns False when no order has any store lines, and it rethrows after
    ''' rollback on failure.
    ''' </summary>
    Public Function SaveStoreOrders(ByVal SaleOrderIds As List(Of Integer), _
            ByVal CreatedBy As String) As Boolean
        Dim Sql As String

        Dim cmd As New SqlCommand
        Dim cnn As New SqlConnection(ConnectionString)
        cnn.Open()
        Dim tran As SqlTransaction = cnn.BeginTransaction()
        Dim result As Boolean
        ' The first id is read once and then increased locally for each insert. Ids are
        ' consecutive across all orders: starting at N, two orders with 2 and 3 stores get N
        ' through N+4.
        Dim StoreOrderId As Integer = GetNextID("tblStoreOrders", "StoreOrderId")

        cmd.Connection = cnn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = tran

        Try
            For Each SaleOrder As Integer In SaleOrderIds

                ' Totals the boxes for each store across all lines of this order. The summary is
                ' read through GetDataTable, which does not use the open transaction.
                Sql = " SELECT CustomerId AS StoreId, SUM(Boxes) AS StoreBoxes FROM tblOrderLinesAndCustomers "
                Sql &= " WHERE LineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = " & SaleOrder.ToString & ")"
                Sql &= " GROUP By CustomerId "

                Dim dataStoreSummary As DataTable = Me.GetDataTable(Sql) 'Summary for an order and its respective Stores
                ' Each summary row becomes one store order, with the store's id and box total
                ' copied from the summary.
                For Each drStoreSummary As DataRow In dataStoreSummary.Rows

                    Sql = " INSERT INTO tblStoreOrders "
                    Sql &= " (StoreOrderId, OrderId, StoreId, CreatedBy, DateCreated, AssignedBy, DateAssigned, Boxes, ShippingMode, InvoicingMode) "
                    Sql &= " VALUES ("
                    Sql &= StoreOrderId.ToString & ","
                    Sql &= SaleOrder.ToString & ","
                    Sql &= drStoreSummary("StoreId").ToString & ","
                    Sql &= DataManagerGeneral.FormatSQLString(CreatedBy) & ","
                    Sql &= "GETDATE(),"
                    Sql &= DataManagerGeneral.FormatSQLString(CreatedBy) & ","
                    Sql &= "GETDATE(),"
                    ' Because the summary is already grouped by store, each StoreId appears once.
                    ' This Compute therefore returns the same total as that row's StoreBoxes
                    ' column.
                    Sql &= dataStoreSummary.Compute("SUM(StoreBoxes)", "StoreId = " + drStoreSummary("StoreId").ToString).ToString & ","
                    ' ShippingMode and InvoicingMode are both fixed at 1. The inline notes give
                    ' their meaning as vehicle and national account.
                    Sql &= "1," 'Vehicle
                    Sql &= "1" 'National Account
                    Sql &= ")"

                    cmd.CommandText = Sql
                    cmd.ExecuteNonQuery()

                    ' Set after a successful insert, so the function returns True only when at
                    ' least one row was written.
                    result = True

                    ' Advances the id so the next insert, for this store or the next order, does
                    ' not reuse it.
                    StoreOrderId = StoreOrderId + 1
                Next
            Next

            ' All inserts become visible together. Any failure before this point rolls back every
            ' row inserted in this call.
            tran.Commit()
        Catch ex As Exception
            ' On failure the transaction is rolled back and the resources are released before the
            ' exception is rethrown to the caller.
            result = False
            tran.Rollback()
            cnn.Close()
            tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()
            Throw ex
        Finally
            cnn.Close()
            tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Counts the distinct stores (CustomerId values) linked to the lines of one order.
    ''' </summary>
    Public Function CountOrderStores(OrderId As Integer) As Integer
        Dim cnn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim Sql As String = ""
        Dim result As Object

        ' COUNT always returns one row. An order with no lines or no store links gives 0, not an
        ' empty result.
        Sql = " SELECT COUNT(DISTINCT CustomerId) FROM tblOrderLinesAndCustomers WHERE LineId  IN ( "
        Sql &= " SELECT LineId FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & ")"

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandText = Sql
            result = cmd.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try

        ' ExecuteScalar yields Nothing only when there is no result row. That case is treated as
        ' zero stores.
        If result Is Nothing Then
            Return 0
        Else
            Return CType(result, Integer)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Runs the GetOrderRemission stored procedure for one order and returns whatever result set it
    ''' produces. The Using blocks close and dispose the connection, command and adapter.
    ''' </summary>
    Public Function GetOrder(OrderId As Integer) As DataTable
        Dim dt As New DataTable
        Using sqlConnection As New SqlConnection(ConnectionString)
            Using sqlCommand As New SqlCommand("GetOrderRemission", sqlConnection)
                sqlCommand.CommandType = CommandType.StoredProcedure
                sqlCommand.Parameters.AddWithValue("@OrderId", OrderId)
                sqlCommand.Connection.Open()
                Using da As New SqlDataAdapter(sqlCommand)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Order list for one company with optional filters. Each order's boxes and amount are totaled
    ''' from its lines. Dates arrive as strings and are placed directly into quoted literals.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, _
    ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SaleTypeId As Integer, ByVal ReleasedId As Integer, ByVal OrderStructureType As DataManagerSales.OrderStructureType, _
    ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim Sql As String

        ' Doubles single quotes so the date strings stay inside their literals.
        DueDateFrom = Replace(DueDateFrom, "'", "''")
        DueDateTo = Replace(DueDateTo, "'", "''")

        Sql = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        Sql &= " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        Sql &= " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        Sql &= " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate,"
        Sql &= " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        ' TotalAmount is boxes times pack times price, summed over the lines. For example, two
        ' lines of 10 boxes × 12 × 0.50 and 5 boxes × 6 × 1.00 give 60 + 30 = 90. ISNULL turns the
        ' NULL sum of an order with no lines into 0.
        Sql &= " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        Sql &= " tblOrders.IsMultiStoreOrder"
        ' The joins are outer joins, so orders without lines, customer, sale type or carrier still
        ' appear, with NULLs in those columns.
        Sql &= " FROM tblOrders LEFT OUTER JOIN"
        Sql &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        Sql &= " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        Sql &= " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        Sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        Sql &= " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        If Not CustomerId = -1 Then Sql &= " AND tblOrders.CustomerId = " & CustomerId.ToString

        ' Any value other than All is cast to its integer value and compared with the
        ' IsMultiStoreOrder column.
        If Not OrderStructureType = DataManagerSales.OrderStructureType.All Then
            Sql &= " AND tblOrders.IsMultiStoreOrder = " & CType(OrderStructureType, Integer).ToString
        End If

        ' Keeps orders whose customer has this salesperson assigned, or whose customer is linked
        ' to this user in tblCustomersAndUsers.
        If Not SalesPersonId = -1 Then
            Sql &= " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            Sql &= " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If

        ' The lower due date bound is always added. The upper bound is added only when DueDateTo
        ' is not empty.
        Sql &= " AND tblOrders.DueDate >= '" & DueDateFrom & "'"
        If Not DueDateTo = "" Then Sql &= " AND tblOrders.DueDate <= '" & DueDateTo & "'"
        ' A negative SaleTypeId skips the filter.
        If Not SaleTypeId < 0 Then Sql &= " AND tblOrders.SaleTypeId = " & SaleTypeId.ToString

        ' ReleasedId 0 keeps unreleased orders and 1 keeps released ones. Any other value applies
        ' no release filter.
        If ReleasedId = 0 Then
            Sql &= " AND tblOrders.Released = 0"
        ElseIf ReleasedId = 1 Then
            Sql &= " AND tblOrders.Released = 1"
        End If

        ' Every column in the SELECT list that is not inside SUM must be listed here. A column
        ' added to the SELECT list has to be added to the GROUP BY too, or the query fails.
        Sql &= " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        Sql &= " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        Sql &= " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        Sql &= " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName, tblOrders.DeliveryDate,"
        Sql &= " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        Sql &= " tblOrders.IsMultiStoreOrder"
        Sql &= BuildOrderBy(SortBy, SortMode)

        Return GetDataTable(Sql)

    End Function
    ''' <summary>
    ''' Same filters as the company order list, plus an optional free-text search and a link to
    ''' harvest outputs. The result also includes OutputId and a full-box total.
    ''' </summary>
    Public Function SearchOrders(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, _
    ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SaleTypeId As Integer, ByVal ReleasedId As Integer, ByVal OrderStructureType As DataManagerSales.OrderStructureType, _
    ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String) As DataTable

        Dim Sql As String

        DueDateFrom = Replace(DueDateFrom, "'", "''")
        DueDateTo = Replace(DueDateTo, "'", "''")

        Sql = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        Sql &= " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        Sql &= " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        Sql &= " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate,"
        Sql &= " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        Sql &= " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        ' This SUM has no ISNULL, so TotalFullBoxes is NULL for an order with no lines.
        Sql &= " tblOrders.IsMultiStoreOrder, Outputs.OutputId, SUM(tblOrderLines.FullBoxes) AS TotalFullBoxes "
        Sql &= " FROM tblOrders LEFT OUTER JOIN"
        Sql &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        Sql &= " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        Sql &= " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        Sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId "
        ' Outputs with OutputType 4 are excluded from the join. A NULL type counts as 0 and is
        ' kept.
        Sql &= " LEFT OUTER JOIN tblFarmHarvestOutputs AS Outputs ON tblOrders.OrderId = Outputs.OrderId AND ISNULL(Outputs.OutputType, 0) != 4 "
        Sql &= " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        If Not CustomerId = -1 Then Sql &= " AND tblOrders.CustomerId = " & CustomerId.ToString

        If Not OrderStructureType = DataManagerSales.OrderStructureType.All Then
            Sql &= " AND tblOrders.IsMultiStoreOrder = " & CType(OrderStructureType, Integer).ToString
        End If

        If Not SalesPersonId = -1 Then
            Sql &= " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            Sql &= " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If

        Sql &= " AND tblOrders.DueDate >= '" & DueDateFrom & "'"
        If Not DueDateTo = "" Then Sql &= " AND tblOrders.DueDate <= '" & DueDateTo & "'"
        If Not SaleTypeId < 0 Then Sql &= " AND tblOrders.SaleTypeId = " & SaleTypeId.ToString

        If ReleasedId = 0 Then
            Sql &= " AND tblOrders.Released = 0"
        ElseIf ReleasedId = 1 Then
            Sql &= " AND tblOrders.Released = 1"
        End If

        ' A blank or whitespace-only SearchText adds no search clause. SearchText must not be
        ' Nothing, because Trim is called on it.
        If Not String.IsNullOrEmpty(SearchText.Trim()) Then
            SearchText = SearchText.Trim()

            Sql &= " AND ( "

            Try
                ' If the text parses as an integer, an exact InvoiceId match is also accepted.
                ' Integer.Parse throws on non-numeric text, and the empty Catch then leaves only
                ' the LIKE tests. For example, "1234" matches invoice 1234 or any PO, creator,
                ' carrier or customer name containing 1234.
                Dim InvoiceId As Integer = Integer.Parse(SearchText)
                Sql &= " tblOrders.InvoiceId = " & InvoiceId.ToString & " OR "
            Catch ex As Exception

            End Try

            ' The quotes are doubled only after the integer test, and only for the LIKE literals.
            SearchText = Replace(SearchText, "'", "''")

            Sql &= " tblOrders.PONumber LIKE '%" + SearchText + "%' OR "
            Sql &= " tblOrders.CreatedBy LIKE '%" + SearchText + "%' OR "
            Sql &= " tblCarriers.ShortName LIKE '%" + SearchText + "%' OR "
            Sql &= " qryCustomers.Name LIKE '%" + SearchText + "%'"
            Sql &= " ) "
        End If

        ' OutputId is part of the grouping, so an order linked to several outputs appears once for
        ' each output.
        Sql &= " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        Sql &= " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        Sql &= " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        Sql &= " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName, tblOrders.DeliveryDate,"
        Sql &= " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        Sql &= " tblOrders.IsMultiStoreOrder, Outputs.OutputId"
        Sql &= BuildOrderBy(SortBy, SortMode)

        Return GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Text search across all companies, optionally limited to one salesperson's customers. Unlike
    ''' SearchOrders, the search text is required here.
    ''' </summary>
    Public Function GetOrders(ByVal SearchText As String, ByVal SalesPersonId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        SearchText = SearchText.Trim

        ' Text that is empty after trimming is rejected before any SQL is built.
        If String.IsNullOrEmpty(SearchText) Then
            Throw New Exception("Error : Search text cannot be null.")
        End If

        Dim Sql As String

        Sql = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        Sql &= " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        Sql &= " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        Sql &= " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate,"
        Sql &= " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        Sql &= " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        Sql &= " tblOrders.IsMultiStoreOrder"
        Sql &= " FROM tblOrders LEFT OUTER JOIN"
        Sql &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        Sql &= " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        Sql &= " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        Sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        Sql &= " WHERE "

        ' When a salesperson is given, that condition comes first and is joined to the search
        ' group with AND. Otherwise the WHERE clause holds only the search group.
        If Not SalesPersonId = -1 Then
            Sql &= " (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            Sql &= " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ")) AND "
        End If

        Sql &= "("

        ' Numeric text also matches InvoiceId exactly. Non-numeric text throws inside
        ' Integer.Parse, is caught, and only the LIKE tests remain.
        Try
            Dim InvoiceId As Integer = Integer.Parse(SearchText)
            Sql &= " tblOrders.InvoiceId = " & InvoiceId.ToString & " OR "
        Catch ex As Exception

        End Try

        ' Doubles single quotes so the text stays inside the LIKE literals.
        SearchText = Replace(SearchText, "'", "''")

        Sql &= " tblOrders.PONumber LIKE '%" + SearchText + "%' OR "
        Sql &= " tblOrders.CreatedBy LIKE '%" + SearchText + "%' OR "
        Sql &= " tblCarriers.ShortName LIKE '%" + SearchText + "%' OR "
        Sql &= " qryCustomers.Name LIKE '%" + SearchText + "%'"
        Sql &= ")"

        Sql &= " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        Sql &= " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        Sql &= " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        Sql &= " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName, tblOrders.DeliveryDate,"
        Sql &= " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        Sql &= " tblOrders.IsMultiStoreOrder"
        Sql &= BuildOrderBy(SortBy, SortMode)

        Return GetDataTable(Sql, 900)

    End Function

    Public Function GetOrders(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, _
    ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal LocalProduction As Integer, ByVal LocalPurchasing As Integer, ByVal LocalInvoicing As Integer, ByVal Released As Integer, _
    ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Forwards every argument unchanged to the twelve-argument overload, with -1 as the final
        ' argument.
        Return GetOrders(CompanyId, CustomerId, SalesPersonId, DueDateFrom, DueDateTo, LocalProduction, LocalPurchasing, LocalInvoicing, Released, SortBy, SortMode, -1)

    End Function

    ''' <summary>
    ''' One sort term is either a name or a column ordinal. A name can be a plain identifier that
    ''' starts with a letter, _, @ or #, or a bracketed name, and names can be joined with dots, as
    ''' in tblOrders.DueDate or [Store Name]. Each term may be followed by ASC or DESC.
    ''' </summary>
    Private Const SortTermPattern As String = "(?:(?:[\p{L}_@#][\p{L}\p{Nd}_@$#]*|\[[^\]]+\])(?:\.(?:[\p{L}_@#][\p{L}\p{Nd}_@$#]*|\[[^\]]+\]))*|\d+)(?:\s+(?:ASC|DESC))?"

    ''' <summary>
    ''' Anchored at both ends, so the whole SortBy must be a comma-separated list of terms. For
    ''' example, "DueDate DESC, Store" matches, while "DueDate)" or "DueDate + 1" fails.
    ''' </summary>
    Private Shared ReadOnly SortByPattern As New Regex("^\s*" & SortTermPattern & "\s*(?:,\s*" & SortTermPattern & "\s*)*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' SortMode may be empty or whitespace, ASC, or DESC, in any letter case.
    ''' </summary>
    Private Shared ReadOnly SortModePattern As New Regex("^\s*(?:ASC|DESC)?\s*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Builds the ORDER BY clause shared by every query in this class. Both inputs are checked
    ''' against the patterns above before they are placed into the SQL text.
    ''' </summary>
    Private Shared Function BuildOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        ' A missing SortBy is rejected, because every caller needs an ORDER BY.
        If SortBy Is Nothing OrElse Not SortByPattern.IsMatch(SortBy) Then
            Throw New ArgumentException("Invalid sort expression.", "SortBy")
        End If
        ' A missing SortMode is allowed and simply adds no direction.
        If SortMode IsNot Nothing AndAlso Not SortModePattern.IsMatch(SortMode) Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        ' For example, ("DueDate", "desc") gives " ORDER BY DueDate desc", and ("Store", Nothing)
        ' gives " ORDER BY Store " with a trailing space.
        Return " ORDER BY " & SortBy & " " & SortMode
    End Function

End Class
