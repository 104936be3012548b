' Closes out employee work on production work orders and, when that leaves a work order with no
' open employee rows, finishes the work order itself. FinishProductionWorkOrderEmployeeWork
' decides which orders to finish before it writes anything. It compares CountEmployeesWorking with
' the employees submitted, then stamps each submitted employee row and calls
' FinishProductionWorkOrder, all on one shared command and transaction. FinishProductionWorkOrder
' either owns its connection and transaction or borrows a caller's command, then runs a fixed
' sequence of update calls. UpdateBoxesProduced copies planned box counts into produced counts on
' lines, BOM rows and the order header.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports System.Linq.Expressions
Imports JalriNo.Enums
Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

    ''' <summary>
    ''' Each WorkOrders entry carries the work order id in Entity and the employee ids in its
    ''' "Employees" value list.
    ''' </summary>
    Public Sub FinishProductionWorkOrderEmployeeWork(WorkOrders As List(Of MultiValue(Of Integer)), DateFinished As Date, FinishedBy As String)

        Dim ProductionWorkOrder As New ProductionWorkOrder
        Dim ProductionWorkOrderCol As New List(Of ProductionWorkOrder)
        Dim Conn As New SqlConnection(Me.ConnString)
        Dim Trans As SqlTransaction
        Dim Command As New SqlCommand
        Dim Query As String
        Dim EmployeeId As Integer
        Dim ProductionWorkOrderId As Integer
        Dim Count As Integer = 0
        Dim EmployeesWorking As Integer
        ' This selection runs before the transaction opens, on separate connections, so the counts
        ' are of rows still open before this call stamps any; e.g. 3 open rows and 3 submitted
        ' employees selects the order, while 2 of 3 does not.
        For Each WorkOrder In WorkOrders
            ProductionWorkOrderId = WorkOrder.Entity
            EmployeesWorking = CountEmployeesWorking(ProductionWorkOrderId)
            ' Duplicate ids or employees without an open row make the two counts differ, e.g. 4
            ' submitted against 3 open, and the order is then not finished.
            If EmployeesWorking = WorkOrder.Values("Employees").Count Then
                ProductionWorkOrder = GetProductionWorkOrder(ProductionWorkOrderId)
                ProductionWorkOrderCol.Add(ProductionWorkOrder)
            End If
        Next

        ' All employee updates and every FinishProductionWorkOrder call share this connection and
        ' transaction through Command, so a failure anywhere rolls back the whole batch.
        Conn.Open()
        Trans = Conn.BeginTransaction
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.Transaction = Trans

        Try
            Dim EmployeesCount As Integer
            For Each WorkOrder In WorkOrders
                EmployeesCount = WorkOrder.Values("Employees").Count
                ProductionWorkOrderId = WorkOrder.Entity
                For i = 0 To EmployeesCount - 1

                    ' The value is converted to Integer through its string form; a non-numeric
                    ' value throws, and the catch below rolls back.
                    EmployeeId = WorkOrder.Values("Employees")(i).ToString

                    Query = " UPDATE tblProductionWorkOrderEmployees SET "
                    Query &= " DateFinished = GETDATE()"
                    Query &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
                    Query &= " AND EmployeeId = " & EmployeeId.ToString
                    ' Rows that already have a finish date are not matched, so a repeated call
                    ' keeps their original finish time.
                    Query &= " AND DateFinished IS NULL "

                    Command.CommandText = Query
                    Command.ExecuteNonQuery()
                Next
            Next
            ' Passing Command makes FinishProductionWorkOrder skip its own transaction, commit and
            ' disposal; the commit below covers its writes.
            For Each ProductionWorkOrder In ProductionWorkOrderCol
                ProductionWorkOrder.DateFinished = DateFinished
                ProductionWorkOrder.FinishedBy = FinishedBy
                FinishProductionWorkOrder(ProductionWorkOrder, Command)
            Next

            Trans.Commit()
        Catch ex As Exception
            Trans.Rollback()
            Throw ex
        Finally
            Conn.Close()
            Trans.Dispose()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Counts employee rows with no finish date on a connection of its own, outside any
    ''' transaction. The connection is opened before Try, so an open failure reaches the caller
    ''' without entering the catch.
    ''' </summary>
    Public Function CountEmployeesWorking(ProductionWorkOrderId As Integer) As Integer
        Dim Command As SqlCommand
        Dim Conn As SqlConnection
        Dim Query As String
        Dim EmployeeCount As Integer
        Conn = New SqlConnection(Me.ConnString)
        Command = New SqlCommand
        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Try
            Query = "SELECT COUNT(*) AS Count FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString & " AND DateFinished IS NULL "
            Command.CommandText = Query
            EmployeeCount = Integer.Parse(Command.ExecuteScalar)
        Catch ex As Exception
            EmployeeCount = 0
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        Return EmployeeCount
    End Function
    ''' <summary>
    ''' Runs the same count as CountEmployeesWorking but on the caller's command, so within the
    ''' caller's transaction it sees that transaction's uncommitted updates; returns True only when
    ''' zero rows remain open.
    ''' </summary>
    Public Function IsLastEmployeeInProductionWorkOrder(ProductionWorkOrderId As Integer, ByRef Command As SqlCommand) As Boolean

        Dim Query As String
        Dim Count As Integer
        Query = "SELECT COUNT(*) AS Count FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString & " AND DateFinished IS NULL "
        Try
            Command.CommandText = Query
            Count = Integer.Parse(Command.ExecuteScalar)
        Catch ex As Exception
            Throw
        End Try
        If Count = 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' With no ContextCommand this method owns the connection and transaction and commits, rolls
    ''' back and disposes them. With one, it only runs statements on it and leaves all three to the
    ''' caller.
    ''' </summary>
    Public Function FinishProductionWorkOrder(ProductionWorkOrder As ProductionWorkOrder, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As ProductionWorkOrder
        Dim Command As New SqlClient.SqlCommand
        Dim Conn As SqlClient.SqlConnection
        Dim Trans As SqlClient.SqlTransaction
        Dim IsLast As Boolean
        If ContextCommand Is Nothing Then
            Conn = New SqlClient.SqlConnection(Me.ConnString)
            Command = New SqlClient.SqlCommand
            Conn.Open()
            Trans = Conn.BeginTransaction
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            Command.Transaction = Trans
        Else
            Command = ContextCommand
        End If

        Try
            UpdateProductionWorkOrderEmployeeDateFinish(ProductionWorkOrder, Command)
            UpdateProductionWorkOrderDateFinish(ProductionWorkOrder, Command)
            ' This call gets only the id and not Command.
            UpdateInventoryBoxeStorageZone(ProductionWorkOrder.Id)
            ProductionWorkOrder.DateFinished = Date.Now
            ' The returned object has BoxesProduced filled on each line and on the header.
            ProductionWorkOrder = UpdateBoxesProduced(ProductionWorkOrder, Command)

            ' Runs after the produced counts are written on the same command, so anything it reads
            ' through Command sees them.
            RecalculateWorkOrder(ProductionWorkOrder, Command)

            If ContextCommand Is Nothing Then
                Trans.Commit()
            End If

        Catch ex As Exception
            If ContextCommand Is Nothing Then
                Trans.Rollback()
            End If
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                Conn.Close()
                Trans.Dispose()
                Conn.Dispose()
                Command.Dispose()
            End If

        End Try
        Return ProductionWorkOrder
    End Function

    ''' <summary>
    ''' Loads the order by id and delegates, passing the caller's command through unchanged.
    ''' </summary>
    Public Function FinishProductionWorkOrder(ProductionWorkOrderId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As ProductionWorkOrder
        Dim ProductionWorkOrder As ProductionWorkOrder
        ProductionWorkOrder = GetProductionWorkOrder(ProductionWorkOrderId)
        Return FinishProductionWorkOrder(ProductionWorkOrder, ContextCommand)
    End Function

    ''' <summary>
    ''' Sets produced boxes equal to planned boxes. For example, a line with BoxesToProduce 40 gets
    ''' BoxesProduced 40 in both the line table and its BOM row, and the object is updated to match.
    ''' </summary>
    Public Function UpdateBoxesProduced(ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand) As ProductionWorkOrder
        Dim Query As String
        Dim ProductionWorkOrderId As Integer = ProductionWorkOrder.Id
        Dim WorkOrderLineId As Integer
        Dim BoxesProduced As Integer

        For Each WorkOrderLine In ProductionWorkOrder.Lines
            WorkOrderLineId = WorkOrderLine.Id
            BoxesProduced = WorkOrderLine.BoxesToProduce
            Query = " UPDATE tblProductionWorkOrderLines SET BoxesProduced = " & BoxesProduced.ToString
            Query &= " WHERE ProductionWorkOrderLineId = " & WorkOrderLineId.ToString
            Query &= " AND ProductionWorkOrderId = " & ProductionWorkOrderId.ToString

            ' The semicolon joins the line and BOM updates into one batch, so a single
            ' ExecuteNonQuery runs both.
            Query &= ";" & Environment.NewLine
            Query &= " UPDATE tblProductionWorkOrderBoms SET BoxesProduced = " & BoxesProduced.ToString
            Query &= " WHERE WorkOrderLineId = " & WorkOrderLineId.ToString
            Query &= " AND ProgrammingId = " & WorkOrderLine.ProgrammingId.ToString
            Query &= " AND BomLineId = " & WorkOrderLine.BomLineId.ToString

            Command.CommandText = Query
            Command.ExecuteNonQuery()
            WorkOrderLine.BoxesProduced = BoxesProduced
        Next

        ' The header takes the order's own BoxesToProduce rather than a sum of the line values.
        BoxesProduced = ProductionWorkOrder.BoxesToProduce
        Query = " UPDATE tblProductionWorkOrders SET BoxesProduced = " & BoxesProduced.ToString
        Query &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString

        Command.CommandText = Query
        Command.ExecuteNonQuery()
        ProductionWorkOrder.BoxesProduced = BoxesProduced
        Return ProductionWorkOrder
    End Function


End Class
