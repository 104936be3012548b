' Builds printable HTML documents for one sales order and returns them as strings: an invoice
' layout and an order-acknowledgment layout that adds the order's comments. Each method reads the
' order lines once, takes the header fields (PO number, invoice number, due date, customer
' addresses) from the first line, then loads the company's address and logo. It concatenates the
' header and address tables, then one row per order line while it keeps box, quantity and amount
' totals, then a totals row. The logo tag is written with a `<src>` placeholder that is swapped
' for the output of LoadImageLogo as the last step, so that swap must stay after all HTML is
' built.
Imports JalriNo.BusinessEntities
Imports JalriNo.BusinessEntities.ShippingBE
Imports GenCode128
Imports System.Drawing
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums.Enums
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Tools.Conversion
Imports GalviNor.Core.Utils
Imports JalriNo.Common.Tools
Imports GalviNor.Core.Services
Imports GalviNor.Core.Services.Entities
Imports System.Linq
Imports GalviNor.Core.Text
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.DataAccess
Imports JalriNo.Integration.Core

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon


#Region "Bill Of Lading 21 Scan Sample (ZENNOTOR KDN - MADERA)"
    ''' <summary>
    ''' Returns an HTML invoice for OrderId, with CompanyId's name, address, phone and logo.
    ''' ImageIndex is appended to the logo's id (`imgLogo0`, `imgLogo1`, ...), so several documents
    ''' built with different indexes can sit on one page without id clashes. If the order has no
    ''' lines, the header falls back to the defaults declared below: an unset PO and invoice number,
    ''' the default Date, and new empty Address objects. The line table is then empty and every
    ''' total is zero.
    ''' </summary>
    Public Function GetSingleBillOfLadingZennotorKDNHTMLString(ByVal OrderId As Integer, ByVal CompanyId As Integer, ByVal ImageIndex As Integer) As String
        ' Helper data managers are created for each call, all with this instance's AppUserB2B.
        Dim dataManagerSales As New DataManagerSales(Me.AppUserB2B)
        Dim dataManagerCustomers As New DataManagerCustomers(Me.AppUserB2B)
        Dim dataManagerCompanies As New DataManagerCompanies(Me.AppUserB2B)

        Dim htmlTable As String = ""
        ' Every header field and every line row comes from this one query, so the header relies on
        ' order-level columns (PONumber, CustomerId, IntegrationOrderNumber, DueDate) being
        ' repeated on each line row.
        Dim gridOrders As DataTable = dataManagerSales.GetOrderLines(OrderId)
        Dim orderRow As DataRow
        Dim customerPONumber As String
        Dim shippingAddress As New DataManagerCompanies.Address
        Dim billingAddress As New DataManagerCompanies.Address
        Dim orderDate As Date
        Dim invoiceNumber As String

        ' Only the first line row feeds the header. The customer's shipping and billing addresses
        ' are looked up by that row's CustomerId.
        If gridOrders.Rows.Count > 0 Then
            orderRow = gridOrders.Rows(0)
            customerPONumber = orderRow.Item("PONumber").ToString
            shippingAddress = dataManagerCustomers.GetShippingAddress(orderRow.Item("CustomerId"))
            billingAddress = dataManagerCustomers.GetBillingAddress(orderRow.Item("CustomerId"))
            ' An integration order number is shown when one exists. Otherwise the internal id is
            ' zero-padded to six digits: 42 gives "000042", and 1234567 keeps all seven digits
            ' because "#" adds no limit.
            If orderRow.Item("IntegrationOrderNumber") IsNot DBNull.Value Then
                invoiceNumber = orderRow.Item("IntegrationOrderNumber").ToString
            Else
                invoiceNumber = OrderId.ToString("#000000")
            End If

            ' DueDate is parsed and formatted as month/day/year before it is stored in a Date
            ' variable. That variable is concatenated straight into the ORDER DATE cell.
            orderDate = Date.Parse(orderRow.Item("DueDate")).ToString("MM/dd/yyyy")

        End If
        ' The logo value is only read here. It is turned into the img tag's source text by
        ' LoadImageLogo at the end.
        Dim imageLogo As String = dataManagerCompanies.GetCompanyLogo(CompanyId)

        Dim invoiceAddress As DataManagerCompanies.Address
        ' The company's own address fills the centred header block (name, street/city/state/zip,
        ' phone).
        invoiceAddress = dataManagerCompanies.GetCompanyAddress(CompanyId)

        Dim upc As String
        Dim GrandTotal As Double
        Dim GrandTotalContainer, lineboxes, GrandTotalQuantity As Integer
        Dim totalAmount As Double
        Dim lineQuantity As Integer

        htmlTable &= "<br><br>"
        htmlTable &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' `<src>` is a literal placeholder inside the img tag. It is replaced after the whole
        ' string is built, so the tag stays unusable until that replacement runs.
        htmlTable &= "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"
        htmlTable &= "</td>"
        htmlTable &= "<td style='font-weight:bold;text-align:center'>INVOICE</td>"
        htmlTable &= "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        htmlTable &= "<td style='width:100px;'>" & orderDate & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:bottom'>" & EncodeHtmlText(invoiceAddress.Name) & "</td>"
        htmlTable &= "<td><b>P.O#:</b></td>"
        htmlTable &= "<td>" & EncodeHtmlText(customerPONumber) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:middle'>" & EncodeHtmlText(invoiceAddress.Street) & ", " & EncodeHtmlText(invoiceAddress.City) & " " & EncodeHtmlText(invoiceAddress.State) & " " & EncodeHtmlText(invoiceAddress.ZipCode) & "</td>"
        htmlTable &= "<td><b>INVOICE/ORDER #:</b></td>"
        htmlTable &= "<td>" & EncodeHtmlText(invoiceNumber) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(invoiceAddress.Phone) & "</td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:right;vertical-align:top;;font-size:8pt'>Account #008781  -  BDR #701</td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table><br />"

        ' Two fixed-width, bordered boxes side by side: "Bill To" on the left and "Ship To" on the
        ' right. Each is filled from the customer address fields and HTML-encoded.
        htmlTable &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='width:50%;text-align:center'>"
        htmlTable &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td><b>Bill To:</b></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.Name) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.Street) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.City) & ", " & EncodeHtmlText(shippingAddress.StateCode) & " " & EncodeHtmlText(shippingAddress.ZipCode) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(invoiceAddress.State) & "</td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        htmlTable &= "</td>"
        htmlTable &= "<td style='width:50%;text-align:center'>"
        htmlTable &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td><b>Ship To:</b></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.Name) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.Street) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.City) & ", " & EncodeHtmlText(shippingAddress.StateCode) & " " & EncodeHtmlText(shippingAddress.ZipCode) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        htmlTable &= "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table><br>"

        htmlTable &= "<table>"
        htmlTable &= "<tr style='text-align:left;font-size:8pt;'>"
        htmlTable &= "<td style='width:100%'>FRESH CUT FLOWERS - FLORAL/85 - 22</td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table><br>"

        ' The customer number, terms and carrier are fixed text in every document. Only the
        ' "Deliver to" name changes, and it comes from the shipping address.
        htmlTable &= "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        htmlTable &= "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        htmlTable &= "<td style='width:15%'>CUSTOMER No.</td>"
        htmlTable &= "<td style='width:40%'>TERMS/SHIP VIA</td>"
        htmlTable &= "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr style='text-align:center;font-size:8pt;height:30px'>"
        htmlTable &= "<td style='text-align:left;background:white;'>000000038501</td>"
        htmlTable &= "<td style='text-align:left;background:white;'>Net 30<br />Kendal Truck </td>"
        htmlTable &= "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & EncodeHtmlText(shippingAddress.Name) & "</label></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        ' Column header row for the line table. Each line row below must emit cells in this same
        ' order: slot/description, UPC, boxes, quantity, UM, unit price, discount, extended price.
        htmlTable &= "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        htmlTable &= "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        htmlTable &= "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        htmlTable &= "<td>UPC</td>"
        htmlTable &= "<td style='width:040px'>BOXES</td>"
        htmlTable &= "<td style='width:110px'>QUANTITY</td>"
        htmlTable &= "<td style='width:020px'>UM</td>"
        htmlTable &= "<td style='width:040px'>UNIT<br>PRICE</td>"
        htmlTable &= "<td style='width:020px'>DIS </td>"
        htmlTable &= "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        htmlTable &= "</tr>"
        ' One pass over the order lines both builds the rows and adds up the totals shown in the
        ' footer table.
        For Each lineRow As DataRow In gridOrders.Rows
            ' The UPC is fetched separately for each line, one call per row, through the sales
            ' data manager.
            upc = dataManagerSales.GetUPCFromOrderLine(lineRow.Item("LineId"), True)
            ' Boxes, Price and Pack are parsed from the row values as text. A value that does not
            ' parse as a number throws and stops the whole document. Pack must be a whole number,
            ' because the quantity line parses it as Integer.
            lineboxes = Integer.Parse(lineRow.Item("Boxes"))
            ' Extended amount = boxes × unit price × pack. For example, 3 boxes at 0.25 with pack
            ' 12 give 3 × 0.25 × 12 = 9, shown as $9.000.
            totalAmount = Double.Parse(lineRow.Item("Boxes")) * Double.Parse(lineRow.Item("Price")) * Double.Parse(lineRow.Item("Pack"))
            ' The quantity is in single units (boxes × pack). With 3 boxes and pack 12 it is 36,
            ' shown as 36.00.
            lineQuantity = Integer.Parse(lineRow.Item("Boxes")) * Integer.Parse(lineRow.Item("Pack"))
            ' Totals are added before the zero-box check. A zero-box line still adds nothing,
            ' because boxes is a factor in both the amount and the quantity, so the footer matches
            ' the printed rows.
            GrandTotal += totalAmount
            GrandTotalQuantity += lineQuantity
            GrandTotalContainer += lineboxes
            ' Lines with zero boxes are left out of the table entirely.
            If Integer.Parse(lineboxes) = 0 Then
                Continue For
            End If
            htmlTable &= "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
            ' The slot is printed above the product name only when the column is not DBNull.
            ' Otherwise a line break keeps the name on the second line, so every row has the same
            ' height.
            If lineRow.Item("Slot") IsNot DBNull.Value Then
                htmlTable &= "<td>" & EncodeHtmlText(lineRow.Item("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(lineRow.Item("Name").ToString) & "</label></td>"
            Else
                htmlTable &= "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(lineRow.Item("Name").ToString) & "</label></td>"
            End If
            ' The unit price is converted to Decimal only for display. The totals above use Double
            ' arithmetic on the same column.
            Dim price As Decimal = lineRow.Item("Price")
            htmlTable &= "<td>" & EncodeHtmlText(upc) & "</td>"
            ' Box counts get thousands separators and no decimals: 1234 gives "1,234", and 0 still
            ' prints "0" because of the final 0 in the pattern.
            htmlTable &= "<td><label style='width:040px; text-align:right;'>" & lineboxes.ToString("#,###,###,###0") & "</label><br></td>"
            ' The quantity cell also shows the raw Pack value on a second line, so the reader can
            ' check boxes × pack.
            htmlTable &= "<td><label style='width:110px; text-align:right;'>" & lineQuantity.ToString("#,###,###,###0.00") & "</label><br><label style='width:100%;text-align:left'>Pack " & EncodeHtmlText(lineRow.Item("Pack").ToString) & "</label></td>"
            htmlTable &= "<td style='text-align:left;'>EA</td>"
            ' Prices and amounts use three decimals with a dollar sign: 0.25 gives "$0.250". The
            ' discount column next to it is always the fixed text 0.
            htmlTable &= "<td style='text-align:right;width:040px'>" & price.ToString("$#,###,###,###0.000") & "</td>"
            htmlTable &= "<td style='text-align:right;'>0</td>"
            htmlTable &= "<td style='text-align:right;width:100px'>" & totalAmount.ToString("$#,###,###,###0.000") & "</td>"
            htmlTable &= "</tr>"
        Next
        htmlTable &= "</table>"
        ' Footer row. Its cell widths roughly line up the box, quantity and amount totals under
        ' their columns in the line table.
        htmlTable &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        htmlTable &= "<tr style='font-size:8pt;'>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        htmlTable &= "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & GrandTotalContainer.ToString("#,###,###,###0") & "</b></td>"
        htmlTable &= "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & GrandTotalQuantity.ToString("#,###,###,###0.00") & "</b></td>"
        htmlTable &= "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        htmlTable &= "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & GrandTotal.ToString("$#,###,###,###0.000") & "</b></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"

        ' The logo is resolved only after all other HTML is built. Its result goes into the
        ' placeholder left in the img tag.
        Dim str As String = LoadImageLogo(imageLogo)

        ' Replace substitutes every `<src>` in the string, so that text must appear only in the
        ' logo tag.
        htmlTable = htmlTable.Replace("<src>", str)

        Return htmlTable
    End Function

#End Region

#Region "Bill Of Lading 21 Scan Sample (ZENNOTOR FTD - MADERA)"
    ''' <summary>
    ''' Returns an HTML order acknowledgment for OrderId, using the same line, total and logo logic
    ''' as the invoice. This layout differs in four ways: it uses a different title, it fills "Bill
    ''' To" from the customer's billing address, it adds " Wet" after the pack, and it adds the
    ''' order comments at the bottom. ImageIndex again makes the logo's id unique per document.
    ''' </summary>
    Public Function GetSingleBillOfLadingZennotorFTDHTMLString(ByVal OrderId As Integer, ByVal CompanyId As Integer, ByVal ImageIndex As Integer) As String
        Dim dataManagerSales As New DataManagerSales(Me.AppUserB2B)
        Dim dataManagerCustomers As New DataManagerCustomers(Me.AppUserB2B)
        Dim dataManagerCompanies As New DataManagerCompanies(Me.AppUserB2B)

        Dim htmlTable As String
        Dim gridOrders As New DataTable
        Dim gridOrderComment As New DataTable
        Dim orderRow As DataRow
        Dim customerPONumber As String
        Dim shippingAddress As New DataManagerCompanies.Address
        Dim billingAddress As New DataManagerCompanies.Address
        Dim orderDate As Date
        Dim invoiceNumber As String = ""
        Dim orderComments As String

        ' Order lines supply the header and the rows. A separate order query supplies only the
        ' Comments column.
        gridOrders = dataManagerSales.GetOrderLines(OrderId)
        gridOrderComment = dataManagerSales.GetOrder(OrderId)

        ' The order query must return at least one row: Rows(0) on an empty result throws before
        ' any HTML is built. When Comments is DBNull, orderComments is left unassigned.
        If gridOrderComment.Rows(0).Item("Comments") IsNot DBNull.Value Then
            orderComments = gridOrderComment.Rows(0).Item("Comments")
        End If

        ' As in the invoice, only the first order line feeds the PO number, the customer
        ' addresses, the invoice number and the date. With no lines, the invoice number stays ""
        ' from its declaration.
        If gridOrders.Rows.Count > 0 Then
            orderRow = gridOrders.Rows(0)
            customerPONumber = orderRow.Item("PONumber").ToString
            shippingAddress = dataManagerCustomers.GetShippingAddress(orderRow.Item("CustomerId"))
            billingAddress = dataManagerCustomers.GetBillingAddress(orderRow.Item("CustomerId"))
            ' IntegrationOrderNumber wins when present. Otherwise the id is padded to six digits,
            ' so 42 gives "000042".
            If orderRow.Item("IntegrationOrderNumber") IsNot DBNull.Value Then
                invoiceNumber = orderRow.Item("IntegrationOrderNumber").ToString
            Else
                invoiceNumber = OrderId.ToString("#000000")
            End If

            orderDate = Date.Parse(orderRow.Item("DueDate")).ToString("MM/dd/yyyy")

        End If
        Dim imageLogo As String = dataManagerCompanies.GetCompanyLogo(CompanyId)

        Dim invoiceAddress As DataManagerCompanies.Address
        invoiceAddress = dataManagerCompanies.GetCompanyAddress(CompanyId)

        Dim upc As String
        Dim GrandTotal As Double
        Dim GrandTotalContainer, lineboxes, GrandTotalQuantity As Integer
        Dim totalAmount As Double
        Dim lineQuantity As Integer

        ' The string starts here with a plain assignment, so htmlTable needs no initial value in
        ' its declaration.
        htmlTable = "<br><br>"
        htmlTable &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        htmlTable &= "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"
        htmlTable &= "</td>"
        ' The header matches the invoice except for the title text and the missing account line
        ' under the address block.
        htmlTable &= "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        htmlTable &= "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        htmlTable &= "<td style='width:100px;'>" & orderDate & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:bottom'>" & EncodeHtmlText(invoiceAddress.Name) & "</td>"
        htmlTable &= "<td><b>P.O#:</b></td>"
        htmlTable &= "<td>" & EncodeHtmlText(customerPONumber) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:middle'>" & EncodeHtmlText(invoiceAddress.Street) & ", " & EncodeHtmlText(invoiceAddress.City) & " " & EncodeHtmlText(invoiceAddress.State) & " " & EncodeHtmlText(invoiceAddress.ZipCode) & "</td>"
        htmlTable &= "<td><b>INVOICE/ORDER #:</b></td>"
        htmlTable &= "<td>" & EncodeHtmlText(invoiceNumber) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(invoiceAddress.Phone) & "</td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table><br />"

        htmlTable &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='width:50%;text-align:center'>"
        htmlTable &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td><b>Bill To:</b></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        ' Unlike the Ship To box, this box reads the customer's billing address, so the two boxes
        ' differ when the customer has separate addresses.
        htmlTable &= "<td>" & EncodeHtmlText(billingAddress.Name) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(billingAddress.Street) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(billingAddress.City) & ", " & EncodeHtmlText(billingAddress.StateCode) & " " & EncodeHtmlText(billingAddress.ZipCode) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(invoiceAddress.Phone) & "</td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        htmlTable &= "</td>"
        htmlTable &= "<td style='width:50%;text-align:center'>"
        htmlTable &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        htmlTable &= "<tr>"
        htmlTable &= "<td><b>Ship To:</b></td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.Name) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.Street) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr>"
        htmlTable &= "<td>" & EncodeHtmlText(shippingAddress.City) & ", " & EncodeHtmlText(shippingAddress.StateCode) & " " & EncodeHtmlText(shippingAddress.ZipCode) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        htmlTable &= "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table><br>"

        htmlTable &= "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        htmlTable &= "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        htmlTable &= "<td style='width:15%'>CUSTOMER No.</td>"
        htmlTable &= "<td style='width:40%'>TERMS/SHIP VIA</td>"
        htmlTable &= "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        htmlTable &= "</tr>"
        htmlTable &= "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' The customer number, payment terms and carrier are the same fixed text as in the
        ' invoice.
        htmlTable &= "<td style='text-align:left;background:white;'>000000038501</td>"
        htmlTable &= "<td style='text-align:left;background:white;'>Net 30<br />Kendal Truck </td>"
        htmlTable &= "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & EncodeHtmlText(shippingAddress.Name) & "</label></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        htmlTable &= "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        htmlTable &= "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        htmlTable &= "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        htmlTable &= "<td>UPC</td>"
        htmlTable &= "<td style='width:040px'>BOXES</td>"
        htmlTable &= "<td style='width:110px'>QUANTITY</td>"
        htmlTable &= "<td style='width:020px'>UM</td>"
        htmlTable &= "<td style='width:040px'>UNIT<br>PRICE</td>"
        htmlTable &= "<td style='width:020px'>DIS </td>"
        htmlTable &= "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        htmlTable &= "</tr>"
        ' The same accumulation as the invoice: totals are updated before zero-box lines are
        ' skipped, and such lines add zero anyway.
        For Each lineRow As DataRow In gridOrders.Rows
            upc = dataManagerSales.GetUPCFromOrderLine(lineRow.Item("LineId"), True)
            lineboxes = Integer.Parse(lineRow.Item("Boxes"))
            totalAmount = Double.Parse(lineRow.Item("Boxes")) * Double.Parse(lineRow.Item("Price")) * Double.Parse(lineRow.Item("Pack"))
            ' Quantity = boxes × pack. For example, 5 boxes of pack 10 give 50, printed as 50.00.
            lineQuantity = Integer.Parse(lineRow.Item("Boxes")) * Integer.Parse(lineRow.Item("Pack"))
            GrandTotal += totalAmount
            GrandTotalQuantity += lineQuantity
            GrandTotalContainer += lineboxes
            If Integer.Parse(lineboxes) = 0 Then
                Continue For
            End If
            htmlTable &= "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
            If lineRow.Item("Slot") IsNot DBNull.Value Then
                htmlTable &= "<td>" & EncodeHtmlText(lineRow.Item("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(lineRow.Item("Name").ToString) & "</label></td>"
            Else
                htmlTable &= "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(lineRow.Item("Name").ToString) & "</label></td>"
            End If
            Dim price As Decimal = lineRow.Item("Price")
            htmlTable &= "<td>" & EncodeHtmlText(upc) & "</td>"
            htmlTable &= "<td><label style='width:040px; text-align:right;'>" & lineboxes.ToString("#,###,###,###0") & "</label><br></td>"
            ' The pack label ends with " Wet": pack 10 prints as "Pack 10 Wet".
            htmlTable &= "<td><label style='width:110px; text-align:right;'>" & lineQuantity.ToString("#,###,###,###0.00") & "</label><br><label style='width:100%;text-align:left'>Pack " & EncodeHtmlText(lineRow.Item("Pack").ToString) & " Wet</label></td>"
            htmlTable &= "<td style='text-align:left;'>EA</td>"
            htmlTable &= "<td style='text-align:right;width:040px'>" & price.ToString("$#,###,###,###0.000") & "</td>"
            htmlTable &= "<td style='text-align:right;'>0</td>"
            htmlTable &= "<td style='text-align:right;width:100px'>" & totalAmount.ToString("$#,###,###,###0.000") & "</td>"
            htmlTable &= "</tr>"
        Next
        htmlTable &= "</table>"
        htmlTable &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        htmlTable &= "<tr style='font-size:8pt;'>"
        htmlTable &= "<td></td>"
        htmlTable &= "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        htmlTable &= "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & GrandTotalContainer.ToString("#,###,###,###0") & "</b></td>"
        htmlTable &= "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & GrandTotalQuantity.ToString("#,###,###,###0.00") & "</b></td>"
        htmlTable &= "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        htmlTable &= "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & GrandTotal.ToString("$#,###,###,###0.000") & "</b></td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"
        ' The comments table is placed absolutely at 900px from the top of its positioned
        ' container, not directly after the totals. Long line lists can therefore overlap it.
        htmlTable &= "<table style='width:100%;left:10px;top:900px;position:absolute' border='0' ' cellspacing='0'>"
        htmlTable &= "<tr style='font-size:8pt;'>"
        htmlTable &= "<td style='width:200px' colspan='3'></td>"
        ' The comments are HTML-encoded before insertion, so markup typed into an order comment
        ' shows as text.
        htmlTable &= "<td style='text-align:left'>" & EncodeHtmlText(orderComments) & "</td>"
        htmlTable &= "</tr>"
        htmlTable &= "</table>"

        ' As in the invoice, the logo source replaces the `<src>` placeholder only once the full
        ' document string is complete.
        Dim str As String = LoadImageLogo(imageLogo)

        htmlTable = htmlTable.Replace("<src>", str)

        Return htmlTable
    End Function

#End Region

End Class
