' Reads and writes a customer-group calendar of weeks (tblCustomerGroupsCalendar, with Year,
' Period, PeriodWeek, PeriodId, DateFrom and DateTo), along with the retail prices, product items,
' stores, storage zones and daily sales projections tied to it. Most read methods build a SELECT
' string, append integer filters as text, and hand it to GetDataTable or FillDataTable from
' DataManagerCommon; dates and some strings go as SqlParameters instead. Comma-separated id lists
' from callers pass through ToIntegerList, and sort input passes through ToCalendarSortColumn and
' ToSortDirection, before it joins the SQL text. Scalar and write methods open their own
' SqlConnection from _connectionString, close and dispose it in Finally, and turn an exception
' into a fallback return value (Nothing, "" or False) instead of throwing. The price save runs its
' delete and inserts in one transaction; the storage-zone save does not.
Imports System
Imports System.Collections.Generic
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports System.Data
Imports JalriNo.DataAccess

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns one group's weeks whose DateFrom lies between DateFrom and the end of DateTo, sorted
    ''' by a column the caller names. A CustomerGroupId of -1 throws before any query runs, and an
    ''' unknown sort column or mode throws ArgumentException.
    ''' </summary>
    Public Function GetCustomerGroupsCalendar(ByVal CustomerGroupId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim sqlComm As String = " SELECT * FROM tblCustomerGroupsCalendar "
        ' The -1 check also keeps the SQL valid: every later clause starts with AND and needs this
        ' WHERE in front of it.
        If CustomerGroupId <> -1 Then
            sqlComm &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            Throw New Exception("Error: There is not defined a customer group.")
        End If
        ' Only DateFrom is tested, so a week is returned when it starts within the range. The
        ' dates go as typed parameters, so the server's date format does not matter.
        sqlComm &= " AND DateFrom >= @DateFrom"
        sqlComm &= " AND DateFrom <= @DateTo"
        ' Only the two validators produce this text. For example, SortBy "[Year]" and SortMode
        ' "desc" give " ORDER BY [Year] DESC". ToCalendarSortColumn runs its own schema query
        ' here, before the main query.
        sqlComm &= " ORDER BY " & ToCalendarSortColumn(SortBy) & " " & ToSortDirection(SortMode)

        ' The upper bound is DateTo's date at 23:59, whatever time DateTo carried. A week starting
        ' at 23:59 on that day is included, but one starting later in that last minute is not.
        Return FillDataTable(sqlComm, New SqlParameter("@DateFrom", DateFrom.Date), New SqlParameter("@DateTo", DateTo.Date.AddMinutes(23 * 60 + 59)))
    End Function

    ''' <summary>
    ''' Ids such as " 4, 07,9" become "4,7,9" inside IN (...). An empty string or any non-integer
    ''' entry makes ToIntegerList throw, so no query is sent.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarById(ByVal SelectedCustomerGroupCalendarIds As String) As System.Data.DataTable
        Dim sqlComm As String = "  SELECT * FROM tblCustomerGroupsCalendar"
        sqlComm &= " WHERE CustomerGroupCalendarId IN (" & ToIntegerList(SelectedCustomerGroupCalendarIds) & ")"

        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Parses each comma-separated entry as an integer and writes it back in invariant form, so the
    ''' result holds only digits, minus signs and commas. For example, " 4, 07 ,-3" gives "4,7,-3".
    ''' An empty entry or a non-number throws FormatException, a value outside Integer's range
    ''' throws OverflowException, and a null Ids throws on Split.
    ''' </summary>
    Private Shared Function ToIntegerList(ByVal Ids As String) As String
        Dim parts As String() = Ids.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Integer.Parse(parts(i).Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Accepts a sort column only when tblCustomerGroupsCalendar really has it. One surrounding
    ''' pair of brackets is stripped first, so "[PeriodId]" and "PeriodId" both pass. A lone "[" is
    ''' left as it is, and a null SortBy throws on Trim.
    ''' </summary>
    Private Function ToCalendarSortColumn(ByVal SortBy As String) As String
        Dim name As String = SortBy.Trim()
        If name.Length > 1 AndAlso name.StartsWith("[") AndAlso name.EndsWith("]") Then
            name = name.Substring(1, name.Length - 2)
        End If
        ' TOP 0 returns no rows but still carries the table's full column set, which is all the
        ' check needs. DataColumnCollection.Contains ignores case, so "periodid" passes and keeps
        ' the caller's casing.
        Dim schema As DataTable = GetDataTable("SELECT TOP 0 * FROM tblCustomerGroupsCalendar")
        If Not schema.Columns.Contains(name) Then
            Throw New ArgumentException("Unknown sort column.", "SortBy")
        End If
        ' Brackets go back on, and any "]" inside is doubled so the name stays one quoted
        ' identifier.
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Maps a sort mode to "", "ASC" or "DESC". Null or blank input gives "", which leaves the
    ''' server's default ascending order. " desc " gives "DESC", and any other text throws
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function ToSortDirection(ByVal SortMode As String) As String
        Dim mode As String = If(SortMode, "").Trim().ToUpperInvariant()
        If mode <> "" AndAlso mode <> "ASC" AndAlso mode <> "DESC" Then
            Throw New ArgumentException("Unknown sort mode.", "SortMode")
        End If
        Return mode
    End Function

    ''' <summary>
    ''' Returns one group's weeks that ended before midnight at the start of DateTo's day, newest
    ''' PeriodId first. A week whose DateTo falls on that day, at any time from midnight on, is left
    ''' out. -1 for the group throws.
    ''' </summary>
    Public Function GetCustomerGroupsCalendar(ByVal CustomerGroupId As Integer, ByVal DateTo As Date) As System.Data.DataTable
        Dim sqlComm As String = " SELECT * FROM tblCustomerGroupsCalendar"
        If CustomerGroupId <> -1 Then
            sqlComm &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            Throw New Exception("Error: There is not defined a customer group.")
        End If
        sqlComm &= " AND DateTo < @DateTo "
        sqlComm &= " ORDER BY PeriodId DESC "

        Return FillDataTable(sqlComm, New SqlParameter("@DateTo", DateTo.Date))
    End Function

    ''' <summary>
    ''' Requires both a group and a year (-1 for either throws) and returns that year's weeks in
    ''' calendar order: by Period, then by PeriodWeek.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarByYear(ByVal CustomerGroupId As Integer, ByVal Year As Integer) As System.Data.DataTable
        Dim sqlComm As String = " SELECT * FROM tblCustomerGroupsCalendar "
        If CustomerGroupId <> -1 Then
            sqlComm &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            Throw New Exception("Error: There is not defined a customer group.")
        End If
        If Year <> -1 Then
            sqlComm &= " AND Year = " & Year.ToString
        Else
            Throw New Exception("Error: There is not defined a year.")
        End If
        sqlComm &= " ORDER BY [Year] ASC, Period ASC, PeriodWeek ASC "

        Return GetDataTable(sqlComm)
    End Function
    ''' <summary>
    ''' Returns a group's weeks for a year, newest period and week first. Period -1 drops the period
    ''' filter, and Week Nothing or -1 drops the week filter. The added Caption column zero-pads
    ''' Period and PeriodWeek to two digits and appends DateTo as month/day/year without padding.
    ''' For example, Period 3 and PeriodWeek 2 ending on March 7 give "03 - 02 [3/7/" followed by
    ''' the year and "]".
    ''' </summary>
    Public Function GetCustomerGroupsCalendarByYearAndPeriod(ByVal CustomerGroupId As Integer, ByVal Year As Integer, ByVal Period As Integer, ByVal Week? As Integer) As System.Data.DataTable
        Dim sqlComm As String = " SELECT tblCustomerGroupsCalendar.*,  Caption = ( (REPLICATE('0', 2 - LEN(Period)) + CONVERT(varchar,Period)) + ' - ' +  (REPLICATE('0', 2 - LEN(PeriodWeek)) + CONVERT(varchar,PeriodWeek)) + ' [' +  CAST(MONTH(DateTo) AS varchar) + '/' + CAST(DAY(DateTo) AS varchar) + '/' + CAST(YEAR(DateTo) AS varchar) + ']' )  FROM tblCustomerGroupsCalendar "
        If CustomerGroupId <> -1 Then
            sqlComm &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            Throw New Exception("Error: There is not defined a customer group.")
        End If
        If Year <> -1 Then
            sqlComm &= " AND Year = " & Year.ToString
        Else
            Throw New Exception("Error: There is not defined a year.")
        End If
        If Period <> -1 Then
            sqlComm &= " AND Period = " & Period.ToString
        End If
        ' A Nothing week and a week of -1 both mean every week of the period.
        If Week.HasValue Then
            If Week.Value <> -1 Then
                sqlComm &= " AND PeriodWeek = " & Week.ToString
            End If
        End If
        sqlComm &= " ORDER BY [Year] ASC, Period DESC, PeriodWeek DESC "

        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Spans all customer groups and has no ORDER BY, so the years come back in whatever order the
    ''' server returns them.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarYears() As System.Data.DataTable
        Dim sqlComm As String = "SELECT DISTINCT Year FROM tblCustomerGroupsCalendar"
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Lists only this group's years, newest first. No -1 check is made here, so -1 simply matches
    ''' no rows.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarYears(ByVal CustomerGroupId As Integer) As System.Data.DataTable
        Dim sqlComm As String = "SELECT DISTINCT Year FROM tblCustomerGroupsCalendar WHERE CustomerGroupId = " & CustomerGroupId.ToString
        sqlComm &= " ORDER BY Year DESC "
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Joins price rows to their calendar weeks and keeps the rows of one group and category. The
    ''' GroupCalendarId argument is compared with the Year column, so it selects every week of that
    ''' year. SELECT * across the join returns the columns of both tables.
    ''' </summary>
    Public Function GetCustomerGroupProductCategoryCalendarData(ByVal CustomerGroupId As Integer, ByVal ProductCategoryId As Integer, ByVal GroupCalendarId As Integer) As System.Data.DataTable
        Dim sqlComm As String = "SELECT * FROM tblCustomerGroupProductCategoryCalendarData "
        sqlComm &= " INNER JOIN tblCustomerGroupsCalendar ON tblCustomerGroupProductCategoryCalendarData.CustomerGroupCalendarId = tblCustomerGroupsCalendar.CustomerGroupCalendarId "
        sqlComm &= " WHERE tblCustomerGroupProductCategoryCalendarData.CustomerGroupId = " & CustomerGroupId.ToString
        sqlComm &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupProductCategoryId = " & ProductCategoryId.ToString
        sqlComm &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupCalendarId IN (SELECT CustomerGroupCalendarId FROM tblCustomerGroupsCalendar WHERE tblCustomerGroupsCalendar.Year=" & GroupCalendarId.ToString & ")"
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Narrows the year's price rows to one item: the CustomerGroupProductCategoryId argument is
    ''' compared with CustomerGroupProductCategoryItemId, and the buyer code is compared as a string
    ''' literal built by FormatSQLString. GroupCalendarId is again compared with Year. A Nothing
    ''' BuyerItemCode throws on ToString before any query runs.
    ''' </summary>
    Public Function GetCustomerGroupProductCategoryCalendarData(ByVal CustomerGroupId As Integer, ByVal ProductCategoryId As Integer, ByVal GroupCalendarId As Integer, ByVal CustomerGroupProductCategoryId As Integer, ByVal BuyerItemCode As String) As System.Data.DataTable
        Dim sqlComm As String = "SELECT * FROM tblCustomerGroupProductCategoryCalendarData"
        sqlComm &= " INNER JOIN tblCustomerGroupsCalendar ON tblCustomerGroupProductCategoryCalendarData.CustomerGroupCalendarId = tblCustomerGroupsCalendar.CustomerGroupCalendarId"
        sqlComm &= " INNER JOIN tblCustomerGroupProductCategoryItems ON tblCustomerGroupProductCategoryCalendarData.CustomerGroupProductCategoryItemId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId"
        sqlComm &= " WHERE tblCustomerGroupProductCategoryCalendarData.CustomerGroupId = " & CustomerGroupId.ToString
        sqlComm &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupProductCategoryId = " & ProductCategoryId.ToString
        sqlComm &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryId.ToString
        sqlComm &= " AND tblCustomerGroupProductCategoryCalendarData.BuyerItemCode = " & DataManagerCommon.FormatSQLString(BuyerItemCode.ToString)
        sqlComm &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupCalendarId IN (SELECT CustomerGroupCalendarId FROM tblCustomerGroupsCalendar WHERE tblCustomerGroupsCalendar.Year=" & GroupCalendarId.ToString & ")"
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Replaces one item's prices for one year. It deletes the rows for the group, category, item
    ''' and buyer code in that year's weeks (CustomerGroupCalendarId is compared with Year), then
    ''' inserts one row per entry of CustomerGroupCalendarIds, paired by index with RetailPrices.
    ''' Any failure rolls the whole change back and returns False. An empty id list only deletes and
    ''' still returns True. Extra prices beyond the id count are ignored, and too few prices throw
    ''' and roll back.
    ''' </summary>
    Public Function SaveCustomerGroupProductCategoryCalendarData(ByVal CustomerGroupId As Integer, ByVal CustomerGroupProductCategoryId As Integer, ByVal CustomerGroupCalendarId As Integer, ByVal CustomerGroupCalendarIds As List(Of Integer), ByVal RetailPrices As List(Of Decimal), ByVal CustomerGroupProductCategoryItemId As Integer, ByVal BuyerItemCode As String) As Boolean
        Dim sqlComm As String
        Dim sqlDelete As String
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand
        Dim Result As Boolean
        ' tr stays Nothing until BeginTransaction succeeds, so the Catch rolls back only when a
        ' transaction exists. A failed Open leaves tr Nothing.
        Dim tr As SqlTransaction = Nothing
        Try
            cn.Open()
            cm.Connection = cn
            tr = cn.BeginTransaction()
            cm.Transaction = tr
            ' The one @BuyerItemCode parameter is never cleared, so the delete and every insert
            ' reuse it on the shared command.
            cm.Parameters.AddWithValue("@BuyerItemCode", BuyerItemCode.ToString)

            'Delete all pricing
            sqlDelete = "DELETE FROM tblCustomerGroupProductCategoryCalendarData "
            sqlDelete &= "WHERE tblCustomerGroupProductCategoryCalendarData.CustomerGroupId = " & CustomerGroupId.ToString
            sqlDelete &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupProductCategoryId =" & CustomerGroupProductCategoryId.ToString
            sqlDelete &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupProductCategoryItemId =" & CustomerGroupProductCategoryItemId.ToString
            sqlDelete &= " AND tblCustomerGroupProductCategoryCalendarData.BuyerItemCode =@BuyerItemCode"
            sqlDelete &= " AND tblCustomerGroupProductCategoryCalendarData.CustomerGroupCalendarId IN (SELECT CustomerGroupCalendarId FROM tblCustomerGroupsCalendar WHERE tblCustomerGroupsCalendar.Year=" & CustomerGroupCalendarId.ToString & ")"
            cm.CommandText = sqlDelete
            ' The delete runs inside the transaction, so rows it removes come back if a later
            ' insert fails.
            cm.ExecuteNonQuery()

            ' x indexes both lists. For example, ids {41, 42} with prices {9.99, 10.5} insert two
            ' rows: week 41 at 9.99 and week 42 at 10.5.
            For x As Integer = 0 To CustomerGroupCalendarIds.Count - 1
                ' The price is written with the invariant culture, so 12.5 stays 12.5 under a
                ' comma culture.
                sqlComm = "INSERT INTO tblCustomerGroupProductCategoryCalendarData (CustomerGroupId, CustomerGroupProductCategoryId, CustomerGroupCalendarId, RetailPrice, CustomerGroupProductCategoryItemId, BuyerItemCode) VALUES (" & CustomerGroupId.ToString & "," & CustomerGroupProductCategoryId.ToString & "," & CustomerGroupCalendarIds(x).ToString & ", " & RetailPrices(x).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & CustomerGroupProductCategoryItemId.ToString & ", @BuyerItemCode)"
                cm.CommandText = sqlComm
                cm.ExecuteNonQuery()
            Next
            ' The commit comes only after every insert has succeeded; until then, nothing is
            ' visible to other connections.
            tr.Commit()
            Result = True
        Catch ex As Exception
            If tr IsNot Nothing Then
                Try
                    ' The rollback has its own Try so that a failure there, for example on a
                    ' broken connection, cannot escape the method; the result is False either way.
                    tr.Rollback()
                Catch
                End Try
            End If
            Result = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns a group's items in one category. CodeBuyerItem joins the item id and buyer code with
    ''' a hyphen, so item 12 with code "A7" gives "12-A7".
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItems(ByVal CustomerGroupId As Integer, ByVal CustomerGroupProductCategoryId As Integer) As System.Data.DataTable
        Dim sqlComm = "SELECT tblCustomerGroupProductCategoryItems.*, CAST(CustomerGroupProductCategoryItemId as VARCHAR) + '-' + BuyerItemCode AS CodeBuyerItem FROM tblCustomerGroupProductCategoryItems " & _
        " WHERE CustomerGroupId =" & CustomerGroupId.ToString & " AND CustomerGroupProductCategoryId = " & CustomerGroupProductCategoryId.ToString
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Spans all groups for the given year and returns each period once, newest first, with a
    ''' two-digit caption: Period 4 gives "04".
    ''' </summary>
    Public Function GetCustomerGroupsCalendarPeriods(ByVal Year As Integer) As System.Data.DataTable
        Dim sqlComm As String = "SELECT DISTINCT Period, (REPLICATE('0', 2 - LEN(Period)) + CONVERT(varchar,Period)) AS PeriodCaption "
        sqlComm &= " FROM tblCustomerGroupsCalendar WHERE Year = " & Year.ToString
        sqlComm &= " ORDER BY Period DESC "
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Lists each YearWeek of the year once, across all groups, with a two-digit caption (9 gives
    ''' "09"). There is no ORDER BY.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarWeeks(ByVal Year As Integer) As System.Data.DataTable
        Dim sqlComm As String = "SELECT DISTINCT YearWeek, (REPLICATE('0', 2 - LEN(YearWeek)) + CONVERT(varchar,YearWeek)) AS WeekCaption "
        sqlComm &= " FROM tblCustomerGroupsCalendar WHERE Year = " & Year.ToString
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Selects the weeks used for a consensus view, across all groups. The OR criteria cover the
    ''' whole given period, the whole previous period, and the last two weeks (the highest
    ''' PeriodWeek and the one before it) of the period before that. Stepping back from Period 1
    ''' wraps to Period 13 of the prior year. For example, Year Y Period 2 gives (2,Y), (1,Y) and
    ''' (13,Y-1); Period 1 gives (1,Y), (13,Y-1) and (12,Y-1).
    ''' </summary>
    Public Function GetCustomerGroupsCalendarWeeksForConsensus(ByVal Year As Integer, ByVal Period As Integer) As System.Data.DataTable
        Dim sqlCriteria As String = ""

        '
        ' Current Period Filter
        '
        sqlCriteria = "(Period = " & Period.ToString & " AND Year = " & Year.ToString & ") OR "
        '
        ' Period -1, for Last Year And Last Week
        '
        If Period > 1 Then
            ' Period and Year are overwritten in place, so the second step-back counts from the
            ' period already reached here.
            Period = Period - 1
        Else
            Period = 13
            Year = Year - 1
        End If
        sqlCriteria &= "(Period = " & Period.ToString & " AND Year = " & Year.ToString & ") OR "
        '
        ' Period -1, for Last Year And Last Week
        '
        If Period > 1 Then
            Period = Period - 1
        Else
            Period = 13
            Year = Year - 1
        End If

        sqlCriteria &= "(Period = " & Period.ToString & " AND Year = " & Year.ToString

        ' The MAX(PeriodWeek) subqueries have no group filter, so they take the highest week
        ' number any group has in that period.
        sqlCriteria &= " AND PeriodWeek IN((SELECT MAX(PeriodWeek) From tblCustomerGroupsCalendar WHERE (Period = " & Period.ToString & " AND Year = " & Year.ToString & "))"
        sqlCriteria &= ",(SELECT MAX(PeriodWeek)-1 From tblCustomerGroupsCalendar WHERE (Period = " & Period.ToString & " AND Year = " & Year.ToString & ")))) "
        '
        ' Retrieve all weeks according to the specified criteria
        '
        Dim sqlComm As String = "SELECT * FROM tblCustomerGroupsCalendar WHERE " & sqlCriteria
        ' No ORDER BY is sent. The 900 goes to GetDataTable's second parameter.
        Return GetDataTable(sqlComm, 900)
    End Function

    ''' <summary>
    ''' Returns Nothing on no matching row, a NULL PeriodId or any error, since each of these
    ''' throws inside the Try. CurrentDate is compared with its time portion.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarCurrentPeriodId(ByVal CustomerGroupId As Integer, ByVal CurrentDate As Date) As Integer?
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand
        Dim Result As Integer?

        ' Everything from Open on is inside the Try, so a connection failure also comes back as
        ' Nothing.
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandText = " SELECT PeriodId FROM tblCustomerGroupsCalendar " & _
            " WHERE DateFrom <= @CurrentDate And DateTo >= @CurrentDate AND CustomerGroupId = " & CustomerGroupId.ToString
            cm.Parameters.AddWithValue("@CurrentDate", CurrentDate)
            ' If more than one week covers the moment, the first row the server returns supplies
            ' the PeriodId, since there is no ORDER BY.
            Result = Integer.Parse(cm.ExecuteScalar())
        Catch
            Result = Nothing
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Only DefaultDate's date is sent, at midnight, so a week whose DateFrom is later that same
    ''' day does not match. Returns the first matching row for the group, or Nothing when there is
    ''' none.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarWeekByDate(ByVal DefaultDate As Date, ByVal CustomerGroupId As Integer) As DataRow
        Dim sqlComm As String = "SELECT * FROM tblCustomerGroupsCalendar " & _
        " WHERE DateFrom <= @DefaultDate And DateTo >= @DefaultDate AND CustomerGroupId = " & CustomerGroupId.ToString
        Dim dt As DataTable
        dt = FillDataTable(sqlComm, New SqlParameter("@DefaultDate", DefaultDate.Date))
        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The date arrives as text: its quotes are doubled, " 00:00" is appended, and the server
    ''' parses the result, so how it is read depends on the server's date format settings. Unlike
    ''' the Date overload, there is no group filter; the first matching week of any group is
    ''' returned.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarWeekByDate(ByVal DefaultDate As String) As DataRow
            Dim sqlComm As String = "SELECT * FROM tblCustomerGroupsCalendar " & _
            " WHERE DateFrom <='" & Replace(DefaultDate, "'", "''") & " 00:00' And DateTo >='" & Replace(DefaultDate, "'", "''") & " 00:00' "
            Dim dt As DataTable
            dt = GetDataTable(sqlComm)
            If dt.Rows.Count > 0 Then
                Return dt.Rows.Item(0)
            Else
                Return Nothing
            End If
    End Function
    ''' <summary>
    ''' Matches weeks of every group that cover DefaultDate's date at midnight and parses the first
    ''' PeriodId returned. No match, a NULL value or any error gives Nothing.
    ''' </summary>
    Public Function GetPeriodIdByDate(ByVal DefaultDate As Date) As Integer?
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand
        Dim Result As Integer?
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandText = "SELECT PeriodId FROM tblCustomerGroupsCalendar " & _
            " WHERE DateFrom <= @DefaultDate And DateTo >= @DefaultDate "
            cm.Parameters.AddWithValue("@DefaultDate", DefaultDate.Date)
            Result = Integer.Parse(cm.ExecuteScalar)
        Catch ex As Exception
            Result = Nothing
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Works like GetPeriodIdByDate but reads Year. With no group filter, overlapping weeks of
    ''' different groups leave the choice of row to the server.
    ''' </summary>
    Public Function GetYearByDate(ByVal DefaultDate As Date) As Integer?
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand
        Dim Result As Integer?
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandText = "SELECT Year FROM tblCustomerGroupsCalendar "
            cm.CommandText &= " WHERE DateFrom <= @DefaultDate And DateTo >= @DefaultDate "
            cm.Parameters.AddWithValue("@DefaultDate", DefaultDate.Date)
            Result = Integer.Parse(cm.ExecuteScalar)
        Catch ex As Exception
            Result = Nothing
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Finds the date within a group's week that falls on the given weekday. PeriodId is parsed as
    ''' an integer outside any Try, so non-numeric text throws FormatException to the caller.
    ''' Returns Nothing when no week matches.
    ''' </summary>
    Public Function GetWeekDayFromPeriodId(ByVal CustomerGroupId As Integer, ByVal PeriodId As String, ByVal DayOfWeek As DayOfWeek) As Date?
        Dim sqlComm As String
        sqlComm = "SELECT * FROM tblCustomerGroupsCalendar WHERE PeriodId = " & Integer.Parse(PeriodId.Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND CustomerGroupId = " & CustomerGroupId.ToString
        Dim dt As DataTable = GetDataTable(sqlComm)
        If dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Dim FromDate As Date = CType(dt.Rows(0).Item("DateFrom"), Date)
        Dim ToDate As Date = CType(dt.Rows(0).Item("DateTo"), Date)
        ' Whole days between the ends: a week from Monday 00:00 to Sunday 23:59 gives 6, so the
        ' loop checks 7 days, offsets 0 to 6.
        Dim DaysAmount As Integer = ToDate.Subtract(FromDate).Days
        For x1 As Integer = 0 To DaysAmount
            ' The returned date keeps DateFrom's time of day. A week shorter than seven days may
            ' not contain the weekday, and then Nothing is returned.
            If FromDate.AddDays(x1).DayOfWeek = DayOfWeek Then
                Return FromDate.AddDays(x1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the group's week with the latest DateTo, or Nothing when the group has no weeks.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarLastWeek(ByVal CustomerGroupId As Integer) As DataRow
        Dim sqlComm As String = "SELECT TOP 1 * FROM tblCustomerGroupsCalendar WHERE CustomerGroupId = " & CustomerGroupId.ToString & " ORDER BY DateTo DESC "
        Dim dt As DataTable
        dt = GetDataTable(sqlComm)
        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' If several rows share the PeriodId within the group, the one with the latest DateTo is
    ''' returned.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarByPeriodId(ByVal CustomerGroupId As Integer, ByVal PeriodId As Integer) As DataRow
        Dim sqlComm As String = "SELECT TOP 1 * FROM tblCustomerGroupsCalendar WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND PeriodId = " & PeriodId.ToString & " ORDER BY DateTo DESC "
        Dim dt As DataTable
        dt = GetDataTable(sqlComm)
        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Both PeriodId bounds are inclusive, and the rows come back in ascending PeriodId. PeriodFrom
    ''' greater than PeriodTo gives an empty table.
    ''' </summary>
    Public Function GetCustomerGroupsCalendarWeeks(ByVal CustomerGroupId As Integer, ByVal PeriodFrom As Integer, ByVal PeriodTo As Integer) As System.Data.DataTable
        Dim sqlComm As String
        sqlComm = " SELECT * FROM tblCustomerGroupsCalendar WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND PeriodId >= " & PeriodFrom.ToString & " AND PeriodId <= " & PeriodTo.ToString
        sqlComm &= " ORDER BY PeriodId ASC "

        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Returns only the CustomerId column, one row per store linked to the district.
    ''' </summary>
    Public Function GetStoresByDistrict(ByVal DistrictId As Integer) As System.Data.DataTable
        Dim sqlComm As String = "SELECT CustomerId "
        sqlComm &= " FROM tblDistrictsAndStores WHERE DistrictId = " & DistrictId.ToString
        Return GetDataTable(sqlComm)
    End Function
    ''' <summary>
    ''' Returns Nothing when no customer has the id, because ExecuteScalar yields Nothing for zero
    ''' rows. Returns "" on any error, including a NULL name, which cannot convert to String.
    ''' </summary>
    Public Function GetCustomerName(ByVal StoreId As Integer) As String
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand
        Dim Result As String
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandText = "  SELECT Name FROM tblCustomers WHERE CustomerId = " & StoreId.ToString
            Result = cm.ExecuteScalar()
        Catch ex As Exception
            Result = ""
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Behaves like GetCustomerName: Nothing for a missing customer and "" on an error or a NULL
    ''' account number.
    ''' </summary>
    Public Function GetAccountNumber(ByVal StoreId As Integer) As String
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand
        Dim Result As String
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandText = "  SELECT AccountNumber FROM tblCustomers WHERE CustomerId = " & StoreId.ToString
            Result = cm.ExecuteScalar()
        Catch ex As Exception
            Result = ""
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Lists a group's customers with the group name and district. "-1" for DistrictIds or
    ''' CustomerIds means no filter; any other value goes through ToIntegerList, where "" throws
    ''' FormatException. The bracketed district join acts as one outer join, so a customer with no
    ''' district gets a NULL DistrictId and "[Not In District]". A district filter drops those
    ''' customers, and a customer in two districts appears twice.
    ''' </summary>
    Public Function GetStores(ByVal CustomerGroupId As Integer, ByVal DistrictIds As String, ByVal CustomerIds As String) As System.Data.DataTable
        Dim sqlComm As String = " SELECT tblCustomers.CustomerGroupId, tblCustomerGroups.Name AS CustomerGroup, tblDistricts.DistrictId, ISNULL(tblDistricts.Name, '[Not In District]') AS District, " & _
          " tblCustomers.CustomerId, tblCustomers.Name AS Customer, tblCustomers.AccountNumber, tblCustomers.Alias " & _
          " FROM tblCustomers LEFT OUTER JOIN " & _
          " tblCustomerGroups ON tblCustomers.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN " & _
          " tblDistricts INNER JOIN " & _
          " tblDistrictsAndStores ON tblDistricts.DistrictId = tblDistrictsAndStores.DistrictId ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId " & _
           " WHERE tblCustomers.CustomerGroupId = " + CustomerGroupId.ToString + If(DistrictIds <> "-1", " AND tblDistricts.DistrictId IN(" + ToIntegerList(DistrictIds) + ")", "") + If(CustomerIds <> "-1", " AND tblCustomers.CustomerId IN(" + ToIntegerList(CustomerIds) + ")", "") + _
           " GROUP BY tblCustomers.CustomerGroupId, tblCustomerGroups.Name, tblDistricts.DistrictId, tblDistricts.Name, tblCustomers.CustomerId, tblCustomers.Name, " + _
           " tblCustomers.AccountNumber, tblCustomers.Alias " + _
           " ORDER BY tblDistricts.Name, tblCustomers.AccountNumber ASC"

        Return GetDataTable(sqlComm)

    End Function
    ''' <summary>
    ''' With the default -1, every zone type is returned. With a customer id, the WHERE tests a
    ''' tblCustomersStorageZones column, so only zone types linked to that customer come back.
    ''' </summary>
    Public Function GetStorageZones(Optional ByVal id As Integer = -1) As DataTable
        Dim sqlComm As String
        If id = -1 Then
            sqlComm = " SELECT * FROM tblStorageZoneTypes"
        Else
            sqlComm = "SELECT * FROM tblStorageZoneTypes LEFT OUTER JOIN tblCustomersStorageZones ON tblStorageZoneTypes.StorageZoneTypeId=tblCustomersStorageZones.StorageZoneTypeId WHERE tblCustomersStorageZones.CustomerId=" + id.ToString
        End If

        Return Me.GetDataTable(sqlComm)
    End Function
    ''' <summary>
    ''' Replaces a customer's storage zones with the comma-separated type ids, copying each type's
    ''' Name into the new row. There is no transaction: the delete and each insert commit on their
    ''' own. An id whose lookup fails or finds no row is skipped by the inner Try, and True is still
    ''' returned. False comes only from a failure outside that Try, such as in Open or the delete.
    ''' </summary>
    Public Function InsertStorageZones(ByVal CustomerId As Integer, ByVal StorageZoneTypeId As String) As Boolean
        Dim cn As New SqlConnection(Me._connectionString)
        Dim cm As New SqlCommand

        Dim Result As Boolean
        Dim sqlComm As String
        Dim values As String()
        Dim X As Integer
        values = StorageZoneTypeId.Split(",")
        Dim strname As String
        Try
            cn.Open()
            cm.Connection = cn

            sqlComm = "DELETE FROM tblCustomersStorageZones WHERE CustomerId=" + CustomerId.ToString
            cm.CommandText = sqlComm
            cm.ExecuteNonQuery()

            For X = 0 To values.Length - 1
                ' The parameters are cleared on each pass because @Name is added again after every
                ' lookup; without the clear, the second iteration would add a duplicate parameter
                ' name.
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@StorageZoneTypeId", values(X).ToString)
                sqlComm = "SELECT Name FROM tblStorageZoneTypes WHERE(StorageZoneTypeId = @StorageZoneTypeId)"
                cm.CommandText = sqlComm
                Try
                    ' For an unknown id, ExecuteScalar returns Nothing, and strname.ToString then
                    ' throws into the inner Catch, so nothing is inserted for that id.
                    strname = cm.ExecuteScalar()

                    cm.Parameters.AddWithValue("@Name", strname.ToString)
                    sqlComm = "INSERT INTO tblCustomersStorageZones (CustomerId, StorageZoneTypeId,Name) VALUES (" + CustomerId.ToString + ",@StorageZoneTypeId,@Name)"
                    cm.CommandText = sqlComm
                    cm.ExecuteNonQuery()
                Catch
                    strname = ""
                End Try

            Next
            Result = True
        Catch ex As Exception
            Result = False
        Finally

            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Result

    End Function

    Public Function GetCustomerGroupProductCategoryItemsByCustomerGroup(ByVal CustomerGroupId As Integer) As System.Data.DataTable
        Dim sqlComm As String = ""
        sqlComm = "SELECT * FROM tblCustomerGroupProductCategoryItems WHERE CustomerGroupId = " & CustomerGroupId.ToString

        Return GetDataTable(sqlComm)
    End Function
    ''' <summary>
    ''' The buyer code is compared as the literal built by FormatSQLString, and only rows of the
    ''' given group are kept.
    ''' </summary>
    Public Function GetCustomerGroupProductCategoryItemsByCustomerGroupByBuyerItemCode(ByVal CustomerGroupId As Integer, ByVal BuyerItemCode As String) As System.Data.DataTable
        Dim sqlComm As String = ""
        sqlComm = "SELECT * FROM tblCustomerGroupProductCategoryItems WHERE CustomerGroupId = " & CustomerGroupId.ToString
        sqlComm &= " AND BuyerItemCode = " & DataManagerCommon.FormatSQLString(BuyerItemCode)
        Return GetDataTable(sqlComm)
    End Function

    Public Function GetThinCustomerGroupUPCProductsByCategoryItem(ByVal CustomerGroupProductCategoryItemId As Integer) As System.Data.DataTable
        Dim sqlComm As String = "SELECT * FROM tblCustomerGroupUPCProducts WHERE CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString
        Return GetDataTable(sqlComm)
    End Function
    ''' <summary>
    ''' Spans every group. ItemCode right-trims both parts, so Code "A1  " and BuyerItemCode "B2"
    ''' give "A1 - B2".
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItems() As System.Data.DataTable
        Dim sqlComm = "SELECT tblCustomerGroupProductCategoryItems.*, RTRIM(Code) + ' - ' + RTRIM(BuyerItemCode) AS ItemCode " & _
        " FROM tblCustomerGroupProductCategoryItems "
        Return GetDataTable(sqlComm)
    End Function

    ''' <summary>
    ''' Sums projected units per store and item for one group, PeriodId and day-of-week value.
    ''' Projections reach order lines through weekly forecast orders with the same group and period,
    ''' matching the projection UPC to the line's UPC, or to UPCBox when IsCombo is nonzero. A
    ''' line's units are Bunches times Boxes: 3 bunches of 4 boxes add 12. The inner district joins
    ''' drop stores that belong to no district.
    ''' </summary>
    Public Function GetCustomerGroupStoreDailySalesProjections(ByVal GroupId As Integer, ByVal DisctrictIds As String, ByVal CustomerIds As String, ByVal PeriodId As Integer, ByVal DayOfWeek As Integer) As System.Data.DataTable
        Dim sqlComm As String = " SELECT tblDistricts.DistrictId, tblDistricts.Name AS District, tblCustomerGroupStoreDailySalesProjections.StoreId,  tblCustomers.Name, tblCustomers.AccountNumber, " & _
        " tblCustomerGroupProductCategoryItems.Code, tblOrderLines.Slot,  CAST(SUM(tblOrderLines.Bunches * tblOrderLines.Boxes) AS INT) AS Units " & _
        " FROM tblCustomerGroupStoreDailySalesProjections INNER JOIN " & _
        " tblForecastWeeklySaleOrders ON tblCustomerGroupStoreDailySalesProjections.CustomerGroupId = tblForecastWeeklySaleOrders.CustomerGroupId AND " & _
        " tblCustomerGroupStoreDailySalesProjections.PeriodId = tblForecastWeeklySaleOrders.CustomerGroupCalendarPeriodId INNER JOIN " & _
        " tblOrderLines ON tblForecastWeeklySaleOrders.OrderId = tblOrderLines.OrderId AND RTRIM(tblCustomerGroupStoreDailySalesProjections.UPC) " & _
        " = (CASE tblOrderLines.IsCombo WHEN 0 THEN RTRIM(tblOrderLines.UPC) ELSE RTRIM(tblOrderLines.UPCBox) END) INNER JOIN " & _
        " tblCustomerGroupProductCategoryItems ON RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) = RTRIM(tblOrderLines.Slot) INNER JOIN " & _
        " tblCustomers ON tblCustomerGroupStoreDailySalesProjections.StoreId = tblCustomers.CustomerId INNER JOIN " & _
        " tblDistrictsAndStores ON tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN " & _
        " tblDistricts ON tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId " & _
        " WHERE tblCustomerGroupStoreDailySalesProjections.CustomerGroupId = " & GroupId.ToString & ""
        ' "-1" skips the filter; any other value goes through ToIntegerList and throws on a
        ' non-integer entry.
        If DisctrictIds <> "-1" Then
            sqlComm &= " AND tblDistricts.DistrictId IN (" & ToIntegerList(DisctrictIds) & ")"
        End If
        If CustomerIds <> "-1" Then
            sqlComm &= " AND tblCustomerGroupStoreDailySalesProjections.StoreId IN (" & ToIntegerList(CustomerIds) & ")"
        End If
        sqlComm &= " AND tblCustomerGroupStoreDailySalesProjections.PeriodId = " & PeriodId.ToString & " AND "
        ' DayOfWeek is compared as a plain integer with the stored column; no mapping to a weekday
        ' name is applied.
        sqlComm &= " tblCustomerGroupStoreDailySalesProjections.DayOfWeek = " & DayOfWeek.ToString
        sqlComm &= " GROUP BY tblCustomerGroupStoreDailySalesProjections.StoreId, tblCustomerGroupProductCategoryItems.Code, tblOrderLines.Slot, tblCustomers.AccountNumber, tblCustomers.Name, tblDistricts.Name, tblDistricts.DistrictId"
        sqlComm &= " ORDER BY tblDistricts.Name, tblCustomers.Name ASC "

        Return GetDataTable(sqlComm)
    End Function

End Class
