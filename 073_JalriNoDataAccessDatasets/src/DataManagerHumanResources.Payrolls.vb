Option Explicit On
Imports System.Data.SqlClient

Partial Public Class DataManagerHumanResources
    Inherits DataManagerCommon

#Region "Public Definitions"
#End Region

#Region "Payroll"
    ''' <summary>
    ''' Each distinct calendar year in which one of the company's payrolls starts, ascending; for
    ''' example, payrolls starting in December 2023 and January 2024 give the two rows 2023 and
    ''' 2024. A company with no payrolls gives an empty table.
    ''' </summary>
    Public Function GetYears(ByVal CompanyId As Integer) As DataTable
        Dim strSQL As String

        strSQL = "SELECT DISTINCT YEAR(DateFrom) as Year"
        strSQL &= " FROM tblPayrolls"
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " ORDER BY Year ASC"

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Returns every column of the single payroll header row, or an empty table when the id is
    ''' unknown.
    ''' </summary>
    Public Function GetPayroll(ByVal PayrollId As Integer) As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM tblPayrolls"
        strSQL &= " WHERE PayrollId = " & PayrollId.ToString

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Creates the header row for a new payroll and hands its id back through the ByRef PayrollId.
    ''' The id comes from GetNextID before the INSERT runs, so PayrollId is already overwritten even
    ''' when the insert fails and False is returned. Callers must check the result before using the
    ''' id.
    ''' </summary>
    Public Function InitializePayroll(ByVal CompanyId As Integer, ByRef PayrollId As Integer, ByVal DateFrom As String) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            ' The id is taken from the table's current values rather than from the database, so it
            ' must be fetched on this call, just before the insert.
            PayrollId = GetNextID("tblPayrolls", "PayrollId")
            strSQL = "INSERT INTO tblPayrolls (CompanyId, PayrollId, DateFrom) VALUES "
            strSQL &= "(" & CompanyId.ToString & "," & PayrollId.ToString & ",@DateFrom)"
            cmd.CommandText = strSQL
            ' A Nothing DateFrom is sent as an empty string, so the parameter always has a value.
            cmd.Parameters.AddWithValue("@DateFrom", If(DateFrom, ""))
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks a payroll closed by stamping Closed with today's date as yyyyMMdd text. For example, a
    ''' close on 5 March 2024 stores '20240305'. OpenPayroll reverses this, and GetPayrolls reports
    ''' the stamp per week. Any error is swallowed and reported as False.
    ''' </summary>
    Public Function ClosePayroll(ByVal PayrollId As Integer) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            ' The invariant culture keeps the stamp as Western digits regardless of the server's
            ' regional settings.
            strSQL = "UPDATE tblPayrolls SET Closed = '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
            strSQL &= " WHERE PayrollId = " & PayrollId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reopens a payroll by clearing Closed back to NULL. Reopening a payroll that was never closed
    ''' simply leaves it NULL.
    ''' </summary>
    Public Function OpenPayroll(ByVal PayrollId As Integer) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            strSQL = "UPDATE tblPayrolls SET Closed = NULL"
            strSQL &= " WHERE PayrollId = " & PayrollId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds an in-memory calendar of 7-day weeks, numbered from 1, starting at FirstDate and
    ''' continuing while the start date stays inside Year. For example, Year 2024 with FirstDate 1
    ''' Jan 2024 gives week 1 as 1–7 Jan, and so on. The last week begins on 30 Dec and ends 5 Jan
    ''' 2025, because only DateFrom is tested. If FirstDate is not in Year, the table is returned
    ''' with columns but no rows.
    ''' </summary>
    Public Function CreateWeeksOfYear(ByVal Year As Integer, ByVal FirstDate As Date) As DataTable
        Dim dtb As New DataTable
        Dim rowNew As DataRow
        Dim Counter As Integer = 1

        dtb.Columns.Add("Week", Type.GetType("System.Int64"))
        dtb.Columns.Add("Year", Type.GetType("System.Int64"))
        dtb.Columns.Add("DateFrom", Type.GetType("System.DateTime"))
        dtb.Columns.Add("DateTo", Type.GetType("System.DateTime"))
        Do While (Year = FirstDate.Year)
            rowNew = dtb.NewRow
            rowNew.Item("Week") = Counter
            rowNew.Item("Year") = Year
            rowNew.Item("DateFrom") = FirstDate
            rowNew.Item("DateTo") = FirstDate.AddDays(6)
            dtb.Rows.Add(rowNew)
            ' FirstDate is a ByVal copy, so advancing it here does not affect the caller.
            FirstDate = FirstDate.AddDays(7)
            Counter += 1
        Loop
        Return dtb
    End Function

    ''' <summary>
    ''' Looks up the employee's salary, but only when the salary type matches the requested kind: 0
    ''' for hourly, 1 for the other kind. A mismatch or an unknown employee returns 0 rather than an
    ''' error. The value is implicitly narrowed to Single.
    ''' </summary>
    Public Function GetEmployeeSalary(ByVal EmployeeId As Integer, ByVal Hourly As Boolean) As Single
        Dim strSQL As String
        Dim dtb As DataTable

        strSQL = "SELECT Salary FROM tblEmployees "
        strSQL &= " WHERE EmployeeId = " & EmployeeId.ToString

        If Hourly Then
            strSQL &= " AND SalaryTypeId = 0"
        Else
            strSQL &= " AND SalaryTypeId = 1"
        End If

        ' The second argument, 300, is the same value ProcessProduction uses for its command
        ' timeout.
        dtb = GetDataTable(strSQL, 300)
        If dtb.Rows.Count > 0 Then
            Return dtb.Rows(0).Item("Salary")
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reports whether any other employee (any EmployeeId except the one given) already has the
    ''' same social security value. The comparison is done in memory after trimming both sides, so "
    ''' 123 " matches "123". An empty SocialSecurity returns False without reading any rows. Unlike
    ''' the methods around it, errors are rethrown, not turned into False.
    ''' </summary>
    Public Function ExistSocialSecurity(ByVal SocialSecurity As String, ByVal EmployeeId As Integer) As Boolean
        Dim existReturn As Boolean = False
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        cn.Open()
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader

        Try
            strSQL = "SELECT SocialSecurity FROM tblEmployees WHERE EmployeeId <> " & EmployeeId.ToString
            cmd = New SqlCommand(strSQL, cn)
            reader = cmd.ExecuteReader

            If SocialSecurity <> "" Then
                Do While (reader.Read())
                    If Not reader.Item("SocialSecurity") Is DBNull.Value Then
                        ' The loop stops at the first match, so only the existence of a duplicate
                        ' is reported, not how many there are.
                        If SocialSecurity.Trim = CStr(reader.Item("SocialSecurity")).Trim Then
                            existReturn = True
                            Exit Do
                        End If
                    End If
                Loop
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return existReturn
    End Function

    ''' <summary>
    ''' Loads the company's employment statuses and reorders them with SortDataTable using the
    ''' caller's column and direction. The unsorted table is disposed once the sorted one has been
    ''' produced.
    ''' </summary>
    Public Function GetEmploymentStatus(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String
        Dim dtb As New DataTable

        Dim dtbUnsorted As DataTable

        strSQL = "SELECT * FROM tblEmploymentStatus WHERE CompanyId = " & CompanyId.ToString
        dtbUnsorted = GetDataTable(strSQL)
        dtb = SortDataTable(dtbUnsorted, SortBy, SortMode)
        dtbUnsorted.Dispose()

        Return dtb
    End Function

    ''' <summary>
    ''' Normalises a comma-separated id list by parsing each item as an Integer and re-joining it.
    ''' For example, " 3, 07 ,12" becomes "3,7,12". Any blank or non-numeric item throws a
    ''' FormatException, so only digits reach the IN clause built from it.
    ''' </summary>
    Private Shared Function ToIdList(ByVal Ids As String) As String
        Dim parts() As String = Ids.Split(","c)
        Dim values(parts.Length - 1) As String
        For n As Integer = 0 To parts.Length - 1
            values(n) = Integer.Parse(parts(n).Trim).ToString
        Next
        Return String.Join(",", values)
    End Function

