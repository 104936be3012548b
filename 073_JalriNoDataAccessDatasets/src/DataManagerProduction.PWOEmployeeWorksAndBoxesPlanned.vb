Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports JalriNo.Enums
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

#Region "PWO"


    ''' <summary>
    ''' Applies a batch of finish times in one transaction. WorkIds, WorkTypes and FinishDates are
    ''' parallel arrays read at the same index. The loop runs over WorkIds, so a shorter WorkTypes
    ''' or FinishDates array raises an index error, which the Catch turns into a rollback and a
    ''' False result. Any failure discards every update in the batch. Empty arrays commit nothing
    ''' and return True, and a WorkType other than the three handled strings is skipped without
    ''' error.
    ''' </summary>
    Public Function PWOUpdateEmployeesFinishTime(ByVal CompanyId As Integer, ByVal WorkIds() As Integer, ByVal WorkTypes() As String, ByVal FinishDates() As String) As Boolean
        Dim SQLConnection As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim TRX As SqlTransaction
        Dim sql As String
        Dim intCounter As Integer
        Dim Type As String
        Dim EmployeeFinishTime As String
        Dim WorkId As Integer
        Dim WorkGroupOrderId As String
        ' isOK stays False unless the commit is reached, and it is all the caller learns, because
        ' exceptions are not passed on.
        Dim isOK As Boolean
        Try
            SQLConnection.Open()
            TRX = SQLConnection.BeginTransaction
            cmd.Connection = SQLConnection
            cmd.CommandType = CommandType.Text
            cmd.Transaction = TRX
            'Procesamos las terminaciones y latiempo nuevo
            For intCounter = 0 To WorkIds.Length - 1
                Type = WorkTypes(intCounter).Trim
                EmployeeFinishTime = FinishDates(intCounter).Trim
                WorkId = WorkIds(intCounter)
                ' One command object is reused for every statement, so its parameters are cleared
                ' on each pass and only @DateFinished is bound; the ids are written into the SQL
                ' text.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@DateFinished", EmployeeFinishTime)
                ' Support work updates its own tblProductionWork row, matched by both company and
                ' work id.
                If Type = "SupportWork" Then
                    sql = "UPDATE tblProductionWork SET"
                    sql &= " DateFinished = @DateFinished"
                    sql &= " WHERE CompanyId = " & CompanyId.ToString
                    sql &= " AND WorkId = " & WorkId.ToString
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                ElseIf Type = "IndividualOrder" Then
                    ' For individual orders, WorkId holds a ProductionWorkOrderId, not a
                    ' tblProductionWork key.
                    sql = "UPDATE tblProductionWorkOrders "
                    sql &= " SET DateFinished = @DateFinished"
                    sql &= " WHERE (ProductionWorkOrderId = " & WorkId.ToString & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                ElseIf Type = "WorkGroupOrder" Then
                    'Obtenemos el id de woek order de la actividad a eliminar
                    cmd.CommandText = "SELECT WorkOrderID From tblProductionWork WHERE WorkId = '" & WorkId.ToString & "'"
                    ' The group order id must be read before the updates below, because the
                    ' order's finish time is recomputed from it afterwards. If no
                    ' tblProductionWork row has this WorkId, ExecuteScalar gives Nothing, the
                    ' ToString calls further down fail, and the whole batch rolls back.
                    WorkGroupOrderId = cmd.ExecuteScalar

                    ' The member row is updated first so that the MAX below already sees its new
                    ' finish time.
                    sql = "UPDATE tblProductionWork SET"
                    sql &= " DateFinished = @DateFinished"
                    sql &= " WHERE CompanyId = " & CompanyId.ToString
                    sql &= " AND WorkId = " & WorkId.ToString
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'Actualizamos el tiempo final del workgroup order a nivel de work orders grupales
                    sql = "UPDATE tblProductionWorkOrders SET DateFinished = ("
                    ' The group order's DateFinished becomes the latest finish among its member
                    ' rows. For example, with other members at 10:00 and 11:30, setting this row
                    ' to 12:15 gives the order 12:15, while setting it to 09:00 leaves the order
                    ' at 11:30. Only rows with a WorkGroupId count, and only orders with a
                    ' ProductionGroupId are changed.
                    sql &= " Select MaxDateFinished = MAX(DateFinished)"
                    sql &= " FROM tblProductionWork WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkGroupOrderId.ToString & ")"
                    sql &= " WHERE (ProductionGroupId Is Not NULL And ProductionWorkOrderId = " & WorkGroupOrderId.ToString & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End If
            Next
            'Comiteamos la transaccion
            TRX.Commit()
            isOK = True
        Catch ex As Exception
            ' TRX is still Nothing if Open or BeginTransaction failed, so a rollback is only
            ' attempted once a transaction exists.
            If TRX IsNot Nothing Then TRX.Rollback()
            isOK = False
        Finally
            SQLConnection.Close()
            If TRX IsNot Nothing Then TRX.Dispose()
            cmd.Dispose()
            SQLConnection.Dispose()
        End Try
        Return isOK
    End Function

    'Devuelve la informacion del total de trabajo realizado en un periodo determinado
    Public Function GetEmployeeWorks(ByVal CompanyId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim drWork As DataRow

        ' Three UNION ALL branches return support work, individual orders and group-order work for
        ' one company in a single table, told apart by the literal WorkType column. Every branch
        ' must list the same fourteen columns in the same order. That is why support work fills
        ' Name and BoxCode with '-', fills Boxes, Pack and TotalHoursWorked with 0, and fixes
        ' PaymentTypeId at 1. HoursWorked is the minute difference cast to float and divided by
        ' 60, so 08:00 to 10:30 gives 150 / 60 = 2.5; the cast keeps the fraction that integer
        ' division would drop.
        Dim Sql As String = "SELECT EmployeeId, Employee, WorkId, 'SupportWork' AS WorkType, DateAssigned, DateFinished, '-' AS Name, '-' AS BoxCode, 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked FROM tblProductionWork"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        ' The range runs from midnight at the start of DateFrom to 11:59 PM on DateTo, and only
        ' the date part of each argument is used. Dates are written as yyyyMMdd under the
        ' invariant culture, so the text does not depend on the thread culture.
        Sql &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND DateFinished IS NOT NULL"   'Solo tomamos las ws finalizadas
        ' Grouped work rows are left out of this branch because the third branch returns them with
        ' group totals attached.
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " UNION ALL "
        ' Individual orders come from qryWorkOrderEarnings, and its WorkOrderId is exposed as
        ' WorkId so it lines up with the other branches.
        Sql &= "SELECT EmployeeId, Employee, WorkOrderId AS WorkId, 'IndividualOrder' AS WorkType, DateAssigned, DateFinished, Name, BoxCode, Boxes, Pack, Payment, PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked FROM qryWorkOrderEarnings"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND DateFinished IS NOT NULL"   'Solo tomamos las ws finalizadas
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " UNION ALL "
        ' Each member's tblProductionWork row is joined to its group order's production figures
        ' and order line. HoursWorked is the member's own time and TotalHoursWorked is the
        ' group's. The inner joins drop member rows that have no matching group production or
        ' order line.
        Sql &= "SELECT tblProductionWork.EmployeeId, tblProductionWork.Employee, tblProductionWork.WorkId, 'WorkGroupOrder' AS WorkType, tblProductionWork.DateAssigned, tblProductionWork.DateFinished, tblOrderLines.Name,"
        Sql &= " tblOrderLines.BoxCode, qryWorkGroupsProduction.Boxes, tblOrderLines.Pack, qryWorkGroupsProduction.Payment,"
        Sql &= " qryWorkGroupsProduction.PaymentTypeId,"
        Sql &= " CAST(DATEDIFF([Minute], tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) / 60 AS HoursWorked,"
        Sql &= " qryWorkGroupsProduction.HoursWorked AS TotalHoursWorked"
        Sql &= " FROM tblProductionWork INNER JOIN"
        Sql &= " qryWorkGroupsProduction ON tblProductionWork.CompanyId = qryWorkGroupsProduction.CompanyId AND"
        Sql &= " tblProductionWork.WorkOrderId = qryWorkGroupsProduction.WorkOrderId INNER JOIN"
        Sql &= " tblOrderLines ON qryWorkGroupsProduction.LineId = tblOrderLines.LineId"
        Sql &= " WHERE tblProductionWork.CompanyId = " & CompanyId.ToString
        Sql &= " AND tblProductionWork.DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND tblProductionWork.DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND tblProductionWork.DateFinished IS NOT NULL"
        ' The ORDER BY applies to the combined result, grouping each employee's rows by assignment
        ' time.
        Sql &= " ORDER BY Employee, EmployeeId, DateAssigned, WorkId ASC"

        Return GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Same three-branch union as GetEmployeeWorks but without the DateFinished filters, so
    ''' unfinished work is included. For those rows DATEDIFF receives NULL and HoursWorked comes
    ''' back NULL. Rows are ordered by Employee and DateAssigned only.
    ''' </summary>
    Public Function GetEmployeeAllWorks(ByVal CompanyId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim Sql As String = "SELECT EmployeeId, Employee, WorkId, 'SupportWork' AS WorkType, DateAssigned, DateFinished, '-' AS Name, '-' AS BoxCode, 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked FROM tblProductionWork"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " UNION ALL "
        Sql &= "SELECT EmployeeId, Employee, WorkOrderId AS WorkId, 'IndividualOrder' AS WorkType, DateAssigned, DateFinished, Name, BoxCode, Boxes, Pack, Payment, PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked FROM qryWorkOrderEarnings"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " UNION ALL "
        Sql &= "SELECT tblProductionWork.EmployeeId, tblProductionWork.Employee, tblProductionWork.WorkId, 'WorkGroupOrder' AS WorkType, tblProductionWork.DateAssigned, tblProductionWork.DateFinished, tblOrderLines.Name,"
        Sql &= " tblOrderLines.BoxCode, qryWorkGroupsProduction.Boxes, tblOrderLines.Pack, qryWorkGroupsProduction.Payment,"
        Sql &= " qryWorkGroupsProduction.PaymentTypeId,"
        Sql &= " CAST(DATEDIFF([Minute], tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) / 60 AS HoursWorked,"
        Sql &= " qryWorkGroupsProduction.HoursWorked AS TotalHoursWorked"
        Sql &= " FROM tblProductionWork INNER JOIN"
        Sql &= " qryWorkGroupsProduction ON tblProductionWork.CompanyId = qryWorkGroupsProduction.CompanyId AND"
        Sql &= " tblProductionWork.WorkOrderId = qryWorkGroupsProduction.WorkOrderId INNER JOIN"
        Sql &= " tblOrderLines ON qryWorkGroupsProduction.LineId = tblOrderLines.LineId"
        Sql &= " WHERE tblProductionWork.CompanyId = " & CompanyId.ToString
        Sql &= " AND tblProductionWork.DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND tblProductionWork.DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " ORDER BY Employee, DateAssigned ASC"

        Return GetDataTable(Sql)

    End Function

    'Obtiene a cuantas cajas se ha planificado una actividad
    Public Function GetBoxesPlanned(ByVal TaskId As Integer, ByVal OrderLineId As Integer) As Object
        ' Returns Nothing when there is no row for the task and line, or when Boxes is NULL.
        ' Otherwise it returns the Boxes value as an Integer boxed in Object, so callers must test
        ' for Nothing before converting. Errors from the query are rethrown to the caller.
        Dim con As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim sql As String
        Dim oReturn As Object
        Try
            cmd.Connection = con
            cmd.Connection.Open()
            sql = "SELECT Boxes FROM tblOrderLinesAndPlannedTasks WHERE TaskId = " & TaskId.ToString & " AND LineId = " & OrderLineId.ToString
            cmd.CommandText = sql
            oReturn = cmd.ExecuteScalar
            If IsDBNull(oReturn) Or oReturn Is Nothing Then
                oReturn = Nothing
            Else
                oReturn = CInt(cmd.ExecuteScalar)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            con.Close()
            con.Dispose()
            cmd.Dispose()
        End Try
        Return oReturn
    End Function

    'Inserta la info de cuantas cajas se va a planificar una actividad para una ot
    Public Function InsertBoxesPlanned(ByVal TaskId As Integer, ByVal OrderLineId As Integer, ByVal Boxes As Integer, ByVal UserName As String) As Boolean
        ' Replaces the planned box count for a task and order line. Existing rows for the pair are
        ' deleted and a new one is inserted inside one transaction, so the pair ends with the new
        ' row or, on failure, keeps its old rows. Errors return False instead of throwing.
        Dim SQLConnection As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim TRX As SqlTransaction
        Dim sql As String
        FormatToSQL(UserName)
        Try
            SQLConnection.Open()
            TRX = SQLConnection.BeginTransaction
            cmd.Connection = SQLConnection
            cmd.Transaction = TRX
            cmd.CommandType = CommandType.Text
            sql = "DELETE FROM tblOrderLinesAndPlannedTasks"
            sql &= " WHERE TaskId = " & TaskId.ToString & " AND LineId = " & OrderLineId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' DateCreated comes from the server's GETDATE(), not from the client clock.
            sql = "INSERT INTO tblOrderLinesAndPlannedTasks (TaskId, LineId, Boxes, CreatedBy, DateCreated)"
            sql &= " VALUES (" & TaskId.ToString & "," & OrderLineId.ToString & "," & Boxes.ToString & "," & UserName & ",GETDATE())"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'Comiteamos la transaccion
            TRX.Commit()
            Return True
        Catch ex As Exception
            If TRX IsNot Nothing Then TRX.Rollback()
            Return False
        Finally
            SQLConnection.Close()
            If TRX IsNot Nothing Then TRX.Dispose()
            cmd.Dispose()
            SQLConnection.Dispose()
        End Try

    End Function

    'Elimina la informacion relacionada de una actividad y ot
    Public Function DeleteBoxesPlanned(ByVal TaskId As Integer, ByVal OrderLineId As Integer) As Boolean
        ' Removes the planned box rows for a task and order line as one statement outside a
        ' transaction. It returns True even when no row matched, and False on any error.
        Dim SQLConnection As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim sql As String
        Try
            SQLConnection.Open()
            cmd.Connection = SQLConnection
            cmd.CommandType = CommandType.Text
            sql = "DELETE FROM tblOrderLinesAndPlannedTasks"
            sql &= " WHERE TaskId = " & TaskId.ToString & " AND LineId = " & OrderLineId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            SQLConnection.Close()
            cmd.Dispose()
            SQLConnection.Dispose()
        End Try
    End Function

    'Devuelve las orders lines a agregar a la planificacion de actividades
    Public Function GetOrderLines(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal OnlyPendingProducts As Boolean, ByVal WithBoxes As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Only released order lines with LocalProduction = 1 for the company are returned.
        ' CustomerIds of "-1" or "" means every customer; any other value goes through ToIdList
        ' into an IN list. WithBoxes chooses the box filter: 0 keeps lines with no boxes, 1 keeps
        ' lines with boxes, and any other value, such as -1, adds no filter.
        Dim dt As DataTable
        Dim cmd As New SqlCommand
        ' BoxPack joins the trimmed box code and pack, so BoxCode 12 and Pack 6 give "12x6".
        Dim Sql As String = "SELECT *, BoxPack = RTRIM(CAST(BoxCode AS varchar)) +  'x' + RTRIM(CAST(Pack AS varchar))"
        Sql &= " FROM qryOrderLines WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND Released = 1 AND LocalProduction = 1 "
        If CustomerIds <> "-1" And CustomerIds <> "" Then
            Sql &= " AND CustomerId IN (" & ToIdList(CustomerIds) & ")"
        End If
        ' The lower due date is always applied and is bound as a parameter from the caller's
        ' string. The upper bound is added only when DueDateTo is not empty.
        Sql &= " AND DueDate >= @DueDateFrom"
        cmd.Parameters.AddWithValue("@DueDateFrom", DueDateFrom)
        If DueDateTo <> "" Then
            Sql &= " AND DueDate <= @DueDateTo"
            cmd.Parameters.AddWithValue("@DueDateTo", DueDateTo)
        End If
        If OnlyPendingProducts Then
            ' Pending means some boxes are still unassigned, and a NULL BoxesAssigned counts as 0.
            ' A line with 10 boxes and 4 assigned leaves 6 and is kept; a line with 10 boxes and
            ' 10 assigned is dropped.
            Sql &= " AND Boxes - ISNULL(BoxesAssigned, 0) > 0"
        End If
        If WithBoxes = 0 Then   'Que la cantidad de cajas sea 0
            Sql &= " AND Boxes = 0"
        ElseIf WithBoxes = 1 Then   'Que la cantidad de cajas sea mayo a zero
            Sql &= " AND Boxes > 0"
        End If
        ' ToOrderByClause throws ArgumentException for a malformed sort, and nothing here catches
        ' it.
        Sql &= ToOrderByClause(SortBy, SortMode)

        cmd.CommandText = Sql
        ' FillDataTable supplies the connection, so the command is built here without one.
        dt = FillDataTable(cmd)
        cmd.Dispose()
        Return dt
    End Function

    'Setea un empleado para ser el lider de un work group
    Public Function SetWorkGroupLeader(ByVal WorkGroupId As Integer, ByVal EmployeeId As Integer) As Boolean
        ' An EmployeeId of -1 clears the leader by writing NULL; any other value is stored as the
        ' leader. Both ids are written as quoted strings and rely on SQL Server's implicit
        ' conversion to compare with the columns. Returns True even when no group has that id, and
        ' False on any error.
        Dim db As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim sql As String
        sql = "UPDATE tblProductionGroups "

        If EmployeeId = -1 Then
            sql &= " SET GroupLeaderId = NULL"
        Else
            sql &= " SET GroupLeaderId = '" & EmployeeId.ToString & "'"
        End If

        sql &= " WHERE GroupId = '" & WorkGroupId.ToString & "'"
        Try
            db.Open()
            cmd.CommandType = CommandType.Text
            cmd.Connection = db
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            db.Close()
            db.Dispose()
            cmd.Dispose()
        End Try

    End Function

    'Te dice si un work group tiene una orden grupal en curso
    Public Function IsWorkGroupWorking(ByVal WorkGroupId As Integer) As Boolean
        Dim db As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim sql As String
        ' The query matches only orders of the group whose DateFinished is NULL. ExecuteScalar
        ' therefore gives Nothing when there is none, which returns False, and DBNull when at
        ' least one is open, which returns True. Exceptions are rethrown.
        sql = "SELECT DateFinished FROM tblWorkOrders WHERE WorkGroupId = '" & WorkGroupId.ToString & "' AND DateFinished IS NULL"
        Try
            db.Open()
            cmd.CommandType = CommandType.Text
            cmd.Connection = db
            cmd.CommandText = sql
            Dim dr As Object = cmd.ExecuteScalar
            If dr Is Nothing Then
                Return False
            Else
                If cmd.ExecuteScalar Is System.DBNull.Value Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            db.Close()
            db.Dispose()
            cmd.Dispose()
        End Try
    End Function
    'Te dice si un work group tiene una orden grupal en curso
    Public Function PWOIsWorkGroupWorking(ByVal WorkGroupId As Integer) As Boolean
        Dim db As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim sql As String
        ' Same test against tblProductionWorkOrders. Here a group counts as working only if it has
        ' an order that is assigned (DateAssigned set) and not yet finished, so an order with
        ' neither date counts as not started.
        sql = "SELECT DateFinished FROM tblProductionWorkOrders WHERE (ProductionGroupId = '" & WorkGroupId.ToString & "') AND (DateFinished IS NULL) AND (DATEAssigned IS NOT NULL)"
        Try
            db.Open()
            cmd.CommandType = CommandType.Text
            cmd.Connection = db
            cmd.CommandText = sql
            Dim dr As Object = cmd.ExecuteScalar
            If dr Is Nothing Then
                Return False
            Else
                If cmd.ExecuteScalar Is System.DBNull.Value Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            db.Close()
            db.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every shipping label, or only those with Active = 1. SortBy must not be empty,
    ''' because ToOrderByClause rejects an empty sort expression.
    ''' </summary>
    Public Function GetShippingLabels(ByVal OnlyActive As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String = "SELECT * FROM tblShippingLabels"
        If OnlyActive Then
            sql &= " WHERE Active = 1"
        End If
        sql &= ToOrderByClause(SortBy, SortMode)
        Return GetDataTable(sql)
    End Function
    Public Function GetUPCLabels(ByVal OnlyActive As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Labels flagged UsedInNewPrintPage are always excluded, and OnlyActive narrows the result
        ' further with AND.
        Dim sql As String = "SELECT * FROM tblUPCLabels WHERE UsedInNewPrintPage = 0 "
        If OnlyActive Then
            sql &= " AND Active = 1"
        End If
        sql &= ToOrderByClause(SortBy, SortMode)
        Return GetDataTable(sql)
    End Function

    'Obtiene la primera actividad que realizo un empleado en una fecha y para un tipo de trabajo
    Function GetFirstEmployeeWork(ByVal EmployeeId As Integer, ByVal WorkDate As Date, ByVal WorkType As String) As DataRow
        ' Support work and group-order work both live in tblProductionWork, so they share one
        ' query. Individual orders read tblWorkOrders with WorkOrderID aliased to WorkId, which
        ' gives callers the same column names either way. The day spans 00:00 to 23:59 of
        ' WorkDate, and the earliest DateAssigned wins with no CompanyId filter. For any other
        ' WorkType, sql is never assigned before GetDataTable is called.
        Dim sql As String
        Dim dt As DataTable
        If WorkType = "SupportWork" Or WorkType = "WorkGroupOrder" Then
            sql = "SELECT TOP 1 WorkId, Employee, DateAssigned, DateFinished FROM tblProductionWork"
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned ASC"
        ElseIf WorkType = "IndividualOrder" Then
            sql = "SELECT TOP 1 WorkOrderID AS WorkId, Employee, DateAssigned, DateFinished "
            sql &= " FROM tblWorkOrders "
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned ASC"
        End If
        'Tomamos la actividad primera actividad rellizada en el dia
        dt = GetDataTable(sql)
        ' Nothing is returned when the employee has no work that day, so callers must check before
        ' reading the row.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same lookup as GetFirstEmployeeWork, except that individual orders come from
    ''' tblProductionWorkOrders. There the id column keeps the name ProductionWorkOrderId, so
    ''' callers must read that column rather than WorkId for this work type.
    ''' </summary>
    Function PWOGetFirstEmployeeWork(ByVal EmployeeId As Integer, ByVal WorkDate As Date, ByVal WorkType As String) As DataRow
        Dim sql As String
        Dim dt As DataTable
        If WorkType = "SupportWork" Or WorkType = "WorkGroupOrder" Then
            sql = "SELECT TOP 1 WorkId, Employee, DateAssigned, DateFinished FROM tblProductionWork"
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned ASC"
        ElseIf WorkType = "IndividualOrder" Then
            sql = "SELECT TOP 1 ProductionWorkOrderId, Employee, DateAssigned, DateFinished "
            sql &= " FROM tblProductionWorkOrders "
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned ASC"
        End If
        'Tomamos la actividad primera actividad rellizada en el dia
        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    'Obtiene la ultima Orden de work que realizo un empleado en un dia
    Function GetLastEmployeeWork(ByVal EmployeeId As Integer, ByVal WorkDate As Date, ByVal WorkType As String) As DataRow
        ' Mirrors GetFirstEmployeeWork with DateAssigned sorted descending. The row returned is
        ' the work assigned last that day, which may still be unfinished.
        Dim sql As String
        Dim dt As DataTable
        If WorkType = "SupportWork" Or WorkType = "WorkGroupOrder" Then
            sql = "SELECT TOP 1 WorkId, Employee, DateAssigned, DateFinished FROM tblProductionWork"
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned DESC"
        ElseIf WorkType = "IndividualOrder" Then
            sql = "SELECT TOP 1 WorkOrderID AS WorkId, Employee, DateAssigned, DateFinished FROM tblWorkOrders"
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned DESC"
        End If
        'Tomamos la ultima actividad rellizada en el dia
        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Support and group work return the latest assignment, but individual orders are sorted by
    ''' DateFinished descending. SQL Server places NULLs last in a descending sort, so the latest
    ''' finished order wins, and an unfinished one is returned only when none that day is finished.
    ''' As in PWOGetFirstEmployeeWork, the id column is ProductionWorkOrderId.
    ''' </summary>
    Function PWOGetLastEmployeeWork(ByVal EmployeeId As Integer, ByVal WorkDate As Date, ByVal WorkType As String) As DataRow
        Dim sql As String
        Dim dt As DataTable
        If WorkType = "SupportWork" Or WorkType = "WorkGroupOrder" Then
            sql = "SELECT TOP 1 WorkId, Employee, DateAssigned, DateFinished FROM tblProductionWork"
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateAssigned DESC"
        ElseIf WorkType = "IndividualOrder" Then
            sql = "SELECT TOP 1 ProductionWorkOrderId, Employee, DateAssigned, DateFinished "
            sql &= " FROM tblProductionWorkOrders "
            sql &= " WHERE EmployeeId = " & EmployeeId
            sql &= " AND DateAssigned >= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            sql &= " AND DateAssigned <= '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
            sql &= " ORDER BY DateFinished DESC"
        End If
        'Tomamos la ultima actividad rellizada en el dia
        dt = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    'Obtiene los empleados que no tienen grupo
    Public Function GetUngroupedEmployees(ByVal DepartmentId As Integer) As DataTable
        Dim Sql As String
        ' The right outer join keeps every employee from qryEmployees, and GroupId IS NULL then
        ' keeps only those with no membership row in tblProductionGroupsAndEmployees. WorkEndDate
        ' IS NULL limits the list to employees without an end date, and a DepartmentId of -1 means
        ' every department. Name is the first and last names trimmed and joined by one space.
        Sql = "SELECT qryEmployees.EmployeeId, RTRIM(qryEmployees.FirstName) + ' ' + RTRIM(qryEmployees.LastName) AS Name"
        Sql &= " FROM tblProductionGroupsAndEmployees RIGHT OUTER JOIN"
        Sql &= " qryEmployees ON tblProductionGroupsAndEmployees.EmployeeId = qryEmployees.EmployeeId"
        Sql &= " WHERE(tblProductionGroupsAndEmployees.GroupId Is NULL) "
        Sql &= " AND (qryEmployees.WorkEndDate IS NULL)"
        If DepartmentId <> -1 Then
            Sql &= "AND (qryEmployees.DepartmentId = " & DepartmentId.ToString & ")"
        End If
        Sql &= " ORDER BY qryEmployees.FirstName"
        Return GetDataTable(Sql)
    End Function

    'Elimina las relaciones de un grupo con los empleados
    Public Function DeleteEmployeesFromWorkGroup(ByVal GroupId As Integer) As Boolean
        ' Removing the members and clearing the leader share one transaction, so either both
        ' changes take effect or neither does. Errors return False without throwing.
        Dim SQLConnection As New SqlConnection(_strConn)
        Dim cmd As New SqlCommand
        Dim TRX As SqlTransaction
        Dim sql As String
        Try
            SQLConnection.Open()
            cmd.Connection = SQLConnection
            TRX = SQLConnection.BeginTransaction
            cmd.Transaction = TRX
            'Eliminamos los empleados del grupo
            sql = "DELETE FROM tblProductionGroupsAndEmployees WHERE GroupId = " & GroupId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'Ahora quitamos el empleado lider del grupo
            sql = "UPDATE tblProductionGroups SET GroupLeaderId = NULL WHERE GroupId = " & GroupId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'Comiteamos la transaccion
            TRX.Commit()
            Return True
        Catch ex As Exception
            If TRX IsNot Nothing Then TRX.Rollback()
            Return False
        Finally
            SQLConnection.Close()
            If TRX IsNot Nothing Then TRX.Dispose()
            cmd.Dispose()
            SQLConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Each DatesFrom/DatesTo pair at the same index forms one range, and the ranges are joined
    ''' with OR. Unequal counts return Nothing rather than an empty table, so callers must check for
    ''' it. Only groups with a finished order in some range are returned, each once because of
    ''' DISTINCT, with Employee exposed as WorkGroup. A WorkGroupIds of "-1" means every group.
    ''' </summary>
    Public Function GetWorkGroupsIds(ByVal DatesFrom As ArrayList, ByVal DatesTo As ArrayList, ByVal WorkGroupIds As String) As DataTable
        Dim Sql, sql_dates As String
        Dim dt As New DataTable
        'Evaluamos que ambos arraylist tengan el mismo # de elementos porque si no seria imposible hacer el filtro
        If DatesFrom.Count <> DatesTo.Count Then
            Return Nothing
        Else
            sql_dates = ""
            Dim cmd As New SqlCommand
            Dim intCounter As Integer
            For intCounter = 0 To DatesFrom.Count - 1
                'OJO POR LA DIFERENCIA DE HORA SI HACEMOS DIRECTAMENTE EL BETWEEN NO VAMOS A TRAER INFORMACION ASI QUE ESTABLECEMOS UN RANGO 
                '00:00 am hasta las 23:59 pm
                sql_dates += " (DateAssigned >= @DateFrom" & intCounter.ToString & " AND DateAssigned <= @DateTo" & intCounter.ToString & ") "
                ' With two pairs the text becomes "(DateAssigned >= @DateFrom0 AND DateAssigned <=
                ' @DateTo0) OR (DateAssigned >= @DateFrom1 AND DateAssigned <= @DateTo1)". Each
                ' element is converted with CStr and gets " 00:00" or " 23:59" appended, so it
                ' must hold a date string SQL Server can read with a time added.
                cmd.Parameters.AddWithValue("@DateFrom" & intCounter.ToString, CStr(DatesFrom(intCounter)) & " 00:00")
                cmd.Parameters.AddWithValue("@DateTo" & intCounter.ToString, CStr(DatesTo(intCounter)) & " 23:59")
                'Si no es el ultimo intervalo de tiempo le agregamos un OR
                If intCounter < DatesFrom.Count - 1 Then
                    sql_dates &= " OR "
                End If
            Next
            Sql = "SELECT DISTINCT WorkGroupId, Employee AS WorkGroup  FROM tblWorkOrders "
            ' Empty lists would leave "WHERE ()", which SQL Server cannot parse, so the
            ' always-false 1 = 0 is used and no rows come back.
            If DatesFrom.Count = 0 Then sql_dates = " 1 = 0 "
            Sql &= " WHERE (" & sql_dates & ") AND (WorkGroupId IS NOT NULL) AND (DateFinished IS NOT NULL)"
            If WorkGroupIds <> "-1" Then
                Sql &= " AND WorkGroupId IN (" & ToIdList(WorkGroupIds) & ")"
            End If
            cmd.CommandText = Sql
            dt = FillDataTable(cmd)
            cmd.Dispose()
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Single-range form of the overload above. The dates are formatted as yyyyMMdd under the
    ''' invariant culture and written into the text, and the other filters match the list version.
    ''' </summary>
    Public Function GetWorkGroupsIds(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal WorkGroupIds As String) As DataTable
        Dim Sql As String
        Sql = "SELECT DISTINCT WorkGroupId, Employee AS WorkGroup  FROM tblWorkOrders "
        Sql &= " WHERE (DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') AND (WorkGroupId IS NOT NULL) "
        Sql &= " AND (DateFinished IS NOT NULL)"
        If WorkGroupIds <> "-1" Then
            Sql &= " AND WorkGroupId IN (" & ToIdList(WorkGroupIds) & ")"
        End If
        Return GetDataTable(Sql)
    End Function

    'Normaliza una lista de ids separados por comas
    'Arma la clausula ORDER BY a partir de nombres de columnas
    Private Function ToOrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        ' SortBy must be one or more names made of word characters, dots and square brackets,
        ' separated by commas. "Name, [DueDate]" and "qryOrderLines.Name" pass, while an empty
        ' string or "Name DESC" throws ArgumentException. SortMode may be ASC or DESC in any case,
        ' or blank, in which case SQL Server sorts ascending.
        If Not Regex.IsMatch(SortBy, "^\s*[\w\.\[\]]+(\s*,\s*[\w\.\[\]]+)*\s*$") Then
            Throw New ArgumentException("Invalid sort expression.", "SortBy")
        End If
        If Not Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return " ORDER BY " & SortBy & " " & SortMode
    End Function

    'Ejecuta un comando con parametros y devuelve los resultados
    Private Function FillDataTable(ByVal cmd As SqlCommand) As DataTable
        ' The command gets a new connection that is disposed when Fill returns.
        ' SqlDataAdapter.Fill opens a closed connection and closes it again, so no explicit Open
        ' is needed. The caller keeps ownership of the command and disposes it.
        Dim dt As New DataTable
        Using con As New SqlConnection(_strConn)
            cmd.Connection = con
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function


#End Region


End Class
