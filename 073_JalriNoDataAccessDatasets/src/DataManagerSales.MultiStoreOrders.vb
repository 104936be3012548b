' Compares a sales order's stored header and lines with edited values, and reads multi-store sales
' data for listing, grouping and paging. FillOrderChanges loads the saved order, its lines and its
' per-store lines, then passes each difference to AddOrderChange, which collects them in the
' caller's arrOrderChanges array. The multi-store functions build SQL over
' qryMultiStoreSalesLines, often left-joined to tblStoreOrders, and return the result of
' GetDataTable. Every ORDER BY clause is built by FormatOrderBy. HasStoreOrder and HasStoreInvoice
' each open and close their own connection to run one existence check.
Imports System.Data.SqlClient
Imports JalriNo.Edi.DataAccess
Imports GS1JalriNo
Imports JalriNo.BusinessEntities
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.GS1.Controller
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports JalriNo.General.DataAccess


Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Entries are added in a fixed order: header fields first, then each field of each line, then
    ''' per-store box counts. Lines are matched by position, so row i of dtProducts must describe
    ''' the same line as row i of GetOrderLines(OrderId), and dtProducts needs at least as many
    ''' rows.
    ''' </summary>
    Private Sub FillOrderChanges(ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer, ByVal SaleType As String, ByVal DueDate As String, ByVal PONumber As String, ByVal CutoffTime As String, ByVal Customer As String, ByVal Carrier As String, ByVal Released As Boolean, ByVal dtProducts As DataTable, ByVal dtOrderLinesAndCustomers As DataTable, ByRef arrOrderChanges() As DataManagerProcurement.OrderChanges)

        Dim sql As String
        sql = "SELECT tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        sql &= " tblOrders.CarrierId, tblOrders.CutoffTime,"
        sql &= " tblCarriers.ShortName AS Carrier, tblOrders.Released,"
        sql &= " qryCustomers.Name AS Customer, tblOrders.SaleTypeId, tblSaleTypes.Name AS SaleType"
        sql &= " FROM tblOrders INNER JOIN"
        sql &= " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        sql &= " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        sql &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        sql += " WHERE tblOrders.OrderId = " & OrderId.ToString

        Dim dtOrder As DataTable = GetDataTable(sql)
        Dim dtLinesAndCustomers As DataTable
        ' The order row must exist, or Rows(0) throws IndexOutOfRangeException. CStr throws on
        ' a null PONumber or CutoffTime.
        Dim oldCustomerId As Integer = CInt(dtOrder.Rows(0)("CustomerId"))
        Dim oldCarrierId As Integer
        Dim oldCustomer As String = CStr(dtOrder.Rows(0)("Customer")).Trim
        ' A null CarrierId becomes -1. A caller that passes -1 for "no carrier" therefore records
        ' no carrier change when none was stored.
        If IsDBNull(dtOrder.Rows(0)("CarrierId")) Then
            oldCarrierId = -1
        Else
            oldCarrierId = CInt(dtOrder.Rows(0)("CarrierId"))
        End If
        Dim oldCarrier As String = dtOrder.Rows(0)("Carrier").ToString.Trim
        Dim oldSaleType As String
        Dim oldPONumber As String = CStr(dtOrder.Rows(0)("PONumber")).Trim
        ' The round trip through ToShortDateString drops the time of day, so a stored 08:00 and a
        ' new 17:00 on the same day compare equal. Only a change of day is recorded. DueDate must
        ' parse with CDate under the current culture.
        Dim oldDueDate As Date = CDate(CDate(dtOrder.Rows(0)("DueDate")).ToShortDateString)
        Dim newDueDate As Date
        Dim oldCutoffTime As String = CStr(dtOrder.Rows(0)("CutoffTime")).Trim
        oldSaleType = dtOrder.Rows(0)("SaleType").ToString.Trim
        Dim oldReleased As Boolean = CBool(dtOrder.Rows(0)("Released"))
        newDueDate = CDate(CDate(DueDate).ToShortDateString)

        ' Header entries carry an empty product code. Customer and carrier are compared by id, but
        ' the change is reported with their display names.
        If Not oldCustomerId = CustomerId Then AddOrderChange("Customer", oldCustomer, Customer, "", arrOrderChanges)
        If Not oldCarrierId = CarrierId Then AddOrderChange("Carrier", oldCarrier, Carrier, "", arrOrderChanges)
        If Date.Compare(oldDueDate, newDueDate) <> 0 Then AddOrderChange("Due Date", oldDueDate.ToShortDateString, newDueDate.ToShortDateString, "", arrOrderChanges)
        ' The stored PONumber and CutoffTime are trimmed and the new ones are not, so trailing
        ' spaces in a new value count as a change. Sale type is trimmed on both sides.
        If oldPONumber <> PONumber Then AddOrderChange("P.O#", oldPONumber, PONumber, "", arrOrderChanges)
        If oldCutoffTime <> CutoffTime Then AddOrderChange("Cut off Time", oldCutoffTime, CutoffTime, "", arrOrderChanges)
        If oldSaleType.Trim <> SaleType.Trim Then AddOrderChange("Sale Type", oldSaleType.Trim, SaleType.Trim, "", arrOrderChanges)
        If Not oldReleased = Released Then AddOrderChange("Released", oldReleased.ToString, Released.ToString, "", arrOrderChanges)

        ' dtOrder is reused to hold the saved order lines once the header has been compared.
        dtOrder.Clear()
        dtOrder = GetOrderLines(OrderId)
        dtLinesAndCustomers = GetOrderLinesAndCustomers(OrderId)

        Dim i As Integer
        Dim oldValue, newValue, productCode As String

        For i = 0 To dtOrder.Rows.Count - 1
            ' The label is the code looked up for ProductId, a dash, and RecipeId padded to at
            ' least five digits. A code X with RecipeId 42 gives "X-00042".
            productCode = DataManagerProducts.ProductCodes(CInt(dtOrder.Rows(i)("ProductId"))) & "-" & Format(dtOrder.Rows(i)("RecipeId"), "#00000")

            ' Both sides go through the same FormatValue before comparison, so the saved and
            ' edited values are compared in the same form.
            oldValue = FormatValue(dtOrder.Rows(i)("Name"))
            newValue = FormatValue(dtProducts.Rows(i)("Name"))
            If oldValue <> newValue Then AddOrderChange("Name", oldValue, newValue, productCode, arrOrderChanges)

            oldValue = FormatValue(dtOrder.Rows(i)("BoxCode"))
            newValue = FormatValue(dtProducts.Rows(i)("BoxCode"))
            If oldValue <> newValue Then AddOrderChange("Box", oldValue, newValue, productCode, arrOrderChanges)

            oldValue = FormatValue(dtOrder.Rows(i)("Slot"))
            newValue = FormatValue(dtProducts.Rows(i)("Slot"))
            If oldValue <> newValue Then AddOrderChange("Slot", oldValue, newValue, productCode, arrOrderChanges)

            oldValue = FormatValue(dtOrder.Rows(i)("UPCName"))
            newValue = FormatValue(dtProducts.Rows(i)("UPCName"))
            If oldValue <> newValue Then
                ' When the edited line has IsCombo = 1, a change is still logged but shows "..."
                ' for both values. The same rule applies to UPC, pull date and retail price below.
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("UPCName", "...", "...", productCode, arrOrderChanges)
                Else
                    AddOrderChange("UPCName", oldValue, newValue, productCode, arrOrderChanges)
                End If
            End If

            oldValue = FormatValue(dtOrder.Rows(i)("UPC"))
            newValue = FormatValue(dtProducts.Rows(i)("UPC"))
            If oldValue <> newValue Then
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("UPC", "...", "...", productCode, arrOrderChanges)
                Else
                    AddOrderChange("UPC", oldValue, newValue, productCode, arrOrderChanges)
                End If
            End If

            oldValue = FormatValue(dtOrder.Rows(i)("PullDate"))
            newValue = FormatValue(dtProducts.Rows(i)("PullDate"))
            If oldValue <> newValue Then
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("Pull Date", "...", "...", productCode, arrOrderChanges)
                Else
                    AddOrderChange("Pull Date", oldValue, newValue, productCode, arrOrderChanges)
                End If
            End If

            oldValue = FormatValue(dtOrder.Rows(i)("RetailPrice"))
            newValue = FormatValue(dtProducts.Rows(i)("RetailPrice"))
            If oldValue <> newValue Then
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("Retail Price", "...", "...", productCode, arrOrderChanges)
                Else
                    AddOrderChange("Retail Price", oldValue, newValue, productCode, arrOrderChanges)
                End If
            End If

            ' Boxes and Pack use CStr directly instead of FormatValue, so a null in either table
            ' throws InvalidCastException.
            oldValue = CStr(dtOrder.Rows(i)("Boxes"))
            newValue = CStr(dtProducts.Rows(i)("Boxes"))
            If oldValue <> newValue Then AddOrderChange("Boxes", oldValue, newValue, productCode, arrOrderChanges)

            oldValue = CStr(dtOrder.Rows(i)("Pack"))
            newValue = CStr(dtProducts.Rows(i)("Pack"))
            If oldValue <> newValue Then AddOrderChange("Pack", oldValue, newValue, productCode, arrOrderChanges)

            ' A PackUnit of 0 is shown as Bunches, and any other value as Stems.
            oldValue = CStr(IIf(dtOrder.Rows(i)("PackUnit") = 0, "Bunches", "Stems"))
            newValue = CStr(IIf(dtProducts.Rows(i)("PackUnit") = 0, "Bunches", "Stems"))
            If oldValue <> newValue Then AddOrderChange("Pack Unit", oldValue, newValue, productCode, arrOrderChanges)

            ' Prices are compared at three decimals. For example, 0.5 and 0.5004 both format as
            ' "0.500", so no change is recorded.
            oldValue = Format(dtOrder.Rows(i)("Price"), "0.000")
            newValue = Format(dtProducts.Rows(i)("Price"), "0.000")
            If oldValue <> newValue Then AddOrderChange("Price", oldValue, newValue, productCode, arrOrderChanges)

            ' Per-store rows for this line come from the saved data and from the caller's table,
            ' both filtered by the saved LineId.
            Dim oldStoreLines() As DataRow = dtLinesAndCustomers.Select("LineId = " & CStr(dtOrder.Rows(i)("LineId")))
            Dim newStoreLines() As DataRow = dtOrderLinesAndCustomers.Select("LineId = " & CStr(dtOrder.Rows(i)("LineId")))
            Dim j As Integer

            ' Store rows are paired by position j. newStoreLines must have at least as many rows
            ' as oldStoreLines, in the same store order. Extra new rows are never compared. The
            ' label gets the store's CustomerId in brackets, as in "X-00042[17]".
            For j = 0 To oldStoreLines.GetUpperBound(0)
                oldValue = FormatValue(oldStoreLines(j)("Boxes"))
                newValue = FormatValue(newStoreLines(j)("Boxes"))
                If oldValue <> newValue Then AddOrderChange("Boxes", oldValue, newValue, productCode & "[" & CStr(newStoreLines(j)("CustomerId")) & "]", arrOrderChanges)
            Next
        Next

        dtLinesAndCustomers.Dispose()
        dtOrder.Dispose()

    End Sub

