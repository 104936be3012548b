' Runs contact-center operations on production planning order lines: moving scenario rows to
' Status 2, rejecting boxes, and restoring rejected boxes, with each change logged to an audit
' table. It also builds UPC label text for a work order line, queries sale order sub-lines with
' checked sort columns, computes a GTIN-13 check digit and counts special card prints. Each method
' that writes opens its own connection and transaction and commits after the last statement. On
' any exception it rolls back and rethrows. Helpers receive the same SqlCommand, so their reads
' and writes join the caller's transaction and overwrite its CommandText.
Imports System.Data.SqlClient
Imports GalviNor.CrossCutting.Utilities
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports JalriNo.Enums.Integration
Imports JalriNo.General.DataAccess
Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

#Region "Contact Center"
    ''' <summary>
    ''' For each order line, if its scenario boxes pass validation, each Status 1 row of that
    ''' scenario becomes Status 2 with ScenarioId cleared. Its Boxes are then subtracted from the
    ''' order line's Status 0 rows. Any failure undoes all order lines together. When the method
    ''' returns at all, it returns True, because the failure path rethrows.
    ''' </summary>
    Public Function ConvertFromScenarioToReal(ByVal OrderLineIds As List(Of Integer), ByVal ScenarioId As Integer) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Dim SQL As String
        Dim _CommitedTransaction As Boolean

        Dim i As Integer = 0
        Dim CountProductionPlanningOrderLines = OrderLineIds.Count
        Dim Datatable As New DataTable
        Dim HasBoxes As Boolean = False
        Dim RowsAffected As Integer

        Try

            Connection.Open()
            Transaction = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            For Each OrderLineId As Integer In OrderLineIds
                HasBoxes = False

                ' Validation runs on the shared command, so it sees changes already made for
                ' earlier ids in the list. If an id appears twice, the second pass finds no Status
                ' 1 rows left and changes nothing.
                HasBoxes = ValidateProductionPlanningOrderLinesBoxes(OrderLineId, ScenarioId, Command)

                ' An order line that fails validation is skipped without any report. The other
                ' lines are still committed.
                If HasBoxes Then
                    SQL = " Select * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString() & " And Status = 1 And ScenarioId = " & ScenarioId.ToString()
                    Datatable = GetDataTable(SQL, Command)

                    For Each RowProductionPlanningOrderLine As DataRow In Datatable.Rows
                        ' The update does not touch Boxes, so the read that follows still returns
                        ' this row's box count, held in RowsAffected.
                        SQL = " UPDATE tblproductionPlanningOrderLines Set Status = 2, ScenarioId = NULL WHERE ProductionPlanningOrderLineId = " & RowProductionPlanningOrderLine("ProductionPlanningOrderLineId").ToString()
                        Command.CommandText = SQL
                        Command.ExecuteNonQuery()

                        SQL = " Select Boxes FROM tblproductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " & RowProductionPlanningOrderLine("ProductionPlanningOrderLineId").ToString()
                        Command.CommandText = SQL
                        ' A NULL Boxes value makes CInt throw, which rolls back the whole batch.
                        RowsAffected = CInt(Command.ExecuteScalar())

                        ' Every Status 0 row of the order line is reduced by the moved count, with
                        ' no floor at zero. For example, a moved row of 4 boxes turns a Status 0
                        ' row of 10 into 6, and a Status 0 row of 3 into -1.
                        SQL = " UPDATE tblProductionPlanningOrderLines Set Boxes = Boxes - " & RowsAffected.ToString() & " WHERE OrderLineId = " & OrderLineId.ToString()
                        SQL = SQL & " And Status = 0"
                        Command.CommandText = SQL
                        Command.ExecuteNonQuery()
                    Next
                End If

            Next


            _CommitedTransaction = True
            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            _CommitedTransaction = False
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try
        Return _CommitedTransaction
    End Function

    ''' <summary>
    ''' Returns True when the scenario's Status 1 boxes plus all Status 2 boxes for the order line
    ''' are within tblOrderLines.Boxes. For example, with an order of 100, 60 in Status 2 and 40
    ''' planned, the total is exactly 100, which passes. With 50 planned the total is 110, which
    ''' fails. The command's CommandText is left holding the last query.
    ''' </summary>
    Protected Function ValidateProductionPlanningOrderLinesBoxes(ByVal OrderLineId As Integer, ByVal ScenarioId As Integer, ByRef Command As SqlCommand) As Boolean
        Dim SQL As String
        SQL = " Select ISNULL(SUM(Boxes), 0) FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString() & " And Status = 1 And ScenarioId = " & ScenarioId.ToString()
        Command.CommandText = SQL
        Dim TotalBoxesPlanned As Integer = CInt(Command.ExecuteScalar())

        SQL = "Select COUNT(*) FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString() & " And Status = 2 "
        Command.CommandText = SQL
        ' The count check comes first because SUM over no rows yields NULL, and CInt would fail on
        ' it. The Status 1 query avoids this with ISNULL instead.
        Dim CountPending As Integer = CInt(Command.ExecuteScalar())

        Dim TotalBoxesPending As Integer

        If CountPending > 0 Then
            SQL = " Select SUM(Boxes) FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString() & " And Status = 2 "
            Command.CommandText = SQL
            TotalBoxesPending = CInt(Command.ExecuteScalar())
        Else
            TotalBoxesPending = 0
        End If

        ' If no tblOrderLines row matches, ExecuteScalar returns Nothing and CInt gives 0.
        ' Validation then fails unless nothing is planned or in Status 2.
        SQL = " Select Boxes FROM tblOrderLines WHERE LineId = " & OrderLineId.ToString()
        Command.CommandText = SQL
        Dim TotalBoxes As Integer = CInt(Command.ExecuteScalar())

        Dim TotalBoxesRequired As Integer = TotalBoxesPending + TotalBoxesPlanned

        If TotalBoxesRequired > TotalBoxes Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' For each order line, every planning row's boxes, whatever its status, are added to
    ''' tblOrderLines.BoxesRejected. Those rows are then set to 0 boxes, and a "Rejected" audit row
    ''' is written for each. BoxesList is not read.
    ''' </summary>
    Public Function RejectProductionPlanningOrderLines(ByVal OrderLineIds As List(Of Integer), ByVal BoxesList As List(Of Integer), ByVal UserName As String) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Dim SQL As String
        Dim _CommitedTransaction As Boolean

        Dim i As Integer = 0
        Dim CountProductionPlanningOrderLines = OrderLineIds.Count
        Dim RowsAffected As Integer
        Dim BoxesForReject As Integer

        Try

            Connection.Open()
            Transaction = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            For Each OrderLineId As Integer In OrderLineIds

                BoxesForReject = 0

                Dim DataTable = New DataTable

                ' ISNULL makes an order line with no planning rows add 0 and write no audit rows.
                ' If an id is repeated, its second pass adds 0, because the boxes were already
                ' zeroed.
                SQL = " Select ISNULL(SUM(Boxes), 0) FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString()
                Command.CommandText = SQL
                BoxesForReject = CInt(Command.ExecuteScalar())

                SQL = " UPDATE tblOrderLines Set BoxesRejected =  BoxesRejected + " & BoxesForReject.ToString() & " WHERE LineId = " & OrderLineId.ToString()
                Command.CommandText = SQL
                Command.ExecuteNonQuery()

                SQL = " UPDATE tblProductionPlanningOrderLines Set Boxes = 0 WHERE OrderLineId = " & OrderLineId.ToString()
                Command.CommandText = SQL
                Command.ExecuteNonQuery()

                ' The rows are re-read after zeroing, so every audit row gets NewValue "0". The
                ' rejected total lives only in BoxesRejected.
                SQL = " Select * FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString()
                DataTable = GetDataTable(SQL, Command)

                For Each RowProductionPlanningOrderLine As DataRow In DataTable.Rows
                    Dim ProductionPlanningOrderLineId As Integer = CInt(RowProductionPlanningOrderLine("ProductionPlanningOrderLineId"))
                    Dim Boxes As Integer = CInt(RowProductionPlanningOrderLine("Boxes"))
                    SaveProductionPlanningOrderLineChanges(ProductionPlanningOrderLineId, OrderLineId, UserName, "Rejected", "", CStr(Boxes), Command)
                Next

                i = i + 1
            Next
            _CommitedTransaction = True
            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            _CommitedTransaction = False
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try
        Return _CommitedTransaction
    End Function

    ''' <summary>
    ''' Inserts one audit row stamped with the database server's GETDATE(). The text values go
    ''' through FormatSQLString. The insert runs on the caller's command, so it commits or rolls
    ''' back with the caller's changes.
    ''' </summary>
    Protected Sub SaveProductionPlanningOrderLineChanges(ByVal ProductionPlanningOrderLineId As Integer, ByVal OrderLineId As Integer, ByVal ChangedBy As String, ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByRef Command As SqlCommand)
        Dim SQL As String
        SQL = " INSERT INTO tblProductionPlanningOrderLinesAndChanges(ProductionPlanningOrderLineId, OrderLineId, ChangedBy, LogDate, FieldName, OldValue, NewValue)"
        SQL &= "Values("
        SQL &= ProductionPlanningOrderLineId.ToString() & ","
        SQL &= OrderLineId.ToString() & ","
        SQL += FormatSQLString(ChangedBy) + ","
        SQL &= "GETDATE(),"
        SQL += FormatSQLString(FieldName) + ","
        SQL += FormatSQLString(OldValue) + ","
        SQL += FormatSQLString(NewValue) + ")"

        Command.CommandText = SQL
        Command.ExecuteNonQuery()
    End Sub
