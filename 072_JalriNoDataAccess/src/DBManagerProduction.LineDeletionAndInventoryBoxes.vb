' Keeps production work orders and planning orders in the database in step with their in-memory
' entities, and looks up boxes, box totals and employee assignments for them. The two delete
' methods take an entity whose line collection already lacks the removed lines. They delete every
' stored line whose id is no longer listed and correct the related box totals in one transaction,
' rolling back and rethrowing on any failure. UpdateWorkOrderBoxesToProduce runs on the caller's
' command, so its update joins that transaction. The lookup methods each open their own connection
' or go through the inherited GetDataTable, and return a single row, a count, a sum or a table.
Imports JalriNo.BusinessEntities
Imports gs = GalviNor.Core
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Partial Public Class DBManagerProduction
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Inside one transaction it drops stored lines absent from ProductionWorkOrder.Lines, rewrites
    ''' the order's BoxesToProduce from the remaining lines, takes BoxesDelete off sale order line
    ''' OrderLineId, then drops the reservations of WorkOrderLineId. The three extra arguments are
    ''' used as given. The same entity is returned with BoxesToProduce updated.
    ''' </summary>
    Public Function DeleteWorkOrderLines(ByVal ProductionWorkOrder As JalriNo.BusinessEntities.ProductionWorkOrder, ByVal WorkOrderLineId As Integer, ByVal BoxesDelete As Integer, ByVal OrderLineId As Integer) As JalriNo.BusinessEntities.ProductionWorkOrder
        Dim Conn As New SqlConnection(ConnString)
        Dim ts As SqlTransaction
        Dim Command As SqlCommand = New SqlCommand
        Dim strSQL As String
        Dim aux As String
        Conn.Open()
        ts = conn.BeginTransaction
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.Transaction = ts
        ' The ids of the lines still held are joined with commas: ids 5 and 9 build "5,9,", and
        ' the trailing comma is cut below to "5,9".
        For Each workorderline As ProductionWorkOrderLine In ProductionWorkOrder.Lines
            aux += workorderline.Id.ToString & ","
        Next
        ' aux starts as Nothing, which VB treats as an empty string both in the concatenation and
        ' in this comparison, so a work order with no lines takes the whole-order delete.
        If aux <> "" Then
            aux = aux.Remove(aux.Length - 1, 1)
            strSQL = " DELETE tblProductionWorkOrderLines WHERE ProductionWorkOrderLineId NOT IN (" & aux & ") AND ProductionWorkOrderId = " & ProductionWorkOrder.Id.ToString
        Else
            strSQL = " DELETE tblProductionWorkOrderLines WHERE ProductionWorkOrderId = " & ProductionWorkOrder.Id.ToString
        End If
        Try
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            ' Passing Command keeps this update on the same connection and transaction, so a later
            ' failure rolls it back together with the delete.
            Me.UpdateWorkOrderBoxesToProduce(ProductionWorkOrder, Command)
            ' The sale order line's BoxesToProduced is reduced by the caller's count, e.g. 40 with
            ' BoxesDelete 12 leaves 28.
            strSQL = " UPDATE tblOrderLines SET BoxesToProduced = BoxesToProduced - " & BoxesDelete.ToString
            strSQL = strSQL & " WHERE LineId = " & OrderLineId.ToString
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            ' Reservations of the given work-order line are removed last, so a failure in any
            ' earlier step leaves them in place after rollback.
            strSQL = " DELETE FROM tblFinalProductInventoryBoxesReserving WHERE WorkOrderLineId = " & WorkOrderLineId.ToString
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            ts.Commit()
        Catch ex As Exception
            ' Rollback undoes every statement above, including the one
            ' UpdateWorkOrderBoxesToProduce ran, but the BoxesToProduce it already set on the
            ' entity keeps its new value.
            ts.Rollback()
            Throw ex
        Finally
            Conn.Close()
            ts.Dispose()
            Conn.Dispose()
            Command.Dispose()
        End Try
        Return ProductionWorkOrder
    End Function

    ''' <summary>
    ''' While the entity still has lines, stored lines not listed are deleted and only batch
    ''' ProductionPlanningOrderBatchId is reduced or deleted. Once the entity has no lines, all
    ''' lines, batches and the order header are deleted and Nothing is returned, so callers can test
    ''' the result to learn the order is gone.
    ''' </summary>
    Public Function DeletePlanningOrderLines(ByVal ProductionPlanningOrder As JalriNo.BusinessEntities.ProductionPlanningOrder, ByVal PlanningOrderLineId As Integer, ByVal ProductionPlanningOrderBatchId As Integer) As JalriNo.BusinessEntities.ProductionPlanningOrder
        Dim Conn As New SqlConnection(ConnString)
        Dim ts As SqlTransaction
        Dim Command As SqlCommand = New SqlCommand
        Dim strSQL As String
        Dim aux As String
        Dim Boxes As Object
        Dim RemovedBoxes As Object
        Dim cont As Integer = 0

        Dim planningorderline As New ProductionPlanningOrderLine
        Conn.Open()
        ts = conn.BeginTransaction
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.Transaction = ts
        For Each planningorderline In ProductionPlanningOrder.ProductionPlanningOrderLines
            aux += planningorderline.Id.ToString & ","
        Next

        Try
            If aux <> "" Then
                aux = aux.Remove(aux.Length - 1, 1)
                ' The sum is taken before the delete below, while the rows still exist; run after
                ' it, it would find nothing. It covers only the removed rows of the given batch,
                ' and ISNULL turns no match into 0.
                strSQL = " SELECT ISNULL(SUM(Boxes),0) FROM [tblProductionPlanningOrderLines] WHERE ProductionPlanningOrderLineId NOT IN (" & aux & ") AND ProductionPlanningOrderId = " & ProductionPlanningOrder.Id.ToString & " AND ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString
                Command.CommandText = strSQL
                RemovedBoxes = Command.ExecuteScalar()
                ' This delete is not limited to the batch, so removed lines of other batches go
                ' too, while only the given batch's stored Boxes is corrected.
                strSQL = " DELETE [tblProductionPlanningOrderLines] WHERE ProductionPlanningOrderLineId NOT IN (" & aux & ") AND ProductionPlanningOrderId = " & ProductionPlanningOrder.Id.ToString
                Command.CommandText = strSQL
                Command.ExecuteNonQuery()
                ' Only the remaining lines of the given batch decide whether it is kept. Removed
                ' lines of 3 and 4 boxes in it subtract 7 from the batch's stored Boxes.
                Boxes = ProductionPlanningOrder.ProductionPlanningOrderLines.Where(Function(planning As ProductionPlanningOrderLine) planning.ProductionPlanningOrderBatchId = ProductionPlanningOrderBatchId).Select(Function(planning) planning.Boxes).Sum()
                ' Boxes comes from the in-memory lines, not the database, so a batch whose
                ' remaining lines all carry 0 boxes is deleted as if empty.
                If Boxes > 0 Then
                    strSQL = " UPDATE [tblProductionPlanningOrdersBatch] SET Boxes = Boxes - " & CInt(RemovedBoxes).ToString & " WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString
                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()
                Else
                    strSQL = " DELETE [tblProductionPlanningOrdersBatch] WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString
                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()
                    ' The matching batch is removed by position, cont counting the entries before
                    ' it. Exit For leaves right after RemoveAt, before the loop moves on over the
                    ' changed collection. If no batch matches, the collection is left as it is.
                    For Each batch As ProductionPlanningOrdersBatch In ProductionPlanningOrder.ProductionPlanningOrdersBatchs
                        If batch.Id = ProductionPlanningOrderBatchId Then
                            ProductionPlanningOrder.ProductionPlanningOrdersBatchs.RemoveAt(cont)
                            Exit For
                        End If
                        cont += 1
                    Next
                    cont = 0
                End If
            Else
                'Eliminar el encabezado de la orden de producción cuando ya no tiene contenidos. 
                'Si no por alguna razón los contenidos son 0 al momento de cargar una OP el link de OP llenando solo la línea, no llevará a la OP previamente creada
                strSQL = " DELETE [tblProductionPlanningOrderLines] WHERE ProductionPlanningOrderId = " & ProductionPlanningOrder.Id.ToString
                Command.CommandText = strSQL
                Command.ExecuteNonQuery()
                ' Lines go first, then batches, then the header, each step removing rows that
                ' carry the id of the rows deleted next.
                strSQL = " DELETE [tblProductionPlanningOrdersBatch] WHERE ProductionPlanningOrderId = " & ProductionPlanningOrder.Id.ToString
                Command.CommandText = strSQL
                Command.ExecuteNonQuery()
                strSQL = " DELETE [tblProductionPlanningOrders] WHERE ProductionPlanningOrderId = " & ProductionPlanningOrder.Id.ToString
                ' Clearing the local changes only what this method returns; the parameter is
                ' ByVal, so the caller's own reference still points at the entity.
                ProductionPlanningOrder = Nothing
                Command.CommandText = strSQL
                Command.ExecuteNonQuery()
            End If
            ts.Commit()
        Catch ex As Exception
            ts.Rollback()
            Throw ex
        Finally
            Conn.Close()
            ts.Dispose()
            Conn.Dispose()
            Command.Dispose()
        End Try
        Return ProductionPlanningOrder
    End Function

    ''' <summary>
    ''' Sums BoxesToProduce over the entity's lines, e.g. lines of 10 and 15 give 25, and writes the
    ''' total to the order row and then, only once the update succeeded, to the entity. It needs a
    ''' command whose connection is already open and sets only CommandText, so it runs in whatever
    ''' transaction the caller put on Command. The result travels through the entity; no return
    ''' value is assigned.
    ''' </summary>
    Public Function UpdateWorkOrderBoxesToProduce(ByVal ProductionWorkOrder As JalriNo.BusinessEntities.ProductionWorkOrder, ByVal Command As SqlCommand)
        Dim BoxesToProduce As Integer
        Dim BoxesProduced As Integer
        Dim strSQL As String = 0
        For Each workorderline As ProductionWorkOrderLine In ProductionWorkOrder.Lines
            BoxesToProduce += workorderline.BoxesToProduce
        Next
        Try
            strSQL = " UPDATE tblProductionWorkOrders SET " + _
                     " BoxesToProduce = " + FormatSQLString(BoxesToProduce) + "" + _
                     " WHERE ProductionWorkOrderId = " + _
                            ProductionWorkOrder.Id.ToString
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            ProductionWorkOrder.BoxesToProduce = BoxesToProduce
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Finds the reservation for one box and adds its work order, assignment date, sale order,
    ''' customer and product name. BoxId must convert with CLng, or the conversion throws before any
    ''' query runs. With every join INNER, a reservation whose chain to a customer is incomplete
    ''' comes back as Nothing, the same as an unknown box.
    ''' </summary>
    Public Function GetBoxInFinalProductInventoryBoxesReserving(ByVal BoxId As String) As DataRow
        Dim strSQL As String = ""
        strSQL = " SELECT tblFinalProductInventoryBoxesReserving.BoxId, tblFinalProductInventoryBoxesReserving.WorkOrderLineId, "
        strSQL += " tblProductionWorkOrderLines.ProductionWorkOrderId, tblProductionWorkOrders.DateAssigned, tblCustomers.Name AS Customer, tblOrders.OrderId, "
        strSQL += " tblOrderLines.Name AS ProductName "
        strSQL += " FROM tblProductionWorkOrderLines INNER JOIN "
        strSQL += " tblFinalProductInventoryBoxesReserving ON "
        strSQL += " tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventoryBoxesReserving.WorkOrderLineId INNER JOIN"
        strSQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN"
        strSQL += " tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN"
        strSQL += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN"
        strSQL += " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId"
        strSQL = strSQL & " WHERE tblFinalProductInventoryBoxesReserving.BoxId = " & CLng(BoxId).ToString
        Dim data As DataTable = Me.GetDataTable(strSQL)
        If data.Rows.Count > 0 Then
            Return data.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Looks the box up in both the final inventory and the reservations and stacks the results
    ''' with UNION ALL, so one call covers either place. The second SELECT supplies NULL for
    ''' DateShipped and Status to keep its columns lined up by position with the first. The
    ''' inventory's WorkOrderId column is joined to the work-order line id. Nothing is returned when
    ''' the box is in neither table.
    ''' </summary>
    Public Function GetBoxInProductInventory(ByVal BoxId As String) As DataRow
        Dim strSQL As String = ""
        strSQL = " SELECT tblProductionWorkOrderLines.ProductionWorkOrderId, tblFinalProductInventory.BoxId, "
        strSQL += " tblProductionWorkOrderLines.ProductionWorkOrderLineId AS WorkOrderLineId, tblProductionWorkOrders.DateAssigned, tblOrders.OrderId, "
        strSQL += " tblOrderLines.Name AS ProductName, tblCustomers.Name AS Customer, tblOrderLines.ProductCode, tblFinalProductInventory.DateShipped, tblFinalProductInventory.Status "
        strSQL += " FROM tblProductionWorkOrderLines INNER JOIN "
        strSQL += " tblFinalProductInventory ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId INNER JOIN "
        strSQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN "
        strSQL += " tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN "
        strSQL += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
        strSQL += " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId "
        strSQL = strSQL & " WHERE tblFinalProductInventory.BoxId = " & CLng(BoxId).ToString
        strSQL += " UNION ALL "
        strSQL += " SELECT tblProductionWorkOrderLines.ProductionWorkOrderId, tblFinalProductInventoryBoxesReserving.BoxId, tblFinalProductInventoryBoxesReserving.WorkOrderLineId, "
        strSQL += " tblProductionWorkOrders.DateAssigned,  tblOrders.OrderId, "
        strSQL += " tblOrderLines.Name AS ProductName, tblCustomers.Name AS Customer, tblOrderLines.ProductCode, NULL AS DateShipped, NULL AS Status "
        strSQL += " FROM tblProductionWorkOrderLines INNER JOIN "
        strSQL += " tblFinalProductInventoryBoxesReserving ON "
        strSQL += " tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventoryBoxesReserving.WorkOrderLineId INNER JOIN "
        strSQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN "
        strSQL += " tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN "
        strSQL += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
        strSQL += " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId "
        strSQL = strSQL & " WHERE tblFinalProductInventoryBoxesReserving.BoxId =" & CLng(BoxId).ToString
        Dim data As DataTable = Me.GetDataTable(strSQL)
        If data.Rows.Count > 0 Then
            Return data.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Inventory-only form of GetBoxInProductInventory with fewer columns: no product code,
    ''' shipping date or status. A reservation for the box is not seen here.
    ''' </summary>
    Public Function GetBoxInFinalProductInventory(ByVal BoxId As String) As DataRow
        Dim strSQL As String = ""
        strSQL = " SELECT  tblProductionWorkOrderLines.ProductionWorkOrderId, tblFinalProductInventory.BoxId, "
        strSQL += " tblProductionWorkOrderLines.ProductionWorkOrderLineId AS WorkOrderLineId, tblProductionWorkOrders.DateAssigned, tblOrders.OrderId, "
        strSQL += " tblOrderLines.Name AS ProductName, tblCustomers.Name AS Customer"
        strSQL += " FROM tblProductionWorkOrderLines INNER JOIN"
        strSQL += " tblFinalProductInventory ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId INNER JOIN"
        strSQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN"
        strSQL += " tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN"
        strSQL += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN"
        strSQL += " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId"
        strSQL = strSQL & " WHERE  tblFinalProductInventory.BoxId = " & CLng(BoxId).ToString
        Dim data As DataTable = Me.GetDataTable(strSQL)
        If data.Rows.Count > 0 Then
            Return data.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' True when at least one inventory row carries this box id. It counts rows directly instead of
    ''' joining, so unlike GetBoxInFinalProductInventory it does not depend on the linked order rows
    ''' existing. The scalar comes back as an Object, which Integer.Parse reads through its string
    ''' form.
    ''' </summary>
    Public Function IsBoxDefinedInFinalInventory(ByVal BoxId As String) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim strSQL As String
        Dim Result As Boolean = False
        Conn.Open()
        Command.Connection = Conn
        Dim records As Integer
        Try
            strSQL = " SELECT COUNT(*) As Boxes FROM tblFinalProductInventory WHERE boxId = " & CLng(BoxId).ToString
            Command.CommandText = strSQL
            records = Integer.Parse(Command.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        If records > 0 Then
            Result = True
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Same count check against the reservations table; Result starts False, so a zero count
    ''' returns False.
    ''' </summary>
    Public Function IsBoxDefinedInBoxesReserving(ByVal BoxId As String) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim strSQL As String
        Conn.Open()
        Command.Connection = Conn
        Dim records As Integer
        Dim Result As Boolean
        Try
            strSQL = " SELECT COUNT(*) As Boxes FROM tblFinalProductInventoryBoxesReserving WHERE boxId = " & CLng(BoxId).ToString
            Command.CommandText = strSQL
            records = Integer.Parse(Command.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        If records > 0 Then
            Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Adds up BoxesToProduce over every work-order line of one sale order line, across all work
    ''' orders; ISNULL makes no lines give 0.
    ''' </summary>
    Public Function GetProductionWorkOrderLineBoxesProduced(ByVal SaleOrderLineId As Integer) As Integer
        Dim Result As Integer
        Dim SqlCommand As New SqlCommand
        Dim strSQL As String
        Dim Connection As SqlConnection
        Dim Boxes As Integer
        Connection = New SqlConnection(ConnString)
        SqlCommand = New SqlCommand
        SqlCommand.CommandType = CommandType.Text
        Try
            Connection.Open()
            SqlCommand.Connection = Connection
            strSQL = " SELECT ISNULL(SUM(BoxesToProduce),0) FROM dbo.tblProductionWorkOrderLines WHERE OrderLineId=" & SaleOrderLineId.ToString & ""
            SqlCommand.CommandText = strSQL
            Boxes = Integer.Parse(SqlCommand.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return Boxes
    End Function

    ''' <summary>
    ''' Sums planned boxes for a sale order line, limited to lines of the given Origin plus lines
    ''' without an origin that belong to a batch. The sum is read as Decimal, and Convert.ToInt32
    ''' rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Function GetProductionPlanningOrderLineBoxesPlanning(ByVal SaleOrderLineId As Integer, ByVal Origin As String) As Integer
        Dim Result As Integer
        Dim SqlCommand As New SqlCommand
        Dim strSQL As String
        Dim Connection As SqlConnection
        Dim Boxes As Decimal
        Connection = New SqlConnection(ConnString)
        SqlCommand = New SqlCommand
        SqlCommand.CommandType = CommandType.Text
        Try
            Connection.Open()
            SqlCommand.Connection = Connection
            strSQL = " SELECT ISNULL(SUM(Boxes),0) FROM dbo.[tblProductionPlanningOrderLines] WHERE OrderLineId=" & SaleOrderLineId.ToString & _
                     " AND (Origin = @Origin OR (Origin IS NULL AND ProductionPlanningOrderBatchId IS NOT NULL)) "
            SqlCommand.CommandText = strSQL
            ' A Nothing Origin is sent as an empty string, so it matches only lines whose Origin
            ' is '' besides the batched lines without origin.
            SqlCommand.Parameters.AddWithValue("@Origin", If(Origin, ""))
            Boxes = Decimal.Parse(SqlCommand.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return Convert.ToInt32(Boxes)
    End Function

    ''' <summary>
    ''' Overload without the origin filter: every planning line of the sale order line counts,
    ''' batched or not, with the same Decimal reading and rounding.
    ''' </summary>
    Public Function GetProductionPlanningOrderLineBoxesPlanning(ByVal SaleOrderLineId As Integer) As Integer
        Dim Result As Integer
        Dim SqlCommand As New SqlCommand
        Dim strSQL As String
        Dim Connection As SqlConnection
        Dim Boxes As Decimal
        Connection = New SqlConnection(ConnString)
        SqlCommand = New SqlCommand
        SqlCommand.CommandType = CommandType.Text
        Try
            Connection.Open()
            SqlCommand.Connection = Connection
            strSQL = " SELECT ISNULL(SUM(Boxes),0) FROM dbo.[tblProductionPlanningOrderLines] WHERE OrderLineId=" & SaleOrderLineId.ToString & ""
            SqlCommand.CommandText = strSQL
            Boxes = Decimal.Parse(SqlCommand.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return Convert.ToInt32(Boxes)
    End Function

    ''' <summary>
    ''' Returns the full name of the employee with EmployeeId, trimmed first and last names joined
    ''' by a space. ExecuteScalar gives Nothing when no employee matches, and that Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetEmployeesWorkingInOtherWorkOrder(ByVal EmployeeId As Integer) As String
        Dim Result As Integer
        Dim SqlCommand As New SqlCommand
        Dim strSQL As String
        Dim Connection As SqlConnection
        Dim CompleteName As String
        Connection = New SqlConnection(ConnString)
        SqlCommand = New SqlCommand
        SqlCommand.CommandType = CommandType.Text
        Connection.Open()
        SqlCommand.Connection = Connection
        Try
            strSQL = " SELECT  rtrim(firstName) + ' ' + rtrim(LastName) AS CompleteName "
            strSQL = strSQL & " FROM tblEmployees WHERE EmployeeId = " & EmployeeId.ToString()
            strSQL = strSQL & " ORDER BY CompleteName ASC"
            SqlCommand.CommandText = strSQL
            CompleteName = SqlCommand.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            SqlCommand.Dispose()
        End Try
        Return CompleteName
    End Function

    ''' <summary>
    ''' Work orders in progress: a production group set, assigned and not yet finished, with all
    ''' columns.
    ''' </summary>
    Public Function GetProductionWorkGroupActive() As DataTable
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM tblProductionWorkOrders WHERE ProductionGroup IS NOT NULL AND (DateAssigned IS NOT NULL AND DateFinished IS NULL)"
        Return Me.GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' InitialDate and FinalDate are day strings that get " 00:00" appended, so they must hold a
    ''' date without a time for SQL Server to read the literal.
    ''' </summary>
    Public Function GetProductionWorkGroupActiveAndDelete(ByVal InitialDate As String, ByVal FinalDate As String) As DataTable
        Dim strSQL As String = ""
        ' Unlike the active list, finished orders are included, but only orders with at least one
        ' employee. Single quotes in the dates are doubled before they go into the literals. The
        ' range runs from 00:00 of the first day up to, but not including, 00:00 of the day after
        ' the last, so the whole last day is included.
        strSQL = "SELECT * FROM tblProductionWorkOrders WHERE NumberOfEmployees > 0 AND ProductionGroup IS NOT NULL AND (DateAssigned IS NOT NULL)" &
                                                                                " AND DateAssigned >= '" & InitialDate.Replace("'", "''") & " 00:00' AND DateAssigned < DATEADD(day, 1, '" & FinalDate.Replace("'", "''") & " 00:00')"
        Return Me.GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Lists the employees assigned to one work order with their assignment date and the order's
    ''' production group, one row per assignment. The inner joins drop an assignment whose employee
    ''' or order row is missing.
    ''' </summary>
    Public Function GetProductionWorkSearchEmployeeGrups(workorderid As Integer) As DataTable
        Dim strSQL As String = ""

        strSQL = "select tblEmployees.EmployeeId,tblEmployees.FullName,tblProductionWorkorderEmployees.ProductionWorkOrderId, " &
            "tblProductionWorkorderEmployees.DateAssigned, tblproductionworkorders.ProductionGroup "
        strSQL = strSQL & " from tblProductionWorkorderEmployees"
        strSQL = strSQL & " INNER JOIN tblProductionWorkOrders ON tblproductionworkorders.ProductionWorkOrderId = tblProductionWorkorderEmployees.ProductionWorkOrderId"
        strSQL = strSQL & " INNER JOIN tblEmployees on tblEmployees.employeeid = tblProductionWorkorderEmployees.EmployeeId"
        strSQL = strSQL & " WHERE  tblProductionWorkorderEmployees.ProductionWorkOrderId= " & workorderid.ToString


        Return Me.GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Removes one employee from a work order and rewrites the order's NumberOfEmployees from the
    ''' assignments left. The statements run outside a transaction, so each takes effect as it runs.
    ''' The method returns True or throws; it never returns False.
    ''' </summary>
    Public Function GetProductionWorkDeleteEmployeeGrups(Employee As Integer, po As Integer) As Boolean
        Dim conex As Boolean = False
        Dim q As New SqlClient.SqlCommand
        Dim resultas As New List(Of String)
        Dim sqlreader As SqlDataReader
        ' Command is typed Object, so its members are bound at run time; it shares Conn, which q
        ' opens below.
        Dim Command As Object = New SqlCommand
        Dim Conn As New SqlConnection(ConnString)
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        q.Connection = Conn
        Dim Po1 As New ProductionWorkOrder()
        Dim lista As New List(Of ProductionWorkOrder)
        Dim ints As New List(Of Integer)
        q.Connection.Open()
        Try
            Command.CommandText = " SELECT  DateAssigned,DateFinished  FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " & po.ToString
            sqlreader = Command.ExecuteReader
            While sqlreader.Read()
                ' Each row read replaces resultas. With no order row it stays empty and the index
                ' reads below throw, so the order must exist before anything is deleted.
                resultas = LoadThinProductionWorkOrderLineDATE(sqlreader)
            End While
            Dim date1 As String = resultas(1)
            Dim datepart1 As String = resultas(0)
            ' The reader is closed before q reuses the same connection, since a SqlConnection
            ' allows one open reader unless multiple active result sets are enabled.
            sqlreader.Close()
        Catch ex As Exception
            If sqlreader IsNot Nothing Then sqlreader.Close()
            q.Connection.Close()
            q.Connection.Dispose()
            q.Dispose()
            Throw ex
        End Try


        Try
            ' The ids are sent as quoted strings; SQL Server converts them to the integer columns
            ' when comparing.
            q.CommandText = " Delete from tblproductionworkorderemployees where  employeeid ='" & Employee.ToString & "' and productionworkorderid ='" & po.ToString & "'"
            q.ExecuteNonQuery()
            q.CommandText = ""
            ' The count runs after the delete in the same batch, so an order whose last employee
            ' is removed gets 0 and no longer passes the NumberOfEmployees > 0 filter of
            ' GetProductionWorkGroupActiveAndDelete.
            q.CommandText = " Declare @NumberOfEmployee int Set @NumberOfEmployee= (select count(Employeeid) from tblproductionworkorderemployees where productionworkorderid='" & po.ToString & "') " &
        "Update tblProductionWorkOrders set NumberOfEmployees=@NumberOfEmployee where productionworkorderid='" & po.ToString & "'"
            q.ExecuteNonQuery()
            conex = True
        Catch ex As Exception
            Throw ex
        Finally
            q.Connection.Close()
            q.Connection.Dispose()
            q.Dispose()

        End Try
        Return conex
    End Function

End Class
