' Data access for production work orders and for orders grouped by final customer. Each query is
' built as SQL text and run through GetDataTable or GetDataTableInStoredProcedure from the base
' class. GetRotationLabel is the one method that opens its own connection. Caller-supplied ids,
' date columns and sort expressions first go through FormatIdList, ColumnName and OrderByColumns
' at the bottom of the class. The paged order lists and the totals queries share one filter set
' over qryProductionOrders, so a screen showing both gets matching rows and sums when it passes
' the same arguments.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Decimal
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Math
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


    ''' <summary>
    ''' Reads RotationShippinLabelId from [Settings.Shipment] with ExecuteScalar, which returns the
    ''' first column of the first row. An empty table makes ExecuteScalar return Nothing, which CInt
    ''' turns into 0, the same value the variable starts with. A NULL column comes back as DBNull,
    ''' which CInt cannot convert, so the cast throws and the exception is rethrown.
    ''' </summary>
    Function GetRotationLabel() As Integer
        Dim Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQL As String
        Dim rotationLabelId As Integer = 0
        SQL = " SELECT RotationShippinLabelId FROM [Settings.Shipment] "

        Try
            Connection.Open()
            Command.CommandType = CommandType.Text
            Command.Connection = Connection
            Command.CommandText = SQL
            rotationLabelId = CInt(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            ' The Finally block closes and disposes the connection and disposes the command on
            ' success and on failure alike, so no connection is left open when the query or the
            ' cast throws.
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return rotationLabelId

    End Function

    ''' <summary>
    ''' Returns the work order and order-line details for one packed box of one store order, for
    ''' labels or reprints of multi-store shipments. The customer columns come from
    ''' tblFinalProductInventory.CustomerId rather than from the order, so each store's box shows
    ''' its own address.
    ''' </summary>
    Function GetProductionWorkOrderLineForMultiStore(ByVal BoxId As Integer, StoreOrderId As Integer, ByVal CustomerId As Integer) As DataTable
        Dim SQL As String = "SELECT tblFinalProductInventory.BoxId, tblProductionWorkOrderLines.ProductionWorkOrderId, tblProductionWorkOrderLines.ProductionWorkOrderLineId, qryCustomers.CompanyId, tblProductionWorkOrders.EmployeeId,   " &
        " ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) AS Employee, tblProductionWorkOrders.DateAssigned, tblProductionWorkOrders.PaymentTypeId,   " &
        " tblProductionWorkOrders.MainTaskId, tblProductionWorkOrders.AdditionalTasks, tblProductionWorkOrders.ProductionGroupId,   " &
        " tblProductionWorkOrders.DateFinished, tblProductionWorkOrders.BoxesToProduce as Boxes, qryStoreOrders.OrderId, qryStoreOrders.StoreOrderId, qryStoreOrders.InvoiceId, "

        SQL += " tblFinalProductInventory.CustomerId, qryStoreOrders.PONumber, qryStoreOrders.DueDate, tblOrders.CarrierId, "

        ' The ISNULL defaults give label fields a '-' and address fields an empty string, so
        ' callers that print them never see DBNull in these columns.
        SQL += " ISNULL(tblOrderLines.UPCBox, '-') AS UPCBox, ISNULL(tblOrderLines.PullDateBox, '-') AS PullDateBox, ISNULL(tblOrderLines.RetailPriceBox, '-') AS RetailPriceBox, " &
               " qryCustomers.Name AS Customer, ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, ISNULL(qryCustomers.State, '') AS State,   " &
               " ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCarriers.ShortName AS Carrier, tblOrderLines.ProductId, tblOrderLines.RecipeId,   " &
               " tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Slot, ISNULL(tblOrderLines.UPCName, '-') AS UPCName, ISNULL(tblOrderLines.UPC, '-')  AS UPC, " &
               " ISNULL(tblOrderLines.PullDate, '-') AS PullDate, ISNULL(tblOrderLines.RetailPrice, '-') AS RetailPrice, tblOrderLines.Boxes AS LineBoxes,   " &
               " tblOrderLines.Pack, tblOrderLines.UPCType, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblProductionWorkOrders.Comments,   " &
               " tblOrderLines.VendorCode, tblOrderLines.ExternalSequenceNumber, tblOrderLines.OriginalRecipeId, tblOrderLines.OriginalRecipeIsCombo, " &
               " (SELECT ProductTypeId FROM qryAllProducts   WHERE (Code = tblOrderLines.OriginalRecipeId)) AS OriginalProductId, tblOrderLines.Comments AS OrderLineComments, " &
               " tblOrderLines.Bunches,  tblOrderLines.VendorCode, tblOrderLines.FoodCode, tblProductionWorkOrders.TotalPaymentAmount, tblOrderLines.LineId,   " &
               " CASE dbo.tblOrderLines.IsCombo WHEN 0 THEN dbo.tblRecipes.IntegrationCode WHEN 1 THEN dbo.tblCombos.IntegrationCode END AS IntegrationCode  " &
               " FROM tblFinalProductInventory INNER JOIN tblProductionWorkOrderLines " &
               " ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId " &
               " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId " &
               " INNER JOIN tblOrderLines ON tblOrderLines.LineId = tblFinalProductInventory.LineId " &
               " LEFT JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId " &
               " INNER JOIN tblCarriers ON tblCarriers.CarrierId = tblOrders.CarrierId " &
               " INNER JOIN qryStoreOrders ON qryStoreOrders.OrderId = tblOrderLines.OrderId " &
               " INNER JOIN qryCustomers ON qryCustomers.CustomerId = tblFinalProductInventory.CustomerId " &
               " LEFT OUTER JOIN  " &
               " tblRecipes ON tblOrderLines.RecipeId = tblRecipes.RecipeId LEFT OUTER JOIN  " &
               " tblCombos ON tblOrderLines.RecipeId = tblCombos.ComboId " &
               " WHERE tblFinalProductInventory.Status >= 0"
        SQL &= " AND qryStoreOrders.StoreOrderId = " & StoreOrderId.ToString()
        SQL &= " AND tblFinalProductInventory.BoxId = " & BoxId.ToString()
        ' CustomerId -1 means no customer filter. Any other value must also match the inventory
        ' row's customer, so the box and store order alone can return rows for more than one
        ' customer.
        If CustomerId <> -1 Then
            SQL &= "  AND tblFinalProductInventory.CustomerId = " & CustomerId.ToString()
        End If

        Return GetDataTable(SQL)
    End Function


    ''' <summary>
    ''' Returns one work order line joined to its order line, order, customer and carrier. Unlike
    ''' the multi-store query, the customer and PO come from tblOrders, not from inventory. The
    ''' caller's SqlCommand is handed to GetDataTable instead of a new connection being opened here.
    ''' </summary>
    Function GetProductionWorkOrderLine(ByVal ProductionWorkOrderLineId As Integer, ByVal Command As SqlCommand) As DataTable
        Dim SQL As String = " SELECT tblProductionWorkOrders.ProductionWorkOrderId, tblProductionWorkOrderLines.ProductionWorkOrderLineId,  qryCustomers.CompanyId, tblProductionWorkOrders.EmployeeId, " &
        " ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) AS Employee, tblProductionWorkOrders.DateAssigned, tblProductionWorkOrders.PaymentTypeId, " &
        " tblProductionWorkOrders.MainTaskId, tblProductionWorkOrders.AdditionalTasks, tblProductionWorkOrders.ProductionGroupId, " &
        " tblProductionWorkOrders.DateFinished, tblProductionWorkOrders.BoxesToProduce as Boxes, tblOrders.OrderId, tblOrders.InvoiceId, " &
        " ISNULL(tblOrderLines.UPCBox, '-') AS UPCBox, ISNULL(tblOrderLines.PullDateBox, '-') AS PullDateBox, ISNULL(tblOrderLines.RetailPriceBox, '-') " &
        " AS RetailPriceBox, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate, tblOrders.CarrierId, qryCustomers.Name AS Customer, " &
        " ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, ISNULL(qryCustomers.State, '') AS State, " &
        " ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCarriers.ShortName AS Carrier, tblOrderLines.ProductId, tblOrderLines.RecipeId, " &
        " tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Slot, ISNULL(tblOrderLines.UPCName, '-') AS UPCName, ISNULL(tblOrderLines.UPC, '-') " &
        " AS UPC, ISNULL(tblOrderLines.PullDate, '-') AS PullDate, ISNULL(tblOrderLines.RetailPrice, '-') AS RetailPrice, tblOrderLines.Boxes AS LineBoxes, " &
         " tblOrderLines.Pack, tblOrderLines.UPCType, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblProductionWorkOrders.Comments, " &
        " tblOrderLines.VendorCode, tblOrderLines.ExternalSequenceNumber, tblOrderLines.OriginalRecipeId, tblOrderLines.OriginalRecipeIsCombo,"
        SQL &= " (SELECT ProductTypeId FROM qryAllProducts"
        SQL &= " WHERE (Code = tblOrderLines.OriginalRecipeId)) AS OriginalProductId, tblOrderLines.Comments AS OrderLineComments, tblOrderLines.Bunches, " &
        " tblOrderLines.VendorCode, tblOrderLines.FoodCode, tblProductionWorkOrders.TotalPaymentAmount, tblOrderLines.LineId, " &
        " CASE dbo.tblOrderLines.IsCombo WHEN 0 THEN dbo.tblRecipes.IntegrationCode WHEN 1 THEN dbo.tblCombos.IntegrationCode END AS IntegrationCode"
        ' The joins are nested. tblOrders, tblOrderLines, qryCustomers and tblCarriers are joined
        ' to each other first, and that group is then tied to the work order line by the trailing
        ' ON OrderLineId = LineId at the end of the carrier join. Moving that ON clause changes
        ' which tables it binds.
        SQL &= " FROM         tblProductionWorkOrderLines INNER JOIN"
        SQL &= "           tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN"
        SQL &= "           tblOrders INNER JOIN"
        SQL &= "           tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN"
        SQL &= "           qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId INNER JOIN"
        SQL &= "           tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId LEFT OUTER JOIN"
        SQL &= "           tblRecipes ON tblOrderLines.RecipeId = tblRecipes.RecipeId LEFT OUTER JOIN"
        SQL &= "           tblCombos ON tblOrderLines.RecipeId = tblCombos.ComboId"
        ' The id is an Integer rendered with ToString, so only digits and a possible minus sign
        ' reach the SQL text. A missing line id gives an empty table rather than an error.
        SQL &= " WHERE (tblProductionWorkOrderLines.ProductionWorkOrderLineId = " & ProductionWorkOrderLineId.ToString() & ")"

        Return GetDataTable(SQL, Command)
    End Function

    ''' <summary>
    ''' Lists the assigned work orders for one order line, one row per work order line, with how
    ''' many boxes each holds and the order line's overall box count.
    ''' </summary>
    Function GetWorkOrderAssigned(ByVal LineId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Both sort inputs are rewritten before use. OrderByColumns throws on an empty or
        ' malformed expression, so callers must always pass a sort column.
        SortBy = OrderByColumns(SortBy)
        SortMode = SortDirection(SortMode)
        Dim SQL As String = " SELECT tblProductionWorkOrderLines.ProductionWorkOrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, tblProductionWorkOrderLines.OrderLineId, tblProductionWorkOrders.CreatedBy, tblProductionWorkOrders.DateAssigned, "
        ' Boxes counts the inventory boxes joined to each work order line. BoxesAssigned is a
        ' separate subquery over every inventory row for the whole order line, so it repeats the
        ' same total on every returned row. For example, two work orders holding 3 and 5 boxes
        ' give Boxes 3 and 5 and BoxesAssigned 8 on both rows.
        SQL &= " ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) AS Employee, COUNT(tblFinalProductInventory.BoxId) AS Boxes, ISNULL ((SELECT     COUNT(BoxId) AS Expr1 FROM tblFinalProductInventory AS Inventory WHERE     (LineId = " & LineId.ToString() & ")), 0) AS BoxesAssigned, "
        ' AllowPrintBatchShippingLabel is computed per work order line by the database function
        ' GetPrintBatchSettingByWorkOrderLine.
        SQL &= " [dbo].[GetPrintBatchSettingByWorkOrderLine]( tblProductionWorkOrderLines.ProductionWorkOrderLineId ) AS AllowPrintBatchShippingLabel "
        SQL &= " FROM tblProductionWorkOrders "
        ' Because tblFinalProductInventory is inner-joined, a work order line with no inventory
        ' boxes does not appear at all, and DateAssigned IS NOT NULL drops unassigned work orders.
        SQL &= " INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId INNER JOIN tblFinalProductInventory ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId "
        SQL &= " WHERE tblProductionWorkOrderLines.OrderLineId = " & LineId.ToString() & " AND  tblProductionWorkOrders.DateAssigned IS NOT NULL "
        ' Employee and ProductionGroup are both grouped because the selected Employee column is
        ' ISNULL over the two. Every non-aggregated column must appear here for the GROUP BY to be
        ' valid.
        SQL &= " GROUP BY tblProductionWorkOrderLines.ProductionWorkOrderId, tblProductionWorkOrderLines.OrderLineId, tblProductionWorkOrders.CreatedBy, tblProductionWorkOrders.DateAssigned, tblProductionWorkOrders.Employee,tblProductionWorkOrders.ProductionGroup, tblProductionWorkOrderLines.ProductionWorkOrderLineId"
        SQL &= " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns one page of production orders from qryProductionOrders as a single batch. The batch
    ''' fills a temp table in sorted order, stamps the total row count on the page's first row, then
    ''' selects that page. This overload adds a salesperson filter and applies poNumber on top of
    ''' all the other filters.
    ''' </summary>
    Function GetOrdersByFinalCustomer(CompanyId As Integer, CustomerIds As String, FinalCustomerIds As String, ByVal SalesPersonId As Integer, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal CustomerGroupId As Integer, ByVal OnlyPendingBoxes As Boolean, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal poNumber As String = "") As DataTable
        ' FormatIdList parses every comma-separated id as an Integer, so a non-numeric entry
        ' throws FormatException before any SQL runs. The -1 sentinel survives unchanged and is
        ' tested below.
        CustomerIds = FormatIdList(CustomerIds)
        FinalCustomerIds = FormatIdList(FinalCustomerIds)
        DateColumn = ColumnName(DateColumn)
        SortBy = OrderByColumns(SortBy)
        SortMode = SortDirection(SortMode)

        ' IndexId is an identity column. SQL Server assigns identity values in the ORDER BY order
        ' of an INSERT ... SELECT, so IndexId is the row's 1-based position in the chosen sort and
        ' drives the paging below.
        Dim SQL As String = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        SQL &= " OrderId int, InvoiceId int, Customer varchar(50), FinalCustomer varchar(50), PONumber varchar(50), " &
                " DueDate smalldatetime , FulfillmentDate smalldatetime, Carrier varchar(50), CutoffTime char(5), " &
                " TotalBoxes int, BoxesPlanned int, BoxesInProcess int, BoxesProduced int, BoxesAssigned int, BoxesPending int, " &
                " TotalUnits int, UnitsPlanned int , UnitsInProcess int , UnitsProduced int, UnitsAssigned int ,UnitsPending int," &
                " TotalFullBoxes DECIMAL(28,4), FullBoxesPlanned DECIMAL(28,4), FullBoxesInProcess DECIMAL(28,4), FullBoxesProduced DECIMAL(28,4), FullBoxesAssigned DECIMAL(28,4), FullBoxesPending DECIMAL(28,4) ,"
        SQL &= " TotalItems int NULL, FullBoxes DECIMAL(28,4), Comments varchar(1536)) "
        SQL &= " INSERT INTO #tempTblProductionOrders"
        SQL &= " SELECT OrderId , InvoiceId, Customer, FinalCustomer, PONumber, " &
               " DueDate, FulfillmentDate, Carrier, CutoffTime, " &
               " TotalBoxes, BoxesPlanned, BoxesInProcess, BoxesProduced, BoxesAssigned, (TotalBoxes - BoxesProduced) AS BoxesPending," &
               " TotalUnits, UnitsPlanned, UnitsInProcess, UnitsProduced, UnitsAssigned, (TotalUnits - UnitsProduced) AS UnitsPending," &
               " TotalFullBoxes, FullBoxesPlanned, FullBoxesInProcess, FullBoxesProduced, FullBoxesAssigned, (TotalFullBoxes - FullBoxesProduced) AS FullBoxesPending," &
               " NULL AS TotalItems, FullBoxes, Comments FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString() &
               " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "
        SQL += IIf(OnlyPendingBoxes, " AND (TotalBoxes - BoxesProduced) > 0", "")

        If Not String.IsNullOrEmpty(poNumber) Then
            SQL &= " AND PONumber = '" & Replace(poNumber, "'", "''") & "' "
        End If
        If CustomerGroupId <> "-1" Then
            SQL &= " AND GroupId = " & CustomerGroupId.ToString
        End If
        ' Both branches add the same date filter, and only the CustomerId IN clause differs.
        ' DueDateFrom is always applied, so an empty value becomes a comparison against an empty
        ' string, while an empty DueDateTo leaves the range open at the top.
        If CustomerIds <> "-1" Then
            SQL &= " AND CustomerId IN (" & CustomerIds & ")"
            SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
            If DueDateTo <> "" Then
                SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
            End If
        Else
            SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
            If DueDateTo <> "" Then
                SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
            End If
        End If
        If FinalCustomerIds <> "-1" Then
            SQL &= " AND FinalCustomerId IN (" & FinalCustomerIds & ")"
        End If

        ' A salesperson sees an order when they are its SalesPersonId, or when its customer or its
        ' final customer is linked to them in tblCustomersAndUsers.
        If SalesPersonId <> -1 Then
            SQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            SQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ") OR FinalCustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If

        ' Every result is limited to released orders with LocalProduction = 1. The ORDER BY must
        ' come after all WHERE conditions because it ends the INSERT ... SELECT.
        SQL &= " AND LocalProduction = 1 AND Released = 1"
        SQL &= " ORDER BY " & SortBy & " " & SortMode

        ' Only the first row of the requested page gets TotalItems, the highest IndexId, which
        ' equals the number of matching rows. Every other row keeps NULL, so callers read the
        ' count from row 0. With no matches, MAX returns NULL and no row is updated.
        SQL &= " UPDATE #tempTblProductionOrders SET "
        SQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "
        SQL &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1).ToString()

        ' The page bounds are computed in VB. For PageNumber 3 and ItemsPerPage 20, the first row
        ' is (3-1)*20+1 = 41 and the last is (3-1)*20+20 = 60. The UPDATE above targets IndexId
        ' 41, the same first row.
        SQL &= " SELECT * FROM #tempTblProductionOrders "
        SQL &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1).ToString & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage).ToString

        Return GetDataTable(SQL, 180) 'ThreeMinutes)
    End Function

    ''' <summary>
    ''' Same paged batch as the overload above, but without a salesperson filter. A non-empty
    ''' poNumber replaces the group, customer, date and final-customer filters instead of adding to
    ''' them, so a PO search finds the order whatever its dates are.
    ''' </summary>
    Function GetOrdersByFinalCustomer(CompanyId As Integer, CustomerIds As String, FinalCustomerIds As String, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal CustomerGroupId As Integer, ByVal OnlyPendingBoxes As Boolean, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal poNumber As String = "") As DataTable
        CustomerIds = FormatIdList(CustomerIds)
        FinalCustomerIds = FormatIdList(FinalCustomerIds)
        DateColumn = ColumnName(DateColumn)
        SortBy = OrderByColumns(SortBy)
        SortMode = SortDirection(SortMode)

        Dim SQL As String = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        SQL &= " OrderId int, InvoiceId int, Customer varchar(50), FinalCustomer varchar(50), PONumber varchar(50), " &
                " DueDate smalldatetime , FulfillmentDate smalldatetime, Carrier varchar(50), CutoffTime char(5), " &
                " TotalBoxes int, BoxesPlanned int, BoxesInProcess int, BoxesProduced int, BoxesAssigned int, BoxesPending int, " &
                " TotalUnits int, UnitsPlanned int , UnitsInProcess int , UnitsProduced int, UnitsAssigned int ,UnitsPending int," &
                " TotalFullBoxes DECIMAL(28,4), FullBoxesPlanned DECIMAL(28,4), FullBoxesInProcess DECIMAL(28,4), FullBoxesProduced DECIMAL(28,4), FullBoxesAssigned DECIMAL(28,4), FullBoxesPending DECIMAL(28,4) ,"
        SQL &= " TotalItems int NULL, FullBoxes DECIMAL(28,4), Comments varchar(1536)) "
        SQL &= " INSERT INTO #tempTblProductionOrders"
        SQL &= " SELECT OrderId , InvoiceId, Customer, FinalCustomer, PONumber, " &
               " DueDate, FulfillmentDate, Carrier, CutoffTime, " &
               " TotalBoxes, BoxesPlanned, BoxesInProcess, BoxesProduced, BoxesAssigned, (TotalBoxes - BoxesProduced) AS BoxesPending," &
               " TotalUnits, UnitsPlanned, UnitsInProcess, UnitsProduced, UnitsAssigned, (TotalUnits - UnitsProduced) AS UnitsPending," &
               " TotalFullBoxes, FullBoxesPlanned, FullBoxesInProcess, FullBoxesProduced, FullBoxesAssigned, (TotalFullBoxes - FullBoxesProduced) AS FullBoxesPending," &
               " NULL AS TotalItems, FullBoxes, Comments FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString() &
               " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "
        SQL += IIf(OnlyPendingBoxes, " AND (TotalBoxes - BoxesProduced) > 0", "")

        ' The PO number is embedded as a quoted literal with single quotes doubled, and it must
        ' match exactly.
        If Not String.IsNullOrEmpty(poNumber) Then
            SQL &= " AND PONumber = '" & Replace(poNumber, "'", "''") & "' "
        Else
            If CustomerGroupId <> "-1" Then
                SQL &= " AND GroupId = " & CustomerGroupId.ToString
            End If
            If CustomerIds <> "-1" Then
                SQL &= " AND CustomerId IN (" & CustomerIds & ")"
                SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
                If DueDateTo <> "" Then
                    SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
                End If
            Else
                SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
                If DueDateTo <> "" Then
                    SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
                End If
            End If
            If FinalCustomerIds <> "-1" Then
                SQL &= " AND FinalCustomerId IN (" & FinalCustomerIds & ")"
            End If
        End If
        ' The existence filter, the pending filter and these release and local-production
        ' conditions apply in both branches, so a PO search still never returns unreleased or
        ' non-local orders.
        SQL &= " AND LocalProduction = 1 AND Released = 1"
        SQL &= " ORDER BY " & SortBy & " " & SortMode

        ' TotalItems goes on the page's first row only, computed exactly as in the other overload.
        SQL &= " UPDATE #tempTblProductionOrders SET "
        SQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "
        SQL &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1).ToString()

        SQL &= " SELECT * FROM #tempTblProductionOrders "
        SQL &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1).ToString & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage).ToString

        Return GetDataTable(SQL, 180) 'ThreeMinutes)
    End Function

    ''' <summary>
    ''' Sums boxes (total, pending, produced, assigned) with the same filters as the salesperson
    ''' overload of GetOrdersByFinalCustomer, so its figures cover every matching order, not just
    ''' one page. With no matching rows, every SUM returns NULL.
    ''' </summary>
    Function GetOrdersByFinalCustomerTotals(ByVal CompanyId As Integer, CustomerIds As String, FinalCustomerId As String, ByVal SalesPersonId As Integer, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal CustomerGroupId As Integer, ByVal onlyPendingBoxes As Boolean) As DataTable
        CustomerIds = FormatIdList(CustomerIds)
        FinalCustomerId = FormatIdList(FinalCustomerId)
        DateColumn = ColumnName(DateColumn)
        ' SQL starts as Nothing. VB's &= treats Nothing as an empty string, so the first append
        ' produces the plain SELECT text.
        Dim SQL As String
        SQL &= " SELECT SUM(TotalBoxes) AS TotalBoxes ,  SUM((TotalBoxes - BoxesProduced)) AS BoxesPending, "
        SQL &= " SUM(BoxesProduced) AS BoxesProduced, SUM(BoxesAssigned) AS BoxesAssigned FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString
        SQL &= " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "
        ' Here the pending filter is written against BoxesPending from qryProductionOrders, while
        ' the list query computes TotalBoxes - BoxesProduced itself.
        SQL += IIf(onlyPendingBoxes, " AND BoxesPending > 0 ", "")
        If CustomerGroupId <> -1 Then
            SQL &= " AND GroupId = " & CustomerGroupId.ToString
        End If
        ' As in the list queries, DueDateFrom is always applied and DueDateTo only when non-empty,
        ' whichever customer branch runs.
        If CustomerIds <> "-1" Then
            SQL &= " AND CustomerId IN ( " & CustomerIds & " )"
            SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
            If DueDateTo <> "" Then
                SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
            End If
        Else
            SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
            If DueDateTo <> "" Then
                SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
            End If
        End If
        If FinalCustomerId <> "-1" Then
            SQL &= " AND FinalCustomerId IN (" & FinalCustomerId & ")"
        End If
        ' The salesperson test matches the list query exactly: a direct SalesPersonId match, or a
        ' customer or final customer linked to the user in tblCustomersAndUsers.
        If SalesPersonId <> -1 Then
            SQL &= " AND (SalesPersonId = " & SalesPersonId.ToString
            SQL &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ") OR FinalCustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If

        SQL &= " AND LocalProduction = 1 AND Released = 1"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Totals counterpart of the non-salesperson list overload. It sums boxes, units and full boxes
    ''' for planned, in-process, produced, assigned and pending, and a non-empty poNumber replaces
    ''' the other filters the same way.
    ''' </summary>
    Function GetOrdersByFinalCustomerTotals(ByVal CompanyId As Integer, CustomerIds As String, FinalCustomerId As String, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal CustomerGroupId As Integer, ByVal onlyPendingBoxes As Boolean, Optional ByVal poNumber As String = "") As DataTable
        CustomerIds = FormatIdList(CustomerIds)
        FinalCustomerId = FormatIdList(FinalCustomerId)
        DateColumn = ColumnName(DateColumn)
        Dim SQL As String
        SQL &= " SELECT SUM(TotalBoxes) AS TotalBoxes, SUM(BoxesPlanned) AS BoxesPlanned, SUM(BoxesInProcess) AS BoxesInProcess, SUM(BoxesProduced) AS BoxesProduced, SUM(BoxesAssigned) AS BoxesAssigned, SUM((TotalBoxes - BoxesProduced)) AS BoxesPending,"
        SQL &= " SUM(TotalUnits) AS TotalUnits, SUM(UnitsPlanned) AS UnitsPlanned, SUM(UnitsInProcess) AS UnitsInProcess, SUM(UnitsProduced) AS UnitsProduced, SUM(UnitsAssigned) AS UnitsAssigned, SUM((TotalUnits - UnitsProduced)) AS UnitsPending,"
        SQL &= " SUM(TotalFullBoxes) AS TotalFullBoxes, SUM(FullBoxesPlanned) AS FullBoxesPlanned, SUM(FullBoxesInProcess) AS FullBoxesInProcess, SUM(FullBoxesProduced) AS FullBoxesProduced, SUM(FullBoxesAssigned) AS FullBoxesAssigned, SUM((TotalFullBoxes - FullBoxesProduced)) AS FullBoxesPending "
        SQL &= " FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString
        ' This existence test also keeps orders that only have produced boxes, which the other
        ' totals query and the list queries drop. The sums can therefore include orders that never
        ' show up in the paged list.
        SQL &= " AND (TotalBoxes > 0 OR BoxesAssigned > 0 OR BoxesProduced > 0) "
        SQL += IIf(onlyPendingBoxes, " AND BoxesPending > 0", "")

        ' When a PO number is given, the group, customer, date and final-customer arguments are
        ' ignored entirely.
        If Not String.IsNullOrEmpty(poNumber) Then
            SQL &= " AND PONumber = '" & Replace(poNumber, "'", "''") & "' "
        Else

            If CustomerGroupId <> -1 Then
                SQL &= " AND GroupId = " & CustomerGroupId.ToString
            End If
            If CustomerIds <> "-1" Then
                SQL &= " AND CustomerId IN (" & CustomerIds & ")"
                SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
                If DueDateTo <> "" Then
                    SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
                End If
            Else
                SQL &= " AND " & DateColumn & " >= '" & Replace(DueDateFrom, "'", "''") & "'"
                If DueDateTo <> "" Then
                    SQL &= " AND " & DateColumn & " <= '" & Replace(DueDateTo, "'", "''") & "'"
                End If
            End If
            If FinalCustomerId <> "-1" Then
                SQL &= " AND FinalCustomerId IN (" & FinalCustomerId & ")"
            End If

        End If

        ' The release and local-production conditions are added after the PO branch, so they hold
        ' for both kinds of search.
        SQL &= " AND LocalProduction = 1 AND Released = 1"

        Return GetDataTable(SQL, 180)

    End Function


    ''' <summary>
    ''' Fetches the order lines and their work order lines from the
    ''' GetOrderLinesAndWorkOrderLinesMRP stored procedure, passing every filter as a parameter. All
    ''' filtering and sorting happen in the procedure. SortBy and SortMode are accepted but not
    ''' sent.
    ''' </summary>
    Function GetOrderLinesAndWorkOrderLinesMRP(ByVal DateFrom As Date,
                                               ByVal DateTo As Date,
                                               ByVal OrderNumber As Integer,
                                               ByVal VendorAccount As Integer,
                                               ByVal PONumber As String,
                                               ByVal CustomerIDs As String,
                                               ByVal CustomerGroupId As String,
                                               ByVal Product As String,
                                               ByVal BoxCode As String,
                                               ByVal AssignationStatus As DataManagerProduction.ProductionAssignationStatus,
                                               ByVal EDIInternalVendorAccountId As Integer,
                                               ByVal SortBy As String,
                                               ByVal SortMode As String,
                                               Optional ByVal OrderStructureType As Integer = -1
                                            ) As DataTable


        Dim DT As DataTable
        Dim SQL As String = "GetOrderLinesAndWorkOrderLinesMRP"

        ' The dates are sent as text from ToShortDateString, which uses the current culture's
        ' format and drops the time. The assignation status enum is sent as its Integer value, and
        ' OrderStructureType defaults to -1 when omitted.
        DT = GetDataTableInStoredProcedure(SQL, New SqlClient.SqlParameter() {New SqlParameter("@DateFrom", DateFrom.ToShortDateString()),
                                                                              New SqlParameter("@DateTo", DateTo.ToShortDateString()),
                                                                              New SqlParameter("@OrderNumber", OrderNumber),
                                                                              New SqlParameter("@PONumber", PONumber),
                                                                              New SqlParameter("@CustomerIds", CustomerIDs),
                                                                              New SqlParameter("@CustomerGroupId", CustomerGroupId),
                                                                              New SqlParameter("@Product", Product),
                                                                              New SqlParameter("@BoxCode", BoxCode),
                                                                              New SqlParameter("@VendorAccount", VendorAccount),
                                                                              New SqlParameter("@ProductionAssignationStatus", CType(AssignationStatus, Integer)),
                                                                              New SqlParameter("@EdiInternalVendorAccount", EDIInternalVendorAccountId),
                                                                              New SqlParameter("@OrderStructureType", OrderStructureType)})
        Return DT

    End Function

    ''' <summary>
    ''' Normalises a comma-separated id list by parsing each non-blank part as an Integer and
    ''' writing it back. For example, " 1, 02,,3 " becomes "1,2,3", and any non-numeric part throws
    ''' FormatException. Null or empty input is returned unchanged, and "-1" stays "-1" for the
    ''' sentinel checks.
    ''' </summary>
    Private Shared Function FormatIdList(ByVal ids As String) As String
        If String.IsNullOrEmpty(ids) Then Return ids
        Dim values As New System.Collections.Generic.List(Of String)
        For Each part As String In ids.Split(","c)
            If part.Trim() <> "" Then values.Add(Integer.Parse(part.Trim()).ToString())
        Next
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' Accepts an identifier or a dot-separated chain of identifiers, each optionally wrapped in
    ''' brackets, and returns it trimmed. For example, "tblOrders.DueDate" and "[DueDate]" pass.
    ''' "DueDate DESC" fails because of the space, and a null name fails as an empty string. The \z
    ''' anchor means trailing text, including a newline, is rejected with ArgumentException.
    ''' </summary>
    Private Shared Function ColumnName(ByVal name As String) As String
        Dim value As String = If(name, "").Trim()
        If Not Regex.IsMatch(value, "^\[?[A-Za-z_][A-Za-z0-9_]*\]?(\.\[?[A-Za-z_][A-Za-z0-9_]*\]?)*\z") Then
            Throw New ArgumentException("Invalid column name.", "name")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Splits a sort expression on commas. Each part must be one column or a column followed by a
    ''' direction: the column goes through ColumnName and the direction through SortDirection. For
    ''' example, "DueDate DESC, PONumber" yields "DueDate " plus SortDirection("DESC"), then ",
    ''' PONumber". An empty or null expression, an empty part between commas, or a part with three
    ''' or more words throws ArgumentException.
    ''' </summary>
    Private Shared Function OrderByColumns(ByVal sortBy As String) As String
        Dim columns As New System.Collections.Generic.List(Of String)
        For Each part As String In If(sortBy, "").Split(","c)
            Dim tokens As String() = part.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 OrElse tokens.Length > 2 Then Throw New ArgumentException("Invalid sort expression.", "sortBy")
            columns.Add(ColumnName(tokens(0)) & If(tokens.Length = 2, " " & SortDirection(tokens(1)), ""))
        Next
        Return String.Join(", ", columns)
    End Function

End Class
