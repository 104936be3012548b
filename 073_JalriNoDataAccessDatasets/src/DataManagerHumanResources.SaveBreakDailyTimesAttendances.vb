Imports JalriNo.BusinessEntities.Reports.CrystalReports
Partial Public Class DataManagerHumanResources
    Inherits JalriNo.DataAccess.Datasets.DataManagerCommon
    ''' <summary>
    ''' Inserts a break from InTime to OutTime into the stored attendance of the listed employees
    ''' for WorkDate by splitting the existing segment that contains it. Rows for the employee and
    ''' date are counted, and the count picks the case: one row, three rows, or two or four and
    ''' more. Each case writes a work row before the break (Type 0), the break row (Type 1 with a
    ''' BreakSequenceNumber) and a work row after it, then deletes the row they replace. All changes
    ''' share one transaction, so the result is True only when the loop ends without an exception.
    ''' </summary>
    Function SaveBreakEmployeesDailyTimesAttendances(ByVal WorkDate As Date, ByVal EmployeeIds() As String _
                                             , ByVal InTime As Date, _
                                             ByVal OutTime As Date _
                                             , ByVal Name() As String, _
                                             ByVal LastName() As String, _
                                             ByVal Comments As String) As Boolean
        ' The connection is created here but opened inside the Try, so a failure to open is caught
        ' and turned into False.
        Dim Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        ' Left unassigned until BeginTransaction; the Catch and Finally test it for Nothing
        ' because Open can fail before it is set.
        Dim Transaction As SqlClient.SqlTransaction
        ' Stays False unless Commit is reached; the Catch also sets it explicitly.
        Dim Success As Boolean

        Dim StartTF As Date
        ' Start of the existing Type 1 row in the three-row case; a new break placed before that
        ' break must end by this time.
        Dim StartTF1 As Date
        ' Type is the code written on the work rows around a break; TypeBreak is written on the
        ' break row, and the lookups filter on "Type= 1" to find existing breaks.
        Dim Type As Integer
        Dim TypeBreak As Integer
        Dim LunckBreak As Integer
        Dim i As Integer
        ' Identifier of the row deleted in the one-row case.
        Dim DAId As Integer
        ' The value from GetNextID goes into BreakSequenceNumber of the break row only; work rows
        ' get NULL.
        Dim BreakNumber As Integer

        Dim Start, Custom, Fixed As Date
        Dim EndTF, FinishI, InitialP, FinishF1 As Date
        ' Nullable so the lookups in the multi-row case can record "no such break" as Nothing.
        ' Depending on the path, Permisson holds the start of the next break at or after OutTime,
        ' or the start of the break ending at FinishIP.
        Dim Permisson As Nullable(Of Date)
        Dim InitialE, FinishE As Date
        Dim BreakInitial As Date
        Dim BreakFinal As Date
        ' numero is the row count for the employee and date, and it selects the case below.
        Dim numero, numero2 As Integer
        ' Same nullable pattern: StartIP, FinishIP and FinishP hold the boundaries of breaks found
        ' around the new one, or Nothing when no break matches.
        Dim StartIP, FinishIP, FinishP As Nullable(Of Date)
        ' WorkDate is formatted once as yyyyMMdd HH:mm:ss with the invariant culture, so the
        ' literal in every query and insert is the same whatever the thread's culture; a midnight
        ' WorkDate gives eight date digits followed by 00:00:00.
        Dim WorkDateText As String = WorkDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Try
            Connection.Open()
            ' Every command below is attached to this transaction, so all inserts and deletes for
            ' all employees commit or roll back together.
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            ' Constant type codes written to the Type column for work rows and the break row.
            Type = 0
            TypeBreak = 1

            ' The arrays are cloned before their elements are rewritten below, so the caller's
            ' arrays keep their original text. A Nothing array fails here, inside the Try, and the
            ' call returns False.
            Name = CType(Name.Clone(), String())
            LastName = CType(LastName.Clone(), String())
            EmployeeIds = CType(EmployeeIds.Clone(), String())
            ' Nothing becomes an empty string, and single quotes are doubled so the text can sit
            ' inside a quoted SQL literal.
            Comments = If(Comments, "").Replace("'", "''")

            ' Indices run from 0 to one less than the upper bound of EmployeeIds. Name and
            ' LastName are read at the same index, so each needs at least that many elements, or
            ' the index error rolls everything back.
            For i = 0 To EmployeeIds.GetUpperBound(0) - 1
                ' The id is round-tripped through Long so that only numeric text reaches the SQL;
                ' "0042" becomes "42", and non-numeric or out-of-range text throws, which makes
                ' the call return False.
                EmployeeIds(i) = CLng(EmployeeIds(i)).ToString()
                Name(i) = If(Name(i), "").Replace("'", "''")
                LastName(i) = If(LastName(i), "").Replace("'", "''")
                ' Count of rows already recorded for this employee and date; the branches below
                ' are chosen by this number.
                Command.CommandText = "SELECT COUNT(*) FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "'"
                numero = Command.ExecuteScalar
                ' An employee with no rows for the date is skipped without error, and nothing is
                ' inserted for them.
                If numero = 0 Then Continue For

                ' Earliest start of the day; used as the start of the first new work row when the
                ' break falls in the first segment.
                Command.CommandText = "SELECT MIN(Start) AS Start FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "'"
                InitialP = Command.ExecuteScalar
                ' Cut to the minute before it is compared with InTime and written back, so a start
                ' of 08:00:30 becomes 08:00:00.
                InitialP = TruncateToMinute(InitialP)

                ' Latest finish of the day, cut to the minute. The break must end before it in the
                ' one-row case. The between-two-breaks path overwrites it with the later break's
                ' finish.
                Command.CommandText = "SELECT  MAX(Finish) AS Finish  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "'"
                FinishF1 = Command.ExecuteScalar
                FinishF1 = TruncateToMinute(FinishF1)

                ' One row: the whole day is a single segment, and it is split into three.
                If numero = 1 Then
                    ' The comparisons are strict, so a break starting exactly at the day's start
                    ' or ending exactly at its end is rejected. Example: a row 08:00–17:00 with a
                    ' break 12:00–12:30 passes and produces 08:00–12:00 work, 12:00–12:30 break
                    ' and 12:30–17:00 work.
                    If InTime > InitialP And OutTime < FinishF1 Then

                        ' First piece: work from the day's start to the break's start.
                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & InitialP.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= Type.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        ' The NULL sequence number marks this as a work row; only the break row
                        ' below receives a number.
                        Command.CommandText &= "NULL)"
                        Command.ExecuteNonQuery()

                        ' The number comes from GetNextID over BreakSequenceNumber of this table.
                        ' It is fetched after the first work row is inserted and is given the same
                        ' Command, so any query it runs on that command stays inside the open
                        ' transaction.
                        BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        ' The break row is the only one carrying TypeBreak and the sequence
                        ' number.
                        Command.CommandText &= TypeBreak.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= BreakNumber.ToString & ")"
                        Command.ExecuteNonQuery()

                        ' Last piece: work from the break's end to the day's latest finish.
                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & FinishF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= Type.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= "NULL)"
                        Command.ExecuteNonQuery()

                        ' With the three new rows present, the lowest
                        ' EmployeeDailyTimeAttendanceId for the employee and date is taken as the
                        ' original whole-day row. This holds only while the new rows receive
                        ' higher ids than that row.
                        Command.CommandText = "SELECT  MIN(EmployeeDailyTimeAttendanceId) FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "'"
                        DAId = Command.ExecuteScalar()
                        ' This branch deletes by id, while the other branches find the replaced
                        ' row by its Start and Finish.
                        Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE EmployeeDailyTimeAttendanceId = " & DAId.ToString & ""
                        Command.ExecuteNonQuery()
                    Else
                        ' Thrown inside the transaction. The outer Catch rolls back the changes
                        ' for all employees and the method returns False, so this message never
                        ' reaches the caller.
                        Throw New Exception("Error saving breaks")
                    End If
                ElseIf numero = 3 Then
                    ' Three rows: one Type 1 row is read as the existing break, and the new break
                    ' may go either before it or after it.
                    Command.CommandText = " SELECT  MAX(Start) AS Start  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Type= 0"
                    StartTF = Command.ExecuteScalar()
                    StartTF = TruncateToMinute(StartTF)

                    ' ExecuteScalar returns the first column of the first row, so if several Type
                    ' 1 rows exist, the first one returned is used.
                    Command.CommandText = " SELECT Start  FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Type= 1"
                    StartTF1 = Command.ExecuteScalar()
                    StartTF1 = TruncateToMinute(StartTF1)

                    ' Finish of the existing break; a new break placed after it must start at or
                    ' after this time.
                    Command.CommandText = " SELECT Finish FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Type= 1"
                    FinishE = Command.ExecuteScalar()
                    FinishE = TruncateToMinute(FinishE)

                    ' Before the existing break: the new break must start after the day's start
                    ' and end no later than the existing break's start. Example: rows 08:00–12:00,
                    ' 12:00–13:00 (Type 1) and 13:00–17:00 with a new break 10:00–10:15 produce
                    ' 08:00–10:00, 10:00–10:15 and 10:15–12:00, and the 08:00–12:00 row is
                    ' removed.
                    If InTime <= StartTF1 And OutTime <= StartTF1 And InTime > InitialP Then
                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & InitialP.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= Type.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= "NULL)"
                        Command.ExecuteNonQuery()

                        ' As in the one-row case, the sequence number is fetched between the first
                        ' work row and the break row.
                        BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= TypeBreak.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= BreakNumber.ToString & ")"
                        Command.ExecuteNonQuery()

                        ' Work from the new break's end up to the existing break's start, filling
                        ' the rest of the removed morning row.
                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & StartTF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= Type.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= "NULL)"
                        Command.ExecuteNonQuery()

                        ' The replaced row is matched by its exact Start and Finish, built from
                        ' the minute-cut values, plus employee and date; Type is not part of the
                        ' match.
                        Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE Start = '" & InitialP.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And Finish = '" & StartTF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And EmployeeId= " & EmployeeIds(i).ToString & " AND WorkDate = '" & WorkDateText & "'"
                        Command.ExecuteNonQuery()

                    ElseIf InTime >= FinishE And OutTime >= FinishE And OutTime < FinishF1 Then


                        ' After the existing break: the new break must start and end at or after
                        ' that break's finish and end before the day's last finish. With the same
                        ' rows and a break 15:00–15:10, this writes 13:00–15:00, 15:00–15:10 and
                        ' 15:10–17:00 and removes 13:00–17:00.
                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & FinishE.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= Type.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= "NULL)"
                        Command.ExecuteNonQuery()

                        ' Fetched at the same point in the sequence as in the other branches.
                        BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= TypeBreak.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= BreakNumber.ToString & ")"
                        Command.ExecuteNonQuery()


                        ' Work from the new break's end to the day's last finish.
                        Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                        Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                        Command.CommandText &= " VALUES ( "
                        Command.CommandText &= EmployeeIds(i).ToString & ", "
                        Command.CommandText &= "'" & Name(i) & " ',"
                        Command.CommandText &= "'" & LastName(i) & " ',"
                        Command.CommandText &= "'" & WorkDateText & " ',"
                        Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= "'" & FinishF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                        Command.CommandText &= Type.ToString & " ,"
                        Command.CommandText &= "'" & Comments & "', "
                        Command.CommandText &= "NULL)"
                        Command.ExecuteNonQuery()

                        ' Removes the afternoon work row that ran from the existing break's end to
                        ' the day's end.
                        Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE Start = '" & FinishE.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And Finish = '" & FinishF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And EmployeeId= " & EmployeeIds(i).ToString & " AND WorkDate = '" & WorkDateText & "'"
                        Command.ExecuteNonQuery()
                    Else
                        ' Neither side fits, for example a break that overlaps the existing one,
                        ' so the whole call fails.
                        Throw New Exception("Error saving breaks")
                    End If
                ElseIf numero = 2 Or numero >= 4 Then
                    ' Two rows, or four and more: the new break is placed by the existing breaks
                    ' around it instead of by a fixed layout. The first lookup finds the latest
                    ' break starting at or before OutTime.
                    Try
                        Command.CommandText = " SELECT MAX(Start) AS Start FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Start <= '" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                        StartIP = Command.ExecuteScalar()
                        StartIP = TruncateToMinute(StartIP.Value)
                    Catch ex As Exception
                        ' Any failure in the lookup, including when no break matches, leaves
                        ' StartIP as Nothing instead of ending the call.
                        StartIP = Nothing
                    End Try
                    Try
                        ' Earliest break starting at or after OutTime, which is the next break
                        ' once the new one is over.
                        Command.CommandText = " SELECT MIN(Start) AS Start FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Start >= '" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                        Permisson = Command.ExecuteScalar()
                        Permisson = TruncateToMinute(Permisson.Value)
                    Catch ex As Exception
                        ' As above, a failed or empty lookup leaves Permisson as Nothing.
                        Permisson = Nothing
                    End Try

                    ' When both are found, the new break sits in the work segment between those
                    ' two breaks. `And` evaluates both sides, and reading HasValue has no side
                    ' effects.
                    If StartIP.HasValue And Permisson.HasValue Then
                        ' Finish of the earlier break, which is the start of the work segment to
                        ' be split.
                        Command.CommandText = " SELECT Finish FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Start = '" & StartIP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                        FinishIP = Command.ExecuteScalar()
                        FinishIP = TruncateToMinute(FinishIP.Value)
                        ' FinishF1 is reused for the later break's finish and replaces the day's
                        ' latest finish read above.
                        Command.CommandText = " SELECT Finish FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Start = '" & Permisson.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                        FinishF1 = Command.ExecuteScalar()
                        FinishF1 = TruncateToMinute(FinishF1)
                        ' Example: breaks 10:00–10:15 and 13:00–14:00 with a new break 11:30–11:45
                        ' give StartIP 10:00, Permisson 13:00, FinishIP 10:15 and FinishF1 14:00.
                        ' Since 11:45 lies between 10:15 and 14:00, the rows 10:15–11:30,
                        ' 11:30–11:45 and 11:45–13:00 are written and 10:15–13:00 is removed.
                        If OutTime >= FinishIP AndAlso OutTime <= FinishF1 Then
                            ' Work from the earlier break's end to the new break's start.
                            Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                            Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                            Command.CommandText &= " VALUES ( "
                            Command.CommandText &= EmployeeIds(i).ToString & ", "
                            Command.CommandText &= "'" & Name(i) & " ',"
                            Command.CommandText &= "'" & LastName(i) & " ',"
                            Command.CommandText &= "'" & WorkDateText & " ',"
                            Command.CommandText &= "'" & FinishIP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                            Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                            Command.CommandText &= Type.ToString & " ,"
                            Command.CommandText &= "'" & Comments & "', "
                            Command.CommandText &= "NULL)"
                            Command.ExecuteNonQuery()

                            BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                            Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                            Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                            Command.CommandText &= " VALUES ( "
                            Command.CommandText &= EmployeeIds(i).ToString & ", "
                            Command.CommandText &= "'" & Name(i) & " ',"
                            Command.CommandText &= "'" & LastName(i) & " ',"
                            Command.CommandText &= "'" & WorkDateText & " ',"
                            Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                            Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                            Command.CommandText &= TypeBreak.ToString & " ,"
                            Command.CommandText &= "'" & Comments & "', "
                            Command.CommandText &= BreakNumber.ToString & ")"
                            Command.ExecuteNonQuery()

                            ' Work from the new break's end up to the next break's start.
                            Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                            Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                            Command.CommandText &= " VALUES ( "
                            Command.CommandText &= EmployeeIds(i).ToString & ", "
                            Command.CommandText &= "'" & Name(i) & " ',"
                            Command.CommandText &= "'" & LastName(i) & " ',"
                            Command.CommandText &= "'" & WorkDateText & " ',"
                            Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                            Command.CommandText &= "'" & Permisson.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                            Command.CommandText &= Type.ToString & " ,"
                            Command.CommandText &= "'" & Comments & "', "
                            Command.CommandText &= "NULL)"
                            Command.ExecuteNonQuery()

                            ' Removes the work row that spanned from the earlier break's end to
                            ' the later break's start.
                            Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE Start = '" & FinishIP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And Finish = '" & Permisson.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And EmployeeId= " & EmployeeIds(i).ToString & " AND WorkDate = '" & WorkDateText & "'"
                            Command.ExecuteNonQuery()
                        Else
                            ' OutTime lies outside the surrounding breaks, so everything is rolled
                            ' back.
                            Throw New Exception("Error saving breaks")
                        End If
                    Else

                        ' At most one neighbour was found on the OutTime side, so the lookups now
                        ' work from InTime. FinishP is the earliest break finish at or after
                        ' InTime.
                        Try
                            Command.CommandText = " SELECT MIN(Finish) AS Finish FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Finish >= '" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                            FinishP = Command.ExecuteScalar()
                            FinishP = TruncateToMinute(FinishP.Value)
                        Catch ex As Exception
                            ' A failed or empty lookup leaves FinishP as Nothing.
                            FinishP = Nothing
                        End Try

                        Try
                            ' Latest break finish at or before InTime, which is the end of the
                            ' break just before the new one.
                            Command.CommandText = " SELECT MAX(Finish) AS Finish FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Finish <= '" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                            FinishIP = Command.ExecuteScalar()
                            FinishIP = TruncateToMinute(FinishIP.Value)
                        Catch ex As Exception
                            FinishIP = Nothing
                        End Try

                        ' Both found: the break before InTime ends at FinishIP and the one after
                        ' it ends at FinishP. Their starts are read next.
                        If FinishP.HasValue And FinishIP.HasValue Then

                            ' Start of the break ending at FinishP, which becomes the end of the
                            ' second new work row.
                            Command.CommandText _
                            = " SELECT Start FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Finish = '" & FinishP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                            StartIP = Command.ExecuteScalar()
                            StartIP = TruncateToMinute(StartIP.Value)

                            Command.CommandText = " SELECT Start FROM tblEmployeesDailyTimeAttendances WHERE EmployeeId= " & EmployeeIds(i).ToString & " AND  WorkDate = '" & WorkDateText & "' AND Finish = '" & FinishIP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Type= 1"
                            ' Permisson now holds the start of the break ending at FinishIP, not
                            ' the next-break start it held above.
                            Permisson = Command.ExecuteScalar()
                            Permisson = TruncateToMinute(Permisson.Value)

                            ' The work segment to split runs from the earlier break's end to the
                            ' later break's start.
                            BreakInitial = FinishIP.Value
                            BreakFinal = StartIP.Value

                            ' InTime must fall between the start of the earlier break and the
                            ' start of the later one.
                            If InTime <= StartIP AndAlso InTime >= Permisson Then
                                ' Work from the earlier break's end to InTime.
                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & BreakInitial.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= Type.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= "NULL)"
                                Command.ExecuteNonQuery()


                                BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= TypeBreak.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= BreakNumber.ToString & ")"
                                Command.ExecuteNonQuery()

                                ' Work from OutTime to the later break's start.
                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & BreakFinal.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= Type.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= "NULL)"
                                Command.ExecuteNonQuery()

                                ' Deletes the work row that ran from BreakInitial to BreakFinal.
                                Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE Start = '" & BreakInitial.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And Finish = '" & BreakFinal.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And EmployeeId= " & EmployeeIds(i).ToString & " AND WorkDate = '" & WorkDateText & "'"
                                Command.ExecuteNonQuery()
                            Else
                                Throw New Exception("Error saving breaks")
                            End If
                        Else
                            ' Neither pair is complete. The first case writes work from the day's
                            ' first start, and the second writes work up to the day's last finish;
                            ' FinishF1 here is still the day's latest finish. Example for the
                            ' first case: rows 08:00–12:00 work and 12:00–13:00 break with a new
                            ' break 10:00–10:15 give StartIP and FinishIP Nothing, Permisson 12:00
                            ' and FinishP 13:00. The rows 08:00–10:00, 10:00–10:15 and 10:15–12:00
                            ' are written and 08:00–12:00 is removed.
                            If InTime > InitialP AndAlso OutTime < FinishF1 AndAlso Permisson.HasValue And FinishP.HasValue Then
                                ' Work from the day's first start to InTime.
                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & InitialP.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= Type.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= "NULL)"
                                Command.ExecuteNonQuery()

                                BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= TypeBreak.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= BreakNumber.ToString & ")"
                                Command.ExecuteNonQuery()

                                ' Work from OutTime up to the next break's start.
                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & Permisson.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= Type.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= "NULL)"
                                Command.ExecuteNonQuery()

                                ' Removes the first work row, which ran from the day's start to
                                ' the next break's start.
                                Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE Start = '" & InitialP.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And Finish = '" & Permisson.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And EmployeeId= " & EmployeeIds(i).ToString & " AND WorkDate = '" & WorkDateText & "'"
                                Command.ExecuteNonQuery()

                            ElseIf InTime > InitialP AndAlso OutTime < FinishF1 AndAlso StartIP.HasValue And FinishIP.HasValue Then
                                ' Second case: a break precedes the new one and none follows it.
                                ' Example: rows 12:00–13:00 break and 13:00–17:00 work with a new
                                ' break 15:00–15:15 give StartIP 12:00 and FinishIP 13:00, with
                                ' Permisson and FinishP Nothing. The rows 13:00–15:00, 15:00–15:15
                                ' and 15:15–17:00 are written and 13:00–17:00 is removed.
                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & FinishIP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= Type.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= "NULL)"
                                Command.ExecuteNonQuery()

                                BreakNumber = GetNextID("tblEmployeesDailyTimeAttendances", "BreakSequenceNumber", Command)

                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments, BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & InTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= TypeBreak.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= BreakNumber.ToString & ")"
                                Command.ExecuteNonQuery()

                                ' Work from OutTime to the day's last finish.
                                Command.CommandText = " INSERT INTO tblEmployeesDailyTimeAttendances "
                                Command.CommandText &= " ( EmployeeId, Name, LastName, WorkDate, Start, Finish, Type, Comments,BreakSequenceNumber) "
                                Command.CommandText &= " VALUES ( "
                                Command.CommandText &= EmployeeIds(i).ToString & ", "
                                Command.CommandText &= "'" & Name(i) & " ',"
                                Command.CommandText &= "'" & LastName(i) & " ',"
                                Command.CommandText &= "'" & WorkDateText & " ',"
                                Command.CommandText &= "'" & OutTime.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= "'" & FinishF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ',"
                                Command.CommandText &= Type.ToString & " ,"
                                Command.CommandText &= "'" & Comments & "', "
                                Command.CommandText &= "NULL)"
                                Command.ExecuteNonQuery()

                                ' Removes the last work row, which ran from the earlier break's
                                ' end to the day's last finish.
                                Command.CommandText = " DELETE FROM tblEmployeesDailyTimeAttendances WHERE Start = '" & FinishIP.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And Finish = '" & FinishF1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' And EmployeeId= " & EmployeeIds(i).ToString & " AND WorkDate = '" & WorkDateText & "'"
                                Command.ExecuteNonQuery()

                            Else
                                ' No layout fits, so the transaction is rolled back through the
                                ' outer Catch.
                                Throw New Exception("Error saving breaks")
                            End If

                        End If
                    End If
                End If
            Next
            ' Reached only after the loop finishes without an exception, so changes for earlier
            ' employees are never committed on their own.
            Transaction.Commit()
            Success = True
        Catch ex As Exception
            ' The rollback undoes every insert and delete made for any employee in this call.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Success = False
        Finally
            ' Runs on both paths; closing a connection that never opened does nothing.
            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try
        ' True only after the commit succeeded.
        Return Success
    End Function

    ''' <summary>
    ''' Drops seconds and smaller parts so that database times are compared and stored as whole
    ''' minutes, keeping the original Kind.
    ''' </summary>
    Private Function TruncateToMinute(ByVal Value As Date) As Date
        ' Subtracting Ticks Mod TicksPerMinute removes the part below a minute: 10:15:42.5 becomes
        ' 10:15:00, and a value already on a whole minute is unchanged.
        Return New Date(Value.Ticks - Value.Ticks Mod TimeSpan.TicksPerMinute, Value.Kind)
    End Function

End Class
