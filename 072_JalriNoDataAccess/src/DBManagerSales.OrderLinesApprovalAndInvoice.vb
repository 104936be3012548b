' Lists sale order lines for approval, changes their approval status, and builds sale orders and
' invoices from selected lines. The listing method assembles one SQL batch: it fills a temp table
' from qrySaleOrderApproval, numbers the rows in sort order, stamps the total count on the first
' row of the requested page, and returns that page. Status changes run stored procedures inside
' one transaction. SaveSaleOrderAndInvoice creates or loads an order, merges the chosen lines by
' inventory source, saves it, and then invoices it or records invoiced inventory. ToIdList and
' ToOrderBy check caller text before it is concatenated into SQL.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities

Imports System.Security.Cryptography
Imports JalriNo.SupplyChain.BusinessEntities
Imports LZStringCSharp
Imports Microsoft.VisualBasic.CompilerServices
Imports Newtonsoft.Json
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Order Lines"


    ''' <summary>
    ''' Returns one page of approval rows and writes the overall row count back into
    ''' Params.TotalItems, which is why Params is ByRef. GroupId is only compared with
    ''' UserGroup.CustomerService to decide how the salesperson filter is built.
    ''' </summary>
    Public Function GetSaleOrderLinesApprovalDataTable(ByRef Params As SearchOrderLinesParam,
                                   Optional GroupId As Integer = -1) As DataTable
        Dim Cmd As String = ""
        Dim result As DataTable

        ' IndexId is an identity starting at 1, so the INSERT ... SELECT ... ORDER BY below
        ' numbers rows in sort order, and paging can then work on plain IndexId ranges.
        Cmd = "CREATE TABLE #tempOrders(IndexId int IDENTITY(1,1), OrderId int, Customer Varchar(1500),  DueDate smalldatetime," +
               " FulfillmentDate smalldatetime, PONumber varchar(500), ExternalSequenceNumber int,"

        Cmd += " VendorCode varchar(2000), ProductName varchar(1000), Slot varchar(200), Pack int," +
                " BoxCode varchar(1000), TotalBoxes int, TotalFullBoxes int, Bunches decimal, CustomerId int, FinalCustomerId int, CompanyId int, LineId int," +
               " DateApproved smalldatetime, ApprovedBy varchar(2500), Carrier char(60), Price money, ProductId int,"

        Cmd += " GroupId int, SalesPerson varchar(1500), CommentsLine varchar(8000)," +
               " DateRejected smalldatetime, RejectedBy varchar(250), RecipeId int, ProductCode varchar(5000), BoxSizeCode varchar(1000)," +
               "QuantityAssigned decimal, RejectComments varchar(2000), TotalItems int "

        Cmd += " , StemsPerBunch decimal(18,2), CostUnit int, IsCombo bit, Released bit, InitialBoxesProjected int)"


        Cmd += " INSERT INTO #tempOrders "

        Cmd += " SELECT OrderId, Customer,  DueDate, FulfillmentDate, PONumber, ExternalSequenceNumber, VendorCode," +
                " ProductName, Slot, Pack," +
                " BoxCode, TotalBoxes, TotalFullBoxes, Bunches, CustomerId, FinalCustomerId, CompanyId, LineId," +
               " DateApproved, ApprovedBy, Carrier, Price, ProductId,"

        Cmd += " GroupId, SalesPerson, CommentsLine," +
               " DateRejected, RejectedBy, RecipeId, ProductCode, BoxSizeCode," +
               "QuantityAssigned, RejectComments, NULL AS TotalItems " &
               " ,StemsPerBunch, CostUnit, IsCombo, Released, InitialBoxesProjected"

        Cmd &= " From qrySaleOrderApproval"

        Cmd &= " WHERE CompanyId  = " & Params.CompanyId.ToString

        ' A Pending search ignores the customer, date, PO, order, item, status and group filters.
        ' Only the company, salesperson and Released conditions apply, and lines with zero boxes
        ' are left out.
        If Params.Status = "Pending" Then
            Cmd &= " AND ApprovedBy IS NULL AND RejectedBy IS NULL"
            Cmd &= " AND TotalBoxes <> 0"
        Else
            ' "-1" means no customer filter. Any other value is rebuilt by ToIdList, so only
            ' integers reach the IN list.
            If Params.CustomerIds <> "-1" Then
                Cmd &= " AND CustomerId IN (" & ToIdList(Params.CustomerIds.ToString) & ")"
            End If

            If Params.FinalCustomerIds <> "-1" Then
                Cmd &= " AND FinalCustomerId IN (" & ToIdList(Params.FinalCustomerIds.ToString) & ")"
            End If

            ' The date range applies only when neither a PO number nor an order number is given.
            ' It covers whole days, from 00:00 on DateFrom to 23:59 on DateTo. A DateFilter value
            ' other than the two names adds no date condition.
            If Params.PONumber = "" And Params.OrderNumber = "" Then
                If Params.DateFilter = "DueDate" Then
                    Cmd &= " AND DueDate >= '" & Params.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND DueDate <= '" & Params.DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
                ElseIf Params.DateFilter = "FulfillmentDate" Then
                    Cmd &= " AND FulfillmentDate >= '" & Params.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND FulfillmentDate <= '" & Params.DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
                End If
            End If

            If Params.PONumber <> "" Then
                ' This is a substring match. Single quotes are doubled so the value stays inside
                ' the SQL literal.
                Cmd &= " AND PONumber LIKE '%" & Params.PONumber.Trim.Replace("'", "''") & "%'"
            End If

            Dim OrderId As Integer
            If Params.OrderNumber <> "" Then
                ' CInt raises an exception on non-numeric text before any SQL runs, so only an
                ' integer is appended.
                OrderId = CInt(Params.OrderNumber)
                Cmd &= " AND OrderId = " & OrderId.ToString
            End If

            If Params.ItemNumber <> "" Then
                Cmd &= " AND ExternalSequenceNumber = " & CInt(Params.ItemNumber).ToString
            End If

            ' Only "Approved" and "Rejected" add a condition. "All" and any other value leave the
            ' status unfiltered.
            If Params.Status <> "All" Then
                If Params.Status = "Approved" Then
                    Cmd &= " AND ApprovedBy IS NOT NULL"
                ElseIf Params.Status = "Rejected" Then
                    Cmd &= " AND RejectedBy IS NOT NULL"
                End If
            End If

            ' Both Nothing and -1 mean no customer group filter.
            If Params.CustomerGroupId IsNot Nothing Then
                If Params.CustomerGroupId <> -1 Then
                    Cmd &= " AND GroupId = " & Params.CustomerGroupId.ToString
                End If
            End If
        End If

        If Params.SalesPersonId IsNot Nothing Then
            If Params.SalesPersonId <> -1 Then
                ' Customer service users also see lines of customers linked to them in
                ' tblCustomersAndUsers. The parentheses keep the OR from bypassing the earlier AND
                ' conditions.
                If GroupId = UserGroup.CustomerService Then 'filtered by SalesPerson and his related customers
                    Cmd &= " AND (SalesPersonId = " & Params.SalesPersonId.ToString

                    Cmd &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & Params.SalesPersonId.ToString & "))"
                Else
                    Cmd &= " AND SalesPersonId = " & Params.SalesPersonId.ToString
                End If

            End If
        End If


        ' This condition is added on every path, Pending included.
        Cmd &= " AND Released = 1"

        ' Throws ArgumentException for an unknown column or direction before the batch is run.
        Dim OrderBy As String = ToOrderBy(Params.SortBy, Params.SortMode)

        Cmd &= " ORDER BY " & OrderBy

        ' The temp table is fresh and its identity steps by 1, so MAX(IndexId) equals the number
        ' of matching rows.
        Cmd &= " UPDATE #tempOrders SET " &
               " TotalItems = (SELECT MAX(IndexId) FROM #tempOrders) "

        ' Only the first row of the requested page receives the count. For example, PageNumber 3
        ' with ItemsPerPage 20 stamps IndexId 41, and the SELECT below returns IndexId 41 to 60.
        ' PageNumber and ItemsPerPage must both have values for .Value to succeed.
        Cmd &= " WHERE IndexId = " & ((Params.PageNumber - 1) * Params.ItemsPerPage + 1).Value

        Cmd &= " SELECT * FROM #tempOrders "

        Cmd &= " WHERE IndexId >= " & ((Params.PageNumber - 1) * Params.ItemsPerPage + 1).Value &
            " AND IndexId <= " & ((Params.PageNumber - 1) * Params.ItemsPerPage + Params.ItemsPerPage).Value

        ' IndexId already follows the sort key, so ordering by it keeps that order and brings the row
        ' carrying TotalItems back as Rows(0).
        Cmd &= " ORDER BY IndexId"
        Cmd &= " DROP TABLE #tempOrders "

        result = MyBase.GetDataTable(Cmd, 15 * 60)

        ' TotalItems is set only when the page has rows, ItemsPerPage is set, and the caller has
        ' not already supplied a count. A caller that wants a fresh count must reset it to
        ' Nothing. An empty page leaves it unchanged.
        If result.Rows.Count > 0 Then
            If Params.ItemsPerPage IsNot Nothing AndAlso
               Params.TotalItems Is Nothing Then
                If result IsNot Nothing Then
                    Params.TotalItems = CInt(result.Rows(0)("TotalItems"))
                End If
            End If
        End If

        Return result

    End Function


    ''' <summary>
    ''' Approving runs SaveFarmOrderLines with dtFarmOrderLines and then ApprovedSaleOrderLines.
    ''' Rejecting runs only RejectedSaleOrderLines. Both procedures share one connection and
    ''' transaction, so a failure in either undoes both. Any other Action value opens and commits an
    ''' empty transaction. The DataTables filled from the procedures are not returned.
    ''' </summary>
    Public Sub SaveStatusOrderLinesWithStoreProcedure(Action As String, dtOrderlines As DataTable, Optional dtFarmOrderLines As DataTable = Nothing)

        Dim Cn As New SqlConnection(ConnString)

        Dim Cmd As New SqlCommand

        Dim Trans As SqlTransaction = Nothing

        Dim DBManagerProcurement As New DBManagerProcurement(ConnString)

        Try
            Cn.Open()

            Trans = Cn.BeginTransaction

            Cmd.Connection = Cn

            Cmd.Transaction = Trans

            If Action = "Approved" Then

                Dim Dap As New SqlDataAdapter

                Dim Dt = New DataTable

                Cmd.CommandType = CommandType.StoredProcedure

                Cmd.CommandText = "SaveFarmOrderLines"

                ' A DataTable passed through AddWithValue is sent as a table-valued parameter.
                Cmd.Parameters.AddWithValue("@FarmOrderLines", dtFarmOrderLines)

                Dap.SelectCommand = Cmd

                Dap.Fill(Dt)

                ' The parameters are cleared so the second procedure does not receive
                ' @FarmOrderLines. The same command keeps its connection and transaction.
                Cmd.Parameters.Clear()

                Cmd.CommandText = ""

                Dim DtCreated = New DataTable

                Cmd.CommandType = CommandType.StoredProcedure

                Cmd.CommandText = "ApprovedSaleOrderLines"

                Cmd.Parameters.AddWithValue("@OrderLines", dtOrderlines)

                Dap.SelectCommand = Cmd

                Dap.Fill(DtCreated)

            ElseIf Action = "Rejected" Then

                Dim Dap = New SqlDataAdapter

                Dim DtCreated = New DataTable

                Cmd.CommandType = CommandType.StoredProcedure

                Cmd.CommandText = "RejectedSaleOrderLines"

                Cmd.Parameters.AddWithValue("@OrderLines", dtOrderlines)

                Dap.SelectCommand = Cmd

                Dap.Fill(DtCreated)

            End If

            Trans.Commit()


        Catch ex As Exception
            ' Trans is still Nothing when Open or BeginTransaction failed, so there is nothing to
            ' roll back in that case.
            If Trans IsNot Nothing Then
                Trans.Rollback()
            End If
            Throw ex
        Finally
            ' The connection is closed and disposed whether the work committed or failed.
            Cn.Close()
            Cn.Dispose()
            Cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Parses each comma-separated piece as an integer and rejoins them, so " 12, 7" becomes
    ''' "12,7". An empty or non-numeric piece throws FormatException.
    ''' </summary>
    Private Shared Function ToIdList(Ids As String) As String
        Return String.Join(",", Ids.Split(","c).Select(Function(Id) Integer.Parse(Id.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Accepts only listed column names (case-insensitive) and an empty, ASC or DESC direction. For
    ''' example, "DueDate, Customer" with "desc" gives "DueDate, Customer desc"; SQL applies that
    ''' direction only to the last column. An empty SortBy splits to "" and throws.
    ''' </summary>
    Private Shared Function ToOrderBy(SortBy As String, SortMode As String) As String
        Dim SortableColumns As String() = {"OrderId", "Customer", "DueDate", "FulfillmentDate", "PONumber", "ExternalSequenceNumber",
            "VendorCode", "ProductName", "Slot", "Pack", "BoxCode", "TotalBoxes", "TotalFullBoxes", "Bunches", "CustomerId",
            "FinalCustomerId", "CompanyId", "LineId", "DateApproved", "ApprovedBy", "Carrier", "Price", "ProductId", "GroupId",
            "SalesPerson", "CommentsLine", "DateRejected", "RejectedBy", "RecipeId", "ProductCode", "BoxSizeCode",
            "QuantityAssigned", "RejectComments", "TotalItems", "StemsPerBunch", "CostUnit", "IsCombo", "Released", "InitialBoxesProjected"}

        Dim Columns As String() = SortBy.Split(","c).Select(Function(Column) Column.Trim()).ToArray()
        For Each Column As String In Columns
            If Not SortableColumns.Contains(Column, StringComparer.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Unknown sort column: " & Column)
            End If
        Next

        Dim Mode As String = If(SortMode, "").Trim()
        If Mode <> "" AndAlso
           Not String.Equals(Mode, "ASC", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(Mode, "DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Unknown sort mode: " & Mode)
        End If

        Return String.Join(", ", Columns) & " " & Mode
    End Function

    ''' <summary>
    ''' Valid indexes are 0 to 4. Any other index throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetProductCategoryCode(Index As Integer) As String
        Dim Codes = {"BQ", "BR", "AR", "CB", "BK"}
        Return Codes(Index)
    End Function

    ''' <summary>
    ''' AddTo 0 builds a new order and always invoices it. AddTo 1 appends to SaleOrderId, or builds
    ''' a new order when that is -1, and invoices only if the order has an invoice. Any other AddTo
    ''' does nothing and returns True. Empty InvoiceId and CustomerId become "-1". The method either
    ''' returns True or rethrows the exception.
    ''' </summary>
    Public Function SaveSaleOrderAndInvoice(ListBoxIds As List(Of String), ListTotalBoxes As List(Of String), ListOrderLineIds As List(Of String), InvoiceId As String, SaleOrderId As String, AddTo As String, Source As String,
                                            CustomerId As String, PONumber As String, UserFullName As String, DueDate As String) As Boolean
        Dim SO As New SaleOrder()

        ' Source is converted outside the Try, so non-numeric text throws before any order work
        ' starts.
        Dim result As Boolean = True, InventorySource As Integer = CType(Source, Integer)

        If InvoiceId = "" Then
            InvoiceId = CType(-1, String)
        End If

        If CustomerId = "" Then
            CustomerId = CType(-1, String)
        End If

        Try
            Select Case AddTo
                Case 0 ' Nuevo Pedido
                    SO = CreateSalesOrder(CType(InvoiceId, Integer), CType(CustomerId, Integer), PONumber, UserFullName, DueDate)

                    If SO IsNot Nothing AndAlso SO.Lines IsNot Nothing Then
                        ' The id and box lists are parallel: ListTotalBoxes(i) is the box count
                        ' for ListOrderLineIds(i).
                        SO = GetOrderLinesByInventorySource(InventorySource, ListOrderLineIds, ListTotalBoxes, SO, ListBoxIds)
                        SO = SaveSaleOrderFixed(SO)
                        CreateInvoice(SO, UserFullName, ListBoxIds, ListTotalBoxes, ListOrderLineIds, InventorySource)
                    End If
                Case 1 ' Anexar a un pedido
                    If SaleOrderId = -1 Then
                        SO = CreateSalesOrder(CType(InvoiceId, Integer), CType(CustomerId, Integer), PONumber, UserFullName, DueDate)
                    Else
                        SO = GetSaleOrder(SaleOrderId)
                    End If
                    If SO IsNot Nothing AndAlso SO.Lines IsNot Nothing Then
                        SO = GetOrderLinesByInventorySource(InventorySource, ListOrderLineIds, ListTotalBoxes, SO, ListBoxIds)
                        SO = SaveSaleOrderFixed(SO)
                        'No hay invoice de no ser asi Column 'InvoiceId' cannot be null.  String. The statement has been terminated.
                        If SO.Invoice IsNot Nothing AndAlso SO.Invoice <> -1 Then
                            CreateInvoice(SO, UserFullName, ListBoxIds, ListTotalBoxes, ListOrderLineIds, InventorySource)
                        Else
                            ' Without a valid invoice, the inventory items are still recorded
                            ' against the order, with Nothing as the final argument.
                            SaveInvoicedInventoryItems(ListBoxIds, ListOrderLineIds, ListTotalBoxes, SO, UserFullName, InventorySource, Nothing)
                        End If
                    End If
            End Select
        Catch ex As Exception
            result = False
            Throw (ex)
        Finally
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sales copies sale order lines. Procurement and Farm both copy purchase order lines. Any
    ''' other source returns the order unchanged.
    ''' </summary>
    Private Function GetOrderLinesByInventorySource(InventorySource As Integer, OrderLineIds As List(Of String), TotalBoxes As List(Of String), SaleOrder As SaleOrder, BoxIds As List(Of String)) As SaleOrder
        Select Case InventorySource
            Case CType(InventorySourceType.Sales, Integer)
                SaleOrder = GetSalesOrderLines(OrderLineIds, TotalBoxes, SaleOrder)
            Case CType(InventorySourceType.Procurement, Integer), CType(InventorySourceType.Farm, Integer)
                SaleOrder = GetPurchaseOrderOrderLine(OrderLineIds, TotalBoxes, SaleOrder)
        End Select

        Return SaleOrder
    End Function
    Private Function GetSalesOrderLines(OrderLineIds As List(Of String), TotalBoxes As List(Of String), SaleOrder As SaleOrder) As SaleOrder
        Dim SOL As SaleOrderLine
        Dim SaleOrders As Object
        Dim MaxIndex As Integer
        Dim m As Integer, i As Integer
        If OrderLineIds IsNot Nothing AndAlso OrderLineIds.Count > 0 Then
            SOL = New SaleOrderLine()
            MaxIndex = OrderLineIds.Count - 1
            For i = 0 To MaxIndex
                SOL = GetSaleOrderLine(CType(OrderLineIds(i), Integer))

                If SOL IsNot Nothing Then
                    SaleOrders = (From line In SaleOrder.Lines Where line.Id = SOL.Id Select line).ToList()
                    If SaleOrders.Count > 0 Then
                        For m = 0 To SaleOrder.Lines.Count - 1
                            If SaleOrder.Lines.Item(m).Id = SaleOrders(0).Id Then
                                SaleOrder.Lines.Item(m).Boxes += CType(TotalBoxes(i), Double)
                            End If
                        Next
                    Else
                        ' Id -1 marks the line as new. The check further down relies on it so that
                        ' only copied lines are added, not matched ones.
                        SOL.Id = -1
                        SOL.SaleOrderLineStores = New List(Of ThinSaleOrderLineStore)
                        SOL.OrderLineAdjustments = New List(Of OrderLineAdjustment)
                        SOL.SubLines = New List(Of SaleOrderSubLine)
                        SOL.Boxes = CType(TotalBoxes(i), Integer)
                        SOL = ClearFieldSaleOrderLines(SOL)

                    End If
                    If SaleOrder.Lines Is Nothing Then
                        SaleOrder.Lines = New List(Of SaleOrderLine)
                    End If
                    If SOL.Id = -1 Then
                        SaleOrder.Lines.Add(SOL)
                    End If
                End If
            Next

        End If
        Return SaleOrder
    End Function


    ''' <summary>
    ''' Resets the progress counters, approval and rejection stamps and UPC products on the same
    ''' instance and returns it. A copied line therefore starts as a fresh, unapproved line.
    ''' </summary>
    Private Function ClearFieldSaleOrderLines(SaleOrderLine As SaleOrderLine) As SaleOrderLine

        SaleOrderLine.BoxesAssigned = 0
        SaleOrderLine.BoxesInProcess = 0
        SaleOrderLine.BoxesInvoiced = 0
        SaleOrderLine.BoxesPending = 0
        SaleOrderLine.BoxesPlanned = 0
        SaleOrderLine.BoxesProduced = 0
        SaleOrderLine.BoxesProjected = 0
        SaleOrderLine.BoxesShipped = 0
        SaleOrderLine.BoxesToProduced = 0

        SaleOrderLine.FullBoxesAssigned = CType(0, Decimal)
        SaleOrderLine.FullBoxesInProcess = CType(0, Decimal)

        SaleOrderLine.FullBoxesPending = CType(0, Decimal)
        SaleOrderLine.FullBoxesPlanned = CType(0, Decimal)
        SaleOrderLine.FullBoxesProduced = CType(0, Decimal)

        SaleOrderLine.UnitsInProcess = CType(0, Decimal)
        SaleOrderLine.UnitsPending = CType(0, Decimal)
        SaleOrderLine.UnitsPlanned = CType(0, Decimal)
        SaleOrderLine.UnitsProduced = CType(0, Decimal)
        SaleOrderLine.UnitsProduced = CType(0, Decimal)
        SaleOrderLine.DateApproved = Nothing
        SaleOrderLine.ApprovedBy = Nothing
        SaleOrderLine.RejectedBy = Nothing
        SaleOrderLine.DateRejected = Nothing
        SaleOrderLine.LastDateModified = Nothing

        SaleOrderLine.UPCProducts = Nothing
        SaleOrderLine.StemsReturned = 0

        Return SaleOrderLine
    End Function

#End Region
End Class
