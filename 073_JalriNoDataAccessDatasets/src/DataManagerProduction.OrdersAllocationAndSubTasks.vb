' Builds and runs SQL Server queries for paged production order lists, box inventory lookups and
' production subtasks, as part of a class that inherits DataManagerCommon. Most list methods
' assemble one text batch and hand it to GetDataTable. The batch fills a temporary table in sort
' order, stamps the row count on the page's first row and returns a single page. Every paged list
' takes its ORDER BY text from FormatOrderBy, which brackets column names and checks the sort
' mode. The subtask writes open their own SqlConnection on each call, and the MRP box lookup by id
' list calls a stored procedure instead of building SQL.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports GalviNor.Core


Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns one page of released, locally produced orders from qryProductionOrders for a
    ''' company, filtered by customer group, customer list and due date range; the caller reads the
    ''' overall match count from TotalItems on the first returned row.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer,
                              ByVal CustomerIds As String,
                              ByVal DueDateFrom As String,
                              ByVal DueDateTo As String,
                              ByVal ItemsPerPage As Integer,
                              ByVal PageNumber As Integer,
                              ByVal CustomerGroupId As Integer,
                              ByVal SortBy As String,
                              ByVal SortMode As String) As DataTable

        Dim strSQL As String

        ' The whole query is one batch string, so the temporary table created here exists for the
        ' INSERT, UPDATE and SELECT that follow; IndexId numbers the rows from 1 in the order they
        ' are inserted.
        strSQL = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        strSQL &= " OrderId int, InvoiceId int, Customer varchar(50), FinalCustomer varchar(50), PONumber varchar(50), "
        strSQL &= " DueDate smalldatetime , Carrier varchar(50), CutoffTime char(5), TotalBoxes int,"
        strSQL &= " BoxesProduced int, BoxesAssigned int, TotalItems int NULL, Comments varchar(1536)) "

        strSQL &= " INSERT INTO #tempTblProductionOrders"
        strSQL &= " SELECT OrderId , InvoiceId, Customer, FinalCustomer,PONumber, "
        strSQL &= " DueDate  , Carrier, CutoffTime, TotalBoxes ,"
        ' TotalItems starts NULL on every row and is filled on one row only, by the UPDATE further
        ' down.
        strSQL &= " BoxesProduced, BoxesAssigned , NULL AS TotalItems, Comments FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString

        ' Orders with neither boxes to produce nor boxes assigned are left out of the list.
        strSQL &= " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "

        ' A CustomerGroupId of -1 means no group filter.
        If CustomerGroupId <> "-1" Then

            strSQL &= " AND GroupId = " & CustomerGroupId.ToString

        End If

        ' The two branches apply the same due date filter and differ only in the customer
        ' restriction; a CustomerIds value of "-1" means all customers. The date strings are
        ' compared as given, with embedded quotes doubled.
        If CustomerIds <> "-1" Then

            strSQL &= " AND CustomerId IN (" & FormatIdList(CustomerIds) & ")"
            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"

            ' An empty DueDateTo leaves the range open at the top.
            If DueDateTo <> "" Then

                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

            End If

        Else

            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"

            If DueDateTo <> "" Then

                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

            End If

        End If

        strSQL &= " AND LocalProduction = 1 AND Released = 1"

        ' The ORDER BY on INSERT ... SELECT decides the order in which IndexId values are handed
        ' out, so the numbering, and therefore the paging, follows the requested sort.
        strSQL &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        ' MAX(IndexId) equals the number of rows inserted because the table is new in this batch;
        ' it is written only on the first row of the requested page, so the other rows keep NULL.
        strSQL &= " UPDATE #tempTblProductionOrders SET "
        strSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "

        ' Page bounds example: PageNumber 3 with ItemsPerPage 20 gives a first index of (3-1)*20+1
        ' = 41 and a last index of 40+20 = 60. A page past the end matches no rows and returns an
        ' empty table with no total.
        strSQL &= " WHERE IndexId = " & CStr((PageNumber - 1) * ItemsPerPage + 1)
        strSQL &= " SELECT * FROM #tempTblProductionOrders "
        strSQL &= " WHERE IndexId >= " & CStr((PageNumber - 1) * ItemsPerPage + 1) & _
                " AND IndexId <= " & CStr((PageNumber - 1) * ItemsPerPage + ItemsPerPage)

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Paged order list like GetOrders, but read from qryOrders with a single customer and an
    ''' IsMultiStoreOrder column, and without the LocalProduction, Released and customer group
    ''' filters.
    ''' </summary>
    Public Function GetOrdersAllocation(ByVal CompanyId As Integer,
                              ByVal CustomerId As Integer,
                              ByVal DueDateFrom As String,
                              ByVal DueDateTo As String,
                              ByVal ItemsPerPage As Integer,
                              ByVal PageNumber As Integer,
                              ByVal SortBy As String,
                              ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        strSQL &= " OrderId int, IsMultiStoreOrder int, InvoiceId int, Customer varchar(50), PONumber varchar(50), "
        strSQL &= " DueDate smalldatetime , Carrier varchar(50), CutoffTime char(5), TotalBoxes int,"
        strSQL &= " BoxesAssigned int, TotalItems int NULL, Comments varchar(1536)) "

        strSQL &= " INSERT INTO #tempTblProductionOrders"
        strSQL &= " SELECT OrderId , IsMultiStoreOrder, InvoiceId, Customer, PONumber, "
        strSQL &= " DueDate  , Carrier, CutoffTime, TotalBoxes ,"
        strSQL &= " BoxesAssigned , NULL AS TotalItems, Comments FROM qryOrders WHERE CompanyId = " & CompanyId.ToString

        strSQL &= " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "


        ' A CustomerId of -1 means all customers. Both branches share the same date filter.
        If CustomerId <> -1 Then

            strSQL &= " AND CustomerId = " & CustomerId.ToString
            ' The date strings get " 00:00" and " 23:59" appended, so whole days are covered:
            ' smalldatetime holds minutes, so 23:59 is the last value of the DueDateTo day.
            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

            If DueDateTo <> "" Then

                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"

            End If


        Else

            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

            If DueDateTo <> "" Then

                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"

            End If

        End If

        ' IndexId numbering, the TotalItems stamp and the page bounds work exactly as in
        ' GetOrders.
        strSQL &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        strSQL &= " UPDATE #tempTblProductionOrders SET "
        strSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "

        strSQL &= " WHERE IndexId = " & CStr((PageNumber - 1) * ItemsPerPage + 1)
        strSQL &= " SELECT * FROM #tempTblProductionOrders "
        strSQL &= " WHERE IndexId >= " & CStr((PageNumber - 1) * ItemsPerPage + 1) & _
                " AND IndexId <= " & CStr((PageNumber - 1) * ItemsPerPage + ItemsPerPage)

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Same page query as the first GetOrders overload, with an extra sales person filter applied
    ''' when SalesPersonId is not -1.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer,
                         ByVal CustomerIds As String,
                         ByVal SalesPersonId As Integer,
                         ByVal DueDateFrom As String,
                         ByVal DueDateTo As String,
                         ByVal ItemsPerPage As Integer,
                         ByVal PageNumber As Integer,
                         ByVal CustomerGroupId As Integer,
                         ByVal SortBy As String,
                         ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        strSQL &= " OrderId int, InvoiceId int, Customer varchar(50), FinalCustomer varchar(50), PONumber varchar(50), "
        strSQL &= " DueDate smalldatetime , Carrier varchar(50), CutoffTime char(5), TotalBoxes int,"
        strSQL &= " BoxesProduced int, BoxesAssigned int, TotalItems int NULL, Comments varchar(1536)) "

        strSQL &= " INSERT INTO #tempTblProductionOrders"
        strSQL &= " SELECT OrderId , InvoiceId, Customer, FinalCustomer, PONumber, "
        strSQL &= " DueDate, Carrier, CutoffTime, TotalBoxes ,"
        strSQL &= " BoxesProduced, BoxesAssigned , NULL AS TotalItems, Comments FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString

        strSQL &= " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "

        If CustomerGroupId <> "-1" Then

            strSQL &= " AND GroupId = " & CustomerGroupId.ToString

        End If

        If CustomerIds <> "-1" Then

            strSQL &= " AND CustomerId IN (" & FormatIdList(CustomerIds) & ")"
            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"

            If DueDateTo <> "" Then

                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

            End If

        Else

            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"

            If DueDateTo <> "" Then

                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

            End If

        End If

        ' Matches orders whose SalesPersonId is the given user, or whose customer or final
        ' customer is linked to that user in tblCustomersAndUsers. The outer parentheses keep the
        ' three alternatives together so the other AND filters still apply to all of them.
        If SalesPersonId <> -1 Then

            strSQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            strSQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ")"
            strSQL &= " OR FinalCustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"

        End If

        strSQL &= " AND LocalProduction = 1 AND Released = 1"

        strSQL &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        strSQL &= " UPDATE #tempTblProductionOrders SET "
        strSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "

        strSQL &= " WHERE IndexId = " & CStr((PageNumber - 1) * ItemsPerPage + 1)
        strSQL &= " SELECT * FROM #tempTblProductionOrders "
        strSQL &= " WHERE IndexId >= " & CStr((PageNumber - 1) * ItemsPerPage + 1) & _
                " AND IndexId <= " & CStr((PageNumber - 1) * ItemsPerPage + ItemsPerPage)

        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Lists the inventory boxes of one work order with the customer address data of each box; the
    ''' LEFT OUTER JOIN keeps boxes that have no matching customer row, with the customer columns
    ''' NULL.
    ''' </summary>
    Public Function GetBoxesInWorkOrder(ByVal WorkOrderId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT tblFinalProductInventory.BoxId, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, "
        strSQL &= "   qryCustomers.ZipCode, qryCustomers.Phone, qryCustomers.Fax, qryCustomers.Country, qryCustomers.CountryCode, "
        strSQL &= "   qryCustomers.StateCode, qryCustomers.State, qryCustomers.CustomerGroup, tblFinalProductInventory.WorkOrderId, "
        strSQL &= "   tblFinalProductInventory.LineId, tblFinalProductInventory.CustomerId "
        strSQL &= " FROM tblFinalProductInventory LEFT OUTER JOIN "
        strSQL &= "   qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId "
        strSQL &= " WHERE tblFinalProductInventory.WorkOrderId = " & WorkOrderId.ToString
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns the boxes of one work order line for a given programming and BOM line, combining the
    ''' MRP inventory view with the MRP reserving view.
    ''' </summary>
    Public Function GetProductionWorkOrderLineInventoryBoxes(ByVal workOrderLineId As Integer, ByVal programmingId As Integer, ByVal bomLineId As Integer) As DataTable

        Dim strSQL As String

        ' Both halves of the UNION ALL cast every column to the same type and length, so the rows
        ' line up into one result. Char columns come back space-padded to their length, and UNION
        ' ALL keeps a box that appears in both views twice.
        strSQL = "  SELECT CONVERT(Int, BoxId) AS BoxId,  CONVERT(VarChar, Store) AS Store, CONVERT( Char(1000), StoreAddress) AS StoreAddress,  " &
                   "CONVERT(Char(30), StoreCity) AS StoreCity, CONVERT( Char(10), StoreZipCode) AS StoreZipCode, CONVERT(Char(30), StorePhone) AS StorePhone,  " &
                   "CONVERT(Char(30), StoreFax) AS StoreFax, CONVERT(VarChar,StoreCountry)  As StoreCountry, CONVERT(Varchar,StoreCountryCode)AS StoreCountryCode,  " &
                   "CONVERT(VarChar, StoreStateCode) AS StoreStateCode, CONVERT(VarChar, StoreState) AS StoreState, CONVERT(Char(50), CustomerGroup) AS CustomerGroup ,  " &
                                    "CONVERT (Int, WorkOrderLineId) AS WorkOrderLineId,  CONVERT(Int, LineId) AS LineId, CONVERT(Int,CustomerId) AS CustomerId,  " &
                                    "CONVERT( Int, ProductionWorkOrderId) AS ProductionWorkOrderId, CONVERT(Int, WOEmployeeId) AS WOEmployeeId,  CONVERT(VarChar, WOEmployee) " &
                                    "AS WOEmployee, CONVERT(VarChar, ProductionGroup) AS ProductionGroup, OrderSubLineId  " &
                                    "FROM qryFinalProductInventoryBoxesMRP  " &
                                    "WHERE(WorkOrderLineId = " & workOrderLineId.ToString() & ") AND (ProgrammingId = " & programmingId.ToString & ") AND (BomLineId = " & bomLineId.ToString & ")   " &
                                    "UNION  ALL " &
                                    " SELECT CONVERT(Int, BoxId) AS BoxId,  CONVERT(VarChar, Store) AS Store, CONVERT( Char(1000), StoreAddress) AS StoreAddress,  " &
                                    "CONVERT(Char(30), StoreCity) AS StoreCity, CONVERT( Char(10), StoreZipCode) AS StoreZipCode, CONVERT(Char(30), StorePhone) AS StorePhone,  " &
                                    "CONVERT(Char(30), StoreFax) AS StoreFax, CONVERT(VarChar,StoreCountry)  As StoreCountry, CONVERT(Varchar,StoreCountryCode)AS StoreCountryCode,  " &
                                    "CONVERT(VarChar, StoreStateCode) AS StoreStateCode, CONVERT(VarChar, StoreState) AS StoreState, CONVERT(Char(50), CustomerGroup) AS CustomerGroup ,  " &
                                    "CONVERT (Int, WorkOrderLineId) AS WorkOrderLineId,  CONVERT(Int, LineId) AS LineId, CONVERT(Int,CustomerId) AS CustomerId,  " &
                                    "CONVERT( Int, ProductionWorkOrderId) AS ProductionWorkOrderId, CONVERT(Int, WOEmployeeId) AS WOEmployeeId,  CONVERT(VarChar, WOEmployee) " &
                                    "AS WOEmployee, CONVERT(VarChar, ProductionGroup) AS ProductionGroup, OrderSubLineId  " &
                                    "FROM  qryFinalProductInventoryBoxesReservingMRP   " &
                                    "WHERE(WorkOrderLineId = " & workOrderLineId.ToString() & ") AND (ProgrammingId = " & programmingId.ToString & ") AND (BomLineId = " & bomLineId.ToString & ")"


        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Same two-part box list as the MRP overload, but read from the non-MRP inventory and
    ''' reserving views and filtered only by work order line.
    ''' </summary>
    Public Function GetProductionWorkOrderLineInventoryBoxes(ByVal ProductionWorkOrderLineId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT CONVERT(Int, BoxId) AS BoxId,  CONVERT(VarChar, Store) AS Store, CONVERT( Char(1000), StoreAddress) AS StoreAddress,  " &
                   "CONVERT(Char(30), StoreCity) AS StoreCity, CONVERT( Char(10), StoreZipCode) AS StoreZipCode, CONVERT(Char(30), StorePhone) AS StorePhone,  " &
                   "CONVERT(Char(30), StoreFax) AS StoreFax, CONVERT(VarChar,StoreCountry)  As StoreCountry, CONVERT(Varchar,StoreCountryCode)AS StoreCountryCode,  " &
                   "CONVERT(VarChar, StoreStateCode) AS StoreStateCode, CONVERT(VarChar, StoreState) AS StoreState, CONVERT(Char(50), CustomerGroup) AS CustomerGroup ,  " &
                                    "CONVERT (Int, WorkOrderLineId) AS WorkOrderLineId,  CONVERT(Int, LineId) AS LineId, CONVERT(Int,CustomerId) AS CustomerId,  " &
                                    "CONVERT( Int, ProductionWorkOrderId) AS ProductionWorkOrderId, CONVERT(Int, WOEmployeeId) AS WOEmployeeId,  CONVERT(VarChar, WOEmployee) " &
                                    "AS WOEmployee, CONVERT(VarChar, ProductionGroup) AS ProductionGroup, OrderSubLineId  " &
                                    "FROM qryFinalProductInventoryBoxes  " &
                                    "WHERE(WorkOrderLineId = " & ProductionWorkOrderLineId.ToString() & ")   " &
                                    "UNION  ALL " &
                                    " SELECT CONVERT(Int, BoxId) AS BoxId,  CONVERT(VarChar, Store) AS Store, CONVERT( Char(1000), StoreAddress) AS StoreAddress,  " &
                                    "CONVERT(Char(30), StoreCity) AS StoreCity, CONVERT( Char(10), StoreZipCode) AS StoreZipCode, CONVERT(Char(30), StorePhone) AS StorePhone,  " &
                                    "CONVERT(Char(30), StoreFax) AS StoreFax, CONVERT(VarChar,StoreCountry)  As StoreCountry, CONVERT(Varchar,StoreCountryCode)AS StoreCountryCode,  " &
                                    "CONVERT(VarChar, StoreStateCode) AS StoreStateCode, CONVERT(VarChar, StoreState) AS StoreState, CONVERT(Char(50), CustomerGroup) AS CustomerGroup ,  " &
                                    "CONVERT (Int, WorkOrderLineId) AS WorkOrderLineId,  CONVERT(Int, LineId) AS LineId, CONVERT(Int,CustomerId) AS CustomerId,  " &
                                    "CONVERT( Int, ProductionWorkOrderId) AS ProductionWorkOrderId, CONVERT(Int, WOEmployeeId) AS WOEmployeeId,  CONVERT(VarChar, WOEmployee) " &
                                    "AS WOEmployee, CONVERT(VarChar, ProductionGroup) AS ProductionGroup, OrderSubLineId  " &
                                    "FROM  qryFinalProductInventoryBoxesReserving   " &
                                    "WHERE(WorkOrderLineId = " & ProductionWorkOrderLineId.ToString() & ")"


        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Looks up boxes by a list of box ids with their customer data and the work order line's
    ''' employee or production group.
    ''' </summary>
    Public Function GetBoxesByBoxIds(ByVal BoxIds As String) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT tblFinalProductInventory.BoxId, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, "
        strSQL &= " qryCustomers.ZipCode, qryCustomers.Phone, qryCustomers.Fax, qryCustomers.Country, qryCustomers.CountryCode, "
        strSQL &= " qryCustomers.StateCode, qryCustomers.State, qryCustomers.CustomerGroup, tblFinalProductInventory.WorkOrderId, "
        ' WOEmployee holds the line's employee only when the line has no production group;
        ' otherwise it is NULL and ProductionGroup carries the value.
        strSQL &= " tblFinalProductInventory.LineId, tblFinalProductInventory.CustomerId, CASE WHEN dbo.qryProductionWorkOrderLines.ProductionGroupId IS NULL THEN qryProductionWorkOrderLines.Employee END AS WOEmployee, "
        strSQL &= " qryProductionWorkOrderLines.ProductionGroup, tblFinalProductInventory.OrderSubLIneId "
        strSQL &= " FROM tblFinalProductInventory LEFT OUTER JOIN "
        strSQL &= " qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId "
        ' The INNER JOIN matches the box's WorkOrderId against ProductionWorkOrderLineId and drops
        ' boxes with no matching line.
        strSQL &= " INNER JOIN qryProductionWorkOrderLines on tblFinalProductInventory.WorkOrderId = qryProductionWorkOrderLines.ProductionWorkOrderLineId "
        strSQL &= " WHERE tblFinalProductInventory.BoxId IN (" & FormatIdList(BoxIds) & ")"
        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Runs the GetProductionWorkOrderLineInventoryBoxesByBoxIdsMRP stored procedure and returns
    ''' what it fills into a new DataTable; the Using blocks close and dispose the connection and
    ''' command even when the call throws.
    ''' </summary>
    Public Function GetProductionWorkOrderLineInventoryBoxesByBoxIdsMRP(ByVal BoxIds As String) As DataTable

        Dim da = New SqlDataAdapter()
        Dim dt = New DataTable()
        Using con = New SqlClient.SqlConnection(globalConnStr)

            Using cmd = New SqlClient.SqlCommand("GetProductionWorkOrderLineInventoryBoxesByBoxIdsMRP", con)

                cmd.CommandType = CommandType.StoredProcedure
                ' Allows the procedure up to 180 seconds before the command times out.
                cmd.CommandTimeout = 180

                ' The whole id list string goes to the procedure as the single @boxId parameter.
                cmd.Parameters.AddWithValue("@boxId", BoxIds)

                con.Open()
                da.SelectCommand = cmd
                da.Fill(dt)
            End Using
        End Using

        Return dt

    End Function
    ''' <summary>
    ''' Returns boxes for a list of box ids from both the reserving table and final inventory, as
    ''' one result.
    ''' </summary>
    Public Function GetProductionWorkOrderLineInventoryBoxesByBoxIds(ByVal BoxIds As String) As DataTable

        Dim strSQL As String

        ' The reserving half has no customer data, so it fills those columns and InventoryTypeId
        ' with NULL and looks up LineId from the work order line. The column names come from this
        ' first SELECT, so the inventory half's WorkOrderId values appear under WorkOrderLineId.
        ' In both halves WOEmployee falls back to the production group when the work order has no
        ' employee.
        strSQL = " SELECT tblFinalProductInventoryBoxesReserving.BoxId, NULL AS Customer, NULL AS " &
                     " Address, NULL AS City,  NULL AS ZipCode, NULL AS Phone, NULL AS Fax, NULL AS Country, NULL AS CountryCode, " &
                     " NULL AS StateCode, NULL AS State, NULL AS CustomerGroup, tblFinalProductInventoryBoxesReserving.WorkOrderLineId , " &
                     " (SELECT OrderLineId FROM tblProductionWorkOrderLines WHERE ProductionWorkOrderLineId = " &
                     " tblFinalProductInventoryBoxesReserving.WorkOrderLineId) AS LineId, " &
                     " NULL AS CustomerId, ISNULL(tblProductionWorkOrders.Employee,tblProductionWorkOrders.ProductionGroup) AS WOEmployee, OrderSubLineId , NULL AS InventoryTypeId " &
                     " FROM tblFinalProductInventoryBoxesReserving  INNER JOIN tblProductionWorkOrderLines" &
                     " ON tblFinalProductInventoryBoxesReserving.WorkOrderLineId = tblProductionWorkOrderLines.ProductionWorkOrderLineId" &
                     " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId " &
                     " WHERE tblFinalProductInventoryBoxesReserving.BoxId IN (" & FormatIdList(BoxIds) & ")" &
                     " UNION ALL " &
                     " SELECT tblFinalProductInventory.BoxId, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, " &
                     " qryCustomers.ZipCode, qryCustomers.Phone, qryCustomers.Fax, qryCustomers.Country, qryCustomers.CountryCode, " &
                     " qryCustomers.StateCode, qryCustomers.State, qryCustomers.CustomerGroup, tblFinalProductInventory.WorkOrderId, " &
                     " tblFinalProductInventory.LineId, tblFinalProductInventory.CustomerId, ISNULL(tblProductionWorkOrders.Employee,tblProductionWorkOrders.ProductionGroup) AS WOEmployee, OrderSubLineId , InventoryTypeId " &
                     " FROM tblFinalProductInventory LEFT OUTER JOIN " &
                     " qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId" &
                     " INNER JOIN tblProductionWorkOrderLines ON " &
                     " tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId " &
                     " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId " &
                     " WHERE tblFinalProductInventory.BoxId IN (" & FormatIdList(BoxIds) & ")"


        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Text search version of the production order page: it matches the search text anywhere in the
    ''' invoice id, customer, PO number or carrier of released, locally produced orders, then pages
    ''' the matches like the other GetOrders overloads.
    ''' </summary>
    Public Function GetOrders(ByVal SearchText As String,
                        ByVal ItemsPerPage As Integer,
                        ByVal PageNumber As Integer,
                        ByVal SortBy As String,
                        ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        strSQL &= " OrderId int, InvoiceId int, Customer varchar(50), PONumber varchar(50), "
        strSQL &= " DueDate smalldatetime , Carrier varchar(50), CutoffTime char(5), TotalBoxes int,"
        strSQL &= " BoxesAssigned int, TotalItems int NULL, Comments varchar(1536)) "

        strSQL &= " INSERT INTO #tempTblProductionOrders"
        strSQL &= " SELECT OrderId , InvoiceId, Customer, PONumber, "
        strSQL &= " DueDate, Carrier, CutoffTime, TotalBoxes ,"
        strSQL &= " BoxesAssigned , NULL AS TotalItems, Comments FROM qryProductionOrders "

        ' The four LIKE tests are grouped in parentheses so that any one of them matching is
        ' enough, while the release and box conditions must still hold.
        strSQL &= " WHERE LocalProduction = 1 AND Released = 1 AND ("

        ' The text is trimmed and its quotes doubled, and InvoiceId is converted to text so a
        ' partial number matches: "123" finds invoice 41234. Any % or _ typed in the search act as
        ' LIKE wildcards.
        strSQL &= " Convert(varchar(20), InvoiceId) LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Customer LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " PONumber LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Carrier LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' ) AND "

        strSQL &= " (TotalBoxes > 0 OR BoxesAssigned > 0) "

        strSQL &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        strSQL &= " UPDATE #tempTblProductionOrders SET "
        strSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "

        strSQL &= " WHERE IndexId = " & CStr((PageNumber - 1) * ItemsPerPage + 1)
        strSQL &= " SELECT * FROM #tempTblProductionOrders "
        strSQL &= " WHERE IndexId >= " & CStr((PageNumber - 1) * ItemsPerPage + 1) & _
                " AND IndexId <= " & CStr((PageNumber - 1) * ItemsPerPage + ItemsPerPage)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Same text search and paging as GetOrders(SearchText), over qryOrders and including
    ''' IsMultiStoreOrder.
    ''' </summary>
    Public Function GetOrdersAllocation(ByVal SearchText As String,
                       ByVal ItemsPerPage As Integer,
                       ByVal PageNumber As Integer,
                       ByVal SortBy As String,
                       ByVal SortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        strSQL &= " OrderId int, IsMultiStoreOrder int,  InvoiceId int, Customer varchar(50), PONumber varchar(50), "
        strSQL &= " DueDate smalldatetime , Carrier varchar(50), CutoffTime char(5), TotalBoxes int,"
        strSQL &= " BoxesAssigned int, TotalItems int NULL, Comments varchar(1536)) "

        strSQL &= " INSERT INTO #tempTblProductionOrders"
        strSQL &= " SELECT OrderId , IsMultiStoreOrder, InvoiceId, Customer, PONumber, "
        strSQL &= " DueDate, Carrier, CutoffTime, TotalBoxes ,"
        strSQL &= " BoxesAssigned , NULL AS TotalItems, Comments FROM qryOrders "

        strSQL &= " WHERE LocalProduction = 1 AND Released = 1 AND ("

        strSQL &= " Convert(varchar(20), InvoiceId) LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Customer LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " PONumber LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Carrier LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' ) AND "

        strSQL &= " (TotalBoxes > 0 OR BoxesAssigned > 0) "

        strSQL &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        strSQL &= " UPDATE #tempTblProductionOrders SET "
        strSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "

        strSQL &= " WHERE IndexId = " & CStr((PageNumber - 1) * ItemsPerPage + 1)
        strSQL &= " SELECT * FROM #tempTblProductionOrders "
        strSQL &= " WHERE IndexId >= " & CStr((PageNumber - 1) * ItemsPerPage + 1) & _
                " AND IndexId <= " & CStr((PageNumber - 1) * ItemsPerPage + ItemsPerPage)

        Return GetDataTable(strSQL)

    End Function


    Public Function GetOrdersTotals(ByVal SearchText As String) As DataTable
        Dim i As Integer
        Dim strSQL As String

        ' strSQL starts as Nothing, which & treats as an empty string. InvoiceId, Customer, PONumber
        ' and Carrier are searched as in GetOrders(SearchText), so these totals cover the same
        ' orders. SUM over no matching rows still returns one row, holding NULLs.
        strSQL &= " SELECT SUM(TotalBoxes) AS TotalBoxes ,"
        ' One row comes back, holding the box totals of every matching order rather than of one
        ' page.
        strSQL &= " SUM(BoxesAssigned) AS BoxesAssigned FROM qryProductionOrders "

        strSQL &= " WHERE LocalProduction = 1 AND Released = 1 AND ("

        strSQL &= " Convert(varchar(20), InvoiceId) LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Customer LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " PONumber LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Carrier LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' ) AND "

        strSQL &= " (TotalBoxes > 0 OR BoxesAssigned > 0) "

        Return GetDataTable(strSQL)


    End Function
    ''' <summary>
    ''' Returns the summed TotalBoxes and BoxesAssigned of the orders that match the search text in
    ''' qryOrders.
    ''' </summary>
    Public Function GetOrdersAllocationTotals(ByVal SearchText As String) As DataTable
        Dim i As Integer
        Dim strSQL As String

        ' Same search as GetOrdersTotals but over qryOrders, so these totals cover the orders
        ' listed by GetOrdersAllocation(SearchText).
        strSQL &= " SELECT SUM(TotalBoxes) AS TotalBoxes ,"
        strSQL &= " SUM(BoxesAssigned) AS BoxesAssigned FROM qryOrders "

        strSQL &= " WHERE LocalProduction = 1 AND Released = 1 AND ("

        strSQL &= " Convert(varchar(20), InvoiceId) LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Customer LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " PONumber LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' OR"
        strSQL &= " Carrier LIKE '%" & SearchText.Trim().Replace("'", "''") & "%' ) AND "

        strSQL &= " (TotalBoxes > 0 OR BoxesAssigned > 0) "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Returns subtasks with the name of their main task; a TaskId of zero or less returns the
    ''' subtasks of every task. The INNER JOIN leaves out subtasks whose main task row does not
    ''' exist.
    ''' </summary>
    Public Function GetProductionSubTask(ByVal TaskId As Integer) As DataTable

        Dim strSQL As String

        strSQL &= " SELECT tblProductionSubTasks.*, tblProductionMainTasks.Name AS Task FROM tblProductionSubTasks INNER JOIN tblProductionMainTasks ON tblProductionMainTasks.ProductionMainTaskId = tblProductionSubTasks.ProductionTaskId "
        If TaskId > 0 Then

            strSQL &= " WHERE tblProductionSubTasks.ProductionTaskId = " & TaskId.ToString

        End If

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Inserts each name in turn through InsertProductionSubTask. A duplicate name throws and ends
    ''' the loop, and the names inserted before it stay saved because no transaction spans the
    ''' calls.
    ''' </summary>
    Public Function InsertProductionSubTasks(ByVal taskId As Integer, ByVal subtask As List(Of String))

        For Each Name As String In subtask

            InsertProductionSubTask(taskId, Name)

        Next

    End Function

    ''' <summary>
    ''' Adds one subtask to a main task after checking that the task has no subtask with that name
    ''' yet; a duplicate throws an Exception whose message names the subtask.
    ''' </summary>
    Public Function InsertProductionSubTask(ByVal TaskId As Integer, ByVal Name As String)

        Dim strSQL As String
        Dim con As New SqlConnection(globalConnStr)
        Dim cmd As New SqlCommand
        con.Open()
        Try

            cmd.Connection = con
            cmd.CommandType = CommandType.Text

            ' The name check is scoped to one task, so the same name may exist under other tasks.
            cmd.CommandText = "SELECT COUNT(*) FROM [dbo].[tblProductionSubTasks] WHERE Name = " & FormatSQLString(Name)
            cmd.CommandText &= " And ProductionTaskId = " & FormatSQLString(TaskId)

            ' The count and the insert run as two separate statements on the same open connection
            ' and command.
            If cmd.ExecuteScalar = 0 Then

                strSQL = " INSERT INTO [dbo].[tblProductionSubTasks] "
                strSQL &= "(ProductionTaskId, Name) VALUES (@TaskId, @Name); "
                cmd.CommandText = strSQL
                ' The parameters are matched by name, so the order in which they are added does
                ' not matter.
                cmd.Parameters.AddWithValue("@Name", Name)
                cmd.Parameters.AddWithValue("@TaskId", TaskId)
                cmd.ExecuteNonQuery()


            Else

                Throw New Exception(" There Is already a subtask called '" & Name.ToString.Trim & "'")

            End If

        Catch ex As Exception

            Throw ex

        Finally

            ' The connection is closed and disposed on both success and failure, including the
            ' duplicate-name exception.
            con.Close()
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Renames one subtask by id. No duplicate check is made here, and an id that matches no row
    ''' changes nothing without raising an error.
    ''' </summary>
    Public Function UpdateProductionSubTask(ByVal SubTaskId As Integer, ByVal Name As String)

        Dim strSQL As String
        Dim con As New SqlConnection(globalConnStr)
        Dim cmd As New SqlCommand

        con.Open()

        Try

            cmd.Connection = con
            cmd.CommandType = CommandType.Text
            strSQL = " UPDATE [dbo].[tblProductionSubTasks] SET"
            strSQL &= " Name = @Name "
            strSQL &= " WHERE ProductionSubTaskId = @SubtaskId "
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("@Name", Name)
            cmd.Parameters.AddWithValue("@SubtaskId", SubTaskId)
            cmd.ExecuteNonQuery()


        Catch ex As Exception

            Throw ex

        Finally

            con.Close()
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated sort list into ORDER BY text with each column name part in brackets.
    ''' Example: SortBy "o.DueDate desc, Customer" with SortMode "ASC" gives "[o].[DueDate] DESC,
    ''' [Customer] ASC".
    ''' </summary>
    Private Shared Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String

        Dim columns As New List(Of String)

        ' A Nothing SortBy is treated as an empty string.
        For Each column As String In If(SortBy, "").Split(","c)

            Dim item As String = column.Trim()
            Dim direction As String = ""

            ' A trailing " DESC" or " ASC" on an item, in any letter case, is split off and kept
            ' as that column's own direction: "o.DueDate desc" becomes direction " DESC" and name
            ' "o.DueDate".
            If item.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase) Then
                direction = " DESC"
                item = item.Substring(0, item.Length - 5).Trim()
            ElseIf item.EndsWith(" ASC", StringComparison.OrdinalIgnoreCase) Then
                direction = " ASC"
                item = item.Substring(0, item.Length - 4).Trim()
            End If

            Dim names As New List(Of String)
            ' Each dot-separated part is bracketed on its own, so "o.DueDate" becomes
            ' "[o].[DueDate]".
            For Each name As String In item.Split("."c)
                ' Existing outer brackets are stripped first so they are not doubled, and any ]
                ' left inside the name is doubled: a]b becomes [a]]b].
                names.Add("[" & name.Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]")
            Next

            columns.Add(String.Join(".", names) & direction)

        Next

        ' SortMode may be Nothing, empty, ASC or DESC in any letter case. Any other value throws
        ' ArgumentException before any SQL is built or run.
        Dim mode As String = If(SortMode, "").Trim()

        If mode <> "" AndAlso Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If

        ' The mode is appended once after the whole list, so it applies to the last column only;
        ' earlier columns use their own direction or the default ascending order.
        Return String.Join(", ", columns) & " " & mode

    End Function

End Class
