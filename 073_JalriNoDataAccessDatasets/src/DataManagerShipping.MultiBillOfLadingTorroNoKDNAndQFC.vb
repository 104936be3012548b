' Builds printable HTML bills of lading for one store order, in two layouts that follow the same
' path. Each public method loads the order's lines through DataManagerSales.GetStoreOrderLines and
' reads order-level fields such as the PO number, vendor account, due date and store from the
' first row. It then fetches the store's shipping address through DataManagerCustomers and appends
' fixed header tables, one item row per line with a nonzero box count, a totals row and a summary
' box to a single string. Every database text value passes through HtmlText before it is placed in
' markup. The second layout also looks up an invoice number and derives units from boxes times
' bunches instead of using a stored quantity.
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Datasets.DataManagerSupplyChain
Imports JalriNo.DataAccess.Datasets.DataManagerCustomers
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Turns any field value into HTML-safe text. Convert.ToString maps Nothing and DBNull to an
    ''' empty string, so a null column prints as an empty cell instead of failing. HtmlEncode then
    ''' escapes characters such as &amp;, &lt; and quotes, so "A&amp;B" becomes "A&amp;amp;B" and
    ''' stored text cannot open tags in the page.
    ''' </summary>
    Private Shared Function HtmlText(value As Object) As String
        Return System.Net.WebUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Returns the HTML for one store order in the layout that prices each line by its stored
    ''' customer quantity. When the order has no lines, nothing is appended and the result is
    ''' Nothing rather than an empty string. CompanyId is accepted but not read in this body.
    ''' </summary>
    Public Function GetMultiBillOfLadingTorroNoKDNHTMLString(StoreOrderId As Integer, CompanyId As Integer) As String
        ' Each helper manager is built from this instance's Parameters, so all lookups share the
        ' same settings.
        Dim DataManagerSalesObj As New DataManagerSales(Me.Parameters)
        Dim DataManagerCustomersObj As New DataManagerCustomers(Me.Parameters)
        Dim DataManagerCompaniesObj As New DataManagerCompanies(Me.Parameters)
        ' Left as Nothing on purpose. VB's & operator treats Nothing as an empty string, so the
        ' first append works without an initial value.
        Dim strHTML As String
        Dim endDate As Date
        Dim strCurrentDate As String = ""
        Dim purchaseOrderNumber As String = ""
        ' Running totals that are updated for every order line, including lines whose rows are not
        ' printed.
        Dim DeliveredCartonsCount As Integer = 0
        Dim DeliveredCartonsTotal As Double = 0
        Dim StoreShippingAddress, CustomerBillingAddress As DataManagerCompanies.Address
        Dim VendorAccountNumber As String = ""
        Dim VendorAccountName As String = ""
        ' One DataRow per order line. Header fields and item rows below are both read from this
        ' single table.
        Dim StoreOrderLinesSelected As System.Data.DataTable = DataManagerSalesObj.GetStoreOrderLines(StoreOrderId)
        Dim StoreOrderLine As DataRow
        ' Every piece of markup is built inside this check. An order with no lines returns
        ' Nothing.
        If StoreOrderLinesSelected.Rows.Count > 0 Then
            ' Order-level values are taken from the first line only. Later rows are used only for
            ' item rows and totals.
            StoreOrderLine = StoreOrderLinesSelected.Rows(0)
            purchaseOrderNumber = StoreOrderLine.Item("OrderPONumber").ToString
            ' Only StoreShippingAddress feeds the markup. It supplies the Ship To box.
            StoreShippingAddress = DataManagerCustomersObj.GetShippingAddress(StoreOrderLine.Item("StoreId"))
            CustomerBillingAddress = DataManagerCustomersObj.GetBillingAddress(StoreOrderLine.Item("CustomerId"))
            If Not StoreOrderLine.Item("IntegrationOrderNumber") Is DBNull.Value Then
                strCurrentDate = StoreOrderLine.Item("IntegrationOrderNumber").ToString
            Else
                strCurrentDate = StoreOrderId.ToString("#000000")
            End If
            ' A null vendor account leaves the field as an empty string, which prints as an empty
            ' header cell.
            If Not StoreOrderLine.Item("EdiVendorAccountNumber") Is DBNull.Value Then
                VendorAccountNumber = StoreOrderLine.Item("EdiVendorAccountNumber").ToString
            End If
            If Not StoreOrderLine.Item("EdiVendorAccountName") Is DBNull.Value Then
                VendorAccountName = StoreOrderLine.Item("EdiVendorAccountName").ToString
            End If
            ' endDate keeps only the calendar day of DueDate. It is printed below with
            ' ToShortDateString, which follows the current culture.
            endDate = Date.Parse(StoreOrderLine.Item("DueDate")).Date
            ' The output starts with two line breaks and then a header table holding the vendor
            ' account name and number. The fixed shipper name and address follow.
            strHTML = strHTML & "<br><br>"
            strHTML = strHTML & "<table style='width:100%;left:30px;' border='0' cellspacing='0'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:500px,font-weight:bold;text-align:center;font-size:16px'></td>"
            strHTML = strHTML & "<td colspan='2' style='width:300px,font-weight:bold;text-align:center;font-size:12px'><u><b>" & HtmlText(VendorAccountName) & "</b></u></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:500px,font-weight:bold;text-align:center;font-size:16px'></td>"
            strHTML = strHTML & "<td colspan='2' style='width:300px,font-weight:bold;text-align:center;font-size:12px'><u><b>" & HtmlText(VendorAccountNumber) & "</b></u></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            ' The shipper name and street are literal text. Only the vendor fields above come from
            ' the order.
            strHTML = strHTML & "<td style='width:500px,font-weight:bold;text-align:center;font-size:16px'><b>EXAMPLE BLOOM TRADING</b></td>"
            strHTML = strHTML & "<td></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:500px;text-align:center'><b>100 Example Street, Springfield, ST 00000</b></td>"
            strHTML = strHTML & "<td></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table><br/>"
            ' Outer two-column table that puts the Sold To and Ship To boxes side by side.
            strHTML = strHTML & "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
            strHTML = strHTML & "<tr>"
            ' The Sold To block is fixed text. Its only variable part is the vendor account number
            ' on the PO BOX line.
            strHTML = strHTML & "<td><b>Sold To:</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>Sample Retail Company</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>200 Sample Ave</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>PO BOX 00000 - Vendor# " & HtmlText(VendorAccountNumber) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>Anytown, ST 00000 </td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td><b>Ship To:</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            ' Name, street and city/state/zip come from the store's shipping address. Each part is
            ' encoded on its own, so the literal ", " and " " separators stay unescaped.
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.Name) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.Street) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.City) & ", " & HtmlText(StoreShippingAddress.StateCode) & " " & HtmlText(StoreShippingAddress.ZipCode) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table><br>"
            ' The reference block pairs PO Number with Ship Date on the left and Invoice Number
            ' with Arrival Date on the right.
            strHTML = strHTML & "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table style='width:240;background-color:gray;left:10px;' cellspacing='1' cellpadding='0' align='center'>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>PO Number:</b></i></td>"
            strHTML = strHTML & "<td style='width:120px'><i><b>" & HtmlText(purchaseOrderNumber) & "</b></i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>Ship Date:</b></i></td>"
            ' The date is formatted by the runtime, not taken from the database as text, so it is
            ' not passed through HtmlText.
            strHTML = strHTML & "<td style='width:120px'><i><b>" & endDate.ToShortDateString & "</b></i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table style='width:240;background-color:gray;left:10px;' cellspacing='1' cellpadding='0' align='center'>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>Invoice Number:</b></i></td>"
            ' In this layout the Invoice Number and Arrival Date cells are always left empty.
            strHTML = strHTML & "<td style='width:120px'><b></b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>Arrival Date:</b></i></td>"
            strHTML = strHTML & "<td style='width:120px'><i><b></b></i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "</table><br>"
            ' The item table has seven columns. The totals row below relies on that count for its
            ' colspan.
            strHTML = strHTML & "<table cellspacing='1' style='width:100%;left:10px;background-color:gray'>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:center;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:060px'><b>Box<br>Qty</b></td>"
            strHTML = strHTML & "<td style='width:060px'><b>Item #</b></td>"
            strHTML = strHTML & "<td><b>Description</b></td>"
            strHTML = strHTML & "<td style='width:100px'><b>UPC</b></td>"
            strHTML = strHTML & "<td style='width:060px'><b>Units</b></td>"
            strHTML = strHTML & "<td style='width:080px'><b>Unit Price</b></td>"
            strHTML = strHTML & "<td style='width:080px'><b>Total Price</b></td>"
            strHTML = strHTML & "</tr>"
            Dim strUPC As String
            Dim strCartonsCount As String
            Dim dblCartonTotal As Double
            Dim UnitsShipped As Decimal = 0
            ' Iterates over every row again, including the first one that supplied the header
            ' fields.
            For Each StoreOrderLine In StoreOrderLinesSelected.Rows
                strUPC = DataManagerSalesObj.GetUPCFromOrderLine(StoreOrderLine.Item("LineId"), True)
                ' Integer.Parse receives the Boxes value as text through implicit conversion, so a
                ' non-integer value throws here. The parsed number is kept in a String variable
                ' and converted back to a number when it is added and compared below.
                strCartonsCount = Integer.Parse(StoreOrderLine.Item("Boxes"))
                ' The line total is stored quantity times unit price. For example, 120 units at
                ' 0.455 gives 54.6, which is printed as "$54.600".
                dblCartonTotal = StoreOrderLine.Item("CustomerStoreQuantity") * StoreOrderLine.Item("CustomerUnitPrice")
                ' The totals are updated before the zero-box test. A line with 0 boxes, quantity
                ' 12 and price 2 still adds 24 to the invoice total and 12 to units shipped, but
                ' it prints no row.
                DeliveredCartonsTotal = DeliveredCartonsTotal + dblCartonTotal
                DeliveredCartonsCount = DeliveredCartonsCount + strCartonsCount
                UnitsShipped = UnitsShipped + CDec(StoreOrderLine.Item("CustomerStoreQuantity"))
                ' Only lines with at least one box, positive or negative, get a visible row.
                If Integer.Parse(strCartonsCount) <> 0 Then
                    strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
                    strHTML = strHTML & "<td style='text-align:center;width:060px'><b>" & HtmlText(StoreOrderLine.Item("Boxes").ToString) & "</b></td>"
                    strHTML = strHTML & "<td style='text-align:center;width:060px'><b>" & HtmlText(StoreOrderLine.Item("Slot").ToString) & "</b></td>"
                    strHTML = strHTML & "<td><b><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;text-align:left;'>" & HtmlText(StoreOrderLine.Item("Name").ToString.Trim) & "</label></td>"
                    ' The box-level UPC is preferred. The item UPC is used only when UPCBox is
                    ' null.
                    If Not StoreOrderLine.Item("UPCBox") Is DBNull.Value Then
                        strHTML = strHTML & "<td style='text-align:center;width:100px'>" & HtmlText(StoreOrderLine.Item("UPCBox").ToString.Trim) & "</td>"
                    ElseIf Not StoreOrderLine.Item("UPC") Is DBNull.Value Then
                        ' Only the first 11 characters of the item UPC are shown, trimmed.
                        ' Substring needs the stored text to be at least 11 characters long.
                        strHTML = strHTML & "<td style='text-align:center;width:100px'>" & HtmlText(StoreOrderLine.Item("UPC").ToString.Substring(0, 11).Trim) & "</td>"
                    End If
                    ' The Units cell shows the quantity converted to Integer, while the
                    ' UnitsShipped total above keeps it as Decimal.
                    Dim dblCustomerStoreQuantity As Integer = StoreOrderLine.Item("CustomerStoreQuantity")
                    Dim decUnitPrice As Decimal = StoreOrderLine.Item("CustomerUnitPrice")
                    ' The custom format groups thousands and always keeps at least one digit, so
                    ' 1234 prints as "1,234" and 0 prints as "0". The separators follow the
                    ' current culture.
                    strHTML = strHTML & "<td style='text-align:center;width:060px'>" & dblCustomerStoreQuantity.ToString("#,###,###,###0") & "</td>"
                    ' Prices show three decimals after a literal dollar sign. For example, 1.5
                    ' prints as "$1.500".
                    strHTML = strHTML & "<td style='text-align:center;width:080px'>" & decUnitPrice.ToString("$#,###,###,###0.000") & "</td>"
                    strHTML = strHTML & "<td style='text-align:right;width:080px'><b>" & dblCartonTotal.ToString("$#,###,###,###0.000") & "</b></td>"
                    strHTML = strHTML & "</tr>"
                End If
            Next
            ' The totals row puts the box count under Box Qty and the money total under Total
            ' Price. The colspan of 5 covers the five columns in between, which matches the
            ' seven-column header.
            strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:060px;text-align:center;'><b>" & DeliveredCartonsCount.ToString("#,###,###,###0") & "</b></td>"
            strHTML = strHTML & "<td colspan='5'></td>"
            strHTML = strHTML & "<td style='width:080px;text-align:right;'><b>" & DeliveredCartonsTotal.ToString("$#,###,###,###0.000") & "</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table><br>"
            ' A right-aligned summary box repeats the grand total and adds the unit count.
            strHTML = strHTML & "<table style='width:25%;left:400px;background-color:gray' border='0' cellspacing='1' cellpadding='0' align='right' >"
            strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:100px;text-align:left'>Units Shipped:</td>"
            ' The Decimal unit total is printed with no decimal places, so a fractional sum is
            ' rounded for display.
            strHTML = strHTML & "<td style='width:080px;text-align:right'><b>" & UnitsShipped.ToString("#,###,###,###0") & "</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:100px;text-align:left;'>Total Invoice:</td>"
            strHTML = strHTML & "<td style='width:080px;text-align:right;'><b>" & DeliveredCartonsTotal.ToString("$#,###,###,###0.000") & "</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
        End If
        ' Returns the assembled markup, or Nothing when the order had no lines.
        Return strHTML
    End Function

    ''' <summary>
    ''' Returns the HTML for one store order in the layout that adds the invoice number and computes
    ''' units as boxes times bunches. An order with no lines yields Nothing. CompanyId is not read
    ''' in this body.
    ''' </summary>
    Public Function GetMultiBillOfLadingQFCHTMLString(StoreOrderId As Integer, CompanyId As Integer) As String
        Dim DataManagerCompaniesObj As New DataManagerCompanies(Me.Parameters)
        Dim DataManagerSalesObj As New DataManagerSales(Me.Parameters)
        Dim DataManagerCustomersObj As New DataManagerCustomers(Me.Parameters)
        ' The empty table created here is replaced by the result of GetStoreOrderLines below.
        Dim StoreOrderLinesSelected As New DataTable
        Dim StoreOrderLine As DataRow
        Dim InvoiceDetailDT As New DataTable
        Dim InvoiceDetailDataRow As DataRow
        Dim strCurrentDate As String = ""
        Dim purchaseOrderNumber As String = ""
        Dim strInvoiceNumber As String = ""
        ' Starts as Nothing. Concatenation with & treats it as empty, as in the other layout.
        Dim strHTML As String
        Dim endDate As Date
        Dim DeliveredCartonsTotal As Double = 0
        Dim DeliveredCartonsCount As Integer = 0
        Dim CustomerBillingAddress As DataManagerCompanies.Address, StoreShippingAddress As DataManagerCompanies.Address
        Dim VendorAccountNumber As String = ""
        Dim VendorAccountName As String = ""

        ' Loads the lines. Header fields come from the first row, and every row becomes part of
        ' the totals.
        StoreOrderLinesSelected = DataManagerSalesObj.GetStoreOrderLines(StoreOrderId)
        If StoreOrderLinesSelected.Rows.Count > 0 Then
            StoreOrderLine = StoreOrderLinesSelected.Rows(0)
            ' This layout reads the PO from the PONumber column, and a null value leaves it empty.
            If Not StoreOrderLine.Item("PONumber") Is DBNull.Value Then
                purchaseOrderNumber = StoreOrderLine.Item("PONumber").ToString()
            End If
            StoreShippingAddress = DataManagerCustomersObj.GetShippingAddress(StoreOrderLine.Item("StoreId"))
            CustomerBillingAddress = DataManagerCustomersObj.GetBillingAddress(StoreOrderLine.Item("CustomerId"))
            If Not StoreOrderLine.Item("IntegrationOrderNumber") Is DBNull.Value Then
                strCurrentDate = StoreOrderLine.Item("IntegrationOrderNumber").ToString
            Else
                strCurrentDate = StoreOrderId.ToString("#000000")
            End If
            ' Null vendor account fields stay empty strings and print as blank cells.
            If Not StoreOrderLine.Item("EdiVendorAccountNumber") Is DBNull.Value Then
                VendorAccountNumber = StoreOrderLine.Item("EdiVendorAccountNumber").ToString
            End If
            If Not StoreOrderLine.Item("EdiVendorAccountName") Is DBNull.Value Then
                VendorAccountName = StoreOrderLine.Item("EdiVendorAccountName").ToString
            End If
            ' The invoice number is looked up only when the order line carries an Invoice value.
            ' Otherwise the Invoice Number cell stays blank.
            If Not StoreOrderLine.Item("Invoice") Is DBNull.Value Then
                InvoiceDetailDT = DataManagerSalesObj.GetInvoice(0, StoreOrderLine.Item("Invoice"))
                ' Only the first returned row is read. An empty result table would throw here.
                InvoiceDetailDataRow = InvoiceDetailDT.Rows(0)
                ' A null integration number leaves strInvoiceNumber empty.
                If Not InvoiceDetailDataRow.Item("InvoiceIntegrationNumber") Is DBNull.Value Then
                    strInvoiceNumber = InvoiceDetailDataRow.Item("InvoiceIntegrationNumber").ToString
                End If

            End If

            ' The time part of DueDate is dropped. The printed form comes from
            ' ToShortDateString in the current culture.
            endDate = Date.Parse(StoreOrderLine.Item("DueDate")).Date

            ' This header carries only the vendor account name above the fixed shipper lines.
            ' Unlike the other layout, it has no vendor account number row.
            strHTML = strHTML & "<br><br>"
            strHTML = strHTML & "<table style='width:100%;left:30px;' border='0' cellspacing='0'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:500px,font-weight:bold;text-align:center;font-size:16px'></td>"
            strHTML = strHTML & "<td colspan='2' style='width:300px,font-weight:bold;text-align:center;font-size:12px'><u><b>" & HtmlText(VendorAccountName) & "</b></u></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:500px,font-weight:bold;text-align:center;font-size:16px'><b>EXAMPLE BLOOM TRADING</b></td>"
            strHTML = strHTML & "<td></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:500px;text-align:center'><b>100 Example Street, Springfield, ST 00000</b></td>"
            strHTML = strHTML & "<td></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table><br/>"
            strHTML = strHTML & "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
            strHTML = strHTML & "<tr>"
            ' Two bordered address boxes are placed side by side. Both are filled from the store's
            ' shipping address fields, each one HTML-encoded.
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td><b>Bill To:</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.Name) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.Street) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.City) & ", " & HtmlText(StoreShippingAddress.StateCode) & " " & HtmlText(StoreShippingAddress.ZipCode) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td><b>Ship To:</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.Name) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.Street) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td>" & HtmlText(StoreShippingAddress.City) & ", " & HtmlText(StoreShippingAddress.StateCode) & " " & HtmlText(StoreShippingAddress.ZipCode) & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table><br>"
            strHTML = strHTML & "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table style='width:240;background-color:gray;left:10px;' cellspacing='1' cellpadding='0' align='center'>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>PO Number:</b></i></td>"
            strHTML = strHTML & "<td style='width:120px'><i><b>" & HtmlText(purchaseOrderNumber) & "</b></i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>Ship Date:</b></i></td>"
            ' The due date, already cut to its calendar day, is printed in the current culture's
            ' short date form.
            strHTML = strHTML & "<td style='width:120px'><i><b>" & endDate.ToShortDateString & "</b></i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "<td style='width:50%;text-align:center'>"
            strHTML = strHTML & "<table style='width:240;background-color:gray;left:10px;' cellspacing='1' cellpadding='0' align='center'>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>Invoice Number:</b></i></td>"
            ' The invoice integration number found above is printed here, or an empty cell when
            ' none was found.
            strHTML = strHTML & "<td style='width:120px'><i><b>" & HtmlText(strInvoiceNumber) & "</b><i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:left;background-color:white;height:20px'>"
            strHTML = strHTML & "<td style='width:120px'><i><b>Arrival Date:</b></i></td>"
            strHTML = strHTML & "<td style='width:120px'><i><b></b></i></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
            strHTML = strHTML & "</td>"
            strHTML = strHTML & "</table><br>"
            ' The item table uses the same seven columns as the other layout, so the totals row
            ' colspan stays at 5.
            strHTML = strHTML & "<table cellspacing='1' style='width:100%;left:10px;background-color:gray'>"
            strHTML = strHTML & "<tr style='font-size:8pt;text-align:center;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:060px'><b>Box<br>Qty</b></td>"
            strHTML = strHTML & "<td style='width:060px'><b>Item #</b></td>"
            strHTML = strHTML & "<td><b>Description</b></td>"
            strHTML = strHTML & "<td style='width:100px'><b>UPC</b></td>"
            strHTML = strHTML & "<td style='width:060px'><b>Units</b></td>"
            strHTML = strHTML & "<td style='width:080px'><b>Unit Price</b></td>"
            strHTML = strHTML & "<td style='width:080px'><b>Total Price</b></td>"
            strHTML = strHTML & "</tr>"
            Dim strUPC As String
            Dim strCartonsCount As String
            Dim dblCartonTotal As Double
            ' intUnits holds the computed units for one line, and UnitsTotal sums them over all
            ' lines.
            Dim intUnits As Integer
            Dim UnitsTotal As Integer = 0
            For Each StoreOrderLine In StoreOrderLinesSelected.Rows
                strUPC = DataManagerSalesObj.GetUPCFromOrderLine(StoreOrderLine.Item("LineId"), True)
                ' A Boxes value that is not an integer makes Integer.Parse throw. The number is
                ' kept as text and converted implicitly in the arithmetic that follows.
                strCartonsCount = Integer.Parse(StoreOrderLine.Item("Boxes"))
                ' Units are derived rather than read from the database. For example, 3 boxes times
                ' 10 bunches gives 30 units.
                intUnits = (strCartonsCount * StoreOrderLine.Item("Bunches"))
                DeliveredCartonsCount = DeliveredCartonsCount + strCartonsCount
                UnitsTotal = UnitsTotal + intUnits
                ' The line total is derived units times unit price. With 30 units at 1.25, the
                ' line total is 37.5, printed as "$37.500".
                dblCartonTotal = (intUnits * StoreOrderLine.Item("CustomerUnitPrice"))
                DeliveredCartonsTotal = DeliveredCartonsTotal + dblCartonTotal
                ' Zero-box lines print no row. Because their units are 0, they also add nothing to
                ' the totals.
                If Integer.Parse(strCartonsCount) <> 0 Then
                    strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
                    strHTML = strHTML & "<td style='text-align:center;width:060px'><b>" & HtmlText(StoreOrderLine.Item("Boxes").ToString) & "</b></td>"
                    strHTML = strHTML & "<td style='text-align:center;width:060px'><b>" & HtmlText(StoreOrderLine.Item("Slot").ToString) & "</b></td>"
                    strHTML = strHTML & "<td><b><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;text-align:left;'>" & HtmlText(StoreOrderLine.Item("Name").ToString.Trim) & "</label></td>"
                    If Not StoreOrderLine.Item("UPCBox") Is DBNull.Value Then
                        strHTML = strHTML & "<td style='text-align:center;width:100px'>" & HtmlText(StoreOrderLine.Item("UPCBox").ToString.Trim) & "</td>"
                    ElseIf Not StoreOrderLine.Item("UPC") Is DBNull.Value Then
                        strHTML = strHTML & "<td style='text-align:center;width:100px'>" & HtmlText(StoreOrderLine.Item("UPC").ToString.Substring(0, 11).Trim) & "</td>"
                    End If
                    Dim decUnitPrice As Decimal = StoreOrderLine.Item("CustomerUnitPrice")
                    ' The Units cell shows the computed boxes times bunches, not a stored quantity
                    ' column.
                    strHTML = strHTML & "<td style='text-align:center;width:060px'>" & intUnits.ToString("#,###,###,###0") & "</td>"
                    strHTML = strHTML & "<td style='text-align:center;width:080px'>" & decUnitPrice.ToString("$#,###,###,###0.000") & "</td>"
                    strHTML = strHTML & "<td style='text-align:right;width:080px'><b>" & dblCartonTotal.ToString("$#,###,###,###0.000") & "</b></td>"
                    strHTML = strHTML & "</tr>"
                End If
            Next
            strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
            ' The footer shows the summed box count and the summed line totals, aligned under
            ' their columns.
            strHTML = strHTML & "<td style='width:060px;text-align:center;'><b>" & DeliveredCartonsCount.ToString("#,###,###,###0") & "</b></td>"
            strHTML = strHTML & "<td colspan='5'></td>"
            strHTML = strHTML & "<td style='width:080px;text-align:right;'><b>" & DeliveredCartonsTotal.ToString("$#,###,###,###0.000") & "</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table><br>"
            strHTML = strHTML & "<table style='width:25%;left:400px;background-color:gray' border='0' cellspacing='1' cellpadding='0' align='right' >"
            strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:100px;text-align:left'>Units Shipped:</td>"
            ' The unit total here is an Integer sum of the per-line box times bunches products.
            strHTML = strHTML & "<td style='width:080px;text-align:right'><b>" & UnitsTotal.ToString("#,###,###,###0") & "</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "<tr style='font-size:8pt;background-color:white;height:20px;'>"
            strHTML = strHTML & "<td style='width:100px;text-align:left;'>Total Invoice:</td>"
            strHTML = strHTML & "<td style='width:080px;text-align:right;'><b>" & DeliveredCartonsTotal.ToString("$#,###,###,###0.000") & "</b></td>"
            strHTML = strHTML & "</tr>"
            strHTML = strHTML & "</table>"
        End If
        ' Returns the assembled markup, or Nothing when the order had no lines.
        Return strHTML
    End Function

End Class
