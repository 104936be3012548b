' Reads production-planning data and prints box labels for planning and sale order lines. The read
' methods either pass filters to a stored procedure or build SQL text against views and tables,
' then run it through the inherited GetDataTable helpers or a local SqlDataAdapter. In the
' hand-built queries, free-text values have their quotes doubled and comma lists become bound
' parameters through AddListParameters. OrderByClause checks the sort text before any query that
' uses it is sent. The label methods share one pattern: open a connection, run a label-creating
' procedure that returns BoxId and ProductionWorkOrderLineId rows, join the box ids, load the work
' order line and its inventory boxes, then choose a shipping-label printer routine by
' PrintingMode.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.DataAccess
Imports GalviNor.Core.Services
Imports GalviNor.Core
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

#Region "Open Sales Routines"

    ''' <summary>
    ''' All filtering, sorting and view selection happen inside the GetOrderLinesAndWorkOrderLines
    ''' procedure. This method only chooses the view name and forwards the arguments.
    ''' </summary>
    Public Function GetOrderLinesAndWorkOrderLines(ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByVal OrderNumber As Integer, ByVal VendorAccount As Integer, ByVal PONumber As String, ByVal CustomerIDs As String, ByVal CustomerGroupId As String, ByVal Product As String, ByVal BoxCode As String, ByVal AssignationStatus As ProductionAssignationStatus, ByVal EDIInternalVendorAccountId As Integer, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal OrderStructureType As Integer = -1) As DataTable
        Dim strSQL As String = ""
        Dim settingsManager As New DataManagerSettings(Connection)
        Dim productionConfiguration As DataRow = DataManagerSettings.GetProductionSettings()
        ' The AllowAutomaticPlannedDates column of the production settings row decides which view
        ' the procedure reads. Convert.ToBoolean throws if the column holds DBNull.
        Dim automaticPlannedDatesAreActive As Boolean = System.Convert.ToBoolean(productionConfiguration.Item("AllowAutomaticPlannedDates"))
        Dim sourceTable As String = "dbo.qryOrderLinesAndWorkOrderLines "
        ' When automatic planned dates are on, the BOM variant of the view is sent in @View. The
        ' surrounding spaces in the name are passed through unchanged.
        If (automaticPlannedDatesAreActive) Then
            sourceTable = " dbo.qryOrderLinesAndWorkOrderLinesForBOM "
        End If


        Dim strStoredProcedureName As String = "GetOrderLinesAndWorkOrderLines"


        ' Dates are sent as ToShortDateString text, so their format follows the current thread
        ' culture rather than a fixed pattern.
        Return GetDataTableInStoredProcedure(strStoredProcedureName, New SqlParameter() {
            New SqlParameter("@DateFrom", DateFrom.ToShortDateString()),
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
            New SqlParameter("@View", sourceTable),
            New SqlParameter("@SortBy", SortBy),
            New SqlParameter("@SortMode", SortMode),
            New SqlParameter("@OrderStructureType", OrderStructureType)
        })
    End Function

    ''' <summary>
    ''' Builds one SELECT over qryOrderLinesAndWorkOrderLines. Each argument adds an AND condition
    ''' only when it differs from its "no filter" value (-1, "-1", empty, or the default DateTime).
    ''' The query runs on a connection opened here rather than through the base helpers, so the list
    ''' parameters can be attached.
    ''' </summary>
    Public Function GetOrderLinesAndProductionProgrammingOrderLines(ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByVal DateType As Integer, ByVal OrderNumber As Integer, ByVal SaleType As Integer, ByVal PONumber As String, ByVal CustomerIDs As String, ByVal CustomerGroupId As String, ByVal Product As String, ByVal BoxCode As String, ByVal AssignationStatus As ProductionAssignationStatus, ByVal EDIInternalVendorAccountId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String = ""
        Dim parameters As New List(Of SqlParameter)

        strSQL = " SELECT *  " &
        "FROM dbo.qryOrderLinesAndWorkOrderLines "

        ' A DateType of 0 filters on DueDate, and any other value filters on FulfillmenteDate.
        ' Dates are written as invariant yyyyMMdd text with 00:00 and 23:59, so both ends cover
        ' whole days.
        If (DateType = 0) Then
            strSQL &= " WHERE DueDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
            ' A DateTo equal to New DateTime() leaves the range open-ended, keeping only the lower
            ' bound.
            If (DateTo <> New DateTime()) Then
                strSQL &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        Else
            strSQL &= " WHERE FulfillmenteDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
            If (DateTo <> New DateTime()) Then
                strSQL &= " AND FulfillmenteDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If

        ' SaleType -1 means every sale type. Other values are inlined as integers.
        If SaleType <> -1 Then
            strSQL &= " AND SaleTypeId = " & SaleType.ToString()
        End If

        ' Assignation status maps to conditions on PlannedBoxes against Boxes. All adds nothing.
        If AssignationStatus <> ProductionAssignationStatus.All Then
            If AssignationStatus = ProductionAssignationStatus.PartiallyAssigned Then
                ' PlannedBoxes >= 0 also admits lines with nothing planned, so PartiallyAssigned
                ' covers every line with fewer planned than ordered boxes.
                strSQL &= " AND (PlannedBoxes >= 0 AND PlannedBoxes < Boxes) "
            ElseIf AssignationStatus = ProductionAssignationStatus.PendingToAssign Then
                strSQL &= " AND PlannedBoxes = 0 "
            ElseIf AssignationStatus = ProductionAssignationStatus.TotallyAssigned Then
                strSQL &= " AND PlannedBoxes = Boxes "
            End If
        End If

        ' When both an order number and a PO text are given, they are OR'd, so a line matching
        ' either one is returned. OrderNumber -1 means no order filter. The PO text is a substring
        ' LIKE with quotes doubled.
        If OrderNumber > -1 AndAlso Not String.IsNullOrEmpty(PONumber) Then
            strSQL &= " AND ("
            strSQL = strSQL & "         InvoiceId = " & OrderNumber.ToString()
            strSQL = strSQL & "      OR PONumber LIKE '%" & PONumber.Replace("'", "''") & "%' "
            strSQL &= "      ) "
        ElseIf OrderNumber > -1 Then
            strSQL = strSQL & " AND InvoiceId = " & OrderNumber.ToString()
        ElseIf Not String.IsNullOrEmpty(PONumber) Then
            strSQL = strSQL & " AND PONumber LIKE '%" & PONumber.Replace("'", "''") & "%' "
        End If

        ' Each comma item becomes its own parameter. For example, "3, 7" yields IN
        ' (@CustomerGroupId0, @CustomerGroupId1) and adds two entries to parameters.
        If CustomerGroupId <> "-1" AndAlso Not String.IsNullOrEmpty(CustomerGroupId) Then
            strSQL = strSQL & " AND CustomerGroupId IN (" & AddListParameters(CustomerGroupId, "CustomerGroupId", parameters) & ") "
        End If

        ' Numbering continues from the shared list's count. After two group ids, CustomerIDs "5"
        ' becomes @CustomerId2, so names never collide.
        If CustomerIDs <> "-1" AndAlso Not String.IsNullOrEmpty(CustomerIDs) Then
            strSQL = strSQL & " AND CustomerId IN (" & AddListParameters(CustomerIDs, "CustomerId", parameters) & ") "
        End If

        ' One product text is searched as a substring in the product code, product name and vendor
        ' code columns at once.
        If Not String.IsNullOrEmpty(Product) Then
            strSQL &= " AND ("
            strSQL = strSQL & "         ProductCode LIKE '%" & Product.Replace("'", "''") & "%' "
            strSQL = strSQL & "      OR ProductName LIKE '%" & Product.Replace("'", "''") & "%' "
            strSQL = strSQL & "      OR VendorCode  LIKE '%" & Product.Replace("'", "''") & "%' "
            strSQL &= "      ) "
        End If

        ' BoxCode must match exactly, unlike the LIKE filters above.
        If Not String.IsNullOrEmpty(BoxCode) Then
            strSQL = strSQL & " AND BoxCode = '" & BoxCode.Replace("'", "''") & "'"
        End If


        If EDIInternalVendorAccountId <> -1 Then
            strSQL = strSQL & " AND CustomerVendorAccountId = " & EDIInternalVendorAccountId.ToString()
        End If

        ' OrderByClause throws ArgumentException for sort text it rejects, so a bad sort fails
        ' here before any connection is opened.
        strSQL = strSQL & OrderByClause(SortBy, SortMode)

        ' SqlDataAdapter.Fill opens the closed connection itself and closes it afterwards. The
        ' Using blocks dispose the command and connection even when Fill throws.
        Using cnn As New SqlConnection(Connection)
            Using cmd As New SqlCommand(strSQL, cnn)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using da As New SqlDataAdapter(cmd)
                    Dim result As New DataTable()
                    da.Fill(result)
                    Return result
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Turns a comma-separated string into parameter placeholders and appends the matching
    ''' SqlParameters to the caller's list. Items are trimmed and bound as strings, and blank items
    ''' such as in "4,,9" are skipped. Each name uses the list's current count, so repeated calls
    ''' sharing one list keep producing unique names.
    ''' </summary>
    Private Shared Function AddListParameters(ByVal values As String, ByVal prefix As String, ByVal parameters As List(Of SqlParameter)) As String
        Dim names As New List(Of String)
        For Each value As String In values.Split(","c)
            If value.Trim() = "" Then Continue For
            Dim name As String = "@" & prefix & parameters.Count.ToString()
            parameters.Add(New SqlParameter(name, value.Trim()))
            names.Add(name)
        Next
        Return String.Join(", ", names)
    End Function

    ''' <summary>
    ''' Checks caller-supplied sort text and returns it as an ORDER BY clause, throwing
    ''' ArgumentException instead of returning anything it rejects.
    ''' </summary>
    Private Shared Function OrderByClause(ByVal sortBy As String, ByVal sortMode As String) As String
        ' A name is either a word of letters, digits and underscores or a bracketed identifier.
        ' Dotted prefixes are allowed, so "o.DueDate" and "[dbo].[Order Date]" both pass.
        Const namePattern As String = "(?:\[[^\]]+\]|\w+)(?:\.(?:\[[^\]]+\]|\w+))*"
        Const itemPattern As String = namePattern & "(?:\s+(?:ASC|DESC))?"
        ' SortBy must be one or more names separated by commas, each optionally followed by ASC or
        ' DESC, in any letter case. Null becomes empty, which fails because at least one name is
        ' required. Semicolons, parentheses and quotes cannot appear outside brackets.
        If Not Regex.IsMatch(If(sortBy, ""), "^\s*" & itemPattern & "(?:\s*,\s*" & itemPattern & ")*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort column.", "SortBy")
        End If
        ' SortMode may be empty, ASC or DESC, with surrounding spaces allowed.
        If Not Regex.IsMatch(If(sortMode, ""), "^\s*(?:ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        ' The checked text is appended verbatim, so "DueDate" with "desc" gives " ORDER BY DueDate
        ' desc".
        Return " ORDER BY " & sortBy & " " & sortMode
    End Function

    ''' <summary>
    ''' Sends one SQL batch that fills a temporary table with the matching planning orders and their
    ''' totals, stamps the total count on every row, returns the requested page and drops the table.
    ''' FromIndex and ToIndex are computed from the paging arguments, but the page window below
    ''' recomputes its bounds.
    ''' </summary>
    Public Function GetProductionPlanningOrders(ByVal DatePlannedFrom As Date, ByVal DatePlannedTo As Date, ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String, ByVal ItemsPerPage As Integer?, ByVal PageNumber As Integer?, ByVal Origin As String) As DataTable
        Dim strSQL As String

        Dim FromIndex As Integer = ItemsPerPage.GetValueOrDefault() * (PageNumber.GetValueOrDefault() - 1) + 1
        Dim ToIndex As Integer = FromIndex + ItemsPerPage.GetValueOrDefault() - 1

        ' The IDENTITY column IndexId gives each inserted row a key, which the paging subquery
        ' uses to pick rows.
        strSQL = " CREATE TABLE #PlanningOrders(" &
        " [IndexId] int IDENTITY(1,1)," &
        "[ProductionPlanningOrderId] [int]," &
        "[DateTimePlanned] [smalldatetime] ," &
        "[DatePlanned] [smalldatetime] , " &
        " [Priority] [int] NOT NULL," &
        "[DateCreated] [smalldatetime]," &
        "[CreatedBy] [varchar](100)," &
        "[DateModified] [smalldatetime], " &
        " [ModifiedBy] [varchar](100)," &
        "[IsBuiltIn] [bit], " &
        "[TotalUnits] [int], " &
        "[TotalBoxes] [int], " &
        "[TotalFullBoxes] DECIMAL(28,10), " &
        "[TotalItems] [int] NULL" &
        ") "

        ' Each total is a correlated subquery over the order's lines. TotalUnits sums Boxes times
        ' the order line's Bunches, so 3 boxes of a 10-bunch line add 30. TotalFullBoxes sums
        ' GetFullEquivalentBoxes per box code. TotalItems starts as NULL and is filled later.
        strSQL = strSQL & " INSERT INTO #PlanningOrders " &
        " SELECT ProductionPlanningOrderId, DateTimePlanned, DatePlanned, " &
        "Priority, DateCreated, CreatedBy, DateModified, ModifiedBy, IsBuiltIn, " &
        " (SELECT SUM(tblProductionPlanningOrderLines.Boxes * tblOrderLines.Bunches) FROM tblProductionPlanningOrderLines INNER JOIN tblOrderLines ON tblOrderLines.LineId = tblProductionPlanningOrderLines.OrderLineId WHERE tblProductionPlanningOrderLines.ProductionPlanningOrderId = tblProductionPlanningOrders.ProductionPlanningOrderId) AS TotalUnits, " &
        " (SELECT SUM(Boxes) FROM tblProductionPlanningOrderLines WHERE tblProductionPlanningOrderLines.ProductionPlanningOrderId = tblProductionPlanningOrders.ProductionPlanningOrderId) AS TotalBoxes, " &
        " (SELECT SUM(dbo.GetFullEquivalentBoxes(tblProductionPlanningOrderLines.Boxes, tblOrderLines.BoxCode)) FROM tblProductionPlanningOrderLines INNER JOIN tblOrderLines ON tblOrderLines.LineId = tblProductionPlanningOrderLines.OrderLineId WHERE tblProductionPlanningOrderLines.ProductionPlanningOrderId = tblProductionPlanningOrders.ProductionPlanningOrderId) AS TotalFullBoxes, " &
        " NULL" &
        " FROM tblProductionPlanningOrders" &
        " WHERE DatePlanned >='" & DatePlannedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " &
        " AND DatePlanned <='" & DatePlannedTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "

        ' An Origin filter still keeps orders whose Origin is NULL. An empty Origin adds no
        ' condition.
        If Not String.IsNullOrEmpty(Origin) Then
            strSQL &= String.Format(" AND (Origin = '{0}' OR Origin IS NULL) ", Origin.Replace("'", "''"))
        End If

        ' In VB a Nothing string equals "", so a missing SearchText adds no filter. Otherwise the
        ' order id is matched as a substring, so "12" finds 12, 112 and 1203.
        If SearchText <> "" Then
            strSQL = strSQL & " AND ProductionPlanningOrderId LIKE '%" & SearchText.Replace("'", "''") & "%'"
        End If

        ' TotalItems gets the count of all filtered rows, not the page size, so every returned row
        ' carries the full count for a pager.
        strSQL &=
        " UPDATE #PlanningOrders SET TotalItems = (SELECT COUNT(*) FROM #PlanningOrders) " &
            " SELECT * FROM #PlanningOrders "

        ' Rows are numbered in the requested sort order, and the window picks rows by that
        ' number. Without ItemsPerPage, all rows are returned.
        If ItemsPerPage.HasValue Then
            ' With ItemsPerPage 20 and PageNumber 3, the window is RowNumber 41 through 60 of the
            ' requested sort.
            strSQL = strSQL & " WHERE IndexId IN (SELECT IndexId FROM (SELECT IndexId, ROW_NUMBER() OVER(" & OrderByClause(SortBy, SortMode) & ") AS RowNumber FROM #PlanningOrders) AS PagedOrders" &
               " WHERE RowNumber >= " & ((PageNumber - 1) * ItemsPerPage + 1).ToString() &
               " AND RowNumber <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage).ToString() & ") "
        End If

        ' The outer ORDER BY repeats the sort because the paged IN filter does not preserve the
        ' ROW_NUMBER order.
        strSQL = strSQL & OrderByClause(SortBy, SortMode)
        ' The temporary table is dropped in the same batch, after the final SELECT has produced
        ' the rows.
        strSQL &= " DROP TABLE #PlanningOrders "

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Lists the order lines planned in one planning order, together with their customer, product
    ''' and box figures.
    ''' </summary>
    Public Function GetProductionPlanningOrderLines(ByVal planningOrderId As Integer) As DataTable
        Dim strSQL As String

        ' ProductCode comes from dbo.GetProductFormat on the recipe, and FullBoxes comes from
        ' dbo.GetFullEquivalentBoxes on the planned boxes and box code.
        strSQL = "SELECT tblFinalCustomers.Name AS FinalCustomer, tblCustomers.Name AS Customer, tblOrders.OrderId, dbo.GetProductFormat(tblOrderLines.RecipeId, 5) AS ProductCode, tblOrderLines.Name AS ProductName,"
        strSQL &= " tblOrderLines.ExternalSequenceNumber AS item, tblOrders.PONumber, tblOrderLines.Bunches, tblOrderLines.StemsPerBunch, tblProductionPlanningOrderLines.Boxes AS PlannedBoxes, "
        strSQL &= " dbo.GetFullEquivalentBoxes(tblProductionPlanningOrderLines.Boxes, tblOrderLines.BoxCode) AS FullBoxes, tblOrderLines.RecipeId "
        strSQL &= " FROM tblProductionPlanningOrderLines INNER JOIN tblOrderLines ON "
        strSQL &= " tblProductionPlanningOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN tblOrders ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN "
        ' The customer join is inner, so a line whose order has no matching customer is dropped.
        ' The final-customer join is outer, so FinalCustomer is NULL when none is set.
        strSQL &= " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId LEFT OUTER JOIN tblCustomers AS tblFinalCustomers ON tblOrders.FinalCustomerId = tblFinalCustomers.CustomerId "
        strSQL = strSQL & " WHERE tblProductionPlanningOrderLines.ProductionPlanningOrderId = " & planningOrderId.ToString()


        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Returns the ids of every planning order line that references the given order line, joined by
    ''' commas, or an empty string when there are none.
    ''' </summary>
    Public Function GetProductionPlanningOrderLinesString(ByVal OrderLineId As Integer) As String
        Dim strSQL As String

        Dim strproductionPlanningOrderlines As String = ""
        Dim dt As New DataTable
        strSQL = " SELECT ProductionPlanningOrderLineId FROM tblProductionPLanningOrderLines " &
                                                                   " WHERE OrderLineid = " & FormatSQLString(OrderLineId)
        dt = GetDataTable(strSQL)
        For Each _row As DataRow In dt.Rows

            ' Each id is followed by a comma. Ids 12 and 15 build "12,15,", and the trim then
            ' gives "12,15".
            strproductionPlanningOrderlines &= _row("ProductionPlanningOrderLineId").ToString() & ","

        Next
        ' VB converts the string "," to its first character here, so only trailing commas are
        ' removed.
        strproductionPlanningOrderlines = strproductionPlanningOrderlines.TrimEnd(",")
        Return strproductionPlanningOrderlines
    End Function


    ''' <summary>
    ''' Returns one planning order's batches with the customer name and the assigned employee's
    ''' names, ordered by batch id.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchAndCustomers(ByVal ProductionPlanningOrderId As Integer) As DataTable
        Dim strSQL As String


        strSQL = " SELECT tblProductionPlanningOrdersBatch.ProductionPlanningOrderBatchId, tblProductionPlanningOrdersBatch.ProductionPlanningOrderId, "
        strSQL &= " tblProductionPlanningOrdersBatch.CustomerId, tblProductionPlanningOrdersBatch.Code, tblProductionPlanningOrdersBatch.Boxes,"
        strSQL &= " tblProductionPlanningOrdersBatch.ExpectedFlowersCost, tblProductionPlanningOrdersBatch.DateCreated,"
        strSQL &= " tblProductionPlanningOrdersBatch.DateModified, tblProductionPlanningOrdersBatch.ModifiedBy, tblProductionPlanningOrdersBatch.IsBuiltIn,"
        strSQL &= " tblProductionPlanningOrdersBatch.CreatedBy, tblProductionPlanningOrdersBatch.RealFlowersCost,"
        strSQL &= " tblProductionPlanningOrdersBatch.BalanceFlowersCost, tblProductionPlanningOrdersBatch.DateClosed, tblProductionPlanningOrdersBatch.ClosedBy,"
        strSQL &= " tblProductionPlanningOrdersBatch.EmployeeId, tblCustomers.Name, tblEmployees.FirstName AS FirstNameEmployee, tblEmployees.LastName AS LastNameEmployee"
        strSQL &= " FROM tblProductionPlanningOrdersBatch INNER JOIN"
        ' The customer join is inner, so batches without a matching customer are left out. The
        ' employee join is outer, so unassigned batches keep NULL employee names.
        strSQL &= " tblCustomers ON tblProductionPlanningOrdersBatch.CustomerId = tblCustomers.CustomerId LEFT OUTER JOIN"
        strSQL &= " tblEmployees ON tblProductionPlanningOrdersBatch.EmployeeId = tblEmployees.EmployeeId"
        strSQL &= " WHERE ProductionPlanningOrderId = " & ProductionPlanningOrderId.ToString()
        strSQL &= " ORDER BY ProductionPlanningOrderBatchId ASC"

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Returns the same batch columns as GetProductionPlanningOrdersBatchAndCustomers but skips the
    ''' customer join, so every batch of the order is kept whatever its CustomerId.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatch(ByVal ProductionPlanningOrderId As Integer) As DataTable
        Dim strSQL As String


        strSQL = " SELECT tblProductionPlanningOrdersBatch.ProductionPlanningOrderBatchId, tblProductionPlanningOrdersBatch.ProductionPlanningOrderId, "
        strSQL &= " tblProductionPlanningOrdersBatch.CustomerId, tblProductionPlanningOrdersBatch.Code, tblProductionPlanningOrdersBatch.Boxes,"
        strSQL &= " tblProductionPlanningOrdersBatch.ExpectedFlowersCost, tblProductionPlanningOrdersBatch.DateCreated,"
        strSQL &= " tblProductionPlanningOrdersBatch.DateModified, tblProductionPlanningOrdersBatch.ModifiedBy, tblProductionPlanningOrdersBatch.IsBuiltIn,"
        strSQL &= " tblProductionPlanningOrdersBatch.CreatedBy, tblProductionPlanningOrdersBatch.RealFlowersCost,"
        strSQL &= " tblProductionPlanningOrdersBatch.BalanceFlowersCost, tblProductionPlanningOrdersBatch.DateClosed, tblProductionPlanningOrdersBatch.ClosedBy,"
        ' Name, FirstName and LastName are returned as empty-string columns rather than read from
        ' a table.
        strSQL &= " tblProductionPlanningOrdersBatch.EmployeeId, '' AS Name, '' AS FirstName, '' AS LastName, tblEmployees.FirstName AS FirstNameEmployee, tblEmployees.LastName AS LastNameEmployee"
        strSQL &= " FROM tblProductionPlanningOrdersBatch LEFT OUTER JOIN "
        strSQL &= " tblEmployees ON tblProductionPlanningOrdersBatch.EmployeeId = tblEmployees.EmployeeId"
        strSQL &= " WHERE ProductionPlanningOrderId = " & ProductionPlanningOrderId.ToString()
        strSQL &= " ORDER BY ProductionPlanningOrderBatchId ASC"

        Return GetDataTable(strSQL)
    End Function

    '**************************************************************
    '
    '   GetUnitsOfMeasure
    '
    '   PURPOSE: Get Units of measure
    '
    '**************************************************************
    Public Function GetUnitsOfMeasure()
        ' With no declared return type, callers receive the DataTable typed as Object.
        Dim strSQL As String

        strSQL = " SELECT * FROM tblUnitsOfMeasure "

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Creates labels for each planning-order-line box through a stored procedure, then prints
    ''' them. In PrintingMode 0 the label text is returned instead of printed; in every other mode
    ''' the result stays Nothing. All items share one connection and one command, whose parameters
    ''' are cleared for each item.
    ''' </summary>
    Public Function PrintProductionPlanningOrderLineBoxes(ByVal ProductionPlanningOrderLineBoxes As List(Of ProductionPlanningOrderLineBox), ByVal PrintingMode As System.Int32?, ByVal PrinterModel As System.Int32?, ByVal PrinterName As String, ByVal ReprintText As Boolean, LabelType As Integer, ByVal InvetoryTypeId As Integer, Optional ByVal isCopy As Boolean = False) As String
        Dim dm = New DataManagerCompanies(Connection)
        Dim cnn As New SqlConnection(Connection), cmd As New SqlCommand, rsBoxesIds As SqlDataReader

        Dim dw As DataRow, dt As DataTable, strResponse As String, sBoxesIds As String, ProdutionWorkOrderLineId As Integer? = Nothing
        Dim dncPrinterName As String
        ' An empty PrinterName is replaced by the company's printer from GetPrinterName(0). The
        ' string-returning mode below still receives the original PrinterName.
        If PrinterName = "" Then
            dncPrinterName = dm.GetPrinterName(0)
        Else
            dncPrinterName = PrinterName
        End If

        ' The connection stays open for the whole loop, and the Finally block closes it together
        ' with any reader still open.
        cnn.Open()
        cmd.Connection = cnn

        Try
            ' Each item passes its box id, its quantity, the inventory type and the reprint flag
            ' to CreateProductionPlanningOrderLinesBoxesLabels.
            For Each itemBox As ProductionPlanningOrderLineBox In ProductionPlanningOrderLineBoxes
                sBoxesIds = ""
                ProdutionWorkOrderLineId = Nothing
                cmd.Parameters.Clear()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "CreateProductionPlanningOrderLinesBoxesLabels"
                cmd.Parameters.Add(New SqlParameter("@ProductionPlanningOrderLineBoxId", itemBox.Id))
                cmd.Parameters.Add(New SqlParameter("@Boxes", itemBox.Quantity))
                cmd.Parameters.Add(New SqlParameter("@InvetoryTypeId", InvetoryTypeId))
                cmd.Parameters.Add(New SqlParameter("@ReprintText", ReprintText))

                ' Every returned row gives one created BoxId and its work order line id.
                rsBoxesIds = cmd.ExecuteReader()

                ' Box ids are collected as a comma list, and the work order line id keeps the
                ' value from the last row read.
                While rsBoxesIds.Read()
                    ProdutionWorkOrderLineId = CInt(rsBoxesIds("ProductionWorkOrderLineId"))
                    sBoxesIds &= rsBoxesIds("BoxId").ToString() & ","
                End While
                rsBoxesIds.Close()

                ' When no rows come back, the id stays Nothing and the item is skipped.
                If sBoxesIds.Length > 0 Then
                    sBoxesIds = sBoxesIds.TrimEnd(",".ToCharArray())
                End If

                ' The first row of GetProductionWorkOrderLine supplies the label header, and the
                ' inventory boxes for the collected ids supply one row per label.
                If ProdutionWorkOrderLineId.HasValue Then
                    dw = Me.GetProductionWorkOrderLine(ProdutionWorkOrderLineId.Value).Rows(0)
                    dt = GetProductionWorkOrderLineInventoryBoxesByBoxIds(sBoxesIds)

                    ' A Nothing PrintingMode uses PrintShippingLabels. Mode 0 appends
                    ' printer-model label text to the result. Any other value prints by printer
                    ' model to the resolved printer. PrinterModel must have a value whenever
                    ' PrintingMode does.
                    If PrintingMode.HasValue Then
                        If PrintingMode = 0 Then
                            strResponse &= PrintShippingLabelsStringFromPrinterModel(0, "", PrinterName, dw, dt, PrinterModel.Value, LabelType, 0, -1, isCopy)
                        Else
                            PrintShippingLabelsFromPrinterModel(0, "", dncPrinterName, dw, dt, PrinterModel.Value, LabelType, 0, -1, isCopy)
                        End If
                    Else
                        PrintShippingLabels(0, "", dncPrinterName, dw, dt, 0, -1)
                    End If

                End If

            Next
        Catch ex As Exception
            Throw ex
        Finally
            If rsBoxesIds IsNot Nothing AndAlso Not rsBoxesIds.IsClosed Then
                rsBoxesIds.Close()
            End If
            If cnn.State <> ConnectionState.Closed Then
                cnn.Close()
            End If
            cmd.Dispose()
        End Try

        Return strResponse
    End Function

    ''' <summary>
    ''' Collects planning order line ids from a JSON table and passes them in one call to
    ''' CreateSalePlanningOrderLinesBoxesLabels, reading back the created box rows. No printing
    ''' routine is called, so the returned string stays Nothing.
    ''' </summary>
    Public Function PrintAssortedPlanningOrderLines(ByVal PrintingMode As System.Int32?, ByVal PrinterModel As System.Int32?, ByVal PrinterName As String, ByVal InvetoryTypeId As Integer, ByVal PrintProductionLabelsInformation As String) As String

        Dim dm = New DataManagerCompanies(Connection)
        Dim cnn As New SqlConnection(Connection), cmd As New SqlCommand, rsBoxesIds As SqlDataReader

        Dim dw As DataRow, dt As DataTable, strResponse As String, sBoxesIds As String, ProdutionWorkOrderLineId As Integer? = Nothing

        Dim dncPrinterName As String
        If PrinterName <> "" Then
            dncPrinterName = dm.GetPrinterName(0)
        Else
            dncPrinterName = PrinterName
        End If

        Dim pTable As New DataTable

        ' Newtonsoft.Json turns the JSON array of objects into a DataTable, one row per object.
        pTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(PrintProductionLabelsInformation)
        Dim ProductionPlanningOrderLineIds As String
        ' A row with a ProductionPlanningOrderLineId contributes that id. Otherwise, its
        ' OrderLineId is expanded into all of that order line's planning line ids.
        For Each row As System.Data.DataRow In pTable.Rows
            If row("ProductionPlanningOrderLineId").ToString() <> "" Then
                ProductionPlanningOrderLineIds &= row("ProductionPlanningOrderLineId").ToString().Trim() & ","
            Else
                Dim OrderLineId As Integer = CInt(row("OrderLineId").ToString())
                Dim planningOrderLinesString As String = GetProductionPlanningOrderLinesString(OrderLineId)
                ProductionPlanningOrderLineIds &= planningOrderLinesString & ","
            End If
        Next
        If ProductionPlanningOrderLineIds <> "" Then

            ProductionPlanningOrderLineIds = ProductionPlanningOrderLineIds.TrimEnd(",")
        End If

        ' The connection is opened only after the id list is built, so the lookups above run on
        ' their own connections.
        cnn.Open()
        cmd.Connection = cnn
        ' The sale order line id is -1 and the box count is 0, so the lines are identified only
        ' through @ProductionPlanningOrderLineIds.
        Dim pveOrderLineId As Integer = -1
        Dim plBoxesToPrint As Integer = 0

        Try
            sBoxesIds = ""
            ProdutionWorkOrderLineId = Nothing
            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[CreateSalePlanningOrderLinesBoxesLabels]"
            cmd.Parameters.Add(New SqlParameter("@SaleOrderLineId", pveOrderLineId))
            cmd.Parameters.Add(New SqlParameter("@BoxesToPrint", plBoxesToPrint))
            ' An inventory type of -1 is sent as SQL NULL.
            If InvetoryTypeId = -1 Then
                cmd.Parameters.Add(New SqlParameter("@InvetoryTypeId", DBNull.Value))
            Else
                cmd.Parameters.Add(New SqlParameter("@InvetoryTypeId", InvetoryTypeId))
            End If
            cmd.Parameters.Add(New SqlParameter("@ProductionPlanningOrderLineIds", ProductionPlanningOrderLineIds))
            ' The timeout is raised to 300 seconds because a single call may create labels for
            ' many lines.
            cmd.CommandTimeout = 300

            rsBoxesIds = cmd.ExecuteReader()

            While rsBoxesIds.Read()
                ProdutionWorkOrderLineId = CInt(rsBoxesIds("ProductionWorkOrderLineId"))
                sBoxesIds &= rsBoxesIds("BoxId").ToString() & ","
            End While
            rsBoxesIds.Close()

        Catch ex As Exception
            Throw ex
        Finally
            If rsBoxesIds IsNot Nothing AndAlso Not rsBoxesIds.IsClosed Then
                rsBoxesIds.Close()
            End If
            If cnn.State <> ConnectionState.Closed Then
                cnn.Close()
            End If
            cmd.Dispose()
        End Try

        Return strResponse
    End Function

    ''' <summary>
    ''' Creates labels for each sale order line, then prints them. When PrintingMode has a value,
    ''' all boxes are gathered into one table and printed once at the end. Otherwise, each line is
    ''' printed as soon as its boxes exist. The string result is filled only in PrintingMode 0.
    ''' </summary>
    Public Function PrintSalePlanningOrderLines(ByVal SaleOrderLines As List(Of ThinSaleOrderLine), ByVal PrintingMode As System.Int32?, ByVal PrinterModel As System.Int32?, ByVal PrinterName As String, ByVal ReprintText As Boolean, LabelType As Integer, ByVal InvetoryTypeId As Integer, userName As String, Optional ByVal isCopy As Boolean = False) As String
        Dim dm = New DataManagerCompanies(Connection)
        Dim cnn As New SqlConnection(Connection), cmd As New SqlCommand, rsBoxesIds As SqlDataReader

        Dim dw As DataRow, dt As DataTable, dtGlobal As DataTable, strResponse As String, sBoxesIds As String, ProdutionWorkOrderLineId As Integer? = Nothing
        Dim dncPrinterName As String
        If PrinterName = "" Then
            dncPrinterName = dm.GetPrinterName(0)
        Else
            dncPrinterName = PrinterName
        End If
        ' The id list stays empty here, so the procedure works from @SaleOrderLineId and the
        ' pending box count.
        Dim ProductionPlanningOrderLineIds As String = ""


        cnn.Open()
        cmd.Connection = cnn

        Try
            ' Each line's BoxesPending is the number of boxes to create, and userName is passed
            ' for the procedure's records.
            For Each itemLine As ThinSaleOrderLine In SaleOrderLines
                sBoxesIds = ""
                ProdutionWorkOrderLineId = Nothing
                cmd.Parameters.Clear()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[CreateSalePlanningOrderLinesBoxesLabels]"
                cmd.Parameters.Add(New SqlParameter("@SaleOrderLineId", itemLine.Id))
                cmd.Parameters.Add(New SqlParameter("@BoxesToPrint", itemLine.BoxesPending))
                If InvetoryTypeId = -1 Then
                    cmd.Parameters.Add(New SqlParameter("@InvetoryTypeId", DBNull.Value))
                Else
                    cmd.Parameters.Add(New SqlParameter("@InvetoryTypeId", InvetoryTypeId))
                End If

                cmd.Parameters.Add(New SqlParameter("@ProductionPlanningOrderLineIds", ProductionPlanningOrderLineIds))
                cmd.Parameters.Add(New SqlParameter("@UserName", userName))
                cmd.CommandTimeout = 300

                rsBoxesIds = cmd.ExecuteReader()

                While rsBoxesIds.Read()
                    ProdutionWorkOrderLineId = CInt(rsBoxesIds("ProductionWorkOrderLineId"))
                    sBoxesIds &= rsBoxesIds("BoxId").ToString() & ","
                End While
                rsBoxesIds.Close()

                If sBoxesIds.Length > 0 Then
                    sBoxesIds = sBoxesIds.TrimEnd(",".ToCharArray())
                End If

                ' Lines for which the procedure returned no rows add nothing to the labels.
                If ProdutionWorkOrderLineId.HasValue Then
                    dw = Me.GetProductionWorkOrderLine(ProdutionWorkOrderLineId.Value).Rows(0)
                    dt = GetProductionWorkOrderLineInventoryBoxesByBoxIds(sBoxesIds)

                    ' LabelId and ProductionWorkOrderLineId columns are added so that the combined
                    ' table keeps each box's numbering and source line.
                    If PrintingMode.HasValue Then
                        dt.Columns.Add("LabelId", Type.GetType("System.Int32"))
                        dt.Columns.Add("ProductionWorkOrderLineId", Type.GetType("System.Int32"))

                        ' Labels continue after the boxes already assigned. With BoxesAssigned 4
                        ' and three new boxes, the LabelIds are 5, 6 and 7.
                        Dim plId As Integer = 1
                        Dim dr As DataRow
                        For plIdx As Integer = 0 To dt.Rows.Count - 1 Step 1
                            dr = dt.Rows(plIdx)
                            dr.BeginEdit()
                            ' BeginEdit is left open here because AcceptChanges below ends each
                            ' row's edit and commits the new values.
                            dr.Item("LabelId") = System.Convert.ToInt32(itemLine.BoxesAssigned + plId)
                            dr.Item("ProductionWorkOrderLineId") = ProdutionWorkOrderLineId
                            plId = plId + 1
                        Next
                        dt.AcceptChanges()

                        ' The combined table is built from the first printed line's columns. The
                        ' columns are copied by name only, so they take DataColumn's default
                        ' String type.
                        If dtGlobal Is Nothing Then
                            dtGlobal = New DataTable()
                            For Each dcOld As DataColumn In dt.Columns
                                dtGlobal.Columns.Add(New DataColumn(dcOld.ColumnName))
                            Next
                        End If

                        ' ImportRow copies values by column name, so every line's boxes accumulate
                        ' in one table.
                        For Each row As DataRow In dt.Rows
                            dtGlobal.ImportRow(row)
                        Next
                    Else
                        ' Without a PrintingMode, each line prints immediately with its own work
                        ' order line header.
                        PrintShippingLabels(0, "", dncPrinterName, dw, dt, 0, -1)
                    End If
                End If
            Next

            ' The single print call uses dw from the last line processed as the header for all
            ' gathered boxes.
            If PrintingMode.HasValue Then
                If PrintingMode = 0 Then
                    strResponse &= PrintShippingLabelsStringFromPrinterModel(0, "", PrinterName, dw, dtGlobal, PrinterModel.Value, LabelType, 0, -1, isCopy)
                Else
                    PrintShippingLabelsFromPrinterModel(0, "", dncPrinterName, dw, dtGlobal, PrinterModel.Value, LabelType, 0, -1, isCopy)

                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If rsBoxesIds IsNot Nothing AndAlso Not rsBoxesIds.IsClosed Then
                rsBoxesIds.Close()
            End If
            If cnn.State <> ConnectionState.Closed Then
                cnn.Close()
            End If
            cmd.Dispose()
        End Try

        Return strResponse
    End Function

#End Region
End Class
