' Reads customer and customer-group delivery settings from SQL Server and turns them into
' transit-day counts, weekday calculations, calendar weeks and product and color availability
' lists. Methods that query directly open their own connection from ConnString, run text commands
' on it, and close and dispose the connection, command and any reader in a Finally block, so no
' connection state is shared between calls. The weekday methods all read
' tblCustomersAndShippingDays, where each row pairs a shipping Day with a DeliveryDay.
' GetCustomerEstimatedShippingDay relies on GetDayOfWeekNumber to compare weekdays in
' Monday-to-Sunday order. Most methods rethrow database errors, but the UPC color list returns
' Nothing and the shipping-day check returns False on failure.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Tools
Imports JalriNo.Enums

Partial Public Class DBManagerCustomers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon


    ''' <summary>
    ''' Builds the group's pull-date settings and the customer's two transit times from separate
    ''' scalar queries on one open connection, then the group's per-product-type variance times from
    ''' a reader.
    ''' </summary>
    Public Overloads Function GetCustomerGroupSpecifications(CustomerId As Integer) As CustomerGroupSpecifications
        Dim oConn As New SqlClient.SqlConnection(ConnString)
        Dim oCmd As New SqlClient.SqlCommand()
        Dim sSQL As String
        Dim oDR As SqlClient.SqlDataReader
        Dim oProductType As ProductType
        Dim Result As New CustomerGroupSpecifications()

        Try
            oConn.Open()
            oCmd.Connection = oConn
            oCmd.CommandType = CommandType.Text

            sSQL = "SELECT PullDateTitle FROM tblCustomerGroups"
            sSQL = sSQL & " WHERE GroupId = (SELECT GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " & CustomerId.ToString & ")"
            oCmd.CommandText = sSQL
            ' When the customer or group row is missing, ExecuteScalar returns Nothing, which is
            ' not DBNull, so the Convert.ToString and CInt calls that follow turn it into "" and
            ' 0, the same values a NULL column gives.
            If Not oCmd.ExecuteScalar() Is DBNull.Value Then
                Result.PullDateTitle = Convert.ToString(oCmd.ExecuteScalar())
            Else
                Result.PullDateTitle = ""
            End If

            sSQL = "SELECT PullDateFormat FROM tblCustomerGroups"
            sSQL = sSQL & " WHERE GroupId = (SELECT GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " & CustomerId.ToString & ")"
            oCmd.CommandText = sSQL
            If Not oCmd.ExecuteScalar() Is DBNull.Value Then
                Result.PullDateFormat = Convert.ToString(oCmd.ExecuteScalar())
            Else
                Result.PullDateFormat = ""
            End If

            sSQL = "SELECT TransitTime1 FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
            oCmd.CommandText = sSQL
            If Not oCmd.ExecuteScalar() Is DBNull.Value Then
                Result.TransitTime1 = CInt(oCmd.ExecuteScalar())
            Else
                Result.TransitTime1 = 0
            End If

            sSQL = "SELECT TransitTime2 FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString
            oCmd.CommandText = sSQL
            If Not oCmd.ExecuteScalar() Is DBNull.Value Then
                Result.TransitTime2 = CInt(oCmd.ExecuteScalar())
            Else
                Result.TransitTime2 = 0
            End If

            sSQL = "SELECT * FROM tblCustomerGroupsAndProductTypes "
            sSQL = sSQL & " WHERE GroupId = (SELECT GroupId FROM qryGroupsAndCustomers WHERE CustomerId = " & CustomerId.ToString & ")"
            oCmd.CommandText = sSQL
            ' The reader is the last command on this connection, so no other command has to run
            ' while it is open.
            oDR = oCmd.ExecuteReader()
            Do While oDR.Read()
                oProductType = New ProductType()
                oProductType.Id = CInt(oDR("ProductTypeId"))
                oProductType.VarianceTime = CInt(oDR("VarianceTime"))
                Result.ProductTypes.Add(oProductType)
            Loop

            ' With no rows configured for the group, five placeholder types are added with ids 0
            ' through 4 and a VarianceTime of -1.
            If Result.ProductTypes.Count = 0 Then
                For i As Integer = 0 To 4
                    oProductType = New ProductType()
                    oProductType.Id = i
                    oProductType.VarianceTime = -1
                    Result.ProductTypes.Add(oProductType)
                Next
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not oDR Is Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
            End If
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Sums the customer's two default transit times, counting each NULL as 0 (for example 2 and
    ''' NULL give 2). An unknown customer makes ExecuteScalar return Nothing, and Integer.Parse then
    ''' throws, which is passed on to the caller.
    ''' </summary>
    Public Function GetCustomerTotalDefaultTransitDays(CustomerId As Integer) As Integer
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oResult As Integer = 0

        oCmd.Connection = New SqlClient.SqlConnection(ConnString)
        oCmd.CommandType = CommandType.Text
        oCmd.Connection.Open()

        Try
            oCmd.CommandText = " SELECT IsNull(TransitTime1,0) + IsNull(TransitTime2,0) AS TransitTime FROM tblCustomers "
            oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString()
            oResult = Integer.Parse(oCmd.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Returns the transit time set for the given shipping weekday, or falls back to the customer's
    ''' default transit times when that weekday has no row or a NULL value.
    ''' </summary>
    Public Function GetCustomerTotalTransitDays(CustomerId As Integer, DayOfWeek As DayOfWeek) As Integer
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oResult As Integer = 0

        oCmd.Connection = New SqlClient.SqlConnection(ConnString)
        oCmd.CommandType = CommandType.Text
        oCmd.Connection.Open()

        Try
            oCmd.CommandText = " SELECT TransitTime FROM tblCustomersAndShippingDays "
            oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString()
            ' The weekday is written as its .NET number, where Sunday is 0 and Saturday is 6.
            oCmd.CommandText = oCmd.CommandText & " AND Day = " & Integer.Parse(CInt(DayOfWeek)).ToString()

            Dim [oR] As Object = oCmd.ExecuteScalar()
            If [oR] Is Nothing OrElse [oR] Is DBNull.Value Then
                ' Here ISNULL wraps the sum rather than each column, so a NULL in either column
                ' gives 0 (2 and NULL give 0), unlike GetCustomerTotalDefaultTransitDays, which
                ' gives 2.
                oCmd.CommandText = " SELECT IsNull(TransitTime1 + TransitTime2,0) AS TransitTime FROM tblCustomers "
                oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString
                oResult = Integer.Parse(oCmd.ExecuteScalar())
            Else
                oResult = Integer.Parse(CStr([oR]))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Finds the customer's next delivery weekday after the given one, wrapping round to the
    ''' earliest weekday of the week. With deliveries on Tuesday (2) and Friday (5), Wednesday gives
    ''' Friday and Saturday gives Tuesday. It returns Nothing when the customer has no rows.
    ''' </summary>
    Public Function GetCustomerNextEstimatedDeliveryDay(CustomerId As Integer, CurrentDayOfWeek As DayOfWeek) As DayOfWeek?
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oResult As DayOfWeek? = Nothing
        Dim oEstimatedDeliveryDay As DayOfWeek
        Dim oDR As SqlClient.SqlDataReader
        Dim oDayFound As Boolean = False
        Dim oCounter As Integer = 0



        oCmd.Connection = New SqlClient.SqlConnection(ConnString)
        oCmd.CommandType = CommandType.Text
        oCmd.Connection.Open()

        Try
            oCmd.CommandText = " SELECT TOP 1 DeliveryDay FROM tblCustomersAndShippingDays "
            oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString()
            oCmd.CommandText = oCmd.CommandText & " AND DeliveryDay > " & CInt(CurrentDayOfWeek).ToString()
            oCmd.CommandText = oCmd.CommandText & " ORDER BY DeliveryDay ASC "
            Dim obj As Object = oCmd.ExecuteScalar()
            If obj IsNot Nothing Then
                oResult = CType(CInt(obj), DayOfWeek)
            End If

            ' Only reached when no delivery day is later in the week, so the smallest day up to
            ' and including the current one is the next delivery after wrapping.
            If Not oResult.HasValue Then
                oCmd.CommandText = " SELECT TOP 1 DeliveryDay FROM tblCustomersAndShippingDays "
                oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString()
                oCmd.CommandText = oCmd.CommandText & " AND DeliveryDay <= " & CInt(CurrentDayOfWeek).ToString()
                oCmd.CommandText = oCmd.CommandText & " ORDER BY DeliveryDay ASC "
                obj = oCmd.ExecuteScalar()
                If obj IsNot Nothing Then
                    oResult = CType(CInt(obj), DayOfWeek)
                End If

            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
                oDR = Nothing
            End If
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Walks the customer's rows from the highest shipping Day downwards and returns the
    ''' DeliveryDay of the row just after the first row whose DeliveryDay equals the given weekday.
    ''' </summary>
    Public Function GetCustomerPreviousEstimatedDeliveryDay(CustomerId As Integer, CurrentDayOfWeek As DayOfWeek) As DayOfWeek?
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oResult As DayOfWeek?
        Dim oFirstDay As DayOfWeek
        Dim oDR As SqlClient.SqlDataReader
        Dim oDayFound As Boolean = False
        Dim oCounter As Integer = 0

        oCmd.Connection = New SqlClient.SqlConnection(ConnString)
        oCmd.CommandType = CommandType.Text
        oCmd.Connection.Open()

        Try
            oCmd.CommandText = " SELECT DeliveryDay FROM tblCustomersAndShippingDays "
            oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString()
            oCmd.CommandText = oCmd.CommandText & " ORDER BY Day DESC "
            oDR = oCmd.ExecuteReader()
            Do While oDR.Read()
                ' The first row read is kept as the wrap-around answer for when the match is on
                ' the last row or no row matches at all.
                If oCounter = 0 Then
                    oFirstDay = CType(oDR("DeliveryDay"), DayOfWeek)
                End If

                ' Checked before the match test, so the value taken is from the row after the
                ' matching one, never from the matching row itself.
                If oDayFound Then
                    oResult = CType(oDR("DeliveryDay"), DayOfWeek)
                    Exit Do
                End If

                If CInt(oDR("DeliveryDay")) = CInt(CurrentDayOfWeek) Then
                    oDayFound = True
                End If
                oCounter += 1
            Loop

            ' With no rows at all, oFirstDay keeps its default value 0, so the method returns
            ' DayOfWeek.Sunday rather than Nothing.
            If Not oResult.HasValue Then
                oResult = oFirstDay
            End If


        Catch ex As Exception
            Throw ex
        Finally
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
                oDR = Nothing
            End If
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

        Return oResult

    End Function

    ''' <param name="CurrentEstimatedDeliveryDate">Current Estimated Delivery Date.</param>
    Public Function GetCustomerEstimatedShippingDay(CustomerId As Integer, CurrentEstimatedDeliveryDate As Date) As Date?
        ' Works out the shipping date for a delivery date by picking a shipping weekday from the
        ' customer's rows and placing it in the same week as the delivery date or in the week
        ' before.
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oResult As Date?
        Dim oDR As SqlClient.SqlDataReader
        Dim oNextDay As Boolean = False
        Dim oNextDay5DaysBefore As Boolean = False
        Dim oCounter As Integer = 0
        Dim oFirstDeliveryDayEqualOrGreaterThanTheCurrentDate As DayOfWeek?
        Dim oLastDeliveryDayEqualOrLessThanTheCurrentDate As DayOfWeek?
        Dim oDayOfWeekFromInputDate As DayOfWeek = CurrentEstimatedDeliveryDate.DayOfWeek

        oCmd.Connection = New SqlClient.SqlConnection(ConnString)
        oCmd.CommandType = CommandType.Text
        oCmd.Connection.Open()

        Try
            oCmd.CommandText = " SELECT DeliveryDay, Day FROM tblCustomersAndShippingDays "
            oCmd.CommandText = oCmd.CommandText & " WHERE CustomerId = " & CustomerId.ToString()
            oCmd.CommandText = oCmd.CommandText & " ORDER BY Day ASC "
            oDR = oCmd.ExecuteReader()

            ' Rows arrive by shipping Day ascending, so each of the two picks below ends up as the
            ' last qualifying row in that order.
            Do While oDR.Read()

                If oDR("DeliveryDay") Is Nothing OrElse oDR("DeliveryDay") Is DBNull.Value Then
                    oResult = Nothing
                    ' Leaving by GoTo still runs the Finally block, so the reader and connection
                    ' are closed before Nothing is returned.
                    GoTo Exit_Function
                End If
                ' The first row always sets this pick. Later rows replace it only when their
                ' delivery weekday, counted Monday=1 to Sunday=7, is on or before the input
                ' weekday, and oNextDay records whether that row's shipping Day falls after the
                ' input weekday.
                If GetDayOfWeekNumber(CType(oDR("DeliveryDay"), DayOfWeek)) <= GetDayOfWeekNumber(CurrentEstimatedDeliveryDate.DayOfWeek) OrElse Not oFirstDeliveryDayEqualOrGreaterThanTheCurrentDate.HasValue Then
                    oFirstDeliveryDayEqualOrGreaterThanTheCurrentDate = CType(oDR("Day"), DayOfWeek)
                    If GetDayOfWeekNumber(CType(oDR("Day"), DayOfWeek)) > GetDayOfWeekNumber(CurrentEstimatedDeliveryDate.DayOfWeek) Then
                        oNextDay = True
                    Else
                        oNextDay = False
                    End If
                End If

                ' This pick only accepts rows that ship and deliver in the same Monday-to-Sunday
                ' week, with both days on or before the input weekday; a Sunday shipping day (7)
                ' can never be picked here.
                If GetDayOfWeekNumber(CType(oDR("Day"), DayOfWeek)) < GetDayOfWeekNumber(CType(oDR("DeliveryDay"), DayOfWeek)) Then
                    If GetDayOfWeekNumber(CType(oDR("Day"), DayOfWeek)) <= GetDayOfWeekNumber(CurrentEstimatedDeliveryDate.DayOfWeek) Then
                        If Not (GetDayOfWeekNumber(CType(oDR("DeliveryDay"), DayOfWeek)) > GetDayOfWeekNumber(CurrentEstimatedDeliveryDate.DayOfWeek)) Then
                            oLastDeliveryDayEqualOrLessThanTheCurrentDate = CType(oDR("Day"), DayOfWeek)
                        End If
                    End If
                End If

                oCounter += 1
            Loop


            Dim oResultAux As Date
            oResultAux = New Date()
            oResult = oResultAux
            ' Moves back to the Sunday that starts the input date's week, as .NET counts weeks:
            ' for a Wednesday that is 3 days back, and for a Sunday it is the input date itself.
            oResult = CurrentEstimatedDeliveryDate.AddDays(CInt(CurrentEstimatedDeliveryDate.DayOfWeek) * -1)

            If oLastDeliveryDayEqualOrLessThanTheCurrentDate.HasValue Then

                oResultAux = oResult.Value
                oResult = oResultAux.AddDays(GetDayOfWeekNumber(oLastDeliveryDayEqualOrLessThanTheCurrentDate.Value))
                oResultAux = oResult.Value
                ' Adding the Monday-based number can land after the input date only when the input
                ' is a Sunday. For example, a Sunday input with a Tuesday shipping day lands two
                ' days later, Tuesday (2) is greater than Sunday (0), so 7 days are taken off,
                ' giving the Tuesday five days earlier.
                If CInt(oResultAux.DayOfWeek) > CInt(oDayOfWeekFromInputDate) Then
                    oResultAux = oResult.Value
                    oResult = oResultAux.AddDays(-7)
                End If
            Else
                oResultAux = oResult.Value
                ' With no rows, oFirstDeliveryDayEqualOrGreaterThanTheCurrentDate has no value, so
                ' .Value throws and the error is rethrown to the caller.
                oResult = oResultAux.AddDays(GetDayOfWeekNumber(oFirstDeliveryDayEqualOrGreaterThanTheCurrentDate.Value))
                ' A shipping day later in the week than the input, or any pick on a Sunday input,
                ' would otherwise give a date after the delivery, so the date is moved back a
                ' week.
                If oNextDay OrElse oDayOfWeekFromInputDate = DayOfWeek.Sunday Then
                    oResultAux = oResult.Value
                    oResult = oResultAux.AddDays(-7)
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
                oDR = Nothing
            End If
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try
Exit_Function:
        Return oResult
    End Function


    ''' <summary>
    ''' Renumbers weekdays so Monday is 1 and Sunday is 7 instead of 0, putting Sunday last when
    ''' comparing days within a week.
    ''' </summary>
    Protected Function GetDayOfWeekNumber(DayOfWeek As DayOfWeek) As Integer

        Return IIf(DayOfWeek = 0, 7, DayOfWeek)

    End Function

    ''' <summary>
    ''' Loads the calendar week stored for a customer group and period, using only the first
    ''' matching row. It returns Nothing when no row matches.
    ''' </summary>
    Public Function GetCustomerGroupCalendarWeek(CustomerGroupId As Integer, PeriodId As Integer) As CustomerGroupCalendarWeek
        Dim oConn As New SqlClient.SqlConnection(ConnString)
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oDR As SqlClient.SqlDataReader
        Dim oCustomerGroupCalendarWeeks As CustomerGroupCalendarWeek

        oConn.Open()
        oCmd.Connection = oConn
        Try

            oCmd.CommandText = "SELECT * FROM tblCustomerGroupsCalendar" _
            & " WHERE CustomerGroupId = " & CustomerGroupId.ToString _
            & " AND PeriodId = " & PeriodId.ToString

            oDR = oCmd.ExecuteReader()
            If oDR.Read Then
                oCustomerGroupCalendarWeeks = LoadCustomerGroupCalendarWeek(oDR)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
            End If
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try
        Return oCustomerGroupCalendarWeeks
    End Function

    ''' <summary>
    ''' Fills a calendar week from the current reader row and adds one Dates entry, with an empty
    ''' Values dictionary, for each day from DateFrom to DateTo.
    ''' </summary>
    Protected Function LoadCustomerGroupCalendarWeek(DataReader As IDataReader) As CustomerGroupCalendarWeek
        Dim oCustomerGroupCalendarWeek As New CustomerGroupCalendarWeek()
        oCustomerGroupCalendarWeek.Id = CInt(DataReader("CustomerGroupCalendarId"))
        oCustomerGroupCalendarWeek.PeriodId = CInt(DataReader("PeriodId"))
        oCustomerGroupCalendarWeek.DateFrom = CDate(Cast(DataReader("DateFrom"), TypeCode.DateTime, False))
        oCustomerGroupCalendarWeek.DateTo = CDate(Cast(DataReader("DateTo"), TypeCode.DateTime, False))
        oCustomerGroupCalendarWeek.Year = CInt(Cast(DataReader("Year"), TypeCode.Int32, False))
        oCustomerGroupCalendarWeek.YearWeek = CInt(Cast(DataReader("YearWeek"), TypeCode.Int32, False))
        oCustomerGroupCalendarWeek.PeriodWeek = CInt(Cast(DataReader("PeriodWeek"), TypeCode.Int32, False))
        oCustomerGroupCalendarWeek.Period = CInt(Cast(DataReader("Period"), TypeCode.Int32, False))

        oCustomerGroupCalendarWeek.Dates = New List(Of MultiValue(Of Date))
        ' Both ends are included: a DateFrom on Monday and a DateTo on Sunday give a difference of
        ' 6 and therefore 7 entries. When DateTo is before DateFrom, the count is negative and the
        ' list stays empty.
        Dim oDaysBetweenDatesFromTo As Integer = oCustomerGroupCalendarWeek.DateTo.Subtract(oCustomerGroupCalendarWeek.DateFrom).Days
        Dim oCount As Integer
        For oCount = 0 To oDaysBetweenDatesFromTo
            oCustomerGroupCalendarWeek.Dates.Add(New MultiValue(Of Date)() With {.Entity = oCustomerGroupCalendarWeek.DateFrom.AddDays(oCount), .Values = New Dictionary(Of String, Object)})
        Next

        Return oCustomerGroupCalendarWeek
    End Function


    ''' <summary>
    ''' Returns the recipe identifiers whose UPC the group offers on the delivery date, with
    ''' DateFrom and DateTo both counted as inclusive bounds.
    ''' </summary>
    Public Function GetProductsAvailabilitiesByDate(CustomerGroupId As Integer, DeliveryDate As Date) As List(Of CustomerRecipeIdentifier)
        Dim oConn As New SqlClient.SqlConnection(ConnString)
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oDR As SqlClient.SqlDataReader
        Dim oCustomerRecipeIdentifiers As New List(Of CustomerRecipeIdentifier)

        oConn.Open()
        oCmd.Connection = oConn
        ' The outer select filters identifiers only by UPC, so identifiers of other groups that
        ' share an available UPC are returned as well.
        oCmd.CommandText = "select * from tblCustomerRecipeIdentifiers where UPC IN (" _
                             + "SELECT DISTINCT UPC FROM tblCustomerGroupSpecialOrderProductsAvailability" _
                             + " WHERE  CustomerGroupId = " + CustomerGroupId.ToString _
                             + " AND DateFrom <=  " + FormatSQLString(DeliveryDate) _
                             + " AND DateTo >=  " + FormatSQLString(DeliveryDate) + " )"
        Try
            oDR = oCmd.ExecuteReader()
            Do While oDR.Read()
                oCustomerRecipeIdentifiers.Add(LoadCustomerRecipeIdentifier(oDR))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
                oDR.Dispose()
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()
        End Try

        Return oCustomerRecipeIdentifiers
    End Function

    Public Function GetProductsAvailabilityByDateDataTable(CustomerGroupId As Integer, CustomerId As Integer, DeliveryDate As Date) As DataTable
        ' Lists each UPC available to the group on the date with a name taken from the group's
        ' recipe identifiers. Trailing spaces are ignored when matching, MAX picks one name when
        ' several match, and '[Not Defined]' is used when none does.
        Dim oSql As String = _
         " SELECT DISTINCT UPC, " _
         + "      Name = ISNULL((SELECT Max(Name) FROM tblCustomerRecipeIdentifiers" _
         + "                      WHERE CustomerGroupId = tblCustomerGroupSpecialOrderProductsAvailability.CustomerGroupId" _
         + "                      AND RTRIM(UPC) = RTRIM(tblCustomerGroupSpecialOrderProductsAvailability.UPC) )" _
         + ",'[Not Defined]') " _
         + " FROM tblCustomerGroupSpecialOrderProductsAvailability " _
         + " WHERE CustomerGroupId = " + CustomerGroupId.ToString _
         + " AND DateFrom <=  " + FormatSQLString(DeliveryDate) _
         + " AND DateTo >=  " + FormatSQLString(DeliveryDate)

        Return GetDataTable(oSql)

    End Function


    ''' <summary>
    ''' Lists the FlowerColorId of every availability row for the group and UPC, with no date
    ''' filter, so a color appears once per matching row.
    ''' </summary>
    Public Function GetColorsAvailabilitiesByUPC(CustomerGroupId As Integer, UPC As String) As List(Of Integer)
        Dim oConn As New SqlClient.SqlConnection(ConnString)
        Dim oCmd As New SqlClient.SqlCommand()
        Dim oDR As SqlClient.SqlDataReader
        Dim oResult As New List(Of Integer)


        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandText = " SELECT * FROM tblCustomerGroupSpecialOrderProductsAvailability" _
                            & " WHERE CustomerGroupId = " & CustomerGroupId.ToString _
                            & " AND RTRIM(UPC) = @UPC"
        ' The UPC is trimmed at both ends while the column only loses trailing spaces, so stored
        ' values with leading spaces never match.
        oCmd.Parameters.AddWithValue("@UPC", UPC.Trim)

        Try
            oDR = oCmd.ExecuteReader()
            Do While oDR.Read
                oResult.Add(CInt(oDR("FlowerColorId")))
            Loop
        Catch ex As Exception
            ' Callers get Nothing on any error and an empty list when nothing matches, and must
            ' tell these two cases apart.
            oResult = Nothing
        Finally
            If oDR IsNot Nothing AndAlso Not oDR.IsClosed Then
                oDR.Close()
                oDR.Dispose()
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()
        End Try

        Return oResult
    End Function

    Public Function GetColorsAvailabilitiesByUPCDT(CustomerGroupId As Integer, UPC As String) As DataTable


        Dim oSql As String

        ' Single quotes in the UPC are doubled to keep it a valid SQL string literal. The match is
        ' exact, with no trimming and no date filter.
        oSql = "SELECT * FROM qryCustomerGroupSpecialOrderProductsAvailability" _
              & " WHERE CustomerGroupId = " & CustomerGroupId.ToString _
              & " AND UPC = '" & Replace(UPC, "'", "''") & "'"

        Return GetDataTable(oSql)

    End Function


    ''' <summary>
    ''' Returns each distinct color id and name available for the group and UPC on the delivery
    ''' date, with both date bounds inclusive.
    ''' </summary>
    Public Function GetColorsAvailabilitiesByUPCDataTable(CustomerGroupId As Integer, UPC As String, DeliveryDate As Date) As DataTable
        Dim oSql As String

        oSql = "SELECT DISTINCT FlowerColorId, FlowerColorName FROM qryCustomerGroupSpecialOrderProductsAvailability" _
              + " WHERE CustomerGroupId = " + CustomerGroupId.ToString _
              + " AND UPC = '" + Replace(UPC, "'", "''") + "'" _
              + " AND DateFrom<=" + FormatSQLString(DeliveryDate) _
              + " AND DateTo>=" + FormatSQLString(DeliveryDate)

        Return GetDataTable(oSql)

    End Function

    ''' <summary>
    ''' Reports whether the customer has at least one row for the given shipping Day number.
    ''' </summary>
    Public Function HasCustomerShippingDay(CustomerId As Integer, Day As Integer) As Boolean
        Dim oConn As New SqlClient.SqlConnection(ConnString)
        Dim oCmd As New SqlClient.SqlCommand()
        Dim Result As Boolean = False
        Dim oSQL As String
        Dim oResult As Integer = 0

        oSQL = " SELECT COUNT (*) FROM tblCustomersAndShippingDays WHERE CustomerId = " & CustomerId.ToString
        oSQL = oSQL & " AND Day = " & Day.ToString
        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandText = oSQL
        Try
            oResult = Integer.Parse(oCmd.ExecuteScalar())
        Catch ex As Exception
            ' A failed query counts as zero rows, so the method returns False instead of throwing.
            oResult = 0
        Finally
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()
        End Try

        If oResult > 0 Then
            Result = True
        Else
            Result = False
        End If

        Return Result

    End Function

End Class
