Imports JalriNo.DataAccess.Products
Imports JalriNo.Enums


Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon


#Region "tblFlowerOrders"

    'Get Flower Orders and the boxes added to the same PO
    Public Function GetProductOrdersAndBoxes(OrderIds As String, POType As POTypes, VendorId As Integer, DueDateFrom As String, DueDateTo As String) As DataTable
        ' Lists purchase orders with their total boxes, one row per order. The INNER JOIN to
        ' tblProductOrderLines drops orders that have no lines. The lower due-date bound is always
        ' applied; PO type, PO ids, upper due date and vendor are optional filters that are added
        ' only when given.
        Dim strSQL As String


        ' Each column here that is not an aggregate is repeated in the GROUP BY below. A column
        ' added to this SELECT must be added there too, or SQL Server rejects the query.
        strSQL = " SELECT  dbo.tblFlowerOrders.FlowerOrderId, dbo.tblFlowerOrders.POId, dbo.tblFlowerOrders.CompanyId, dbo.tblFlowerOrders.VendorId, "
        strSQL = strSQL & " dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrders.DueDate, dbo.tblFlowerOrders.Comments, dbo.tblFlowerOrders.TimeRequired, "
        strSQL = strSQL & " dbo.tblFlowerOrders.DateCreated, dbo.tblFlowerOrders.CreatedBy, dbo.tblVendors.Name AS Vendor, dbo.tblFlowerOrders.DateReceived, "
        strSQL = strSQL & " dbo.tblFlowerOrders.POType, dbo.tblFlowerOrders.WeekId, dbo.tblFlowerOrders.ShipToId, dbo.tblFlowerOrders.DateClosed, "
        strSQL = strSQL & " ISNULL(SUM(dbo.tblProductOrderLines.Boxes), 0) AS TotalBoxes, tblFlowerOrders.RelatedOrderId, tblFlowerOrders.FlowerOrderShipmentId, "
        strSQL = strSQL & " tblGlobalCompanies.Name AS SentTo, tblFlowerOrderShipments.ShipmentDate, tblFlowerOrders.DateTransferred"
        strSQL = strSQL & " FROM dbo.tblFlowerOrders INNER JOIN"
        strSQL = strSQL & " dbo.tblProductOrderLines ON dbo.tblFlowerOrders.FlowerOrderId = dbo.tblProductOrderLines.FlowerOrderId LEFT OUTER JOIN"
        strSQL = strSQL & " dbo.tblVendors ON dbo.tblFlowerOrders.VendorId = dbo.tblVendors.VendorId LEFT OUTER JOIN tblGlobalCompanies ON "
        strSQL = strSQL & " tblFlowerOrders.SentToCompanyId = tblGlobalCompanies.GlobalCompanyId LEFT OUTER JOIN tblFlowerOrderShipments ON "
        strSQL = strSQL & " tblFlowerOrders.FlowerOrderShipmentId = tblFlowerOrderShipments.FlowerOrderShipmentId "
        ' DueDateFrom is expected as date text without a time; " 00:00" is appended so the first
        ' day counts from midnight. Single quotes are doubled so the literal stays closed.
        strSQL = strSQL & " WHERE DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

        ' Bought maps to stored POType 0 and Sold to 1. Any other POTypes value adds no filter, so
        ' both kinds are returned.
        If POType = POTypes.Bought Then
            strSQL = strSQL & " AND dbo.tblFlowerOrders.POType = 0"
        ElseIf POType = POTypes.Sold Then
            strSQL = strSQL & " AND dbo.tblFlowerOrders.POType = 1"
        End If

        ' An empty OrderIds string means no PO filter; otherwise the text goes through IdList
        ' before being placed inside IN (...).
        If OrderIds <> "" Then
            strSQL = strSQL & " AND dbo.tblFlowerOrders.POId IN (" & IdList(OrderIds) & ")"
        End If

        ' The upper bound is optional. " 23:59" lets orders due on the last day pass, for example
        ' DueDateTo "2024-03-05" keeps an order due that day at 18:00.
        If DueDateTo <> "" Then
            strSQL = strSQL & " AND dbo.tblFlowerOrders.DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"
        End If

        ' -1 is the "any vendor" value.
        If VendorId <> -1 Then
            strSQL = strSQL & " AND dbo.tblFlowerOrders.VendorId = " & VendorId.ToString
        End If
        ' Grouping is by every order, vendor, company and shipment column, so SUM(Boxes) totals
        ' the lines of each order without repeating order rows.
        strSQL = strSQL & " GROUP BY dbo.tblFlowerOrders.FlowerOrderId, dbo.tblFlowerOrders.POId, dbo.tblFlowerOrders.CompanyId, dbo.tblFlowerOrders.VendorId, "
        strSQL = strSQL & " dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrders.DueDate, dbo.tblFlowerOrders.Comments, dbo.tblFlowerOrders.TimeRequired, "
        strSQL = strSQL & " dbo.tblFlowerOrders.DateCreated, dbo.tblFlowerOrders.CreatedBy, dbo.tblVendors.Name, dbo.tblFlowerOrders.DateReceived, "
        strSQL = strSQL & " dbo.tblFlowerOrders.POType, dbo.tblFlowerOrders.WeekId, dbo.tblFlowerOrders.ShipToId, dbo.tblFlowerOrders.DateClosed, tblFlowerOrders.RelatedOrderId, tblFlowerOrders.FlowerOrderShipmentId, "
        strSQL = strSQL & " tblGlobalCompanies.Name, tblFlowerOrderShipments.ShipmentDate, tblFlowerOrders.DateTransferred"
        strSQL = strSQL & " ORDER BY dbo.tblFlowerOrders.FlowerOrderId"

        Return Me.GetDataTable(strSQL)
    End Function