#Region "Hourly Payrolls"
    ''' <summary>
    ''' Upserts one tblPayrollsHourly row per employee in a single transaction, so either all rows
    ''' are saved or, after a rollback, none are. Each employee is first tried with an UPDATE; only
    ''' when it affects zero rows is an INSERT issued. A Nothing array commits an empty transaction
    ''' and returns True.
    ''' </summary>
    Public Function InsertPayrollHourly(ByVal PayrollId As Integer, ByVal Payrolls() As PayrollsHourly) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand
        Dim transc As SqlTransaction
        Dim i As Integer


        Try
            cn.Open()
            transc = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transc

            If Not Payrolls Is Nothing Then
                For Each Payroll As PayrollsHourly In Payrolls
                    strSQL = "UPDATE tblPayrollsHourly SET "
                    strSQL &= " Salary = " & Payroll.Salary.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", HoursWorked = " & Payroll.HoursWorked.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", VacationHours = " & Payroll.VacationHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", Bonus = " & Payroll.Bonus.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ' ProductionPayment is assigned to itself, so the value written by
                    ' ProcessProduction survives this save.
                    strSQL &= ", ProductionPayment = ProductionPayment"
                    strSQL &= ", OverTime = " & Payroll.Overtime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", OverTimeFactor = " & Payroll.OvertimeFactor.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", PaymentType = " & CInt(Payroll.PaymentType).ToString
                    strSQL &= " WHERE PayrollId = " & PayrollId.ToString
                    strSQL &= " AND EmployeeId = " & Payroll.EmployeeId.ToString
                    cmd.CommandText = strSQL

                    ' ExecuteNonQuery returns the number of affected rows; 0 means no row exists
                    ' yet for this payroll and employee.
                    i = cmd.ExecuteNonQuery
                    If i = 0 Then
                        ' The INSERT omits ProductionPayment, so a new row gets whatever the
                        ' column default is.
                        strSQL = "INSERT INTO tblPayrollsHourly "
                        strSQL &= " (PayrollId, EmployeeId, Salary, HoursWorked, VacationHours, Bonus, OverTime, OverTimeFactor, PaymentType) "
                        strSQL &= " VALUES "
                        strSQL &= "(" & PayrollId.ToString
                        strSQL &= "," & Payroll.EmployeeId.ToString
                        strSQL &= "," & Payroll.Salary.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= "," & Payroll.HoursWorked.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= "," & Payroll.VacationHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= "," & Payroll.Bonus.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= "," & Payroll.Overtime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= "," & Payroll.OvertimeFactor.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strSQL &= "," & CInt(Payroll.PaymentType).ToString
                        strSQL &= ")"
                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    End If
                Next
            End If
            transc.Commit()
            Return True
        Catch ex As Exception
            If Not transc Is Nothing Then transc.Rollback()
            Return False
        Finally
            cn.Close()
            If Not transc Is Nothing Then transc.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the saved hourly line for one employee in one payroll, as zero rows or one row.
    ''' </summary>
    Public Function GetPayrollHourly(ByVal PayrollId As Integer, ByVal EmployeeId As Integer) As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM tblPayrollsHourly "
        strSQL &= " WHERE PayrollId = " & PayrollId.ToString
        strSQL &= " AND EmployeeId = " & EmployeeId.ToString
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Builds the grid for editing an hourly payroll. It lists employees already in the payroll
    ''' together with hourly employees whose employment overlaps the week DateFrom to DateFrom+6,
    ''' then attaches saved figures or zero defaults to each. For example, DateFrom "2024-03-04"
    ''' gives strDateTo "20240310". EmploymentStatusId below 0 and Departments "-1" each mean no
    ''' filter. The Saved column tells the caller which rows already exist in tblPayrollsHourly.
    ''' </summary>
    Public Function GetPayrollsHourly(ByVal CompanyId As Integer, ByVal PayrollId As Integer, ByVal DateFrom As String, ByVal EmploymentStatusId As Integer, ByVal Departments As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim dtbEmployees As DataTable
        Dim dtbPayrollsHourly As DataTable
        Dim dr As DataRow
        Dim drPayroll As DataRow
        Dim EmployeeId As Integer
        Dim strSQL As String
        Dim dtDateTo As Date = CDate(DateFrom)
        Dim strDateTo As String
        Dim strDepartments As String = ""
        Dim dtbUnsorted As DataTable

        dtDateTo = dtDateTo.AddDays(6)
        strDateTo = dtDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        ' Departments is parsed only when it is a real list, because ToIdList would throw on
        ' "-1"-style sentinel handling being skipped otherwise.
        If Departments <> "-1" Then strDepartments = ToIdList(Departments)

        strSQL = "SELECT EmployeeId, FirstName, LastName FROM qryPayrollsHourly "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND  PayrollId = " & PayrollId.ToString
        If EmploymentStatusId >= 0 Then strSQL &= " AND EmploymentStatusId = " & EmploymentStatusId.ToString
        If Departments <> "-1" Then strSQL &= " AND DepartmentId IN (" & strDepartments & ")"

        ' UNION also removes duplicates, so an employee who is both in the payroll and currently
        ' eligible appears once.
        strSQL &= " UNION "
        strSQL &= "SELECT EmployeeId, FirstName, LastName FROM qryEmployees"
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND SalaryTypeId = 0"
        ' An employee counts as active for the week if they had not left before DateFrom and had
        ' started by the week's last day; NULL dates count as open-ended.
        strSQL &= " AND (WorkEndDate >='" & DateFrom.Replace("'", "''") & "' OR WorkEndDate IS NULL)"
        strSQL &= " AND (EmploymentDate <='" & strDateTo.Replace("'", "''") & "' OR EmploymentDate IS NULL)"
        If EmploymentStatusId >= 0 Then strSQL &= " AND EmploymentStatusId = " & EmploymentStatusId.ToString
        If Departments <> "-1" Then strSQL &= " AND DepartmentId IN (" & strDepartments & ")"

        dtbUnsorted = GetDataTable(strSQL)
        dtbEmployees = SortDataTable(dtbUnsorted, SortBy, SortMode)
        dtbUnsorted.Dispose()
        ' These columns are added after sorting, so SortBy can only name EmployeeId, FirstName or
        ' LastName.
        dtbEmployees.Columns.Add("Salary", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("HoursWorkedSaved", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("VacationHours", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("Bonus", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("Overtime", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("RegularTime", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("DoubleTime", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("PaymentHourly", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("ProductionPayment", Type.GetType("System.Single"))
        dtbEmployees.Columns.Add("Saved", Type.GetType("System.Boolean"))

        ' Each row issues its own query, so the cost grows with the employee count.
        For Each dr In dtbEmployees.Rows
            EmployeeId = dr.Item("EmployeeId")
            dtbPayrollsHourly = GetPayrollHourly(PayrollId, EmployeeId)
            If dtbPayrollsHourly.Rows.Count > 0 Then
                drPayroll = dtbPayrollsHourly.Rows(0)
                dr.Item("Salary") = drPayroll.Item("Salary")
                dr.Item("HoursWorkedSaved") = drPayroll.Item("HoursWorked")
                dr.Item("VacationHours") = drPayroll.Item("VacationHours")
                dr.Item("Bonus") = drPayroll.Item("Bonus")
                dr.Item("Overtime") = drPayroll.Item("Overtime")
                dr.Item("DoubleTime") = drPayroll.Item("DoubleTime")
                dr.Item("RegularTime") = drPayroll.Item("RegularTime")
                dr.Item("PaymentHourly") = drPayroll.Item("PaymentHourly")
                dr.Item("ProductionPayment") = drPayroll.Item("ProductionPayment")
                dr.Item("Saved") = True
            Else
                ' Employees with no saved line start from their hourly salary and zero figures.
                ' GetEmployeeSalary returns 0 for anyone not paid hourly.
                dr.Item("Salary") = GetEmployeeSalary(dr.Item("EmployeeId"), True)
                dr.Item("HoursWorkedSaved") = 0
                dr.Item("VacationHours") = 0
                dr.Item("Bonus") = 0
                dr.Item("Overtime") = 0
                dr.Item("DoubleTime") = 0
                dr.Item("RegularTime") = 0
                dr.Item("PaymentHourly") = 0
                dr.Item("ProductionPayment") = 0
                dr.Item("Saved") = False
            End If
        Next

        Return dtbEmployees
    End Function
#End Region

    ''' <summary>
    ''' Produces one row per week of the year, as in CreateWeeksOfYear, and marks which weeks
    ''' already have a payroll for the company. For weeks without one, PayrollId is -1 and
    ''' Initialized is 0; otherwise the header's id, production stamp and close stamp are copied.
    ''' One query runs per week, so about 52 round trips are made.
    ''' </summary>
    Public Function GetPayrolls(ByVal CompanyId As Integer, ByVal Year As Integer, ByVal FirstDate As Date, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim dtbRestult As DataTable
        Dim dtbWeeks As DataTable
        Dim dtbPayrolls As DataTable
        Dim drWeek As DataRow
        Dim drPayroll As DataRow
        Dim strSQL As String

        dtbWeeks = CreateWeeksOfYear(Year, FirstDate)
        dtbWeeks.Columns.Add("PayrollId", Type.GetType("System.Int32"))
        dtbWeeks.Columns.Add("Initialized", Type.GetType("System.Byte"))
        dtbWeeks.Columns.Add("ProductionProcessed", Type.GetType("System.DateTime"))
        dtbWeeks.Columns.Add("Closed", Type.GetType("System.DateTime"))
        For Each drWeek In dtbWeeks.Rows
            strSQL = "SELECT * FROM tblPayrolls"
            strSQL &= " WHERE CompanyId = " & CompanyId.ToString
            ' The match is on exact start date, so a payroll whose DateFrom is not one of the
            ' generated week starts never shows up here.
            strSQL &= " AND DateFrom = '" & Format(CDate(drWeek.Item("DateFrom")), "MM/dd/yyyy") & "'"
            dtbPayrolls = GetDataTable(strSQL)
            If dtbPayrolls.Rows.Count = 0 Then
                drWeek.Item("PayrollId") = -1
                drWeek.Item("Initialized") = 0
                drWeek.Item("ProductionProcessed") = DBNull.Value
                drWeek.Item("Closed") = DBNull.Value
            Else
                ' If several headers share a start date, only the first returned row is used.
                drPayroll = dtbPayrolls.Rows(0)
                drWeek.Item("PayrollId") = drPayroll.Item("PayrollId")
                drWeek.Item("Initialized") = 1
                drWeek.Item("ProductionProcessed") = drPayroll.Item("ProductionProcessed")
                drWeek.Item("Closed") = drPayroll.Item("Closed")
            End If
        Next

        ' Sorting happens after the extra columns are filled, so any of them, such as Closed, can
        ' be the SortBy column.
        dtbRestult = SortDataTable(dtbWeeks, SortBy, SortMode)
        dtbWeeks.Dispose()

        Return dtbRestult
    End Function

    ''' <summary>
    ''' Removes from an hourly payroll the lines of employees who had already left before the week
    ''' started and who have nothing recorded: zero hours, vacation, production and bonus. The
    ''' selecting query runs outside the Try, so errors there propagate, while errors in the DELETE
    ''' return False. Finding no such employees still returns True.
    ''' </summary>
    Public Function DeleteInactiveEmployeesFromPayroll(ByVal CompanyId As Integer, ByVal PayrollId As Integer, ByVal DateFrom As String) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand
        Dim dtb As DataTable
        Dim i As Integer = 0
        Dim IDs As String = ""
        Dim strDateTo As String
        Dim dtDateTo As Date = CDate(DateFrom)

        dtDateTo = dtDateTo.AddDays(6)
        strDateTo = dtDateTo.ToShortDateString
        ' DateFrom and strDateTo are passed to FormatToSQL here. DateFrom is then concatenated
        ' below without added quotes.
        FormatToSQL(DateFrom)
        FormatToSQL(strDateTo)

        strSQL = "SELECT EmployeeId FROM qryPayrollsHourly "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND PayrollId = " & PayrollId.ToString
        strSQL &= " AND DateFrom = " & DateFrom

        'No hours worked or vacations needs to be registered in the payroll
        strSQL &= " AND HoursWorked = 0"
        strSQL &= " AND VacationHours = 0"
        strSQL &= " AND ProductionPayment = 0"
        strSQL &= " AND Bonus = 0"

        'Employee must be inactive
        strSQL &= " AND (NOT WorkEndDate IS NULL)"
        strSQL &= " AND WorkEndDate < " & DateFrom

        dtb = GetDataTable(strSQL)
        ' Builds "5,9,14," from the matches; the trailing comma is cut off before use.
        For i = 0 To dtb.Rows.Count - 1
            IDs &= CStr(dtb.Rows(i).Item("EmployeeId")) & ","
        Next

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            If IDs <> "" Then
                ' The list is only trimmed and used when at least one id was found, because an
                ' empty IN () would be invalid SQL.
                IDs = IDs.Substring(0, Len(IDs) - 1)
                strSQL = "DELETE FROM tblPayrollsHourly "
                strSQL &= " WHERE PayrollId = " & PayrollId.ToString
                strSQL &= " AND EmployeeId IN (" & IDs & ")"
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Pulls each hourly employee's piece-work total for the week from the production data manager
    ''' and writes it into ProductionPayment. A missing line is inserted with the employee's hourly
    ''' salary. The payroll is then stamped ProductionProcessed with today's date. All writes share
    ''' one transaction, so a failure rolls back every employee and the stamp together.
    ''' </summary>
    Public Function ProcessProduction(ByVal CompanyId As Integer, ByVal PayrollId As Integer, ByVal DateFrom As Date) As Boolean
        Dim dm As New DataManagerProduction(StringConnection)
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand
        Dim transc As SqlTransaction
        Dim strSQL As String
        Dim dtb As DataTable
        Dim dtbTemp As DataTable
        Dim drEmployee As DataRow
        Dim drProduction() As DataRow
        Dim dtDateTo As Date = DateFrom.AddDays(6)
        Dim EmployeeId As Integer
        Dim Indexes As String = ""
        Dim HoursWorked As Single
        Dim PaymentPiececomplete As Single
        Dim Salary As Single
        Dim Updated As Integer

        ' This employee set differs from GetPayrollsHourly: employees with any WorkEndDate are
        ' left out unless they are already in the payroll.
        strSQL = "SELECT EmployeeId FROM qryPayrollsHourly "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND  PayrollId = " & PayrollId.ToString
        strSQL &= " UNION "
        strSQL &= "SELECT EmployeeId FROM qryEmployees"
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND SalaryTypeId = 0"
        strSQL &= " AND WorkEndDate IS NULL"
        strSQL &= " AND (EmploymentDate <='" & dtDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' OR EmploymentDate IS NULL)"
        dtb = GetDataTable(strSQL, 300)

        ' Concatenates the ids into one comma list so the production totals for all employees are
        ' fetched in a single call. For example, ids 4, 8 and 15 give "4,8,15".
        For Each drEmployee In dtb.Rows
            Indexes &= drEmployee.Item("EmployeeId").ToString & ","
        Next
        If Indexes.Length > 0 Then
            Indexes = Indexes.Substring(0, Indexes.Length - 1)
            dtbTemp = dm.GetEmployeeWork(Indexes, DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture), dtDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
        End If

        Try
            cn.Open()
            transc = cn.BeginTransaction()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transc

            For Each drEmployee In dtb.Rows
                EmployeeId = drEmployee.Item("EmployeeId")
                ' Employees with no production rows for the week get 0, so their ProductionPayment
                ' is reset rather than left as before.
                drProduction = dtbTemp.Select("EmployeeId = " & EmployeeId.ToString)
                If drProduction.Length > 0 Then
                    HoursWorked = drProduction(0).Item("HoursWorked")
                    PaymentPiececomplete = drProduction(0).Item("TotalPayment")
                Else
                    HoursWorked = 0
                    PaymentPiececomplete = 0
                End If
                ' The salary lookup runs on its own connection, outside this transaction.
                Salary = GetEmployeeSalary(EmployeeId, True)

                strSQL = "UPDATE tblPayrollsHourly SET ProductionPayment = " & PaymentPiececomplete.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " WHERE EmployeeId = " & EmployeeId.ToString
                strSQL &= " AND PayrollId = " & PayrollId.ToString
                ' CommandTimeout is in seconds, so each statement may run for up to five minutes.
                cmd.CommandTimeout = 300
                cmd.CommandText = strSQL

                Updated = cmd.ExecuteNonQuery
                If Updated = 0 Then
                    ' The INSERT writes only salary and production, leaving hours, bonus and the
                    ' other figures at their column defaults until SavePayrollHourly or
                    ' InsertPayrollHourly fills them.
                    strSQL = "INSERT INTO tblPayrollsHourly (PayrollId, EmployeeId, Salary, ProductionPayment) VALUES "
                    strSQL &= "(" & PayrollId.ToString & "," & EmployeeId.ToString & "," & Salary.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & PaymentPiececomplete.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                    cmd.CommandTimeout = 300
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                End If

            Next

            ' The stamp is written last and inside the transaction, so it appears only when every
            ' employee's update succeeded.
            strSQL = "UPDATE tblPayrolls SET ProductionProcessed = '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
            strSQL &= " WHERE PayrollId = " & PayrollId.ToString
            cmd.CommandTimeout = 300
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            transc.Commit()

            Return True
        Catch ex As Exception
            If Not transc Is Nothing Then transc.Rollback()
            Return False
        Finally
            cn.Close()
            If Not transc Is Nothing Then transc.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates the edited figures of existing hourly lines in one transaction, without creating
    ''' missing rows. An employee with no tblPayrollsHourly row is silently skipped, because a
    ''' zero-row UPDATE is not checked here, unlike in InsertPayrollHourly. ProductionPayment is not
    ''' touched.
    ''' </summary>
    Public Function SavePayrollHourly(ByVal PayrollId As Integer, ByVal Payrolls() As PayrollsHourly) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(StringConnection)
        Dim cmd As New SqlCommand
        Dim transc As SqlTransaction
        Dim i As Integer

        Try
            cn.Open()
            transc = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transc

            If Not Payrolls Is Nothing Then
                For i = 0 To Payrolls.Length - 1
                    strSQL = "UPDATE tblPayrollsHourly SET "
                    strSQL &= " Salary = " & Payrolls(i).Salary.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", HoursWorked = " & Payrolls(i).HoursWorked.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", VacationHours = " & Payrolls(i).VacationHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", Bonus = " & Payrolls(i).Bonus.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", Overtime = " & Payrolls(i).Overtime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", OvertimeFactor = " & Payrolls(i).OvertimeFactor.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", DoubleTime = " & Payrolls(i).DoubleTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ' A DoubleTimeFactor of -1 is stored as 0. For example, -1 becomes 0 while 2
                    ' stays 2.
                    strSQL &= ", DoubleTimeFactor = " & CSng(IIf(Payrolls(i).DoubleTimeFactor = -1, 0, Payrolls(i).DoubleTimeFactor)).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL &= ", PaymentType = " & CInt(Payrolls(i).PaymentType).ToString

                    strSQL &= " WHERE EmployeeId = " & Payrolls(i).EmployeeId.ToString
                    strSQL &= " AND PayrollId = " & PayrollId.ToString
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                Next
            End If
            transc.Commit()
            Return True
        Catch ex As Exception
            If Not transc Is Nothing Then transc.Rollback()
            Return False
        Finally
            cn.Close()
            If Not transc Is Nothing Then transc.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns an HTML fragment for an employee ID card. The card shows the employee photo, named
    ''' by EmployeeId, the company name and logo, the department and the names. The company data
    ''' comes from the first row of GetCompanyInfo(0). The markup is built only when exactly one
    ''' employee row is found; otherwise the uninitialised string, Nothing, is returned.
    ''' </summary>
    Public Function PrintIDCard(ByVal EmployeeId As Integer) As String
        Dim strSQL As String
        Dim dtbEmployee As DataTable
        Dim drEmployee As DataRow
        Dim drCompany As DataRow
        Dim dm As New DataManagerCompanies(StringConnection)

        drCompany = dm.GetCompanyInfo(0).Rows(0)
        dtbEmployee = GetEmployee(EmployeeId)
        If dtbEmployee.Rows.Count = 1 Then
            drEmployee = dtbEmployee.Rows(0)

            strSQL = "<div style='border:gray 1px solid;width:4.5in;height:2px;'>"
            strSQL &= "<table style='width:100%;height:100%;' border='1'>"
            strSQL &= "<tr valign='top'>"
            strSQL &= "<td rowspan='5' width='90'><img src='../Images/Employees/" & CStr(drEmployee.Item("EmployeeId")) & ".jpg' height='120' width='90'></td>"
            strSQL &= "<td colspan='3' class='menu'>"
            strSQL &= "<b>" & CStr(drCompany.Item("Name")).Trim & " ID</b>"
            strSQL &= "</td>"
            strSQL &= "</tr>"

            strSQL &= "<tr valign='top'>"
            ' Employee text fields are HTML-encoded before insertion into the markup.
            strSQL &= "<td>Department:</td><td>" & System.Net.WebUtility.HtmlEncode(CStr(drEmployee.Item("Department")).Trim) & "</td>"
            strSQL &= "<td rowspan='4'><img src='../Images/Logos/" & drCompany.Item("Logo").ToString.Trim & "' style='width:88px;height:110px;'></td>"
            strSQL &= "</tr>"

            strSQL &= "<tr valign='top'>"
            strSQL &= "<td width='90'>First Name:</td><td width='100'>" & System.Net.WebUtility.HtmlEncode(CStr(drEmployee.Item("FirstName")).Trim) & "</td>"
            strSQL &= "</tr>"

            strSQL &= "<tr valign='top'>"
            strSQL &= "<td>Last Name:</td><td>" & System.Net.WebUtility.HtmlEncode(CStr(drEmployee.Item("LastName")).Trim) & "</td>"
            strSQL &= "</tr>"

            strSQL &= "<tr valign='top'>"
            ' The id is padded with leading zeros to ten digits; for example, 42 becomes
            ' "0000000042".
            strSQL &= "<td colspan='2' style='font-size:12pts;font-family:WASP I2of5 L;'>" & Format(CInt(drEmployee.Item("EmployeeId")), "#0000000000") & "</td>"
            strSQL &= "</tr>"

            strSQL &= "</table>"
            strSQL &= "</div>"

        End If

        Return strSQL
    End Function
#End Region

End Class
