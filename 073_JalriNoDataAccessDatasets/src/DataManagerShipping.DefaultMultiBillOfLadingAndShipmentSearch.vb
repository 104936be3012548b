Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.UserControls
Imports GalviNor.Enums
Imports GalviNor.Tools

Partial Public Class DataManagerShipping: Inherits DataManagerCommon

#Region "Shipping"


#Region "Datasets"

    ''' <summary>
    ''' Fills an HTML bill-of-lading template for one store order and returns it as a string. The
    ''' markup is built first with angle-bracket placeholder tags such as &lt;lblAccountHTML&gt;,
    ''' and StringBuilder.Replace then swaps each tag for data from the store order, its lines and
    ''' its customer. When the store order has no lines, the customer, due date, address, PO number
    ''' and account tags stay in the output as literal text, because only the lines branch replaces
    ''' them.
    ''' </summary>
    Public Function GetDefaultMultiBillOfLadingHTMLString(ByVal StoreOrderId As Integer, ByVal CompanyId As String) As String
        Dim html As New System.Text.StringBuilder
        html.Append("<span class='pageHeader'>")
        html.Append("<table class='pageHeader' width='98%' cellspacing='0' border='0'>")
        html.Append("<tr height='18'>")
        html.Append("<td>Shipping - Bill Of Lading</td>")
        html.Append("<td width='145px'>")
        html.Append("<select id='cmbPrintSpecial' runat='server' style='width:143px'>")
        html.Append("<option value='' style='color:gray;'> [Print Special B.O.L]</option>")
        html.Append("<option value='CostcoBOL'>Costco B.O.L</option>")
        html.Append("<option value='SafewayBOL'>Safeway B.O.L</option>")
        html.Append(" <option value='SafewayBOLKDN'>Safeway B.O.L (KDN)</option> ")
        html.Append(" <option value='AlbertsonBOLKDN'>Albertson B.O.L KDN</option>")
        html.Append("<option value='SafewayFTD'>FTD/Safeway</option>")
        html.Append("<option value='SafewayFTD2'>FTD/Safeway2</option>")
        html.Append("<option value='SafewayBOLDSD'>Safeway B.O.L (DSD)</option>")
        html.Append("<option value='FredMeyerBOLKDN'>Fred Meyer B.O.L KDN</option>")

        html.Append("<option value='BillOfLadingQFC'>Bill OF Lading QFC</option>")
        html.Append("</select>")
        html.Append(" </td>")
        html.Append("<td width='60'><input type='button' id='btnSave' value='Save' style='WIDTH:100%' class='button4'></td>")
        html.Append("<td width='60'><input type='button' id='btnAcept' value='Accept'  runat='server' style='WIDTH:100%' class='button4'></td>")
        html.Append(" <td width='200' align='right'>Ref #&nbsp;<label id='lblPackingOrderId' runat='server'><lblPackingOrderIdHTML></label></td>")
        html.Append("</tr>")
        html.Append("</table>")
        html.Append("</span>")
        html.Append("<div>")
        html.Append("<div style='WIDTH:666px'>")
        html.Append("<table style='FONT-SIZE:12px;WIDTH:100%'>")
        html.Append("<tr height='22'>")
        html.Append("<td style='width:120px'><b>Account #:</b></td>")
        html.Append("<td style='width:140px'><label id='lblAccount' runat='server'><lblAccountHTML></label></td>")
        html.Append("<td style='width:100px'><b>P.O Number:</b></td>")
        html.Append("<td><label id='lblPONumber' runat='server'><lblPONumberHTML></label></td>")
        html.Append("</tr>")
        html.Append("<tr id='trLogo' height='22'>")
        html.Append("<td width='120'><b>Consignee:</b></td>")
        html.Append("<td colspan=3><label id='lblCustomer' runat='server'><lblCustomerHTML></label></td>")
        html.Append("</tr>")
        html.Append("<tr height='22'>")
        html.Append("<td><b>City, State:</b></td>")
        html.Append("<td colspan=3><label id='lblAddress' runat='server'><lblAddressHTML></label></td>")
        html.Append("</tr>")
        html.Append("<tr height='22'>")
        html.Append("<td><b>Ship Date:</b></td>")
        html.Append("<td colspan=3><label id='lblDueDate' runat='server'><lblDueDateHTML></label></td>")
        html.Append("</tr>")
        html.Append("</table>")
        html.Append("</div>")
        html.Append("<br>")
        html.Append("<div id='divProductsTable' style='WIDTH:715px' runat='server'><divProductsTableHTML></div>")
        html.Append("<div style='WIDTH:715px'>")
        html.Append("<table style='FONT-SIZE:12px' width='100%'>")
        html.Append("<tr height='30'>")
        html.Append("<td width='245'><b>Total Cases:</b></td>")
        html.Append("<td width='70' align='center'><b><label id='lblBoxes' style='FONT-SIZE:16px' runat='server'><lblBoxesHTML></label></b></td>")
        html.Append("<td></td>")
        html.Append("</tr>")
        html.Append("<tr valign='top' height='22'>")
        html.Append("<td><b>Total Cubes:</b></td>")
        html.Append("<td align='left' colspan='2'><b><label id='lblBoxesVolume' style='FONT-SIZE:16px' runat='server'><lblBoxesVolumeHTML></label></b></td>")
        html.Append("</tr>")
        html.Append("<tr valign='top' height='22'>")
        html.Append("<td><b>Racks Shipped:</b></td>")
        html.Append("<td align='left' colspan='2'>")
        html.Append("<input id='txtRacksShipped' type='text' class='textbox' style='FONT-SIZE:11px;WIDTH:110px;TEXT-ALIGN:center'")
        html.Append("value='<txtRacksShippedHTML>' runat='server'> &nbsp; <input type='checkbox' id='chkRackExchange' runat='server'>")
        html.Append("Rack(Exchange)")
        html.Append("</td>")
        html.Append("</tr>")

        html.Append("<tr valign='top' height='22'>")
        html.Append("<td><b>Pallets Shipped:</b></td>")
        html.Append("<td align='left' colspan='2'>")
        html.Append("<input id='txtPalletsShipped' type='text' class='textbox' style='FONT-SIZE:11px;WIDTH:110px;TEXT-ALIGN:center'")
        html.Append("value='<txtPalletShippedHTML>' runat='server' NAME='txtPalletsShipped'> &nbsp; <input type='checkbox' id='chkPalletExchange' runat='server'>")
        html.Append(" Pallet(Exchange)")
        html.Append("</td>")
        html.Append("</tr>")
        html.Append("<tr valign='top'>")
        html.Append("<td><b>Comments:</b></td>")
        html.Append("<td align='left' colspan='2'><textarea id='txtComments' style='FONT-SIZE:11px;WIDTH:423px;HEIGHT:80px' runat='server' NAME='txtComments'><txtCommentsHTML></textarea></td>")
        html.Append("</tr>")
        html.Append("<tr valign='top'>")
        html.Append("<td></td>")
        html.Append("<td align='left' colspan='2' style='COLOR:red'><lblTemperatureBOL></TEXTAREA></td>")
        html.Append("</tr>")
        html.Append("<tr valign='bottom' height='60'>")
        html.Append("<td><b>Signature:</b></td>")
        html.Append("<td colspan='2'>____________________________</td>")
        html.Append("</tr>")
        html.Append("<tr>")
        html.Append("<td></td>")
        html.Append("</tr>")
        html.Append("</table>")
        html.Append("</div>")
        html.Append("</div>")

        ' Each helper data manager is built from this instance's cnnString, so every lookup below
        ' reads the same database.
        Dim dms As New DataManagerSales(cnnString)
        Dim dmSh As New DataManagerShipping(cnnString)
        Dim dmCa As New DataManagerCarriers(cnnString)
        Dim dmProd As New DataManagerProducts(cnnString)
        Dim dmC As New DataManagerCustomers(cnnString)


        Dim dtLines, dtCustomer As DataTable
        Dim dr, dt As DataRow

        Dim sb As New System.Text.StringBuilder

        Dim TotalGroupedBoxes As Integer
        Dim fOrderId As Integer
        Dim fCustomerId As Integer
        Dim fStoreId As Integer
        Dim Volume As Single
        Dim customerAccount As String
        ' 36 is the temperature printed when the order has no lines or the customer row holds NULL
        ' in TemperatureBOL.
        Dim TemperatureBOL As String = "36"

        ' GetStoreOrder returns a single DataRow. Its OrderId and StoreId are the keys that
        ' GetStoreOrderLines needs further down.
        dt = dmSh.GetStoreOrder(StoreOrderId)
        fOrderId = dt("OrderId")
        fStoreId = dt("StoreId")

        ' A NULL column becomes an empty text box value, so the tag text never reaches the page.
        If dt("PalletsShipped") IsNot DBNull.Value Then
            html = html.Replace("<txtPalletShippedHTML>", dt("PalletsShipped"))
        Else
            html = html.Replace("<txtPalletShippedHTML>", String.Empty)
        End If
        If dt("RacksShipped") IsNot DBNull.Value Then
            html = html.Replace("<txtRacksShippedHTML>", dt("RacksShipped"))
        Else
            html = html.Replace("<txtRacksShippedHTML>", String.Empty)
        End If
        If dt("ShippingComments") IsNot DBNull.Value Then
            ' Only the comments are HTML-encoded before they go inside the textarea. Every other
            ' value is inserted exactly as stored.
            html = html.Replace("<txtCommentsHTML>", System.Net.WebUtility.HtmlEncode(CType(dt("ShippingComments"), String)))
        Else
            html = html.Replace("<txtCommentsHTML>", String.Empty)
        End If

        ' Lines come back ordered by the "ProductId, Slot" columns with the "Desc" mode, and that
        ' order is the row order of the products table.
        dtLines = dms.GetStoreOrderLines(CompanyId, fOrderId, fStoreId, "ProductId, Slot", "Desc")
        ' The format "#0000000" pads the reference to seven digits, so store order 1234 prints as
        ' 0001234.
        html = html.Replace("<lblPackingOrderIdHTML>", StoreOrderId.ToString("#0000000"))

        ' The consignee, due date and address come from the first line row, on the assumption that
        ' every line of a store order shares them.
        If dtLines.Rows.Count > 0 Then

            html = html.Replace("<lblCustomerHTML>", CType(dtLines.Rows(0)("Customer"), String).Trim)
            html = html.Replace("<lblDueDateHTML>", CType(dtLines.Rows(0)("DueDate"), String).Trim)
            html = html.Replace("<lblAddressHTML>", CType(dtLines.Rows(0)("City"), String).Trim & ", " & CType(dtLines.Rows(0)("State"), String).Trim)
            ' The PO number is read from the store order row, not from the lines, and NULL becomes
            ' empty.
            If dt("PONumber") IsNot DBNull.Value Then
                html = html.Replace("<lblPONumberHTML>", CType(dt("PONumber"), String).Trim)
            Else
                html = html.Replace("<lblPONumberHTML>", String.Empty)
            End If

            ' The customer is looked up by the first line's CustomerId, and GetCustomer must
            ' return at least one row or Rows(0) throws.
            dtCustomer = dmC.GetCustomer(dtLines.Rows(0)("CustomerId"))
            customerAccount = dtCustomer.Rows(0)("AccountNumber")
            If dtCustomer.Rows(0)("TemperatureBOL") IsNot DBNull.Value Then
                TemperatureBOL = CType(dtCustomer.Rows(0)("TemperatureBOL"), String).Trim
            End If

            html = html.Replace("<lblAccountHTML>", customerAccount)

        End If

        'Temperature
        Dim sbTemperature As New System.Text.StringBuilder
        ' With the default value this gives "Set Temperature at 36°F". The text replaces the
        ' <lblTemperatureBOL> tag in the red cell under the comments.
        sbTemperature.AppendFormat("Set Temperature at {0}°F", TemperatureBOL)
        html = html.Replace("<lblTemperatureBOL>", sbTemperature.ToString)

        ' The products table is built in its own builder and is put into the template in a single
        ' step at <divProductsTableHTML>.
        sb.Append("<table cellspacing='1px' align='center' class='items' style='font-size:11px;width:100%'>")
        sb.Append("<tr height='22px' align='center' bgcolor='#b0c4de' style='background-color:#b0c4de;'>")
        sb.Append("<td>Product Description</td>")
        sb.Append("<td width='70px'>Quantity</td>")
        sb.Append("<td width='115px'>Slot</td>")
        sb.Append("<td width='115px'>UPC</td>")
        sb.Append("<td width='130px'>Box Size</td>")
        sb.Append("</tr>")

        ' The totals start at zero, so an order with no lines or only zero-box lines shows 0 cases
        ' and 0.00 ft³.
        fCustomerId = 0
        Volume = 0.0F
        TotalGroupedBoxes = 0
        For Each dr In dtLines.Rows
            ' Lines with zero TotalBoxes are skipped entirely. They get no table row and add
            ' nothing to the case count or the volume.
            If Not dr("TotalBoxes") = 0 Then
                sb.Append("<tr style='background-color: #EBEBEB;'>")
                sb.AppendFormat("<td style='font-size:11px;' class='items' align='left'>{0}</td>", CType(dr("Name"), String).Trim)
                sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", CType(dr("TotalBoxes"), String))
                TotalGroupedBoxes += dr("TotalBoxes")
                sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", dr("Slot"))
                If dr("UPC") IsNot DBNull.Value Then
                    ' The UPC is trimmed and cut to its first 11 characters. A NULL UPC shows a
                    ' dash instead.
                    sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", Left(CType(dr("UPC"), String).Trim, 11))
                Else
                    sb.Append("<td style='font-size:11px;' class='items' align='center'>-</td>")
                End If
                sb.Append("<td class='items' align='center' style='font-size:11px;'>")
                ' The size cell joins length, width and height as "L x W x H". A missing dimension
                ' is simply left out, so a row with no width reads "12 x 8".
                If dr("BoxLength") IsNot DBNull.Value Then
                    sb.AppendFormat("{0} x ", CType(dr("BoxLength"), String).Trim)
                Else
                    sb.Append(String.Empty)
                End If

                If dr("BoxWidth") IsNot DBNull.Value Then
                    sb.AppendFormat("{0} x ", CType(dr("BoxWidth"), String).Trim)
                Else
                    sb.Append(String.Empty)
                End If

                If dr("BoxHeight") IsNot DBNull.Value Then
                    sb.Append(CType(dr("BoxHeight"), String).Trim)
                Else
                    sb.Append(String.Empty)
                End If

                ' Volume is added only when all three dimensions are present. Each division by 12
                ' takes one dimension from inches to feet: 10 boxes of 24 x 12 x 12 give 240/12 =
                ' 20, then ×12/12 = 20, then ×12/12 = 20 ft³.
                If Not (dr("BoxLength") Is DBNull.Value Or dr("BoxWidth") Is DBNull.Value Or dr("BoxHeight") Is DBNull.Value) Then
                    Volume += ((((dr("TotalBoxes") * dr("BoxLength")) / 12) * dr("BoxWidth")) / 12) * dr("BoxHeight") / 12
                Else
                    Volume += 0
                End If

                sb.Append("</td>")

                sb.Append("</tr>")
            End If
        Next
        sb.Append("</table>")

        html = html.Replace("<divProductsTableHTML>", sb.ToString)

        html = html.Replace("<lblBoxesHTML>", TotalGroupedBoxes.ToString())
        ' The volume is shown to two decimals followed by " ft" and code point 179, which is the
        ' superscript three, so 20 renders as "20.00 ft³".
        html = html.Replace("<lblBoxesVolumeHTML>", String.Concat(Volume.ToString("0.00"), " ft", Char.ConvertFromUtf32(179)))

        Return html.ToString()
    End Function