#Region "Multi Store"

    ''' <summary>
    ''' Returns one row per order, store and product group with summed store boxes and assigned
    ''' boxes. The left join keeps stores that have no store order yet, with a null StoreOrderid.
    ''' </summary>
    Function GetMultiStoreOrders(ByVal CompanyId As Integer, ByVal Customer As String, ByVal Store As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal BoxesPendingOnly As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sql As String
        sql = "SELECT  qryMultiStoreSalesLines.CompanyId ,qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.OrderCustomer,"
        sql &= " qryMultiStoreSalesLines.CustomerId, qryMultiStoreSalesLines.Customer, qryMultiStoreSalesLines.DueDate, "
        sql &= " qryMultiStoreSalesLines.ProductId, qryMultiStoreSalesLines.RecipeId, qryMultiStoreSalesLines.Name, "
        sql &= " qryMultiStoreSalesLines.Pack, qryMultiStoreSalesLines.PackUnit, qryMultiStoreSalesLines.BoxCode, "
        sql &= " qryMultiStoreSalesLines.StoreAssigned, SUM(qryMultiStoreSalesLines.StoreBoxes) AS TotalBoxes, "
        sql &= " SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) AS BoxesAssigned, tblStoreOrders.StoreOrderid, "
        sql &= " tblStoreOrders.EmployeeAssigned "
        sql &= " FROM qryMultiStoreSalesLines LEFT OUTER JOIN "
        sql &= " tblStoreOrders ON qryMultiStoreSalesLines.OrderId = tblStoreOrders.OrderId AND "
        sql &= " qryMultiStoreSalesLines.CustomerId = tblStoreOrders.StoreId"
        sql &= " GROUP BY qryMultiStoreSalesLines.CompanyId, qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.OrderCustomer, "
        sql &= " qryMultiStoreSalesLines.CustomerId, qryMultiStoreSalesLines.Customer, qryMultiStoreSalesLines.DueDate, "
        sql &= " qryMultiStoreSalesLines.ProductId, qryMultiStoreSalesLines.RecipeId, qryMultiStoreSalesLines.Name, "
        sql &= " qryMultiStoreSalesLines.Pack, qryMultiStoreSalesLines.PackUnit, qryMultiStoreSalesLines.BoxCode, tblStoreOrders.StoreOrderid, "
        sql &= " tblStoreOrders.EmployeeAssigned, qryMultiStoreSalesLines.StoreAssigned "
        ' The filters run in HAVING after grouping, and each column they test is a grouping
        ' column. The date bounds cover whole days, from 00:00 on DueDateFrom to 23:59 on
        ' DueDateTo.
        sql += " HAVING CompanyId = " & CompanyId.ToString
        sql += " AND DueDate >= " & FormatSQLString(DueDateFrom & " 00:00")
        sql += " AND DueDate <= " & FormatSQLString(DueDateTo & " 23:59")

        ' "-1" means no filter. Customer is tested against the ordering customer, and Store
        ' against the store's CustomerId.
        If Customer <> "-1" Then
            sql += " AND (OrderCustomerId = " & FormatSQLString(Customer) & ")"
        End If

        If Store <> "-1" Then
            sql += " AND (CustomerId = " & FormatSQLString(Store) & ")"
        End If

        ' Pending means no tblStoreOrders row matched the order and store in the left join.
        If BoxesPendingOnly Then
            sql &= " AND (tblStoreOrders.StoreOrderid IS NULL) "
        End If

        sql += " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Turns a comma-separated column list into a bracket-quoted ORDER BY list. Every query in the
    ''' class relies on this for its sort clause.
    ''' </summary>
    Private Shared Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String

        ' A null mode counts as empty. Any value other than ASC or DESC, in any case, throws
        ' ArgumentException before the SQL is built.
        Dim mode As String = If(SortMode, "").Trim
        If mode <> "" AndAlso Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If

        Dim columns As New List(Of String)
        Using builder As New SqlCommandBuilder
            ' Each column is split on dots. Existing brackets are stripped so they are not quoted
            ' twice, and QuoteIdentifier brackets each part and doubles any inner "]". For
            ' example, "dbo.Customer, [DueDate]" with "desc" gives "[dbo].[Customer], [DueDate]
            ' desc".
            For Each column As String In If(SortBy, "").Split(","c)
                Dim parts As New List(Of String)
                For Each part As String In column.Trim.Split("."c)
                    parts.Add(builder.QuoteIdentifier(part.Trim.TrimStart("["c).TrimEnd("]"c)))
                Next
                columns.Add(String.Join(".", parts))
            Next
        End Using

        ' The mode follows only the last column, so earlier columns sort in the database's default
        ' ascending order. An empty mode leaves a trailing space.
        Return String.Join(", ", columns) & " " & mode

    End Function

    ''' <summary>
    ''' Lists one store's lines within an order, with character columns right-trimmed and with
    ''' amount and box totals per line.
    ''' </summary>
    Function GetStoreOrderLines(ByVal CompanyId As Integer, ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sql As String
        sql = "SELECT OrderId, OrderCustomerId, OrderCustomer, CustomerId, Customer, Address, City, State, Phone, DueDate, LineId, ProductId,"
        sql &= " RecipeId, Name,IsCombo, Pack, PackUnit, Stems, Roses, RTRIM(BoxCode) AS BoxCode, RTRIM(Slot) AS Slot, RTRIM(UPC) AS UPC, RTRIM(RetailPrice) AS RetailPrice, "
        sql &= " RTRIM(UPCBox) AS UPCBox, RTRIM(RetailPriceBox) AS RetailPriceBox, RTRIM(PullDateBox)AS PullDateBox , RTRIM(UPCName) AS UPCName, Price, BoxSize, "
        sql &= " BoxLength, BoxWidth, BoxHeight, IntegrationCode, "
        ' The amount multiplies boxes, pack and price in MONEY. For example, 3 boxes × pack 10 ×
        ' price 0.45 gives 13.5.
        sql &= " SUM(CAST(StoreBoxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount "
        sql &= ", SUM(StoreBoxes) AS TotalBoxes, SUM(BoxesAssignedToStore) AS BoxesAssigned"
        sql &= " FROM qryMultiStoreSalesLines WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND (OrderId = " & OrderId.ToString & ")"
        sql &= " AND (CustomerId = " & CustomerId.ToString & ")"
        sql &= " GROUP BY OrderId, OrderCustomerId, OrderCustomer, CustomerId, Customer, Address, City, State, Phone, DueDate,LineId, ProductId,"
        sql &= " RecipeId, Name, IsCombo, Pack, PackUnit, Stems, Roses, BoxCode, Slot, UPC, RetailPrice, UPCBox, RetailPriceBox, "
        sql &= " PullDateBox, UPCName, Price, BoxSize,"
        sql &= " BoxLength, BoxWidth, BoxHeight, IntegrationCode "
        ' Lines where this store has no boxes in total are left out.
        sql &= " HAVING SUM(StoreBoxes) > 0 "
        sql &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Returns a single store line. StoreId is passed as a quoted string value and compared with
    ''' the StoreId column.
    ''' </summary>
    Function GetStoreOrderLineByLineIdAndStoreId(ByVal OrderLineId As Integer, ByVal StoreId As String) As DataRow

        Dim sql As String
        sql = " SELECT OrderId, CustomerId, AccountNumberOrder AS AccountNumber, VendorCode, Name, Boxes, BoxCode, Pack, CustomerPackUnit, Stems, Price, ProductId, RecipeId, "
        ' The box's fuel charge is spread over the pack and subtracted: price 0.60, fuel 2.00 and
        ' pack 10 give 0.40. If no tblBoxes row matches BoxCode, the subquery yields NULL and so
        ' does FOBPrice.
        sql &= " FOBPrice = Price - ((SELECT IsNull(FuelCharge,0) FROM tblBoxes WHERE BoxCode = qryStoreOrderLines.BoxCode)/qryStoreOrderLines.Pack)"
        sql &= " FROM qryStoreOrderLines "
        sql &= " WHERE LineId = " & OrderLineId.ToString
        sql &= " AND  StoreId = " & FormatSQLString(StoreId.ToString)

        ' Throws IndexOutOfRangeException when no line matches.
        Return GetDataTable(sql).Rows(0)

    End Function

    ''' <summary>
    ''' Groups one store's lines by product, pack, price and slot, with the box total and units
    ''' (boxes × pack) per group.
    ''' </summary>
    Function GetMultiStoreOrderLinesByProductType(ByVal CompanyId As Integer, ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sql As String
        ' Grouping uses the raw price and output shows it rounded to two decimals. Stored prices
        ' 0.451 and 0.454 give two rows that both show 0.45.
        sql = "SELECT ProductId, ROUND(Price, 2) AS Price, SUM(StoreBoxes) AS TotalBoxes, SUM(StoreBoxes* Pack) AS UnitsIN, Slot,Pack "
        sql &= " FROM qryMultiStoreSalesLines WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND (OrderId = " & OrderId.ToString & ")"
        sql &= " AND (CustomerId = " & CustomerId.ToString & ")"
        sql &= " GROUP BY ProductId, Pack, Price, Slot "
        sql &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Breaks one product, pack, price and slot group from the query above into its recipes, with
    ''' the units summed per recipe.
    ''' </summary>
    Function GetMultiStoreOrder(ByVal CompanyId As Integer, ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal SortBy As String, ByVal SortMode As String, ByVal ProductId As Integer, ByVal Pack As Integer, ByVal Price As Double, ByVal Slot As String) As DataTable

        Dim sql As String
        sql = "SELECT ProductId, RecipeId, Name, SUM(StoreBoxes * Pack) AS TotalBunches"
        sql &= " FROM qryMultiStoreSalesLines WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND (OrderId = " & OrderId.ToString & ")"
        sql &= " AND (CustomerId = " & CustomerId.ToString & ")"
        ' The literal "IS NULL" is a marker that selects lines with no slot. Any other value is
        ' matched as a slot string.
        If Slot <> "IS NULL" Then
            sql &= " AND (Slot = " & FormatSQLString(Slot) & ")"
        Else
            sql &= " AND Slot IS NULL"
        End If
        sql &= " AND (ProductId = " & ProductId.ToString & ")"
        ' The invariant culture keeps "." as the decimal separator in any locale. The match is
        ' exact, so a rounded price matches only rows whose stored price has no more than two
        ' decimals.
        sql &= " AND (Price = " & Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
        sql &= " AND (Pack = " & Pack.ToString & ")"
        sql &= " GROUP BY  ProductId, RecipeId, Name"
        sql &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Returns True when at least one tblStoreOrders row exists for the order.
    ''' </summary>
    Public Function HasStoreOrder(ByVal OrderId As Integer) As Boolean

        Dim cnInventory As New SqlConnection(STRCONNECTION)
        Dim cmdTemp As New SqlCommand
        Dim Result As Object
        Dim SQL As String

        Try
            cnInventory.Open()
            cmdTemp.CommandType = CommandType.Text
            cmdTemp.Connection = cnInventory

            SQL = " SELECT DISTINCT OrderId From tblStoreOrders WHERE OrderId = " & OrderId.ToString


            cmdTemp.CommandText = SQL
            ' ExecuteScalar returns Nothing when the query yields no rows. That is the only False
            ' case.
            Result = cmdTemp.ExecuteScalar

            If Not Result Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs after a result or an exception alike, releasing the connection and the command.
            cnInventory.Close()
            cnInventory.Dispose()
            cmdTemp.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns True when at least one tblStoreOrderReturns row references the store order.
    ''' </summary>
    Public Function HasStoreInvoice(ByVal StoreOrderId As Integer) As Boolean

        Dim cnInventory As New SqlConnection(STRCONNECTION)
        Dim cmdTemp As New SqlCommand
        Dim sql As String
        Dim hasInvoice As Boolean = False

        sql = "SELECT StoreOrderReturnId FROM tblStoreOrderReturns WHERE StoreOrderId = " & StoreOrderId.ToString

        Try
            cnInventory.Open()
            cmdTemp.Connection = cnInventory

            cmdTemp.CommandText = sql
            Dim result As Object = cmdTemp.ExecuteScalar()

            If Not result Is Nothing Then
                hasInvoice = True
            Else
                hasInvoice = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnInventory.Close()
            cnInventory.Dispose()
            cmdTemp.Dispose()
        End Try

        Return hasInvoice

    End Function

    ''' <summary>
    ''' Sends one batch that fills a temporary table in sort order, numbers the rows by identity,
    ''' marks the total, selects one page and drops the table. The page SELECT is the only result
    ''' set, so it is what GetDataTable returns.
    ''' </summary>
    Function GetStoreOrders(ByVal CompanyId As Integer, ByVal Customers As String, ByVal Stores As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal BoxesPendingOnly As Boolean, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sql As String
        ' IndexId starts at 1 and increases by 1 per inserted row, so MAX(IndexId) equals the
        ' number of rows inserted.
        sql = "CREATE TABLE #tempStoreOrders (IndexId int IDENTITY (1,1),  CompanyId int, StoreOrderId int NULL, IsTemporary bit, DateAssigned smalldatetime, StoreOrderBoxes int, OrderId int, CustomerId int, StoreAssigned int, OrderCustomerId int, "
        sql &= " Customer varchar(200), EmployeeAssigned varchar(50) NULL, DueDate smalldatetime, BoxesAssigned int, TotalBoxes int, TotalItems int NULL) "
        sql &= " INSERT INTO #tempStoreOrders "
        sql &= "SELECT qryMultiStoreSalesLines.CompanyId,tblStoreOrders.StoreOrderId, tblStoreOrders.IsTemporary, tblStoreOrders.DateAssigned, tblStoreOrders.Boxes AS StoreOrderBoxes, qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.CustomerId,qryMultiStoreSalesLines.StoreAssigned,"
        sql &= " qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.Customer, tblStoreOrders.EmployeeAssigned, qryMultiStoreSalesLines.DueDate,  "
        sql &= " SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) AS BoxesAssigned, SUM(qryMultiStoreSalesLines.StoreBoxes) AS TotalBoxes, NULL AS TotalItems "
        sql &= " FROM qryMultiStoreSalesLines LEFT OUTER JOIN "
        sql &= "  tblStoreOrders ON qryMultiStoreSalesLines.OrderId = tblStoreOrders.OrderId AND "
        sql &= " qryMultiStoreSalesLines.CustomerId = tblStoreOrders.StoreId "
        sql &= " GROUP BY qryMultiStoreSalesLines.CompanyId, qryMultiStoreSalesLines.OrderId, tblStoreOrders.DateAssigned, qryMultiStoreSalesLines.CustomerId, qryMultiStoreSalesLines.Customer, qryMultiStoreSalesLines.StoreAssigned,"
        sql &= " tblStoreOrders.EmployeeAssigned,qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.DueDate, tblStoreOrders.StoreOrderId, tblStoreOrders.IsTemporary, tblStoreOrders.Boxes "
        sql += " HAVING CompanyId = " & CompanyId.ToString
        ' Temporary store orders are left out. Rows with no store order have a null IsTemporary,
        ' which counts as 0, so they are kept.
        sql &= " AND ISNULL(tblStoreOrders.IsTemporary, 0) <> 1"
        sql += " AND DueDate >= " & FormatSQLString(DueDateFrom & " 00:00")
        sql += " AND DueDate <= " & FormatSQLString(DueDateTo & " 23:59")

        ' "-1" disables each filter. Otherwise the value is compared as a single quoted value.
        If Customers <> "-1" Then
            sql += " AND (qryMultiStoreSalesLines.OrderCustomerId = " & FormatSQLString(Customers) & ")"
        End If

        If Stores <> "-1" Then
            sql += " AND (qryMultiStoreSalesLines.CustomerId = " & FormatSQLString(Stores) & ")"
        End If

        If BoxesPendingOnly Then
            sql &= " AND (tblStoreOrders.StoreOrderid IS NULL) "
        End If

        sql &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        ' Only the first row of the requested page gets TotalItems, which is the full row count,
        ' and every other row keeps NULL.
        sql &= " UPDATE #tempStoreOrders SET "
        sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempStoreOrders) "
        ' With PageNumber 3 and ItemsPerPage 20, the first row is (3 - 1) × 20 + 1 = 41, so the
        ' page covers IndexId 41 to 60. A page past the end returns no rows.
        sql &= " WHERE IndexId = " & CType((((PageNumber - 1) * ItemsPerPage) + 1), String)
        sql &= " SELECT * FROM #tempStoreOrders "
        sql &= " WHERE IndexId >= " & CType((((PageNumber - 1) * ItemsPerPage) + 1), String) & " AND IndexId <= " & CType(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage, String)
        ' IndexId is given at insert in this same order, so each page holds the next rows of it.
        sql += " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        ' The temporary table is dropped in the same batch, so each call starts with an empty
        ' table.
        sql &= " DROP TABLE #tempStoreOrders "


        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Same paging batch as the overload above, but it filters by lists of customers and stores
    ''' through IN and adds the order's PONumber.
    ''' </summary>
    Function GetStoreOrders(ByVal CompanyId As Integer, ByVal listCustomers As List(Of String), ByVal listStores As List(Of String), ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal BoxesPendingOnly As Boolean, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim customers As String = ""
        Dim stores As String = ""

        ' Each item is quoted with FormatSQLString and joined with commas to build the IN list.
        For Each Customer In listCustomers
            customers &= FormatSQLString(Customer.ToString) & ","
        Next

        ' Removes the trailing comma. An empty list leaves a zero-length string, so Substring(0,
        ' -1) throws ArgumentOutOfRangeException, and both lists need at least one item.
        customers = customers.Substring(0, customers.Length - 1)

        For Each Store In listStores
            stores &= FormatSQLString(Store.ToString) & ","
        Next

        stores = stores.Substring(0, stores.Length - 1)

        Dim sql As String
        sql = "CREATE TABLE #tempStoreOrders (IndexId int IDENTITY (1,1),  CompanyId int, StoreOrderId int NULL, IsTemporary bit, DateAssigned smalldatetime, StoreOrderBoxes int, OrderId int, CustomerId int, StoreAssigned int, OrderCustomerId int, "
        ' PONumber is an added column, filled from qryMultiStoreSalesLines.PONumber and included
        ' in the grouping.
        sql &= " Customer varchar(200), EmployeeAssigned varchar(50) NULL, DueDate smalldatetime, BoxesAssigned int, TotalBoxes int, TotalItems int NULL, PONumber varchar(20)) "
        sql &= " INSERT INTO #tempStoreOrders "
        sql &= "SELECT qryMultiStoreSalesLines.CompanyId,tblStoreOrders.StoreOrderId, tblStoreOrders.IsTemporary, tblStoreOrders.DateAssigned, tblStoreOrders.Boxes AS StoreOrderBoxes, qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.CustomerId,qryMultiStoreSalesLines.StoreAssigned,"
        sql &= " qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.Customer, tblStoreOrders.EmployeeAssigned, qryMultiStoreSalesLines.DueDate,  "
        sql &= " SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) AS BoxesAssigned, SUM(qryMultiStoreSalesLines.StoreBoxes) AS TotalBoxes, NULL AS TotalItems, qryMultiStoreSalesLines.PONumber  "
        sql &= " FROM qryMultiStoreSalesLines LEFT OUTER JOIN "
        sql &= "  tblStoreOrders ON qryMultiStoreSalesLines.OrderId = tblStoreOrders.OrderId AND "
        sql &= " qryMultiStoreSalesLines.CustomerId = tblStoreOrders.StoreId "
        sql &= " GROUP BY qryMultiStoreSalesLines.CompanyId, qryMultiStoreSalesLines.OrderId, tblStoreOrders.DateAssigned, qryMultiStoreSalesLines.CustomerId, qryMultiStoreSalesLines.Customer, qryMultiStoreSalesLines.StoreAssigned,"
        sql &= " tblStoreOrders.EmployeeAssigned,qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.DueDate, tblStoreOrders.StoreOrderId, tblStoreOrders.IsTemporary, tblStoreOrders.Boxes , qryMultiStoreSalesLines.PONumber "
        sql += " HAVING CompanyId = " & CompanyId.ToString
        sql &= " AND ISNULL(tblStoreOrders.IsTemporary, 0) <> 1"
        sql += " AND DueDate >= " & FormatSQLString(DueDateFrom & " 00:00")
        sql += " AND DueDate <= " & FormatSQLString(DueDateTo & " 23:59")

        ' The filter is skipped only when the list is exactly the single item "-1". A list that
        ' holds "-1" along with other values is used as an IN list as given.
        If customers <> FormatSQLString("-1") Then
            sql += " AND (qryMultiStoreSalesLines.OrderCustomerId IN (" & customers & "))"
        End If

        If stores <> FormatSQLString("-1") Then
            sql += " AND (qryMultiStoreSalesLines.CustomerId IN (" & stores & "))"
        End If

        If BoxesPendingOnly Then
            sql &= " AND (tblStoreOrders.StoreOrderid IS NULL) "
        End If

        sql &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        sql &= " UPDATE #tempStoreOrders SET "
        sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempStoreOrders) "
        sql &= " WHERE IndexId = " & CType((((PageNumber - 1) * ItemsPerPage) + 1), String)
        sql &= " SELECT * FROM #tempStoreOrders "
        sql &= " WHERE IndexId >= " & CType((((PageNumber - 1) * ItemsPerPage) + 1), String) & " AND IndexId <= " & CType(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage, String)
        sql += " ORDER BY " & FormatOrderBy(SortBy, SortMode)
        sql &= " DROP TABLE #tempStoreOrders "


        Return GetDataTable(sql)

    End Function


#End Region

End Class
