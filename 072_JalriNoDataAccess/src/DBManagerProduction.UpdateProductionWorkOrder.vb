' Saves changes to production work orders in SQL Server by building UPDATE, INSERT and DELETE
' statements as text and running them through one SqlCommand. The main update writes the header
' row and then hands the same command to helpers that save lines, employees and additional tasks,
' so all of the writes share one transaction. It can join a caller's command, in which case the
' caller owns the commit and rollback; otherwise each method opens, commits and disposes its own
' connection and transaction. Two narrower methods change only the subtask or replace the
' additional tasks, and two helpers run counts on a command passed in.
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

#Region "Work Order Production"

    ''' <summary>
    ''' With ContextCommand supplied, the method runs every statement on it and never commits, rolls
    ''' back or disposes anything, so the caller must settle the transaction. isFromMrp only chooses
    ''' which line-saving helper runs. On success the same object comes back with its Lines,
    ''' Employees and AdditionalTasks replaced by what the helpers return.
    ''' </summary>
    Public Function UpdateProductionWorkOrder(ByVal ProductionWorkOrder As ProductionWorkOrder, Optional ByVal ContextCommand As SqlCommand = Nothing, Optional isFromMrp As Boolean = False) As ProductionWorkOrder
        Dim sql As String
        Dim Connection As New SqlConnection(ConnString)
        Dim myTx As SqlTransaction
        Dim Command As New SqlCommand
        ' Opening the transaction here means every statement below, including those in the
        ' helpers, is undone together if any step throws.
        If ContextCommand Is Nothing Then
            Connection = New SqlConnection(ConnString)
            Command = New SqlCommand
            Connection.Open()
            myTx = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = myTx
            Command.CommandTimeout = 300
        Else
            Command = ContextCommand
        End If
        Try
            sql = " UPDATE tblProductionWorkOrders SET "
            sql += " EstimatedDateAssignment = " + FormatSQLString(ProductionWorkOrder.EstimatedDateAssignment) + ","
            sql += " DateAssigned = " + FormatSQLString(ProductionWorkOrder.DateAssigned) + ","
            sql += " DateFinished = " + FormatSQLString(ProductionWorkOrder.DateFinished) + ","
            sql += " DateModified = GETDATE(),"
            sql += " AssignedBy = " + FormatSQLString(ProductionWorkOrder.AssignedBy) + ","
            sql += " FinishedBy = " + FormatSQLString(ProductionWorkOrder.FinishedBy) + ","
            sql += " ModifiedBy = " + FormatSQLString(ProductionWorkOrder.ModifiedBy) + ","
            ' An EmployeeId of -1 means no employee, and both the id and the name columns are
            ' cleared to NULL together.
            If ProductionWorkOrder.EmployeeId <> -1 Then
                sql += " EmployeeId = " + FormatSQLString(ProductionWorkOrder.EmployeeId) + ","
                sql += " Employee = " + FormatSQLString(ProductionWorkOrder.Employee) + ","
            Else
                sql += " EmployeeId = NULL,"
                sql += " Employee = NULL,"
            End If
            ' The same -1 rule applies to the production group: id and name are set or cleared as
            ' a pair.
            If ProductionWorkOrder.ProductionGroupId <> -1 Then
                sql += " ProductionGroupId = " + FormatSQLString(ProductionWorkOrder.ProductionGroupId) + ","
                sql += " ProductionGroup = " + FormatSQLString(ProductionWorkOrder.ProductionGroup) + ","
            Else
                sql += " ProductionGroupId = NULL,"
                sql += " ProductionGroup = NULL,"
            End If
            sql += " NumberOfEmployees = " + FormatSQLString(ProductionWorkOrder.NumberOfEmployees) + ","
            sql += " BoxesToProduce = " + FormatSQLString(ProductionWorkOrder.BoxesToProduce) + ","
            sql += " BoxesProduced = " + FormatSQLString(ProductionWorkOrder.BoxesProduced) + ","
            sql += " TotalMinutesWorked = " + FormatSQLString(ProductionWorkOrder.TotalMinutesWorked) + ","
            sql += " TotalHoursWorked = " + FormatSQLString(ProductionWorkOrder.TotalHoursWorked) + ","
            sql += " PaymentTypeId = " + FormatSQLString(ProductionWorkOrder.PaymentType) + ","
            sql += " TotalPaymentAmount = " + FormatSQLString(ProductionWorkOrder.TotalPaymentAmount) + ","
            sql += " MainTaskId = " + FormatSQLString(ProductionWorkOrder.MainTask.Id) + ","
            sql += " Comments = " + FormatSQLString(ProductionWorkOrder.Comments) + ","
            sql += " AdditionalTasks = " + FormatSQLString(ProductionWorkOrder.AdditionalTasksString) + ","
            sql += " SubTaskId = " + FormatSQLString(ProductionWorkOrder.SubTask.Id) + ","
            ' This is the last SET column and has no trailing comma, so any column added after it
            ' must add one. True is stored as 1 and False as 0.
            sql += " EmployeesAddedByBatch = " + IIf(ProductionWorkOrder.EmployeesAddedByBatch, "1", "0")
            ' The header only changes while DateAssigned is still NULL. For an assigned order the
            ' UPDATE touches zero rows without raising an error, and the method still goes on to
            ' save the lines.
            sql += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND DateAssigned IS NULL "
            Command.CommandText = sql
            Command.ExecuteNonQuery()
            ' Both line-saving variants get the same Command, so their writes stay in this
            ' transaction.
            If isFromMrp = False Then
                ProductionWorkOrder.Lines = SaveProductionWorkOrderLines(ProductionWorkOrder, Command)
            Else
                ProductionWorkOrder.Lines = SaveProductionWorkOrderLinesMrp(ProductionWorkOrder, Command)
            End If

            ' This looks for employee rows on the order that already carry an assigned date. It
            ' runs after the header and lines were written, so throwing here relies on the
            ' rollback to undo them. A caller that passed ContextCommand must do that rollback
            ' itself.
            sql = " SELECT COUNT(0) FROM tblProductionWorkorderemployees " _
                  + " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND DateAssigned IS NOT NULL "
            Command.CommandText = sql
            If CInt(ExecuteScalar(sql, Command)) > 0 Then
                Throw New Exception("Work Order already started")
            End If

            ' Employees are saved first so that the duplicate cleanup on the next line works on
            ' the rows just written.
            ProductionWorkOrder.Employees = SaveProductionWorkOrderEmployees(ProductionWorkOrder, Command)
            DeleteEmployeesInProductionWorkGroup(ProductionWorkOrder, Command)
            ProductionWorkOrder.AdditionalTasks = SaveProductionWorkOrderAdditionalTasks(ProductionWorkOrder, Command)
            If ContextCommand Is Nothing Then
                myTx.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                myTx.Rollback()
            End If
            ' The exception is rethrown, so the Return below is never reached on this path.
            ProductionWorkOrder = Nothing
            Throw ex
        Finally
            ' Cleanup covers only the objects this method created. A caller's command and its
            ' connection stay open.
            If ContextCommand Is Nothing Then
                Connection.Close()
                myTx.Dispose()
                Connection.Dispose()
                Command.Dispose()
            End If
        End Try
        Return ProductionWorkOrder
    End Function

    ''' <summary>
    ''' This method has its own transaction and, unlike the full update, has no DateAssigned
    ''' condition. It changes SubTaskId even on an order that has already been assigned.
    ''' </summary>
    Public Function UpdateSetProductionWorkOrderSubtask(ByVal ProductionWorkOrder As ProductionWorkOrder) As ProductionWorkOrder
        Dim sql As String
        Dim Connection As New SqlConnection(ConnString)
        Dim myTx As SqlTransaction
        Dim Command As New SqlCommand
        Connection.Open()
        myTx = Connection.BeginTransaction()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = myTx
        Command.CommandTimeout = 300
        Try
            sql = " UPDATE tblProductionWorkOrders SET "
            sql += " DateModified = GETDATE(),"
            sql += " ModifiedBy = " + FormatSQLString(ProductionWorkOrder.ModifiedBy) + ","
            sql += " SubTaskId = " + FormatSQLString(ProductionWorkOrder.SubTask.Id)
            sql += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
            Command.CommandText = sql
            Command.ExecuteNonQuery()
            myTx.Commit()
        Catch ex As Exception
            myTx.Rollback()
            ProductionWorkOrder = Nothing
            Throw ex
        Finally
            Connection.Close()
            myTx.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return ProductionWorkOrder
    End Function

    ''' <summary>
    ''' Replaces the additional tasks of a work order. It deletes every existing row, inserts one
    ''' row per entry in AdditionalTasks, then writes the task names joined by commas into the
    ''' header's AdditionalTasks column. For example, tasks named Cut and Pack give "Cut,Pack".
    ''' </summary>
    Public Function UpdateSetProductionWorkOrderAdditionalTask(ByVal ProductionWorkOrder As ProductionWorkOrder) As ProductionWorkOrder
        Dim sql As String
        Dim Connection As New SqlConnection(ConnString)
        Dim myTx As SqlTransaction
        Dim Command As New SqlCommand
        Dim newId As Integer
        Dim ids As String = Nothing, additionalTasks As String = Nothing
        Connection.Open()
        myTx = Connection.BeginTransaction()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = myTx
        Command.CommandTimeout = 300

        Try
        'DELETE tblProductionworkorderadditionaltasks AL INICIO DEL TRY PARA QUE BORRE LOS ANTERIORES
        sql = " DELETE tblProductionWorkOrderAdditionalTasks WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString
        Command.CommandText = sql
        Command.ExecuteNonQuery()

            For Each additionalTask In ProductionWorkOrder.AdditionalTasks
                ' GetNextID runs on the same Command, so the id is read inside this transaction,
                ' and each loop pass gets a new value.
                newId = GetNextID("tblProductionWorkOrderAdditionalTasks", "ProductionWorkOrderAdditionalTaskId", Command)
                sql = " INSERT INTO tblProductionWorkOrderAdditionalTasks "
                sql += " (ProductionWorkOrderAdditionalTaskId, ProductionWorkOrderId, TaskId, BaseProductionPieceRate) "
                sql += " VALUES ("
                sql += newId.ToString() + ","
                sql += ProductionWorkOrder.Id.ToString() + ","
                sql += additionalTask.Task.Id.ToString() + ","
                sql += FormatSQLString(additionalTask.BaseProductionPieceRate) + ")"
                'TOMAMOS LOS ID DE LOS ADDITIONAL TASKS
                ids += additionalTask.Id.ToString() + ","

                additionalTasks += additionalTask.Task.Name.ToString() + ","
                Command.CommandText = sql
                Command.ExecuteNonQuery()
                ' The entry takes the id of the row it now maps to, so the returned object matches
                ' the database.
                additionalTask.Id = newId
            Next

            ' With no tasks, additionalTasks stays Nothing. VB treats Nothing as equal to an empty
            ' string here, so the trim is skipped.
            If additionalTasks <> "" Then
                ' TrimEnd strips the trailing comma that the loop leaves after the last name.
                additionalTasks = additionalTasks.TrimEnd(",")
            End If

            sql = " UPDATE tblProductionWorkOrders SET "
            sql += " DateModified = GETDATE(),"
            sql += " ModifiedBy = " + FormatSQLString(ProductionWorkOrder.ModifiedBy) + ","
            sql += " AdditionalTasks = " + FormatSQLString(additionalTasks)
            sql += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
            Command.CommandText = sql
            Command.ExecuteNonQuery()
            myTx.Commit()
        Catch ex As Exception
            myTx.Rollback()
            ProductionWorkOrder = Nothing
            Throw ex
        Finally
            Connection.Close()
            myTx.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return ProductionWorkOrder
    End Function

    ''' <summary>
    ''' For each employee on the order, it counts the rows for that order and employee. When there
    ''' are more than one, it deletes a single row picked by TOP 1 with no ORDER BY, so the server
    ''' chooses which row goes. One call removes at most one row per loop pass, so three copies
    ''' become two. An employee listed twice in Employees is processed twice. Only CommandText of
    ''' the passed command is changed.
    ''' </summary>
    Public Sub DeleteEmployeesInProductionWorkGroup(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand)
        Dim Sql As String
        Dim Count As Integer
        For Each workOrderEmployee In ProductionWorkOrder.Employees
            Sql = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
            Sql += " AND EmployeeId = " + workOrderEmployee.Employee.Id.ToString()
            Try
                Command.CommandText = Sql
                Count = Integer.Parse(Command.ExecuteScalar)

                If Count > 1 Then
                    Sql = " DELETE FROM tblProductionWorkOrderEmployees "
                    Sql += " WHERE ProductionWorkOrderEmployeeId = " +
                       "(SELECT TOP 1 ProductionWorkOrderEmployeeId " +
                       "FROM tblProductionWorkOrderEmployees AS tblProductionWorkOrderEmployees_2 " +
                       "WHERE "
                    Sql += " tblProductionWorkOrderEmployees_2.ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND tblProductionWorkOrderEmployees_2.EmployeeId =" + workOrderEmployee.Employee.Id.ToString() + " )"

                    Command.CommandText = Sql
                    Command.ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' Rethrowing leaves the rollback to whoever owns the transaction on Command.
                Throw ex
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Counts the reserved boxes of one work order line that have a print date, using the caller's
    ''' command and therefore its connection and transaction.
    ''' </summary>
    Public Function GetTotalBoxesPrinted(ByVal ProductionWorkOrderLineId As Integer, ByRef Command As SqlCommand) As Integer
        Dim Sql As String
        Dim boxes As Integer
        Sql = " SELECT COUNT(*) FROM tblFinalProductInventoryBoxesReserving WHERE WorkOrderLineId = " + ProductionWorkOrderLineId.ToString()
        Sql += " AND DatePrinted IS NOT NULL"
        Try
            Command.CommandText = Sql
            ' COUNT(*) always returns one row, so the scalar holds a number, 0 when no box has
            ' been printed.
            boxes = Integer.Parse(Command.ExecuteScalar)
        Catch ex As Exception
            ' Any failure is passed on to the caller, so 0 means nothing printed.
            Throw
        End Try
        Return boxes
    End Function

#End Region

End Class
