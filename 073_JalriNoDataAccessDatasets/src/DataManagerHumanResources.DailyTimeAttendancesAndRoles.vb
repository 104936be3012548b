' Reads and writes daily time-attendance rows, unprocessed hand-punch events, work-group
' production totals and employee role types for the partial DataManagerHumanResources class. Reads
' build SQL text and pass it to the inherited GetDataTable. Writes open their own SqlConnection,
' and the DataTable-based save and delete run all their rows in one transaction. Comma-separated
' id lists go through FormatIdList and sort expressions through FormatOrderBy before they are
' joined into the text. The rows returned by the date-range GetWorkGroupWork are the input
' expected by the DataRow-array overload, which totals them.
Imports System.Collections.Generic
Imports System.Data
Imports JalriNo.DataAccess

#Region " DataManagerHumanResources "

Partial Public Class DataManagerHumanResources

    Inherits DataManagerCommon


    ''' <summary>
    ''' Deletes one attendance row by its id on a short-lived connection with no transaction. An id
    ''' that matches no row deletes nothing and raises no error.
    ''' </summary>
    Public Sub DeleteEmployeesDailyTimeAttendance(ByVal EmployeeDailyTimeAttendanceId As Integer)

        Dim cnWFF As New SqlClient.SqlConnection(_ConnectionString)
        Dim cmdWFF As New SqlClient.SqlCommand
        Dim sSQL As String

        cnWFF.Open()
        cmdWFF.Connection = cnWFF
        cmdWFF.CommandType = Data.CommandType.Text

        Try
            sSQL = " DELETE FROM tblEmployeesDailyTimeAttendances" & _
                   " WHERE EmployeeDailyTimeAttendanceId = " & EmployeeDailyTimeAttendanceId.ToString
            cmdWFF.CommandText = sSQL
            cmdWFF.ExecuteNonQuery()
        Catch ex As Exception

            ' The exception is rethrown to the caller. The Finally block still closes and disposes
            ' the connection and command.
            Throw ex
        Finally
            cnWFF.Close()
            cmdWFF.Dispose()
            cnWFF.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns attendance rows for one day, joined to each employee's department and employment
    ''' status, plus the production group and salary when the employee has one. The date is compared
    ''' to 'yyyyMMdd 00:00', so only rows whose WorkDate is exactly midnight of that day match;
    ''' InsertEmployeeDailyTimeAttendanceInterval stores WorkDate in that midnight form.
    ''' </summary>
    Public Function GetEmployeesDailyTimeAttendances(ByVal WorkDate As Date, ByVal DepartmentIds As String, ByVal EmploymentStatusIds As String, ByVal WorkGroupIds As String, _
                                                     ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sSQL As String = "SELECT tblEmployeesDailyTimeAttendances.*, " & _
                             " tblEmployees.DepartmentId, tblEmployees.EmploymentStatusId, " & _
                             " qryProductionGroupsAndEmployees.GroupId, qryProductionGroupsAndEmployees.Salary " & _
                             " FROM tblEmployeesDailyTimeAttendances INNER JOIN tblEmployees ON " & _
                             " tblEmployeesDailyTimeAttendances.EmployeeId = tblEmployees.EmployeeId LEFT OUTER JOIN qryProductionGroupsAndEmployees ON " & _
                             " tblEmployeesDailyTimeAttendances.EmployeeId = qryProductionGroupsAndEmployees.EmployeeId " & _
                             " WHERE tblEmployeesDailyTimeAttendances.WorkDate = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
                              IIf(DepartmentIds.IndexOf("-1") = -1, " AND tblEmployees.DepartmentId IN(" & FormatIdList(DepartmentIds) & ") ", "") & _
                              IIf(EmploymentStatusIds.IndexOf("-1") = -1, " AND tblEmployees.EmploymentStatusId IN(" & FormatIdList(EmploymentStatusIds) & ") ", "") & _
                              IIf(WorkGroupIds.IndexOf("-1") = -1, " AND qryProductionGroupsAndEmployees.GroupId IN(" & FormatIdList(WorkGroupIds) & ") ", "") & _
                             " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Same query as the overload above, with WorkEndDate also returned. When InactiveEmployees is
    ''' True, it keeps only rows dated after the employee's recorded end date.
    ''' </summary>
    Public Function GetEmployeesDailyTimeAttendances(ByVal WorkDate As Date, ByVal DepartmentIds As String, ByVal EmploymentStatusIds As String, ByVal WorkGroupIds As String, _
                                                     ByVal InactiveEmployees As Boolean, _
                                                     ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sSQL As String = "SELECT tblEmployeesDailyTimeAttendances.*, " & _
                             " tblEmployees.DepartmentId, tblEmployees.EmploymentStatusId, tblEmployees.WorkEndDate, " & _
                             " qryProductionGroupsAndEmployees.GroupId, qryProductionGroupsAndEmployees.Salary " & _
                             " FROM tblEmployeesDailyTimeAttendances INNER JOIN tblEmployees ON " & _
                             " tblEmployeesDailyTimeAttendances.EmployeeId = tblEmployees.EmployeeId LEFT OUTER JOIN qryProductionGroupsAndEmployees ON " & _
                             " tblEmployeesDailyTimeAttendances.EmployeeId = qryProductionGroupsAndEmployees.EmployeeId " & _
                             " WHERE tblEmployeesDailyTimeAttendances.WorkDate = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
                              IIf(DepartmentIds.IndexOf("-1") = -1, " AND tblEmployees.DepartmentId IN(" & FormatIdList(DepartmentIds) & ") ", "") & _
                              IIf(EmploymentStatusIds.IndexOf("-1") = -1, " AND tblEmployees.EmploymentStatusId IN(" & FormatIdList(EmploymentStatusIds) & ") ", "") & _
                              IIf(WorkGroupIds.IndexOf("-1") = -1, " AND qryProductionGroupsAndEmployees.GroupId IN(" & FormatIdList(WorkGroupIds) & ") ", "") & _
                              IIf(InactiveEmployees, " AND tblEmployees.WorkEndDate IS NOT NULL AND " & _
                                                     " tblEmployeesDailyTimeAttendances.WorkDate> tblEmployees.WorkEndDate", "") & _
                             " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Inserts one interval for an employee on WorkDate, with the start and finish times joined to
    ''' that date as text. For example, 15 Mar 2024 with TimeIn "07:30" becomes '20240315 07:30'.
    ''' </summary>
    Public Sub InsertEmployeeDailyTimeAttendanceInterval(ByVal EmployeeId As String, ByVal TimeAttendanceType As Enums.TimeAttendanceType, _
                                                         ByVal WorkDate As Date, ByVal TimeIn As String, ByVal TimeOut As String, _
                                                         ByVal CreatedBy As String)

        Dim cnWFF As New SqlClient.SqlConnection(_ConnectionString)
        Dim cmdWFF As New SqlClient.SqlCommand
        Dim sSQL As String
        ' GetEmployee must return at least one row. Otherwise Rows(0) throws before any connection
        ' is opened. The first name is stored in the Name column.
        Dim sFullName As String = CStr(GetEmployee(EmployeeId).Rows(0).Item("FirstName"))
        Dim sLastName As String = CStr(GetEmployee(EmployeeId).Rows(0).Item("LastName"))

        cnWFF.Open()
        cmdWFF.Connection = cnWFF

        Try
            sSQL = "INSERT INTO tblEmployeesdailyTimeAttendances " & _
                   "(EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, " & _
                   " Comments, BreakSequenceNumber, CreatedBy) " & _
                   "VALUES ( " & _
                   CInt(EmployeeId).ToString & "," & _
                   DataManagerCommon.FormatSQLString(sFullName) & "," & _
                   DataManagerCommon.FormatSQLString(sLastName) & "," & _
                   DataManagerCommon.FormatSQLString(WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & "," & _
                   DataManagerCommon.FormatSQLString(WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " " & TimeIn) & "," & _
                   DataManagerCommon.FormatSQLString(WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " " & TimeOut) & "," & _
                   CInt(TimeAttendanceType).ToString & "," & _
                   "NULL,"
            ' Only break intervals get a sequence number, taken from GetNextID through the same
            ' command. Other types store NULL.
            If TimeAttendanceType = Enums.TimeAttendanceType.Break Then
                sSQL &= GetNextID("tblEmployeesdailyTimeAttendances", "BreakSequenceNumber", cmdWFF).ToString & ","
            Else
                sSQL &= "NULL,"
            End If
            sSQL &= DataManagerCommon.FormatSQLString(CreatedBy) & ")"

            cmdWFF.CommandText = sSQL
            cmdWFF.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cnWFF.Close()
            cmdWFF.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the edited Start, Finish, ModifiedBy and Type of every row back by
    ''' EmployeeDailyTimeAttendanceId inside one transaction. A failure on any row rolls back all
    ''' rows written before it. The table is read as it is; RowState is not checked, so unchanged
    ''' rows are written too.
    ''' </summary>
    Public Sub SaveDailyTimeAttendances(dtTimeAttendances As DataTable)

        Dim cnCafe As New SqlClient.SqlConnection(_ConnectionString)
        Dim cmCafe As New SqlClient.SqlCommand
        Dim dr As DataRow
        Dim trCafe As SqlClient.SqlTransaction

        cnCafe.Open()
        trCafe = cnCafe.BeginTransaction
        cmCafe.Connection = cnCafe
        cmCafe.Transaction = trCafe

        Try
            With dtTimeAttendances
                For Each dr In .Rows

                    ' Start and Finish are written as MM/dd/yyyy HH:mm text, so seconds are
                    ' dropped. DateModified comes from the server clock through GETDATE().
                    cmCafe.CommandText = " UPDATE tblEmployeesDailyTimeAttendances SET " & _
                                         " Start = " & DataManagerCommon.FormatSQLString(Format(dr.Item("Start"), "MM/dd/yyyy HH:mm")) & ", Finish = " & DataManagerCommon.FormatSQLString(Format(dr.Item("Finish"), "MM/dd/yyyy HH:mm")) & "," & _
                                         " ModifiedBy = " & DataManagerCommon.FormatSQLString(dr.Item("ModifiedBy")) & ", DateModified = GETDATE() " & _
                                         " WHERE EmployeeDailyTimeAttendanceId = " & dr.Item("EmployeeDailyTimeAttendanceId").ToString
                    cmCafe.ExecuteNonQuery()
                    ' The Type text is compared with the number 0 by Visual Basic's late-bound
                    ' conversion, so "0" takes this branch. Type 0 clears both break fields.
                    If dr.Item("Type").ToString = 0 Then
                        cmCafe.CommandText = " UPDATE tblEmployeesDailyTimeAttendances SET " & _
                                             " Type = " & dr.Item("Type").ToString & ", BreakSequenceNumber = NULL, TimeAttendanceBreakId  = NULL " & _
                                             " WHERE EmployeeDailyTimeAttendanceId = " & dr.Item("EmployeeDailyTimeAttendanceId").ToString
                        cmCafe.ExecuteNonQuery()
                    Else
                        ' Every non-zero Type gets a fresh BreakSequenceNumber on every save, even
                        ' when the row already had one. This runs on the transacted command, so
                        ' the new number is read inside the same transaction.
                        cmCafe.CommandText = " UPDATE tblEmployeesDailyTimeAttendances SET " & _
                                             " Type = " & dr.Item("Type").ToString & ", BreakSequenceNumber = " & GetNextID("tblEmployeesdailyTimeAttendances", "BreakSequenceNumber", cmCafe).ToString & _
                                             " WHERE EmployeeDailyTimeAttendanceId = " & dr.Item("EmployeeDailyTimeAttendanceId").ToString
                        cmCafe.ExecuteNonQuery()
                    End If

                Next

            End With

            trCafe.Commit()

        Catch ex As Exception
            ' Rolling back before rethrowing undoes every UPDATE already run for earlier rows.
            trCafe.Rollback()
            Throw ex
        Finally
            cnCafe.Close()
            trCafe.Dispose()
            cmCafe.Dispose()
            cnCafe.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every row of the table by its id in one transaction, so either all of them go or
    ''' none do.
    ''' </summary>
    Public Sub DeleteEmployeesDailyTimeAttendance(dtTimeAttendances As DataTable)

        Dim cnCafe As New SqlClient.SqlConnection(_ConnectionString)
        Dim cmCafe As New SqlClient.SqlCommand
        Dim dr As DataRow
        Dim trCafe As SqlClient.SqlTransaction

        cnCafe.Open()
        trCafe = cnCafe.BeginTransaction
        cmCafe.Connection = cnCafe
        cmCafe.Transaction = trCafe

        Try
            With dtTimeAttendances
                For Each dr In .Rows
                    cmCafe.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances" & _
                                         " WHERE EmployeeDailyTimeAttendanceId = " & dr.Item("EmployeeDailyTimeAttendanceId").ToString
                    cmCafe.ExecuteNonQuery()
                Next

            End With

            trCafe.Commit()

        Catch ex As Exception
            trCafe.Rollback()
            Throw ex
        Finally
            cnCafe.Close()
            trCafe.Dispose()
            cmCafe.Dispose()
            cnCafe.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns employees with no WorkEndDate, with a TimeAttendances count of their attendance rows
    ''' for WorkDate. This date has no time part, unlike the 'yyyyMMdd 00:00' form used above.
    ''' </summary>
    Public Function GetActiveEmployeesAndDailyTimeAttendances(ByVal WorkDate As System.DateTime, ByVal DepartmentIds As String, ByVal EmploymentStatusIds As String, _
                                                              ByVal Punched As String, _
                                                              ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String
        ' The date uses the fixed yyyyMMdd format used elsewhere in this class.
        Dim sTimeAttendances As String = "(SELECT COUNT(*) FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId = qryEmployees.EmployeeId AND " & _
                                         " WorkDate = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "')"

        sSQL = " SELECT qryEmployees.*, " & _
               " TimeAttendances = ISNULL((SELECT COUNT(*) FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId = qryEmployees.EmployeeId AND " & _
               " WorkDate = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'),0) FROM qryEmployees " & _
               " WHERE WorkEndDate Is NULL " & _
               IIf(DepartmentIds.IndexOf("-1") = -1, " AND DepartmentId IN(" & FormatIdList(DepartmentIds) & ") ", "") & _
               IIf(EmploymentStatusIds.IndexOf("-1") = -1, " AND EmploymentStatusId IN(" & FormatIdList(EmploymentStatusIds) & ") ", "") & _
               IIf(Punched = "-1", "", IIf(Punched = "0", " AND " & sTimeAttendances & ">0 ", " AND " & sTimeAttendances & "=0 ")) & _
               " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Returns the day's unprocessed hand-punch events whose RawData2 starts with either of the two
    ''' listed prefixes, ordered by operand, time and RawData2. WorkDate arrives as text and has
    ''' quotes doubled so it can sit inside the literal. It should be in a date form the server
    ''' reads, such as yyyyMMdd.
    ''' </summary>
    Public Function GetTimeAttendanceHandPunchEvents(ByVal WorkDate As String) As DataTable
        Dim sSQL As String
        Dim dt As New DataTable
        Dim sWorkDate As String = Replace(WorkDate, "'", "''")

        sSQL = " SELECT tblTimeAttendanceHandPunchEvents.EventDate, tblTimeAttendanceHandPunchEvents.OperandId, dbo.tblEmployees.FirstName, " & _
               " tblEmployees.LastName, tblTimeAttendanceHandPunchEvents.RawData2, tblTimeAttendanceHandPunchEvents.Processed " & _
               " FROM tblEmployees RIGHT OUTER JOIN " & _
               " tblTimeAttendanceHandPunchEvents ON tblEmployees.EmployeeCode = tblTimeAttendanceHandPunchEvents.OperandId " & _
               " WHERE tblTimeAttendanceHandPunchEvents.EventDate BETWEEN '" & sWorkDate & " 00:00' AND '" & sWorkDate & " 23:59' AND tblTimeAttendanceHandPunchEvents.Processed = 0 " & _
               " AND (tblTimeAttendanceHandPunchEvents.RawData2 LIKE '030%' OR tblTimeAttendanceHandPunchEvents.RawData2 LIKE '010%') " & _
               " ORDER BY tblTimeAttendanceHandPunchEvents.OperandId, tblTimeAttendanceHandPunchEvents.EventDate, tblTimeAttendanceHandPunchEvents.RawData2 ASC "

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Reports whether any event exists for WorkDate that GetTimeAttendanceHandPunchEvents would
    ''' return. It uses the same date window, prefixes and Processed = 0 test, but counts on the
    ''' server instead of loading rows.
    ''' </summary>
    Public Function HasUnprocessedTimeAttendancesHandPunchEvents(ByVal WorkDate As System.DateTime) As Boolean
        Dim cnCafe As New SqlClient.SqlConnection(_ConnectionString)
        Dim cmCafe As New SqlClient.SqlCommand
        Dim bHasUnprocessed As Boolean = False

        cnCafe.Open()
        cmCafe.Connection = cnCafe

        cmCafe.CommandText = "SELECT COUNT(*) FROM tblTimeAttendanceHandPunchEvents WHERE " & _
                             " EventDate >='" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND EventDate <='" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' " & _
                             " AND (tblTimeAttendanceHandPunchEvents.RawData2 LIKE '030%' OR tblTimeAttendanceHandPunchEvents.RawData2 LIKE '010%') " & _
                             " AND Processed = 0 "
        Try
            ' The scalar count is converted by DataManagerCommon.TryParse to an integer before it
            ' is compared with zero.
            If DataManagerCommon.TryParse(cmCafe.ExecuteScalar, TypeCode.Int32, False) > 0 Then
                bHasUnprocessed = True
            Else
                bHasUnprocessed = False
            End If

        Catch ex As Exception
            Throw ex
        Finally
            cnCafe.Close()
            cmCafe.Dispose()
            cnCafe.Dispose()
        End Try

        Return bHasUnprocessed

    End Function

    ''' <summary>
    ''' Returns finished work orders assigned between the start of DateFrom and 23:59 of DateTo,
    ''' joined to their order lines, with per-order totals. WorkGroupIds is always applied, with no
    ''' "-1" check, while TaskIds and ProductTypes are skipped only when they equal "-1" exactly.
    ''' </summary>
    Public Function GetWorkGroupWork(ByVal WorkGroupIds As String, ByVal TaskIds As String, ByVal ProductTypes As String, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable

        Dim sSQL As String

        sSQL = "SELECT tblWorkOrders.WorkOrderId, tblWorkOrders.DateAssigned, tblWorkOrders.DateFinished, tblWorkOrders.LineId, tblWorkOrders.TaskId, "
        ' Minutes are cast to FLOAT before dividing, so 90 minutes gives 1.5 hours instead of 1.
        sSQL &= "tblWorkOrders.PaymentTypeId, tblWorkOrders.Payment, tblWorkOrders.Boxes, CAST(DATEDIFF(Minute, tblWorkOrders.DateAssigned, tblWorkOrders.DateFinished) AS FLOAT)"
        sSQL &= " / 60 AS HoursWorked, tblOrderLines.PackUnit, tblOrderLines.Pack, tblOrderLines.StemsPerBunch AS Stems, tblOrderLines.Bunches, tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name,"
        sSQL &= "tblWorkOrders.Employee AS WorkGroup, tblWorkOrders.WorkGroupId, "
        sSQL &= " tblOrderLines.Roses, tblOrderLines.Price, tblOrderLines.BoxCode, "
        ' Totals multiply out through the line. For example, 4 boxes × 10 bunches gives 40
        ' TotalBunches, and 40 × 25 stems per bunch gives 1000 TotalStems.
        sSQL &= "tblWorkOrders.Boxes * tblOrderLines.Bunches AS TotalBunches, "
        sSQL &= "tblWorkOrders.Boxes * tblOrderLines.Bunches * tblOrderLines.StemsPerBunch AS TotalStems, "
        sSQL &= "tblWorkOrders.Boxes * tblOrderLines.Bunches * tblOrderLines.Roses AS TotalRoseStems, "
        sSQL &= "tblWorkOrders.Boxes * tblOrderLines.Bunches * tblOrderLines.Price AS Sales "
        sSQL &= "FROM tblWorkOrders INNER JOIN "
        sSQL &= "tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId "
        sSQL &= "WHERE (tblWorkOrders.DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00') AND (tblWorkOrders.DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
        sSQL &= "AND (tblWorkOrders.DateFinished IS NOT NULL) AND tblWorkOrders.WorkGroupId In ( " & FormatIdList(WorkGroupIds) & ")"

        If TaskIds <> "-1" Then
            sSQL &= " AND (tblWorkOrders.TaskId IN ( " & FormatIdList(TaskIds.ToString()) & ")) "
        End If
        If ProductTypes <> "-1" Then
            sSQL &= " AND (tblOrderLines.ProductId IN ( " & FormatIdList(ProductTypes.ToString()) & ")) "
        End If

        ' The ascending DateAssigned order matters to the overload below, which takes its start
        ' date from the first row and its finish date from the last row.
        sSQL &= " ORDER BY tblWorkOrders.DateAssigned ASC "

        ' 3600 is passed as GetDataTable's second argument, the same value the overload below uses
        ' for each of its per-order queries.
        Return Me.GetDataTable(sSQL, 3600)

    End Function

    ''' <summary>
    ''' Totals the given work-order rows into the ByRef outputs and returns the same array
    ''' unchanged. Boxes, bunches, stems, hours and sales are summed from the rows. Payment and the
    ''' employee count come from one tblProductionWork query per order. All outputs are reset first,
    ''' so an empty array yields zeros and Nothing dates.
    ''' </summary>
    Public Function GetWorkGroupWork(ByVal drs() As DataRow, ByRef StartDate As Date, ByRef FinishDate As Date, ByRef Boxes As Integer, ByRef Bunches As Integer, ByRef Stems As Integer, ByRef HoursWorked As Single, ByRef Payment As Single, ByRef Sales As Single, ByRef Employees As Integer) As DataRow()

        Dim dr As DataRow
        Dim sSQL As String = ""
        Dim dtEmployeesWork As DataTable
        Dim dreW As DataRow
        ' Distinct employee ids across all orders, so someone who worked on several orders counts
        ' once in Employees.
        Dim alEmployeesId As New ArrayList

        StartDate = Nothing
        FinishDate = Nothing
        Boxes = 0
        Bunches = 0
        Stems = 0
        HoursWorked = 0
        Payment = 0
        Employees = 0
        Sales = 0

        For Each dr In drs
            Boxes += CInt(dr.Item("Boxes"))
            Bunches += CInt(dr.Item("TotalBunches"))
            Stems += CInt(dr.Item("TotalStems"))
            HoursWorked += CSng(dr.Item("HoursWorked"))
            Sales += CSng(dr.Item("Sales"))

            sSQL = " SELECT EmployeeId, Payment, DateAssigned, DateFinished, "
            sSQL &= "CAST(DATEDIFF([Minute], tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) / 60 AS HoursWorked "
            sSQL &= " FROM tblProductionWork WHERE WorkOrderId = " & CStr(dr.Item("WorkOrderId"))

            dtEmployeesWork = Me.GetDataTable(sSQL, 3600)

            ' Each tblProductionWork row is one employee's share of the order, with that
            ' employee's own assigned and finished times.
            For Each dreW In dtEmployeesWork.Rows

                If alEmployeesId.IndexOf(CInt(dreW.Item("EmployeeId"))) = -1 Then
                    alEmployeesId.Add(CInt(dreW.Item("EmployeeId")))
                End If

                ' These comparisons and the arithmetic below are late-bound on Object values. A
                ' payment type other than Hourly or PieceWork adds nothing.
                If dr.Item("PaymentTypeId") = DataManagerProduction.PaymentTypes.Hourly Then
                    ' Hourly pay is the employee's hours times their own rate. For example, 2.5 h
                    ' at 4 gives 10.
                    Payment += dreW.Item("HoursWorked") * dreW.Item("Payment")
                ElseIf dr.Item("PaymentTypeId") = DataManagerProduction.PaymentTypes.PieceWork Then
                    ' Piece-work pay is the order's rate × boxes × pack, split by the employee's
                    ' share of the order's hours. For example, 0.5 × 20 × 10 = 100, and an
                    ' employee with 1.5 of the order's 3 hours gets 50. When the order hours are
                    ' 0, it divides by 1 instead.
                    Payment += ((dr.Item("Payment") * dr.Item("Boxes")) * dr.Item("Pack")) * (dreW.Item("HoursWorked") / IIf(dr.Item("HoursWorked") = 0, 1, dr.Item("HoursWorked")))
                End If

            Next

        Next

        ' The dates depend on the array's order: the start is the first row's DateAssigned and the
        ' finish is the last row's DateFinished, not the earliest and latest found.
        If drs.Length > 0 Then
            StartDate = drs(0).Item("DateAssigned")
            FinishDate = drs(drs.Length - 1).Item("DateFinished")
        Else
            StartDate = Nothing
            FinishDate = Nothing
        End If

        Employees = alEmployeesId.Count
        ' Hours are rounded only after all rows are summed, so the rounding error does not grow
        ' per row.
        HoursWorked = Math.Round(HoursWorked, 2)

        Return drs

    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated list from whole numbers only. For example, " 3, 7 ,-1" becomes
    ''' "3,7,-1". An empty or Nothing input, an empty item such as in "3,,7", or any non-numeric
    ''' item makes Long.Parse throw.
    ''' </summary>
    Private Shared Function FormatIdList(ByVal Ids As String) As String
        Dim lstIds As New List(Of String)
        For Each sId As String In If(Ids, "").Split(","c)
            lstIds.Add(Long.Parse(sId.Trim()).ToString())
        Next
        Return String.Join(",", lstIds)
    End Function

    ''' <summary>
    ''' Accepts a sort column list made of letters, digits, underscore, dot, square brackets, comma
    ''' and space, and a direction of ASC, DESC or blank in any case. Anything else throws
    ''' ArgumentException. The text that passes is returned untrimmed, so "Name" with " desc " gives
    ''' "Name  desc ".
    ''' </summary>
    Private Shared Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim sSortBy As String = If(SortBy, "")
        Dim sSortMode As String = If(SortMode, "")
        For Each c As Char In sSortBy
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c OrElse c = "["c OrElse c = "]"c OrElse c = ","c OrElse c = " "c) Then
                Throw New ArgumentException("Invalid sort expression.", "SortBy")
            End If
        Next
        Dim sMode As String = sSortMode.Trim().ToUpperInvariant()
        If sMode <> "" AndAlso sMode <> "ASC" AndAlso sMode <> "DESC" Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        Return sSortBy & " " & sSortMode
    End Function

#Region " Employees' Roles Section "

    ''' <summary>
    ''' No return type is declared, so the result is typed Object, though it always holds the
    ''' DataTable of all role types sorted by Name.
    ''' </summary>
    Public Function GetEmployeesRoles()

        Dim sSQL As String
        Dim dt As DataTable

        sSQL = "SELECT * FROM tblEmployeeRoleTypes"

        sSQL &= " ORDER BY Name ASC"

        dt = Me.GetDataTable(sSQL)

        Return dt


    End Function


    ''' <summary>
    ''' Sets a role type's Resources only when no employee role of that type has a Code above the
    ''' new value. For example, with codes 1 to 5 in use, asking for 3 finds codes 4 and 5 and
    ''' returns False without updating.
    ''' </summary>
    Public Function UpdateEmployeesRolesTypeByResources(EmployeeRoleTypeId As Integer,
                                                            Resources As Integer) As Boolean

        Dim sSQL As String
        Dim cnWFF As New SqlClient.SqlConnection(_ConnectionString)
        Dim cmWFF As SqlClient.SqlCommand
        Dim isUpdate As Boolean

        Dim dt As DataTable

        Dim sSQLSearch As String = "SELECT tblEmployeesRoles.Code FROM tblEmployees INNER JOIN tblEmployeesRoles ON tblEmployees.EmployeeId = tblEmployeesRoles.EmployeeId"
        sSQLSearch &= " WHERE EmployeeRoleTypeId=" & EmployeeRoleTypeId.ToString

        ' These fragments start with no leading space, so the number ends up directly against the
        ' next keyword, as in "=2AND".
        sSQLSearch &= "AND tblEmployeesRoles.Code >" & Resources.ToString
        sSQLSearch &= "ORDER BY tblEmployeesRoles.Code"

        dt = Me.GetDataTable(sSQLSearch)

        If dt.Rows.Count > 0 Then
            isUpdate = False
        Else

            sSQL = "UPDATE tblEmployeeRoleTypes SET Resources = " & Resources.ToString()
            sSQL &= " WHERE EmployeeRoleTypeId=" & EmployeeRoleTypeId.ToString

            Try
                cnWFF.Open()
                cmWFF = New SqlClient.SqlCommand(sSQL, cnWFF)
                cmWFF.ExecuteNonQuery()
                isUpdate = True
            Catch ex As Exception
                isUpdate = False
            Finally
                cnWFF.Close()
                If cmWFF IsNot Nothing Then cmWFF.Dispose()
                cnWFF.Dispose()
            End Try

        End If

        Return isUpdate

    End Function


    ''' <summary>
    ''' RoleTypeId is a Double and is formatted through DataManagerCommon.FormatSQLString, not
    ''' written as a plain integer like the other ids here.
    ''' </summary>
    Public Function GetEmployeesRolesByRoleTypeIdDataTable(ByVal RoleTypeId As Double) As DataTable
        Dim sSQL As String

        sSQL = "SELECT * FROM tblEmployeeRoleTypes WHERE " _
            & " EmployeeRoleTypeId=" & DataManagerCommon.FormatSQLString(RoleTypeId)

        sSQL &= " ORDER BY Name ASC"

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Getting all employees active or inactive roles
    ''' </summary>
    Public Function GetEmployeesRolesDataTable() As DataTable

        Dim sSQL As String

        ' Role type 1 is fixed in the query. Each row joins employee and role columns through
        ' SELECT *.
        sSQL = " SELECT *  FROM tblEmployees INNER JOIN tblEmployeesRoles ON tblEmployees.EmployeeId = tblEmployeesRoles.EmployeeId WHERE EmployeeRoleTypeId = 1"

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Getting all employees active or inactive roles using property EmployeesACtive
    ''' </summary>
    Public Function GetEmployeesRolesDataTable(ByVal EmployeesActive As Boolean) As DataTable

        Dim sSQL As String

        ' The same fixed role type 1, split by the role's own IsActive flag rather than by the
        ' employee's WorkEndDate.
        sSQL = " SELECT *  FROM tblEmployees INNER JOIN tblEmployeesRoles ON tblEmployees.EmployeeId = tblEmployeesRoles.EmployeeId WHERE EmployeeRoleTypeId = 1"
        If EmployeesActive Then
            sSQL &= " AND tblEmployeesRoles.IsActive = 1"
        Else
            sSQL &= " AND tblEmployeesRoles.IsActive = 0"
        End If

        Return Me.GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Searches roles of employees with no WorkEndDate, optionally limited to one role type and to
    ''' names containing SearchText. A Nothing role type applies no role filter.
    ''' </summary>
    Public Function GetEmployeesRole(EmployeeRoleTypeId As Integer?,
                                        SearchText As String,
                                        SortBy As String, SortMode As String) As DataTable
        Dim sSQL As String = ""
        Dim sSearch As String = ""
        Dim dt As DataTable

        sSQL = " SELECT * FROM qryEmployeesAndRoles WHERE WorkEndDate IS NULL "

        If EmployeeRoleTypeId.HasValue Then
            sSQL &= " AND EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString
        End If

        ' In Visual Basic, Nothing compared with "" is equal, so Nothing skips the search just
        ' like an empty string. Quotes are doubled, but % and _ in the text still act as LIKE
        ' wildcards.
        If SearchText <> "" Then

            sSearch &= "AND"
            sSearch &= "("
            sSearch &= " FullName LIKE '%" & SearchText.Replace("'", "''") & "%' "
            sSearch &= ")"

        End If

        ' The search fragment begins with "AND" and no space, which follows the space that ends
        ' the WHERE text above.
        sSQL &= sSearch & " ORDER BY " & FormatOrderBy(SortBy, SortMode)


        dt = Me.GetDataTable(sSQL)

        Return dt

    End Function

#End Region

End Class

#End Region