#End Region


#Region "SYNEVEL Orders Section"


    'Funciones para recuperar y actualizar los datos Orders

    Public Function GetOrdersAndFarmLines(CustomerIds As String,
                                  SalesProgram As Integer, DateFrom As DateTime, DateTo As DateTime,
                                  SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Searches sale orders by due-date range, with an optional customer list and an optional
        ' sales program. TotalBoxes has no IsNull, so it is NULL for an order without lines.
        ' TotalFarmBoxes counts boxes already placed with farms through the order's LineIds, and
        ' is 0 when there are none.
        strSQL = "  SELECT OrderId, tblOrders.CustomerId, InvoiceId, tblCustomers.Name, PONumber, DueDate, SalesProgram, "
        strSQL &= "  TotalBoxes = (SELECT SUM(Boxes) FROM tblOrderLines WHERE OrderId = tblOrders.OrderId), "
        strSQL &= "  TotalFarmBoxes = (SELECT IsNull(SUM(Boxes),0) FROM tblFarmLines WHERE LineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = tblOrders.OrderId))"
        strSQL &= " FROM tblOrders INNER JOIN tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId"

        ' Dates are formatted as yyyyMMdd with the invariant culture, so the SQL literal does not
        ' change with the machine's regional settings. 00:00 and 23:59 make both end days
        ' inclusive.
        strSQL &= " WHERE (DueDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00') "
        strSQL &= "  AND (DueDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') "

        ' Unlike the PO method above, the "all customers" marker here is the string "-1", not an
        ' empty string.
        If CustomerIds <> "-1" Then
            strSQL &= " AND tblOrders.CustomerId IN (" & IdList(CustomerIds) & ") "
        End If

        ' -1 means no sales-program filter.
        If SalesProgram <> -1 Then
            strSQL &= " AND tblOrders.SalesProgram = " & SalesProgram.ToString
        End If
        ' BuildOrderByClause supplies the ORDER BY text from the caller's column and direction.
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function


    Public Function GetOrdersAndFarmLines(PONumber As String, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Gives the same columns as the date-range overload, selected by a partial PO number
        ' instead.
        strSQL = "  SELECT OrderId, tblOrders.CustomerId, InvoiceId, tblCustomers.Name, PONumber, DueDate, SalesProgram, "
        strSQL &= "  TotalBoxes = (SELECT SUM(Boxes) FROM tblOrderLines WHERE OrderId = tblOrders.OrderId), "
        strSQL &= "  TotalFarmBoxes = (SELECT IsNull(SUM(Boxes),0) FROM tblFarmLines WHERE LineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = tblOrders.OrderId))"
        strSQL &= " FROM tblOrders INNER JOIN tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId"

        ' The PO text is matched anywhere in PONumber. Only quotes are doubled, so a % or _ in the
        ' input still acts as a LIKE wildcard.
        strSQL &= " WHERE PONumber LIKE '%" & Replace(PONumber, "'", "''") & "%' "

        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function

    Public Function GetOrdersAndFarmLines(InvoiceId As Integer, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Gives the same columns as the other GetOrdersAndFarmLines overloads, for every order on
        ' one invoice.
        strSQL = "  SELECT OrderId, tblOrders.CustomerId, InvoiceId, tblCustomers.Name, PONumber, DueDate, SalesProgram, "
        strSQL &= "  TotalBoxes = (SELECT SUM(Boxes) FROM tblOrderLines WHERE OrderId = tblOrders.OrderId), "
        strSQL &= "  TotalFarmBoxes = (SELECT IsNull(SUM(Boxes),0) FROM tblFarmLines WHERE LineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = tblOrders.OrderId))"
        strSQL &= " FROM tblOrders INNER JOIN tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId"

        strSQL &= " WHERE InvoiceId = " & InvoiceId.ToString

        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function

    Public Function GetOrderLinesAndFarmLines(OrderId As Integer, GroupColumns As String, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Returns one row per order line. FarmBoxes is the number of that line's boxes already
        ' assigned to farm lines, 0 when none, so Boxes minus FarmBoxes is what still has to be
        ' sourced.
        strSQL = " SELECT LineId, ProductId, RecipeId, VendorCode, Slot, Name, BoxCode, Boxes, Pack, PackUnit, Price, "
        strSQL &= " FarmBoxes = (SELECT IsNull(SUM(Boxes),0) FROM tblFarmLines WHERE LineId = tblOrderLines.LineId)"
        strSQL &= " FROM tblOrderLines "

        strSQL &= " WHERE OrderId = " & OrderId.ToString
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function


    Public Sub GetOrderFarmBoxesPending(OrderId As Integer, ByRef BoxesPending As Integer, ByRef BoxesOver As Integer)
        Dim strSQL As String
        Dim dtResults As DataTable

        strSQL = "  SELECT "
        ' For each line of the order, BoxesPending is ordered boxes minus boxes already on farm
        ' lines. The result can be negative when farms were given more than was ordered.
        strSQL &= " BoxesPending = Boxes - (SELECT IsNull(SUM(Boxes),0) FROM tblFarmLines WHERE LineId = tblOrderLines.LineId)"
        strSQL &= " FROM tblOrderLines "

        strSQL &= " WHERE OrderId = " & OrderId.ToString
        dtResults = GetDataTable(strSQL)

        ' Both ByRef outputs are reset first, so values the caller passed in never carry over into
        ' the totals.
        BoxesPending = 0
        BoxesOver = 0

        ' Positive remainders add to BoxesPending and negative ones add, as absolute values, to
        ' BoxesOver; zero is ignored. For line remainders 5, -2 and 0 the outputs are 5 pending
        ' and 2 over, so overages are not netted against shortfalls.
        For Each rw As DataRow In dtResults.Rows
            If rw("BoxesPending") > 0 Then
                BoxesPending += Math.Abs(Integer.Parse(rw("BoxesPending")))
            ElseIf rw("BoxesPending") < 0 Then
                BoxesOver += Math.Abs(Integer.Parse(rw("BoxesPending")))
            End If

        Next

    End Sub


    Public Function GetFarmOrders(InvoiceId As Integer, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Reads farm orders from the qryFarmOrdersLight view for one invoice, in the caller's sort
        ' order.
        strSQL = "  SELECT * "
        strSQL &= " FROM qryFarmOrdersLight "
        strSQL &= " WHERE InvoiceId = " & InvoiceId.ToString
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function

    Public Function GetFarmOrders(CustomerIds As String, VendorIds As String,
                                  SalesProgram As Integer, DueDateFrom As DateTime,
                                  DueDateTo As DateTime, OnlyPendingToExport As Boolean, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        strSQL = "  SELECT * "
        ' Boxes adds up the farm lines that belong to this row's farm order: same SequenceNumber
        ' and VendorId, and a LineId from the same sale order. IsNull turns "no farm lines" into
        ' 0.
        strSQL &= "  , Boxes = IsNull((SELECT SUM(Boxes) FROM tblFarmLines WHERE SequenceNumber = qryFarmOrdersLight.SequenceNumber"
        strSQL &= "              AND VendorId = qryFarmOrdersLight.VendorId "
        strSQL &= "              AND LineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = qryFarmOrdersLight.OrderId) ),0) "
        strSQL &= " FROM qryFarmOrdersLight "

        ' BETWEEN includes both ends. The times 00:00 and 23:59 on the invariant yyyyMMdd dates
        ' cover whole days.
        strSQL &= " WHERE (DueDate BETWEEN '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
        strSQL &= " AND '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
        ' The strings "-1" turn off the customer and vendor filters; any other value goes through
        ' IdList into an IN list.
        If CustomerIds <> "-1" Then
            strSQL &= " AND CustomerId IN (" & IdList(CustomerIds) & ") "
        End If
        If VendorIds <> "-1" Then
            strSQL &= " AND VendorId IN (" & IdList(VendorIds) & ") "
        End If

        If SalesProgram <> -1 Then
            strSQL &= " AND SalesProgram = " & SalesProgram.ToString
        End If
        ' Farm orders that have never been exported have a NULL DateExported, so this keeps only
        ' those.
        If OnlyPendingToExport = True Then
            strSQL &= " AND DateExported IS NULL "
        End If
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function


    Public Function GetSaleOrderFarmOrders(OrderId As Integer, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Returns every farm order header created from one sale order, whatever the vendor or
        ' sequence.
        strSQL = "  SELECT * FROM tblFarmOrders "

        strSQL &= " WHERE OrderId = " & OrderId.ToString
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function


    Public Function GetFarmOrder(OrderId As Integer, VendorId As Integer, SequenceNumber As Integer, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' A farm order is picked out by the three values together: sale order, vendor and sequence
        ' number. The same order and vendor can have several sequences.
        strSQL = "  SELECT * FROM tblFarmOrders "
        strSQL &= " WHERE VendorId = " & VendorId.ToString
        strSQL &= " AND SequenceNumber = " & SequenceNumber.ToString

        strSQL &= " AND OrderId = " & OrderId.ToString
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function

    Public Overloads Function GetFarmOrderLines(OrderId As Integer, VendorId As Integer, SequenceNumber As Integer, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String

        ' Farm lines do not hold OrderId themselves, so they are tied to the sale order through
        ' the LineIds of its tblOrderLines rows.
        strSQL = "  SELECT * FROM tblFarmLines "
        strSQL &= " WHERE VendorId = " & VendorId.ToString
        strSQL &= " AND SequenceNumber = " & SequenceNumber.ToString
        strSQL &= " AND LineId IN ( SELECT LineId FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & ")"
        strSQL &= BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)

    End Function


    Public Function GetLastFarmOrderLinesByRecipe(RecipeId As Integer, NumRows As Integer, bIsCombo As Boolean) As DataTable
        Dim strSQL As String


        strSQL = ""
        ' Returns the NumRows most recent farm order lines for a recipe, newest first by
        ' SubLineId.
        strSQL = "SELECT TOP(" & NumRows.ToString & ") * FROM qryFarmOrderLines"

        strSQL &= " WHERE RecipeId = " & RecipeId.ToString
        ' When bIsCombo is True, only rows with a component are returned. When it is False, rows
        ' are not filtered on ComponentId at all.
        If bIsCombo = True Then
            strSQL &= " AND ComponentId IS NOT NULL"
        End If
        strSQL &= " ORDER BY SubLineId DESC"

        Return GetDataTable(strSQL)

    End Function


#End Region


#Region "ProductOrderFarmOrderProcess"

    ''' <summary>
    ''' Works out, for a sale order, how many boxes each order line still needs from farms. It works
    ''' in two passes. First, lines are grouped by vendor code, box, pack, combo flag, pack units,
    ''' recipe and stems, and the net shortfall of each group is taken. Then that net figure is
    ''' handed out to the group's individual short lines. ConvertSaleToFarmOrder turns each
    ''' resulting row into one farm line.
    ''' </summary>
    Public Function GetFarmLinesPendingFromOrderLine(OrderId As Integer) As DataTable
        Dim strSQL As String
        Dim dtLinesPending As DataTable
        Dim dtFarmLinesPending As DataTable
        Dim dtOrderLines As DataTable
        Dim drFarmPending As DataRow
        Dim drOrderLine As DataRow
        Dim drAux As DataRow

        ' The result table is built in code rather than taken from a query, so that it holds only
        ' the distributed rows. Its column names are read by ConvertSaleToFarmOrder.
        dtFarmLinesPending = New DataTable

        dtFarmLinesPending.Columns.Add("LineId", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("OrderId", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("VendorCode", System.Type.GetType("System.String"))
        dtFarmLinesPending.Columns.Add("BoxCode", System.Type.GetType("System.String"))
        dtFarmLinesPending.Columns.Add("Pack", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("IsCombo", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("PackUnit", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("CustomerPackUnit", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("RecipeId", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("FarmBoxes", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("Boxes", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("BoxPrice", System.Type.GetType("System.Double"))
        dtFarmLinesPending.Columns.Add("FarmPack", System.Type.GetType("System.Int32"))
        dtFarmLinesPending.Columns.Add("PendingBoxes", System.Type.GetType("System.Int32"))

        Dim BoxesPendingInLine As Integer
        Dim OriginalBoxesPendingInLine As Integer
        Dim DistributedBoxes As Integer
        Dim LineId As String
        Dim PendingBoxes AS Integer

        strSQL = " SELECT OrderId, VendorCode, BoxCode, Pack, IsCombo, PackUnit, CustomerPackUnit, RecipeId "
        ' PendingBoxes is the group's net shortfall. Lines that were over-assigned lower it. For
        ' example, a line short by 4 and a line over by 1 give 3.
        strSQL &= ", FarmBoxes = SUM(FarmBoxes), Boxes = SUM(Boxes), PendingBoxes = SUM(Boxes - FarmBoxes) "
        ' BoxPrice here is a box-weighted average. For Price 0.5 × Pack 10 × 2 boxes and 0.6 × 10
        ' × 3 boxes it is (10 + 18) / 5 = 5.6.
        strSQL &= ", BoxPrice = SUM(Price*Pack*Boxes)/SUM(Boxes), MAX(LineId) AS LineId, '' AS Slot "
        ' When the customer's pack unit is 1, combos are packed by Stems; otherwise the farm pack
        ' is the line Pack. Stems is in the GROUP BY so this expression can be used.
        strSQL &= ", FarmPack = CASE WHEN CustomerPackUnit = 1 THEN (CASE WHEN IsCombo = 0 THEN Pack ELSE Stems END) ELSE Pack END "
        strSQL &= " FROM qryOrderLinesFarmLines WHERE OrderId = " & OrderId.ToString
        strSQL &= " GROUP BY Orderid, VendorCode, BoxCode, Pack, IsCombo, PackUnit, CustomerPackUnit, RecipeId, Stems "
        ' Groups whose farm boxes already cover or exceed the ordered boxes are left out, so every
        ' group handled below has a positive net shortfall.
        strSQL &= " HAVING (SUM(Boxes) > SUM(FarmBoxes))"
        dtLinesPending = GetDataTable(strSQL)

        For Each drOrderLine In dtLinesPending.Rows

            PendingBoxes = drOrderLine("PendingBoxes")
            OriginalBoxesPendingInLine = drOrderLine("PendingBoxes")

            ' The second pass reads the group's individual lines that are still short.
            ' BoxesPendingInLine is computed for each line, and BoxPrice is that line's own Price
            ' × Pack.
            strSQL = " SELECT LineId, Slot, BoxesPendingInLine = (Boxes-FarmBoxes), Boxes, FarmBoxes "
            strSQL &= "  , BoxPrice = (Price*Pack) "
            strSQL &= "  , FarmPack = CASE WHEN CustomerPackUnit = 1 THEN (CASE WHEN IsCombo = 0 THEN Pack ELSE Stems END) ELSE Pack END"
            strSQL &= "  , OrderId, VendorCode, BoxCode, Pack, IsCombo, PackUnit, CustomerPackUnit, RecipeId "
            strSQL &= " FROM qryOrderLinesFarmLines "
            strSQL &= " WHERE Boxes > FarmBoxes "
            strSQL &= "  AND OrderId = " & OrderId.ToString
            ' A NULL vendor code must be matched with IS NULL, because "= NULL" matches no row.
            If drOrderLine("VendorCode") Is DBNull.Value Then
                strSQL &= "  AND VendorCode IS NULL "
            Else
                strSQL &= "  AND VendorCode = '" & drOrderLine("VendorCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            strSQL &= "  AND BoxCode = '" & drOrderLine("BoxCode").ToString.Trim.Replace("'", "''") & "'"
            strSQL &= "  AND Pack = " & drOrderLine("Pack").ToString.Trim
            strSQL &= "  AND IsCombo = " & drOrderLine("IsCombo").ToString.Trim
            strSQL &= "  AND PackUnit = " & drOrderLine("PackUnit").ToString.Trim
            strSQL &= "  AND RecipeId = " & drOrderLine("RecipeId").ToString.Trim
            ' The lines with the largest shortfall come first, so they are filled completely
            ' before smaller ones get anything.
            strSQL &= " ORDER BY BoxesPendingInLine DESC "

            dtOrderLines = GetDataTable(strSQL)

            For Each drAux In dtOrderLines.Rows
                DistributedBoxes = 0
                LineId = CInt(drAux("LineId"))


                BoxesPendingInLine = drAux("BoxesPendingInLine")

                drFarmPending = dtFarmLinesPending.NewRow

                drFarmPending("LineId") = LineId
                drFarmPending("OrderId") = drAux("OrderId")
                drFarmPending("VendorCode") = drAux("VendorCode")
                drFarmPending("BoxCode") = drAux("BoxCode")
                drFarmPending("Pack") = drAux("Pack")
                drFarmPending("IsCombo") = drAux("IsCombo")
                drFarmPending("PackUnit") = drAux("PackUnit")
                drFarmPending("CustomerPackUnit") = drAux("CustomerPackUnit")
                drFarmPending("RecipeId") = drAux("RecipeId")
                drFarmPending("FarmBoxes") = drAux("FarmBoxes")
                drFarmPending("Boxes") = drAux("Boxes")
                drFarmPending("BoxPrice") = drAux("BoxPrice")
                drFarmPending("FarmPack") = drAux("FarmPack")


                ' Once the group's total is used up the loop stops. The row prepared just above is
                ' then never added to the table.
                If PendingBoxes <= 0 Then
                    Exit For
                Else
                    ' The line gets the smaller of its own shortfall and what is left of the group
                    ' total. With a group total of 3 and lines short by 4 and 2, the first line
                    ' gets 3 and the second is skipped. This is how over-assigned lines in the
                    ' group reduce what is sent to farms.
                    If PendingBoxes >= BoxesPendingInLine Then
                        DistributedBoxes = BoxesPendingInLine
                    Else
                        DistributedBoxes = PendingBoxes
                    End If
                End If
                PendingBoxes = PendingBoxes - DistributedBoxes

                drFarmPending("PendingBoxes") = DistributedBoxes

                dtFarmLinesPending.Rows.Add(drFarmPending)
            Next

            ' Anything left over means the short lines could not take the group's net total, for
            ' example when the second query found no lines. The whole call then fails.
            If PendingBoxes <> 0 Then
                Throw New Exception("Error: There is a problem balancing boxes.")
            End If
        Next

        Return dtFarmLinesPending

    End Function

    ''' <summary>
    ''' Creates one farm order for a vendor from the unassigned boxes of a sale order. It returns 0
    ''' when nothing is pending. Otherwise, in one transaction, it inserts one tblFarmLines row per
    ''' pending line and then the tblFarmOrders header, returning the header insert's affected-row
    ''' count. Any error inside the transaction rolls everything back and returns -1.
    ''' </summary>
    Public Function ConvertSaleToFarmOrder(OrderId As Integer, VendorId As Integer, DueDate As DateTime, UserName As String) As Integer
        Dim sqlConnect As SqlClient.SqlConnection
        Dim sqlCommand As SqlClient.SqlCommand
        Dim sqlTrans As SqlClient.SqlTransaction
        Dim strSQL As String

        Dim dtOrderLinesFarmLinesPending As DataTable
        Dim drOrderLineFarmLinePending As DataRow
        Dim oDataManagerProducts As DataManagerProducts
        oDataManagerProducts = New DataManagerProducts(DbConnectionString)

        Dim Result As Integer = -1

        dtOrderLinesFarmLinesPending = GetFarmLinesPendingFromOrderLine(OrderId)

        ' Nothing pending means no connection is opened and no farm order is created.
        If dtOrderLinesFarmLinesPending.Rows.Count = 0 Then
            Return 0
        End If

        sqlConnect = New SqlClient.SqlConnection(DbConnectionString)

        sqlCommand = New SqlClient.SqlCommand

        Dim SequenceNumber As Integer

        Dim QtySequence As Integer = 0
        Dim Cost As Double = 0.0
        Dim FuelCostBox As Double = 0.0
        Dim VendorCode As String = ""
        Dim SleeveCode As String = ""

        ' Open is called before the Try, so a failure to connect reaches the caller as an
        ' exception instead of a -1 result.
        sqlConnect.Open()
        Try


            sqlTrans = sqlConnect.BeginTransaction

            sqlCommand.Connection = sqlConnect
            sqlCommand.CommandType = CommandType.Text
            sqlCommand.Transaction = sqlTrans

            SequenceNumber = 1
            QtySequence = 0
            Cost = 0.0
            FuelCostBox = 0.0
            VendorCode = ""
            SleeveCode = ""

            ' The new sequence is one more than the highest for this order and vendor, or 1 if
            ' there is none. Existing sequences 1 and 2 give 3. It is read inside the same
            ' transaction that inserts with it.
            strSQL = " SELECT IsNull(MAX(SequenceNumber),0) + 1 FROM tblFarmOrders  "
            strSQL = strSQL & " WHERE OrderId = " & OrderId.ToString
            strSQL = strSQL & " AND VendorId = " & VendorId.ToString
            sqlCommand.CommandText = strSQL
            SequenceNumber = sqlCommand.ExecuteScalar

            For Each drOrderLineFarmLinePending In dtOrderLinesFarmLinesPending.Rows
                ' The box type's fuel charge is taken off the box price before the unit cost is
                ' worked out. Any error reading it counts as no fuel charge.
                strSQL = " SELECT IsNull(FuelCharge,0) FROM tblBoxes  "
                strSQL = strSQL & " WHERE BoxCode = '" & drOrderLineFarmLinePending("BoxCode").ToString.Trim.Replace("'", "''") & "'"
                sqlCommand.CommandText = strSQL

                Try
                    FuelCostBox = sqlCommand.ExecuteScalar
                Catch ex As Exception
                    FuelCostBox = 0.0
                End Try


                ' Every pending row needs a vendor code, because it is stored as the farm line's
                ' ProductCode. A NULL code throws, which the outer Catch turns into a rollback and
                ' -1.
                If Not (drOrderLineFarmLinePending("VendorCode") Is DBNull.Value) Then
                    VendorCode = drOrderLineFarmLinePending("VendorCode").ToString.Trim
                Else
                    Throw New Exception("Error: Vendor code is NULL.")
                End If

                ' The default sleeve for this recipe and vendor is optional; an error reading it
                ' leaves the sleeve as an empty string.
                strSQL = " SELECT SleeveCode FROM tblDefaultVendorProductCodes  "
                strSQL = strSQL & " WHERE RecipeId = " & drOrderLineFarmLinePending("RecipeId").ToString
                strSQL = strSQL & " AND VendorId = " & VendorId.ToString
                sqlCommand.CommandText = strSQL

                Try
                    SleeveCode = sqlCommand.ExecuteScalar
                Catch ex As Exception
                    SleeveCode = ""
                End Try

                ' The farm line's Pack is the FarmPack from the pending row, and cost is spread
                ' over it. With BoxPrice 5.0, fuel 0.5 and FarmPack 10, Cost is (5.0 − 0.5) / 10 =
                ' 0.45 per unit.
                QtySequence = drOrderLineFarmLinePending("FarmPack")

                Cost = (drOrderLineFarmLinePending("BoxPrice") - FuelCostBox) / QtySequence

                ' Boxes is the share handed out by GetFarmLinesPendingFromOrderLine. The created,
                ' assigned and pre-booked stamps all get the same user and the server time.
                ' ComponentId and Comments are left NULL and RecipeDifferent is 0.
                strSQL = " INSERT INTO tblFarmLines "
                strSQL &= " (LineId, BoxCode, Boxes, Pack, Cost, ComponentId, VendorId, ProductCode, "
                strSQL &= "  SleeveCode, DateCreated, CreatedBy, DateAssigned, AssignedBy, "
                strSQL &= "  DatePreBooked, PreBookedBy, Comments, RecipeDifferent, SequenceNumber) "
                strSQL &= " VALUES "
                strSQL &= " (" & FormatSQLString(drOrderLineFarmLinePending("LineId")) & ","
                strSQL &= FormatSQLString(drOrderLineFarmLinePending("BoxCode")) & ","
                strSQL &= FormatSQLString(drOrderLineFarmLinePending("PendingBoxes")) & ","
                strSQL &= FormatSQLString(QtySequence) & ","
                strSQL &= FormatSQLString(Cost) & ","
                strSQL &= "NULL,"
                strSQL &= FormatSQLString(VendorId) & ","
                strSQL &= FormatSQLString(VendorCode) & ","
                strSQL &= FormatSQLString(SleeveCode) & ","
                strSQL &= "GETDATE(),"
                strSQL &= FormatSQLString(UserName) & ","
                strSQL &= "GETDATE(),"
                strSQL &= FormatSQLString(UserName) & ","
                strSQL &= "GETDATE(),"
                strSQL &= FormatSQLString(UserName) & ","
                strSQL &= "NULL,"
                strSQL &= "0,"
                strSQL &= FormatSQLString(SequenceNumber)
                strSQL &= " )"

                sqlCommand.CommandText = strSQL
                sqlCommand.ExecuteNonQuery()
            Next

            ' The header is inserted after its lines, with the sequence number shared by all of
            ' them and no Reference.
            strSQL = " INSERT INTO tblFarmOrders "
            strSQL &= " (OrderId, VendorId, Reference, SequenceNumber, DueDate) "
            strSQL &= " VALUES "
            strSQL &= " (" & OrderId.ToString & ","
            strSQL &= VendorId.ToString & ","
            strSQL &= " NULL,"
            strSQL &= SequenceNumber.ToString & ","
            strSQL &= FormatSQLString(DueDate)
            strSQL &= " )"

            sqlCommand.CommandText = strSQL
            Result = sqlCommand.ExecuteNonQuery()

            ' Commit happens only after every line and the header have been inserted, so a partial
            ' farm order is never kept.
            sqlTrans.Commit()
        Catch ex As Exception
            ' Any failure after the transaction starts, including a thrown vendor-code error,
            ' undoes all inserts of this call.
            sqlTrans.Rollback()
            Result = -1
        Finally
            ' The connection, transaction and command are released whether the call committed or
            ' rolled back.
            sqlConnect.Close()
            sqlTrans.Dispose()
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
        Return Result
    End Function


#End Region

#Region "ZALRINO_POLinesInvoiced"

    ''' <summary>
    ''' Returns the distinct values of one tblInvoicedPOLines column, for example to fill a filter
    ''' list. NULLs are shown as '-'. The column name is placed straight into the SQL text, so only
    ''' letters, digits, underscores and square brackets are accepted; anything else throws
    ''' ArgumentException before any query runs.
    ''' </summary>
    Public Function GetZALRINOInvoicedPOLinesFilterValues(Filter As String) As DataTable
        Dim strSQL As String

        If Not System.Text.RegularExpressions.Regex.IsMatch(Filter, "^[\w\[\]]+$") Then
            Throw New ArgumentException("Invalid filter column.", "Filter")
        End If
        strSQL = "SELECT DISTINCT ISNULL(" & Filter.ToString & ", '-') AS " & Filter
        strSQL &= " FROM tblInvoicedPOLines"
        strSQL &= " ORDER BY " & Filter.ToString

        Return GetDataTable(strSQL)

    End Function

    Public Function GetZALRINOInvoicedPOLinesFilterValues(Filter As String, ByVal SQLAlias As String) As DataTable
        Dim strSQL As String
        ' The column and the alias both go through SqlIdentifier before being placed in the text.
        ' The alias names the output column and is also what the result is sorted by.
        Filter = SqlIdentifier(Filter)
        SQLAlias = SqlIdentifier(SQLAlias)

        strSQL = "SELECT DISTINCT ISNULL(" & Filter.ToString & ", '-') AS " & SQLAlias
        strSQL &= " FROM tblInvoicedPOLines"
        strSQL &= " ORDER BY " & SQLAlias

        Return GetDataTable(strSQL)

    End Function


#End Region

End Class
