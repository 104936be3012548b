' Reads and updates special orders and store orders in SQL Server. Each public method opens its
' own SqlConnection from ConnString and closes and disposes it in a Finally block.
' UpdateStoreOrder is the one transactional path. It writes the store order header, then hands the
' same transaction-bound SqlCommand to UpdateStoreOrderLines, which matches or creates sale order
' lines with help from SearchSaleOrderLine, and then recomputes the stored box, unit and amount
' totals before committing. GetSpecialOrdersByCustomer builds its WHERE clause step by step and
' takes its ORDER BY text only from BuildSortClause, which rejects anything that is not a column
' list or a sort direction.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Tools
Imports JalriNo.Enums

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region "Special Order"

    ''' <summary>
    ''' Returns special orders whose delivery date falls in the search range, optionally narrowed by
    ''' search text, customer group, district and ship-to customer; passing -1 for any of the three
    ''' ids skips that filter. The joins are LEFT OUTER so an order keeps its row even when its
    ''' ship-to has no customer or district, but any active id filter compares against those joined
    ''' columns and so drops such rows.
    ''' </summary>
    Public Function GetSpecialOrdersByCustomer(ByVal SearchParam As SearchSpecialOrdersParam, ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer, ByVal CustomerId As Integer) As List(Of SpecialOrder)
        Dim ReturnValue As New List(Of SpecialOrder)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = " SELECT tblSpecialOrders.SpecialOrderId, tblSpecialOrders.SpecialOrderNumber, " & _
                              "tblSpecialOrders.DeliveryDate, tblSpecialOrders.ShipToId, " & _
                              " tblSpecialOrders.CreatedBy, tblSpecialOrders.DateCreated, " & _
                              "tblSpecialOrders.ContactName AS ContactName, tblSpecialOrders.ContactPhone AS ContactPhone, " & _
                              " tblSpecialOrders.ContactMobile AS ContactMobile, tblSpecialOrders.Email, tblSpecialOrders.Comments, " & _
                            "tblSpecialOrders.Approved, tblSpecialOrders.ApprovedBy, tblSpecialOrders.ConfirmationNumber, " & _
                              " tblSpecialOrders.LabelsPrinted, " & _
                              " tblSpecialOrders.DateLabelsPrinted, " & _
                              " tblSpecialOrders.LastDateLabelsPrinted, " & _
                              " tblSpecialOrders.IsVoid, " & _
                              " tblSpecialOrders.ReOpenBy, " & _
                              " tblSpecialOrders.ReOpenDate, " & _
                              " tblDistrictsAndStores.CustomerId, tblDistrictsAndStores.DistrictId, tblDistricts.Name AS DistrictName, tblCustomers.Name AS StoreName " & _
                              " FROM         tblSpecialOrders LEFT OUTER JOIN " & _
                              " tblCustomers ON tblSpecialOrders.ShipToId = tblCustomers.CustomerId LEFT OUTER JOIN" & _
                              " tblDistrictsAndStores ON " & _
                              " tblCustomers.CustomerId = tblDistrictsAndStores.CustomerId LEFT OUTER JOIN" & _
                              " tblDistricts ON " & _
                              " tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId " & _
                              " WHERE tblSpecialOrders.DeliveryDate BETWEEN @DateFrom AND @DateTo "
        ' BETWEEN includes both ends, so orders delivered exactly on DateFrom or DateTo are
        ' returned.
        Command.Parameters.AddWithValue("@DateFrom", SearchParam.DateFrom)
        Command.Parameters.AddWithValue("@DateTo", SearchParam.DateTo)

        If Not String.IsNullOrEmpty(SearchParam.SearchText) Then
            Dim valueOut As Object = Nothing
            ' Integer.TryParse accepts surrounding whitespace and a sign, so " 42 " counts as
            ' numeric here even though the untrimmed text is tested.
            Dim searchIsNumber As Boolean = Integer.TryParse(SearchParam.SearchText, valueOut)
            ' For numeric text the order number is also matched, using the parsed value rather
            ' than the typed text: "007" parses to 7 and becomes LIKE '%7%'. Contact name and the
            ' ship-to customer's name are matched with the trimmed text in every case.
            Command.CommandText &= " AND (" & _
                                   IIf(searchIsNumber, " tblSpecialOrders.SpecialOrderNumber LIKE '%" & Integer.Parse(valueOut).ToString() & "%' OR ", "") & _
                                   " tblSpecialOrders.ContactName LIKE '%' + @SearchText + '%' OR " & _
                                   " tblSpecialOrders.ShipToId IN (SELECT CustomerId FROM tblCustomers WHERE Name LIKE '%' + @SearchText + '%'))"
            Command.Parameters.AddWithValue("@SearchText", SearchParam.SearchText.Trim)
        End If

        If Not CustomerGroupId = -1 Then
            Command.CommandText &= " AND tblCustomers.CustomerGroupId = " & CustomerGroupId.ToString
        End If

        If Not DistrictId = -1 Then
            Command.CommandText &= " AND tblDistrictsAndStores.DistrictId = " & DistrictId.ToString
        End If

        If Not CustomerId = -1 Then
            Command.CommandText &= " AND tblCustomers.CustomerId = " & CustomerId.ToString
        End If

        Dim DBReader As SqlDataReader = Nothing
        Try
            ' Sort text is appended only after BuildSortClause validates it; an invalid SortBy or
            ' SortMode raises ArgumentException inside this Try, so the Finally block still
            ' releases the connection.
            Command.CommandText &= " ORDER BY " & BuildSortClause(SearchParam.SortBy, SearchParam.SortMode) & " "
            DBReader = Command.ExecuteReader
            While DBReader.Read
                ' Each row is mapped by LoadSpecialOrder, so every column it reads must be in the
                ' SELECT list above.
                ReturnValue.Add(LoadSpecialOrder(DBReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DBReader Is Nothing Then
                If Not DBReader.IsClosed Then DBReader.Close() : DBReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Validates and joins the sort column list and direction for an ORDER BY clause. SortBy must
    ''' be one or more comma-separated names, each a word or bracketed word optionally qualified
    ''' with dots; SortMode must be empty, ASC or DESC in any case. Null is treated as empty, so a
    ''' null or blank SortBy throws, while a blank SortMode passes. Example:
    ''' "tblSpecialOrders.DeliveryDate, [StoreName]" with "desc" returns
    ''' "tblSpecialOrders.DeliveryDate, [StoreName] desc", and the direction applies only to the
    ''' last column.
    ''' </summary>
    Private Shared Function BuildSortClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Column As String = If(SortBy, String.Empty).Trim
        Dim Direction As String = If(SortMode, String.Empty).Trim
        Const NamePart As String = "(\w+|\[\w+\])"
        Const ColumnName As String = NamePart & "(\." & NamePart & ")*"
        If Not Regex.IsMatch(Column, "^" & ColumnName & "(\s*,\s*" & ColumnName & ")*$") Then
            Throw New ArgumentException("Invalid sort column.", "SortBy")
        End If
        If Not Regex.IsMatch(Direction, "^(ASC|DESC)?$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        Return Column & " " & Direction
    End Function

#End Region

#Region "Store Orders"
    ''' <summary>
    ''' Saves a store order's header, its line allocations and recomputed totals in one transaction;
    ''' any failure rolls back every statement run through Command, including those made inside
    ''' UpdateStoreOrderLines. The due date and the sale order id used below come from the stored
    ''' sale order, read before the connection opens, not from the passed object.
    ''' </summary>
    Public Function UpdateStoreOrder(ByVal StoreOrder As StoreOrder) As StoreOrder
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim ReturnValue As StoreOrder = Nothing
        Dim SQLStatement As String
        Dim Transaction As SqlTransaction
        Dim StoreOrderInDb As ThinSaleOrder = Me.GetThinSaleOrder(StoreOrder.SaleOrderId)

        ReturnValue = DirectCast(StoreOrder.DeepClone(), StoreOrder)

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction
        Try
            ' The UPDATE is built in a local string because Command is handed to
            ' GetCustomerTransitTime while the statement is still being assembled; CommandText is
            ' set only after that call.
            SQLStatement = " UPDATE tblStoreOrders SET "
            ' A missing carrier or carrier id -1 stores NULL, and an empty PONumber stores NULL
            ' rather than an empty string.
            SQLStatement &= " CarrierId = " & CStr(If(StoreOrder.Carrier IsNot Nothing AndAlso Not StoreOrder.Carrier.Id = -1, StoreOrder.Carrier.Id.ToString, "NULL")) & ","
            SQLStatement &= " PONumber = " & CStr(IIf(Not StoreOrder.PONumber = "", FormatSQLString(StoreOrder.PONumber), "NULL")) & ","
            SQLStatement &= " IsTemporary = " & FormatSQLString(StoreOrder.IsTemporary) & ","
            ' When no estimated delivery is given, or its year is 1900 or earlier, it is derived
            ' as the stored due date plus the transit time returned for that store and the due
            ' date's weekday. The same value is also written back to StoreOrder. Example: a
            ' transit time of 2 for a Monday due date gives the Wednesday after it.
            If Not StoreOrder.EstimatedDelivery.HasValue OrElse StoreOrder.EstimatedDelivery.Value.Year <= 1900 Then
                SQLStatement &= "EstimatedDelivery = " & FormatSQLString(StoreOrderInDb.DueDate.AddDays(GetCustomerTransitTime(StoreOrder.StoreId, StoreOrderInDb.DueDate.DayOfWeek, Command)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
                StoreOrder.EstimatedDelivery = StoreOrderInDb.DueDate.AddDays(GetCustomerTransitTime(StoreOrder.StoreId, StoreOrderInDb.DueDate.DayOfWeek, Command))
            Else
                ' A given estimated delivery may not be a whole day or more before the due date.
                ' With a Monday due date, the Saturday before gives 2 days and throws, while the
                ' same Monday or any later day is accepted.
                If StoreOrderInDb.DueDate.Subtract(StoreOrder.EstimatedDelivery.Value).Days > 0 Then Throw New Exception("Delivery Date '" & Format(StoreOrder.EstimatedDelivery, "MM/dd/yyyy") & "' cannot be upper than DueDate: '" & Format(StoreOrderInDb.DueDate, "MM/dd/yyyy") & "'")
                SQLStatement &= "EstimatedDelivery = " & FormatSQLString(StoreOrder.EstimatedDelivery.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
            End If
            SQLStatement &= " IsAllocated = " & FormatSQLString(StoreOrder.IsAllocated)
            SQLStatement &= " WHERE StoreOrderId = " & StoreOrder.Id.ToString

            Command.CommandText = SQLStatement
            Command.ExecuteNonQuery()
            ' Lines are saved after the header and before the totals, so the sums below see the
            ' allocations just written in this transaction.
            UpdateStoreOrderLines(StoreOrder, Command)

            'BOXES
            Dim BoxesTotal As Integer
            ' The three totals below only count allocation rows of this store within this sale
            ' order's lines. They are read after UpdateStoreOrderLines runs, so they include
            ' the line changes saved above in the same transaction.
            Command.CommandText = " SELECT SUM(ISNULL(Boxes, 0)) AS Boxes FROM tblOrderLinesAndCustomers " & _
                                    "WHERE LineId IN( SELECT LineId FROM tblOrderLines " & _
                                    "WHERE OrderId = " & StoreOrderInDb.Id.ToString & ") AND CustomerId = " & StoreOrder.StoreId.ToString
            BoxesTotal = CInt(TryParse(Command.ExecuteScalar, TypeCode.Int32, False))

            'TOTAL UNITS CALCULATION
            Dim UnitsTotal As Integer
            ' Units multiply each line's Bunches by this store's Boxes on it: a line with 10
            ' bunches and 3 boxes adds 30 units.
            Command.CommandText = "SELECT SUM(ISNULL((tblOrderLines.Bunches * tblOrderLinesAndCustomers.Boxes), 0)) AS Units " & _
                                    " FROM tblOrderLinesAndCustomers INNER JOIN tblOrderLines ON tblOrderLinesAndCustomers.LineId = tblOrderLines.LineId " & _
                                    " WHERE tblOrderLinesAndCustomers.LineId IN(SELECT LineId FROM tblOrderLines WHERE OrderId = " & StoreOrderInDb.Id.ToString & ") AND tblOrderLinesAndCustomers.Customerid = " & StoreOrder.StoreId.ToString
            UnitsTotal = CInt(TryParse(Command.ExecuteScalar, TypeCode.Int32, False))

            'TOTAL AMOUNT CALCULATION
            Dim AmountTotal As Single
            ' Amount multiplies the line's Pack by this store's Boxes and Price: Pack 5, Boxes 3
            ' and Price 2 adds 30. A row with any NULL factor adds 0 through ISNULL.
            Command.CommandText = "SELECT SUM(ISNULL((tblOrderLines.Pack * tblOrderLinesAndCustomers.Boxes * tblOrderLinesAndCustomers.Price), 0)) AS Units " & _
                                    " FROM tblOrderLinesAndCustomers INNER JOIN tblOrderLines ON tblOrderLinesAndCustomers.LineId = tblOrderLines.LineId " & _
                                    " WHERE tblOrderLinesAndCustomers.LineId IN(SELECT LineId FROM tblOrderLines WHERE OrderId = " & StoreOrderInDb.Id.ToString & ") AND tblOrderLinesAndCustomers.Customerid = " & StoreOrder.StoreId.ToString
            AmountTotal = CSng(TryParse(Command.ExecuteScalar, TypeCode.Single, False))

            ' The amount is formatted with the invariant culture so the decimal separator in the
            ' SQL text is a dot whatever the thread culture.
            Command.CommandText = "UPDATE tblStoreOrders SET Units = " & UnitsTotal.ToString & ", Amount = " & AmountTotal.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", Boxes = " & BoxesTotal.ToString & " WHERE StoreOrderId = " & StoreOrder.Id.ToString
            Command.ExecuteNonQuery()

            ' Time of day is dropped from the estimated delivery; it has a value here because both
            ' branches above either set it or required it.
            StoreOrder.EstimatedDelivery = StoreOrder.EstimatedDelivery.Value.Date
            StoreOrder.TotalUnits = UnitsTotal
            StoreOrder.TotalBoxes = BoxesTotal
            StoreOrder.TotalAmount = CDec(AmountTotal)
            ' Commit happens only after the object's totals are set; an exception inside this Try
            ' reaches the Catch and rolls back instead.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Writes this store's allocation for each line of the store order, choosing one of three
    ''' paths. A line with a real Id gets its store allocation saved directly. A line with Id -1
    ''' that matches an existing sale order line takes that line's Id and gets an allocation with
    ''' LineId -1 saved against it. A line with no match becomes a new SaleOrderLine carrying a
    ''' single allocation for this store. All work goes through the caller's transaction-bound
    ''' Command.
    ''' </summary>
    Private Function UpdateStoreOrderLines(ByVal StoreOrder As StoreOrder, ByVal Command As SqlCommand) As List(Of ThinSaleOrderLine)
        Dim ReturnValue As List(Of ThinSaleOrderLine)
        Dim lineOptions As New List(Of ThinSaleOrderLineStore)
        Dim objThinLinestore As ThinSaleOrderLineStore
        Dim objSaleOrderLine As SaleOrderLine
        Dim SaleOrderLines As List(Of ThinSaleOrderLine)
        For Each Line As ThinSaleOrderLine In StoreOrder.Lines
            ' lineOptions holds only the current line's allocation, so it is cleared before each
            ' line.
            lineOptions.Clear()
            If Not Line.Id = -1 Then
                objThinLinestore = New ThinSaleOrderLineStore
                objThinLinestore.StoreId = StoreOrder.StoreId
                objThinLinestore.LineId = Line.Id
                objThinLinestore.Price = Line.Price
                objThinLinestore.Boxes = Line.Boxes
                objThinLinestore.GoalUnits = Line.GoalUnits

                Line.ModifiedBy = StoreOrder.CreatedBy
                lineOptions.Add(objThinLinestore)

                lineOptions = Me.SaveSaleOrderLineStores(Line.Id, StoreOrder.CreatedBy, lineOptions, Command)
            Else
                ' The sale order's lines are reloaded through the same Command for every new line,
                ' so these reads happen inside the caller's transaction.
                SaleOrderLines = GetThinSaleOrderLines(StoreOrder.SaleOrderId, Command)
                Dim SaleOrderLineMatch As SaleOrderLine = SearchSaleOrderLine(SaleOrderLines, Line)
                If Not SaleOrderLineMatch Is Nothing Then
                    Line.Id = SaleOrderLineMatch.Id
                    objThinLinestore = New ThinSaleOrderLineStore
                    objThinLinestore.StoreId = StoreOrder.StoreId
                    objThinLinestore.LineId = -1
                    objThinLinestore.Price = Line.Price
                    objThinLinestore.Boxes = Line.Boxes
                    objThinLinestore.GoalUnits = Line.GoalUnits

                    Line.CreatedBy = StoreOrder.CreatedBy
                    lineOptions.Add(objThinLinestore)

                    lineOptions = Me.SaveSaleOrderLineStores(SaleOrderLineMatch.Id, StoreOrder.CreatedBy, lineOptions, Command)
                Else
                    objSaleOrderLine = New SaleOrderLine
                    ' OrderId is set before FillFromThinObject copies the thin line, so the new
                    ' line belongs to the store order's sale order.
                    Line.OrderId = StoreOrder.SaleOrderId
                    Common.DataAccess.DBManagerCommon.FillFromThinObject(Line, objSaleOrderLine)

                    objSaleOrderLine.CreatedBy = StoreOrder.CreatedBy


                    '-------- Defines the options for the new line. ----------'
                    objSaleOrderLine.SaleOrderLineStores = New List(Of ThinSaleOrderLineStore)

                    objThinLinestore = New ThinSaleOrderLineStore
                    objThinLinestore.StoreId = StoreOrder.StoreId
                    objThinLinestore.LineId = -1
                    objThinLinestore.Price = Line.Price
                    objThinLinestore.Boxes = Line.Boxes
                    objThinLinestore.GoalUnits = Line.GoalUnits

                    Line.CreatedBy = StoreOrder.CreatedBy
                    objSaleOrderLine.SaleOrderLineStores.Add(objThinLinestore)

                    ' Line is the For Each iteration variable, so assigning the saved line to it
                    ' does not replace the element held in StoreOrder.Lines.
                    Line = SaveSaleOrderLine(StoreOrder.SaleOrderId, objSaleOrderLine, Command)
                End If
            End If
        Next
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Finds the first line in the collection that equals the given line on product id, SKU,
    ''' effective pack, effective pack unit, box code ignoring case, and parent kit id; returns
    ''' Nothing when none matches. For combo products the pack unit is always compared as NotApply,
    ''' and a BunchesPerPack line uses the product's pack instead of its own. Example: a combo line
    ''' with pack 12 in BunchesPerPack and product pack 6 compares as pack 6, NotApply. It therefore
    ''' matches a combo line of the same product with pack 6 in any other unit.
    ''' </summary>
    Private Function SearchSaleOrderLine(ByVal SaleOrderLinesCollection As List(Of ThinSaleOrderLine), ByVal ThinSaleOrderLineToFind As ThinSaleOrderLine) As ThinSaleOrderLine
        Dim Value As ThinSaleOrderLine
        Dim Pack As Integer
        Dim PackUnit As EnumPackUnits
        If ThinSaleOrderLineToFind.Product.IsCombo Then
            If ThinSaleOrderLineToFind.PackUnit = EnumPackUnits.BunchesPerPack Then
                PackUnit = EnumPackUnits.NotApply
                Pack = ThinSaleOrderLineToFind.Product.Pack
            Else
                PackUnit = EnumPackUnits.NotApply
                Pack = ThinSaleOrderLineToFind.Pack
            End If
        Else
            PackUnit = ThinSaleOrderLineToFind.PackUnit
            Pack = ThinSaleOrderLineToFind.Pack
        End If

        Dim PackValue As Integer
        Dim PackUnitValue As EnumPackUnits

        ' Each candidate is normalized the same way as the searched line so both sides are
        ' compared on equal terms.
        For Each Value In SaleOrderLinesCollection
            If Value.Product.IsCombo Then
                If Value.PackUnit = EnumPackUnits.BunchesPerPack Then
                    PackUnitValue = EnumPackUnits.NotApply
                    PackValue = Value.Product.Pack
                Else
                    PackUnitValue = EnumPackUnits.NotApply
                    PackValue = Value.Pack
                End If
            Else
                PackUnitValue = Value.PackUnit
                PackValue = Value.Pack
            End If

            If Value.Product.Id = ThinSaleOrderLineToFind.Product.Id Then
                If Value.SKU = ThinSaleOrderLineToFind.SKU Then
                    If PackValue = Pack Then
                        If PackUnitValue = PackUnit Then
                            ' BoxCode is uppercased on both sides, so a Nothing box code on either
                            ' side raises NullReferenceException here.
                            If Value.BoxCode.ToUpper = ThinSaleOrderLineToFind.BoxCode.ToUpper Then
                                If Value.ParentKitId = ThinSaleOrderLineToFind.ParentKitId Then
                                    Return Value
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next Value
        Return Nothing
    End Function

    ''' <summary>
    ''' Proposes the next estimated delivery for a store order: the store's next delivery weekday
    ''' after CurrentEstimatedDelivery, capped by the earliest later estimated delivery already
    ''' stored for the same store. StoreId is used only for the delivery-day lookup, while the query
    ''' takes the store from the order itself. Any exception inside the Try, including a lookup that
    ''' returns no weekday, yields Nothing.
    ''' </summary>
    Public Function GetNextEstimatedDelivery(ByVal StoreOrderId As Integer, ByVal StoreId As Integer, ByVal CurrentEstimatedDelivery As DateTime) As Nullable(Of Date)
        Dim CustomerDAO As New DBManagerCustomers(ConnString)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Dim LastEstimatedDelivery As Nullable(Of DateTime)
        Dim NextDeliveryDay As Nullable(Of DayOfWeek)
        Dim NewEstimatedDelivery As Nullable(Of DateTime)

        Connection.Open()
        Command.Connection = Connection

        ' Finds the nearest estimated delivery of the same store that is strictly later than this
        ' order's own; when there is none, ExecuteScalar returns Nothing and the cap below is
        ' skipped.
        Command.CommandText = "SELECT TOP 1 EstimatedDelivery FROM tblStoreOrders" & _
                              " WHERE EstimatedDelivery > (SELECT tblStoreOrders_2.EstimatedDelivery FROM tblStoreOrders AS tblStoreOrders_2" & _
                              " WHERE tblStoreOrders_2.StoreOrderId = " & StoreOrderId.ToString & ")" & _
                              " AND StoreId = (SELECT StoreId FROM tblStoreOrders" & _
                              " WHERE StoreOrderId = " & StoreOrderId.ToString & ")" & _
                              " ORDER BY EstimatedDelivery ASC "
        LastEstimatedDelivery = DirectCast(Command.ExecuteScalar, Nullable(Of DateTime))
        Try
            NextDeliveryDay = CustomerDAO.GetCustomerNextEstimatedDeliveryDay(StoreId, CurrentEstimatedDelivery.DayOfWeek)
            NewEstimatedDelivery = CurrentEstimatedDelivery
            ' DayOfWeek counts Sunday as 0, so subtracting it moves back to the Sunday that starts
            ' the current week.
            NewEstimatedDelivery = CDate(NewEstimatedDelivery).AddDays(CInt(CurrentEstimatedDelivery.DayOfWeek) * (-1))
            ' A delivery weekday on or before the current weekday falls in the following week.
            ' Example: from Wednesday (3), Monday (1) gives Sunday + 1 + 7, the next Monday;
            ' Friday (5) gives Sunday + 5, that week's Friday; Wednesday itself gives the next
            ' Wednesday.
            If CInt(NextDeliveryDay.Value) <= CInt(CurrentEstimatedDelivery.DayOfWeek) Then
                NewEstimatedDelivery = CDate(NewEstimatedDelivery).AddDays(CInt(NextDeliveryDay.Value))
                NewEstimatedDelivery = CDate(NewEstimatedDelivery).AddDays(7)
            Else
                NewEstimatedDelivery = CDate(NewEstimatedDelivery).AddDays(CInt(NextDeliveryDay.Value))
            End If
            ' The earlier of the computed date and the next stored delivery wins; with equal dates
            ' the stored one is returned.
            If LastEstimatedDelivery.HasValue Then
                If CDate(NewEstimatedDelivery) < LastEstimatedDelivery Then
                    Return NewEstimatedDelivery
                Else
                    Return LastEstimatedDelivery
                End If
            Else
                Return NewEstimatedDelivery
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums units, boxes times bunches, that a store receives on one estimated delivery date in one
    ''' slot. It counts only this store's allocations on lines of the orders behind its store orders
    ''' for that date. With no matching rows, SUM yields NULL and the initial 0 is returned.
    ''' </summary>
    Public Function GetStoreDeliveryUnits(ByVal StoreId As Integer, ByVal DeliveryDate As Date, ByVal Slot As String) As Nullable(Of Decimal)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim ReturnValue As Nullable(Of Decimal) = 0
        Connection.Open()
        Command.Connection = Connection
        Try
            ' The date is written as a yyyyMMdd literal with the invariant culture, so the text
            ' does not depend on the thread culture.
            Command.CommandText = " SELECT SUM(tblOrderLinesAndCustomers.Boxes * tblOrderLines.Bunches) AS Units " & _
                                  " FROM tblOrderLinesAndCustomers INNER JOIN " & _
                                  " tblOrderLines ON tblOrderLinesAndCustomers.LineId = tblOrderLines.LineId INNER JOIN " & _
                                  " tblStoreOrders ON tblOrderLines.OrderId = tblStoreOrders.OrderId AND tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId " & _
                                  " WHERE tblStoreOrders.EstimatedDelivery ='" & DeliveryDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND " & _
                                  " tblStoreOrders.StoreId = " & StoreId.ToString & " AND " & _
                                  " RTRIM(tblOrderLines.Slot) = @Slot "
            ' The column is right-trimmed and the argument fully trimmed, so a stored "A  "
            ' matches an argument of " A".
            Command.Parameters.AddWithValue("@Slot", Slot.Trim)
            If Not Command.ExecuteScalar Is DBNull.Value Then ReturnValue = DirectCast(Command.ExecuteScalar, Nullable(Of Decimal))
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        Return ReturnValue
    End Function
#End Region

    ''' <summary>
    ''' Stamps a special order as approved with the database server's current time and the given
    ''' user. The Approved IS NULL condition makes the update apply once. A repeat call, or an id
    ''' that does not exist, changes no row and raises no error, and the first approver stays in
    ''' place.
    ''' </summary>
    Public Sub ApproveSpecialOrder(ByVal SpecialOrderId As Integer, ByVal User As String)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandText = "UPDATE tblSpecialOrders SET " & _
                                  " Approved = GETDATE(), " & _
                                  " ApprovedBy = " & FormatSQLString(User) & _
                                  " WHERE SpecialOrderId = " & SpecialOrderId.ToString & _
                                  " AND Approved IS NULL "
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Sub

End Class