#End Region


    ''' <summary>
    ''' Builds printer text by appending GetUPCText output. A non-combo product produces one label.
    ''' A combo produces one label per entry in UPCProducts, each with that product's own name,
    ''' number, price and pull date. The sale order's customer decides whether pull dates are split.
    ''' </summary>
    Public Function GetTextProductionWorkOrderUPCs(ByVal PrinterModel As DBManagerPrinting.PrinterModelInfo, ByVal PrinterName As String, ByVal UPCType As Integer, ByVal Slot As String, ByVal ProductionWorkOrderLine As ProductionWorkOrderLine, ByVal BoxIds As String) As String

        Dim Text As String
        Dim IsBlank As Boolean
        Dim Units As Integer

        Dim ProductName As String
        Dim UPCNumber As String
        Dim PullDate As String
        Dim ShortPullDate As String = ""
        Dim RetailPrice As String
        Dim CustomerId As Integer
        Dim Quantity As Integer
        Dim customerPullDate As String

        Dim DBManagerPrinting As New DBManagerPrinting(ConnString)
        Dim DbManagerSale As New DBManagerSales(ConnString)

        Dim arrBoxesIds() As String
        arrBoxesIds = BoxIds.Split(","c)
        ' countBox is one less than the number of comma-separated pieces. For example, "5,6,7,"
        ' splits into four pieces and gives 3, while "5,6,7" gives 2.
        Dim countBox As Integer = arrBoxesIds.Length - 1
        Dim saleorder As ThinSaleOrder = DbManagerSale.GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId)
        ' UsePullDateCoded returns an object. When it is Nothing or DBNull, the pull dates are
        ' passed on unchanged.
        Dim useDefautPullDate As Object = UsePullDateCoded(saleorder.Customer.Id)
        Dim description As String = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Comments.Trim


        UPCNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim
        PullDate = ProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim
        RetailPrice = ProductionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim
        CustomerId = ProductionWorkOrderLine.SaleOrderLine.Product.Id

        If Not ProductionWorkOrderLine.SaleOrderLine.Product.IsCombo Then
            ' Quantity is the box count times the line's bunches, for example 3 × 10 = 30.
            Quantity = (CDec(countBox) * ProductionWorkOrderLine.SaleOrderLine.Bunches)
            ProductName = ProductionWorkOrderLine.SaleOrderLine.Product.Name.Trim
            ' A "-" value is blanked here, in the non-combo branch only. The combo branch passes
            ' its UPCLabel values as they are.
            If UPCNumber = "-" Then
                UPCNumber = ""
            End If

            If RetailPrice = "-" Then
                RetailPrice = ""
            End If

            If PullDate = "-" Then
                PullDate = ""
            End If
            ' When the customer flag is 1, a two-character pull date is split: its first character
            ' becomes PullDate and its second becomes ShortPullDate. Any other length blanks both.
            If Not useDefautPullDate Is Nothing AndAlso useDefautPullDate IsNot System.DBNull.Value Then
                If CInt(useDefautPullDate) = 1 Then
                    customerPullDate = PullDate
                    If customerPullDate.Trim().Length = 2 Then
                        PullDate = customerPullDate.Substring(0, 1)
                        ShortPullDate = customerPullDate.Substring(1, 1)
                    Else
                        PullDate = ""
                        ShortPullDate = ""
                    End If

                End If
            End If

            Text &= DBManagerPrinting.GetUPCText(PrinterModel, UPCType, ProductName, UPCNumber, RetailPrice, PullDate, Slot, description, Quantity, ShortPullDate, "", "", "", "")
            IsBlank = False
        Else
            Dim thinProduct As ThinProduct = New ThinProduct
            Dim product As Product = New Product

            ' This name is overwritten by every loop pass. If UPCProducts is empty, nothing is
            ' appended and the function returns Nothing.
            ProductName = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Name.Trim
            Units = 0
            For Each productSpecification As ProductSpecification In ProductionWorkOrderLine.SaleOrderLine.UPCProducts
                ProductName = productSpecification.Product.Name.Trim
                UPCNumber = productSpecification.UPCLabel.Number
                PullDate = productSpecification.UPCLabel.PullDate
                RetailPrice = productSpecification.UPCLabel.RetailPrice
                ' In a combo, each product's quantity is scaled by the box count. For example, 3
                ' boxes of a product with Quantity 2 gives 6.
                Quantity = countBox * productSpecification.Product.Quantity

                If Not useDefautPullDate Is Nothing AndAlso useDefautPullDate IsNot System.DBNull.Value Then
                    If CInt(useDefautPullDate) = 1 Then
                        customerPullDate = PullDate
                        If customerPullDate.Trim().Length = 2 Then
                            PullDate = customerPullDate.Substring(0, 1)
                            ShortPullDate = customerPullDate.Substring(1, 1)
                        Else
                            PullDate = ""
                            ShortPullDate = ""
                        End If

                    End If
                End If
                Text &= DBManagerPrinting.GetUPCText(PrinterModel, UPCType, ProductName, UPCNumber, RetailPrice, PullDate, Slot, description, Quantity, ShortPullDate, "", "", "", "")
                IsBlank = False
                Units += 1
            Next
        End If


        Return Text
    End Function

    ''' <summary>
    ''' For each order line with BoxesRejected above 0, copies the earliest planning row as a new
    ''' Status 2 row carrying the rejected count. It also copies that row's flower rows to the new
    ''' id, resets BoxesRejected to 0 and logs a "Restore" audit row.
    ''' </summary>
    Public Function RestoreProductionPlanningOrderLines(ByVal OrderLineIds As List(Of Integer), ByVal UserName As String) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Dim SQL As String
        Dim _CommitedTransaction As Boolean

        Dim i As Integer = 0
        Dim CountProductionPlanningOrderLines = OrderLineIds.Count
        Dim RowsAffected As Integer
        Dim BoxesForReject As Integer
        Dim NewProductionPlanningOrderLineId As Integer

        Try

            Connection.Open()
            Transaction = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            For Each OrderLineId As Integer In OrderLineIds

                SQL = " Select BoxesRejected FROM tblOrderLines WHERE LineId = " & OrderLineId.ToString()
                Command.CommandText = SQL
                BoxesForReject = CInt(Command.ExecuteScalar())

                If BoxesForReject > 0 Then

                    Dim DataTable = New DataTable

                    ' TOP(1) with ascending id picks the earliest row. Its Priority, Units and
                    ' IsBuiltIn become the template for the new row.
                    SQL = " Select TOP(1) * FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & OrderLineId.ToString() & " ORDER BY ProductionPlanningOrderLineId ASC "
                    DataTable = GetDataTable(SQL, Command)

                    For Each RowPlanningOrderLine As DataRow In DataTable.Rows
                        SQL = " INSERT INTO tblProductionPlanningOrderLines(OrderLineId, ProductionPlanningOrderId, Priority, Units, Boxes, DateCreated, CreatedBy, IsBuiltIn, Status, ScenarioId, DatePlanningModified) VALUES("
                        SQL += FormatSQLString(RowPlanningOrderLine("OrderLineId").ToString()) + ","
                        SQL += FormatSQLString(RowPlanningOrderLine("ProductionPlanningOrderId").ToString()) + ","
                        SQL += FormatSQLString(RowPlanningOrderLine("Priority").ToString) + ","
                        ' The numeric text is put in the SQL as a literal. Replacing commas turns
                        ' a culture-formatted "2,5" into "2.5".
                        SQL &= RowPlanningOrderLine("Units").ToString().Replace(",", ".") & ","
                        SQL += FormatSQLString(BoxesForReject) + ","
                        SQL &= "GETDATE(),"
                        SQL += FormatSQLString(UserName) + ","
                        SQL += FormatSQLString(RowPlanningOrderLine("IsBuiltIn").ToString) + ","
                        SQL &= "2,"
                        SQL &= "NULL,"
                        SQL &= "GETDATE())"

                        Command.CommandText = SQL
                        Command.ExecuteNonQuery()

                        ' @@IDENTITY is read on the same connection straight after the insert,
                        ' giving the new row's id. The flower copies use this id.
                        Command.CommandText = "Select @@IDENTITY"
                        NewProductionPlanningOrderLineId = CInt(Command.ExecuteScalar().ToString())

                        Dim DataTableFlowers = New DataTable

                        SQL = " Select * FROM tblProductionPlanningOrderLinesFlowers WHERE ProductionPlanningOrderLineId = " & RowPlanningOrderLine("ProductionPlanningOrderLineId").ToString()
                        DataTableFlowers = GetDataTable(SQL, Command)

                        For Each RowFlower As DataRow In DataTableFlowers.Rows
                            SQL = " INSERT INTO tblProductionPlanningOrderLinesFlowers(ProductionPlanningOrderLineId, IsPrimary, Code, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Stems, DateCreated, CreatedBy, IsBuiltIn, SequenceNumber, Bunches) VALUES("
                            SQL += FormatSQLString(NewProductionPlanningOrderLineId) + ","
                            SQL += FormatSQLString(RowFlower("IsPrimary").ToString()) + ","
                            SQL += FormatSQLString(RowFlower("Code").ToString()) + ","
                            SQL += FormatSQLString(RowFlower("FlowerTypeId").ToString()) + ","
                            SQL += FormatSQLString(RowFlower("FlowerGradeId").ToString()) + ","
                            SQL += FormatSQLString(RowFlower("FlowerColorId").ToString()) + ","
                            SQL += FormatSQLString(RowFlower("FlowerVarietyId").ToString()) + ","
                            SQL &= RowFlower("Stems").ToString().Replace(",", ".") & ","
                            SQL &= " GETDATE(),"
                            SQL += FormatSQLString(UserName) + ","
                            SQL += FormatSQLString(RowFlower("IsBuiltIn").ToString()) + ","
                            SQL += FormatSQLString(RowFlower("SequenceNumber").ToString()) + ","
                            SQL &= RowFlower("Bunches").ToString().Replace(",", ".") & ")"
                            Command.CommandText = SQL
                            Command.ExecuteNonQuery()
                        Next

                    Next
                    ' The reset and the audit row happen even when no planning row was found. The
                    ' audit row then reuses the id from an earlier order line in the list, or 0
                    ' for the first.
                    SQL = " UPDATE tblOrderLines Set BoxesRejected = 0 WHERE LineId = " & OrderLineId.ToString()
                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()
                    SaveProductionPlanningOrderLineChanges(NewProductionPlanningOrderLineId, OrderLineId, UserName, "Restore", "", CStr(BoxesForReject), Command)
                End If

                i = i + 1
            Next
            _CommitedTransaction = True
            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            _CommitedTransaction = False
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try
        Return _CommitedTransaction
    End Function

    ''' <summary>
    ''' Keeps only the comma-separated pieces that Integer.TryParse accepts. For example, "12,
    ''' 7,abc" becomes "12, 7". If none pass, the IN list is empty and the database rejects the
    ''' query.
    ''' </summary>
    Public Function GetSaleOrderSubLinesDataTable(ByVal OrderSubLineIds As String) As DataTable

        Dim SQL As String

        OrderSubLineIds = String.Join(",", OrderSubLineIds.Split(","c).Where(Function(id) Integer.TryParse(id, Nothing)))
        SQL = "Select * FROM [qryOrderSubLines] WHERE OrderSubLineId In ( " & OrderSubLineIds & ") ORDER BY Customer ASC, OrderId ASC, LineId ASC "
        Return GetDataTable(SQL, 900)

    End Function

    ''' <summary>
    ''' Returns only sub-lines that have a gift message. Empty sort arguments default to PONumber
    ''' and ASC before they are checked.
    ''' </summary>
    Public Function GetSaleOrderSubLinesDataTable(ByVal OrderSubLineId As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim SQL As String

        If SortBy = "" Then
            SortBy = "PONumber"
        End If

        If SortMode = "" Then
            SortMode = "ASC"
        End If

        OrderSubLineId = String.Join(",", OrderSubLineId.Split(","c).Where(Function(id) Integer.TryParse(id, Nothing)))
        SQL = "Select * FROM [qryOrderSubLines] WHERE OrderSubLineId In (" & OrderSubLineId.Trim & ") And GiftMessage Is Not NULL  "

        ' Sort names are checked against the view's columns through a zero-row query. Unknown
        ' names throw.
        SortBy = GetOrderSubLinesSortColumns(SortBy, "SELECT TOP 0 * FROM [qryOrderSubLines]")
        SortMode = GetSortDirection(SortMode)

        ' Sorts on the ShipMethodCode text before its first underscore. CHARINDEX in "ABC_X" is 4,
        ' and SUBSTRING from 0 for 4 yields "ABC". With no underscore the length is 0, so the
        ' whole code is used.
        If SortBy.Contains("ShipMethodCode") Then
            SortBy = SortBy.Replace("ShipMethodCode", "IIF(LEN(SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode))) > 0, SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode)), ShipMethodCode)")
        End If

        SQL &= " ORDER BY " & SortBy.Trim & " " & SortMode.Trim()
        Return GetDataTable(SQL, 900)

    End Function
    ''' <summary>
    ''' Returns sub-lines with FileSend = 0 and adds an empty BoxId column. Because the schema query
    ''' includes BoxId, it is also an accepted sort column. This method has no default sort, so an
    ''' empty SortBy throws in the column check.
    ''' </summary>
    Public Function GetSaleOrderSubLinesNotFileSend(ByVal OrderSubLineIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim SQL As String

        OrderSubLineIds = String.Join(",", OrderSubLineIds.Split(","c).Where(Function(id) Integer.TryParse(id, Nothing)))
        SQL = "  SELECT NULL  AS BoxId,  qryOrderSubLines.* "
        SQL &= " FROM [qryOrderSubLines] "
        SQL &= " WHERE qryOrderSubLines.OrderSubLineId IN ( " & OrderSubLineIds & ") AND FileSend = 0 "
        SortBy = GetOrderSubLinesSortColumns(SortBy, "SELECT TOP 0 NULL AS BoxId, qryOrderSubLines.* FROM [qryOrderSubLines]")
        SortMode = GetSortDirection(SortMode)
        If SortBy.Contains("ShipMethodCode") Then
            SortBy = SortBy.Replace("ShipMethodCode", "IIF(LEN(SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode))) > 0, SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode)), ShipMethodCode)")
        End If
        SQL &= " ORDER BY " & SortBy.ToString() & " " & SortMode.Trim()
        Return GetDataTable(SQL, 900)

    End Function

    ''' <summary>
    ''' Each comma-separated name must be a column in the result of SchemaQuery, and each call runs
    ''' that query. The names are returned in the schema's own spelling. DataColumnCollection
    ''' matches names without regard to case, so "ponumber" comes back as "PONumber".
    ''' </summary>
    Private Function GetOrderSubLinesSortColumns(ByVal SortBy As String, ByVal SchemaQuery As String) As String
        Dim Columns As DataColumnCollection = GetDataTable(SchemaQuery, 900).Columns
        Dim Names As New List(Of String)
        For Each Name As String In SortBy.Split(","c)
            Dim ColumnName As String = Name.Trim()
            If Not Columns.Contains(ColumnName) Then
                Throw New ArgumentException("Unknown sort column: " & ColumnName, "SortBy")
            End If
            Names.Add(Columns(ColumnName).ColumnName)
        Next
        Return String.Join(", ", Names)
    End Function

    ''' <summary>
    ''' Accepts only ASC, DESC or empty, ignoring case and spaces. For example, " desc " becomes
    ''' "DESC". An empty value leaves the ORDER BY on the server's default, ascending.
    ''' </summary>
    Private Function GetSortDirection(ByVal SortMode As String) As String
        Dim Mode As String = SortMode.Trim().ToUpperInvariant()
        If Mode <> "" AndAlso Mode <> "ASC" AndAlso Mode <> "DESC" Then
            Throw New ArgumentException("Unknown sort direction: " & Mode, "SortMode")
        End If
        Return Mode
    End Function

    ''' <summary>
    ''' Any length other than 13 returns -1, and a non-digit makes Convert.ToInt32 throw. The
    ''' weights run 3, 1, 3 and so on, starting from the leftmost character. For example,
    ''' "0000000000001" sums to 3, and (1000 - 3) Mod 10 = 7. With at most 243 possible, the sum
    ''' stays below 1000, so the result is never negative.
    ''' </summary>
    Public Function CalculateChecksumDigitGTIN13(ByVal Code As String) As Integer

        If Code.Length <> 13 Then
            Return -1
        End If

        Dim digit As Integer
        Dim weight As Integer
        Dim sum As Integer = 0
        sum = 0
        digit = 0
        weight = 1

        ' Position counts down from 13 while weight steps through the characters left to right.
        ' The first character therefore has the odd position 13.
        For position As Integer = Code.Length To 1 Step -1
            digit = Convert.ToInt32(Code.Substring(weight - 1, 1))
            If position Mod 2 = 0 Then
                sum += digit * 1
            Else
                sum += digit * 3
            End If
            weight += 1
        Next
        ' Calculate check digit value.
        Return (1000 - sum) Mod 10

    End Function

    ''' <summary>
    ''' Adds one to SpecialCardPrinted for each listed sub-line that has a gift message, treating
    ''' NULL as 0. The whole list is applied in one transaction. A repeated id is counted twice.
    ''' </summary>
    Public Sub UpdateSpecialCardPrinted(ByVal orderSubLineIds As String)

        Dim sql As String
        Dim datatable As DataTable
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim arr() As String
        Dim i As Integer = 0
        Dim CountProductionWorkOrderLines As Integer
        Dim orderSubLineId As String

        Try

            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
            arr = orderSubLineIds.Split(","c)
            CountProductionWorkOrderLines = arr.Length - 1
            i = 0
            While i <= CountProductionWorkOrderLines

                orderSubLineId = arr(i)
                sql = " UPDATE tblOrderSubLines SET SpecialCardPrinted = ISNULL(SpecialCardPrinted, 0) + 1 WHERE OrderSubLineId =  @OrderSubLineId AND GiftMessage IS NOT NULL"

                Command.CommandText = sql
                ' The parameter is cleared before each pass. Without this, AddWithValue would add
                ' a second @OrderSubLineId to the reused command and the statement would fail.
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@OrderSubLineId", orderSubLineId.Trim())
                Command.ExecuteNonQuery()
                i = i + 1

            End While

            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try

    End Sub

End Class
