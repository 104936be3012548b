Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports System.Web
Imports System.Text.RegularExpressions
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools.SQLHelpers
Imports JalriNo.Enums

''' <summary>
''' This class contains all table based queries
''' </summary>
''' <remarks></remarks>
Public Class DataManagerHumanResourcesReports
    Inherits DataManagerCommon

#Region "Constructors"
    ''' <summary>
    ''' Hands the connection string to DataManagerCommon with an empty second argument. Every query
    ''' below runs through members inherited from it, such as GetDataTable and _SqlConnectionString.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub
#End Region

    ''' <summary>
    ''' Accepts only a comma-separated list whose items are signed integers or single-quoted word
    ''' tokens, with spaces allowed around the commas. For example, "3, -1, 12" or "'M','F'" pass,
    ''' while "1;DROP" or "'O''Neil'" fail. The input is returned unchanged, so callers can splice
    ''' it straight into an IN (...) clause. A Nothing value makes Regex.IsMatch throw
    ''' ArgumentNullException.
    ''' </summary>
    Private Shared Function SafeValueList(ByVal Value As String) As String
        If Not Regex.IsMatch(Value, "^\s*('\w*'|-?\d+)(\s*,\s*('\w*'|-?\d+))*\s*$") Then Throw New ArgumentException("Invalid value list.")
        Return Value
    End Function

    ''' <summary>
    ''' Accepts one or more names built from word characters, dots and square brackets, separated by
    ''' commas. Each name may be followed by ASC or DESC in any case, so "Department,
    ''' qryAbsences.StartDate DESC" passes. Whitespace inside brackets is not allowed, so "[First
    ''' Name]" fails. An empty string also fails, so every unconditional ORDER BY below needs a
    ''' non-empty SortBy.
    ''' </summary>
    Private Shared Function SafeColumnList(ByVal Value As String) As String
        If Not Regex.IsMatch(Value, "^\s*[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Invalid column list.")
        Return Value
    End Function

    ''' <summary>
    ''' Nothing passes through unchanged and then concatenates as an empty string, which leaves
    ''' SQL's default ascending order. Any other value must be blank, ASC or DESC, in any case.
    ''' </summary>
    Private Shared Function SafeSortMode(ByVal Value As String) As String
        If Value IsNot Nothing AndAlso Not Regex.IsMatch(Value, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Invalid sort mode.")
        Return Value
    End Function

    Private Shared Function SafeExpressionList(ByVal Value As String) As String
        If Regex.IsMatch(Regex.Replace(Value, "'[^']*'|""[^""]*""|\[[^\]]*\]", ""), "['"";]|--|/\*|\b(SELECT|FROM|INTO|INSERT|UPDATE|DELETE|MERGE|EXEC|EXECUTE|DROP|ALTER|CREATE|TRUNCATE|DECLARE|SET|WAITFOR|UNION|GRANT|REVOKE|DENY|SHUTDOWN|KILL|BACKUP|RESTORE|DBCC|BEGIN|COMMIT|ROLLBACK|USE|ENABLE|DISABLE|UPDATETEXT|WRITETEXT|BULK)\b", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Invalid column list.")
        Return Value
    End Function

#Region "Absences"
    ''' <summary>
    ''' Return the absence types registered in a company from the tblAbsenceTypes table
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAbsencesTypes(ByVal CompanyId As Integer) As DataTable
        ' CompanyId is an Integer, so its text can only be digits and a minus sign and is
        ' concatenated without a validator. Every column of tblAbsenceTypes is returned.
        Dim SQLString As String = String.Empty
        'Generate query
        SQLString = " SELECT * FROM tblAbsenceTypes WHERE CompanyId = " & CompanyId.ToString
        'Return data
        Return Me.GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' Return the absences registered in a company from the qryAbsences view
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="Columns"></param>
    ''' <param name="Departments"></param>
    ''' <param name="Absences"></param>
    ''' <param name="EmploymentStatus"></param>
    ''' <param name="EmployeeStatus"></param>
    ''' <param name="AbsenceStatus"></param>
    ''' <param name="DateFrom"></param>
    ''' <param name="DateTo"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAbsences(ByVal CompanyId As Integer, ByVal Columns As String, ByVal Departments As String, ByVal Absences As String, ByVal EmploymentStatus As String, ByVal EmployeeStatus As DataManagerHumanResources.EmployeeStatus, ByVal AbsenceStatus As DataManagerHumanResources.AbsenceStatus, ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Builds a grouped summary: each distinct combination of the requested columns becomes one
        ' row, carrying its absence count and summed Time.
        Dim SQLString As String
        ' Columns is validated once here, and GroupedColumns holds the same string, so the GROUP
        ' BY list exactly matches the non-aggregated SELECT list, as SQL Server requires. For
        ' example, Columns "Department, AbsenceType" yields "SELECT Department, AbsenceType,
        ' COUNT(*) ... GROUP BY Department, AbsenceType".
        Dim SelectedColumns As String = SafeColumnList(Columns)
        Dim GroupedColumns As String = Columns
        'Generate query
        SQLString = "SELECT " & SelectedColumns
        'Add aggregates columns
        SQLString &= ", COUNT(*) AS TotalAbsences, SUM(Time) AS TotalTime"
        'Add view
        SQLString &= " FROM qryAbsences WHERE CompanyId = " & CompanyId.ToString
        'Add filters
        If Departments <> "-1" Then SQLString &= " AND DepartmentId IN (" & SafeValueList(Departments) & ")"
        ' In each id list, "-1" means no filter. Any other value must pass SafeValueList, or an
        ' ArgumentException stops the method before any query runs.
        If Absences <> "-1" Then SQLString &= " AND AbsenceTypeId IN (" & SafeValueList(Absences) & ")"
        If EmploymentStatus <> "-1" Then SQLString &= " AND EmploymentStatusId IN (" & SafeValueList(EmploymentStatus) & ")"
        'Add employee status
        Select Case EmployeeStatus
            ' Active keeps employees with no WorkEndDate and Inactive keeps those with one. Any
            ' other EmployeeStatus value adds no condition, so both groups are returned.
            Case DataManagerHumanResources.EmployeeStatus.Active
                SQLString &= " AND WorkEndDate IS NULL"
            Case DataManagerHumanResources.EmployeeStatus.Inactive
                SQLString &= " AND NOT WorkEndDate IS NULL"
        End Select
        'Add status date filters
        Select Case AbsenceStatus
            ' Opened absences, those with no FinishDate, ignore DateFrom and DateTo entirely.
            ' Closed and All apply the dates to StartDate with both bounds inclusive, and an empty
            ' string skips that bound. Single quotes are doubled so each date stays one SQL
            ' literal, whose format SQL Server interprets. An unmatched AbsenceStatus adds no
            ' condition.
            Case DataManagerHumanResources.AbsenceStatus.Opened
                SQLString &= " AND FinishDate IS NULL"
            Case DataManagerHumanResources.AbsenceStatus.Closed
                SQLString &= " AND NOT FinishDate IS NULL"
                'Add date filters
                If DateFrom <> "" Then SQLString &= " AND StartDate >= '" & Replace(DateFrom, "'", "''") & "'"
                If DateTo <> "" Then SQLString &= " AND StartDate <= '" & Replace(DateTo, "'", "''") & "'"
            Case DataManagerHumanResources.AbsenceStatus.All
                'Add date filters
                If DateFrom <> "" Then SQLString &= " AND StartDate >= '" & Replace(DateFrom, "'", "''") & "'"
                If DateTo <> "" Then SQLString &= " AND StartDate <= '" & Replace(DateTo, "'", "''") & "'"
        End Select
        'Add aggregate clauses
        SQLString &= " GROUP BY " & GroupedColumns
        'Add order
        SQLString &= " ORDER BY " & SafeColumnList(SortBy) & " " & SafeSortMode(SortMode)
        'Return data
        Return Me.GetDataTable(SQLString)
    End Function

#End Region


#Region "Payroll"

    ''' <summary>
    ''' DISTINCT collapses the many employee rows per payroll week into one row per DateFrom value,
    ''' listed newest first.
    ''' </summary>
    Public Function GetPayrollDates(ByVal CompanyId As Integer) As DataTable
        Dim SQLString As String
        'Generate query
        SQLString = "SELECT DISTINCT DateFrom FROM qryPayrollsHourly "
        SQLString &= " WHERE CompanyId = " & CompanyId.ToString
        SQLString &= " ORDER BY DateFrom DESC"
        'Return data
        Return Me.GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' Returns one row per employee with any payroll row whose DateFrom lies between WeekFrom and
    ''' WeekTo inclusive. Grouping over all six selected columns removes the repeats that several
    ''' weeks would produce. A null JobTitle is shown as '-'.
    ''' </summary>
    Public Function GetEmployeesInPayroll(ByVal CompanyId As Integer, ByVal Departments As String, ByVal EmploymentStatus As String, ByVal Sex As String, ByVal WeekFrom As String, ByVal WeekTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQLString As String
        'Generate query
        SQLString = "SELECT Department, ISNULL(JobTitle, '-') AS JobTitle, EmployeeId, FirstName, LastName, Sex FROM qryPayrollsHourly "
        SQLString &= " WHERE CompanyId = " & CompanyId.ToString
        SQLString &= " AND DateFrom BETWEEN '" & Replace(WeekFrom, "'", "''") & "' AND '" & Replace(WeekTo, "'", "''") & "'"
        'Add filters
        If Departments <> "-1" Then SQLString &= " AND DepartmentId IN (" & SafeValueList(Departments) & ")"
        If EmploymentStatus <> "-1" Then SQLString &= " AND EmploymentStatusId IN (" & SafeValueList(EmploymentStatus) & ")"
        ' Sex is compared with =, so a single quoted value such as "'F'" is expected, and "-1"
        ' skips the filter.
        If Sex <> "-1" Then SQLString &= " AND Sex = " & SafeValueList(Sex)
        SQLString &= " GROUP BY Department, JobTitle, EmployeeId, FirstName, LastName, Sex"
        ' The ORDER BY is always added, so an empty SortBy fails SafeColumnList and throws
        ' ArgumentException.
        SQLString &= " ORDER BY " & SafeColumnList(SortBy) & " " & SafeSortMode(SortMode)
        'Return data
        Return Me.GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' Totals the employee's weekly payroll rows between WeekFrom and WeekTo into the ByRef
    ''' outputs. Salary is the exception: it becomes the per-row average rather than a sum.
    ''' </summary>
    Public Sub GetEmployeePayroll(ByVal EmployeeId As Integer, ByVal WeekFrom As String, ByVal WeekTo As String, ByRef HoursWorked As Single, ByRef VacationHours As Single, ByRef RegularTime As Single, ByRef Overtime As Single, ByRef BonusTime As Single, ByRef Payment As Single, ByRef Salary As Single)
        Dim SQLString As String
        Dim ds As DataTable
        Dim dr As DataRow
        'Generate query
        SQLString = "SELECT * FROM qryPayrollsHourly"
        SQLString &= " WHERE EmployeeId = " & EmployeeId.ToString
        SQLString &= " AND DateFrom BETWEEN '" & Replace(WeekFrom, "'", "''") & "' AND '" & Replace(WeekTo, "'", "''") & "'"
        SQLString &= " ORDER BY DateFrom"
        'Return data
        ds = Me.GetDataTable(SQLString)
        'Calculated vars
        HoursWorked = 0
        VacationHours = 0
        RegularTime = 0
        Overtime = 0
        BonusTime = 0
        Payment = 0
        Salary = 0
        'Accumulate data
        Dim RowCount As Integer = 0
        ' Each column value is added to its Single output through late-bound Object addition.
        ' Bonus feeds BonusTime and ToPay feeds Payment.
        For Each dr In ds.Rows
            HoursWorked += dr("HoursWorked")
            VacationHours += dr("VacationHours")
            BonusTime += dr("Bonus")
            Salary += dr("Salary")
            RegularTime += dr("RegularTime")
            Overtime += dr("Overtime")
            Payment += dr("ToPay")
            RowCount += 1
        Next
        'Calculated values
        If RowCount > 0 Then
            ' For example, three weekly rows with Salary 400, 400 and 460 sum to 1260, and 1260 /
            ' 3 gives 420. The RowCount guard avoids dividing by zero when no rows matched.
            Salary = Salary / RowCount
        End If
    End Sub

    ''' <summary>
    ''' Produces one row per week from WeekFrom to WeekTo, stepping seven days, so weeks without
    ''' payroll still appear. For example, a WeekTo 14 days after WeekFrom gives rows for days 0, 7
    ''' and 14, while 10 days after gives only days 0 and 7.
    ''' </summary>
    Public Function GetEmployeeOverTime(ByVal EmployeeId As Integer, ByVal WeekFrom As String, ByVal WeekTo As String) As DataTable
        Dim SQLString As String
        Dim conn As New SqlConnection(_SqlConnectionString)
        Dim adapter As SqlDataAdapter = Nothing
        Dim ds, dtTemp As DataTable
        Dim dr As DataRow, drTemp As DataRow
        ' These implicit String-to-Date conversions use the current culture and throw
        ' InvalidCastException on text that is not a date.
        Dim DateFrom As Date = WeekFrom
        Dim DateTo As Date = WeekTo
        'Generate table model
        ds = New DataTable
        ds.Columns.Add("HoursWorked", System.Type.GetType("System.Decimal"))
        ds.Columns.Add("RegularTime", System.Type.GetType("System.Decimal"))
        ds.Columns.Add("OverTime", System.Type.GetType("System.Decimal"))
        ds.Columns.Add("VacationHours", System.Type.GetType("System.Decimal"))
        ds.Columns.Add("DateFrom", System.Type.GetType("System.DateTime"))
        Try
            'Open conection
            conn.Open()
            'Accumulate data
            Dim CurrentDate As Date = DateFrom
            Do While CurrentDate <= DateTo
                'Generate query
                SQLString = "SELECT HoursWorked, RegularTime, OverTime, VacationHours FROM qryPayrollsHourly"
                SQLString &= " WHERE EmployeeId = " & EmployeeId.ToString
                ' The yyyyMMdd invariant format is read the same way by SQL Server under any
                ' language setting. The match is exact, so only rows whose DateFrom equals this
                ' date are found. WeekFrom must therefore fall on the same weekday as the stored
                ' week starts.
                SQLString &= " AND DateFrom = '" & CurrentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
                'Execute query
                adapter = New SqlDataAdapter(SQLString, conn)
                dtTemp = New System.Data.DataTable
                adapter.Fill(dtTemp)
                ' Only the first returned row is used if the view holds several for the same week.
                If dtTemp.Rows.Count > 0 Then
                    dr = dtTemp.Rows(0)
                    drTemp = ds.NewRow
                    drTemp("DateFrom") = CurrentDate
                    drTemp("HoursWorked") = dr("HoursWorked")
                    drTemp("RegularTime") = dr("RegularTime")
                    drTemp("OverTime") = dr("OverTime")
                    drTemp("VacationHours") = dr("VacationHours")
                    ds.Rows.Add(drTemp)
                Else
                    ' A week with no data still gets a row carrying only DateFrom. Its four
                    ' numeric columns stay DBNull, so callers see a gap instead of a shorter
                    ' series.
                    drTemp = ds.NewRow
                    drTemp("DateFrom") = CurrentDate
                    ds.Rows.Add(drTemp)
                End If
                CurrentDate = CurrentDate.AddDays(7)
            Loop

        Catch ex As Exception
            Throw ex
        Finally
            ' The Finally block runs on success and on failure, so the connection is closed and
            ' released either way.
            conn.Close()
            If adapter IsNot Nothing Then adapter.Dispose()
            conn.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Return the data of the Payrolls report, filtered by dynamic columns
    ''' </summary>
    ''' <param name="Departments"></param>
    ''' <param name="EmploymentStatus"></param>
    ''' <param name="Sex"></param>
    ''' <param name="DateFrom"></param>
    ''' <param name="DateTo"></param>
    ''' <param name="QueryColumns"></param>
    ''' <param name="GroupByColumns"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    Public Function GetPayrollsReport(ByVal Departments As String, ByVal EmploymentStatus As String, ByVal Sex As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal QueryColumns As String, ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' The date filter appends 00:00 to DateFrom and 23:59 to DateTo, so both should be bare
        ' dates; the last day is then included up to 23:59. QueryColumns may contain aggregates
        ' and aliases and is checked by SafeExpressionList. GroupByColumns and SortBy are plain
        ' column lists, and an empty string omits their clause.
        Dim SQLString As String
        'Generate query
        SQLString = "SELECT " + SafeExpressionList(QueryColumns)
        'Add view
        SQLString += " FROM qryPayrollsHourly "
        'Add required filter
        SQLString += " WHERE DateFrom BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59' "
        'Add optionals filters
        If Departments <> "-1" Then
            SQLString &= " AND DepartmentId IN (" & SafeValueList(Departments) & ")"
        End If
        If EmploymentStatus <> "-1" Then
            SQLString &= " AND EmploymentStatusId IN (" & SafeValueList(EmploymentStatus) & ") "
        End If
        If Sex <> "-1" Then
            ' Unlike GetEmployeesInPayroll, Sex here is matched with IN, so a list such as
            ' "'M','F'" works.
            SQLString &= " AND Sex IN(" & SafeValueList(Sex) & ")"
        End If
        'Add groups
        If GroupByColumns <> "" Then
            ' SafeColumnList also lets ASC or DESC follow a name. The SELECT list has to fit this
            ' grouping, or SQL Server rejects the query.
            SQLString &= " GROUP BY " & SafeColumnList(GroupByColumns)
        End If
        'Add order
        If SortBy <> "" Then
            ' When SortBy is empty, no ORDER BY is added and SortMode is not checked or used.
            SQLString &= " ORDER BY " & SafeColumnList(SortBy) & " " & SafeSortMode(SortMode)
        End If
        'Return data
        Return Me.GetDataTable(SQLString)
    End Function
#End Region

#Region "Employees Daily Time Attendance"

    ''' <summary>
    ''' Return the data to generate the Daily Time and Attendance report
    ''' </summary>
    ''' <param name="EmployeeIds"></param>
    ''' <param name="DepartmentIds"></param>
    ''' <param name="DepartmentAreaIds"></param>
    ''' <param name="Type"></param>
    ''' <param name="DateFrom"></param>
    ''' <param name="DateTo"></param>
    ''' <param name="ColumnsSelected"></param>
    ''' <param name="EmployeeStatusId"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    Public Function GetEmployeesDailyTimeAttendanceReports(ByVal EmployeeIds As String, ByVal DepartmentIds As String, ByVal DepartmentAreaIds As String, ByVal Type As Nullable(Of Integer), ByVal DateFrom As String, ByVal DateTo As String, ByVal ColumnsSelected As String, ByVal EmployeeStatusId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' The columns in ColumnsSelected are the grouping keys, and WorkDuration, BreakDuration,
        ' Duration and AmountEarned are summed per group. WorkDate is filtered from DateFrom 00:00
        ' to DateTo 23:59.
        Dim SqlString As String

        ' The return value is discarded. The call only throws ArgumentException when EmployeeIds
        ' is not a valid value list, and that check is what allows EmployeeIds to be concatenated
        ' directly below.
        If EmployeeIds <> "-1" Then SafeValueList(EmployeeIds)
        'add the select clause for the query
        SqlString = "SELECT " + SafeColumnList(ColumnsSelected) + ", SUM(WorkDuration) AS WorkDuration, SUM(BreakDuration) AS BreakDuration, SUM(Duration) AS Duration,  SUM(AmountEarned) AS AmountEarned "

        'add the view or table (from clause) for the query
        SqlString += " FROM qryEmployeeDailyTimeAttendances "

        'add the where clause for the query
        SqlString += " WHERE WorkDate BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59' "

        'add filter by type
        If Type IsNot Nothing Then
            ' When Type is Nothing, no filter is added; otherwise its digits are appended
            ' directly.
            SqlString += " AND Type = " + Type.ToString
        End If

        'add filter by EmployeeStatusId
        If EmployeeStatusId = -1 Then
            ' EmployeeStatusId -1 adds no status filter, 0 keeps employees without a WorkEndDate,
            ' and any other value keeps those with one.
            If EmployeeIds <> "-1" Then
                SqlString += " AND EmployeeId IN (" + EmployeeIds + ")"
            End If
        ElseIf EmployeeStatusId = 0 Then
            If EmployeeIds <> "-1" Then
                SqlString += " AND EmployeeId IN (" + EmployeeIds + ") AND WorkEndDate IS NULL"
            Else
                SqlString += " AND WorkEndDate IS NULL"
            End If
        Else
            If EmployeeIds <> "-1" Then
                SqlString += " AND EmployeeId IN (" + EmployeeIds + ") AND NOT WorkEndDate IS NULL"
            Else
                SqlString += " AND NOT WorkEndDate IS NULL"
            End If
        End If

        'add the rest of the filters
        'add filter by Employees
        If EmployeeIds <> "-1" Then
            SqlString += " AND EmployeeId IN (" + EmployeeIds + ")"
        End If
        'add filter by Departments
        If DepartmentIds <> "-1" Then
            SqlString += " AND DepartmentId IN (" + SafeValueList(DepartmentIds) + ")"
        End If
        'add filter by Department Area
        If DepartmentAreaIds <> "-1" Then
            ' As with the other lists, "-1" means no filter, and other values must pass
            ' SafeValueList.
            SqlString += " AND DepartmentAreaId IN (" + SafeValueList(DepartmentAreaIds) + ")"
        End If

        'add aggregate clauses
        SqlString = SqlString + " GROUP BY " + ColumnsSelected
        'Adding Employee columns to the group by condition
        If ColumnsSelected.IndexOf("Start") >= 0 OrElse ColumnsSelected.IndexOf("Finish") >= 0 Then
            ' Start and Finish are added to the grouping whenever either word appears anywhere in
            ' ColumnsSelected, using a case-sensitive substring test. This keeps the ORDER BY on
            ' Start and Finish below valid, because SQL Server only sorts a grouped query by
            ' grouped columns.
            SqlString = SqlString + ",Start, Finish"
        End If

        'Default columns to be sorted 
        If ColumnsSelected.IndexOf(SortBy) = -1 Then
            ' When SortBy is not found inside ColumnsSelected, the text before the first comma
            ' becomes the sort key. For example, ColumnsSelected "Department,EmployeeName" with
            ' SortBy "Salary" gives "Department"; with a single column, the whole list is used. An
            ' empty SortBy always matches at position 0, so it stays empty.
            If ColumnsSelected.IndexOf(",") <> -1 Then
                SortBy = ColumnsSelected.Substring(0, ColumnsSelected.IndexOf(",", 0))

            Else
                SortBy = ColumnsSelected
            End If
        End If

        'add order
        If SortBy <> "" Then
            ' Both results are discarded. These calls only throw on invalid text, which is what
            ' allows the raw SortBy and SortMode to be concatenated below.
            SafeColumnList(SortBy)
            SafeSortMode(SortMode)
            ' Sorting on Start adds Finish ascending as a tie-breaker, and vice versa. Any other
            ' sort key gets Start and then Finish appended when either word appears in
            ' ColumnsSelected, matching the grouping added above.
            If SortBy = "Start" Then
                SqlString = SqlString + " ORDER BY " & SortBy & " " & SortMode + ", Finish ASC "
            ElseIf SortBy = "Finish" Then
                SqlString = SqlString + " ORDER BY " & SortBy & " " & SortMode + ", Start ASC "
            Else
                SqlString = SqlString + " ORDER BY " & SortBy & " " & SortMode
                'Adding Employee columns to the sort condition
                If (ColumnsSelected.IndexOf("Start") >= 0 OrElse ColumnsSelected.IndexOf("Finish") >= 0) Then
                    SqlString = SqlString + ",Start ASC, Finish ASC"
                End If
            End If

        Else
            ' With no sort key, the result is ordered by Start and Finish only when they are
            ' selected; otherwise row order is left to SQL Server.
            If ColumnsSelected.IndexOf("Start") >= 0 OrElse ColumnsSelected.IndexOf("Finish") >= 0 Then
                SqlString = SqlString + " ORDER BY Start ASC, Finish ASC "
            End If
        End If

        'return data
        Return Me.GetDataTable(SqlString)
    End Function

#End Region


#Region "Absence Report"

    Public Function GetAbsencesReport(ByVal DateFrom As String, ByVal DateTo As String, ByVal DepartmentIds As String, ByVal EmploymentStatusIds As String, ByVal WorkGroupIds As String, ByVal Status As Integer, ByVal UserName As String) As DataTable
        Dim dt As New DataTable

        Dim conn As New SqlConnection(_SqlConnectionString)
        Dim comm As New SqlCommand()
        Dim dataReader As SqlDataReader
        Dim dataAdapter As New SqlDataAdapter()

        Try
            ' Fill works on the already opened connection and leaves it open, so the Finally block
            ' closes and disposes it whether Fill succeeds or throws.
            conn.Open()

            comm.Connection = conn
            comm.CommandText = ""
            comm.CommandType = CommandType.StoredProcedure

            comm.CommandText = "DailyLateTimeAttendanceReport"
            comm.Parameters.AddWithValue("@DateFrom", DateFrom)
            comm.Parameters.AddWithValue("@DateTo", DateTo)
            comm.Parameters.AddWithValue("@DepartmentIds", DepartmentIds)
            comm.Parameters.AddWithValue("@EmploymentStatusIds", EmploymentStatusIds)
            comm.Parameters.AddWithValue("@WorkGroupIds", WorkGroupIds)
            comm.Parameters.AddWithValue("@EmploymentStatus", Status)
            comm.Parameters.AddWithValue("@UserName", UserName)


            dataAdapter.SelectCommand = comm
            dataAdapter.Fill(dt)

            comm.Parameters.Clear()
            comm.CommandText = ""

        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        Finally
            conn.Close()
            conn.Dispose()
            comm.Dispose()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Follows the same pattern as GetAbsencesReport but calls HistoryAbsenceEmployeeReport and
    ''' sends no user name. The filled DataTable is returned typed as Object, so callers must cast
    ''' it.
    ''' </summary>
    Public Function GetAbsenceHistoryReport(ByVal DateFrom As String, ByVal DateTo As String, ByVal DepartmentIds As String, ByVal EmploymentStatusIds As String, ByVal WorkGroupIds As String, ByVal Status As Integer) As Object
        Dim dt As New DataTable
        Dim conn As New SqlConnection(_SqlConnectionString)
        Dim comm As New SqlCommand()
        Dim dataReader As SqlDataReader
        Dim dataAdapter As New SqlDataAdapter()
        Try
            conn.Open()
            comm.Connection = conn
            comm.CommandText = String.Empty
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "HistoryAbsenceEmployeeReport"
            comm.Parameters.AddWithValue("@DateFrom", DateFrom)
            comm.Parameters.AddWithValue("@DateTo", DateTo)
            comm.Parameters.AddWithValue("@DepartmentIds", DepartmentIds)
            comm.Parameters.AddWithValue("@EmploymentStatusIds", EmploymentStatusIds)
            comm.Parameters.AddWithValue("@WorkGroupIds", WorkGroupIds)
            comm.Parameters.AddWithValue("@EmploymentStatus", Status)
            dataAdapter.SelectCommand = comm
            dataAdapter.Fill(dt)
            comm.Parameters.Clear()
            comm.CommandText = ""
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            conn.Dispose()
            comm.Dispose()
        End Try
        Return dt
    End Function
#End Region

End Class