#End Region

#Region "DML"

    ''' <summary>
    ''' Links one box to the first shipment line of the order line that still has room. Lines are
    ''' tried in OrderShipmentId order. The count of existing links is compared with the line's
    ''' Boxes, and the first line with spare capacity gets an inserted link row and an updated
    ''' BoxesAssigned. The result is True only when a link was written. It is False when there are
    ''' no shipment lines, when every line is full, or when any statement throws.
    ''' </summary>
    Public Function AttachBoxToShipment(ByVal OrderLineId As Integer, ByVal BoxId As Long) As Boolean
        Dim sql As String
        Dim cnn As New SqlConnection(cnnString)
        Dim Cmd As New SqlCommand
        Dim tr As SqlTransaction = Nothing
        Dim Attached As Boolean = False
        Dim dt As New DataTable
        Try
            sql = " SELECT * FROM qryOrderShipmentLines" _
                & " WHERE OrderLineId = " & OrderLineId.ToString _
                & " ORDER BY OrderShipmentId ASC "
            ' The candidate shipment lines are read before the transaction opens. Only the count,
            ' insert and update run inside it.
            dt = GetDataTable(sql)

            cnn.Open()
            tr = cnn.BeginTransaction
            Cmd.Connection = cnn
            Cmd.CommandType = CommandType.Text
            Cmd.Transaction = tr
            Dim OrderShipmentLineId As Integer
            Dim Boxes As Integer
            Dim BoxesAssigned As Integer
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    OrderShipmentLineId = dr("OrderShipmentLineId")
                    Boxes = dr("Boxes")
                    sql = " SELECT ISNULL(COUNT(*),0) FROM tblOrderShipmentLinesFinalProductInventory" _
                        & " WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString
                    Cmd.CommandText = sql
                    ' The assigned number is recounted from the link table each time instead of
                    ' being read from the stored BoxesAssigned column, so BoxesAssigned is
                    ' rewritten as that count plus one.
                    BoxesAssigned = CInt(Cmd.ExecuteScalar)
                    ' A line with Boxes 5 and 5 links is passed over. A line with 3 links gets the
                    ' box, and BoxesAssigned becomes 4.
                    If BoxesAssigned < Boxes Then
                        sql = " INSERT INTO tblOrderShipmentLinesFinalProductInventory(OrderShipmentLineId," _
                            & " BoxId)" _
                            & "Values(" _
                            & DataManagerCommon.FormatSQLString(OrderShipmentLineId) & "," _
                            & DataManagerCommon.FormatSQLString(BoxId) & ")"
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()

                        BoxesAssigned += 1
                        Attached = True

                        sql = " UPDATE tblorderShipmentLines" _
                              & " SET BoxesAssigned = " & BoxesAssigned.ToString _
                              & " WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                        ' Exit For stops at the first line that accepts the box, so one call
                        ' attaches the box to at most one shipment line.
                        Exit For
                    End If
                Next
            End If

            ' The commit also runs when nothing was attached, and in that case the function
            ' returns False.
            tr.Commit()
            Return Attached

        Catch ex As Exception
            ' The rollback undoes the insert and the BoxesAssigned update together, so the link
            ' table and the counter never disagree.
            If tr IsNot Nothing Then tr.Rollback()
            Return False
        Finally
            cnn.Close()
            If tr IsNot Nothing Then tr.Dispose()
            Cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    Public Function GetBoxesInFinalProductInventoryReserving() As DataTable
        Dim sql As String
        sql = " SELECT * FROM tblFinalProductInventoryBoxesReserving"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Counts every row of qryOrderShipmentLines with no filter. Any failure also returns 0, so a
    ''' caller cannot tell an error from an empty view.
    ''' </summary>
    Public Function CountOrderShipmentLines() As Integer
        Dim sql As String
        Dim cnn As New SqlConnection(cnnString)
        Dim Cmd As New SqlCommand
        Dim count As Integer = 0

        sql = "SELECT COUNT(*) FROM qryOrderShipmentLines "

        Try

            cnn.Open()

            Cmd.Connection = cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = sql

            ' ExecuteScalar's object result is converted to Integer on assignment.
            count = Cmd.ExecuteScalar()
        Catch ex As Exception
            count = 0
        Finally
            cnn.Close()
            cnn.Dispose()
            Cmd.Dispose()
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Builds a filtered query over qryOrderShipments from the search parameters. When ItemsPerPage
    ''' and CurrentPage are both non-zero, the filtered rows are wrapped in a CTE named Orders and
    ''' numbered with ROW_NUMBER in the requested sort order. Only one page of that CTE is returned,
    ''' and each row carries the total match count in MaxIndex.
    ''' </summary>
    Public Function GetOrdersShipmentsBySearchParams(ByVal SearchParamsShipments As DataManagerShipping.SearchShipmentsParams) As DataTable

        Dim sql As String = String.Empty

        ' Paging needs both values. If either is 0, every matching row is returned with no
        ' IndexRow or MaxIndex columns.
        If (SearchParamsShipments.ItemsPerPage <> 0 And SearchParamsShipments.CurrentPage <> 0) Then
            sql &= "WITH Orders as (SELECT *, ROW_NUMBER() OVER(ORDER BY " & ToOrderBy(SearchParamsShipments.SortBy, SearchParamsShipments.SortMode) & ") AS IndexRow "
        Else
            sql = " SELECT * "
        End If

        sql &= " FROM dbo.qryOrderShipments " _
                & " WHERE 1=1 "

        ' With no DateTo, the range ends on DateFrom, so giving only DateFrom searches that one
        ' day.
        If (SearchParamsShipments.DateTo.HasValue = False) Then SearchParamsShipments.DateTo = SearchParamsShipments.DateFrom

        ' Only the date column chosen by SearchDateType is filtered, and only when DateFrom has a
        ' value. The yyyyMMdd text with 00:00 and 23:59 covers whole days.
        If SearchParamsShipments.SearchDateType = SearchDateType.DueDate Then
            If (SearchParamsShipments.DateFrom.HasValue = True) Then
                sql &= " AND DueDate >= '" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
                sql &= " AND DueDate <= '" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If

        If SearchParamsShipments.SearchDateType = SearchDateType.DeliveryDate Then
            If (SearchParamsShipments.DateFrom.HasValue = True) Then
                sql &= " AND DeliveryDate >= '" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
                sql &= " AND DeliveryDate <= '" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If

        If SearchParamsShipments.SearchDateType = SearchDateType.ShipDate Then
            If (SearchParamsShipments.DateFrom.HasValue = True) Then
                sql &= " AND shipDate >= '" & SearchParamsShipments.DateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
                sql &= " AND shipDate <= '" & SearchParamsShipments.DateTo.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            End If
        End If

        ' Status 0 keeps shipments with boxes still to ship. Status 1 keeps any shipment where
        ' Boxes and BoxesShipped differ. Status 2 keeps shipments that shipped more than Boxes.
        ' Any other value, or none, adds no status filter.
        If SearchParamsShipments.StatusSearchOrders.HasValue AndAlso SearchParamsShipments.StatusSearchOrders = 0 Then
            sql &= " AND (Boxes - BoxesShipped) > 0 "
        ElseIf SearchParamsShipments.StatusSearchOrders.HasValue AndAlso SearchParamsShipments.StatusSearchOrders = 1 Then
            sql &= " AND (Boxes - BoxesShipped) <> 0 "
        ElseIf SearchParamsShipments.StatusSearchOrders.HasValue AndAlso SearchParamsShipments.StatusSearchOrders = 2 Then
            sql &= " AND (Boxes - BoxesShipped) < 0 "
        End If

        ' -1 in OrderNumber means no order filter. When an order number and a PO fragment are both
        ' given, a row matching either one is returned. Single quotes in the PO text are doubled.
        If (SearchParamsShipments.OrderNumber > -1 AndAlso
            String.IsNullOrEmpty(SearchParamsShipments.PONumber) = False) Then

            sql &= " AND (OrderId = " & SearchParamsShipments.OrderNumber.ToString
            sql &= " OR PONumber LIKE '%" & SearchParamsShipments.PONumber.Replace("'", "''") & "%' )"
        ElseIf SearchParamsShipments.OrderNumber > -1 Then
            sql &= " AND OrderId = " & SearchParamsShipments.OrderNumber.ToString
        ElseIf String.IsNullOrEmpty(SearchParamsShipments.PONumber) = False Then
            sql &= " AND PONumber LIKE '%" & SearchParamsShipments.PONumber.Replace("'", "''") & "%' "

        End If


        ' Both the empty-string check and the Nothing check must pass before the id list is turned
        ' into an IN clause through ToIdList.
        If SearchParamsShipments.FinalCustomerIds <> "" AndAlso String.IsNullOrEmpty(SearchParamsShipments.FinalCustomerIds) = False Then
            sql &= " AND FinalCustomerId IN (" & ToIdList(SearchParamsShipments.FinalCustomerIds) & ") "
        End If

        If SearchParamsShipments.CustomerIds <> "" AndAlso String.IsNullOrEmpty(SearchParamsShipments.CustomerIds) = False Then
            sql &= " AND CustomerId IN (" & ToIdList(SearchParamsShipments.CustomerIds) & ") "
        End If

        ' Drops rows whose CustomerCode, after LTRIM removes leading spaces, equals the fixed
        ' code.
        If SearchParamsShipments.ExcludeLocalMarket = True Then
            sql &= " AND LTRIM(CustomerCode) <> 'ML01990' "
        End If


        ' The page bounds are ((page - 1) × size) + 1 through (page - 1) × size + size, so page 3
        ' with 20 per page returns IndexRow 41 to 60. MaxIndex repeats the full filtered count on
        ' every row.
        If (SearchParamsShipments.ItemsPerPage <> 0 And SearchParamsShipments.CurrentPage <> 0) Then
            sql &= ") SELECT (SELECT COUNT(*) FROM Orders) AS MaxIndex, * FROM Orders WHERE IndexRow BETWEEN ((" & SearchParamsShipments.CurrentPage.ToString.Trim & " - 1) * " & SearchParamsShipments.ItemsPerPage.ToString.Trim & ") + 1  AND ((" & SearchParamsShipments.CurrentPage.ToString.Trim & "- 1) * " & SearchParamsShipments.ItemsPerPage.ToString.Trim & ") + " & SearchParamsShipments.ItemsPerPage.ToString.Trim & " "
        End If

        ' The same ORDER BY as ROW_NUMBER is applied to the outer select, so the rows of a page
        ' come back in sort order. Without paging, this is the only sort.
        sql &= " ORDER BY " & ToOrderBy(SearchParamsShipments.SortBy, SearchParamsShipments.SortMode)

        Return GetDataTable(sql)

    End Function

#End Region


#End Region
End Class
