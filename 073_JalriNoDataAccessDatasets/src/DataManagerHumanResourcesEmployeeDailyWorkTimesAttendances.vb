' Saves, adjusts and reads an employee's daily attendance rows (Start, Finish, Type) and the
' per-day time summary. SaveEmployeesDailyTimesAttendances walks a DataTable inside one
' transaction and, from how many rows already exist for that employee and day, inserts the row,
' overwrites it, or stretches the day's work span around the recorded breaks. CountSameType helps
' that method by borrowing its command and leaving it as it found it. The other methods each open
' their own connection or go through GetDataTable, with no transaction. The read helpers return
' break rows, break counts and earliest and latest times for one employee and day.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration.ConfigurationManager



Partial Public Class DataManagerHumanResources
    Inherits DataManagerCommon


    ''' <summary>
    ''' Save Employee Daily Time Attendances 
    ''' </summary>
    ''' <param name="dtEmployeeDailyTimeAttendancesDataTable"></param>
    ''' <remarks></remarks>

    Public Sub SaveEmployeesDailyTimesAttendances(ByVal dtEmployeeDailyTimeAttendancesDataTable As DataTable)

        ' One connection, command and transaction serve every row, so any exception, including the
        ' overlap check, rolls back rows already written in this call.
        Dim SqlConn As New SqlConnection(Me.Constr)
        Dim SqlCmd As New SqlCommand
        Dim SqlTran As SqlTransaction = Nothing
        Dim SQLStr As String
        Dim MyRow As DataRow
        Dim StartItem As DateTime
        Dim MaxStart As DateTime
        Dim MinStart As DateTime
        Dim FinishItem As DateTime
        Dim MinFinish As DateTime
        Dim MaxFinish As DateTime

        Dim MinStartRow As DataRow
        Dim MaxFinishRow As DataRow
        Dim MinAndMaxRow As DataRow
        Dim StartRegularTime As DateTime
        Dim FinishRegularTime As DateTime
        Dim dmHumanResources As DataManagerHumanResources = New DataManagerHumanResources(Me.Constr)

        Try
            SqlConn.Open()
            SqlTran = SqlConn.BeginTransaction
            SqlCmd.Connection = SqlConn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.Transaction = SqlTran

            For Each MyRow In dtEmployeeDailyTimeAttendancesDataTable.Rows

                ' Cleared on each pass because the multi-row branch leaves @Start, @Finish,
                ' @MinStart and @MaxFinish on the command.
                SqlCmd.Parameters.Clear()
                SqlCmd.Parameters.AddWithValue("@EmployeeId", MyRow("EmployeeId"))
                ' WorkDate is sent as an "MM/dd/yyyy" string, so any time of day on the row is
                ' dropped and the server compares against that day at midnight.
                SqlCmd.Parameters.AddWithValue("@WorkDate", Format(MyRow("WorkDate"), "MM/dd/yyyy"))
                SqlCmd.CommandText = "SELECT COUNT(*) FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= @EmployeeId AND  WorkDate = @WorkDate"

                ' With no rows for this employee and date, or with one row of another Type, the
                ' row is inserted; with one row of the same Type that row is updated, and with
                ' more the break-aware path runs. The ElseIf tests run the
                ' COUNT again, so CommandText must still hold the COUNT query when they are
                ' reached.
                If CInt(SqlCmd.ExecuteScalar) = 0 OrElse (CInt(SqlCmd.ExecuteScalar) = 1 AndAlso CountSameType(SqlCmd, MyRow("Type")) = 0) Then
                    '   INSERT 
                    SQLStr = "INSERT INTO tblEmployeesDailyTimeAttendances "
                    SQLStr += " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments) "
                    SQLStr += " VALUES ( "
                    SQLStr += "@EmployeeId, "
                    SQLStr += " @Name,"
                    SQLStr += " @LastName,"
                    SQLStr += " @WorkDate,"
                    ' A DBNull Start writes a literal NULL and adds no @Start parameter. Otherwise
                    ' the "MM/dd/yyyy HH:mm" format drops the seconds, so 17:05:30 is stored as
                    ' 17:05.
                    If Not MyRow("Start") Is DBNull.Value Then
                        SQLStr += " @Start,"
                        SqlCmd.Parameters.AddWithValue("@Start", Format(MyRow("Start"), "MM/dd/yyyy HH:mm"))
                    Else
                        SQLStr += "NULL,"
                    End If
                    If Not MyRow("Finish") Is DBNull.Value Then
                        SQLStr += " @Finish,"
                        SqlCmd.Parameters.AddWithValue("@Finish", Format(MyRow("Finish"), "MM/dd/yyyy HH:mm"))
                    Else
                        SQLStr += "NULL,"
                    End If
                    SQLStr += " @Type,"
                    SQLStr += "@Comments"
                    SQLStr += " ) "
                    SqlCmd.CommandText = SQLStr
                    SqlCmd.Parameters.AddWithValue("@Type", MyRow("Type"))
                    ' Leading and trailing blanks are trimmed, then exactly one trailing space is
                    ' added. A DBNull name or comment becomes an empty string through ToString.
                    SqlCmd.Parameters.AddWithValue("@Name", MyRow("Name").ToString().Trim() & " ")
                    SqlCmd.Parameters.AddWithValue("@LastName", MyRow("LastName").ToString().Trim() & " ")
                    SqlCmd.Parameters.AddWithValue("@Comments", MyRow("Comments").ToString())
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()

                ElseIf SqlCmd.ExecuteScalar = 1 Then


                    ' Reached only when the day has exactly one row and it has the same Type.
                    ' Start and Finish go in unformatted, so seconds are kept here, unlike on
                    ' insert, and DBNull is sent as NULL. The WHERE clause matches on employee and
                    ' day only.
                    SQLStr = " UPDATE tblEmployeesDailyTimeAttendances "
                    SQLStr += " SET "
                    SQLStr += " EmployeeId = @EmployeeId,"
                    SQLStr += " Name = @Name,"
                    SQLStr += " LastName = @LastName,"
                    SQLStr += " WorkDate =  @WorkDate,"
                    SQLStr += " Start = @Start,"
                    SQLStr += " Finish = @Finish,"
                    SQLStr += " Type = @Type,"
                    SQLStr += " Comments = @Comments"
                    SQLStr += " WHERE EmployeeId = @EmployeeId"
                    SQLStr += " AND WorkDate = @WorkDate"
                    SqlCmd.CommandText = SQLStr
                    SqlCmd.Parameters.AddWithValue("@Start", MyRow("Start"))
                    SqlCmd.Parameters.AddWithValue("@Finish", MyRow("Finish"))
                    SqlCmd.Parameters.AddWithValue("@Type", MyRow("Type"))
                    SqlCmd.Parameters.AddWithValue("@Name", MyRow("Name").ToString().Trim() & " ")
                    SqlCmd.Parameters.AddWithValue("@LastName", MyRow("LastName").ToString().Trim() & " ")
                    SqlCmd.Parameters.AddWithValue("@Comments", MyRow("Comments").ToString())
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()

                ElseIf SqlCmd.ExecuteScalar > 1 Then


                    ' Reached with two or more rows for the day. This is the earliest break start
                    ' (Type 1). @EmployeeId and @WorkDate are still on the command from the top of
                    ' the loop.
                    SqlCmd.CommandText = " SELECT  MIN(Start) AS Start  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= @EmployeeId AND  WorkDate = @WorkDate AND Type= 1"
                    StartItem = SqlCmd.ExecuteScalar
                    ' The seconds are dropped, so 08:15:42 compares as 08:15.
                    StartItem = New DateTime(StartItem.Year, StartItem.Month, StartItem.Day, StartItem.Hour, StartItem.Minute, 0)


                    SqlCmd.CommandText = " SELECT  MAX(Finish) AS Finish  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= @EmployeeId AND  WorkDate = @WorkDate AND Type= 1"
                    FinishItem = SqlCmd.ExecuteScalar
                    FinishItem = New DateTime(FinishItem.Year, FinishItem.Month, FinishItem.Day, FinishItem.Hour, FinishItem.Minute, 0)

                    ' The new row must strictly enclose every break. With breaks at 12:00–12:30
                    ' and 15:00–15:15, a row of 08:00–17:00 passes. A row starting at 12:00 fails
                    ' because the comparison is strict.
                    If MyRow("Start") < StartItem And MyRow("Finish") > FinishItem Then


                        ' This is the current work span (Type 0), cut to whole minutes like the
                        ' break times.
                        SqlCmd.CommandText = " SELECT  MIN(Start) AS Start  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= @EmployeeId AND  WorkDate = @WorkDate AND Type= 0"
                        MinStart = SqlCmd.ExecuteScalar
                        MinStart = New DateTime(MinStart.Year, MinStart.Month, MinStart.Day, MinStart.Hour, MinStart.Minute, 0)

                        SqlCmd.CommandText = " SELECT  MAX(Finish) AS Finish  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= @EmployeeId AND  WorkDate = @WorkDate AND Type= 0"
                        MaxFinish = SqlCmd.ExecuteScalar
                        MaxFinish = New DateTime(MaxFinish.Year, MaxFinish.Month, MaxFinish.Day, MaxFinish.Hour, MaxFinish.Minute, 0)


                        ' Both UPDATEs below share this parameter set. Their WHERE clauses do not
                        ' filter on Type, so any row for the day whose time equals the matched
                        ' value is changed.
                        SqlCmd.Parameters.AddWithValue("@Start", MyRow("Start"))
                        SqlCmd.Parameters.AddWithValue("@Finish", MyRow("Finish"))
                        SqlCmd.Parameters.AddWithValue("@MinStart", MinStart)
                        SqlCmd.Parameters.AddWithValue("@MaxFinish", MaxFinish)

                        SQLStr = " UPDATE tblEmployeesDailyTimeAttendances "
                        SQLStr += " SET "
                        SQLStr += " Start = @Start"
                        SQLStr += " WHERE EmployeeId = @EmployeeId"
                        SQLStr += " AND WorkDate = @WorkDate"
                        ' Only rows whose Start equals that earliest Start are moved. The value is
                        ' passed as a DateTime parameter.
                        SQLStr += " AND Start = @MinStart"
                        SqlCmd.CommandText = SQLStr
                        SqlCmd.ExecuteNonQuery()

                        SQLStr = " UPDATE tblEmployeesDailyTimeAttendances "
                        SQLStr += " SET "
                        SQLStr += " Finish = @Finish"
                        SQLStr += " WHERE EmployeeId = @EmployeeId"
                        SQLStr += " AND WorkDate = @WorkDate"
                        SQLStr += " AND Finish = @MaxFinish"
                        SqlCmd.CommandText = SQLStr
                        SqlCmd.ExecuteNonQuery()

                    Else
                        ' This reaches the Catch block, which rolls back the whole batch, not just
                        ' this row.
                        Throw New Exception("'" & MyRow("Name").ToString().Trim() & " " & MyRow("LastName").ToString().Trim() & "' is overlapping times.")
                    End If
                End If
            Next

            ' Committed only after every row has been handled.
            SqlTran.Commit()
        Catch ex As Exception
            ' SqlTran is still Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If SqlTran IsNot Nothing Then SqlTran.Rollback()
            Throw ex
        Finally
            ' The Finally block also runs after the rethrow, so the connection is released on both
            ' success and failure.
            SqlConn.Close()
            If SqlTran IsNot Nothing Then SqlTran.Dispose()
            SqlCmd.Dispose()
            SqlConn.Dispose()

        End Try

    End Sub

    Private Shared Function CountSameType(ByVal SqlCmd As SqlCommand, ByVal RowType As Object) As Integer
        Dim CountText As String = SqlCmd.CommandText
        SqlCmd.CommandText = "SELECT COUNT(*) FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= @EmployeeId AND  WorkDate = @WorkDate AND Type = @RowType"
        SqlCmd.Parameters.AddWithValue("@RowType", RowType)
        CountSameType = CInt(SqlCmd.ExecuteScalar)
        SqlCmd.Parameters.RemoveAt("@RowType")
        SqlCmd.CommandText = CountText
    End Function


    ''' <summary>
    ''' Update Employee DailyTimes 
    ''' </summary>
    ''' <param name="EmployeeDailyTime"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>

    Public Function UpdateEmployeeDailyTimes(ByVal EmployeeDailyTime As EmployeeDailyTimes) As Boolean

        ' Overwrites the summary row for this employee and day with every field from
        ' EmployeeDailyTime, without a transaction.
        Dim SqlCmd As New SqlCommand
        Dim SqlStr As String
        Dim objConn As New SqlConnection(Me.Constr)

        SqlStr = " UPDATE tblEmployeeDailyTimes "
        SqlStr += " SET "
        SqlStr += " EmployeeId = @EmployeeId,"
        SqlStr += " DateIn = @DateIn,"
        SqlStr += " DateOut = @DateOut,"
        SqlStr += " HoursWorked = @HoursWorked,"
        SqlStr += " Salary = @Salary,"
        SqlStr += " WorkDate = @WorkDate,"
        SqlStr += " DeductionTime = @DeductionTime,"
        SqlStr += " OverTimePolicy = @OverTimePolicy,"
        SqlStr += " DailyRegularTime = @DailyRegularTime,"
        SqlStr += " OverTimeFactor = @OverTimeFactor"
        SqlStr += " WHERE EmployeeId = @EmployeeId"
        SqlStr += " AND WorkDate = @WorkDate"

        SqlCmd.CommandType = CommandType.Text
        SqlCmd.CommandText = SqlStr
        SqlCmd.Parameters.AddWithValue("@EmployeeId", EmployeeDailyTime.EmployeeId)
        SqlCmd.Parameters.AddWithValue("@DateIn", EmployeeDailyTime.DateIn)
        SqlCmd.Parameters.AddWithValue("@DateOut", EmployeeDailyTime.DateOut)
        SqlCmd.Parameters.AddWithValue("@HoursWorked", EmployeeDailyTime.HoursWorked)
        SqlCmd.Parameters.AddWithValue("@Salary", EmployeeDailyTime.Salary)
        SqlCmd.Parameters.AddWithValue("@WorkDate", EmployeeDailyTime.WorkDate)
        SqlCmd.Parameters.AddWithValue("@DeductionTime", EmployeeDailyTime.DeductionTime)
        SqlCmd.Parameters.AddWithValue("@OverTimePolicy", EmployeeDailyTime.OvertimePolicy)
        SqlCmd.Parameters.AddWithValue("@DailyRegularTime", EmployeeDailyTime.DailyRegularTime)
        SqlCmd.Parameters.AddWithValue("@OverTimeFactor", EmployeeDailyTime.OverTimeFactor)

        ' Open runs before the Try, so a connection failure is raised to the caller instead of
        ' returning False.
        objConn.Open()
        SqlCmd.Connection = objConn

        Try
            ' Returns True even when no row matched. Only an exception from the UPDATE makes the
            ' result False.
            SqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            objConn.Close()
            SqlCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Get EmployeeInformation
    ''' </summary>
    ''' <param name="EmployeeId"></param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Public Function GetEmployeeInformation(ByVal EmployeeId As Integer) As DataRow
        ' The id is an Integer, so it is concatenated directly. With no matching employee, Rows(0)
        ' throws instead of returning Nothing.
        Dim dt As DataTable
        Dim SQLQuery As String
        SQLQuery = "SELECT * FROM tblEmployees WHERE EmployeeId = " & EmployeeId.ToString()
        dt = GetDataTable(SQLQuery)
        Return dt.Rows(0)
    End Function


    ''' <summary>
    '''  Get EmployeeBreak
    ''' </summary>
    ''' <param name="WorkDate"></param>
    ''' <param name="EmployeeId"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetEmployeeBreak(ByVal EmployeeId As Integer, ByVal WorkDate As DateTime) As DataTable
        ' The invariant culture with "yyyyMMdd HH:mm:ss" gives the same text whatever the thread
        ' culture. The time of day is kept, so a WorkDate at midnight matches only rows stored at
        ' 00:00:00.
        Dim SQLQuery As String
        ' Type 1 rows are the breaks, ordered by Start.
        SQLQuery = " SELECT * FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId = " & EmployeeId.ToString() & " AND WorkDate = '" & WorkDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type = 1 ORDER BY Start"
        Return GetDataTable(SQLQuery)
    End Function


    ''' <summary>
    ''' Get NumberBreaks
    ''' </summary>
    ''' <param name="WorkDate"></param>
    ''' <param name="EmployeeId"></param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Public Function GetNumberBreaks(ByVal EmployeeId As Integer, ByVal WorkDate As DateTime) As DataRow
        Dim dt As DataTable
        Dim SQLQuery As String

        ' COUNT always yields exactly one row, so Rows(0) is available even when there are no
        ' breaks, and Breaks is then 0.
        SQLQuery = " SELECT COUNT(Type)AS Breaks FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId = " & EmployeeId.ToString() & " AND WorkDate = '" & WorkDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type = 1"
        dt = GetDataTable(SQLQuery)
        Return dt.Rows(0)

    End Function

    ''' <summary>
    ''' Get MinAndMaxDate
    ''' </summary>
    ''' <param name="WorkDate"></param>
    ''' <param name="EmployeeId"></param>
    ''' <returns>DataRow  </returns>
    ''' <remarks></remarks>
    Public Function GetMinAndMaxDate(ByVal EmployeeId As Integer, ByVal WorkDate As DateTime) As DataRow
        Dim dt As DataTable
        Dim SQLQuery As String

        ' Covers every Type. With no rows for the day, the aggregates still return one row,
        ' holding DBNull in Start and Finish.
        SQLQuery = " SELECT MIN(Start)AS Start, MAX(Finish) AS Finish  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId = " & EmployeeId.ToString() & " AND WorkDate = '" & WorkDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        dt = GetDataTable(SQLQuery)
        Return dt.Rows(0)

    End Function


    ''' <summary>
    ''' Get MinStartTypeBreak
    ''' </summary>
    ''' <param name="WorkDate"></param>
    ''' <param name="EmployeeId"></param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Public Function GetMinStartTypeBreak(ByVal EmployeeId As Integer, ByVal WorkDate As DateTime) As DataRow
        Dim dt As DataTable
        Dim SQLQuery As String

        ' The same earliest break start the save method reads, but without cutting it to the
        ' minute and outside any transaction. It is DBNull when the day has no breaks.
        SQLQuery = " SELECT  MIN(Start) AS Start FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeId.ToString() & " AND WorkDate = '" & WorkDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
        dt = GetDataTable(SQLQuery)
        Return dt.Rows(0)

    End Function


    ''' <summary>
    ''' Get MaxFinishTypeBreak
    ''' </summary>
    ''' <param name="WorkDate"></param>
    ''' <param name="EmployeeId"></param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Public Function GetMaxFinishTypeBreak(ByVal EmployeeId As Integer, ByVal WorkDate As DateTime) As DataRow
        Dim dt As DataTable
        Dim SQLQuery As String

        ' The latest break finish, also untruncated, and DBNull when the day has no Type 1 rows.
        SQLQuery = " SELECT  MAX(Finish) AS Finish FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeId.ToString() & " AND WorkDate = '" & WorkDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
        dt = GetDataTable(SQLQuery)
        Return dt.Rows(0)

    End Function



End Class
