' Data access for production work: toggling and deleting subtasks, finding the work order just
' before or after a given one for a work group or employee, rescheduling work orders together with
' their child rows, summing attendance hours, checking whether an employee has open work, and
' loading a production work order line with its order, customer and BOM details. Reads build SQL
' text and pass it to GetDataTable, sometimes with a second argument of 3600. Writes and scalar
' checks open their own SqlConnection from Conexion and close it in Finally or Using, so no
' connection or transaction is shared between calls. Each method ending in Temp repeats its
' partner's logic against tblProductionWorkOrders and tblProductionWorkOrderEmployees, keyed by
' ProductionWorkOrderId and ProductionGroupId.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Enums

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


    ''' <summary>
    ''' Sets the Active flag of one row in tblProductionSubTasks, with both values bound as
    ''' parameters; an id that matches no row updates nothing and raises no error.
    ''' </summary>
    Public Function ChangeStatusSubTask(ByVal subtaskId As Integer, active As Boolean)
        Dim cnn As New SqlConnection(Conexion)
        Dim cmd As New SqlCommand
        ' The connection is opened before the Try, so a failure to open reaches the caller
        ' directly, without the Finally block.
        cnn.Open()
        Try
            cmd.Connection = cnn
            cmd.CommandType = Data.CommandType.Text
            Dim strsql As String = " UPDATE [dbo].[tblProductionSubTasks] SET"
            strsql &= " Active = @Active"
            strsql &= " WHERE ProductionSubTaskId = @SubtaskId "
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("@Active", active)
            cmd.Parameters.AddWithValue("@SubtaskId", subtaskId)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Any query error is rethrown to the caller after the Finally block has closed and
            ' disposed the connection and command.
            Throw ex
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Deletes the subtask row with the given id. The id is an Integer, so the concatenated text is
    ''' always plain digits; an unknown id deletes nothing.
    ''' </summary>
    Public Function DeleteProductionSubTask(ByVal SubTaskId As Integer)
        Dim cnn As New SqlConnection(Conexion)
        Dim cmd As New SqlCommand
        cnn.Open()
        Try
            cmd.Connection = cnn
            cmd.CommandType = Data.CommandType.Text
            Dim strsql As String = "  DELETE FROM [dbo].[tblProductionSubTasks] "
            strsql &= " WHERE ProductionSubTaskId = " & SubTaskId.ToString
            cmd.CommandText = strsql
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the work order document types, sorted by name.
    ''' </summary>
    Public Function GetWorkOrderDocumentTypes() As DataTable
        Dim strSQL As String
        strSQL = " SELECT * FROM tblWorkOrderDocumentTypes "
        strSQL &= " ORDER BY NAME ASC"
        Return GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Looks up the group's latest work order before workorderid in tblProductionWork. Both MAX
    ''' calls are independent, so DateFinished is the latest finish among all earlier rows of the
    ''' group and need not belong to the returned WorkOrderId. For example, with earlier orders 10
    ''' (finished late) and 12 (finished early) and workorderid 15, the result is WorkOrderId 12
    ''' with order 10's finish date.
    ''' </summary>
    Public Function GetPreviousWorkGroupWork(ByVal workGroupId As Integer, workorderid As Integer) As DataRow
        Dim ldttWorks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= " Select MAX(WorkOrderId) AS workOrderId, MAX(DateFinished) AS DateFinished FROM tblProductionWork WHERE WorkOrderId < " & workorderid.ToString
        strSQL &= " AND WorkGroupId = " & workGroupId.ToString
        ldttWorks = GetDataTable(strSQL, 3600)
        ' An aggregate query without GROUP BY always yields exactly one row, so this branch always
        ' runs. When nothing matches, both columns hold DBNull, and callers must test for that
        ' rather than for Nothing.
        If ldttWorks.Rows.Count > 0 Then
            ldtrWork = ldttWorks.Rows(0)
        End If
        Return ldtrWork
    End Function

    ''' <summary>
    ''' Same lookup as GetPreviousWorkGroupWork, but over tblProductionWorkOrders, filtered by
    ''' ProductionGroupId and returning ProductionWorkOrderId.
    ''' </summary>
    Public Function GetPreviousWorkGroupWorkTemp(ByVal workGroupId As Integer, workorderid As Integer) As DataRow
        Dim ldttWorks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= " Select MAX(ProductionWorkOrderId) AS ProductionWorkOrderId, MAX(DateFinished) AS DateFinished FROM tblProductionWorkOrders WHERE ProductionWorkOrderId < " & workorderid.ToString
        strSQL &= " AND ProductionGroupId = " & workGroupId.ToString
        ldttWorks = GetDataTable(strSQL, 3600)
        If ldttWorks.Rows.Count > 0 Then
            ldtrWork = ldttWorks.Rows(0)
        End If
        Return ldtrWork
    End Function


    ''' <summary>
    ''' Employee form of the previous-work lookup. It reads tblWorkOrders filtered by EmployeeId and
    ''' calls GetDataTable without the second argument. The one-row result and DBNull columns behave
    ''' as in GetPreviousWorkGroupWork.
    ''' </summary>
    Public Function GetPreviousEmployeeWork(ByVal EmployeeId As Integer, WorkOrderId As Integer) As DataRow
        Dim ldttWorks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= " Select MAX(WorkOrderId) as WorkOrderId, MAX(DateFinished) as DateFinished  FROM tblWorkOrders Where WorkOrderId < " & WorkOrderId.ToString
        strSQL &= " AND EmployeeId = " & EmployeeId.ToString
        ldttWorks = GetDataTable(strSQL)
        If ldttWorks.Rows.Count > 0 Then
            ldtrWork = ldttWorks.Rows(0)
        End If
        Return ldtrWork
    End Function

    ''' <summary>
    ''' Looks up the group's next work order after workorderid. MIN(WorkOrderId) and
    ''' MIN(DateAssigned) are independent, so the start date is the earliest among all later rows
    ''' and not necessarily that of the returned order. With no later rows, the single returned row
    ''' holds DBNull in both columns.
    ''' </summary>
    Public Function GetNextWorkGroupWork(ByVal workGroupId As Integer, workorderid As Integer) As DataRow
        Dim ldttWorks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= " SELECT MIN(WorkOrderId) AS WorkOrderId, MIN(DateAssigned) AS DateAssigned FROM tblProductionWork WHERE WorkOrderId > " & workorderid.ToString
        strSQL &= " AND WorkGroupId = " & workGroupId.ToString
        ldttWorks = GetDataTable(strSQL, 3600)
        If ldttWorks.Rows.Count > 0 Then
            ldtrWork = ldttWorks.Rows(0)
        End If
        Return ldtrWork
    End Function


    ''' <summary>
    ''' Next-work lookup over tblProductionWorkOrders, keyed by ProductionWorkOrderId and
    ''' ProductionGroupId, with the same independent MIN columns.
    ''' </summary>
    Public Function GetNextWorkGroupWorkTemp(ByVal workGroupId As Integer, workorderid As Integer) As DataRow
        Dim ldttWorks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= " SELECT MIN(ProductionWorkOrderId) AS ProductionWorkOrderId, MIN(DateAssigned) AS DateAssigned FROM tblProductionWorkOrders WHERE ProductionWorkOrderId > " & workorderid.ToString
        strSQL &= " AND ProductionGroupId = " & workGroupId.ToString
        ldttWorks = GetDataTable(strSQL, 3600)
        If ldttWorks.Rows.Count > 0 Then
            ldtrWork = ldttWorks.Rows(0)
        End If
        Return ldtrWork
    End Function

    ''' <summary>
    ''' Employee form of the next-work lookup over tblWorkOrders. The table name's letter case only
    ''' matters if the database collation is case sensitive.
    ''' </summary>
    Public Function GetNextEmployeeWork(ByVal EmployeeId As Integer, WorkOrderId As Integer) As DataRow
        Dim ldttWorks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= "SELECT MIN(WorkOrderId) AS WorkOrderId, MIN(DateAssigned) AS DateAssigned FROM tblWOrkOrders "
        strSQL &= "WHERE WorkOrderId > " & WorkOrderId.ToString & " AND  EmployeeId = " & EmployeeId.ToString
        ldttWorks = GetDataTable(strSQL)
        If ldttWorks.Rows.Count > 0 Then
            ldtrWork = ldttWorks.Rows(0)
        End If
        Return ldtrWork
    End Function

    ''' <summary>
    ''' Filters on WorkOrderId equal to the given id, so the returned WorkOrderId is that id, or
    ''' DBNull when the group has no rows for it. DateFinished is the earliest finish among the
    ''' group's rows for that order; rows with a NULL finish are ignored by MIN.
    ''' </summary>
    Public Function GetFirstFinishDate(ByVal workGroupId As Integer, workorderid As Integer) As DataRow
        Dim ldttWOrks As DataTable
        Dim ldtrWork As DataRow

        Dim strSQL As String
        strSQL &= " SELECT MIN(WorkOrderId) AS WorkOrderId, MIN(DateFinished) AS DateFinished " & _
            " FROM tblProductionWork " & _
            " WHERE WorkOrderId = " & workorderid.ToString & _
            " AND WorkGroupId = " & workGroupId.ToString
        ldttWOrks = GetDataTable(strSQL, 3600)
        If ldttWOrks.Rows.Count > 0 Then

            ldtrWork = ldttWOrks.Rows(0)

        End If
        Return ldtrWork
    End Function
    ''' <summary>
    ''' Counterpart of GetFirstFinishDate: gives the latest DateAssigned among the group's
    ''' tblProductionWork rows for this one work order, or DBNull when none exist.
    ''' </summary>
    Public Function GetLastStartDate(ByVal workGroupId As Integer, workorderid As Integer) As DataRow
        Dim ldttWOrks As DataTable
        Dim ldtrWork As DataRow
        Dim strSQL As String
        strSQL &= "SELECT MAX(WorkOrderId) AS WorkOrderId, MAX(DateAssigned) AS DateAssigned" & _
                " FROM  tblProductionWork " & _
                " WHERE WorkOrderId = " & workorderid.ToString & _
                " AND WorkGroupId = " & workGroupId.ToString
        ldttWOrks = GetDataTable(strSQL, 3600)
        If ldttWOrks.Rows.Count > 0 Then

            ldtrWork = ldttWOrks.Rows(0)

        End If
        Return ldtrWork
    End Function
    ''' <summary>
    ''' Reschedules work orders from dtWorkOrders, which must have StartDate, FinishDate and
    ''' WorkOrderId columns. Each row runs five updates inside one transaction. Together they move
    ''' the parent dates in tblWorkOrders and keep the child dates in tblProductionWork within the
    ''' new range.
    ''' </summary>
    Public Function UpdateProductionWorkGroup(ByVal dtWorkOrders As DataTable) As Boolean
        Dim cnn As New SqlConnection(Conexion)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Dim strsql As String
        Dim i As Integer
        Try

            cnn.Open()
            ' One transaction covers every row, so the whole table of changes is applied or none
            ' of it is.
            trans = cnn.BeginTransaction()
            cmm.Connection = cnn
            cmm.CommandType = Data.CommandType.Text
            cmm.Transaction = trans
            For i = 0 To dtWorkOrders.Rows.Count - 1
                ' The same command is reused for all rows and statements, so the previous row's
                ' parameters are cleared. The three parameters set here serve all five statements
                ' below.
                cmm.Parameters.Clear()
                cmm.Parameters.AddWithValue("@StartDate", dtWorkOrders.Rows(i).Item("StartDate"))
                cmm.Parameters.AddWithValue("@FinishDate", dtWorkOrders.Rows(i).Item("FinishDate"))
                cmm.Parameters.AddWithValue("@WorkOrderId", dtWorkOrders.Rows(i).Item("WorkOrderId"))

                ' Runs before the parent is changed. It moves children whose start equals the
                ' parent's current start, so a child that began with the old parent start follows
                ' it to the new one.
                strsql = "UPDATE tblProductionWork SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += " AND DateAssigned = (SELECT DateAssigned FROM tblWorkOrders "
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                ' Likewise moves children whose finish equals the parent's current finish. Under
                ' SQL NULL rules, a NULL parent or child finish matches nothing here.
                strsql = "UPDATE tblProductionWork SET"
                strsql += " DateFinished = @FinishDate"
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += " AND DateFinished  = (SELECT DateFinished FROM tblWorkOrders "
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                ' The parent is updated only after the two matching steps above, because they
                ' compare against its old dates. Doing this first would make them compare against
                ' the new values.
                strsql = "UPDATE tblWorkOrders SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " , DateFinished = @FinishDate"
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                ' Now compares against the new parent start: any child starting earlier is pulled
                ' up to it. Example: the parent goes from 8:00–12:00 to 9:00–11:00 with children
                ' 8:00–10:00 and 10:00–12:00. Step one makes the first child 9:00–10:00, step two
                ' makes the second 10:00–11:00, and steps four and five then find nothing outside
                ' the range.
                strsql = "UPDATE tblProductionWork SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += " AND DateAssigned < (SELECT DateAssigned FROM tblWorkOrders "
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                ' Any child finishing after the new parent finish is cut back to it. Combined with
                ' the previous step, every child with non-NULL dates ends up inside the new parent
                ' range.
                strsql = "UPDATE tblProductionWork SET"
                strsql += " DateFinished = @FinishDate"
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += " AND DateFinished > (SELECT DateFinished FROM tblWorkOrders "
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

            Next
            trans.Commit()
            Return True
        Catch ex As Exception
            ' Any failure rolls back all rows and is reported only as False; the exception is not
            ' passed on. The Nothing check covers a failure in Open or BeginTransaction, before a
            ' transaction exists.
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cnn.Close()
            ' The transaction is disposed only when BeginTransaction got far enough to create it.
            If trans IsNot Nothing Then trans.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same five-step reschedule as UpdateProductionWorkGroup, applied to tblProductionWorkOrders
    ''' and their tblProductionWorkOrderEmployees rows. The input table needs StartDate, FinishDate
    ''' and ProductionWorkOrderId columns. The order of steps matters for the same reason: the
    ''' matching updates must see the parent's old dates.
    ''' </summary>
    Public Function UpdateProductionWorkGroupTemp(ByVal dtProductionWorkOrders As DataTable) As Boolean
        Dim cnn As New SqlConnection(Conexion)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Dim strsql As String
        Dim i As Integer
        Try
            cnn.Open()

            trans = cnn.BeginTransaction()
            cmm.Connection = cnn
            cmm.CommandType = Data.CommandType.Text
            cmm.Transaction = trans
            For Each ldtrWorkOrder As DataRow In dtProductionWorkOrders.Rows
                cmm.Parameters.Clear()
                cmm.Parameters.AddWithValue("@StartDate", ldtrWorkOrder.Item("StartDate"))
                cmm.Parameters.AddWithValue("@FinishDate", ldtrWorkOrder.Item("FinishDate"))
                cmm.Parameters.AddWithValue("@ProductionWorkOrderId", ldtrWorkOrder.Item("ProductionWorkOrderId"))

                strsql = "UPDATE tblProductionWorkOrderEmployees SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += " AND DateAssigned = (SELECT DateAssigned FROM tblProductionWorkOrders "
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                strsql = "UPDATE tblProductionWorkOrderEmployees SET"
                strsql += " DateFinished = @FinishDate"
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += " AND DateFinished  = (SELECT DateFinished FROM tblProductionWorkOrders "
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                strsql = "UPDATE tblProductionWorkOrders SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " , DateFinished = @FinishDate"
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                strsql = "UPDATE tblProductionWorkOrderEmployees SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += " AND DateAssigned < (SELECT DateAssigned FROM tblProductionWorkOrders "
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

                strsql = "UPDATE tblProductionWorkOrderEmployees SET"
                strsql += " DateFinished = @FinishDate"
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += " AND DateFinished > (SELECT DateFinished FROM tblProductionWorkOrders "
                strsql += " WHERE ProductionWorkOrderId = @ProductionWorkOrderId"
                strsql += ")"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()
            Next

            trans.Commit()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cnn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the new start and finish of each work order to tblWorkOrders only; child rows in
    ''' tblProductionWork keep their dates. All rows commit together, and any failure rolls back and
    ''' returns False.
    ''' </summary>
    Public Function UpdateProductionWork(ByVal dtWorkOrders As DataTable) As Boolean
        Dim cnn As New SqlConnection(Conexion)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Dim strsql As String
        Dim i As Integer
        Try

            cnn.Open()
            trans = cnn.BeginTransaction()
            cmm.Connection = cnn
            cmm.CommandType = Data.CommandType.Text
            cmm.Transaction = trans
            For i = 0 To dtWorkOrders.Rows.Count - 1
                cmm.Parameters.Clear()
                cmm.Parameters.AddWithValue("@StartDate", dtWorkOrders.Rows(i).Item("StartDate"))
                cmm.Parameters.AddWithValue("@FinishDate", dtWorkOrders.Rows(i).Item("FinishDate"))
                cmm.Parameters.AddWithValue("@WorkOrderId", dtWorkOrders.Rows(i).Item("WorkOrderId"))

                strsql = "UPDATE tblWorkOrders SET"
                strsql += " DateAssigned = @StartDate"
                strsql += " , DateFinished = @FinishDate"
                strsql += " WHERE WorkOrderId = @WorkOrderId"
                cmm.CommandText = strsql
                cmm.ExecuteNonQuery()

            Next
            trans.Commit()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cnn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals Duration per employee for attendance rows of Type 0 whose WorkDate falls in the
    ''' inclusive range; a NULL duration counts as 0. Employees with no such rows in the range are
    ''' absent from the result.
    ''' </summary>
    Public Function GetEmployeesTimeAttendancesSummary(ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim strSQL As String
        ' The dates go in as yyyyMMdd text, which the server reads the same under any date
        ' format setting. Any time part of DateFrom or DateTo is dropped.
        strSQL = " SELECT EmployeeId, [Name] AS FirstName, LastName, SUM(ISNULL(Duration, 0)) AS HoursWorked " & _
                 " FROM tblEmployeesDailyTimeAttendances " & _
                 " WHERE WorkDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND WorkDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Type] = 0 " & _
                 " GROUP BY EmployeeId, [Name], LastName "

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first matching row, and the Return converts it
    ''' to Integer. With no matching row it returns Nothing, which converts to 0.
    ''' </summary>
    Public Function GetBoxesAssigned(OrderLineId As Integer) As Integer
        Dim cnn As New SqlConnection(Conexion)
        Dim cmd As New SqlCommand
        cnn.Open()
        cmd.Connection = cnn
        Try
            cmd.CommandText = "SELECT BoxesAssigned FROM tblOrderLines WHERE LineId='" & OrderLineId.ToString & "'"
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            ' Any error inside the Try, including a DBNull value that cannot convert to Integer,
            ' also yields 0. A caller therefore cannot tell a failure from a line with no boxes
            ' assigned.
            Return 0
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the employee, within the company, has an unfinished tblProductionWork row
    ''' or an unfinished tblWorkOrders row not tied to a work group.
    ''' </summary>
    Public Function IsEmployeeWorking(CompanyId As Integer, EmployeeId As Integer) As Boolean

        Dim cnn As New SqlConnection(Conexion)
        Dim cmd As New SqlCommand
        Dim strsql As String

        strsql = " SELECT EmployeeId " & _
                 " FROM tblProductionWork " & _
                 " WHERE (CompanyId = " & CompanyId.ToString & " AND EmployeeId = " & EmployeeId.ToString & " AND DateFinished Is NULL) " & _
                 " UNION ALL " & _
                 " SELECT EmployeeId " & _
                 " FROM tblWorkOrders " & _
                 " WHERE (CompanyId = " & CompanyId.ToString & " AND EmployeeId = " & EmployeeId.ToString & " And DateFinished Is NULL And WorkGroupId Is NULL)"

        Try
            cnn.Open()
            cmd.CommandType = CommandType.Text
            cmd.Connection = cnn
            cmd.CommandText = strsql
            ' ExecuteScalar reads only the first row of the UNION ALL and gives Nothing only when
            ' both branches are empty. Each branch filters on the given EmployeeId, so any row
            ' found is non-null and means True.
            If cmd.ExecuteScalar Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Variant of IsEmployeeWorking whose second branch reads tblProductionWorkOrders instead. It
    ''' counts only assigned, unfinished orders without a production group, and matches on
    ''' EmployeeId with no company condition.
    ''' </summary>
    Public Function PWOIsEmployeeWorking(CompanyId As Integer, EmployeeId As Integer) As Boolean

        Dim cnn As New SqlConnection(Conexion)
        Dim cmd As New SqlCommand
        Dim strsql As String

        strsql = "SELECT EmployeeId " & _
                 " FROM tblProductionWork " & _
                 " WHERE (CompanyId = " & CompanyId.ToString & " AND EmployeeId = " & EmployeeId.ToString & " AND DateFinished Is NULL) " & _
                 " UNION ALL " & _
                 " SELECT EmployeeId " & _
                 " FROM tblProductionWorkOrders " & _
                 " WHERE (EmployeeId = " & EmployeeId.ToString & ") AND (DateAssigned IS NOT NULL) AND (DateFinished IS NULL) AND (ProductionGroupId IS NULL)"

        Try
            cnn.Open()
            cmd.CommandType = CommandType.Text
            cmd.Connection = cnn
            cmd.CommandText = strsql
            If cmd.ExecuteScalar Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns one row per BOM link matching the work order line, programming and BOM line ids.
    ''' Each row joins the work order, MRP planning and shipment totals, order, order line,
    ''' customer, carrier and recipe or combo.
    ''' </summary>
    Public Function GetProductionWorkOrderLine(ByVal workOrderLineId As Integer, programmingId As Integer, bomId As Integer) As DataTable
        Dim strSQL As String
        strSQL = " SELECT tblProductionWorkOrders.ProductionWorkOrderId, tblProductionWorkOrderBoms.WorkOrderLineId ProductionWorkOrderLineId, " & _
                    " qryCustomers.CompanyId, tblProductionWorkOrders.EmployeeId,"
        ' Shows the employee name, or the production group name when the order has no individual
        ' employee.
        strSQL += " ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) As Employee, tblProductionWorkOrders.DateAssigned, tblProductionWorkOrders.PaymentTypeId, "
        strSQL += " tblProductionWorkOrders.MainTaskId, tblProductionWorkOrders.AdditionalTasks, tblProductionWorkOrders.ProductionGroupId, "
        strSQL += " tblProductionWorkOrders.DateFinished, tblProductionWorkOrders.BoxesToProduce as Boxes, tblOrders.OrderId, tblOrders.InvoiceId, "
        strSQL += " ISNULL(tblOrderLines.UPCBox, '-') AS UPCBox, ISNULL(tblOrderLines.PullDateBox, '-') AS PullDateBox, ISNULL(tblOrderLines.RetailPriceBox, '-') "
        strSQL += " AS RetailPriceBox, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate, tblOrders.CarrierId, qryCustomers.Name AS Customer,qryCustomers.AccountNumber AS CustomerCode, "
        strSQL += " ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, ISNULL(qryCustomers.State, '') AS State, "
        strSQL += " ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCarriers.ShortName AS Carrier, tblOrderLines.ProductId, tblOrderLines.RecipeId, "
        strSQL += " tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Slot, ISNULL(tblOrderLines.UPCName, '-') AS UPCName, ISNULL(tblOrderLines.UPC, '-') "
        strSQL += " AS UPC, ISNULL(tblOrderLines.PullDate, '-') AS PullDate, ISNULL(tblOrderLines.RetailPrice, '-') AS RetailPrice, "
        strSQL += " tblOrderLines.Pack, tblOrderLines.UPCType, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblProductionWorkOrders.Comments, "
        strSQL += " tblOrderLines.VendorCode, tblOrderLines.ExternalSequenceNumber, tblOrderLines.OriginalRecipeId, tblOrderLines.OriginalRecipeIsCombo,ISNULL(tblOrderLines.CustomerComments, '') AS CustomerComments,ISNULL(tblOrderLines.CustomerReference, '') AS CustomerReference,"
        strSQL += " (SELECT ProductTypeId FROM qryAllProducts "
        strSQL += " WHERE (Code = tblOrderLines.OriginalRecipeId)) AS OriginalProductId, tblOrderLines.Comments AS OrderLineComments, tblOrderLines.Bunches, "
        strSQL += " tblOrderLines.VendorCode, tblOrderLines.FoodCode, tblProductionWorkOrders.TotalPaymentAmount, tblOrderLines.LineId, "
        ' IntegrationCode comes from the recipe when IsCombo is 0 and from the combo when it is 1.
        ' Any other IsCombo value gives NULL.
        strSQL += " Case dbo.tblOrderLines.IsCombo WHEN 0 THEN dbo.tblRecipes.IntegrationCode WHEN 1 THEN dbo.tblCombos.IntegrationCode END AS IntegrationCode, "
        ' Units per box are the bunch count when CostUnit is 0, otherwise stems per bunch times
        ' bunches. For example, 12 bunches of 10 stems give 120.
        strSQL += " (CASE WHEN CostUnit = 0 THEN  CONVERT(INT,tblOrderLines.Bunches) ELSE CONVERT(INT,(tblOrderLines.StemsPerBunch * tblOrderLines.Bunches)) END) AS unitsPerBox, "
        strSQL += " ISNULL(SUBSTRING(tblOrders.Comments, 1, 1), '') AS OrderSubComments,(SELECT alias from qryCustomers where customerId = tblOrders.FinalCustomerId ) As Alias "
        strSQL += " ,tblProductionWorkOrderBoms.ProgrammingId "
        strSQL += " ,tblProductionWorkOrderBoms.BomLineId"
        strSQL += " ,tblProductionWorkOrderLines.BoxesToProduce,qryMRPGetSumBoxesByShipDate.Boxes as LineBoxes,tblMRPPlanning.ShipDate,tblCombos.Name AS ComboName"
        strSQL += " FROM tblProductionWorkOrderBoms INNER JOIN"
        strSQL += "  tblProductionWorkOrderLines ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblProductionWorkOrderBoms.WorkOrderLineId INNER JOIN"
        strSQL += " tblProductionWorkOrders ON tblProductionWorkOrderBoms.WorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN"
        strSQL += " tblMRPPlanning ON tblMRPPlanning.PlanningId =  tblProductionWorkOrderBoms.ProgrammingId INNER JOIN"
        strSQL += " qryMRPGetSumBoxesByShipDate ON qryMRPGetSumBoxesByShipDate.ShipDate = tblMRPPlanning.ShipDate And tblMRPPlanning.PlanningId = qryMRPGetSumBoxesByShipDate.PlanningId  INNER JOIN"
        ' The orders, lines, customers and carriers are inner-joined as one group, which is then
        ' attached to the BOM row through OrderLineId. A BOM row whose order line lacks an order,
        ' customer or carrier therefore drops out. Recipes and combos are outer joins, so a
        ' missing recipe or combo only leaves their columns NULL.
        strSQL += " tblOrders INNER JOIN"
        strSQL += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN"
        strSQL += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId INNER JOIN"
        strSQL += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId  ON tblProductionWorkOrderBoms.OrderLineId = tblOrderLines.LineId LEFT OUTER JOIN"
        strSQL += " tblRecipes ON tblOrderLines.RecipeId = tblRecipes.RecipeId LEFT OUTER JOIN"
        strSQL += " tblCombos ON tblOrderLines.RecipeId = tblCombos.ComboId"
        strSQL += " WHERE (tblProductionWorkOrderBoms.WorkOrderLineId = " & workOrderLineId.ToString & ")"
        strSQL += " AND tblProductionWorkOrderBoms.ProgrammingId = " & programmingId.ToString
        strSQL += " And tblProductionWorkOrderBoms.BomLineId = " & bomId.ToString
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Loads the line through the GetProductionWorkOrderLine stored procedure with a 180-second
    ''' command timeout. The Using blocks close the connection even when Fill throws, and a line
    ''' with no data yields an empty table.
    ''' </summary>
    Public Function GetProductionWorkOrderLine(ByVal ProductionWorkOrderLineId As Integer) As DataTable
        Dim sdaSQLAdapter As New SqlDataAdapter
        Dim dtTable As New DataTable

        Using cnn As New SqlConnection(Conexion)

            Using cmd As New SqlCommand("GetProductionWorkOrderLine", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 180
                cmd.Parameters.AddWithValue("@WorkOrderLineId", ProductionWorkOrderLineId)
                cnn.Open()
                sdaSQLAdapter.SelectCommand = cmd
                sdaSQLAdapter.Fill(dtTable)
            End Using


        End Using


        Return dtTable
    End Function

End Class
