' Builds printable HTML for one store order in two layouts, an order acknowledgment and an
' invoice, each returned as one string. Both methods follow the same path. They read the order
' lines through DataManagerSales and take the header fields and two customer addresses from the
' first line through DataManagerCustomers. The company address and logo come from
' DataManagerCompanies. They then write the header tables, one row per line with a nonzero box
' count, and a totals row. Last, they swap the logo placeholder for the text LoadImageLogo
' returns. No state is kept between calls: each call creates its own data managers from the
' instance's VendorId.
Imports Microsoft.VisualBasic
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Integration
Imports JalriNo.DataAccess.Datasets.CommissionsTableAdapters
Imports JalriNo.DataAccess.Datasets.UserPreferencesTableAdapters
Imports System.Math
Imports System.Linq
Imports System.Data
Imports JalriNo.GS1.Controller
Imports GenCode128
Imports System.Drawing
Imports System.Web
Imports JalriNo.SupplyChain.BusinessEntities
Imports Newtonsoft.Json
Imports JalriNo.Common
Imports JalriNo.Common.DataAccess

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon


#Region "Printings"


    ''' <summary>
    ''' Returns the acknowledgment as an HTML fragment that begins with line breaks and has no html
    ''' or body element. ImageIndex only changes the id of the logo img; for example, 3 gives
    ''' imgLogo3.
    ''' </summary>
    Public Function GetMultiBillOfLadingZennotorHTMLString(ByVal StoreOrderId As Integer, ByVal CompanyId As Integer, ByVal ImageIndex As Integer) As String

        ' All three data managers are built per call from this instance's VendorId, so every
        ' lookup below goes through that same VendorId.
        Dim dtSales As New DataManagerSales(Me.VendorId)
        Dim dtCustomers As New DataManagerCustomers(Me.VendorId)
        Dim dtCompanies As New DataManagerCompanies(Me.VendorId)
        Dim HTML As String = ""
        Dim dtOrderLines As New DataTable
        Dim drOrderLine As DataRow
        Dim PONumber As String
        Dim AddressTo As DataManagerCompanies.Address
        ' Go by the code here, not the names: AddressFrom receives the store's shipping address
        ' and is printed in the Ship To box. AddressShipTo receives the customer's billing address
        ' and is printed in the Bill To box.
        Dim AddressFrom As DataManagerCompanies.Address = New DataManagerCompanies.Address
        Dim AddressShipTo As DataManagerCompanies.Address = New DataManagerCompanies.Address


        ' This one table drives the whole page: its first row feeds the header, and every row
        ' feeds the line loop and the totals.
        dtOrderLines = dtSales.GetStoreOrderLines(StoreOrderId)
        Dim InvoiceNumber As String
        Dim OrderDate As String
        ' Header fields come from the first line only. With no lines, PONumber,
        ' InvoiceNumber and OrderDate stay Nothing, and both
        ' customer addresses are empty new instances. The page still renders, with blank
        ' fields and zero totals.
        If dtOrderLines.Rows.Count > 0 Then
            drOrderLine = dtOrderLines.Rows(0)
            PONumber = drOrderLine("PONumber").ToString
            AddressFrom = dtCustomers.GetShippingAddress(drOrderLine("StoreId"))
            AddressShipTo = dtCustomers.GetBillingAddress(drOrderLine("CustomerId"))
            ' Only a DBNull value falls back to the store order id, so an empty
            ' IntegrationOrderNumber still prints as an empty invoice number.
            If drOrderLine("IntegrationOrderNumber") IsNot DBNull.Value Then
                InvoiceNumber = drOrderLine("IntegrationOrderNumber").ToString
            Else
                ' The custom format pads the id to at least six digits: 42 becomes 000042, and
                ' 1234567 stays 1234567.
                InvoiceNumber = StoreOrderId.ToString("#000000")
            End If
            ' The ORDER DATE shown is the first line's DueDate, without the time of day.
            OrderDate = DateTime.Parse(drOrderLine("DueDate")).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
        ' VB initialises numeric locals to zero, so the running totals need no explicit reset
        ' before the loop adds to them.
        Dim amount, TotalAmount As Double
        Dim Pieces, TotalBoxes, quantity As Integer
        Dim upcc As String
        Dim boxes As Integer
        ' The logo and company address depend only on CompanyId, so they are filled even when the
        ' order has no lines.
        Dim CompanyLogo As String = dtCompanies.GetCompanyLogo(CompanyId)
        AddressTo = dtCompanies.GetCompanyAddress(CompanyId)
        HTML = "<br><br>"

        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr>"
        HTML += "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' The text <src> is a placeholder, not an attribute. The img tag is only complete after
        ' the Replace at the end of the method puts the LoadImageLogo result in its place.
        HTML += "<img id='imgLogo" + ImageIndex.ToString + "' <src> runat='server' />"
        HTML += "</td>"
        HTML += "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        HTML += "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        HTML += "<td style='width:100px;'>" & OrderDate & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' Names, addresses and other stored text pass through HttpUtility.HtmlEncode, so
        ' characters such as < or & show as text instead of being read as markup.
        HTML += "<td style='text-align:center;vertical-align:bottom'>" & HttpUtility.HtmlEncode(AddressTo.Name) & "</td>"
        HTML += "<td><b>P.O#:</b></td>"
        HTML += "<td>" & HttpUtility.HtmlEncode(PONumber) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' The company address is joined on one line as street, comma, city, state and zip. The
        ' company Address uses State here, while the customer boxes below use StateCode.
        HTML += "<td style='text-align:center;vertical-align:middle'>" & HttpUtility.HtmlEncode(AddressTo.Street) & ", " & HttpUtility.HtmlEncode(AddressTo.City) & " " & HttpUtility.HtmlEncode(AddressTo.State) & " " & HttpUtility.HtmlEncode(AddressTo.ZipCode) & "</td>"
        HTML += "<td><b>INVOICE/ORDER #:</b></td>"
        HTML += "<td>" & HttpUtility.HtmlEncode(InvoiceNumber) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' The company state is printed again on its own row below the address line.
        HTML += "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(AddressTo.State) & "</td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(AddressTo.Phone) & "</td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "</table><br />"


        ' Two fixed-size boxes, each in a half-width cell: Bill To on the left, Ship To on the
        ' right.
        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr>"
        HTML += "<td style='width:50%;text-align:center'>"
        HTML += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        HTML += "<tr>"
        HTML += "<td><b>Bill To:</b></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressShipTo.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressShipTo.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressShipTo.City) & ", " & HttpUtility.HtmlEncode(AddressShipTo.StateCode) & " " & HttpUtility.HtmlEncode(AddressShipTo.ZipCode) & "</td>"
        HTML += "</tr>"

        HTML += "</table>"
        HTML += "</td>"
        HTML += "<td style='width:50%;text-align:center'>"
        HTML += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        HTML += "<tr>"
        HTML += "<td><b>Ship To:</b></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.City) & ", " & HttpUtility.HtmlEncode(AddressFrom.StateCode) & " " & HttpUtility.HtmlEncode(AddressFrom.ZipCode) & "</td>"
        HTML += "</tr>"

        HTML += "</table>"
        HTML += "</td>"
        HTML += "</tr>"
        HTML += "</table><br>"

        ' In the data row of this shipping block, every cell except the Deliver to name is fixed
        ' text and does not change with the order.
        HTML += "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        HTML += "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        HTML += "<td style='width:15%'>CUSTOMER No.</td>"
        HTML += "<td style='width:35%'>TERMS/SHIP VIA</td>"
        HTML += "<td style='width:10%'>FRT/SHP DTE</td>"
        HTML += "<td style='width:40%'>SHIPPING INSTRUCTIONS</td>"
        HTML += "</tr>"
        HTML += "<tr style='text-align:center;font-size:8pt;height:30px'>"
        HTML += "<td style='text-align:left;background:white;'>000000038501</td>"
        HTML += "<td style='text-align:left;background:white;'>Net 30<br />Torvovio Truck </td>"
        HTML += "<td style='text-align:center;background:white;'>05/14/08</td>"
        ' The nowrap and ellipsis styles cut a long store name instead of letting it wrap onto a
        ' second line.
        HTML += "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & HttpUtility.HtmlEncode(AddressFrom.Name) & "</label></td>"
        HTML += "</tr>"
        HTML += "</table>"

        ' This grid has eight header cells, and each printed line below writes eight cells; adding
        ' or removing a column means changing both.
        HTML += "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        HTML += "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        HTML += "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        HTML += "<td>UPC</td>"
        HTML += "<td style='width:040px'>BOXES</td>"
        HTML += "<td style='width:110px'>QUANTITY</td>"
        HTML += "<td style='width:020px'>UM</td>"
        HTML += "<td style='width:040px'>UNIT<br>PRICE</td>"
        HTML += "<td style='width:020px'>DIS </td>"
        HTML += "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        HTML += "</tr>"

        ' The loop reuses drOrderLine, so after the loop it no longer refers to the first row that
        ' was used for the header.
        For Each drOrderLine In dtOrderLines.Rows

            ' The UPC is looked up per order line, so a page makes one extra DataManagerSales call
            ' for every line.
            upcc = dtSales.GetUPCFromOrderLine(drOrderLine("LineId"), True)
            ' Boxes, Amount and Pack are read through Parse on their text form, so each must hold
            ' text that parses as a whole number or a double. A DBNull or non-numeric value throws
            ' and no page is returned.
            boxes = Integer.Parse(drOrderLine("Boxes"))
            amount = Double.Parse(drOrderLine("Amount"))
            ' QUANTITY counts pieces: boxes times pack size. For example, 3 boxes of pack 12 give
            ' 36, shown as 36.00.
            quantity = Integer.Parse(drOrderLine("Boxes")) * Integer.Parse(drOrderLine("Pack"))
            ' The totals are added before the zero-box test, so a line with 0 boxes gets no row
            ' but its Amount still counts. For example, lines of (2 boxes, $10) and (0 boxes, $5)
            ' show one row and a total of $15.000.
            TotalAmount += amount
            Pieces += quantity
            TotalBoxes += boxes
            ' Only the zero test decides, so lines with a negative box count are still printed.
            If Integer.Parse(boxes) <> 0 Then

                HTML += "<tr style='font-size:8pt;height:70px; background-color:white; vertical-align:middle;'>"
                ' When Slot is DBNull, the cell begins with a bare line break, which keeps the
                ' product name on the second line, as in rows that do have a slot.
                If drOrderLine("Slot") IsNot DBNull.Value Then
                    HTML += "<td>" & HttpUtility.HtmlEncode(drOrderLine("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(drOrderLine("Name").ToString) & "</label></td>"
                Else
                    HTML += "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(drOrderLine("Name").ToString) & "</label></td>"
                End If

                ' Price is used only for the UNIT PRICE cell. EXTENDED PRICE prints the stored
                ' Amount, not Price times quantity, so the two need not agree.
                Dim up As Decimal = drOrderLine("Price")
                ' In this layout the UPC text is wrapped in a font tag that names a font face. The
                ' invoice method prints the same text without that tag.
                HTML += "<td style='text-align:center; font-size:15pt;'><font face='IDAutomationUPCEANS'>" & HttpUtility.HtmlEncode(upcc) & "</font></td>"
                ' This pattern prints at least one digit, with thousands separators: 1234 gives
                ' 1,234, and 0 gives 0.
                HTML += "<td><label style='width:040px; text-align:right;'>" & boxes.ToString("#,###,###,###0")
                HTML += "</label><br></td>"
                HTML += "<td><label style='width:110px; text-align:right;'>" & quantity.ToString("#,###,###,###0.00")
                HTML += "</label><br><label style='width:100%;text-align:left'>Pack " & HttpUtility.HtmlEncode(drOrderLine("Pack").ToString) & " Wet</label></td>"
                HTML += "<td style='text-align:left;'>EA</td>"
                ' Money cells show a dollar sign and three decimals; for example, 12.5 gives
                ' $12.500.
                HTML += "<td style='text-align:right;width:040px'>" & up.ToString("$#,###,###,###0.000") & "</td>"
                ' The DIS column prints 0 for every line, whatever the order data holds.
                HTML += "<td style='text-align:right;'>0</td>"
                HTML += "<td style='text-align:right;width:100px'>" & amount.ToString("$#,###,###,###0.000") & "</td>"
                HTML += "</tr>"
            End If

        Next

        ' With no order lines, the grid ends after its header row, and the totals below print as
        ' 0, 0.00 and $0.000.
        HTML += "</table>"

        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr style='font-size:8pt;'>"
        HTML += "<td></td>"
        HTML += "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        ' The totals sit in a separate table with fixed widths near the grid's BOXES, QUANTITY and
        ' EXTENDED PRICE widths (38, 108 and 98 against 40, 110 and 100 pixels). The two tables
        ' line up only while those widths stay matched.
        HTML += "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalBoxes.ToString("#,###,###,###0") & "</b></td>"
        HTML += "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & Pieces.ToString("#,###,###,###0.00") & "</b></td>"
        HTML += "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        ' TotalAmount is a Double sum of the Amount values, so any binary rounding in the sum is
        ' hidden by the three-decimal format.
        HTML += "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalAmount.ToString("$#,###,###,###0.000") & "</b></td>"
        HTML += "</tr>"
        HTML += "</table>"

        ' Whatever LoadImageLogo returns is placed inside the img tag where the placeholder
        ' stood.
        Dim imagelogo As String = LoadImageLogo(CompanyLogo)
        ' Every stored text value above was HTML encoded, so a literal <src> can only come from
        ' the img tag, and the Replace touches only that placeholder.
        HTML = HTML.Replace("<src>", imagelogo)

        Return HTML

    End Function


    ''' <summary>
    ''' Returns the invoice layout using the same steps as the acknowledgment method. It differs in
    ''' the title, a fixed account line and category line, a shipping block without the date column,
    ''' shorter line rows, a UPC without the font tag, and no suffix after the pack size.
    ''' </summary>
    Public Function GetMultiBillOfLadingZennotorKDNHTMLString(ByVal StoreOrderId As Integer, ByVal CompanyId As Integer, ByVal ImageIndex As Integer) As String

        Dim dtSales As New DataManagerSales(Me.VendorId)
        Dim dtCustomers As New DataManagerCustomers(Me.VendorId)
        Dim dtCompanies As New DataManagerCompanies(Me.VendorId)
        Dim HTML As String = ""
        Dim dtOrderLines As DataTable
        Dim drOrderLine As DataRow
        Dim PONumber As String
        Dim AddressTo As DataManagerCompanies.Address
        ' In this layout, both the Bill To and the Ship To boxes print AddressFrom, the store's
        ' shipping address.
        Dim AddressFrom As DataManagerCompanies.Address = New DataManagerCompanies.Address
        Dim AddressShipTo As DataManagerCompanies.Address = New DataManagerCompanies.Address


        dtOrderLines = dtSales.GetStoreOrderLines(StoreOrderId)
        Dim OrderDate As String
        Dim InvoiceNumber As String
        If dtOrderLines.Rows.Count > 0 Then
            drOrderLine = dtOrderLines.Rows(0)
            PONumber = drOrderLine("PONumber").ToString
            AddressFrom = dtCustomers.GetShippingAddress(drOrderLine("StoreId"))
            AddressShipTo = dtCustomers.GetBillingAddress(drOrderLine("CustomerId"))
            ' As in the acknowledgment, only a DBNull IntegrationOrderNumber falls back to the
            ' store order id padded to six digits.
            If drOrderLine("IntegrationOrderNumber") IsNot DBNull.Value Then
                InvoiceNumber = drOrderLine("IntegrationOrderNumber").ToString
            Else
                InvoiceNumber = StoreOrderId.ToString("#000000")
            End If
            ' With the invariant culture, the date always prints as two-digit month, two-digit day
            ' and four-digit year, separated by slashes, whatever the server culture is.
            OrderDate = DateTime.Parse(drOrderLine("DueDate")).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Dim upc As String
        Dim amount, totalamount As Double
        Dim pieces, totalboxes, quantity, boxes As Integer
        Dim CompanyLogo As String = dtCompanies.GetCompanyLogo(CompanyId)
        AddressTo = dtCompanies.GetCompanyAddress(CompanyId)
        ' HTML starts empty, so this append gives the same leading breaks that the acknowledgment
        ' method assigns.
        HTML += "<br><br>"

        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr>"
        HTML += "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        HTML += "<img id='imgLogo" + ImageIndex.ToString + "' <src> runat='server' />"
        HTML += "</td>"
        HTML += "<td style='font-weight:bold;text-align:center'>INVOICE</td>"
        HTML += "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        HTML += "<td style='width:100px;'>" & OrderDate & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:bottom'>" & HttpUtility.HtmlEncode(AddressTo.Name) & "</td>"
        HTML += "<td><b>P.O#:</b></td>"
        HTML += "<td>" & HttpUtility.HtmlEncode(PONumber) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:middle'>" & HttpUtility.HtmlEncode(AddressTo.Street) & ", " & HttpUtility.HtmlEncode(AddressTo.City) & " " & HttpUtility.HtmlEncode(AddressTo.State) & " " & HttpUtility.HtmlEncode(AddressTo.ZipCode) & "</td>"
        HTML += "<td><b>INVOICE/ORDER #:</b></td>"
        HTML += "<td>" & HttpUtility.HtmlEncode(InvoiceNumber) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' Unlike the acknowledgment, the company phone comes right after the address line, with no
        ' separate state row.
        HTML += "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(AddressTo.Phone) & "</td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' The account and BDR text is fixed in the markup and is not read from the order or the
        ' company.
        HTML += "<td style='text-align:right;vertical-align:top;;font-size:8pt'>Account #008781  -  BDR #701</td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "</table><br />"


        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr>"
        HTML += "<td style='width:50%;text-align:center'>"
        HTML += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        HTML += "<tr>"
        HTML += "<td><b>Bill To:</b></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.City) & ", " & HttpUtility.HtmlEncode(AddressFrom.StateCode) & " " & HttpUtility.HtmlEncode(AddressFrom.ZipCode) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' This extra row inside the single-column Bill To box prints the company's state from
        ' AddressTo, not a customer value.
        HTML += "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(AddressTo.State) & "</td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "</table>"
        HTML += "</td>"
        HTML += "<td style='width:50%;text-align:center'>"
        HTML += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        HTML += "<tr>"
        HTML += "<td><b>Ship To:</b></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & HttpUtility.HtmlEncode(AddressFrom.City) & ", " & HttpUtility.HtmlEncode(AddressFrom.StateCode) & " " & HttpUtility.HtmlEncode(AddressFrom.ZipCode) & "</td>"
        HTML += "</tr>"

        HTML += "</table>"
        HTML += "</td>"
        HTML += "</tr>"
        HTML += "</table><br>"

        HTML += "<table>"
        HTML += "<tr style='text-align:left;font-size:8pt;'>"
        ' This category line is fixed text and is printed on every invoice.
        HTML += "<td style='width:100%'>FRESH CUT FLOWERS - FLORAL/85 - 22</td>"
        HTML += "</tr>"
        HTML += "</table><br>"

        ' Unlike the acknowledgment, this shipping block has three columns whose widths add up to
        ' 100%, with no shipping date column.
        HTML += "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        HTML += "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        HTML += "<td style='width:15%'>CUSTOMER No.</td>"
        HTML += "<td style='width:40%'>TERMS/SHIP VIA</td>"
        HTML += "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        HTML += "</tr>"
        HTML += "<tr style='text-align:center;font-size:8pt;height:30px'>"
        HTML += "<td style='text-align:left;background:white;'>000000038501</td>"
        HTML += "<td style='text-align:left;background:white;'>Net 30<br />Torvovio Truck </td>"
        HTML += "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & HttpUtility.HtmlEncode(AddressFrom.Name) & "</label></td>"
        HTML += "</tr>"
        HTML += "</table>"

        HTML += "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        HTML += "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        HTML += "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        HTML += "<td>UPC</td>"
        HTML += "<td style='width:040px'>BOXES</td>"
        HTML += "<td style='width:110px'>QUANTITY</td>"
        HTML += "<td style='width:020px'>UM</td>"
        HTML += "<td style='width:040px'>UNIT<br>PRICE</td>"
        HTML += "<td style='width:020px'>DIS </td>"
        HTML += "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        HTML += "</tr>"

        ' The per-line arithmetic matches the acknowledgment: zero-box lines get no row but still
        ' add to the totals.
        For Each drOrderLine In dtOrderLines.Rows

            upc = dtSales.GetUPCFromOrderLine(drOrderLine("LineId"), True)
            boxes = Integer.Parse(drOrderLine("Boxes"))
            amount = Double.Parse(drOrderLine("Amount"))
            quantity = Integer.Parse(drOrderLine("Boxes")) * Integer.Parse(drOrderLine("Pack"))
            totalamount += amount
            pieces += quantity
            totalboxes += boxes
            If Integer.Parse(boxes) <> 0 Then

                ' Invoice line rows are 30px high, where the acknowledgment uses 70px.
                HTML += "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
                If drOrderLine("Slot") IsNot DBNull.Value Then
                    HTML += "<td>" & HttpUtility.HtmlEncode(drOrderLine("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(drOrderLine("Name").ToString) & "</label></td>"
                Else
                    HTML += "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(drOrderLine("Name").ToString) & "</label></td>"
                End If

                Dim up As Decimal = drOrderLine("Price")
                ' Here the UPC is written as encoded text only, with no font tag around it.
                HTML += "<td>" & HttpUtility.HtmlEncode(upc) & "</td>"
                HTML += "<td><label style='width:040px; text-align:right;'>" & boxes.ToString("#,###,###,###0")
                HTML += "</label><br></td>"
                HTML += "<td><label style='width:110px; text-align:right;'>" & quantity.ToString("#,###,###,###0.00")
                ' The pack label shows only the encoded pack size, without the suffix the
                ' acknowledgment adds after it.
                HTML += "</label><br><label style='width:100%;text-align:left'>Pack " & HttpUtility.HtmlEncode(drOrderLine("Pack").ToString) & "</label></td>"
                HTML += "<td style='text-align:left;'>EA</td>"
                HTML += "<td style='text-align:right;width:040px'>" & up.ToString("$#,###,###,###0.000") & "</td>"
                HTML += "<td style='text-align:right;'>0</td>"
                HTML += "<td style='text-align:right;width:100px'>" & amount.ToString("$#,###,###,###0.000") & "</td>"
                HTML += "</tr>"
            End If


        Next

        HTML += "</table>"

        ' These totals cells use the same fixed widths as the acknowledgment, so they depend on
        ' the grid widths above in the same way.
        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr style='font-size:8pt;'>"
        HTML += "<td></td>"
        HTML += "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        HTML += "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalboxes.ToString("#,###,###,###0") & "</b></td>"
        HTML += "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & pieces.ToString("#,###,###,###0.00") & "</b></td>"
        HTML += "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        HTML += "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalamount.ToString("$#,###,###,###0.000") & "</b></td>"
        HTML += "</tr>"
        HTML += "</table>"

        ' The returned text is placed inside the img tag.
        Dim imagelogo As String = LoadImageLogo(CompanyLogo)
        ' The same single-placeholder substitution as the acknowledgment; the logo img tag is
        ' incomplete until this line runs.
        HTML = HTML.Replace("<src>", imagelogo)

        Return HTML

    End Function


#End Region

End Class
