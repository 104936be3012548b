Imports JalriNo.DataAccess
Imports JalriNo.General

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "Off topic"

    Public Function GetVendorSalesAndEstimatesAnalysis(ByVal Weeks As String) As DataTable
        Dim sql = " Exec [GetVendorSalesAndEstimatesAnalysis] '" & Replace(Weeks, "'", "''") & "'"
        Return Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Array overload: LineIdArray, StemsToReturnArray and CommentsReturnArray are parallel and
    ''' read at the same index, so the last two need at least as many entries as LineIdArray. Every
    ''' line is checked against the return time window and updated inside one transaction, so a
    ''' single failing line undoes the whole batch.
    ''' </summary>
    Public Sub ReturnSaleOrderLineStems(ByVal LineIdArray() As String, ByVal StemsToReturnArray() As String,
                                        ByVal CommentsReturnArray As String(), ByVal ChangedBy As String)
        Dim sql As String = ""
        Dim mngSettings As New DBManagerSettings(ConnectionString)
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cm As New SqlClient.SqlCommand
        Dim tr As SqlClient.SqlTransaction
        Dim i As Object = 0
        Dim LineId As Integer
        Dim Comment As String
        Dim StemsToReturn As Integer
        Dim DueDate As Date
        Dim NewLineId As Long
        ' 48 hours is the return window used when the settings table has no rows or its
        ' HoursForReturns value does not parse.
        Dim HoursForReturns As Double = 48
        ' The connection and transaction are opened before the loop and bound to cm, so every
        ' read, update and change-log insert below runs in the same transaction.
        cn.Open()
        tr = cn.BeginTransaction()
        cm.Connection = cn
        cm.Transaction = tr


        Dim dtTransactionTime As DataTable = mngSettings.GetTransactionTimes()

        ' Only the first settings row is consulted.
        If dtTransactionTime IsNot Nothing And dtTransactionTime.Rows.Count > 0 Then
            ' When the text parses, TryParse has already stored the value in HoursForReturns and
            ' IIf keeps it; when it fails, IIf picks 48.
            HoursForReturns = IIf(Double.TryParse(dtTransactionTime.Rows(0)("HoursForReturns").ToString(), HoursForReturns), HoursForReturns, 48)
        End If

        Try
            For i = 0 To LineIdArray.Length - 1

                Dim HourshowedInSalesOrder As Date = Nothing
                Dim HourshowedInSalesOrderInAzure As Date = Nothing
                ' The current time comes from the database clock with its offset applied (see
                ' GetDateInAzureEnvironment) and is fetched again for every line.
                Dim dateInAzure As Date = GetDateInAzureEnvironment()

                ' The string entry is converted implicitly to Integer; a non-numeric id throws,
                ' which lands in Catch and rolls back the batch.
                LineId = LineIdArray(i)
                ' GetOrderLine is given cm, so it reads through the open transaction and sees
                ' updates made earlier in this loop.
                Dim dr As DataRow = GetOrderLine(LineId, cm)
                StemsToReturn = StemsToReturnArray(i)
                Comment = CommentsReturnArray(i)
                DueDate = dr("DueDate")

                Dim HoursAllowed As Double = HoursForReturns
                ' Due dates on Friday get 72 extra hours and on Saturday 96. For example, with
                ' HoursForReturns = 48, a Friday line allows 120 hours.
                If DueDate.DayOfWeek.ToString = "Friday" Then
                    HoursAllowed = HoursAllowed + 72
                ElseIf DueDate.DayOfWeek.ToString = "Saturday" Then
                    HoursAllowed = HoursAllowed + 96
                End If

                ' Elapsed hours are counted from midnight of the due day, with fractions. With a
                ' Friday due date and 120 hours allowed, Tuesday 23:00 of the next week gives 119
                ' hours and passes, while Wednesday 10:00 gives 130 and is rejected.
                Dim hoursDifference As Double = (dateInAzure - DueDate.Date).TotalMinutes / 60

                ' The comparison is >=, so reaching the limit exactly is already too late. The
                ' throw goes to Catch, which rolls back the lines already updated in this call.
                If hoursDifference >= HoursAllowed Then
                    Throw New Exception("Se ha excedido el tiempo límite para ejecutar esta acción.")
                End If

                ' StemsReturned is overwritten with the new count rather than added to.
                ' DateReturned takes the server's GETDATE(), not dateInAzure, and the comment text
                ' has its quotes doubled so it stays one literal.
                sql = " UPDATE tblOrderLines SET "
                sql &= "StemsReturned = " & StemsToReturn.ToString
                sql &= ", DateReturned = GETDATE()"
                sql &= ", CommentReturned = '" & Replace(Comment, "'", "''") & "'"
                sql &= " WHERE LineId = " & LineId.ToString

                cm.CommandText = sql
                cm.ExecuteNonQuery()
                ' dr was read before the UPDATE, so dr("StemsReturned") is the previous value
                ' logged as "old" next to the new count. Passing cm keeps the log row in the same
                ' transaction.
                InsertOrderChange(
                    dr("OrderId").ToString(),
                    ChangedBy,
                    "Tallos Retornados",
                    dr("StemsReturned").ToString(),
                    StemsToReturn.ToString(),
                    "",
                    LineId,
                    cm)
            Next

            ' Commit is reached only after every line has passed the time check and been written.
            tr.Commit()
        Catch ex As Exception
            ' Any failure undoes all updates and log rows from this call before the exception goes
            ' back to the caller.
            tr.Rollback()
            Throw ex
        Finally
            ' Cleanup runs on success and on failure alike.
            cn.Close()
            cn.Dispose()
            cm.Dispose()
            tr.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' DataTable overload: each row must supply LineId, StemsToReturn, CommentsReturn and
    ''' ChangedBy. It runs on the caller's command and opens no transaction of its own, so commit
    ''' and rollback belong to the caller. Unlike the array overload, it runs no UPDATE on
    ''' tblOrderLines; it checks the window and records the change through InsertOrderChange.
    ''' </summary>
    Public Sub ReturnSaleOrderLineStems(ByVal orders As DataTable,
                                        ByVal command As SqlClient.SqlCommand)
        Dim sql As String = ""
        Dim mngSettings As New DBManagerSettings(ConnectionString)
        Dim LineId As Integer
        Dim Comment As String
        Dim StemsToReturn As Integer
        Dim DueDate As Date
        Dim NewLineId As Long
        Dim HoursForReturns As Double = 48

        ' The return window is read from the same settings as the array overload, with the same
        ' 48-hour fallback.
        Dim dtTransactionTime As DataTable = mngSettings.GetTransactionTimes()

        If dtTransactionTime IsNot Nothing And dtTransactionTime.Rows.Count > 0 Then
            HoursForReturns = IIf(Double.TryParse(dtTransactionTime.Rows(0)("HoursForReturns").ToString(), HoursForReturns), HoursForReturns, 48)
        End If

        Try
            For Each row As DataRow In orders.Rows

                Dim HourshowedInSalesOrder As Date = Nothing
                Dim HourshowedInSalesOrderInAzure As Date = Nothing
                Dim dateInAzure As Date = GetDateInAzureEnvironment()

                LineId = row("LineId")
                ' The order line is read through the caller's command, so it sees whatever that
                ' command's transaction has already done.
                Dim dr As DataRow = GetOrderLine(LineId, command)
                StemsToReturn = row("StemsToReturn")
                If (String.IsNullOrEmpty(row("CommentsReturn"))) Then
                    ' DBNull.Value.ToString() returns an empty string, so an absent comment is
                    ' carried as "".
                    Comment = DBNull.Value.ToString()
                Else
                    Comment = row("CommentsReturn")
                End If
                ' Here the user is taken per row, whereas the array overload applies one ChangedBy
                ' to all lines.
                Dim changedBy As String = row("ChangedBy")
                DueDate = dr("DueDate")

                Dim HoursAllowed As Double = HoursForReturns
                If DueDate.DayOfWeek.ToString = "Friday" Then
                    HoursAllowed = HoursAllowed + 72
                ElseIf DueDate.DayOfWeek.ToString = "Saturday" Then
                    HoursAllowed = HoursAllowed + 96
                End If

                ' Unlike the array overload, elapsed time is counted from the full DueDate
                ' including its time of day, and only whole days count.
                Dim sdate As Date = dateInAzure
                Dim edate As Date = DueDate
                Dim ts As TimeSpan = sdate - edate
                ' ts.Days truncates, so 4 days 23 hours becomes 96 hours.
                Dim hoursDifference As Integer = ts.Days * 24

                ' The comparison is strictly greater, so equal to the limit still passes. Example:
                ' allowed 120 hours and due Friday 08:00. The next Wednesday 09:00 is 5 days 1
                ' hour, which gives 120 and passes. Thursday 09:00 gives 144 and is rejected.
                If hoursDifference > HoursAllowed Then
                    ' Rows already logged through command before this point stay unless the caller
                    ' rolls back its transaction.
                    Throw New Exception("Se ha excedido el tiempo límite para ejecutar esta acción.")
                End If

                InsertOrderChange(
                    dr("OrderId").ToString(),
                    changedBy,
                    "Tallos Retornados",
                    dr("StemsReturned").ToString(),
                    StemsToReturn.ToString(),
                    "",
                    LineId,
                    command)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Gets the current local time by asking the database scalar function to apply its offset to
    ''' GETUTCDATE(). If the query fails, returns no row or the value does not parse, it falls back
    ''' to UTC minus five hours.
    ''' </summary>
    Public Function GetDateInAzureEnvironment() As Date
        Dim sql As String
        Dim dtTransactionTimeInAzure As New DataTable

        Try
            sql = "Select [dbo].[GetDateApplyingOffsetTimeZone]((GETUTCDATE()))"

            dtTransactionTimeInAzure = GetDataTable(sql)

            ' The first cell is turned to text and parsed back with Date.Parse, which uses the
            ' current culture.
            Return Date.Parse(dtTransactionTimeInAzure.Rows(0)(0).ToString())
        Catch ex As Exception
            Return Date.UtcNow.AddHours(-5)
        End Try

    End Function

    ''' <summary>
    ''' Returns qryOrderLines rows whose due date lies between StartDate and EndDate, with returned
    ''' stems, whose return date lies between DateFrom and DateTo.
    ''' </summary>
    Public Function GetOrdersReturn(ByVal StartDate As Date,
                                    ByVal EndDate As Date,
                                    ByVal DateFrom As Date,
                                    ByVal DateTo As Date) As DataTable

        Dim dt As New DataTable
        Dim sql As String

        ' Dates are written as invariant yyyyMMdd literals, which SQL Server reads the same in any
        ' language setting. The time part is dropped, so each bound means midnight: a return at
        ' 10:00 on the DateTo day is not included.
        sql = " Select * FROM qryOrderLines WHERE DueDate >= '" & StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sql &= " AND DueDate <= '" & EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND stemsReturned > 0 "
        sql &= " AND DateReturned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND DateReturned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"

        dt = Me.GetDataTable(sql)

        Return dt

    End Function

    ''' <summary>
    ''' Same filters as GetOrdersReturn, except the due date is taken from the tblOrders header and
    ''' only the distinct OrderId values come back.
    ''' </summary>
    Public Function GetIdOrdersReturn(ByVal StartDate As Date,
                                    ByVal EndDate As Date,
                                    ByVal DateFrom As Date,
                                    ByVal DateTo As Date) As DataTable

        Dim dt As New DataTable
        Dim sql As String

        sql = "SELECT DISTINCT dbo.tblOrderLines.OrderId FROM dbo.tblOrderLines INNER JOIN tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId"
        sql &= " WHERE tblOrders.DueDate >= '" & StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sql &= " AND tblOrders.DueDate <= '" & EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND tblOrderLines.stemsReturned > 0 "
        sql &= " AND tblOrderLines.DateReturned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND tblOrderLines.DateReturned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"

        dt = Me.GetDataTable(sql, 500)

        Return dt

    End Function

    ''' <summary>
    ''' Builds the search over qrySaleOrderLineBoxesTracking clause by clause. A value of -1 (or
    ''' "-1" for CustomerIds) switches a filter off, and the date column is supplied by name.
    ''' </summary>
    Public Function SearchOrderLinesToCopy(ByVal CompanyId As Integer,
                                           ByVal CustomerIds As String,
                                           ByVal SalesPersonId As Integer,
                                           ByVal DateColumn As String,
                                           ByVal DateFrom As String,
                                           ByVal DateTo As String,
                                           ByVal SaleTypeId As Integer,
                                           ByVal ReleasedId As Integer,
                                           ByVal OrderStructureType As OrderStructureType,
                                           ByVal SortBy As String,
                                           ByVal SortMode As String,
                                           ByVal SearchText As String,
                                           ByVal CustomerGroupId As Integer,
                                           ByVal salesProgramId As Integer,
                                           Optional ByVal GroupId As Integer = -1) As DataTable

        Dim dt As New DataTable
        Dim sql As String
        Dim fieldDate As String = ""

        sql = "SELECT * FROM qrySaleOrderLineBoxesTracking"
        sql &= " WHERE CompanyId = " & CompanyId.ToString
        ' This clause is always present; the OrderStructureType clause further down is ANDed with
        ' it.
        sql &= " AND IsMultiStoreOrder = 0"

        If CustomerIds <> "-1" Then
            ' CustomerIds is a comma list, and each entry is trimmed and parsed as Long, so " 12,
            ' 7" becomes "12,7". A non-numeric entry throws FormatException before any query runs.
            sql &= " AND CustomerId IN (" & String.Join(",", CustomerIds.Split(","c).Select(Function(x) Long.Parse(x.Trim()).ToString())) & ")"
        End If

        If (Not CustomerGroupId = -1) Then
            sql &= " AND GroupId = " & CustomerGroupId.ToString
        End If

        If salesProgramId <> -1 Then
            sql &= " AND SalesProgram = " & salesProgramId.ToString
        End If

        If OrderStructureType <> DataManagerSales.OrderStructureType.All Then
            ' The enum's numeric value is compared with IsMultiStoreOrder.
            sql &= " AND IsMultiStoreOrder = " & CInt(OrderStructureType).ToString
        End If

        If SalesPersonId <> -1 Then
            ' For GroupId 2 the salesperson also sees lines of customers, or of final customers,
            ' linked to that user in tblCustomersAndUsers. The outer parentheses keep these ORs
            ' inside the AND chain.
            If GroupId = 2 Then
                sql &= " AND (SalesPersonId = " & SalesPersonId.ToString
                sql = sql & " OR  CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ") OR FinalCustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
            Else
                sql &= " AND SalesPersonId = " & SalesPersonId.ToString
            End If
        End If

        ' The column name passes through QuoteColumnName, and the date text is sent as a string
        ' literal with its quotes doubled. The lower bound is added on every call.
        sql &= " AND qrySaleOrderLineBoxesTracking." & QuoteColumnName(DateColumn) & " >= '" & Replace(DateFrom, "'", "''") & "'"

        ' The upper bound is added only when DateTo is not empty.
        If DateTo <> "" Then
            sql &= " AND qrySaleOrderLineBoxesTracking." & QuoteColumnName(DateColumn) & " <= '" & Replace(DateTo, "'", "''") & "'"
        End If

        ' A negative SaleTypeId means any sale type.
        If SaleTypeId >= 0 Then
            sql &= " AND SaleTypeId = " & SaleTypeId.ToString
        End If

        ' Only 0 and 1 filter on Released; any other value leaves it unfiltered.
        If ReleasedId = 0 Then
            sql &= " AND Released = 0"
        ElseIf ReleasedId = 1 Then
            sql &= " AND Released = 1"
        End If

        If Not String.IsNullOrEmpty(SearchText.Trim()) Then
            SearchText = SearchText.Trim()
            sql &= " AND ( "

            ' Numeric search text also matches InvoiceId. When parsing fails, the exception is
            ' swallowed and only the text matches follow. For example, "1234" gives InvoiceId =
            ' 1234 OR PONumber LIKE '%1234%' and so on.
            Try
                Dim number As Int32 = Int32.Parse(SearchText)
                sql &= " InvoiceId = " & number.ToString() & " OR "
            Catch ex As Exception
            End Try

            ' The quotes are doubled only after the numeric attempt, so the LIKE patterns receive
            ' the escaped text.
            SearchText = SearchText.Replace("'", "''")
            sql &= " PONumber LIKE '%" & SearchText & "%' OR "
            sql &= " CreatedBy LIKE '%" & SearchText & "%' OR "
            sql &= " Carrier LIKE '%" & SearchText & "%' OR "
            sql &= " Customer LIKE '%" & SearchText & "%' OR"
            sql &= " CustomerGroup LIKE '%" & SearchText & "%'"
            sql &= " ) "

        End If


        ' The ORDER BY text comes from BuildOrderBy with the requested column and direction.
        sql &= BuildOrderBy(SortBy, SortMode)

        dt = Me.GetDataTable(sql)

        Return dt

    End Function

    ''' <summary>
    ''' Splits a possibly dotted name, strips any brackets already around each part, doubles any
    ''' inner "]" and re-wraps each part in brackets. For example, "t.[Due Date]" becomes "[t].[Due
    ''' Date]" and "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal name As String) As String
        Return String.Join(".", name.Trim().Split("."c).Select(Function(p) "[" & p.Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]"))
    End Function

    ''' <summary>
    ''' Returns the trimmed text of whatever GetScalar yields for the order's PONumber.
    ''' </summary>
    Public Function GetPONumber(ByVal OrderId As Integer) As String
        Dim sql As String = " SELECT PONumber FROM tblOrders WHERE OrderId = " & OrderId.ToString.Trim
        Return GetScalar(sql).ToString.Trim
    End Function

    ''' <summary>
    ''' DueDate is expected as date-only text, because " 00:00" and " 23:59" are appended to form
    ''' the bounds of that day. Returns true when any order that day has the given PONumber.
    ''' </summary>
    Public Function ExistPONumberByDueDate(ByVal DueDate As String, ByVal PONumber As String) As Boolean
        Dim sql As String
        Dim dt As New DataTable
        sql = "SELECT PONumber FROM tblOrders"
        sql = sql & " WHERE PONumber = " & Me.FormatSQLString(PONumber)
        sql = sql & " AND DueDate >= '" & Replace(DueDate, "'", "''") & " 00:00'"
        sql = sql & " AND DueDate <= '" & Replace(DueDate, "'", "''") & " 23:59'"
        dt = Me.GetDataTable(sql)
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Counts invoiced orders (Invoice not null) that use the recipe, both directly on a line and
    ''' inside a combo recipe through tblComboRecipes. The result is true if either count is
    ''' positive.
    ''' </summary>
    Public Function GetRecipeIdOrderIsInvoiced(ByVal RecipeId As String) As Boolean
        Dim sql As String = " SELECT ISNULL(COUNT(*),0) AS CountInvoiced "
        sql = sql & " FROM tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId "
        sql = sql & " WHERE tblOrders.Invoice IS NOT NULL AND tblOrderLines.RecipeId = '" + Replace(RecipeId.Trim, "'", "''") + "'"

        Dim dt As DataTable = Me.GetDataTable(sql)

        sql = " SELECT ISNULL(COUNT(*),0) AS CountInvoiced "
        sql = sql & " FROM tblOrderLines INNER JOIN "
        sql = sql & " tblComboRecipes ON tblOrderLines.RecipeId = tblComboRecipes.ComboId INNER JOIN "
        sql = sql & " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId "
        sql = sql & " WHERE tblOrders.Invoice IS NOT NULL AND tblComboRecipes.RecipeId = '" + Replace(RecipeId.Trim, "'", "''") + "'"

        Dim dtRecipes As DataTable = Me.GetDataTable(sql)

        ' COUNT(*) always yields exactly one row, so Rows(0) exists in both tables.
        If CInt(dt.Rows(0)("CountInvoiced").ToString) > 0 Or CInt(dtRecipes.Rows(0)("CountInvoiced").ToString) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks up an order line by customer account, sales program 2, due date day, line name,
    ''' external sequence number and shipment name. When nothing matches, it falls back to a
    ''' header-only lookup.
    ''' </summary>
    Public Function GetOrderIdByTVData(ByVal CustomerCode As String, ByVal DueDate As String, ByVal Item As Integer,
                                       ByVal Product As String, ByVal BoxCode As String, ByVal ShipmentName As String) As DataTable

        Dim dt As DataTable
        Dim sql As String = ""

        ' Quotes in the text inputs are doubled before they are placed in the literals below.
        CustomerCode = Replace(CustomerCode, "'", "''")
        DueDate = Replace(DueDate, "'", "''")
        Product = Replace(Product, "'", "''")
        ShipmentName = Replace(ShipmentName, "'", "''")

        sql = "SELECT tblOrderLines.OrderId, tblOrderLines.LineId AS OrderLineId,tblOrderLines.ExternalSequenceNumber AS Item,tblOrderLines.Boxes, tblCustomers.AccountNumber AS CustomerCode, "
        sql &= "  tblOrders.DueDate, tblOrderLines.Name, tblOrderLines.ProductCode, tblBoxes.BoxSizeCode, tblJalreRiaFlowersDictionary.FlowerCode, "
        sql &= " tblJalreRiaFlowersDictionary.ColorCode, tblJalreRiaFlowersDictionary.FlowerCode + tblJalreRiaFlowersDictionary.ColorCode AS Producto "
        sql &= " FROM   tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId "
        sql &= "  INNER JOIN tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId "
        sql &= "  INNER JOIN tblBoxes ON tblOrderLines.BoxCode = tblBoxes.BoxCode "
        sql &= "  INNER JOIN tblRecipes ON tblOrderLines.RecipeId = tblRecipes.RecipeId "
        sql &= "  INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        sql &= " INNER JOIN tblJalreRiaFlowersDictionary ON tblFlowerRecipes.ColorId = tblJalreRiaFlowersDictionary.ColorId AND "
        sql &= "  tblFlowerRecipes.TypeId = tblJalreRiaFlowersDictionary.TypeId "
        sql &= " WHERE tblCustomers.AccountNumber = '" & CustomerCode.Trim & "' "
        sql &= " AND tblOrders.SalesProgram = 2 "
        sql &= " AND tblorders.DueDate BETWEEN '" & DueDate.ToString.Trim & " 00:00' AND '" & DueDate.ToString.Trim & " 23:59' "
        sql &= " AND tblOrderLines.Name = '" & Product.ToString & "' AND tblOrderLines.ExternalSequenceNumber = " & Item.ToString.Trim & " "
        ' The shipment name is compared with the PONumber after removing "OM" and then the OrderId
        ' digits. For example, PONumber "OM1234ABC" on order 1234 becomes "ABC".
        sql &= " AND REPLACE(REPLACE(tblOrders.PONumber,'OM',''),tblOrders.OrderId,'') = '" & ShipmentName.Trim & "'"

        dt = Me.GetDataTable(sql)

        ' The fallback drops all line criteria and returns only OrderId, CustomerCode and DueDate.
        ' Callers must therefore handle a table without OrderLineId, Item or product columns.
        If dt Is Nothing Or dt.Rows.Count = 0 Then
            sql = " SELECT tblOrders.OrderId, tblCustomers.AccountNumber AS CustomerCode, tblOrders.DueDate "
            sql = sql & " FROM tblOrders INNER JOIN "
            sql = sql & " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId "
            sql = sql & " WHERE tblCustomers.AccountNumber = '" & CustomerCode.Trim & "' "
            sql = sql & " AND tblOrders.SalesProgram = 2 "
            sql = sql & " AND tblOrders.DueDate BETWEEN '" & DueDate.ToString.Trim & " 00:00' AND '" & DueDate.ToString.Trim & " 23:59'"
            sql = sql & " AND REPLACE(REPLACE(tblorders.PONumber,'OM',''),OrderId,'') = '" & ShipmentName.Trim & "'"

            dt = Me.GetDataTable(sql)
        End If

        Return dt

    End Function

    ''' <summary>
    ''' For each line id, resets tblOrderLines.Boxes to the sum of its tblOrderShipmentLines boxes,
    ''' all in one transaction. A line with no shipment lines gets NULL, because SUM over no rows is
    ''' NULL.
    ''' </summary>
    Public Function UpdateOMFromTV(ByVal OrderLineOMIds As List(Of String))

        Dim sql As String = ""
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cm As New SqlClient.SqlCommand
        Dim tr As SqlClient.SqlTransaction

        cn.Open()
        tr = cn.BeginTransaction()
        cm.Connection = cn
        cm.Transaction = tr

        Try

            For Each LineId As String In OrderLineOMIds

                sql = " UPDATE tblOrderLines SET Boxes = (SELECT SUM(boxes) FROM tblOrderShipmentLines WHERE OrderLineId = " + LineId.ToString + " ) "
                sql &= " WHERE LineId = " & LineId.ToString

                cm.CommandText = sql
                cm.ExecuteNonQuery()

            Next

            ' Commit happens only after every line is updated, and any failure rolls back all of
            ' them.
            tr.Commit()
        Catch ex As Exception
            tr.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()
            tr.Dispose()
        End Try
    End Function

    Public Function GetVarietyCodes(ByVal Type As String, Optional ByVal ExternalConnectionString As String = "") As DataTable

        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(ConnectionString)

        Try
            Dim cm As New SqlClient.SqlCommand("GetVarietyCodes", cn)

            With cm
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@Type", Type)
            End With

            If Type = "plantingPlanCodesOnlyOrder" Then
                Dim dtLocalCodes As New DataTable
                Dim dtLBI As New DataTable
                Dim da As New SqlClient.SqlDataAdapter(cm)
                ' The adapter opens and closes cn itself, since cn has not been opened.
                da.Fill(dtLBI)

                Dim LBIcn As New SqlClient.SqlConnection(ExternalConnectionString)
                Dim dtCodesLBI As New DataTable
                ' Harvest entries (ExecutionType 0) minus later exits (ExecutionType 1) for the
                ' same location, business unit, variety and generation. Only varieties with a
                ' positive balance are kept.
                Dim sqlCodesLBI = ";WITH entradas AS ( " &
                        "SELECT [HarvestExecutionId],[LocationCode],[FlowerVarietyCode],[FlowerVariety],[ExecutionType],[ExecutionDate],[Generation],[BusinessUnitCode],[Units],[CreationUtcDate],[Active] " &
                        "FROM [Integration].[HarvestExecutions] " &
                        "WHERE Active = 1 And [ExecutionType] = 0 " &
                        "), salidas AS ( " &
                        "SELECT [HarvestExecutionId],[LocationCode],[FlowerVarietyCode],[FlowerVariety],[ExecutionType],[ExecutionDate],[Generation],[BusinessUnitCode],[Units],[CreationUtcDate],[Active] " &
                        "FROM [Integration].[HarvestExecutions] " &
                        "WHERE Active = 1 And [ExecutionType] = 1 " &
                        "), saldo AS ( " &
                        "SELECT CAST(SUM(entradas.Units-ISNULL(salidas.Units,0)) AS INT) Units,entradas.LocationCode,entradas.FlowerVarietyCode,entradas.BusinessUnitCode, entradas.Generation, " &
                        "CASE WHEN entradas.ExecutionType = 2 THEN (SELECT DATEADD(DAY,14,entradas.ExecutionDate)) ELSE entradas.ExecutionDate END ExecutionDate " &
                        "FROM entradas " &
                        "LEFT JOIN salidas ON entradas.LocationCode=salidas.LocationCode AND entradas.BusinessUnitCode=salidas.BusinessUnitCode AND " &
                        "entradas.FlowerVarietyCode=salidas.FlowerVarietyCode AND entradas.Generation=salidas.Generation AND salidas.ExecutionDate>entradas.ExecutionDate " &
                        "GROUP BY entradas.LocationCode,entradas.FlowerVarietyCode,entradas.BusinessUnitCode,entradas.ExecutionDate,entradas.ExecutionType,entradas.Generation " &
                        ") " &
                        "SELECT DISTINCT FlowerVarietyCode AS Code " &
                        "FROM saldo " &
                        "WHERE Units>0 "
                Dim daCodesLBI As New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(sqlCodesLBI, LBIcn))
                daCodesLBI.Fill(dtCodesLBI)

                Dim dtCodesInventoryTransactionsLBI As New DataTable
                ' Inventory transactions from the last 40 days are summed as entries (types 1 to
                ' 3) and exits (types 4 to 6) per variety, location, business unit, generation and
                ' day. Exits are matched on EntryDate against the entry TransactionDate, and only
                ' varieties with a positive net remain.
                Dim sqlCodesInventoryTransactionsLBI = ";WITH Origen AS ( " &
                            "SELECT [InventoryTransactionId],[LocationCode] ,[FlowerVarietyCode] ,[FlowerVariety],[TransactionType],[TransactionDate],[Generation],[BusinessUnitCode],[Units],[CreationUtcDate],[EntryDate] " &
                            "FROM [Integration].[InventoryTransactions] " &
                            "WHERE TransactionDate > DateAdd(Day, -40, GETDATE()) " &
                            "),entradas AS ( " &
                            "SELECT [InventoryTransactionId],[LocationCode] ,[FlowerVarietyCode] ,[FlowerVariety],[TransactionType],[TransactionDate],[Generation],[BusinessUnitCode],[Units],[CreationUtcDate],[EntryDate] " &
                            "FROM Origen " &
                            "WHERE TransactionType IN (1,2,3) " &
                            "), salidas AS ( " &
                            "SELECT [InventoryTransactionId],[LocationCode] ,[FlowerVarietyCode] ,[FlowerVariety],[TransactionType],[TransactionDate],[Generation],[BusinessUnitCode],[Units],[CreationUtcDate],[EntryDate] " &
                            "FROM Origen " &
                            "WHERE TransactionType IN (4,5,6) " &
                            "), sumEntradas AS( " &
                            "SELECT SUM(Units) Units,FlowerVarietyCode,LocationCode, BusinessUnitCode,Generation,TransactionDate " &
                            "FROM entradas " &
                            "GROUP BY FlowerVarietyCode,LocationCode,BusinessUnitCode,Generation,TransactionDate " &
                            "), sumSalidas AS( " &
                            "SELECT SUM(Units) Units,FlowerVarietyCode,LocationCode,BusinessUnitCode,Generation,EntryDate " &
                            "FROM salidas " &
                            "GROUP BY FlowerVarietyCode,LocationCode,BusinessUnitCode,Generation,EntryDate " &
                            "), consolidate AS( " &
                            "SELECT CAST(sum(sumEntradas.Units-ISNULL(sumSalidas.Units,0)) AS INT) Units,sumEntradas.FlowerVarietyCode,sumEntradas.LocationCode,sumEntradas.BusinessUnitCode,sumEntradas.TransactionDate,sumEntradas.Generation " &
                            "FROM sumEntradas " &
                            "left join sumSalidas ON sumEntradas.BusinessUnitCode = sumSalidas.BusinessUnitCode And sumEntradas.TransactionDate = sumSalidas.EntryDate And sumEntradas.FlowerVarietyCode = sumSalidas.FlowerVarietyCode And sumEntradas.Generation = sumSalidas.Generation And sumEntradas.LocationCode = sumSalidas.LocationCode " &
                            "GROUP BY sumEntradas.FlowerVarietyCode,sumEntradas.BusinessUnitCode,sumEntradas.TransactionDate,sumEntradas.Generation,sumEntradas.LocationCode " &
                            ") " &
                            "SELECT DISTINCT FlowerVarietyCode AS Code FROM consolidate " &
                            "WHERE units > 0"
                Dim daCodesInventoryTransactionsLBI As New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(sqlCodesInventoryTransactionsLBI, LBIcn))
                daCodesInventoryTransactionsLBI.Fill(dtCodesInventoryTransactionsLBI)

                ' Merging into the empty table takes the incoming Code column; with no primary
                ' key, rows are appended, so duplicates can appear here.
                dtLocalCodes.Merge(dtCodesLBI)
                dtLocalCodes.Merge(dtCodesInventoryTransactionsLBI)
                ' ToTable(True, "Code") keeps only the distinct Code values from the procedure
                ' result.
                dtLocalCodes.Merge(New DataView(dtLBI).ToTable(True, "Code"))

                ' Codes are trimmed, quote-escaped, de-duplicated and joined into an IN list; for
                ' example, "AB " and "CD" become 'AB','CD'.
                Dim CodesLPP = "'" + String.Join("','", dtLocalCodes.AsEnumerable().[Select](Function(x) x.Field(Of String)("Code").Trim().Replace("'", "''")).Distinct().ToList()) + "'"
                ' Flowers whose code of type PROP is in that list are read on the local connection
                ' into dt, which is the returned table.
                Dim daLPP = New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand("SELECT TypeId,PrimaryColorId,flowers.FlowerId,codes.Code " +
                            "FROM tblFlowersCodes AS codes " +
                            "INNER JOIN tblFlowers AS flowers ON codes.FlowerId=flowers.FlowerId " +
                            "WHERE codes.codeTypeId=(SELECT CodeTypeId FROM tblcodetypes WHERE Code = 'PROP') " +
                            "AND codes.code IN (" + CodesLPP + ")",
                            cn))
                daLPP.Fill(dt)

            Else
                Dim da As New SqlClient.SqlDataAdapter(cm)
                da.Fill(dt)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Only the local connection is closed here; the external adapters open and close LBIcn
            ' themselves during Fill.
            cn.Close()
            cn.Dispose()
        End Try

        Return dt

    End Function

#End Region

End Class
