' Reads and filters sales data: trade negotiation stages, cycle times per flower variety, sale
' standing orders and order sub-lines, returning each result as a DataTable, a scalar or a success
' flag. Stored-procedure methods open their own SqlConnection from _MainConnectionString and close
' it in a Finally block, while the methods that compose SQL text hand it to the inherited
' GetDataTable. Before any caller-supplied sort expression, sort direction or numeric list is
' joined into SQL text, it passes through the private Validated* helpers, which throw on malformed
' input. No state is shared between calls except the connection string and the compiled sort-term
' pattern.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports JalriNo.Enums

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Matches one sort term: one or more dot-separated names, each either bracketed or made of
    ''' word characters, optionally followed by whitespace and ASC or DESC, in any letter case. For
    ''' example, "tblCustomers.Name desc" and "[Order Date]" match, while "Name + 1" and an empty
    ''' string do not.
    ''' </summary>
    Private Shared ReadOnly OrderByTerm As New Regex("^(\[[^\]]+\]|\w+)(\.(\[[^\]]+\]|\w+))*(\s+(ASC|DESC))?$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Splits on commas and trims each term before matching, throwing ArgumentException at the
    ''' first term that fails. It returns the input unchanged. An empty string yields one empty
    ''' term, so it is rejected. A bracketed name that contains a comma is split apart and also
    ''' fails.
    ''' </summary>
    Private Shared Function ValidatedOrderBy(ByVal value As String) As String
        For Each term As String In value.Split(","c)
            If Not OrderByTerm.IsMatch(term.Trim()) Then
                Throw New ArgumentException("Invalid sort expression.", NameOf(value))
            End If
        Next
        Return value
    End Function

    ''' <summary>
    ''' Nothing and blank values count as no direction. Only ASC or DESC are accepted, in any case
    ''' and with surrounding spaces. The original value is returned untrimmed, so Nothing comes back
    ''' as Nothing.
    ''' </summary>
    Private Shared Function ValidatedSortMode(ByVal value As String) As String
        Dim mode As String = If(value, "").Trim()
        If mode <> "" AndAlso Not String.Equals(mode, "ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(mode, "DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", NameOf(value))
        End If
        Return value
    End Function

    ''' <summary>
    ''' Nothing and "" pass through so callers can treat them as "no bound". Any other value is
    ''' trimmed and must parse as a Long with at most a leading sign, so " +0042 " becomes "42".
    ''' Whitespace-only or non-numeric text throws FormatException, and values beyond the Long range
    ''' throw OverflowException.
    ''' </summary>
    Private Shared Function ValidatedNumber(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        Return Long.Parse(value.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each comma-separated item is normalised the same way, so "3, -07" becomes "3,-7". An empty
    ''' item, as in "1,,2" or a trailing comma, throws FormatException, and so does an empty string.
    ''' </summary>
    Private Shared Function ValidatedNumberList(ByVal value As String) As String
        Dim parts As New List(Of String)
        For Each item As String In value.Split(","c)
            parts.Add(Long.Parse(item.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Runs the stage-comparison procedure for two negotiation stages. The connection is never
    ''' opened here because SqlDataAdapter.Fill opens a closed connection and closes it again
    ''' itself.
    ''' </summary>
    Public Function GetCompareOrders(ByVal TradeNegotiationStageIdOld As Integer, ByVal TradeNegotiationStageIdNew As Integer) As DataTable

        Dim odttCompareOrders As DataTable = New DataTable

        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)

        Try

            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GetNegotiationStageComparison", osql)
            With ocmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@TradeNegotiationStageIdOld", TradeNegotiationStageIdOld)
                .Parameters.AddWithValue("@TradeNegotiationStageIdNew", TradeNegotiationStageIdNew)
                ' Both week bounds are fixed at -1, so callers of this method cannot narrow the
                ' week range.
                .Parameters.AddWithValue("@WeekFirst", -1)
                .Parameters.AddWithValue("@WeekLast", -1)
            End With

            Dim osdap As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(ocmd)
            osdap.Fill(odttCompareOrders)

        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure, so the connection is released whether Fill succeeds
            ' or throws.
            osql.Close()
            osql.Dispose()
        End Try
        Return odttCompareOrders
    End Function


    ''' <summary>
    ''' Opens the connection before the Try, unlike the Fill-based methods, because ExecuteNonQuery
    ''' needs an open connection. The method returns True whenever the procedure completes without
    ''' throwing; a failure surfaces as an exception, never as False.
    ''' </summary>
    Public Function UpdateTradeNegotiationStageStatus(ByVal TradeNegotiationStageId As Integer, ByVal TradeNegotiationStatusId As Integer, ByVal UserId As Integer,
                                                      ByVal PurchaseOrder As String, ByVal CustomerId As Integer) As Boolean
        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)
        osql.Open()
        Try
            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("UpdateTradeNegotiationStageStatus", osql)
            With ocmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@TradeNegotiationStageId", TradeNegotiationStageId)
                .Parameters.AddWithValue("@TradeNegotiationStatusId", TradeNegotiationStatusId)
                .Parameters.AddWithValue("@UserId", UserId)
                .Parameters.AddWithValue("@PurchaseOrder", PurchaseOrder)
                .Parameters.AddWithValue("@CustomerId", CustomerId)
            End With

            ocmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            osql.Close()
            osql.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Maps a stage id to the number of its parent negotiation through a parameterised join. The id
    ''' arrives as a string and is sent as such, so SQL Server converts it when comparing.
    ''' </summary>
    Public Function GetNumberTradeOrder(ByVal TradeNegotiationStageId As String) As String

        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)
        osql.Open()
        Try
            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT TN.Number FROM tblTradeNegotiationStages TNS INNER JOIN tblTradeNegotiations TN ON TNS.TradeNegotiationId=TN.TradeNegotiationId WHERE TNS.TradeNegotiationStageId=@TradeNegotiationStageId", osql)
            ocmd.Parameters.AddWithValue("@TradeNegotiationStageId", TradeNegotiationStageId)

            ' ExecuteScalar returns the first column of the first row as Object, and that value is
            ' converted implicitly to String. When no stage matches, it returns Nothing.
            Return ocmd.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            osql.Close()
            osql.Dispose()
        End Try
    End Function


    Public Function GetTradeNegotiationTotalConsolidatedDownload(ByVal YearWeekInitial As String, ByVal YearWeekFinal As String) As DataTable
        Dim odttTradeNegotiation As DataTable = New DataTable

        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)

        Try

            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GetTradeNegotiationTotalConsolidatedDownload", osql)
            ' Raises the timeout from the 30-second default to 360 seconds for this consolidated
            ' download. The week bounds go to the procedure exactly as the caller's strings.
            ocmd.CommandTimeout = 360
            With ocmd
                .CommandType = CommandType.StoredProcedure

                .Parameters.AddWithValue("@YearWeekInitial", YearWeekInitial)
                .Parameters.AddWithValue("@YearWeekFinal", YearWeekFinal)

            End With

            Dim osdap As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(ocmd)
            osdap.Fill(odttTradeNegotiation)

        Catch ex As Exception
            Throw ex
        Finally
            osql.Close()
            osql.Dispose()
        End Try
        Return odttTradeNegotiation
    End Function


    Public Function GetTradeNegotiationDateWeek(ByVal CustomerId As String) As DataTable

        Dim odttTradeNegotiation As DataTable = New DataTable

        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)

        Try

            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GetTradeNegotiationDateWeek", osql)
            With ocmd
                .CommandType = CommandType.StoredProcedure

                ' CInt converts the customer id before anything reaches the database, so
                ' non-numeric text raises InvalidCastException inside the Try and no query is
                ' sent.
                .Parameters.AddWithValue("@CustomerId", CInt(CustomerId))

            End With

            Dim osdap As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(ocmd)
            osdap.Fill(odttTradeNegotiation)

        Catch ex As Exception
            Throw ex
        Finally
            osql.Close()
            osql.Dispose()
        End Try
        Return odttTradeNegotiation
    End Function


    Public Function GetTradeNegotiationByDownload(ByVal TradeNegotiationStageId As Integer, ByVal StartWeek As Integer, ByVal EndWeek As Integer, ByVal QueryType As Integer, ByVal CustomerId As Integer) As DataTable
        Dim odttTradeNegotiation As DataTable = New DataTable

        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)

        Try

            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GetTradeNegotiationByDownload", osql)
            With ocmd
                .CommandType = CommandType.StoredProcedure
                ' A timeout of 10000 seconds, far above the sibling Sustitucion variant, which
                ' keeps the default.
                .CommandTimeout = 10000
                .Parameters.AddWithValue("@TradeNegotiationStageId", TradeNegotiationStageId)
                .Parameters.AddWithValue("@StartWeek", StartWeek)
                .Parameters.AddWithValue("@EndWeek", EndWeek)
                .Parameters.AddWithValue("@QueryType", QueryType)
                .Parameters.AddWithValue("@CustomerId", CustomerId)
            End With

            Dim osdap As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(ocmd)
            osdap.Fill(odttTradeNegotiation)

        Catch ex As Exception
            Throw ex
        Finally
            osql.Close()
            osql.Dispose()
        End Try
        Return odttTradeNegotiation
    End Function

    Public Function GetTradeNegotiationByDownloadSustitucion(ByVal TradeNegotiationStageId As Integer, ByVal StartWeek As Integer, ByVal EndWeek As Integer, ByVal QueryType As Integer, ByVal CustomerId As Integer) As DataTable
        Dim odttTradeNegotiation As DataTable = New DataTable

        Dim osql As SqlClient.SqlConnection = New SqlClient.SqlConnection(_MainConnectionString)

        Try

            Dim ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GetTradeNegotiationByDownloadSustitucion", osql)
            With ocmd
                .CommandType = CommandType.StoredProcedure

                .Parameters.AddWithValue("@TradeNegotiationStageId", TradeNegotiationStageId)
                .Parameters.AddWithValue("@StartWeek", StartWeek)
                .Parameters.AddWithValue("@EndWeek", EndWeek)
                .Parameters.AddWithValue("@QueryType", QueryType)
                .Parameters.AddWithValue("@CustomerId", CustomerId)
                .Parameters.AddWithValue("@Sustitucion", "False")
            End With

            Dim osdap As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(ocmd)
            osdap.Fill(odttTradeNegotiation)

        Catch ex As Exception
            Throw ex
        Finally
            osql.Close()
            osql.Dispose()
        End Try
        Return odttTradeNegotiation
    End Function

    Public Function GetSynchronizedVarietyList(ByVal flor As String, ByVal colors As String, ByVal variety As String, ByVal State As String, ByVal Customers As String) As DataTable

        Dim dt As DataTable = New DataTable
        Try
            ' The query runs only when at least one of flower, colour or variety holds a real
            ' value (not "", "0" or "null"), or when State is anything but "0". Otherwise the
            ' returned DataTable is empty and has no columns. A value of "-1" passes this guard
            ' but adds no filter below, so flor = "-1" alone lists all globally active varieties.
            If (flor <> "" And flor <> "0" And flor <> "null") Or (colors <> "" And colors <> "0" And colors <> "null") Or (variety <> "" And variety <> "0" And variety <> "null") Or State <> "0" Then

                ' Scopes the cycle-time pre-aggregation. Without a customer it keeps the
                ' always-true condition; with one, it is replaced by an equality on CustomerId,
                ' with embedded quotes doubled.
                Dim sWhere As String = "WHERE 1=1"
                If Customers <> String.Empty And Customers <> "0" Then
                    sWhere = " WHERE CustomerId ='" + Customers.Replace("'", "''") + "'"
                End If

                Dim query As String
                ' #TempDate holds the latest DateCreated per flower, type, colour and customer.
                ' #tempData2 then keeps the full cycle-time rows carrying that date, so each
                ' combination contributes its newest cycle time, or several rows if they share
                ' that date. The main SELECT left-joins these rows, so varieties without a cycle
                ' time still appear with empty TiempoDeCiclo and Cliente. Estado is 'Activa' or
                ' 'Inactiva' from the business-unit Active flag, and only rows with GlobalActive =
                ' 1 are listed.
                query = "SELECT FlowerId, TypeId, ColorId, CustomerId, max(DateCreated) As DateCreated " +
                          "INTO #TempDate " +
                          "From TblCycleTimeForCustomers " + sWhere + "Group By FlowerId, TypeId, ColorId, CustomerId Select  t.* INTO #tempData2 From TblCycleTimeForCustomers T INNER Join #TempDate on t.FlowerId = #TempDate.FlowerId And t.TypeId =#TempDate.TypeId And t.ColorId = #TempDate.ColorId And t.CustomerId = #TempDate.CustomerId And t.DateCreated =#TempDate.DateCreated   " +
                          "SELECT LTRIM(RTRIM(tblFlowerTypes.Name)) AS Flor,LTRIM(RTRIM(tblFlowerColors.Name)) AS Color, LTRIM(RTRIM(tblFlowers.Variety)) AS Variedad," +
                                 "CASE " +
                                      "WHEN  tblFlowersBusinessUnits.Active = 1 THEN 'Activa' " +
                                      "WHEN tblFlowersBusinessUnits.Active = 0 THEN 'Inactiva' " +
                                 "END as Estado,#tempData2.CycleTime AS TiempoDeCiclo ,TblCustomers.Name AS Cliente " +
                          "FROM " +
                                 "tblFlowersCodes INNER JOIN tblFlowers ON tblFlowersCodes.FlowerId=tblFlowers.FlowerId " +
                                                    "INNER JOIN tblFlowersBusinessUnits ON tblFlowers.FlowerId=tblFlowersBusinessUnits.FlowerVarietyId " +
                                                                                              "AND tblFlowers.TypeId=tblFlowersBusinessUnits.FlowerTypeId " +
                                                                                              "AND tblFlowers.PrimaryColorId=tblFlowersBusinessUnits.FlowerColorId " +
                                                    "INNER JOIN tblFlowerTypes ON tblFlowers.TypeId = tblFlowerTypes.TypeId " +
                                                    "INNER JOIN tblFlowerColors ON tblFlowers.PrimaryColorId = tblFlowerColors.ColorId " +
                                                    "LEFT  JOIN #tempData2 ON  tblFlowers.FlowerId=#tempData2.FlowerId AND tblFlowers.TypeId=#tempData2.TypeId AND tblFlowers.PrimaryColorId=#tempData2.ColorId " +
                                                    "LEFT  JOIN TblCustomers ON TblCustomers.CustomerId = #tempData2.CustomerId " +
                          "WHERE " +
                                 " 1=1 AND tblFlowersBusinessUnits.GlobalActive=1 "


                If flor <> "-1" And flor <> "" And flor <> "0" And flor <> "null" Then
                    query = query + "AND tblFlowerTypes.Name ='" + flor.Replace("'", "''") + "' "
                End If

                If colors <> "-1" And colors <> "" And colors <> "0" And colors <> "null" Then
                    query = query + "AND tblFlowerColors.Name ='" + colors.Replace("'", "''") + "' "
                End If

                If variety <> "-1" And variety <> "" And variety <> "0" And variety <> "null" Then
                    query = query + "AND tblFlowers.Variety ='" + variety.Replace("'", "''") + "' "
                End If

                ' State "0" or "1" adds no Active filter, and "1" still triggers the query through
                ' the guard above. "True" filters Active = 1. Any other value, for example "False"
                ' or "-1", filters Active = 0.
                If State <> "0" And State <> "1" Then
                    Dim flag As String = ""
                    If State = "True" Then
                        flag = "1"
                    Else
                        flag = "0"
                    End If

                    query = query + "AND tblFlowersBusinessUnits.Active ='" + flag + "' "
                End If


                ' The second test compares a String with an Integer, so Customers is converted to
                ' a number. "00" therefore counts as zero here, and non-numeric text throws
                ' InvalidCastException. Filtering on #tempData2.CustomerId also drops the
                ' varieties that the left join would otherwise keep without a cycle time.
                If Customers <> "" AndAlso Customers <> 0 Then
                    query = query + "AND #tempData2.CustomerId ='" + Customers.Replace("'", "''") + "' "
                End If

                ' Grouping removes the duplicates produced when a flower has several rows in
                ' tblFlowersCodes. Both temp tables are dropped at the end of the same batch,
                ' which runs as a single GetDataTable call.
                query = query + "GROUP BY tblFlowerTypes.Name,tblFlowerColors.Name,tblFlowers.Variety,tblFlowers.ActiveVariety,tblFlowersBusinessUnits.Active,#tempData2.CycleTime,TblCustomers.Name  " +
                                " ORDER BY tblFlowerTypes.Name  DROP TABLE #tempData2; DROP TABLE  #TempDate;"


                dt = Me.GetDataTable(query)

            End If


        Catch ex As Exception
            Throw ex
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the id of a sale order due on the same calendar day as DueDate, for the given
    ''' customer and sales program, or -1 when none matches.
    ''' </summary>
    Public Function GetSaleOrderId(DueDate As DateTime, CustomerId As Integer, CarrierId As Integer, SalesProgram As JalriNo.Enums.SalesProgram) As Integer
        Dim OrderId As Integer = -1
        Dim oSQL As String = "SELECT OrderId FROM tblOrders "
        ' The "yyyyMMdd" format drops the time, so a DueDate at 15:30 gives bounds from midnight
        ' of that day up to, but not including, midnight of the next day.
        oSQL += " WHERE DueDate >='" + DueDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + "' AND DueDate <'" + DueDate.Date.AddDays(1).ToString("yyyyMMdd", CultureInfo.InvariantCulture) + "'"
        oSQL += " AND SalesProgram=" + CInt(SalesProgram).ToString()
        oSQL += " AND CustomerId=" + CustomerId.ToString()

        ' A CarrierId of -1 means any carrier.
        If CarrierId <> -1 Then
            oSQL += "  AND CarrierId = " + CarrierId.ToString()
        End If

        Dim oResults As DataTable

        Try
            oResults = Me.GetDataTable(oSQL)
            If oResults IsNot Nothing AndAlso oResults.Rows.Count > 0 Then
                ' The query has no ORDER BY, so when several orders match, the one returned is
                ' whichever row the server lists first. The trimmed text is converted implicitly
                ' to Integer.
                OrderId = oResults(0)("OrderId").ToString().Trim()
            End If

        Catch ex As Exception
            Throw ex
        Finally

        End Try

        Return OrderId
    End Function

    ''' <summary>
    ''' Free-text search across the standing-order id (as text), customer name, order number and
    ''' creator, with single quotes doubled. An empty search becomes '%%', which matches every row
    ''' because the id is never null. Any % or _ the user types acts as a LIKE wildcard. WeeksDays
    ''' is the calendar start date of each order's WeekFrom week.
    ''' </summary>
    Public Function GetSaleStandingOrders(ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        SearchText = Replace(SearchText, "'", "''")
        ' The sort validators run while this string is being built, so an empty or malformed
        ' SortBy throws ArgumentException before any SQL is sent.
        Dim oSql As String = " SELECT  " _
                            & "(SELECT DateFrom FROM tblWeeklyCalendar WHERE WeekId=tblSaleStandingOrders.WeekFrom) as WeeksDays, " _
                            & "tblSaleStandingOrders.*, " _
                            & "tblCustomers.Name AS Customer " _
                            & "FROM tblSaleStandingOrders " _
                            & "INNER JOIN dbo.tblCustomers ON dbo.tblCustomers.CustomerId = dbo.tblSaleStandingOrders.CustomerId  " _
                            & "WHERE ( " _
                            & " CONVERT(nvarchar(20), SaleStandingOrderId) LIKE '%" & SearchText & "%' OR " _
                            & " tblCustomers.Name LIKE '%" & SearchText & "%' OR " _
                            & " tblSaleStandingOrders.OrderNumber LIKE '%" & SearchText & "%' OR " _
                            & " tblSaleStandingOrders.CreatedBy LIKE '%" & SearchText & "%') ORDER BY " & ValidatedOrderBy(SortBy) & " " & ValidatedSortMode(SortMode)

        Return GetDataTable(oSql)
    End Function

    ''' <summary>
    ''' Filters standing orders by customer list, week range, weekdays and a date mode chosen by
    ''' FilterDate. "-1" means all customers and "" or "-1" means all weekdays. Blank week bounds
    ''' are open-ended.
    ''' </summary>
    Public Function GetSaleStandingOrders(ByVal CompanyId As Integer, ByVal CustomerIds As String, _
                                          ByVal DateFrom As String, ByVal DateTo As String, ByVal WeekDays As String, ByVal FilterDate As String, _
                                          ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim oSql As String

        DateFrom = ValidatedNumber(DateFrom)
        DateTo = ValidatedNumber(DateTo)
        ' Any CustomerIds other than "-1" must be a non-empty numeric list; an empty string throws
        ' FormatException here.
        If CustomerIds <> "-1" Then
            CustomerIds = ValidatedNumberList(CustomerIds)
        End If

        Dim whereDate As String = ""
        ' Blank bounds become the extreme Long values, so a range missing one end still compares
        ' against every week number.
        Dim lowerWeek As String = If(DateFrom = "", Long.MinValue.ToString(CultureInfo.InvariantCulture), DateFrom)
        Dim upperWeek As String = If(DateTo = "", Long.MaxValue.ToString(CultureInfo.InvariantCulture), DateTo)
        ' WeekFrom/StartDate filters on WeekFrom, and WeekTo/EndDate filters on WeekTo. The upper
        ' comparison is added only when DateTo was supplied. Any FilterDate outside the four pairs
        ' adds no date condition.
        If FilterDate = "WeekFrom" Or FilterDate = "StartDate" Then
            whereDate = " (WeekFrom >=" & lowerWeek & ""
            If DateTo <> "" Then
                whereDate &= " AND WeekFrom <=" & DateTo & ")"
            Else
                whereDate &= ") "
            End If
        ElseIf FilterDate = "WeekTo" Or FilterDate = "EndDate" Then
            whereDate = " (WeekTo >=" & lowerWeek & ""
            If DateTo <> "" Then
                whereDate &= " AND WeekTo <=" & DateTo & ")"
            Else
                whereDate &= ") "
            End If
        ElseIf FilterDate = "ActiveWeek" Or FilterDate = "Active" Then
            ' Active mode keeps only IsActive = 1. When either bound is given, the order's whole
            ' span must lie inside the range: with bounds 10 and 20, weeks 12–18 are kept but
            ' weeks 8–18 are not.
            whereDate = IIf(DateFrom = "" And DateTo = "",
                            " tblSaleStandingOrders.IsActive=1 ",
                            " tblSaleStandingOrders.IsActive=1 AND (WeekFrom >= " & lowerWeek & " AND WeekTo <= " & upperWeek & ") ")
        ElseIf FilterDate = "BothWeek" Or FilterDate = "Both" Then
            ' Every clause repeats WeekFrom <= upper AND WeekTo >= lower, and the four cases cover
            ' every relation of WeekFrom to lower and WeekTo to upper, so together they select
            ' overlapping spans. With bounds 10 and 20, spans 5–12, 15–25, 5–25 and 12–18 are kept
            ' and 21–30 is not.
            whereDate = " ((WeekFrom >=" & lowerWeek & " AND WeekTo >= " & upperWeek & " AND WeekFrom <= " & upperWeek & " AND WeekTo >= " & lowerWeek & " ) OR "
            whereDate &= " (WeekFrom <=" & lowerWeek & " AND WeekTo >= " & upperWeek & " AND WeekFrom <= " & upperWeek & " AND WeekTo >= " & lowerWeek & ") OR "
            whereDate &= " (WeekFrom <=" & lowerWeek & " AND WeekTo <= " & upperWeek & " AND WeekFrom <= " & upperWeek & " AND WeekTo >= " & lowerWeek & ") OR "
            whereDate &= " (WeekFrom >=" & lowerWeek & " AND WeekTo <= " & upperWeek & " AND WeekFrom <= " & upperWeek & " AND WeekTo >= " & lowerWeek & "))"
        End If

        ' IsActive IN (0,1) also excludes rows whose IsActive is NULL. The date and customer
        ' conditions are appended only when they were built.
        oSql = " SELECT  " _
                     & "tblSaleStandingOrders.SaleStandingOrderId, tblSaleStandingOrders.CustomerId,  " _
                     & "tblSaleStandingOrders.OrderNumber, tblSaleStandingOrders.Comments, " _
                     & "    tblSaleStandingOrders.WeekFrom, tblSaleStandingOrders.WeekTo, tblSaleStandingOrders.IsActive, " _
                     & "    tblSaleStandingOrders.CreatedBy, tblSaleStandingOrders.DateCreated, tblSaleStandingOrders.ModifiedBy, " _
                     & "    tblSaleStandingOrders.DateModified, " _
                     & "    tblCustomers.Name AS Customer  " _
                     & ",(SELECT DateFrom FROM tblWeeklyCalendar WHERE WeekId=tblSaleStandingOrders.WeekFrom) as WeeksDays " _
                     & " FROM  dbo.tblSaleStandingOrders " _
                     & "INNER JOIN dbo.tblCustomers ON tblCustomers.CustomerId = tblSaleStandingOrders.CustomerId " _
                     & " WHERE  tblSaleStandingOrders.IsActive IN (0,1)" _
                            & IIf(whereDate <> "", " AND" & whereDate, "") _
                            & IIf(CustomerIds <> "-1", " AND tblSaleStandingOrders.CustomerId IN (" & CustomerIds & ")", "")

        ' An order is kept when any of its linked weekdays is in the list. The list is normalised
        ' before it is inserted into the text.
        If WeekDays <> "" And WeekDays <> "-1" Then
            WeekDays = ValidatedNumberList(WeekDays)
            oSql &= " AND EXISTS(SELECT * FROM tblSaleStandingOrdersAndWeekDays " _
                        & " WHERE " _
                        & " tblSaleStandingOrdersAndWeekDays.SaleStandingOrderId = tblSaleStandingOrders.SaleStandingOrderId AND " _
                        & " tblSaleStandingOrdersAndWeekDays.WeekDay IN (" & WeekDays & "))"
        End If

        ' SortBy is required here as well, since an empty value fails validation.
        oSql &= " ORDER BY " & ValidatedOrderBy(SortBy) & " " & ValidatedSortMode(SortMode)

        Return GetDataTable(oSql)
    End Function

    Public Function GetSaleStandingOrderWeekDays(ByVal SaleStandingOrderId As Integer) As DataTable
        ' The id is an Integer, so its text can only be digits with an optional sign.
        Dim oSql As String = "SELECT * FROM tblSaleStandingOrdersAndWeekDays WHERE SaleStandingOrderId = " & SaleStandingOrderId.ToString

        Return GetDataTable(oSql)
    End Function


    ''' <summary>
    ''' The list must hold at least one id; with none, sSubLineIds stays Nothing and Remove throws
    ''' NullReferenceException. For example, ids 4 and 9 build "4,9," and then "4,9".
    ''' </summary>
    Public Function GetSaleOrderSubLinesBySubLineIdsDataTable(ByVal SubLineIds As List(Of Integer)) As DataTable
        Dim oSQL As String
        Dim sSubLineIds As String
        For Each SubLineId As Integer In SubLineIds
            sSubLineIds &= SubLineId.ToString & ","
        Next
        sSubLineIds = sSubLineIds.Remove(sSubLineIds.Length - 1, 1)
        oSQL = "SELECT * FROM [qryOrderSubLines] WHERE OrderSubLineId IN ( " + sSubLineIds + ") ORDER BY Customer ASC, OrderId ASC, LineId ASC "

        Return GetDataTable(oSQL, 900)
    End Function

    ''' <summary>
    ''' Returns the sub-lines of one order whose PO number is in the list, compared case-sensitively
    ''' through the CS_AS collation, and only those with Boxes &gt; 0. The list must not be empty,
    ''' for the same reason as with the sub-line ids.
    ''' </summary>
    Public Function GetSaleOrderSubLinesByPONumbersDataTable(ByVal PONumbers As List(Of String), ByVal OrderBy As String, ByVal OrderId As Integer) As DataTable
        Dim oSQL As String
        Dim sPONumbers As String
        For Each PONumber As String In PONumbers
            sPONumbers &= "'" & PONumber.Replace("'", "''") & "',"
        Next
        sPONumbers = sPONumbers.Remove(sPONumbers.Length - 1, 1)
        oSQL = "SELECT * FROM [qryOrderSubLines] WHERE PONumber COLLATE SQL_Latin1_General_CP1_CS_AS IN ( " + sPONumbers + ") AND Boxes > 0 AND OrderId = " & OrderId.ToString
        If OrderBy <> "" Then
            OrderBy = ValidatedOrderBy(OrderBy)
            ' Validation happens first, so the substituted expression is never checked against the
            ' pattern. It sorts on the text before the first underscore: for "ABC_2", CHARINDEX
            ' gives 4 and SUBSTRING(…, 0, 4) yields "ABC". A code without an underscore gives an
            ' empty prefix, so the whole code is used. The match is case-sensitive, so
            ' "shipmethodcode" is left as typed.
            If OrderBy.Contains("ShipMethodCode") Then
                OrderBy = OrderBy.Replace("ShipMethodCode", "IIF(LEN(SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode))) > 0, SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode)), ShipMethodCode)")
            End If
            oSQL &= " ORDER BY " & OrderBy.ToString()
        Else
            oSQL &= " ORDER BY Customer ASC, OrderId ASC, LineId ASC "
        End If

        Return GetDataTable(oSQL, 900)
    End Function

    ''' <summary>
    ''' Pages the filtered sub-lines of the given lines through a temp table whose IDENTITY column
    ''' numbers rows in sort order. The filters, sort, paging and cleanup all run as one batch.
    ''' LineIds must not be empty.
    ''' </summary>
    Public Function GetSaleOrderSubLinesDataTableByFilters(ByVal LineIds As List(Of Integer), ByVal PONumber As String, ByVal PrintedPackingSlipOption As String, ByVal Carrier As String, ByVal FileSendType As String, ByVal SpecialCard As String, ByVal sortBy As String, ByVal sortMode As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer) As DataTable
        Dim oSQL As String
        Dim sLineIds As String
        For Each LineId As Integer In LineIds
            sLineIds &= LineId.ToString & ","
        Next
        sLineIds = sLineIds.Remove(sLineIds.Length - 1, 1)


        ' The INSERT below lists no columns, so the SELECT must supply values in exactly this
        ' order after IndexId. "Price money" in that SELECT is only an alias.
        oSQL = "CREATE TABLE #tempOrderSubLines (IndexId int IDENTITY(1,1), BoxesCancelled int, TrackingNumber Varchar(50), ShipMethodCode varchar(50), PONumber varchar(100), OrderSubLineId int, Customer varchar(150), OrderId int, DueDate smalldatetime, Slot varchar(30),"
        oSQL &= " Price money, Boxes int, ShipToName varchar(100), FileSend bit, LabelsPrinted bit, SpecialCardPrinted int, PackingSlipPrinted int, TotalItems int, GiftMessage varchar(300))"

        oSQL &= " INSERT INTO #tempOrderSubLines "
        oSQL &= "SELECT BoxesCancelled, TrackingNumber, ShipMethodCode, PONumber, OrderSubLineId, Customer, OrderId, DueDate, Slot, Price money, Boxes, ShipToName, FileSend, LabelsPrinted, SpecialCardPrinted, PackingSlipPrinted, NULL AS TotalItems, GiftMessage FROM [qryOrderSubLines] WHERE LineId IN ( " + sLineIds + ")"

        ' PO number and carrier are prefix matches. For each option, "Printed" or "Sent" selects
        ' the set branch, while any other non-empty value selects rows that are zero or NULL.
        If PONumber <> "" Then
            oSQL &= " AND PONumber LIKE '" & PONumber.Replace("'", "''") & "%'"
        End If

        If PrintedPackingSlipOption <> "" Then
            If PrintedPackingSlipOption = "Printed" Then
                oSQL &= " AND PackingSlipPrinted > 0"
            Else
                oSQL &= " AND (PackingSlipPrinted = 0 OR PackingSlipPrinted IS NULL)"
            End If
        End If

        If FileSendType <> "" Then
            If FileSendType = "Sent" Then
                oSQL &= " AND FileSend = 1"
            Else
                oSQL &= " AND (FileSend = 0 OR FileSend IS NULL)"
            End If
        End If

        If SpecialCard <> "" Then
            If SpecialCard = "Printed" Then
                oSQL &= " AND SpecialCardPrinted = 1"
            Else
                oSQL &= " AND (SpecialCardPrinted = 0 OR SpecialCardPrinted IS NULL)"
            End If
        End If

        If Carrier <> "" Then
            oSQL &= " AND ShipMethodCode LIKE '" & Carrier.Replace("'", "''") & "%'"
        End If

        ' Sort terms must name columns present both in qryOrderSubLines and in the temp table,
        ' because the same expression sorts the INSERT and the final SELECT. SQL Server assigns
        ' IDENTITY values in the order given by the INSERT … SELECT ORDER BY.
        sortBy = ValidatedOrderBy(sortBy)
        sortMode = ValidatedSortMode(sortMode)

        If sortBy.Contains("ShipMethodCode") Then
            sortBy = sortBy.Replace("ShipMethodCode", "IIF(LEN(SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode))) > 0, SUBSTRING(ShipMethodCode, 0, CHARINDEX('_', ShipMethodCode)), ShipMethodCode)")
        End If

        oSQL &= "  ORDER BY " & sortBy & " " & sortMode

        oSQL &= " UPDATE #tempOrderSubLines SET "
        oSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempOrderSubLines) "
        ' Only the first row of the requested page gets TotalItems, set to the highest IndexId,
        ' which is the filtered row count. With PageNumber 3 and ItemsPerPage 20, rows 41–60 are
        ' returned and row 41 carries the total. A page past the end updates nothing and returns
        ' no rows.
        oSQL &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage) + 1
        oSQL &= " SELECT * FROM #tempOrderSubLines "
        oSQL &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage) + 1 & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage) + ItemsPerPage
        ' Re-sorts the page, because rows read back from a temp table come in no guaranteed order.
        oSQL &= " ORDER BY " & sortBy & " " & sortMode
        oSQL &= " DROP TABLE #tempOrderSubLines "

        Return GetDataTable(oSQL, 900)
    End Function

    ''' <summary>
    ''' Finds the lines of one order and sales program that match the given name, box code, pack and
    ''' external sequence number, returning their Boxes and LineId. Several rows can match. Code,
    ''' StemsPerBox and Boxes do not enter the query.
    ''' </summary>
    Public Function GetSaleOrderLineId(ByVal Name As String, ByVal Code As String, ByVal BoxCode As String, ByVal BoxesPerBox As Integer,
                               ByVal StemsPerBox As Integer, ByVal Boxes As Integer, ByVal Item As Integer, ByVal SalesProgram As JalriNo.Enums.SalesProgram, ByVal OrderId As Integer) As DataTable

        Dim oSQL As String = " SELECT Boxes, LineId FROM tblOrderLines INNER JOIN tblOrders ON tblOrders.OrderId = tblOrderLines.OrderID "
        oSQL &= " WHERE tblOrders.SalesProgram =  " & DataManagerCommon.FormatSQLString(SalesProgram)
        oSQL &= " AND tblOrders.OrderId  = " & DataManagerCommon.FormatSQLString(OrderId)
        oSQL &= " AND Name  = " & DataManagerCommon.FormatSQLString(Name)
        oSQL &= " AND BoxCode = " & DataManagerCommon.FormatSQLString(BoxCode)
        oSQL &= " AND Pack = " & DataManagerCommon.FormatSQLString(BoxesPerBox)
        oSQL &= " AND ExternalSequenceNumber = " & DataManagerCommon.FormatSQLString(Item)

        Return Me.GetDataTable(oSQL)
    End Function

End Class
