' Keeps the picking-list data for shipping pick orders: which invoiced purchase-order lines feed
' each order line, and how many boxes are picked from each. Lookup methods find invoice lines that
' still have boxes left (BoxesPicked < Boxes). SaveShippingPickOrderLine records picks against
' them, and the two delete methods undo picks. The save and delete methods keep
' tblInvoicedPOLines.BoxesPicked in step with the box rows in
' tblShippingPickOrderLinesBoxesPicked, subtracting old amounts and adding new ones inside one
' transaction. The remaining queries read the pick lines back, summed per order line or per
' invoice line, for display and for the printed picking list.
Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region " Shipping Pick Orders Picking List "

    ''' <summary>
    ''' Sums picked boxes for an order line and customer across every pick order, because no
    ''' ShippingPickOrderId filter is applied. It always returns one row: with no matching picks,
    ''' SUM yields NULL and ISNULL turns it into 0, so callers can read Rows(0) without a count
    ''' check.
    ''' </summary>
    Public Function GetShippingPickOrderLineBoxesPickedSum(ByVal OrderLineId As Integer, _
        ByVal CustomerId As Integer) As DataTable

        Dim qs As String, dt As DataTable

        qs = "SELECT ISNULL(SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes), 0) AS Boxes, "
        qs &= "ISNULL(SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes), 0) AS FullBoxes "
        qs &= "FROM dbo.tblShippingPickOrderLinesBoxesPicked INNER JOIN "
        qs &= "dbo.tblShippingPickOrderLines ON "
        qs &= "dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId = dbo.tblShippingPickOrderLines.ShippingPickOrderLineId "
        qs &= "WHERE dbo.tblShippingPickOrderLines.CustomerId = " & CustomerId.ToString & " "
        qs &= "AND dbo.tblShippingPickOrderLines.OrderLineId = " & OrderLineId.ToString

        dt = GetDataTable(qs)

        Return dt

    End Function

    Public Function GetInvoicedPOLinesAvailable(ByVal CustomerAccount As String, _
        ByVal ProductVendorCode As String, ByVal BoxCode As String, ByVal FOBPrice As Double) As DataTable

        ' dt starts as an empty table, so a blank vendor code returns zero rows rather than
        ' Nothing.
        Dim qs As String, dt As New DataTable

        If ProductVendorCode.Trim.Length > 0 Then

            ' The vendor code is split by position: the first four characters match FlowerColor,
            ' and when the code is longer than four, three characters starting at index 5 match
            ' CCOD, skipping index 4. For example "ABCD-EFG" gives FlowerColor 'ABCD' and CCOD
            ' 'EFG'.
            qs = "  SELECT * "
            qs &= " FROM tblInvoicedPOLines "
            qs &= " WHERE FlowerColor = '" & ProductVendorCode.Substring(0, 4).Replace("'", "''") & "' "
            If ProductVendorCode.Trim.Length > 4 Then
                qs &= " AND CCOD = '" & ProductVendorCode.Substring(5, 3).Replace("'", "''") & "' "
            End If
            ' BoxSize and CustomerAccount are compared after RTRIM, so trailing padding in the
            ' stored values does not stop a match. Only lines with boxes still unpicked are
            ' returned.
            qs &= " AND RTRIM(BoxSize) = '" & BoxCode.Replace("'", "''") & "' AND BoxesPicked < Boxes "
            qs &= " AND RTRIM(CustomerAccount) = '" & CustomerAccount.Replace("'", "''") & "' "
            ' Unit FOB price is TotalAmount / TotalUnits rounded to three places, or 0 when
            ' TotalUnits is 0 to avoid dividing by zero. The argument is rounded the same way
            ' before comparing, e.g. 10 / 3 stored and 3.3333 passed both become 3.333 and match.
            qs &= " AND CASE WHEN TotalUnits = 0 THEN 0 ELSE ROUND(TotalAmount/TotalUnits, 3) END = " & Math.Round(FOBPrice, 3).ToString
            ' The AWB date parts and number are converted to int so sorting is numeric ("9" before
            ' "10") and the oldest air waybill lines are offered first.
            qs &= " ORDER BY CONVERT(int, AWBYear), CONVERT(int, AWBMonth), CONVERT(int, AWBDay), CONVERT(int, AWB)"

            dt = GetDataTable(qs)

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Search variant for browsing available invoice lines. Each filter is optional and is joined
    ''' with AND. FOBPrice = -1 disables the price filter, and empty strings disable the keyword and
    ''' date filters. The result adds a computed FOBprice column.
    ''' </summary>
    Public Function GetInvoicedPOLinesAvailable(ByVal SearchKeyword As String, ByVal FOBPrice As Double, _
        ByVal InvoiceDateFrom As String, ByVal InvoiceDateTo As String, ByVal SortBy As String, _
        ByVal SortMode As String) As DataTable

        Dim qs As String, dt As DataTable, wqs As String = ""

        qs = "SELECT *, CASE WHEN TotalUnits = 0 THEN 0 ELSE ROUND(TotalAmount/TotalUnits, 3) END AS FOBprice "
        qs &= "FROM dbo.tblInvoicedPOLines "

        If SearchKeyword <> "" Then
            ' Single quotes are doubled so the keyword stays inside its string literal. The same
            ' keyword is matched as a substring against several columns, with InvoiceId converted
            ' to text so partial numbers match too.
            Dim SafeKeyword As String = SearchKeyword.Replace("'", "''")
            If wqs <> "" Then
                wqs &= "AND "
            End If
            wqs &= "("
            wqs &= "CustomerAccount LIKE '%" & SafeKeyword & "%' OR "
            wqs &= "AWB LIKE '%" & SafeKeyword & "%' OR "
            wqs &= "Grower LIKE '%" & SafeKeyword & "%' OR "
            wqs &= "FlowerColorCCOD LIKE '%" & SafeKeyword & "%' OR "
            wqs &= "SlotName LIKE '%" & SafeKeyword & "%' OR "
            wqs &= "BoxSize LIKE '%" & SafeKeyword & "%' OR "
            wqs &= "CONVERT(nvarchar(20), InvoiceId) LIKE '%" & SafeKeyword & "%' "
            wqs &= ")"
        End If

        If InvoiceDateFrom <> "" Then
            If wqs <> "" Then
                wqs &= "AND "
            End If
            ' The invoice date is rebuilt from the InvMonth/InvDay/InvYear text columns as
            ' month/day/year. The lower bound is set to 0:00 of the from date.
            wqs &= "CONVERT(smalldatetime, InvMonth + '/' + InvDay + '/' + InvYear) >= '" & InvoiceDateFrom.Replace("'", "''") & " 0:00' "
        End If

        If InvoiceDateTo <> "" Then
            If wqs <> "" Then
                wqs &= "AND "
            End If
            ' The upper bound uses 23:59 of the to date. Because smalldatetime has minute
            ' precision, this covers the whole last day.
            wqs &= "CONVERT(smalldatetime, InvMonth + '/' + InvDay + '/' + InvYear) <= '" & InvoiceDateTo.Replace("'", "''") & " 23:59' "
        End If

        If wqs <> "" Then
            wqs &= "AND "
        End If
        ' This condition is always added, so wqs is never empty and the WHERE below is always
        ' valid.
        wqs &= "BoxesPicked < Boxes "

        If FOBPrice <> -1 Then
            ' Unlike the other overload, the argument is not rounded here. A match needs the exact
            ' three-place value, e.g. 3.333 matches 10 / 3, but 3.3333 does not.
            wqs &= " AND CASE WHEN TotalUnits = 0 THEN 0 ELSE ROUND(TotalAmount/TotalUnits, 3) END = " & FOBPrice.ToString
        End If

        qs &= " WHERE " & wqs

        ' Both sort pieces are checked and rebuilt by the helpers below, and either throws
        ' ArgumentException on bad input before any query runs.
        qs &= " ORDER BY " & BuildSortColumns(SortBy) & " " & BuildSortDirection(SortMode)

        dt = GetDataTable(qs)

        Return dt

    End Function

    ''' <summary>
    ''' Turns a comma-separated list of column names, optionally dotted and bracketed, into a
    ''' bracket-quoted ORDER BY list. For example "AWB, dbo.[InvoiceId]" becomes "[AWB],
    ''' [dbo].[InvoiceId]". A null or empty SortBy splits into one empty name and throws, so callers
    ''' must always pass at least one column.
    ''' </summary>
    Private Shared Function BuildSortColumns(ByVal SortBy As String) As String

        Dim Result As String = ""

        For Each Column As String In If(SortBy, "").Split(","c)
            Dim QuotedColumn As String = ""
            For Each Part As String In Column.Trim.Split("."c)
                Dim Name As String = Part.Trim
                ' Only one outer pair of brackets is stripped. The character check below then
                ' rejects anything left that is not a letter, digit or underscore, including
                ' spaces and inner brackets.
                If Name.Length > 1 AndAlso Name.StartsWith("[") AndAlso Name.EndsWith("]") Then
                    Name = Name.Substring(1, Name.Length - 2)
                End If
                If Name.Length = 0 Then
                    Throw New ArgumentException("Invalid sort column.", "SortBy")
                End If
                For Each c As Char In Name
                    If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then
                        Throw New ArgumentException("Invalid sort column.", "SortBy")
                    End If
                Next
                If QuotedColumn <> "" Then
                    QuotedColumn &= "."
                End If
                ' Every part is re-wrapped in brackets after validation, so names that are
                ' reserved words still sort correctly.
                QuotedColumn &= "[" & Name & "]"
            Next
            If Result <> "" Then
                Result &= ", "
            End If
            Result &= QuotedColumn
        Next

        Return Result

    End Function

    ''' <summary>
    ''' Normalises the direction to "ASC", "DESC" or "" (case and surrounding spaces ignored, null
    ''' treated as ""), e.g. " desc " gives "DESC". An empty result leaves SQL Server's default
    ''' ascending order. Any other value throws.
    ''' </summary>
    Private Shared Function BuildSortDirection(ByVal SortMode As String) As String

        Dim Mode As String = If(SortMode, "").Trim.ToUpperInvariant

        If Mode <> "" AndAlso Mode <> "ASC" AndAlso Mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If

        Return Mode

    End Function

    ''' <summary>
    ''' Creates or updates the pick line keyed by pick order, order line and customer, then upserts
    ''' each picked-box row and adjusts BoxesPicked on the matching invoice lines, all in one
    ''' transaction. The line id is passed back through the ByRef parameter. Returns False after
    ''' rolling back on any error inside the Try. A failure in cn.Open happens outside it and
    ''' propagates instead.
    ''' </summary>
    Public Function SaveShippingPickOrderLine(ByRef ShippingPickOrderLineId As Integer, _
        ByVal ShippingPickOrderId As Integer, ByVal OrderLineId As Integer, ByVal CustomerId As Integer, _
        ByVal CarrierId As Integer, ByVal dtBoxesPicked As DataTable) As Boolean

        ' A candidate id is fetched before the transaction opens. It is only used if no matching
        ' pick line exists.
        Dim NewShippingPickOrderLineId As Object = GetNextID("tblShippingPickOrderLines", _
            "ShippingPickOrderLineId"), cn As New SqlClient.SqlConnection(ConnectionString), _
            Tran As SqlClient.SqlTransaction, Cmd As New SqlClient.SqlCommand, qs As String = "", _
            Result As Boolean = False, obj As Object, ShippingPickOrderLineBoxesPickedId As Integer

        cn.Open()
        Cmd.Connection = cn
        Tran = cn.BeginTransaction
        Cmd.CommandType = CommandType.Text
        Cmd.Transaction = Tran

        Try

            ' An existing line is found by the three-part key, so saving the same order line and
            ' customer twice for a pick order updates it and does not add a duplicate. The update
            ' can change only CarrierId, because the key columns are rewritten with the same
            ' values.
            qs = "SELECT ShippingPickOrderLineId FROM tblShippingPickOrderLines "
            qs &= "WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            qs &= "AND OrderLineId = " & OrderLineId.ToString & " "
            qs &= "AND CustomerId = " & CustomerId.ToString
            Cmd.CommandText = qs

            obj = Cmd.ExecuteScalar
            If Not obj Is Nothing Then
                ShippingPickOrderLineId = CInt(obj)
                qs = "UPDATE tblShippingPickOrderLines SET "
                qs &= "ShippingPickOrderId = " & ShippingPickOrderId.ToString & ","
                qs &= "OrderLineId = " & OrderLineId.ToString & ","
                qs &= "CustomerId = " & CustomerId.ToString & ","
                qs &= "CarrierId = " & CarrierId.ToString & " "
                qs &= "WHERE ShippingPickOrderLineId = " & ShippingPickOrderLineId.ToString
            Else
                ' The output parameter is set before the commit. If a later step fails, the method
                ' returns False while ShippingPickOrderLineId still holds an id that was rolled
                ' back.
                ShippingPickOrderLineId = CInt(NewShippingPickOrderLineId)
                qs = "INSERT INTO tblShippingPickOrderLines (ShippingPickOrderLineId, ShippingPickOrderId, OrderLineId, CustomerId, CarrierId) VALUES ("
                qs &= ShippingPickOrderLineId.ToString & ","
                qs &= ShippingPickOrderId.ToString & ","
                qs &= OrderLineId.ToString & ","
                qs &= CustomerId.ToString & ","
                qs &= CarrierId.ToString & ")"
            End If

            Cmd.CommandText = qs
            Cmd.ExecuteNonQuery()

            ' Each row must supply InvoiceId, LineId, Boxes and FullBoxes. An empty table saves
            ' only the pick line itself.
            For Each dr As DataRow In dtBoxesPicked.Rows

                ' Existing box rows are matched by pick line, invoice and invoice line, so one
                ' invoice line maps to at most one box row per pick line on this path.
                ShippingPickOrderLineBoxesPickedId = -1

                qs = "SELECT ShippingPickOrderLineBoxesPickedId FROM tblShippingPickOrderLinesBoxesPicked "
                qs &= "WHERE ShippingPickOrderLineId = " & ShippingPickOrderLineId.ToString & " "
                qs &= "AND InvoiceId = " & dr("InvoiceId").ToString & " "
                qs &= "AND LineId = " & dr("LineId").ToString
                Cmd.CommandText = qs

                obj = Cmd.ExecuteScalar
                If Not obj Is Nothing Then
                    ShippingPickOrderLineBoxesPickedId = CInt(obj)
                    ' This subtraction must run before the box row is updated, because its
                    ' subquery reads the previously stored Boxes. Reversing the two statements
                    ' would subtract the new value instead.
                    qs = "UPDATE tblInvoicedPOLines SET "
                    qs &= "BoxesPicked = BoxesPicked - (SELECT Boxes FROM tblShippingPickOrderLinesBoxesPicked "
                    qs &= "WHERE ShippingPickOrderLineBoxesPickedId = " & ShippingPickOrderLineBoxesPickedId.ToString & ") "
                    qs &= "WHERE InvoiceId = " & CInt(dr("InvoiceId")).ToString & " "
                    qs &= "AND LineId = " & CInt(dr("LineId")).ToString
                    Cmd.CommandText = qs
                    Cmd.ExecuteNonQuery()
                    qs = "UPDATE tblShippingPickOrderLinesBoxesPicked SET "
                    qs &= "ShippingPickOrderLineId = " & ShippingPickOrderLineId.ToString & ","
                    qs &= "InvoiceId = " & CInt(dr("InvoiceId")).ToString & ","
                    qs &= "LineId = " & CInt(dr("LineId")).ToString & ","
                    qs &= "Boxes = " & CDbl(dr("Boxes")).ToString & ","
                    qs &= "FullBoxes = " & CDbl(dr("FullBoxes")).ToString & " "
                    qs &= "WHERE ShippingPickOrderLineBoxesPickedId = " & ShippingPickOrderLineBoxesPickedId.ToString
                Else
                    ' No id is supplied for the new box row, so its
                    ' ShippingPickOrderLineBoxesPickedId comes from the database.
                    qs = "INSERT INTO tblShippingPickOrderLinesBoxesPicked (ShippingPickOrderLineId, InvoiceId, LineId, Boxes, FullBoxes) VALUES ("
                    qs &= ShippingPickOrderLineId.ToString & ","
                    qs &= CInt(dr("InvoiceId")).ToString & ","
                    qs &= CInt(dr("LineId")).ToString & ","
                    qs &= CDbl(dr("Boxes")).ToString & ","
                    qs &= CDbl(dr("FullBoxes")).ToString & ")"
                End If
                Cmd.CommandText = qs
                Cmd.ExecuteNonQuery()

                ' This runs for every row, on the update path as well as the insert path. On
                ' the update path the previously stored Boxes was subtracted above, so
                ' BoxesPicked on the invoice line reflects the row's current Boxes value. Both
                ' delete methods below subtract the stored Boxes, so keep all three
                ' in step when changing either side.
                qs = "UPDATE tblInvoicedPOLines SET "
                ' Worked example: stored Boxes 3, new Boxes 5, BoxesPicked 10 gives 10 − 3 = 7,
                ' then 7 + 5 = 12. A new row with Boxes 5 simply raises 10 to 15.
                qs &= "BoxesPicked = BoxesPicked + " & CDbl(dr("Boxes")).ToString & " "
                qs &= "WHERE InvoiceId = " & CInt(dr("InvoiceId")).ToString & " "
                qs &= "AND LineId = " & CInt(dr("LineId")).ToString & " "
                Cmd.CommandText = qs
                Cmd.ExecuteNonQuery()

            Next

            ' The commit happens only after every box row is written, so the pick line and all
            ' invoice counts change together or not at all.
            Tran.Commit()
            Result = True

        Catch ex As Exception

            ' Any failing statement or bad row value, such as a non-numeric Boxes, undoes the pick
            ' line and all box and BoxesPicked changes made so far.
            Tran.Rollback()
            Result = False

        Finally

            cn.Close()
            Tran.Dispose()
            Cmd.Dispose()
            cn.Dispose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Lists the lines of one pick order with order, PO, customer and product details and their
    ''' summed Boxes and FullBoxes. Because the box rows are inner-joined, a pick line with no
    ''' picked boxes is left out. So is a line without a store order whose StoreId equals its
    ''' CustomerId. A null Slot shows as '-' and a null CustomerPackUnit as -1.
    ''' </summary>
    Public Function GetShippingPickOrderLines(ByVal ShippingPickOrderId As Integer) As DataTable

        Dim qs As String, dt As DataTable

        qs = "SELECT dbo.tblShippingPickOrderLines.ShippingPickOrderId, dbo.tblShippingPickOrderLines.ShippingPickOrderLineId, "
        qs &= "dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, dbo.tblCustomers.AccountNumber AS Customer, dbo.tblShippingPickOrderLines.CustomerId, dbo.tblOrderLines.ProductId, "
        qs &= "dbo.tblOrderLines.VendorCode AS ProductVendorCode, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name AS ProductName, dbo.tblOrderLines.BoxCode, ISNULL(dbo.tblOrderLines.Slot, '-') AS Slot, "
        qs &= "dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1) AS CustomerPackUnit, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes "
        qs &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
        qs &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
        qs &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
        qs &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
        qs &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
        qs &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId INNER JOIN "
        qs &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND "
        qs &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId "
        qs &= "GROUP BY dbo.tblShippingPickOrderLines.ShippingPickOrderId, dbo.tblShippingPickOrderLines.ShippingPickOrderLineId, dbo.tblShippingPickOrderLines.CustomerId, "
        qs &= "dbo.tblOrderLines.ProductId, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name, dbo.tblOrderLines.BoxCode, ISNULL(dbo.tblOrderLines.Slot, '-'), "
        qs &= "dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1), dbo.tblOrderLines.VendorCode, dbo.tblCustomers.AccountNumber, dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber "
        ' The pick-order filter sits in HAVING on a grouped column. It keeps the same rows a WHERE
        ' would, only after grouping.
        qs &= "HAVING dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
        qs &= "ORDER BY dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, Customer, ProductVendorCode, ProductName"

        dt = GetDataTable(qs)

        Return dt

    End Function

    ''' <summary>
    ''' Removes a pick line after giving its boxes back to the invoice lines. The picked amounts are
    ''' read and summed per invoice line before the transaction starts. If the line has no box rows,
    ''' nothing is deleted and False is returned.
    ''' </summary>
    Public Function DeleteShippingPickOrderLine(ByVal ShippingPickOrderLineId As Integer) As Boolean

        Dim cn As New SqlClient.SqlConnection(ConnectionString), Tran As SqlClient.SqlTransaction, _
            Cmd As New SqlClient.SqlCommand, qs As String = "", Result As Boolean = False, dt As DataTable

        ' Grouping merges several box rows for the same invoice line, e.g. rows of 2 and 3 boxes
        ' give one subtraction of 5.
        qs = "SELECT InvoiceId, LineId, SUM(Boxes) AS Boxes FROM tblShippingPickOrderLinesBoxesPicked "
        qs &= "WHERE ShippingPickOrderLineId = " & ShippingPickOrderLineId.ToString & " "
        qs &= "GROUP BY InvoiceId, LineId"
        dt = GetDataTable(qs)

        If dt.Rows.Count > 0 Then
            cn.Open()
            Cmd.Connection = cn
            Tran = cn.BeginTransaction
            Cmd.CommandType = CommandType.Text
            Cmd.Transaction = Tran
            Try

                For Each dr As DataRow In dt.Rows

                    qs = "UPDATE tblInvoicedPOLines SET "
                    qs &= "BoxesPicked = BoxesPicked - " & CDbl(dr("Boxes")).ToString & " "
                    qs &= "WHERE InvoiceId = " & CInt(dr("InvoiceId")).ToString & " "
                    qs &= "AND LineId = " & CInt(dr("LineId")).ToString
                    Cmd.CommandText = qs
                    Cmd.ExecuteNonQuery()

                Next

                ' The pick line is deleted only after every BoxesPicked update has run in the same
                ' transaction, so a failure rolls back both.
                qs = "DELETE FROM tblShippingPickOrderLines "
                qs &= "WHERE ShippingPickOrderLineId = " & ShippingPickOrderLineId.ToString
                Cmd.CommandText = qs
                Cmd.ExecuteNonQuery()

                Tran.Commit()
                Result = True

            Catch ex As Exception

                Tran.Rollback()
                Result = False

            Finally

                cn.Close()
                Tran.Dispose()
                Cmd.Dispose()
                cn.Dispose()

            End Try

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Gives back the boxes of a single picked-box row and deletes it. Only an id that loads
    ''' exactly one row is processed; otherwise nothing changes and False is returned.
    ''' </summary>
    Public Function DeleteShippingPickOrderLineBoxesPicked(ByVal ShippingPickOrderLineBoxesPickedId As Integer) As Boolean

        Dim qs As String = "", dt As DataTable, Result As Boolean = False

        qs = "SELECT * FROM tblShippingPickOrderLinesBoxesPicked "
        qs &= "WHERE ShippingPickOrderLineBoxesPickedId = " & ShippingPickOrderLineBoxesPickedId.ToString

        dt = GetDataTable(qs)

        If dt.Rows.Count = 1 Then

            Dim cn As New SqlClient.SqlConnection(ConnectionString), Tran As SqlClient.SqlTransaction, _
                Cmd As New SqlClient.SqlCommand

            cn.Open()
            Cmd.Connection = cn
            Tran = cn.BeginTransaction
            Cmd.CommandType = CommandType.Text
            Cmd.Transaction = Tran
            Try

                qs = "UPDATE tblInvoicedPOLines SET "
                ' The stored values are inserted into the SQL as text straight from the loaded
                ' row. The amount subtracted is the Boxes value as it was when read above.
                qs &= "BoxesPicked = BoxesPicked - " & dt.Rows(0)("Boxes").ToString & " "
                qs &= "WHERE InvoiceId = " & dt.Rows(0)("InvoiceId").ToString & " "
                qs &= "AND LineId = " & dt.Rows(0)("LineId").ToString
                Cmd.CommandText = qs
                Cmd.ExecuteNonQuery()

                ' The box row is deleted after the subtraction, in the same transaction, so
                ' BoxesPicked and the box rows stay in step or both roll back.
                qs = "DELETE FROM tblShippingPickOrderLinesBoxesPicked "
                qs &= "WHERE ShippingPickOrderLineBoxesPickedId = " & ShippingPickOrderLineBoxesPickedId.ToString
                Cmd.CommandText = qs
                Cmd.ExecuteNonQuery()

                Tran.Commit()
                Result = True

            Catch ex As Exception

                Tran.Rollback()
                Result = False

            Finally

                cn.Close()
                Tran.Dispose()
                Cmd.Dispose()
                cn.Dispose()

            End Try

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Builds the picking list for a pick order, summing Boxes and FullBoxes per invoice-line
    ''' description: AWB, grower, flower, color, box size, slot and sequence range. NoCarrier mode
    ''' groups across all carriers and sorts by AWB then StartSequence. ByCarrier mode adds carrier
    ''' columns, orders first by the carrier's ShippingPickOrderMode and name, and through its extra
    ''' inner joins drops lines with no matching order line, store order or carrier.
    ''' </summary>
    Public Function GetShippingPickOrderPickingList_Old(ByVal ShippingPickOrderId As Integer, _
       ByVal ShippingProductGroupingMode As Enums.ShippingProductGroupingMode) As DataTable

        Dim qs As String, dt As DataTable

        If ShippingProductGroupingMode = Enums.ShippingProductGroupingMode.NoCarrier Then

            qs = "SELECT dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            qs &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            qs &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            ' CharSequence is turned from NULL into an empty string, both in the output and in the
            ' GROUP BY, so lines with NULL and lines with '' fall into one group.
            qs &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence "
            qs &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            qs &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            qs &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            qs &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            qs &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId "
            qs &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            qs &= "GROUP BY dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            qs &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            qs &= "dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') "
            qs &= "ORDER BY dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence "

        ElseIf ShippingProductGroupingMode = Enums.ShippingProductGroupingMode.ByCarrier Then

            qs = "SELECT dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName AS Carrier, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            qs &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            qs &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            qs &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence "
            qs &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            qs &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            qs &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            qs &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            qs &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId  INNER JOIN "
            qs &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            qs &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            qs &= "dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId "
            qs &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            qs &= "GROUP BY dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShortName, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            qs &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            qs &= "dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') "
            qs &= "ORDER BY dbo.tblCarriers.ShippingPickOrderMode, Carrier, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence "

        End If

        dt = GetDataTable(qs)

        Return dt

    End Function

#End Region

End Class
