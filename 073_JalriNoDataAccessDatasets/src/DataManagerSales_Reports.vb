' Builds SQL text for sales, invoice, production-planning and bulk-order reports by appending
' optional filter clauses to a base query, then returns what GetDataTable or GetScalar gives back
' for that text. Filter arguments of -1 (or a blank string) switch a filter off, text values are
' embedded with single quotes doubled, and caller-chosen sort columns go through ToOrderBy before
' reaching ORDER BY. The four bulk-order methods share a two-stage flow: one batch finds the
' orders whose every line qualifies, its ids become a comma list, and a second query fetches line
' details for only those orders. When no order qualifies they return Nothing instead of a table,
' so callers must test for that.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports JalriNo
Imports GalviNor
Imports JalriNo.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Anchored at both ends, so the whole sort text must be one or more comma-separated names made
    ''' of word characters, dots and square brackets, each optionally followed by ASC or DESC in any
    ''' case. For example "tblOrders.DueDate desc, [Name]" matches, while "Name)" or text containing
    ''' a semicolon or quote does not.
    ''' </summary>
    Private Shared ReadOnly OrderByPattern As New Regex("^\s*[\w\.\[\]]+(\s+(ASC|DESC))?\s*(,\s*[\w\.\[\]]+(\s+(ASC|DESC))?\s*)*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Returns the validated sort expression plus the direction, joined by one space. For example
    ''' ("DueDate", " desc ") yields "DueDate desc", keeping the caller's case, and ("DueDate",
    ''' Nothing) yields "DueDate " with a trailing space.
    ''' </summary>
    Private Shared Function ToOrderBy(sortBy As String, sortMode As String) As String
        ' Nothing, or any text the pattern rejects (including an empty string, since the pattern
        ' needs at least one name character), stops the query with an ArgumentException before any
        ' SQL is built around it.
        If sortBy Is Nothing OrElse Not OrderByPattern.IsMatch(sortBy) Then
            Throw New ArgumentException("Invalid sort expression.", "sortBy")
        End If
        Dim mode As String = ""
        ' A missing or whitespace-only mode means no direction word, leaving SQL Server's default
        ' ascending order.
        If Not String.IsNullOrWhiteSpace(sortMode) Then
            mode = sortMode.Trim()
            If Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Invalid sort mode.", "sortMode")
            End If
        End If
        Return sortBy & " " & mode
    End Function

    ''' <summary>
    ''' CustomerId, SalesPersonId and GroupId use -1 to mean "no filter", while SaleTypeId is
    ''' skipped for any negative value. DueDateFrom is always applied; DueDateTo only when it is not
    ''' empty. The query always keeps invoices with a positive TotalAmount and InvoiceTypeId 0.
    ''' </summary>
    Public Function GetAllInvoices(CustomerId As Integer, SalesPersonId As Integer, DueDateFrom As String, DueDateTo As String, SaleTypeId As Integer, SortBy As String, SortMode As String, GroupId As Integer) As DataTable
        Dim sqlSelect As String
        ' BIllName is looked up per row from qryCustomers through the invoice's BillToId, so it is
        ' NULL when that id has no customer row.
        sqlSelect = "SELECT *, (SELECT Name FROM qryCustomers WHERE CustomerId=qryInvoices.BillToId) AS BIllName FROM qryInvoices"
        sqlSelect = sqlSelect & " WHERE (TotalAmount > 0)"
        If CustomerId <> -1 Then
            sqlSelect = sqlSelect & " AND CustomerId = " & CustomerId.ToString
        End If
        If SalesPersonId <> -1 Then
            ' The salesperson filter is an OR: an invoice matches if it names that salesperson
            ' directly or if its customer is linked to that user id in tblCustomersAndUsers.
            sqlSelect = sqlSelect & " AND (SalesPersonId = " & SalesPersonId.ToString
            sqlSelect = sqlSelect & " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If
        If SaleTypeId >= 0 Then
            sqlSelect = sqlSelect & " AND SaleTypeId = " & SaleTypeId.ToString
        End If
        ' The lower bound gets " 00:00" and the upper bound " 23:59", so a date-only string on
        ' both ends covers whole days. For a date D, the range becomes 'D 00:00' to 'D 23:59'.
        sqlSelect = sqlSelect & " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"
        If DueDateTo <> "" Then
            sqlSelect = sqlSelect & " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"
        End If
        If GroupId <> -1 Then
            sqlSelect = sqlSelect & " And CustomerGroupId = " & GroupId.ToString
        End If

        sqlSelect += " And InvoiceTypeId = 0 "
        ' ToOrderBy can throw here, so a bad sort argument fails before GetDataTable is called.
        sqlSelect = sqlSelect & " ORDER BY " & ToOrderBy(SortBy, SortMode)
        Return GetDataTable(sqlSelect)
    End Function

    Public Function GetInvoices(InvoiceIds As String) As DataTable
        Dim sqlSelect As String
        sqlSelect = "SELECT * FROM qryInvoicesPrintInvoice"
        ' The caller's id text is passed through ToIdList before being placed in the IN list. Only
        ' rows with InvoiceTypeId 0 are kept.
        sqlSelect = sqlSelect & " WHERE Invoice In (" & ToIdList(InvoiceIds) & ")"

        sqlSelect += " AND InvoiceTypeId = 0 "

        Return GetDataTable(sqlSelect)
    End Function

    ''' <summary>
    ''' Returns one order's adjustments together with the adjustment type name. The INNER JOIN drops
    ''' any adjustment whose AdjustmentTypeId has no row in tblMonetaryAdjustmentTypes.
    ''' </summary>
    Public Function GetOrderLinesAdjustments(OrderId As Integer) As DataTable
        Dim sqlSelect As String
        sqlSelect = "  Select tblOrdersAdjustments.OrderAdjustmentId, tblOrdersAdjustments.OrderId, tblOrdersAdjustments.AdjustmentTypeId, "
        sqlSelect &= " tblOrdersAdjustments.AdjustmentName, tblOrdersAdjustments.AdjustmentApplicationModeId, tblOrdersAdjustments.Value, "
        sqlSelect &= " tblOrdersAdjustments.Amount, tblOrdersAdjustments.SupplyChainRouteId, tblMonetaryAdjustmentTypes.Name"
        sqlSelect &= " FROM tblOrdersAdjustments INNER JOIN"
        sqlSelect &= " tblMonetaryAdjustmentTypes On tblOrdersAdjustments.AdjustmentTypeId = tblMonetaryAdjustmentTypes.MonetaryAdjustmentTypeId"
        sqlSelect &= " WHERE(OrderId = " & OrderId.ToString & " )"

        Return GetDataTable(sqlSelect)
    End Function

    ''' <summary>
    ''' Returns each line of one invoice with its order line's sequence number, price, amount and
    ''' slot. Because both joins are INNER, invoice lines without a matching invoice header or order
    ''' line are left out.
    ''' </summary>
    Public Function GetInvoicesLines(InvoiceId As Integer) As DataTable
        Dim sqlSelect As String
        sqlSelect = " SELECT "
        sqlSelect &= " tblOrderLines.ExternalSequenceNumber,"
        sqlSelect &= " tblInvoiceLines.* "
        sqlSelect &= " ,tblOrderLines.Price "
        sqlSelect &= " ,tblOrderLines.Amount "
        sqlSelect &= " ,tblOrderLines.slot"
        sqlSelect &= " FROM tblInvoiceLines  "
        sqlSelect &= " INNER JOIN tblInvoices ON tblInvoiceLines.Invoice = tblInvoices.Invoice"
        sqlSelect &= " INNER JOIN tblOrderLines On tblInvoiceLines.OrderLineId = tblOrderLines.LineId"
        sqlSelect = sqlSelect & " WHERE tblInvoices.Invoice = " & InvoiceId.ToString
        Return GetDataTable(sqlSelect)
    End Function

    ''' <summary>
    ''' Returns the summed QuantityAssigned, or 0 when the line has no rows. Any failure,
    ''' including a connection error or an Integer overflow in CInt, is raised to the caller,
    ''' so a failure is never mistaken for nothing assigned.
    ''' </summary>
    Public Function GetProductOrdeLineQuantityAssigned(OrderLineId As Integer) As Integer
        Dim sResult As String
        Dim cnNW As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim iQuantityAssigned As Integer
        Try
            cnNW.Open()

            cmd.Connection = cnNW

            cmd.CommandText = "Select ISNULL(SUM(QuantityAssigned),0) FROM tblorderLinesProducts WHERE LineId =" & OrderLineId.ToString

            ' CInt rounds a fractional sum to the nearest even integer at .5, so a total of 2.5
            ' becomes 2.
            iQuantityAssigned = CInt(cmd.ExecuteScalar())

        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its original stack trace. The Finally
            ' block still closes and disposes the connection and command first.
            Throw
        Finally
            cnNW.Close()
            cmd.Dispose()
            cnNW.Dispose()
        End Try

        Return iQuantityAssigned
    End Function

    ''' <summary>
    ''' Returns the purchase-side trail for one sales line: farm sub-lines, their product order
    ''' lines, the flower purchase orders and vendors, plus an optional standing order, shipment and
    ''' vendor country. The nested ON clauses bind inner joins first. The country/state branch and
    ''' the shipment branch are outer-joined, so a line with no shipment or no vendor state still
    ''' appears, with NULLs. A line with several shipment lines appears once per shipment line.
    ''' </summary>
    Public Function GetSaleOrderLineStatus(LineId As Integer) As DataTable
        Dim sqlSelect As String

        sqlSelect = " Select tblFarmLines.LineId, tblFlowerOrders.POId, tblFlowerOrders.RequestedToVendor, tblFlowerOrders.VendorStatusId, tblFlowerOrders.VendorStatus, "
        sqlSelect &= " tblFlowerOrderShipmentLines.FlowerOrderShipmentId, tblFarmLines.SubLineId, tblFlowerPurchaseStandingOrders.FlowerPurchaseStandingOrderId, "
        sqlSelect &= " tblProductOrderLines.Boxes, tblFlowerOrderShipments.AWBNumber, tblProductOrderLines.Reference, tblProductOrderLines.BoxesRequested, tblFlowerOrders.DueDate, tblVendors.Name, "
        sqlSelect &= " tblCountries.Name As Country "
        sqlSelect &= " FROM tblVendors INNER JOIN "
        sqlSelect &= " tblFlowerOrders INNER JOIN "
        sqlSelect &= " tblProductOrderLines On tblFlowerOrders.FlowerOrderId = tblProductOrderLines.FlowerOrderId INNER JOIN "
        sqlSelect &= " tblFarmLines On tblProductOrderLines.FarmSubLineId = tblFarmLines.SubLineId On tblVendors.VendorId = tblFlowerOrders.VendorId LEFT OUTER JOIN "
        sqlSelect &= " tblCountries RIGHT OUTER JOIN "
        ' tblCountries RIGHT JOIN tblStates keeps states without a country. That pair is then
        ' LEFT-joined to vendors on StateId, so Country is NULL whenever either link is missing.
        sqlSelect &= " tblStates On tblCountries.CountryId = tblStates.CountryId On tblVendors.StateId = tblStates.StateId LEFT OUTER JOIN "
        sqlSelect &= " tblFlowerPurchaseStandingOrders On "
        sqlSelect &= " tblFlowerOrders.FlowerPurchaseStandingOrderId = tblFlowerPurchaseStandingOrders.FlowerPurchaseStandingOrderId LEFT OUTER JOIN "
        sqlSelect &= " tblFlowerOrderShipmentLines RIGHT OUTER JOIN "
        sqlSelect &= " tblFlowerOrderShipments On tblFlowerOrderShipmentLines.FlowerOrderShipmentId = tblFlowerOrderShipments.FlowerOrderShipmentId On "
        sqlSelect &= " tblProductOrderLines.POLineId = tblFlowerOrderShipmentLines.POLineId "
        sqlSelect = sqlSelect & " WHERE tblFarmLines.LineId = " & LineId.ToString
        sqlSelect &= " ORDER BY tblFlowerOrders.POId ASC"

        Return GetDataTable(sqlSelect)
    End Function

    ''' <summary>
    ''' Returns production-planning lines, with distinct rows, for the filters given. CompanyId is
    ''' applied only when it is 0 or more, CustomerIds is skipped when it is "-1" or blank, and the
    ''' other id filters use -1 for off. CustomerIds and SearchText must not be Nothing, because
    ''' Trim is called on both unconditionally.
    ''' </summary>
    Public Function SearchPostHarvestPlanningOrders(CompanyId As Integer, CustomerIds As String, SalesPersonId As Integer, DueDateFrom As String, DueDateTo As String, SortBy As String, SortMode As String, SearchText As String, CustomerGroupId As Integer, salesProgramId As Integer) As DataTable
        Dim sqlSelect As String

        sqlSelect = " Select   Distinct  tblOrders.CustomerId, tblOrders.FinalCustomerId, tblOrders.PONumber, tblProductionPlanningOrderLines.Priority,tblProductionPlanningOrderLines.Units, "
        sqlSelect &= "               tblProductionPlanningOrderLines.Boxes, tblOrderLines.BoxCode, tblOrderLines.ExternalSequenceNumber As Item, tblOrderLines.Name, "
        sqlSelect &= "               tblOrderLines.Slot, tblOrderLines.VendorCode, tblCustomers.Name As Customer, tblCustomers_1.Name As FinalCustomer"
        sqlSelect &= "               ,tblProductionPlanningOrders.DatePlanned, tblOrderLinesProducts.RecipeId,tblProductionPlanningOrderLines.ProductionPlanningOrderLineId,tblProductionPlanningOrderLines.OrderLineId,tblOrderLinesProducts.QuantityProduced "
        sqlSelect &= "  FROM         tblOrders INNER JOIN"
        sqlSelect &= "              tblOrderLines On tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN"
        sqlSelect &= "              tblProductionPlanningOrderLines On tblOrderLines.LineId = tblProductionPlanningOrderLines.OrderLineId INNER JOIN"
        sqlSelect &= "              tblProductionPlanningOrders On "
        sqlSelect &= "              tblProductionPlanningOrderLines.ProductionPlanningOrderId = tblProductionPlanningOrders.ProductionPlanningOrderId INNER JOIN"
        sqlSelect &= "              tblCustomers On tblOrders.CustomerId = tblCustomers.CustomerId LEFT JOIN"
        sqlSelect &= "              tblCustomers As tblCustomers_1 On tblOrders.FinalCustomerId = tblCustomers_1.CustomerId LEFT JOIN "
        ' tblOrderLinesProducts is LEFT-joined, so a planning line without an order-line product
        ' still appears, with NULL RecipeId and QuantityProduced.
        sqlSelect &= "              tblOrderLinesProducts On tblProductionPlanningOrderLines.OrderLineProductId = tblOrderLinesProducts.OrderLineProductId  "


        ' Every result must have a positive Units value and a positive planning line id, whatever
        ' filters follow.
        sqlSelect &= " WHERE tblProductionPlanningOrderLines.Units>0 And  productionplanningorderlineId > 0 "
        If CompanyId > -1 Then
            sqlSelect = sqlSelect & " And tblOrders.CompanyId = " & CompanyId.ToString
        End If
        If CustomerIds <> "-1" And CustomerIds.Trim <> "" Then
            ' Only the Trim check guards this list. Any other text is handed to ToIdList for the
            ' IN clause.
            sqlSelect = sqlSelect & " And tblOrders.CustomerId In (" & ToIdList(CustomerIds) & ")"
        End If
        If CustomerGroupId <> -1 Then
            sqlSelect &= " And  tblCustomers.CustomerGroupId = " & CustomerGroupId.ToString
        End If
        If salesProgramId <> -1 Then
            sqlSelect &= " And tblOrders.SalesProgram = " & salesProgramId.ToString
        End If
        ' Unlike GetAllInvoices, the salesperson test here reads tblCustomers.SalespersonId,
        ' meaning the customer's salesperson, OR-ed with the tblCustomersAndUsers link.
        If SalesPersonId <> -1 Then
            sqlSelect = sqlSelect & " And ( tblCustomers.SalespersonId = " & SalesPersonId.ToString
            sqlSelect = sqlSelect & " Or tblOrders.CustomerId In (Select CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If
        ' These bounds compare DatePlanned to the raw strings with no time appended. An upper
        ' bound given as a bare date therefore stops at that day's midnight.
        sqlSelect = sqlSelect & " And  tblProductionPlanningOrders.DatePlanned >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then
            sqlSelect = sqlSelect & " AND  tblProductionPlanningOrders.DatePlanned <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            ' Quotes are doubled before the text goes into the LIKE patterns below. The same
            ' escaped text is also tried as an integer.
            SearchText = Replace(SearchText.Trim, "'", "''")
            sqlSelect &= " AND ( "
            ' Text that parses as an integer also matches tblOrders.InvoiceId exactly; parse
            ' failures are swallowed so only the LIKE tests remain. For example, "1234" adds
            ' "InvoiceId = 1234 OR" before the LIKE clauses, while "12a" adds only the LIKE
            ' clauses.
            Try
                Dim i As Integer = Integer.Parse(SearchText)
                sqlSelect = sqlSelect & " tblOrders.InvoiceId = " & i.ToString & " OR "
            Catch ex As Exception
            End Try
            sqlSelect = sqlSelect & " tblOrders.PONumber LIKE '%" & SearchText & "%' OR "
            sqlSelect = sqlSelect & " tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR "
            ' tblCustomers_1 comes from a LEFT JOIN, so its Name can be NULL. That LIKE then
            ' fails, but the other OR branches can still match the row.
            sqlSelect = sqlSelect & " tblCustomers_1.Name LIKE '%" & SearchText & "%' OR "
            sqlSelect = sqlSelect & " tblCustomers.Name LIKE '%" & SearchText & "%' OR "
            sqlSelect = sqlSelect & " tblOrderLines.Name LIKE '%" & SearchText & "%' OR "
            sqlSelect = sqlSelect & " tblOrderLines.VendorCode LIKE '%" & SearchText & "%'"
            sqlSelect &= " ) "
        End If
        sqlSelect = sqlSelect & " ORDER BY " & ToOrderBy(SortBy, SortMode)
        Return GetDataTable(sqlSelect)
    End Function

    ''' <summary>
    ''' Returns the distinct non-null SalesPerson values from tblOrders in SQL sort order. An empty
    ''' result gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetSalesPersonsFromOrders() As List(Of String)
        Dim dt As DataTable
        Dim sqlSelect As String
        Dim ListPersons As New List(Of String)
        sqlSelect = "SELECT Distinct SalesPerson FROM tblOrders order by SalesPerson"
        dt = GetDataTable(sqlSelect)
        If dt.Rows.Count = 0 Then

        Else

            For Each row As DataRow In dt.Rows
                ' NULL names are skipped rather than converted, since CStr on DBNull would throw.
                If Not row("SalesPerson") Is DBNull.Value Then ListPersons.Add(CStr(row("SalesPerson")))
            Next

        End If
        Return ListPersons
    End Function


    ''' <summary>
    ''' True when every line of the given order is a single-product line (see the batch below),
    ''' False otherwise, including when the order has no qualifying line at all.
    ''' </summary>
    Public Function ContainsOrderOnlyBulk(orderId As Integer) As Boolean

        Dim sqlSelect As String = ""
        ' One batch creates #TablaTemporal, fills it, queries it and drops it, so all steps run in
        ' the same session that owns the temp table. The insert keeps an (OrderId, LineId) pair
        ' only when the line's recipe joins to exactly one qryProductBoxesExplosion row in which
        ' TypeId, GradeId, ColorId and VarietyId are all non-null. A NULL in any of them makes the
        ' concatenation NULL, and COUNT skips it.
        sqlSelect = " create TABLE #TablaTemporal " & _
        " (" & _
        "  OrderId numeric(18,0) NULL," & _
        "   LineId numeric(18,0) NULL" & _
        "  )" & _
        "insert into #TablaTemporal " & _
        " SELECT tblOrderLines.OrderId, tblOrderLines.LineId   " & _
        " FROM tblOrderLines INNER JOIN qryProductBoxesExplosion ON tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId  " & _
        " WHERE OrderId IN (" & orderId.ToString & ")" & _
        " GROUP BY  OrderId, LineId " & _
        " HAVING COUNT(CAST(TypeId AS Varchar) + CAST(GradeId AS Varchar) + CAST(ColorId AS Varchar) + CAST(VarietyId AS Varchar))=1 " & _
        "SELECT COUNT(0)" & _
        " FROM tblOrders  " & _
        " INNER JOIN tblOrderlines ON tblOrders.OrderId= tblOrderlines.OrderId   " & _
        " LEFT OUTER JOIN #TablaTemporal ON tblOrderLines.LineId = #TablaTemporal.LineId   " & _
        " WHERE tblOrderLines.OrderId IN(SELECT DISTINCT OrderId FROM #TablaTemporal)" & _
        " AND tblOrderLines.OrderId IN (" & orderId.ToString & ")" & _
        "  GROUP BY tblOrders.OrderId " & _
        " HAVING COUNT(#TablaTemporal.OrderId)=COUNT(tblOrderLines.OrderId)  " & _
        "" & _
        " DROP TABLE #TablaTemporal"

        ' The final SELECT returns a row only if the order passes the HAVING test, where
        ' qualifying lines equal all lines. For example, an order with 4 lines all in the temp
        ' table yields 4 and returns True; with 3 of 4 lines qualifying, no row comes back.
        If GetScalar(sqlSelect) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object: either a DataTable of line details or
    ''' Nothing when no order qualifies.
    ''' </summary>
    Public Function GetMultidimensionOrderInfo(orderIds As String)
        Dim dtOrders As DataTable
        Dim sqlSelect As String = ""
        Dim OrderBulkIds As String = ""
        ' The converted list is reused in both IN clauses of the stage-one batch.
        orderIds = ToIdList(orderIds)
        ' Stage one builds the same temp table as ContainsOrderOnlyBulk, then returns the ids of
        ' orders whose line count equals their count of temp-table matches. The LEFT JOIN leaves
        ' unmatched lines with a NULL temp OrderId, so COUNT(#TablaTemporal.OrderId) falls short
        ' for any order with a non-qualifying line.
        sqlSelect = " create TABLE #TablaTemporal " & _
        " (" & _
        "  OrderId numeric(18,0) NULL," & _
        "   LineId numeric(18,0) NULL" & _
        "  )" & _
        "insert into #TablaTemporal " & _
        " SELECT tblOrderLines.OrderId, tblOrderLines.LineId   " & _
        " FROM tblOrderLines INNER JOIN qryProductBoxesExplosion ON tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId  " & _
        " WHERE OrderId IN (" & orderIds & ")" & _
        " GROUP BY  OrderId, LineId " & _
        " HAVING COUNT(CAST(TypeId AS Varchar) + CAST(GradeId AS Varchar) + CAST(ColorId AS Varchar) + CAST(VarietyId AS Varchar))=1 " & _
        "SELECT tblOrders.OrderId" & _
        " FROM tblOrders  " & _
        " INNER JOIN tblOrderlines ON tblOrders.OrderId= tblOrderlines.OrderId   " & _
        " LEFT OUTER JOIN #TablaTemporal ON tblOrderLines.LineId = #TablaTemporal.LineId   " & _
        " WHERE tblOrderLines.OrderId IN(SELECT DISTINCT OrderId FROM #TablaTemporal)" & _
        " AND tblOrderLines.OrderId IN (" & orderIds & ")" & _
        "  GROUP BY tblOrders.OrderId " & _
        " HAVING COUNT(#TablaTemporal.OrderId)=COUNT(tblOrderLines.OrderId)  " & _
        "" & _
        " DROP TABLE #TablaTemporal"

        dtOrders = GetDataTable(sqlSelect)
        ' Each id is followed by a comma. The Substring calls below drop the last one, so "12,15,"
        ' becomes "12,15".
        For Each row As DataRow In dtOrders.Rows
            OrderBulkIds &= row("OrderId").ToString() & ","
        Next

        If OrderBulkIds.Length > 0 Then
            ' Derived columns: TotalStems = Boxes*Bunches*StemsPerBunch and TotalBunches =
            ' Bunches*Boxes, so 2 boxes of 10 bunches at 25 stems give 500 and 20. Amount is
            ' Boxes*Pack*Price. For CustomerId 737 with a final customer that has a BilltoId,
            ' TaxId comes from that bill-to customer; otherwise it is the final customer's own
            ' TaxId. Orders of customer 737 whose final customer's BilltoId equals the TOP 1
            ' BilltoId from the tblcompanies/tblCustomers Alias join are excluded.
            sqlSelect = " SELECT tblOrderLines.CostUnit, tblOrderlines.LineId AS OrderLineId, YEAR(tblOrders.DueDate) Year, MONTH(tblOrders.Duedate) MONTH, tblOrderLines.Price, " & _
            " IntegrationCode, " & _
            " (Boxes * Bunches * StemsPerBunch) TotalStems, (Bunches * Boxes) TotalBunches, Case When tblOrders.CustomerId = 737 And " & _
            " (Select  BilltoId FROM tblCustomers WHERE customerId = tblOrders.finalcustomerid) Is Not NULL Then" & _
            " (Select TaxId FROM tblCustomers WHERE customerId = (Select BilltoId FROM tblCustomers WHERE customerId = tblOrders.finalcustomerid)) " & _
            " Else tblCustomers.TaxId End As TaxId, tblOrderLines.PackUnit,tblOrders.OrderId," & _
            " tblOrderlines.Boxes * tblOrderlines.Pack * tblOrderlines.Price Amount," & _
            " tblOrderlines.StemsReturned, tblOrderlines.DateReturned, tblOrderlines.LineId  " & _
            " FROM tblOrders  " & _
            " INNER JOIN tblOrderlines ON tblOrders.OrderId= tblOrderlines.OrderId " & _
            " LEFT JOIN tblCustomers  ON tblOrders.FinalCustomerId = tblCustomers.CustomerId" & _
            " WHERE tblOrderLines.OrderId IN (" & OrderBulkIds.Substring(0, OrderBulkIds.Length - 1) & ") " & _
            " And tblOrders.Orderid Not In  (Select tblOrders.Orderid" & _
            " FROM tblOrders " & _
            " INNER JOIN tblCustomers " & _
            " On tblOrders.FinalCustomerId = tblCustomers.CustomerId " & _
            " WHERE tblOrders.CustomerId = 737 And  " & _
            " tblOrders.Orderid In (" & OrderBulkIds.Substring(0, OrderBulkIds.Length - 1) & ")" & _
            " And tblCustomers.BilltoId = (Select TOP 1 BilltoId FROM tblcompanies INNER JOIN tblCustomers On tblcompanies.Alias = tblCustomers.Alias)" & _
            " ) ORDER BY tblOrders.OrderId ASC "

            dtOrders = GetDataTable(sqlSelect)
            Return dtOrders
        End If
        dtOrders = Nothing
        Return dtOrders
    End Function
    ''' <summary>
    ''' Runs the same stage one as GetMultidimensionOrderInfo, but its detail query keeps only the
    ''' customer-737 orders that the other method excludes, the ones matching the TOP 1 BilltoId. It
    ''' returns Nothing when stage one finds no order.
    ''' </summary>
    Public Function GetMultiTransferDimensionOrderInfo(orderIds As String)
        Dim dtOrders As DataTable
        Dim sqlSelect As String = ""
        Dim OrderBulkIds As String = ""
        orderIds = ToIdList(orderIds)
        sqlSelect = " create TABLE #TablaTemporal " & _
        " (" & _
        "  OrderId numeric(18,0) NULL," & _
        "   LineId numeric(18,0) NULL" & _
        "  )" & _
        "insert into #TablaTemporal " & _
        " SELECT tblOrderLines.OrderId, tblOrderLines.LineId   " & _
        " FROM tblOrderLines INNER JOIN qryProductBoxesExplosion ON tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId  " & _
        " WHERE OrderId IN (" & orderIds & ")" & _
        " GROUP BY  OrderId, LineId " & _
        " HAVING COUNT(CAST(TypeId AS Varchar) + CAST(GradeId AS Varchar) + CAST(ColorId AS Varchar) + CAST(VarietyId AS Varchar))=1 " & _
        "SELECT tblOrders.OrderId" & _
        " FROM tblOrders  " & _
        " INNER JOIN tblOrderlines ON tblOrders.OrderId= tblOrderlines.OrderId   " & _
        " LEFT OUTER JOIN #TablaTemporal ON tblOrderLines.LineId = #TablaTemporal.LineId   " & _
        " WHERE tblOrderLines.OrderId IN(SELECT DISTINCT OrderId FROM #TablaTemporal)" & _
        " AND tblOrderLines.OrderId IN (" & orderIds & ")" & _
        "  GROUP BY tblOrders.OrderId " & _
        " HAVING COUNT(#TablaTemporal.OrderId)=COUNT(tblOrderLines.OrderId)  " & _
        "" & _
        " DROP TABLE #TablaTemporal"
        dtOrders = GetDataTable(sqlSelect)
        For Each row As DataRow In dtOrders.Rows
            OrderBulkIds &= row("OrderId").ToString() & ","
        Next

        If OrderBulkIds.Length > 0 Then
            'Ajuste temporal
            sqlSelect = " SELECT tblOrderLines.CostUnit, tblOrderlines.LineId AS OrderLineId, YEAR(tblOrders.DueDate) Year, MONTH(tblOrders.Duedate) MONTH, tblOrderLines.Price, " & _
             " IntegrationCode, " & _
             " (Boxes * Bunches * StemsPerBunch) TotalStems, (Bunches * Boxes) TotalBunches, Case When tblOrders.CustomerId = 737 And " & _
             " (Select  BilltoId FROM tblCustomers WHERE customerId = tblOrders.finalcustomerid) Is Not NULL Then" & _
             " (Select TaxId FROM tblCustomers WHERE customerId = (Select BilltoId FROM tblCustomers WHERE customerId = tblOrders.finalcustomerid)) " & _
             " Else (Select TaxId FROM tblCustomers WHERE customerId =tblCustomers.BilltoId) End As TaxId, tblOrderLines.PackUnit,tblOrders.OrderId," & _
             " tblOrderlines.Boxes * tblOrderlines.Pack * tblOrderlines.Price Amount," & _
             " tblOrderlines.StemsReturned, tblOrderlines.DateReturned, tblOrderlines.LineId," & _
        " (SELECT alias from tblCustomers WHERE customerId = tblOrders.finalcustomerid) + '01' AS Cellar " & _
        " FROM tblOrders  " & _
             " INNER JOIN tblOrderlines ON tblOrders.OrderId= tblOrderlines.OrderId " & _
             " LEFT JOIN tblCustomers  ON tblOrders.FinalCustomerId = tblCustomers.CustomerId" & _
             " WHERE tblOrders.Orderid " & _
        " IN " & _
        " (Select tblOrders.Orderid" & _
        " FROM tblOrders " & _
        " INNER JOIN tblCustomers " & _
        " On tblOrders.FinalCustomerId = tblCustomers.CustomerId " & _
        " WHERE tblOrders.CustomerId = 737 And  " & _
        " tblOrders.Orderid IN (" & OrderBulkIds.Substring(0, OrderBulkIds.Length - 1) & ")" & _
        " And tblCustomers.BilltoId = (Select TOP 1 BilltoId FROM tblcompanies INNER JOIN tblCustomers On tblcompanies.Alias = tblCustomers.Alias)" & _
        " ) ORDER BY tblOrders.OrderId ASC "
            dtOrders = GetDataTable(sqlSelect)
            Return dtOrders
        End If
        dtOrders = Nothing
        Return dtOrders
    End Function


    ''' <summary>
    ''' Obtiene las ordenes con cajas que provienen de una orden a granel y que no deberan de ser facturadas para el cliente 737
    ''' </summary>
    Public Function GetSAGOrderInfo(orderIds As String)
        Dim dtOrders As DataTable
        Dim sqlSelect As String = ""
        Dim OrderBulkIds As String = ""
        orderIds = ToIdList(orderIds)
        sqlSelect = " create TABLE #TablaTemporal " & _
        " (" & _
        "  OrderId numeric(18,0) NULL," & _
        "   LineId numeric(18,0) NULL" & _
        "  )" & _
        "insert into #TablaTemporal " & _
        " Select tblOrderLines.OrderId, tblOrderLines.LineId   " & _
        " FROM tblOrderLines INNER JOIN qryProductBoxesExplosion On tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId  " & _
        " WHERE OrderId In (" & orderIds & ")" & _
        " GROUP BY  OrderId, LineId " & _
        " HAVING COUNT(CAST(TypeId As Varchar) + CAST(GradeId As Varchar) + CAST(ColorId As Varchar) + CAST(VarietyId As Varchar))=1 " & _
        "Select tblOrders.OrderId" & _
        " FROM tblOrders  " & _
        " INNER JOIN tblOrderlines On tblOrders.OrderId= tblOrderlines.OrderId   " & _
        " LEFT OUTER JOIN #TablaTemporal On tblOrderLines.LineId = #TablaTemporal.LineId   " & _
        " WHERE tblOrderLines.OrderId In(Select DISTINCT OrderId FROM #TablaTemporal)" & _
        " And tblOrderLines.OrderId In (" & orderIds & ")" & _
        "  GROUP BY tblOrders.OrderId " & _
        " HAVING COUNT(#TablaTemporal.OrderId)=COUNT(tblOrderLines.OrderId)  " & _
        "" & _
        " DROP TABLE #TablaTemporal"
        ' Stage one is identical to the other bulk methods. Its OrderId column feeds the comma
        ' list built below.
        dtOrders = GetDataTable(sqlSelect)
        For Each row As DataRow In dtOrders.Rows
            OrderBulkIds &= row("OrderId").ToString() & ","
        Next
        If OrderBulkIds.Length > 0 Then
            'Ajuste temporal
            sqlSelect = "SELECT tblOrderLines.CostUnit,tblOrderLines.StemsPerBunch, tblOrders.Orderid,tblOrders.Duedate,tblOrderLines.PullDate, " & _
            " CASE WHEN tblOrders.CustomerId = 737 AND " & _
            " (SELECT  BilltoId FROM tblCustomers WHERE customerId = tblOrders.finalcustomerid) IS NOT NULL THEN" & _
            " (SELECT TaxId FROM tblCustomers " & _
            " WHERE customerId = (SELECT BilltoId FROM tblCustomers WHERE customerId = tblOrders.finalcustomerid)) " & _
            " ELSE tblCustomers.TaxId END AS TaxId, " & _
            " tblCustomers.ApplyTax," & _
            " tblOrderLines.CurrencyCode, " & _
            " tblorderLines.StemsReturned, tblOrderLines.DateReturned, tblOrderLines.ExchangeRate, CASE WHEN ISNULL(datevoided,0)=0 THEN 'N' ELSE 'S' END Voided, tblCustomers.PaymentConditionId," & _
            " (tblorderLines.Bunches * tblorderLines.Boxes)- (ROUND (tblorderLines.StemsReturned /tblorderLines.StemsPerBunch,0) ) AS TotalBunches," & _
            " (tblorderLines.Boxes * tblorderLines.Bunches * tblorderLines.StemsPerBunch)-tblorderLines.StemsReturned AS TotalStems ,  tblOrderLines.PackUnit,tblOrderLines.Price, " & _
            " ISNULL(tblOrderLines.IntegrationCode,SUBSTRING(tblOrderLines.vendorcode,1,4)) AS  FlowerStandardCode, tblCustomers.IsPartner, " & _
            " qryStates.CountryCode,tblOrderLines.RecipeId, 0 IsCombo " & _
            " FROM tblOrders" & _
            " INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId " & _
            " LEFT JOIN tblCustomers  ON tblOrders.FinalCustomerId = tblCustomers.CustomerId" & _
            " LEFT JOIN qryStates  ON tblCustomers.StateId = qryStates.StateId" & _
            " INNER JOIN qryProductBoxesExplosion ON tblOrderlines.RecipeId = " & _
            " qryProductBoxesExplosion.ProductBoxId  " & _
            " WHERE tblOrders.Orderid IN (" & OrderBulkIds.Substring(0, OrderBulkIds.Length - 1) & ") " & _
            " AND  tblOrders.Orderid NOT IN " & _
            " (SELECT tblOrders.Orderid FROM tblOrders " & _
            " INNER JOIN tblCustomers " & _
            " ON tblOrders.FinalCustomerId = tblCustomers.CustomerId " & _
            " WHERE tblOrders.CustomerId = 737 AND  " & _
            " tblOrders.Orderid IN (" & OrderBulkIds.Substring(0, OrderBulkIds.Length - 1) & ") AND tblCustomers.BilltoId = (SELECT TOP 1 BilltoId" & _
            " FROM tblcompanies INNER JOIN tblCustomers ON tblcompanies.Alias = tblCustomers.Alias)" & _
            " ) ORDER BY tblOrders.OrderId ASC"

            ' This detail query passes 700 as the second argument to GetDataTable, while the
            ' stage-one query uses the one-argument form.
            dtOrders = GetDataTable(sqlSelect, 700)
            Return dtOrders
        End If
        dtOrders = Nothing
        Return dtOrders
    End Function

    ''' <summary>
    ''' Same stage one as GetSAGOrderInfo, but the detail query has no customer-737 exclusion and
    ''' keeps only lines with StemsReturned greater than 0. It returns Nothing when no order
    ''' qualifies.
    ''' </summary>
    Public Function GetTemporalSAGOrderInfo(orderIds As String)
        Dim dtOrders As DataTable
        Dim sqlSelect As String = ""
        Dim OrderBulkIds As String = ""
        orderIds = ToIdList(orderIds)
        sqlSelect = " create TABLE #TablaTemporal " & _
        " (" & _
        "  OrderId numeric(18,0) NULL," & _
        "   LineId numeric(18,0) NULL" & _
        "  )" & _
        "insert into #TablaTemporal " & _
        " Select tblOrderLines.OrderId, tblOrderLines.LineId " & _
        " FROM tblOrderLines INNER JOIN qryProductBoxesExplosion On tblOrderLines.RecipeId = qryProductBoxesExplosion.ProductBoxId  " & _
        " WHERE OrderId In (" & orderIds & ")" & _
        " GROUP BY  OrderId, LineId " & _
        " HAVING COUNT(CAST(TypeId As Varchar) + CAST(GradeId As Varchar) + CAST(ColorId As Varchar) + CAST(VarietyId As Varchar))=1 " & _
        "Select tblOrders.OrderId" & _
        " FROM tblOrders  " & _
        " INNER JOIN tblOrderlines On tblOrders.OrderId= tblOrderlines.OrderId   " & _
        " LEFT OUTER JOIN #TablaTemporal On tblOrderLines.LineId = #TablaTemporal.LineId   " & _
        " WHERE tblOrderLines.OrderId In(Select DISTINCT OrderId FROM #TablaTemporal)" & _
        " And tblOrderLines.OrderId In (" & orderIds & ")" & _
        "  GROUP BY tblOrders.OrderId " & _
        " HAVING COUNT(#TablaTemporal.OrderId)=COUNT(tblOrderLines.OrderId)  " & _
        "" & _
        " DROP TABLE #TablaTemporal"
        dtOrders = GetDataTable(sqlSelect)
        For Each row As DataRow In dtOrders.Rows
            OrderBulkIds &= row("OrderId").ToString() & ","
        Next
        If OrderBulkIds.Length > 0 Then
            'Ajuste temporal
            sqlSelect = "SELECT tblOrderLines.CostUnit,tblOrderLines.StemsPerBunch, tblOrders.Orderid,tblOrders.Duedate,tblOrderLines.PullDate,tblCustomers.TaxId, tblCustomers.ApplyTax, " & _
            " tblOrderLines.CurrencyCode, tblorderLines.StemsReturned, tblOrderLines.DateReturned, tblOrderLines.ExchangeRate, CASE WHEN ISNULL(datevoided,0)=0 THEN 'N' ELSE 'S' END Voided, tblCustomers.PaymentConditionId, " & _
            " (Bunches * Boxes) TotalBunches, CAST(-tblOrderLines.StemsReturned AS DECIMAL(28,8)) AS TotalStems, tblOrderLines.PackUnit,tblOrderLines.Price, " & _
            " dbo.GetFlowerGradeCode(qryProductBoxesExplosion.GradeId) AS FlowerGradeStandardCode," & _
            " dbo.GetFlowerColorCode(qryProductBoxesExplosion.ColorId) as FlowerColorStandardCode, " & _
            " dbo.GetFlowerVarietyCode (qryProductBoxesExplosion.VarietyId) as FlowerVarietyStandardCode," & _
            " dbo.GetFlowerTypeCode(qryProductBoxesExplosion.TypeId) as FlowerTypeStandardCode,  " & _
            " dbo.GetFlowersDictionaryFlowerCode('QN','COMM', qryProductBoxesExplosion.TypeId, qryProductBoxesExplosion.GradeId, qryProductBoxesExplosion.ColorId, qryProductBoxesExplosion.VarietyId) AS  FlowerStandardCode, qryProductBoxesExplosion.TypeId,qryProductBoxesExplosion.GradeId,qryProductBoxesExplosion.ColorId,qryProductBoxesExplosion.VarietyId," & _
            " dbo.tblOrderlines.Boxes * dbo.tblOrderlines.Pack * dbo.tblOrderlines.Price Amount, " & _
            " tblCustomers.IsPartner,qryStates.CountryCode,tblOrderLines.RecipeId, 0 IsCombo " & _
            " FROM tblOrders" & _
            " INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId " & _
            " LEFT JOIN tblCustomers  ON tblOrders.FinalCustomerId = tblCustomers.CustomerId" & _
            " LEFT JOIN qryStates  ON tblCustomers.StateId = qryStates.StateId" & _
            " INNER JOIN qryProductBoxesExplosion ON tblOrderlines.RecipeId = " & _
            " qryProductBoxesExplosion.ProductBoxId  " & _
            " WHERE tblOrders.Orderid IN (" & OrderBulkIds.Substring(0, OrderBulkIds.Length - 1) & ") AND tblorderLines.StemsReturned > 0" & _
            " ORDER BY tblOrders.OrderId ASC"

            dtOrders = GetDataTable(sqlSelect)
            Return dtOrders
        End If
        dtOrders = Nothing
        Return dtOrders
    End Function
    ''' <summary>
    ''' The week text passes through ToIdList and filters qryEstimatesAnalysis by Week. The query is
    ''' held in an Object and converted back with CStr.
    ''' </summary>
    Public Function GetEstimateAnalysis(Weeks As String) As DataTable
        Dim ssql As Object = " SELECT * FROM qryEstimatesAnalysis " & _
          " WHERE Week in " & _
          " ( " & ToIdList(Weeks) & ")"
        Return GetDataTable(CStr(ssql))
    End Function

    ''' <summary>
    ''' WeekType is compared case-sensitively, so only the exact text "VendorWeek" filters on
    ''' VendorWeekId; any other value filters on WeekId. Both branches add VendorWeekId under the
    ''' alias VendorWeek. A Nothing WeekType throws when Equals is called on it.
    ''' </summary>
    Public Function GetSalesFlowerNeeds(Weeks As String, WeekType As String) As DataTable
        Dim sWeekType As String = " WeekId "
        Dim ssql As Object = ""
        Weeks = ToIdList(Weeks)
        If WeekType.Equals("VendorWeek") Then
            ssql = " SELECT  *, VendorWeekId AS VendorWeek FROM [qryPBSOPivotReport] " & _
            " WHERE  VendorWeekId in " & _
            " ( " & Weeks & ")"
        Else
            ssql = " SELECT  *, VendorWeekId AS VendorWeek FROM [qryPBSOPivotReport] " &
            " WHERE  WeekId in " &
            " ( " & Weeks & ")"
        End If
        ' Passes 300 as the second argument to GetDataTable along with the selected query.
        Return GetDataTable(CStr(ssql), 300)
    End Function

End Class
