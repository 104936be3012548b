' Persists procurement farm order lines and imported flower purchase orders.
' SaveFarmOrderLinesProcurement opens one connection and transaction and hands a single SqlCommand
' to private helpers that insert, update or delete tblFarmLines rows and assign vendors, so every
' statement in a batch commits or rolls back together. Because the command is shared, the helpers
' set its Parameters, CommandType and CommandText themselves. Vendor assignment may, depending on
' a sales setting, reprice each line from the newest purchase order bought from that vendor for
' the line's recipe. The imported order path inserts a flower purchase order only when every
' imported line exists, then loads its boxes into inventory in a second transaction.
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Companies.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports System.Data.SqlClient

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

    ''' <summary>
    ''' Dispatches each line by its State, and lines in any other state are skipped. An exception
    ''' from any helper rolls back every statement of the batch and is rethrown, so the caller never
    ''' sees a partial save. The returned list is the input minus its Deleted lines.
    ''' </summary>
    Public Function SaveFarmOrderLinesProcurement(ByVal FarmOrderLines As List(Of FarmOrderLine)) As List(Of FarmOrderLine)
        Dim DBMgrProd As New DBManagerProducts(ConnString)
        Dim DBMgrFlowers As New DBManagerFlowers(ConnString)
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Tran As SqlTransaction
        Dim SQLcmd As String
        Dim PreviousLine As FarmOrderLine

        Conn.Open()
        Tran = Conn.BeginTransaction
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.Transaction = Tran

        Try
            For Each oLine As FarmOrderLine In FarmOrderLines
                If oLine.State = ObjectState.Deleted Then
                    DeleteFarmLine(oLine.SubLineId, Command)
                ElseIf oLine.State = ObjectState.Added Then
                    oLine = InsertFarmLine(oLine, Command)
                    ' Here VendorId -1 means no vendor. A line with VendorId 0 still reaches
                    ' AssignProductVendor, whose else branch writes NULL into the vendor fields.
                    If oLine.VendorId <> -1 Then
                        'assign vendor to product order line
                        AssignProductVendor(oLine.SubLineId.ToString, oLine.VendorId, oLine.CreatedBy, Command)
                    End If
                ElseIf oLine.State = ObjectState.Modified Then
                    ' UpdateFarmLine leaves VendorId unchanged, so the row read next still holds
                    ' the stored vendor. The assignment then runs only when the vendor really
                    ' changed, e.g. stored 7 and new 9.
                    UpdateFarmLine(oLine.SubLineId, oLine.Boxes, oLine.Pack, oLine.Cost, oLine.BoxCode, Command)
                    PreviousLine = GetFarmOrderLine(oLine.SubLineId, Command)
                    ' And evaluates both sides, so PreviousLine must not be Nothing, or the batch
                    ' fails and rolls back.
                    If oLine.VendorId <> -1 And PreviousLine.VendorId <> oLine.VendorId Then
                        'assign vendor to product order line
                        AssignProductVendor(oLine.SubLineId.ToString, oLine.VendorId, oLine.CreatedBy, Command)
                    End If
                End If
            Next
            ' The commit happens once, after every line has succeeded.
            Tran.Commit()
        Catch ex As Exception
            Tran.Rollback()
            Throw ex
        Finally
            Conn.Close()
            Tran.Dispose()
            Command.Dispose()
            Conn.Dispose()
        End Try
        Return FarmOrderLines.Where(Function(x) x.State <> ObjectState.Deleted).ToList

    End Function

    ''' <summary>
    ''' Inserts one farm line on the shared command, writes the new identity into the passed
    ''' object's SubLineId and returns that same object.
    ''' </summary>
    Private Function InsertFarmLine(ByVal FarmOrderLine As FarmOrderLine, ByRef Command As SqlCommand) As FarmOrderLine
        Dim SQLcmd As String
        Dim DBMgrProd As New DBManagerProducts(ConnString)
        Dim InstanceInserted As Boolean = False

        ' ComponentId 0 and -1 both mean no component. Any other value is treated as a recipe
        ' template and is replaced by a freshly created instance id before the insert.
        Dim HasComponent As Boolean = FarmOrderLine.ComponentId <> 0 And FarmOrderLine.ComponentId <> -1
        If HasComponent Then
            'create a product component instance
            FarmOrderLine.ComponentId = GetProductComponentInstance(FarmOrderLine.ComponentId, FarmOrderLine.CreatedBy, Command)
        End If

        SQLcmd = "INSERT INTO tblFarmLines (LineId, Boxes, Pack, BoxCode, VendorId, Cost, ComponentId, DateCreated, CreatedBy) VALUES ("
        SQLcmd &= "@LineId, @Boxes, @Pack, @BoxCode, @VendorId, @Cost, @ComponentId, GETDATE(), @CreatedBy)"

        Command.CommandType = CommandType.Text
        Command.CommandText = SQLcmd
        Command.Parameters.Clear()
        ' The sentinels differ per column: LineId -1 and VendorId 0 become NULL, while VendorId -1
        ' is stored as -1, which DeleteFarmLines also treats as unassigned.
        Command.Parameters.AddWithValue("@LineId", If(FarmOrderLine.LineId <> -1, CObj(FarmOrderLine.LineId), DBNull.Value))
        Command.Parameters.AddWithValue("@Boxes", FarmOrderLine.Boxes)
        Command.Parameters.AddWithValue("@Pack", FarmOrderLine.Pack)
        Command.Parameters.AddWithValue("@BoxCode", If(CObj(FarmOrderLine.BoxCode), DBNull.Value))
        Command.Parameters.AddWithValue("@VendorId", If(FarmOrderLine.VendorId <> 0, CObj(FarmOrderLine.VendorId), DBNull.Value))
        Command.Parameters.AddWithValue("@Cost", FarmOrderLine.Cost)
        Command.Parameters.AddWithValue("@ComponentId", If(HasComponent, CObj(FarmOrderLine.ComponentId), DBNull.Value))
        Command.Parameters.AddWithValue("@CreatedBy", If(CObj(FarmOrderLine.CreatedBy), DBNull.Value))
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()

        ' @@IDENTITY runs on the same connection and transaction, so it gives the identity just
        ' generated by the insert above.
        SQLcmd = "SELECT  @@IDENTITY "
        Command.CommandText = SQLcmd
        FarmOrderLine.SubLineId = Command.ExecuteScalar()

        Return FarmOrderLine
    End Function

    ''' <summary>
    ''' Runs the stored procedure on the shared command, so parameters must already be cleared. It
    ''' leaves CommandType as StoredProcedure and CommandTimeout at 100 seconds. Later helpers reset
    ''' the type, but the timeout stays for the rest of the batch.
    ''' </summary>
    Private Function GetProductComponentInstance(ByVal recipeId As Integer, ByVal createdBy As String,
                                                 ByRef Command As SqlClient.SqlCommand) As Integer
        Dim RecipeInstanceId As Integer
        Command.CommandTimeout = 100
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "GetProductComponentInstance"

        Command.Parameters.AddWithValue("@RecipeTemplateId", recipeId)
        Command.Parameters.AddWithValue("@UserName", createdBy)


        Dim Obj As Object = Command.ExecuteScalar()
        ' DBNull is not Nothing, so a NULL result reaches CInt and throws rather than taking the
        ' explicit failure branch. Either way the caller's transaction rolls back.
        If Obj IsNot Nothing Then
            RecipeInstanceId = CInt(Obj)
        Else
            Throw New Exception("GetProductComponentInstance failed")
        End If
        Command.Parameters.Clear()

        Return RecipeInstanceId
    End Function

    ''' <summary>
    ''' The numeric values are embedded in the text and only BoxCode is a parameter. A Nothing
    ''' BoxCode is stored as an empty string, unlike the insert, which stores NULL.
    ''' </summary>
    Private Sub UpdateFarmLine(ByVal SubLineId As Integer, ByVal Boxes As Integer, ByVal Pack As Integer,
                               ByVal Cost As Single, ByVal BoxCode As String, ByRef Command As SqlCommand)
        Dim SQLcmd As String

        SQLcmd = "UPDATE tblFarmLines SET"
        SQLcmd &= " Boxes = " & Boxes.ToString
        SQLcmd &= ", Pack = " & Pack.ToString
        ' Invariant culture keeps the decimal point a dot, so 1.5 is written as 1.5 rather than
        ' 1,5 under a comma-decimal culture.
        SQLcmd &= ", Cost = " & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
        SQLcmd &= ", BoxCode = @BoxCode"
        SQLcmd &= " WHERE SubLineId = " & SubLineId.ToString

        Command.CommandType = CommandType.Text
        Command.CommandText = SQLcmd
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@BoxCode", If(BoxCode, String.Empty))
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    Private Sub DeleteFarmLine(ByVal SubLineId As Integer, ByRef Command As SqlCommand)
        Dim SQLcmd As String

        SQLcmd = "DELETE FROM tblFarmLines WHERE SubLineId = " & SubLineId.ToString

        Command.CommandType = CommandType.Text
        Command.CommandText = SQLcmd
        Command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' FarmLines is a comma-separated list of SubLineIds pasted into an IN clause, e.g. "12,15". A
    ''' positive VendorId stamps the vendor, the date and the trimmed AssignedBy; zero or a negative
    ''' value clears all three.
    ''' </summary>
    Private Sub AssignProductVendor(ByVal FarmLines As String, ByVal VendorId As Integer, ByVal AssignedBy As String, ByVal Command As SqlClient.SqlCommand)
        Dim SQLcmd As String
        Dim DateAssigned As Date = Date.Now

        Dim SettingsMgr As New DBManagerSettings(ConnString)
        Dim salesSettings = SettingsMgr.GetSalesSettings
        ' Cost recalculation is tied to this same GenerateFarmLineOnSaleLineApproval setting, not
        ' to a separate one.
        Dim GenerateFarmLineOnSaleLineApproval As Boolean = salesSettings("GenerateFarmLineOnSaleLineApproval")
        Dim UpdateFarmLineCostOnFarmLineAssignment As Boolean = GenerateFarmLineOnSaleLineApproval

        Command.CommandType = CommandType.Text
        Command.Parameters.Clear()

        If VendorId > 0 Then
            SQLcmd = "UPDATE tblFarmLines SET VendorId = " & VendorId.ToString
            ' The date is written in the ISO 8601 form with invariant culture, so SQL Server
            ' parses it regardless of its language settings.
            SQLcmd &= ", DateAssigned = '" & DateAssigned.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', AssignedBy = @AssignedBy "
            SQLcmd &= " WHERE SubLineId IN (" & FarmLines & ")"
            Command.Parameters.AddWithValue("@AssignedBy", AssignedBy.Trim)
        Else
            SQLcmd = "UPDATE tblFarmLines SET VendorId = NULL "
            SQLcmd &= ", DateAssigned = NULL, AssignedBy = NULL "
            SQLcmd &= " WHERE SubLineId IN (" & FarmLines & ")"
        End If

        Command.CommandText = SQLcmd
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()

        If UpdateFarmLineCostOnFarmLineAssignment Then
            'update farm lines costs for those lines of the recipe purchased to the vendor
            Dim lstFarmLines() As String = FarmLines.Split(",")
            For Each salesLineId As String In lstFarmLines
                UpdateFarmLineCost(salesLineId, Command)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the line's recipe and vendor from the view. For each row it looks up the newest
    ''' purchase order with a positive cost for that pair and copies that cost into the line; when
    ''' no such order exists the existing Cost is kept.
    ''' </summary>
    Private Sub UpdateFarmLineCost(ByVal FarmLineId As Integer, ByRef Command As SqlCommand)
        Dim dsExist As DataTable
        Dim SQLcmd As String
        Dim RecipeId As Integer
        Dim VendorId As Object
        Dim LatestPOId As Nullable(Of Integer)
        Dim UnitCost As Decimal

        Command.CommandType = CommandType.Text
        SQLcmd = "SELECT *  FROM qryFarmOrderLinesNewProductModel WHERE SubLineId = " & FarmLineId.ToString
        dsExist = GetDataTable(SQLcmd, Command)
        For Each dr As DataRow In dsExist.Rows
            RecipeId = dr("RecipeId")
            VendorId = dr("VendorId")
            'get latest POId that was purchased to that vendor for that recipe
            LatestPOId = GetLatestPOIdPurchased(RecipeId, VendorId, Command)
            If LatestPOId.HasValue Then
                'get the cost of the recipe, purchased to that vendor at the latest order
                UnitCost = GetProductOrderLineCost(LatestPOId, RecipeId, VendorId, Command)
                Command.CommandType = CommandType.Text
                SQLcmd = "UPDATE tblFarmLines SET Cost = " + DBManagerCommon.FormatSQLString(UnitCost)
                SQLcmd &= " WHERE SubLineId = " & FarmLineId.ToString
                Command.CommandText = SQLcmd
                Command.ExecuteNonQuery()
            End If
        Next

    End Sub

    ''' <summary>
    ''' MAX returns NULL when no order matches, CInt then throws, and the catch turns that into
    ''' Nothing. So both "no order" and a failed query read as no value.
    ''' </summary>
    Private Function GetLatestPOIdPurchased(ByVal RecipeId As Integer, ByVal VendorId As Integer, ByRef Command As SqlCommand) As Nullable(Of Integer)
        Dim result As Nullable(Of Integer)
        Try
            Dim SQLcmd As String
            Command.CommandType = CommandType.Text
            SQLcmd = "SELECT MAX(POId) FROM qryProductOrderLines WHERE Recipeid = " & RecipeId.ToString & " AND VendorId = " & VendorId.ToString & " AND CostPerUnit > 0"
            Command.CommandText = SQLcmd
            result = CInt(Command.ExecuteScalar())
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Only called after GetLatestPOIdPurchased has returned a value, so POId.ToString is always a
    ''' number here. If several lines share that order, ExecuteScalar returns the first row's cost.
    ''' </summary>
    Private Function GetProductOrderLineCost(ByVal POId As Nullable(Of Integer), ByVal RecipeId As Integer, ByVal VendorId As Integer, ByRef Command As SqlCommand) As Decimal
        Dim result As Decimal
        Try
            Dim SQLcmd As String
            Command.CommandType = CommandType.Text
            SQLcmd = "SELECT CostPerUnit From qryProductOrderLines WHERE Recipeid = " & RecipeId.ToString & " AND VendorId = " & VendorId.ToString & " AND POID = " & POId.ToString
            Command.CommandText = SQLcmd
            ' With no row ExecuteScalar gives Nothing and CDec makes it 0; a NULL cost also leaves 0,
            ' and a query error is passed on.
            result = CDec(Command.ExecuteScalar())
        Catch ex As InvalidCastException
            result = Nothing
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Deletes all given lines in one statement on its own connection, without a transaction.
    ''' Returns True when the statement runs, even if no row matched, and False on any execution
    ''' error instead of throwing.
    ''' </summary>
    Public Function DeleteFarmLines(ByVal FarmOrderLines As List(Of FarmOrderLine)) As Boolean
        Dim SQLcmd As String
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim ListIds As String

        For Each OLine As FarmOrderLine In FarmOrderLines
            ' An empty list leaves ListIds as Nothing, so the Substring below throws before the
            ' connection is opened.
            ListIds &= OLine.SubLineId.ToString & ","
        Next
        ' Drops the trailing comma, e.g. "5,7," becomes "5,7".
        ListIds = ListIds.Substring(0, ListIds.Length - 1)

        SQLcmd = "DELETE FROM tblFarmLines WHERE SubLineId IN (" & ListIds
        'avoid to delete farm order lines with vendor assigned
        SQLcmd &= ") AND (VendorId IS NULL OR vendorId = -1) "
        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.CommandText = SQLcmd

        Try
            Command.ExecuteNonQuery()
            DeleteFarmLines = True
        Catch
            DeleteFarmLines = False
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Compares the boxes ordered on the order's lines with the boxes placed on its farm lines.
    ''' OverBoxes is farm minus ordered: 10 ordered and 12 on farm lines gives 2, and 10 against 8
    ''' gives -2. With no farm lines, FarmBoxes and OverBoxes are both 0, and an order with no lines
    ''' returns no row.
    ''' </summary>
    Public Function GetBoxesOrderedToFarmNewModel(ByVal OrderId As Integer) As DataTable
        Dim SQLcmd As String

        SQLcmd = "WITH OrderLinesBoxes AS( "
        SQLcmd &= "Select tblOrderLines.OrderId, SUM(tblorderLines.Boxes) As TotalBoxes "
        SQLcmd &= "From tblOrderLines "
        SQLcmd &= "Where OrderId = " & OrderId.ToString & "Group By tblOrderLines.OrderId "
        SQLcmd &= "), "
        SQLcmd &= "FarmLineBoxes AS( "
        SQLcmd &= "Select  tblOrderLines.OrderId, SUM(tblFarmLines.Boxes) As FarmBoxes "
        SQLcmd &= "From tblOrderLines "
        SQLcmd &= "INNER Join tblFarmLines On tblOrderLines.LineId = tblFarmLines.LineId "
        SQLcmd &= "Where OrderId = " & OrderId.ToString & "Group By tblOrderLines.OrderId "
        SQLcmd &= ")"
        SQLcmd &= "SELECT OrderLinesBoxes.OrderId, OrderLinesBoxes.TotalBoxes,ISNULL(FarmLineBoxes.FarmBoxes,0) AS FarmBoxes, "
        SQLcmd &= "ISNULL( FarmLineBoxes.FarmBoxes - OrderLinesBoxes.TotalBoxes,0) AS OverBoxes "
        SQLcmd &= "FROM OrderLinesBoxes LEFT OUTER JOIN FarmLineBoxes "
        SQLcmd &= "ON OrderLinesBoxes.OrderId = FarmLineBoxes.OrderId"
        Return GetDataTable(SQLcmd)
    End Function

    ''' <summary>
    ''' Works on a deep clone whose lines are rebuilt by GetOrderLineToImport, so the caller's lines
    ''' are not modified here. A Nothing input returns Nothing; otherwise the clone is returned, and
    ''' its POId is set only when the order was saved.
    ''' </summary>
    Public Function SaveFlowerPurchaseOrderImported(ByVal orderImported As FlowerPurchaseOrderImported) As FlowerPurchaseOrderImported
        Dim flowerOrderResult As FlowerPurchaseOrder
        Dim flowerOrder As FlowerPurchaseOrder
        Dim clonedOrder As FlowerPurchaseOrderImported
        Dim orderLineImported As FlowerPurchaseOrderLineImported

        If Not orderImported Is Nothing Then

            clonedOrder = orderImported.DeepClone
            clonedOrder.Lines = New List(Of FlowerPurchaseOrderLineImported)
            flowerOrder = New FlowerPurchaseOrder

            For Each orderLine As FlowerPurchaseOrderLineImported In orderImported.Lines
                orderLineImported = GetOrderLineToImport(orderLine)
                clonedOrder.Lines.Add(orderLineImported)
            Next

            ' Proceeds only when no line has Exist False, which means an order with no lines also
            ' passes.
            If clonedOrder.Lines.Any(Function(x) x.Exist = False) = False Then
                flowerOrder = BuildFlowerPurchaseOrder(clonedOrder)

                'save the flower purchase order
                flowerOrderResult = InsertFlowerPurchaseOrder(flowerOrder)

                If Not flowerOrderResult Is Nothing Then

                    ' The saved order's POId is copied onto the clone, while the inventory load
                    ' receives the saved order's Id.
                    clonedOrder.POId = flowerOrderResult.POId

                    'load boxes imported in reserved in flower inventory
                    LoadBoxesInFlowersInventoryByFlowerPurchaseOrder(flowerOrderResult.Id, flowerOrderResult.Lines, clonedOrder)
                End If
            End If

        End If

        Return clonedOrder
    End Function
    ''' <summary>
    ''' Counts the imported inventory rows for the order; any error, such as a failed query, reports
    ''' False.
    ''' </summary>
    Public Function IsImportedPurchaseOrder(ByVal orderId As Integer) As Boolean
        Dim existOrder As Boolean
        Try
            Dim sQry As String = String.Format("SELECT COUNT(1) FROM [dbo].[tblImportedFlowersInventory] WHERE FlowerOrderId = {0}", orderId)
            Dim existRecords As Integer = MyBase.ExecuteScalar(sQry)

            existOrder = existRecords > 0

        Catch ex As Exception
            existOrder = False
        End Try
        Return existOrder
    End Function

    ''' <summary>
    ''' For each purchase order line, adds its boxes to inventory and records the matching imported
    ''' boxes, selected by ProductRecipeId. Only the second inventory call receives the
    ''' transactional command; the first is given no command.
    ''' </summary>
    Private Sub LoadBoxesInFlowersInventoryByFlowerPurchaseOrder(ByVal orderId As Integer, ByVal purchaseOrderLines As List(Of FlowerPurchaseOrderLine), ByVal orderImported As FlowerPurchaseOrderImported)
        Dim dbManagerInventories As New DBManagerInventories(ConnString)
        Dim command As New SqlCommand
        Dim sqlConnection As New SqlConnection(ConnString)
        Dim tran As SqlTransaction
        Dim boxesImported As List(Of FlowerPurchaseOrderLineImported)

        command.Connection = sqlConnection
        command.CommandType = CommandType.Text

        Try
            sqlConnection.Open()

            tran = sqlConnection.BeginTransaction

            command.Connection = sqlConnection
            command.CommandType = CommandType.Text
            command.Transaction = tran

            For Each purchaseOrderline As FlowerPurchaseOrderLine In purchaseOrderLines
                'get the list of boxes imported
                boxesImported = orderImported.Lines.Where(Function(x) x.ProductRecipeId = purchaseOrderline.ProductRecipeId).ToList

                'set the boxes available
                dbManagerInventories.LoadBoxesImportedInFlowersInventory(orderImported.CompanyId, purchaseOrderline.Id, purchaseOrderline.Boxes, 0, purchaseOrderline.Pack, orderImported.StorageZoneId, orderImported.CreatedBy)
                'load the boxes imported
                dbManagerInventories.LoadBoxesInImportedFlowersInventory(boxesImported, orderImported.GlobalCompanyId, orderId, purchaseOrderline.Id, orderImported.DueDate, command)
            Next
            tran.Commit()
        Catch ex As Exception
            ' tran stays Nothing if Open or BeginTransaction fails, which is why it is checked
            ' here and in Finally.
            If tran IsNot Nothing Then tran.Rollback()
            Throw ex
        Finally
            sqlConnection.Close()
            If tran IsNot Nothing Then tran.Dispose()
            command.Dispose()
            sqlConnection.Dispose()
        End Try
    End Sub



End Class
