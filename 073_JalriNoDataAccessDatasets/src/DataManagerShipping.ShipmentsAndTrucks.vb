Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Tools
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports itextsharp.text
Imports itextsharp.text.pdf
Imports System.Web
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Shipments"
    ''' <summary>
    ''' Gets the Order lines by serach shipment params
    ''' </summary>
    ''' <param name="SearchParamsShipments">Search parameters</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>9/30/2015</remarks>
    Function GetOrderLinesAndShipmentsBySearchParams(ByVal SearchParamsShipments As SearchShipmentsParams, ByVal companyType As Integer, ByVal AllowPartializationsOnShipments As Boolean) As DataTable

        ' The query is built from two strings: SqlString holds the SELECT and FROM head and
        ' sqlFilters holds the WHERE clause. They are joined only at the end, and the two branches
        ' there join them in different ways, so neither string may carry an ORDER BY before then.
        Dim SqlString As String = ""
        Dim sqlFields As String = ""
        Dim sqlFilters As String = ""

        'Get Count index pagining
        If SearchParamsShipments.ItemsPerPage <> Nothing And SearchParamsShipments.CurrentPage <> Nothing Then 'With Pagings
            ' Paging is on only when both ItemsPerPage and CurrentPage are non-zero, because
            ' Nothing for an Integer is 0. The head then opens a CTE named Lines that numbers
            ' every filtered row by the same ToOrderBy expression used for the final sort. Its
            ' closing parenthesis and the page window are added after the filters.
            SqlString &= "WITH Lines as (SELECT *, ROW_NUMBER() OVER(ORDER BY " & ToOrderBy(SearchParamsShipments.SortBy, SearchParamsShipments.SortMode) & ") AS IndexRow "
        Else 'Without Pagining
            ' Without paging, the whole filtered result comes back in one table.
            SqlString &= " SELECT qryOrderLinesAndShipments.* "
        End If


        'Get All lines
        If companyType = Enums.CompanyType.Bouquetera AndAlso AllowPartializationsOnShipments Then
            ' The MRP view is aliased to the plain view's name, so every filter below that
            ' qualifies a column with qryOrderLinesAndShipments works unchanged against either
            ' source.
            SqlString &= " FROM dbo.qryOrderLinesAndShipmentsMRP AS qryOrderLinesAndShipments "
        Else
            SqlString &= " FROM dbo.qryOrderLinesAndShipments "
        End If

        ' Starting with 1=1 lets each optional filter below begin with AND, whichever of them are
        ' present.
        sqlFilters = " WHERE 1=1 "

        ' DateTo
        If (SearchParamsShipments.DateTo.HasValue = False) Then
            ' A missing DateTo is copied from DateFrom, which turns the search into a single-day
            ' range. The copy is written into the caller's parameter object, and
            ' GetShipmentPartializations later sends it as @DateTo. When DateFrom is also Nothing,
            ' both stay Nothing and no date filter is added.
            SearchParamsShipments.DateTo = SearchParamsShipments.DateFrom
        End If

        'Evaluate DateType Search
        'Due Date
        If SearchParamsShipments.SearchDateType = SearchDateType.DueDate Then
            If SearchParamsShipments.DateFrom.HasValue Then
                ' Dates go into the SQL as invariant-culture yyyyMMdd text with a time suffix, so
                ' the bounds read the same whatever the culture. The range runs from 00:00 on
                ' DateFrom to 23:59 on DateTo.
                sqlFilters &= " AND DueDate >= '" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
                sqlFilters &= " AND DueDate <= '" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If

        'Delivery Date
        If SearchParamsShipments.SearchDateType = SearchDateType.DeliveryDate Then
            If SearchParamsShipments.DateFrom.HasValue Then
                ' Same range as the due-date case, applied to DeliveryDate.
                sqlFilters &= " AND DeliveryDate >= '" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
                sqlFilters &= " AND DeliveryDate <= '" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If

        'Shipment Date Search
        If SearchParamsShipments.SearchDateType = SearchDateType.ShipmentDate Then
            If SearchParamsShipments.DateFrom.HasValue Then
                ' Line dates are not compared directly here. A line matches when it has at least
                ' one shipment line with Boxes above 0 in a shipment whose ShipmentDate lies in
                ' the range, so lines with no such shipment drop out.
                sqlFilters &= " AND LineId IN ("
                sqlFilters &= " SELECT DISTINCT LineId FROM tblOrderLines "
                sqlFilters &= " WHERE LineId IN (SELECT OrderLineId FROM tblOrderShipmentLines WHERE Boxes > 0 AND OrderShipmentId IN "
                sqlFilters &= " (SELECT OrderShipmentId FROM tblOrdershipments WHERE ShipmentDate BETWEEN "
                sqlFilters &= "'" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND "
                sqlFilters &= "'" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')))"
            End If
        End If

        'Confirm Date Search
        If SearchParamsShipments.SearchDateType = SearchDateType.ConfirmDate Then
            If SearchParamsShipments.DateFrom.HasValue Then
                ' ConfirmDate builds the same subquery on ShipmentDate as the ShipmentDate case,
                ' so both choices return the same rows.
                sqlFilters &= " AND LineId IN ("
                sqlFilters &= " SELECT DISTINCT LineId FROM tblOrderLines "
                sqlFilters &= " WHERE LineId IN (SELECT OrderLineId FROM tblOrderShipmentLines WHERE Boxes > 0 AND OrderShipmentId IN "
                sqlFilters &= " (SELECT OrderShipmentId FROM tblOrdershipments WHERE ShipmentDate BETWEEN "
                sqlFilters &= "'" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND "
                sqlFilters &= "'" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')))"
            End If
        End If
        'Ship date
        If SearchParamsShipments.SearchDateType = SearchDateType.ShipDate Then
            If SearchParamsShipments.DateFrom.HasValue Then
                ' ShipDate is qualified with the view alias. It is also the only date type that
                ' makes GetShipmentPartializations send @DateType 1.
                sqlFilters &= " AND qryOrderLinesAndShipments.shipDate >= '" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
                sqlFilters &= " AND qryOrderLinesAndShipments.shipDate <= '" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If
        'Status orders
        If SearchParamsShipments.StatusSearchOrders = 0 Then
            ' StatusSearchOrders is nullable. When it is Nothing, each comparison yields Nothing,
            ' which If treats as False, so no status filter is added. The value 0 keeps lines with
            ' boxes still to ship, 1 keeps any line where ordered and shipped differ, and 2 keeps
            ' lines shipped beyond the order. For Boxes 10 and BoxesShipped 7 the difference is 3,
            ' which passes 0 and 1 but not 2.
            sqlFilters &= " AND (qryOrderLinesAndShipments.Boxes - BoxesShipped) > 0 "
        ElseIf SearchParamsShipments.StatusSearchOrders = 1 Then
            sqlFilters &= " AND (qryOrderLinesAndShipments.Boxes - BoxesShipped) <> 0 "
        ElseIf SearchParamsShipments.StatusSearchOrders = 2 Then
            sqlFilters &= " AND (qryOrderLinesAndShipments.Boxes - BoxesShipped) < 0 "
        End If
        'OrderNumber
        If SearchParamsShipments.OrderNumber > -1 AndAlso Not String.IsNullOrEmpty(SearchParamsShipments.PONumber) Then
            ' When both an order number and PO text are given, they are joined with OR inside
            ' parentheses, so a line matching either one passes and the rest of the AND chain
            ' stays intact. OrderNumber has no initializer, so it is 0 unless set, and only a
            ' negative value leaves the order filter out.
            sqlFilters &= " AND (qryOrderLinesAndShipments.OrderId = " & SearchParamsShipments.OrderNumber.ToString()
            sqlFilters &= " OR PONumber LIKE '%" & SearchParamsShipments.PONumber.Replace("'", "''") & "%' )"
        Else
            If SearchParamsShipments.OrderNumber > -1 Then
                sqlFilters &= " AND qryOrderLinesAndShipments.OrderId = " & SearchParamsShipments.OrderNumber.ToString()
            ElseIf Not String.IsNullOrEmpty(SearchParamsShipments.PONumber) Then
                ' The PO number is matched as a substring, with single quotes doubled so the text
                ' stays inside its literal.
                sqlFilters &= " AND PONumber LIKE '%" & SearchParamsShipments.PONumber.Replace("'", "''") & "%' "

            End If
        End If
        'Final CustomerId
        If SearchParamsShipments.FinalCustomerIds <> "" AndAlso Not String.IsNullOrEmpty(SearchParamsShipments.FinalCustomerIds) Then
            ' In Visual Basic a Nothing string compares equal to "", so both tests skip a Nothing
            ' or empty list. The list text goes through ToIdList before it is placed in IN.
            sqlFilters &= " AND FinalCustomerId IN (" & ToIdList(SearchParamsShipments.FinalCustomerIds) & ") "
        End If
        'CustomerId
        If SearchParamsShipments.CustomerIds <> "" AndAlso Not String.IsNullOrEmpty(SearchParamsShipments.CustomerIds) Then
            sqlFilters &= " AND CustomerId IN (" & ToIdList(SearchParamsShipments.CustomerIds) & ") "
        End If
        'ProductCode
        If Not String.IsNullOrEmpty(SearchParamsShipments.Product) Then

            ' Text containing % is treated as a comma-separated list of LIKE patterns used exactly
            ' as typed. Each pattern is tried against ProductCode, ProductName and VendorCode, and
            ' the groups are joined with OR. For example, "RO%,CA%" becomes AND ( (… LIKE 'RO%' …)
            ' OR (… LIKE 'CA%' …) ).
            If SearchParamsShipments.Product.Contains("%") Then

                Dim counter As Integer = 0
                Dim cadNumber As String()
                cadNumber = SearchParamsShipments.Product.ToString().Split(",")

                sqlFilters &= " AND ("
                For Each number As String In cadNumber
                    counter += 1
                    sqlFilters &= " ("
                    sqlFilters &= " ProductCode LIKE '" & number.Replace("'", "''") & "' "
                    sqlFilters &= " OR ProductName LIKE '" & number.Replace("'", "''") & "' "
                    sqlFilters &= " OR VendorCode  LIKE '" & number.Replace("'", "''") & "' "
                    ' The counter is compared with the pattern count so that only groups before
                    ' the last one are followed by OR. With two patterns, the first group ends ")
                    ' OR " and the second ends ") ".
                    If counter < cadNumber.Length Then sqlFilters &= ") OR " Else sqlFilters &= ") "
                Next
                sqlFilters &= ") "

            Else
                ' Text without % is wrapped in % on both sides, so it matches anywhere within any
                ' of the three columns.
                sqlFilters &= " AND ("
                sqlFilters &= "         ProductCode LIKE '%" & SearchParamsShipments.Product.Replace("'", "''") & "%' "
                sqlFilters &= "      OR ProductName LIKE '%" & SearchParamsShipments.Product.Replace("'", "''") & "%' "
                sqlFilters &= "      OR VendorCode  LIKE '%" & SearchParamsShipments.Product.Replace("'", "''") & "%' "
                sqlFilters &= "      ) "

            End If

        End If
        'Box CodeName
        If Not String.IsNullOrEmpty(SearchParamsShipments.BoxCode) Then
            ' Box size is an exact match, not a LIKE.
            sqlFilters &= " AND BoxSizeCode = '" & SearchParamsShipments.BoxCode.Replace("'", "''") & "'"
        End If
        'Sales Program
        If SearchParamsShipments.SalesProgram <> Enums.SalesProgram.All Then
            ' The enum is written into the SQL as the number its GetHashCode returns.
            ' SalesProgram.All, the default, adds no filter.
            sqlFilters &= " AND SalesProgram = " & SearchParamsShipments.SalesProgram.GetHashCode.ToString()
        End If
        'ExcludeLocalMarket
        If SearchParamsShipments.ExcludeLocalMarket Then
            ' Lines for one fixed customer code are dropped. The code is compared after LTRIM, so
            ' leading spaces in the stored value do not matter.
            sqlFilters &= " AND LTRIM(CustomerCode) <> 'ML01990' "
        End If

        Dim dt As DataTable
        If companyType = Enums.CompanyType.Bouquetera AndAlso AllowPartializationsOnShipments Then
            ' In this branch the head and filters go to the stored procedure as text with no ORDER
            ' BY appended. The procedure gets the sort field and mode as separate parameters.
            dt = GetShipmentPartializations(SqlString & sqlFilters, SearchParamsShipments)
        Else
            'Order Codition With Pagings
            If SearchParamsShipments.ItemsPerPage <> Nothing And SearchParamsShipments.CurrentPage <> Nothing Then 'Append the final bracket to the With Statement
                ' The page window keeps rows numbered from (CurrentPage - 1) * ItemsPerPage + 1
                ' through (CurrentPage - 1) * ItemsPerPage + ItemsPerPage, so page 3 with 20 per
                ' page gives rows 41 to 60. MaxIndex repeats the total filtered row count on every
                ' row, so the caller can work out the page count.
                SqlString &= sqlFilters & ") SELECT (SELECT COUNT(*) FROM Lines) AS MaxIndex, * FROM Lines WHERE IndexRow BETWEEN ((" & SearchParamsShipments.CurrentPage.ToString().Trim() & " - 1) * " & SearchParamsShipments.ItemsPerPage.ToString().Trim() & ") + 1  AND ((" & SearchParamsShipments.CurrentPage.ToString().Trim() & "- 1) * " & SearchParamsShipments.ItemsPerPage.ToString().Trim() & ") + " & SearchParamsShipments.ItemsPerPage.ToString().Trim() & " "

            End If
            ' ORDER BY is appended in both the paged and unpaged forms. With paging, it sorts the
            ' page rows selected from Lines.
            SqlString &= " ORDER BY " & ToOrderBy(SearchParamsShipments.SortBy, SearchParamsShipments.SortMode)
            dt = GetDataTable(SqlString)
            ' The query text is logged after the query has run.
            Logs.InsertLog(SqlString)
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Runs the GetShipmentPartializations procedure over the query text built by
    ''' GetOrderLinesAndShipmentsBySearchParams. The command is given a Nothing transaction, so it
    ''' runs in no explicit transaction. The Finally block closes and disposes the connection and
    ''' the command whether Fill succeeds or throws.
    ''' </summary>
    Private Function GetShipmentPartializations(ByVal SQLString As String, ByVal SearchParamsShipments As SearchShipmentsParams) As DataTable
        Dim dt As New DataTable
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction = Nothing
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(dbConnection)
        Dim eventType As Integer = 0

        '--Open Connection
        cn.Open()
        cmd.Connection = cn
        cmd.Transaction = tran
        Try
            ' @DateType is 1 only for a ShipDate search and 0 for every other date type.
            If SearchParamsShipments.SearchDateType = SearchDateType.ShipDate Then
                eventType = 1
            End If
            '-Set command information
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetShipmentPartializations"
            '-Set parameters to send
            cmd.Parameters.AddWithValue("@strSQL", SQLString)
            cmd.Parameters.AddWithValue("@OrderBy", SearchParamsShipments.SortBy)
            cmd.Parameters.AddWithValue("@OrderMode", SearchParamsShipments.SortMode)
            ' The DateTo sent here may be the value the caller copied from DateFrom when no end
            ' date was given.
            cmd.Parameters.AddWithValue("@DateFrom", SearchParamsShipments.DateFrom)
            cmd.Parameters.AddWithValue("@DateTo", SearchParamsShipments.DateTo)
            cmd.Parameters.AddWithValue("@DateType", eventType)

            ' Fill runs on the connection that is already open and leaves it open, so closing it
            ' is left to the Finally block.
            da.SelectCommand = cmd
            da.Fill(dt)

        Catch ex As Exception
            '-Return Error
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Gets the Order lines by serach shipment params
    ''' </summary>
    ''' <param name="SearchShipmentsParams">SearchShipmentsParams</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>9/30/2015</remarks>
    Function GetOrderShipmentLines(ByVal SearchShipmentsParams As SearchShipmentsParams) As DataTable

        ' Style 120 formats the date as yyyy-mm-dd hh:mi:ss, and char(10) keeps only the first ten
        ' characters, so DueDate comes back as date text with no time.
        Dim SqlString As String = "SELECT CONVERT(char(10),DueDate,120) AS DueDate, * FROM qryOrderShipmentLines WHERE 1=1 "

        'ShipmentType
        If SearchShipmentsParams.ShipmentType <> -1 Then
            ' -1, the default of ShipmentType, means no filter on it.
            SqlString += " AND ShipmentType = " + SearchShipmentsParams.ShipmentType.ToString
        End If
        'Name
        If SearchShipmentsParams.Name <> "" Then
            ' A Nothing Name compares equal to "" in Visual Basic and is skipped. Otherwise the
            ' trimmed name must match exactly.
            SqlString += " AND ShipmentName = '" + SearchShipmentsParams.Name.ToString.Trim.Replace("'", "''") + "'"
        End If
        'ShipmentId
        If SearchShipmentsParams.ShipmentId <> -1 Then
            ' The default ShipmentId of -1 skips this filter. Any other id is written as a quoted
            ' literal.
            SqlString += " AND OrderShipmentId = '" + SearchShipmentsParams.ShipmentId.ToString.Trim + "'"
        End If
        'Date search
        If SearchShipmentsParams.DateTo IsNot Nothing And SearchShipmentsParams.DateFrom IsNot Nothing Then
            ' Both dates give a range from 00:00 on DateFrom to 23:59 on DateTo. DateFrom alone
            ' limits the search to that one day. DateTo alone, or neither date, adds no date
            ' filter. Unlike the order-lines search, this method leaves the caller's DateTo
            ' unchanged.
            SqlString += " AND ShipmentDate BETWEEN '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" &
                         " AND '" & SearchShipmentsParams.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ElseIf SearchShipmentsParams.DateFrom IsNot Nothing And SearchShipmentsParams.DateTo Is Nothing Then
            SqlString += " AND ShipmentDate BETWEEN '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "  00:00'" &
                         " AND '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        End If
        'Boxes
        If SearchShipmentsParams.Boxes <> -1 Then
            ' Boxes acts as a minimum: with Boxes 5, only lines with 5 or more boxes are kept. The
            ' default of -1 turns the filter off.
            SqlString += " AND Boxes >=" + SearchShipmentsParams.Boxes.ToString
        End If

        'Final sort by 
        SqlString += " ORDER BY " + ToOrderBy(SearchShipmentsParams.SortBy, SearchShipmentsParams.SortMode)

        Return GetDataTable(SqlString)

    End Function

    Function GetBoxesShippedByOrderId(OrderId As Integer) As Integer
        Dim boxesShipped As Integer = 0
        Dim sqlstring As String

        ' Sums BoxesShipped over every line of the order.
        sqlstring = "SELECT Sum(BoxesShipped) AS BoxesShipped FROM tblOrderLines WHERE OrderId = " & OrderId.ToString()
        Try
            ' Any exception from the lookup or from the CInt conversion becomes -1, so -1 marks a
            ' failed lookup rather than a count.
            boxesShipped = CInt(GetScalar(sqlstring))
        Catch ex As Exception
            boxesShipped = -1
        End Try
        Return boxesShipped

    End Function

    ''' <summary>
    ''' Get Boxes shipped
    ''' </summary>
    ''' <remarks>31/03/2018</remarks>
    Function GetBoxesShipped(ByVal FieldName As String, ByVal PONumberOrderId As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        ' Builds one filter on the boxes-shipped view, chosen by FieldName. PONumber and OrderId
        ' get a substring match on PONumberOrderId. Any other field name is treated as a date
        ' column bounded by DateFrom and, when it is given, DateTo.
        Dim SqlString As String = " SELECT * FROM [qryFinalProductInventoryBoxesShipped]"
        Dim filter As String = ""
        ' FieldName is placed in the SQL as a column name, so it must be one or more letters,
        ' digits, underscores or dots. Nothing is read as "" and also fails, raising
        ' ArgumentException before any query runs.
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(FieldName, ""), "^[\w\.]+$") Then Throw New ArgumentException("Invalid field name.")

        If FieldName <> "PONumber" And FieldName <> "OrderId" Then
            If filter = "" Then
                ' DateFrom is always used as the lower bound, and a Nothing DateFrom throws
                ' NullReferenceException on Replace. DateTo gets 23:59:59 appended so that the
                ' whole last day is included.
                filter &= FieldName.ToString & " >= '" & DateFrom.Replace("'", "''") & "'"
                If DateTo <> "" Then filter &= " AND " & FieldName.ToString & " <= '" & DateTo.Replace("'", "''") & " 23:59:59'"
            Else
                filter &= " AND " & FieldName.ToString & " >= '" & DateFrom.Replace("'", "''") & "'"
                If DateTo <> "" Then filter &= " AND " & FieldName.ToString & " <= '" & DateTo.Replace("'", "''") & "' 23:59:59"
            End If
        Else
            If filter = "" Then
                ' For example, FieldName "OrderId" with "123" yields OrderId like '%123%', so any
                ' order whose id contains those digits matches.
                filter &= FieldName.ToString & " like '" & "%" & PONumberOrderId.Replace("'", "''") & "%'"
            Else
                filter &= " AND " & FieldName.ToString & " like '%" & PONumberOrderId.Replace("'", "''") & "%'"
            End If
        End If
        If filter <> "" Then
            SqlString &= " WHERE " & filter
        End If


        Return GetDataTable(SqlString)

    End Function
    ''' <summary>
    ''' Gets the Order lines by serach shipment params
    ''' </summary>
    ''' <param name="SearchShipmentsParams">SearchShipmentsParams</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>9/30/2015</remarks>
    Function GetOrderShipmentLinesSerialNumbers(ByVal SearchShipmentsParams As SearchShipmentsParams) As DataTable

        ' Reads the serial-number rows of the shipment lines, with DueDate returned as yyyy-mm-dd
        ' text as in GetOrderShipmentLines.
        Dim SqlString As String = "SELECT CONVERT(char(10),DueDate,120) AS DueDate, * FROM qryOrderShipmentLinesSerialNumbers WHERE 1=1 "



        'Name
        If SearchShipmentsParams.Name <> "" Then
            SqlString += " AND ShipmentName = '" + SearchShipmentsParams.Name.ToString.Trim.Replace("'", "''") + "'"
        End If
        'CustomerId
        If SearchShipmentsParams.CustomerIds <> "" Then
            ' The CustomerIds text passes through ToIdList and is compared with =, while the
            ' totals query below uses IN for the same field.
            SqlString += " AND CustomerId = " + ToIdList(SearchShipmentsParams.CustomerIds.ToString.Trim)
        End If

        'ShipmentId
        If SearchShipmentsParams.ShipmentId <> -1 Then
            SqlString += " AND OrderShipmentId = '" + SearchShipmentsParams.ShipmentId.ToString.Trim + "'"
        End If
        'Consecutive
        If SearchShipmentsParams.Consecutive <> "" Then
            ' The Consecutive values are turned into an IN list by ToSqlInList.
            SqlString += " AND Consecutive in(" + ToSqlInList(SearchShipmentsParams.Consecutive.ToString.Trim) + ")"
        End If

        'HomeAwbNumber
        If SearchShipmentsParams.HomeAWBNumber <> "" Then
            ' Air waybill numbers, home here and master below, are trimmed and matched as
            ' substrings.
            SqlString += " AND HomeAWBNumber LIKE '%" + SearchShipmentsParams.HomeAWBNumber.ToString.Trim.Replace("'", "''") + "%'"
        End If

        'MasterAwbNumber
        If SearchShipmentsParams.MasterAWBNumber <> "" Then
            SqlString += " AND MasterAWBNumber LIKE '%" + SearchShipmentsParams.MasterAWBNumber.ToString.Trim.Replace("'", "''") + "%'"
        End If

        'IsActive
        If SearchShipmentsParams.IsActive = True Then
            ' IsActive is nullable. Nothing matches neither branch because comparing it yields
            ' Nothing, so both active and inactive rows are returned.
            SqlString += " AND Active = 1 "
        ElseIf SearchShipmentsParams.IsActive = False Then
            SqlString += " AND Active = 0 "
        End If


        'Date search
        If SearchShipmentsParams.DateTo IsNot Nothing And SearchShipmentsParams.DateFrom IsNot Nothing Then
            ' Same date rule as GetOrderShipmentLines: both dates form a range, DateFrom alone
            ' means that single day, and DateTo alone is ignored.
            SqlString += " AND ShipmentDate BETWEEN '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" &
                         " AND '" & SearchShipmentsParams.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ElseIf SearchShipmentsParams.DateFrom IsNot Nothing And SearchShipmentsParams.DateTo Is Nothing Then
            SqlString += " AND ShipmentDate BETWEEN '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "  00:00'" &
                         " AND '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        End If

        'Final sort by 
        SqlString += " ORDER BY " + ToOrderBy(SearchShipmentsParams.SortBy, SearchShipmentsParams.SortMode)
        Return GetDataTable(SqlString)

    End Function
    'Gets the total boxes by the shipment records
    Function GetOrderShipmentLinesSerialNumbersTotalBoxe(ByVal SearchShipmentsParams As SearchShipmentsParams) As DataTable
        ' Totals FullBoxes as FEB and Boxes for each shipment and customer. The filters match
        ' GetOrderShipmentLinesSerialNumbers, except that CustomerIds goes into IN.
        Dim SqlString As String = "SELECT SUM(FullBoxes) AS FEB, SUM(Boxes) as boxes, ShipmentDate, Customer, CustomerCode, CustomerId, AirwaybillArrivalOrder, MasterAWBNumber, HomeAWBNumber, ShipmentName, PrintUsdasDate, OrderShipmentId " +
            " FROM qryOrderShipmentLinesSerialNumbers WHERE 1=1 "

        'Name
        If SearchShipmentsParams.Name <> "" Then
            SqlString += " AND ShipmentName = '" + SearchShipmentsParams.Name.ToString.Trim.Replace("'", "''") + "'"
        End If
        'CustomerId
        If SearchShipmentsParams.CustomerIds <> "" Then
            SqlString += " AND CustomerId IN(" + ToIdList(SearchShipmentsParams.CustomerIds.ToString.Trim) + ")"
        End If

        'ShipmentId
        If SearchShipmentsParams.ShipmentId <> -1 Then
            SqlString += " AND OrderShipmentId = '" + SearchShipmentsParams.ShipmentId.ToString.Trim + "'"
        End If
        'Consecutive
        If SearchShipmentsParams.Consecutive <> "" Then
            SqlString += " AND Consecutive in(" + ToSqlInList(SearchShipmentsParams.Consecutive.ToString.Trim) + ")"
        End If

        'HomeAwbNumber
        If SearchShipmentsParams.HomeAWBNumber <> "" Then
            SqlString += " AND HomeAWBNumber LIKE '%" + SearchShipmentsParams.HomeAWBNumber.ToString.Trim.Replace("'", "''") + "%'"
        End If

        'MasterAwbNumber
        If SearchShipmentsParams.MasterAWBNumber <> "" Then
            SqlString += " AND MasterAWBNumber LIKE '%" + SearchShipmentsParams.MasterAWBNumber.ToString.Trim.Replace("'", "''") + "%'"
        End If

        'IsActive
        If SearchShipmentsParams.IsActive = True Then
            SqlString += " AND Active = 1 "
        ElseIf SearchShipmentsParams.IsActive = False Then
            SqlString += " AND Active = 0 "
        End If


        'Date search
        If SearchShipmentsParams.DateTo IsNot Nothing And SearchShipmentsParams.DateFrom IsNot Nothing Then
            SqlString += " AND ShipmentDate BETWEEN '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" &
                         " AND '" & SearchShipmentsParams.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        ElseIf SearchShipmentsParams.DateFrom IsNot Nothing And SearchShipmentsParams.DateTo Is Nothing Then
            SqlString += " AND ShipmentDate BETWEEN '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "  00:00'" &
                         " AND '" & SearchShipmentsParams.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"
        End If


        ' Every non-aggregated column in the SELECT list must appear here, so a column added above
        ' must be added to this GROUP BY too. The sort column from ToOrderBy must likewise be a
        ' grouped column or one of the aggregate aliases.
        SqlString &= " GROUP BY ShipmentDate, Customer, CustomerCode, CustomerId, AirwaybillArrivalOrder, MasterAWBNumber, HomeAWBNumber, ShipmentName, PrintUsdasDate, OrderShipmentId "

        'Final sort by 
        SqlString += " ORDER BY " + ToOrderBy(SearchShipmentsParams.SortBy, SearchShipmentsParams.SortMode)

        Return GetDataTable(SqlString)

    End Function

    ''' <summary>
    ''' Stamps PrintUsdasDate with the database server's current time.
    ''' </summary>
    Function SavePrintUsdaDate(OrderShipmentId As Integer) As Boolean
        Dim cn As New SqlConnection(dbConnection)
        Dim cmd As New SqlCommand
        Dim sqlstring As String
        Dim result As Boolean = True

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text


            'Generate command
            sqlstring = "UPDATE tblOrderShipments SET PrintUsdasDate = GETDATE() WHERE OrderShipmentId = " & OrderShipmentId.ToString

            cmd.CommandText = sqlstring
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Any failure returns False instead of throwing. An id that matches no shipment still
            ' returns True, because the affected row count is not checked.
            result = False
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Gets the Boxes by Customer in one Shipment
    ''' </summary>
    ''' <param name="CustomerId">CustomerId</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>10/04/2017</remarks>
    Function GetTotalBoxes(ByVal OrderShipmentId As Integer, ByVal CustomerId As String) As DataTable
        ' The CustomerId argument is matched against CustomerCode, with the argument trimmed and
        ' the column passed through LTRIM. The sums are grouped by CustomerId, so the result has
        ' one row per customer id carrying that code, or no rows.
        Dim SqlString As String = ""
        SqlString = "SELECT SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FEB, CustomerId " +
            "FROM qryOrderShipmentLines  " +
            "WHERE OrderShipmentId = " & OrderShipmentId.ToString + " AND LTRIM(CustomerCode) = '" & CustomerId.Trim.Replace("'", "''") & "' " +
            "GROUP BY CustomerId "
        Return GetDataTable(SqlString)

    End Function

    ''' <summary>
    ''' Store the box ids selected for shipping
    ''' </summary>
    ''' <param name="ZoneId">ZoneId to store boxes in (when doing EDI processing this does not have to be assigned. When sending manually (from receiving of the customer directly) this can be assigned)</param>
    ''' <param name="BoxIds">BoxIds</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>11/01/2017</remarks>
    Function StoreBoxIds(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal BoxIds As String) As Boolean
        ' Runs two updates on one connection with no transaction, so the first stays applied if
        ' the second fails.
        Dim cn As New SqlConnection(dbConnection)
        Dim cmd As New SqlCommand
        Dim sqlstring As String
        Dim result As Integer
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            ' Stamps DateStored only on this company's listed boxes that have no pallet and still
            ' have Status -1. This update must run before the zone update, which moves Status away
            ' from -1 and would stop the stamp from applying.
            sqlstring = "UPDATE tblFinalProductInventory SET"
            sqlstring &= " DateStored = GETDATE()"
            sqlstring &= " WHERE CompanyId = " & CompanyId.ToString
            sqlstring &= " AND BoxId IN(" & ToIdList(BoxIds) & ")"
            sqlstring &= " AND Status = -1"
            sqlstring &= " AND PalletId IS NULL"
            cmd.CommandText = sqlstring
            result = cmd.ExecuteNonQuery()

            'Update the actual zoneId (if assigned)
            If ZoneId >= 0 Then
                ' A negative ZoneId leaves Status untouched. Otherwise Status is set to the zone
                ' id for every listed box without a pallet, whatever its current status.
                ' ValidateDeleteStorageZone counts boxes by this same Status value.
                sqlstring = "UPDATE tblFinalProductInventory SET "

                sqlstring &= " Status = " & ZoneId.ToString
                sqlstring &= " WHERE CompanyId = " & CompanyId.ToString
                sqlstring &= " AND BoxId IN(" & ToIdList(BoxIds) & ")"
                sqlstring &= " AND PalletId IS NULL"

                cmd.CommandText = sqlstring
                result = cmd.ExecuteNonQuery
            End If

            ' result holds the count from the last update only. When a zone is given, a zero from
            ' the zone update returns False even if DateStored was stamped. With ZoneId -1, the
            ' DateStored count alone decides.
            If result = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Any exception returns False instead of propagating.
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    Public Function GetTruckById(ByVal TruckId As Integer) As DataRow
        Dim SqlString As String = ""
        SqlString &= "SELECT * FROM tblTrucks WHERE TruckId = " & TruckId.ToString
        Dim dt As DataTable = GetDataTable(SqlString)
        ' Rows(0) throws IndexOutOfRangeException when no truck has this id.
        Return dt.Rows(0)
    End Function

    Public Function GetTruckByName(ByVal TruckName As String) As DataRow
        Dim SqlString As String = ""
        SqlString &= "SELECT * FROM tblTrucks WHERE Name = @Name"
        Dim dt As New DataTable
        Using cn As New SqlConnection(dbConnection)
            Using cmd As New SqlCommand(SqlString, cn)
                cmd.CommandType = CommandType.Text
                ' Unlike GetTruckById, this method sends the value as a parameter rather than
                ' placing it in the SQL text.
                cmd.Parameters.AddWithValue("@Name", TruckName)
                Using da As New SqlDataAdapter(cmd)
                    ' Fill opens and closes the connection itself because the connection is closed
                    ' when it is passed in.
                    da.Fill(dt)
                End Using
            End Using
        End Using
        ' Rows(0) throws IndexOutOfRangeException when no truck has this name. When several trucks
        ' share the name, the first row returned is used.
        Return dt.Rows(0)
    End Function

#End Region

End Class
