' Builds two printable HTML documents for one sales order as plain strings: an order
' acknowledgment and an invoice-style variant. Each method reads the order lines through
' DataManagerSales and takes the PO number, customer, invoice number and due date from the first
' line. It fetches bill-to and ship-to addresses through DataManagerCustomers, and the company
' logo and address through DataManagerCompanies. It then appends a header table, two address
' boxes, a terms table, one row per line with a nonzero box count, and a totals row. The logo img
' tag carries a "<src>" marker that is swapped for LoadImageLogo's result only after the whole
' string exists.
Imports System.Data.SqlClient
Imports System.Net

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Reports"


    ''' <summary>
    ''' Returns the acknowledgment HTML for OrderId. CompanyId selects the logo and the company
    ''' block, and ImageIndex only shapes the logo's id. Unlike the second method, it also calls
    ''' GetOrder for the Comments field and falls back to a zero-padded OrderId for the invoice
    ''' number. The running totals are summed over every line, including lines that are not drawn.
    ''' </summary>
    Public Function GetSingleBillOfLadingZennotorFTD2HTMLString(OrderId As Integer, CompanyId As Integer, ImageIndex As Integer) As String
        Dim dataManagerCompanies As DataManagerCompanies = New DataManagerCompanies(Me.TokenValue)
        Dim dataManagerSales As DataManagerSales = New DataManagerSales(Me.TokenValue)
        Dim dataManagerCustomers As DataManagerCustomers = New DataManagerCustomers(Me.TokenValue)


        ' builder starts as Nothing; VB's &= treats Nothing as an empty string, so the first
        ' append yields just "<br><br>".
        Dim builder As String
        Dim dtLines As DataTable = dataManagerSales.GetOrderLines(OrderId)
        Dim dtOrder As DataTable = dataManagerSales.GetOrder(OrderId)
        Dim comments As String

        ' Expects GetOrder to return at least one row, because Rows(0) throws when the table is
        ' empty. A DBNull comment leaves comments as Nothing, which HtmlEncode passes through and
        ' concatenation renders as empty text.
        If dtOrder.Rows(0)("Comments") IsNot System.DBNull.Value Then
            comments = dtOrder.Rows(0)("Comments")
        End If

        Dim poNumber As String
        Dim shipAddress As New DataManagerCompanies.Address, billAddress As New DataManagerCompanies.Address
        Dim integrationOrderId As String, dateOrder As Date
        ' The header fields come from the first order line, not from dtOrder. With no lines,
        ' poNumber and integrationOrderId stay Nothing and print empty, and both address boxes
        ' show the empty Address objects created above. dateOrder keeps Date's default value, and
        ' the item loop adds no rows, so every total prints as zero.
        If dtLines.Rows.Count > 0 Then
            Dim row As DataRow = dtLines.Rows(0)
            poNumber = row("PONumber").ToString
            shipAddress = dataManagerCustomers.GetShippingAddress(row("CustomerId"))
            billAddress = dataManagerCustomers.GetBillingAddress(row("CustomerId"))
            If row("IntegrationOrderNumber") IsNot System.DBNull.Value Then
                integrationOrderId = row("IntegrationOrderNumber").ToString
            Else
                ' Pads to at least six digits: OrderId 42 gives "000042", while 1234567 keeps all
                ' seven digits.
                integrationOrderId = OrderId.ToString("#000000")
            End If

            ' The value printed under ORDER DATE is the line's DueDate; a DBNull DueDate throws
            ' during conversion.
            dateOrder = System.DateTime.Parse(row("DueDate")).ToString("MM/dd/yyyy")
        End If

        'variables
        Dim logoSRC As String
        ' itemPrice holds one line's extended price and totalItems the running sum of those. Both
        ' are Double, while the unit price column is printed from a Decimal.
        Dim itemPrice, totalItems As Double
        ' totalCubic accumulates Boxes and totalBoxes accumulates Boxes times Pack; boxes and
        ' totalItemUnits hold only the current line's values.
        Dim totalCubic, totalBoxes, boxes, totalItemUnits As Int32


        Dim logo As String
        Dim dtCompany As DataManagerCompanies.Address
        ' The logo is fetched here but only turned into an image source by LoadImageLogo after the
        ' HTML is complete.
        logo = dataManagerCompanies.GetCompanyLogo(CompanyId)


        dtCompany = dataManagerCompanies.GetCompanyAddress(CompanyId)

        builder &= "<br><br>"
        builder &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        builder &= "<tr>"
        builder &= "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' The id is "imgLogo" followed by ImageIndex, e.g. imgLogo3 for an index of 3, so
        ' documents built with different indexes get different ids. "<src>" is literal text inside
        ' the tag until the final Replace.
        builder &= "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"
        builder &= "</td>"
        builder &= "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        builder &= "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        builder &= "<td style='width:100px;'>" & dateOrder & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        ' Every field value is HtmlEncoded. That turns "<" into "&lt;", so "<src>" can only
        ' occur in the img tag and the final Replace touches nothing else.
        builder &= "<td style='text-align:center;vertical-align:bottom'>" & WebUtility.HtmlEncode(dtCompany.Name) & "</td>"
        builder &= "<td><b>P.O#:</b></td>"
        builder &= "<td>" & WebUtility.HtmlEncode(poNumber) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        ' The company line uses State from GetCompanyAddress, while the customer boxes below use
        ' StateCode from the customer address lookups.
        builder &= "<td style='text-align:center;vertical-align:middle'>" & WebUtility.HtmlEncode(dtCompany.Street) & ", " & WebUtility.HtmlEncode(dtCompany.City) & " " & WebUtility.HtmlEncode(dtCompany.State) & " " & WebUtility.HtmlEncode(dtCompany.ZipCode) & "</td>"
        builder &= "<td><b>INVOICE/ORDER #:</b></td>"
        builder &= "<td>" & WebUtility.HtmlEncode(integrationOrderId) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td style='text-align:center;vertical-align:top'>" & WebUtility.HtmlEncode(dtCompany.Phone) & "</td>"
        builder &= "<td>Comments:</td>"
        builder &= "<td>" & WebUtility.HtmlEncode(comments) & "</td>"
        builder &= "</tr>"


        builder &= "</table><br />"

        builder &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        builder &= "<tr>"
        builder &= "<td style='width:50%;text-align:center'>"

        builder &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        builder &= "<tr>"
        builder &= "<td><b>Bill To:</b></td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(billAddress.Name) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(billAddress.Street) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(billAddress.City) & ", " & WebUtility.HtmlEncode(billAddress.StateCode) & " " & WebUtility.HtmlEncode(billAddress.ZipCode) & "</td>"
        builder &= "</tr>"
        ' This extra row in the Bill To box repeats the company's phone, not the customer's. It
        ' also adds cells beyond the single column used by the rows above, and the two rows after
        ' it are empty spacers.
        builder &= "<tr>"
        builder &= "<td style='text-align:center;vertical-align:top'>" & WebUtility.HtmlEncode(dtCompany.Phone) & "</td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"
        builder &= "<tr>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"
        builder &= "<tr>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"

        builder &= "</table>"

        builder &= "</td>"
        builder &= "<td style='width:50%;text-align:center'>"

        builder &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        builder &= "<tr>"
        builder &= "<td><b>Ship To:</b></td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(shipAddress.Name) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(shipAddress.Street) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(shipAddress.City) & ", " & WebUtility.HtmlEncode(shipAddress.StateCode) & " " & WebUtility.HtmlEncode(shipAddress.ZipCode) & "</td>"
        builder &= "</tr>"

        builder &= "</table>"

        builder &= "</td>"
        builder &= "</tr>"
        builder &= "</table><br>"

        ' In this table the customer number and the terms/ship-via cells are fixed literals, the
        ' same for every order. Only the shipping instruction cell uses order data, the ship-to
        ' name.
        builder &= "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"

        builder &= "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        builder &= "<td style='width:15%'>CUSTOMER No.</td>"
        builder &= "<td style='width:40%'>TERMS/SHIP VIA</td>"
        builder &= "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        builder &= "</tr>"


        builder &= "<tr style='text-align:center;font-size:8pt;height:30px'>"
        builder &= "<td style='text-align:left;background:white;'>000000038501</td>"
        builder &= "<td style='text-align:left;background:white;'>Net 30<br />Kendal Truck </td>"
        builder &= "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & WebUtility.HtmlEncode(shipAddress.Name) & "</label></td>"
        builder &= "</tr>"
        builder &= "</table>"

        ' There are eight header columns, and each drawn line below emits eight cells to match
        ' them.
        builder &= "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        builder &= "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        builder &= "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        builder &= "<td>UPC</td>"
        builder &= "<td style='width:040px'>BOXES</td>"
        builder &= "<td style='width:110px'>QUANTITY</td>"
        builder &= "<td style='width:020px'>UM</td>"
        builder &= "<td style='width:040px'>UNIT<br>PRICE</td>"
        builder &= "<td style='width:020px'>DIS </td>"
        builder &= "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        builder &= "</tr>"

        ' Lines are processed in the order GetOrderLines returns them. For Boxes 3, Price 2.5 and
        ' Pack 12: boxes = 3, itemPrice = 3 × 2.5 × 12 = 90 and totalItemUnits = 36, so totalItems
        ' grows by 90, totalBoxes by 36 and totalCubic by 3. A DBNull in Boxes, Price or Pack
        ' throws during conversion.
        For Each row As DataRow In dtLines.Rows
            'build line
            'upc, qty, unit, price, dis, vat, ext price
            Dim upc As String
            ' The UPC is looked up for every line, including lines later skipped for a zero box
            ' count.
            upc = dataManagerSales.GetUPCFromOrderLine(row("LineId"), True)

            ' Boxes and Pack must hold whole numbers for Int32.Parse, so a text of "2.5" throws
            ' here; Price only has to parse as a Double.
            boxes = Int32.Parse(row("Boxes"))
            itemPrice = Double.Parse(row("Boxes")) * Double.Parse(row("Price")) * Double.Parse(row("Pack"))
            totalItemUnits = Int32.Parse(row("Boxes")) * Int32.Parse(row("Pack"))

            ' Totals are added before the zero check, but a line with zero boxes adds zero to all
            ' three, so hiding it never changes the totals. A negative box count is both drawn and
            ' subtracted.
            totalItems += itemPrice
            totalBoxes += totalItemUnits
            totalCubic += boxes


            ' boxes is already an Int32, and parsing its string form gives back the same number,
            ' so this is a plain test for a nonzero box count.
            If Int32.Parse(boxes) <> 0 Then
                builder &= "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
                ' A DBNull slot leaves only a line break above the name, so in both branches the
                ' name sits below a break.
                If row("Slot") IsNot System.DBNull.Value Then
                    'Slot + Description
                    builder &= "<td>" & WebUtility.HtmlEncode(row("Slot").ToString) & "<br>" & "<label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & WebUtility.HtmlEncode(row("Name").ToString) & "</label>" & "</td>"
                Else
                    'Slot + Description
                    builder &= "<td>" & "<br>" & "<label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & WebUtility.HtmlEncode(row("Name").ToString) & "</label>" & "</td>"
                End If

                ' The unit price comes from Price converted to Decimal, separate from the Double
                ' product used for the extended price; a Price of 2.5 prints as "$2.500".
                Dim itemPriceReal As Decimal = row("Price")
                'upc, qty, unit, price, dis, vat, ext price
                builder &= "<td>" & WebUtility.HtmlEncode(upc) & "</td>"
                ' "#,###,###,###0" groups thousands and drops decimals, so 1234 prints as "1,234"
                ' and 0 prints as "0".
                builder &= "<td><label style='width:040px; text-align:right;'>" & boxes.ToString("#,###,###,###0") & "</label><br></td>"
                ' The quantity column shows Boxes × Pack with two decimals, so 36 prints as
                ' "36.00", followed by the pack size. The UM cell is always "EA" and the discount
                ' cell is always "0".
                builder &= "<td><label style='width:110px; text-align:right;'>" & totalItemUnits.ToString("#,###,###,###0.00") & "</label><br><label style='width:100%;text-align:left'>" & "Pack " & WebUtility.HtmlEncode(row("Pack").ToString) & " Wet" & "</label></td>"
                builder &= "<td style='text-align:left;'>EA</td>"
                builder &= "<td style='text-align:right;width:040px'>" & itemPriceReal.ToString("$#,###,###,###0.000") & "</td>"
                builder &= "<td style='text-align:right;'>0</td>"
                ' The extended price uses a three-decimal pattern, so 90 prints as "$90.000". The
                ' "$" is literal text in the pattern, not the culture's currency symbol.
                builder &= "<td style='text-align:right;width:100px'>" & itemPrice.ToString("$#,###,###,###0.000") & "</td>"
                builder &= "</tr>"
            End If

        Next

        builder &= "</table>"

        ' The totals row prints, in order, the sum of Boxes, the sum of Boxes × Pack with two
        ' decimals, and the sum of extended prices. For example, lines (3, 2.5, 12) and (2, 4, 6)
        ' give 5, "48.00" and "$138.000".
        builder &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        builder &= "<tr style='font-size:8pt;'>"
        builder &= "<td></td>"
        builder &= "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        builder &= "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalCubic.ToString("#,###,###,###0") & "</b></td>"
        builder &= "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalBoxes.ToString("#,###,###,###0.00") & "</b></td>"
        builder &= "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        builder &= "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalItems.ToString("$#,###,###,###0.000") & "</b></td>"
        builder &= "</tr>"

        builder &= "</table>"

        ' This runs after the whole document exists, so a single Replace covers the logo tag;
        ' LoadImageLogo's result is inserted as-is between the img id and the runat attribute.
        logoSRC = LoadImageLogo(logo)

        'replace <src> with image src
        builder = builder.Replace("<src>", logoSRC)

        Return builder
    End Function

    ''' <summary>
    ''' Builds the invoice variant from the same sources as the first method, but without GetOrder,
    ''' so no comments appear. The title is INVOICE, a missing IntegrationOrderNumber gives an empty
    ''' invoice number, the header gains an account row, and the Bill To box shows the company
    ''' state. A category line precedes the terms, and the quantity column shows only the pack size.
    ''' No return type is declared, so callers receive the string typed as Object.
    ''' </summary>
    Public Function GetSingleBillOfLadingZennotorDSDHTMLString(OrderId As Integer, CompanyId As Integer, ImageIndex As Integer)
        Dim dataManagerCompanies As DataManagerCompanies = New DataManagerCompanies(Me.TokenValue)
        Dim dataManagerSales As DataManagerSales = New DataManagerSales(Me.TokenValue)
        Dim dataManagerCustomers As DataManagerCustomers = New DataManagerCustomers(Me.TokenValue)


        Dim builder As String
        ' As in the first method, the header fields and both addresses come from the first order
        ' line; with no lines they stay empty and the totals print zero.
        Dim dtLines As DataTable = dataManagerSales.GetOrderLines(OrderId)
        Dim poNumber As String
        Dim shipAddress As New DataManagerCompanies.Address, billAddress As New DataManagerCompanies.Address
        Dim integrationOrderId As String, dateOrder As Date
        If dtLines.Rows.Count > 0 Then
            Dim row As DataRow = dtLines.Rows(0)
            poNumber = row("PONumber").ToString
            shipAddress = dataManagerCustomers.GetShippingAddress(row("CustomerId"))
            billAddress = dataManagerCustomers.GetBillingAddress(row("CustomerId"))
            If row("IntegrationOrderNumber") IsNot System.DBNull.Value Then
                integrationOrderId = row("IntegrationOrderNumber").ToString
            Else
                ' There is no zero-padded fallback here, unlike the first method, so the
                ' INVOICE/ORDER # cell is then empty.
                integrationOrderId = ""
            End If

            dateOrder = System.DateTime.Parse(row("DueDate")).ToString("MM/dd/yyyy")
        End If

        'variables
        Dim logoSRC As String
        Dim itemPrice, totalItems As Double
        Dim totalCubic, totalBoxes, boxes, totalItemUnits As Int32


        Dim logo As String
        Dim dtCompany As DataManagerCompanies.Address
        logo = dataManagerCompanies.GetCompanyLogo(CompanyId)


        dtCompany = dataManagerCompanies.GetCompanyAddress(CompanyId)

        builder &= "<br><br>"
        builder &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        builder &= "<tr>"
        builder &= "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' Uses the same "<src>" marker and ImageIndex-based id as the first method, and the marker
        ' is filled by the Replace at the end.
        builder &= "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"
        builder &= "</td>"
        builder &= "<td style='font-weight:bold;text-align:center'>INVOICE</td>"
        builder &= "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        builder &= "<td style='width:100px;'>" & dateOrder & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        ' Values are HtmlEncoded as in the first method, which keeps "<src>" unique to the img
        ' tag.
        builder &= "<td style='text-align:center;vertical-align:bottom'>" & WebUtility.HtmlEncode(dtCompany.Name) & "</td>"
        builder &= "<td><b>P.O#:</b></td>"
        builder &= "<td>" & WebUtility.HtmlEncode(poNumber) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td style='text-align:center;vertical-align:middle'>" & WebUtility.HtmlEncode(dtCompany.Street) & ", " & WebUtility.HtmlEncode(dtCompany.City) & " " & WebUtility.HtmlEncode(dtCompany.State) & " " & WebUtility.HtmlEncode(dtCompany.ZipCode) & "</td>"
        builder &= "<td><b>INVOICE/ORDER #:</b></td>"
        builder &= "<td>" & WebUtility.HtmlEncode(integrationOrderId) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td style='text-align:center;vertical-align:top'>" & WebUtility.HtmlEncode(dtCompany.Phone) & "</td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"
        builder &= "<tr>"
        ' The account and BDR text is fixed, identical for every order and company.
        builder &= "<td style='text-align:right;vertical-align:top;;font-size:8pt'>" & "Account #008781 " & " - " & " BDR #701" & "</td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"


        builder &= "</table><br />"

        builder &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        builder &= "<tr>"
        builder &= "<td style='width:50%;text-align:center'>"

        builder &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        builder &= "<tr>"
        builder &= "<td><b>Bill To:</b></td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(billAddress.Name) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(billAddress.Street) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(billAddress.City) & ", " & WebUtility.HtmlEncode(billAddress.StateCode) & " " & WebUtility.HtmlEncode(billAddress.ZipCode) & "</td>"
        builder &= "</tr>"
        builder &= "<tr>"
        ' This row shows the company's State, where the first method shows the company's phone.
        builder &= "<td style='text-align:center;vertical-align:top'>" & WebUtility.HtmlEncode(dtCompany.State) & "</td>"
        builder &= "<td></td>"
        builder &= "<td></td>"
        builder &= "</tr>"


        builder &= "</table>"

        builder &= "</td>"
        builder &= "<td style='width:50%;text-align:center'>"

        builder &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        builder &= "<tr>"
        builder &= "<td><b>Ship To:</b></td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(shipAddress.Name) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(shipAddress.Street) & "</td>"
        builder &= "</tr>"

        builder &= "<tr>"
        builder &= "<td>" & WebUtility.HtmlEncode(shipAddress.City) & ", " & WebUtility.HtmlEncode(shipAddress.StateCode) & " " & WebUtility.HtmlEncode(shipAddress.ZipCode) & "</td>"
        builder &= "</tr>"

        builder &= "</table>"

        builder &= "</td>"
        builder &= "</tr>"
        builder &= "</table><br>"

        ' The category line is fixed text, the same on every invoice.
        builder &= "<table>"
        builder &= "<tr style='text-align:left;font-size:8pt;'>"
        builder &= "<td style='width:100%'>" & "FRESH CUT FLOWERS - FLORAL/85 - 22" & "</td>"
        builder &= "</tr>"
        builder &= "</table><br>"
        builder &= "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"

        builder &= "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        builder &= "<td style='width:15%'>CUSTOMER No.</td>"
        builder &= "<td style='width:40%'>TERMS/SHIP VIA</td>"
        builder &= "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        builder &= "</tr>"


        builder &= "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' Uses the same fixed customer number and terms as the first method; only the ship-to name
        ' varies.
        builder &= "<td style='text-align:left;background:white;'>000000038501</td>"
        builder &= "<td style='text-align:left;background:white;'>Net 30<br />Kendal Truck </td>"
        builder &= "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & WebUtility.HtmlEncode(shipAddress.Name) & "</label></td>"
        builder &= "</tr>"
        builder &= "</table>"

        builder &= "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        builder &= "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        builder &= "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        builder &= "<td>UPC</td>"
        builder &= "<td style='width:040px'>BOXES</td>"
        builder &= "<td style='width:110px'>QUANTITY</td>"
        builder &= "<td style='width:020px'>UM</td>"
        builder &= "<td style='width:040px'>UNIT<br>PRICE</td>"
        builder &= "<td style='width:020px'>DIS </td>"
        builder &= "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        builder &= "</tr>"

        ' The per-line arithmetic matches the first method: Boxes 3, Price 2.5 and Pack 12 give an
        ' extended price of 90 and add 3 to totalCubic and 36 to totalBoxes.
        For Each row As DataRow In dtLines.Rows
            'build line
            'upc, qty, unit, price, dis, vat, ext price
            Dim upc As String
            upc = dataManagerSales.GetUPCFromOrderLine(row("LineId"), True)

            boxes = Int32.Parse(row("Boxes"))
            itemPrice = Double.Parse(row("Boxes")) * Double.Parse(row("Price")) * Double.Parse(row("Pack"))
            totalItemUnits = Int32.Parse(row("Boxes")) * Int32.Parse(row("Pack"))

            totalItems += itemPrice
            totalBoxes += totalItemUnits
            totalCubic += boxes


            ' Applies the same zero-box skip; hidden lines still add zero to every total.
            If Int32.Parse(boxes) <> 0 Then
                builder &= "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
                If row("Slot") IsNot System.DBNull.Value Then
                    'Slot + Description
                    builder &= "<td>" & WebUtility.HtmlEncode(row("Slot").ToString) & "<br>" & "<label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & WebUtility.HtmlEncode(row("Name").ToString) & "</label>" & "</td>"
                Else
                    'Slot + Description
                    builder &= "<td>" & "<br>" & "<label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & WebUtility.HtmlEncode(row("Name").ToString) & "</label>" & "</td>"
                End If

                Dim itemPriceReal As Decimal = row("Price")
                'upc, qty, unit, price, dis, vat, ext price
                builder &= "<td>" & WebUtility.HtmlEncode(upc) & "</td>"
                builder &= "<td><label style='width:040px; text-align:right;'>" & boxes.ToString("#,###,###,###0") & "</label><br></td>"
                ' Unlike the first method, the quantity cell holds only "Pack n Wet". The Boxes ×
                ' Pack figure is summed into totalBoxes but is not printed per line.
                builder &= "<td><label style='width:110px; text-align:right;'>" & "<label style='width:100%;text-align:left'>" & "Pack " & WebUtility.HtmlEncode(row("Pack").ToString) & " Wet" & "</label></td>"
                builder &= "<td style='text-align:left;'>EA</td>"
                builder &= "<td style='text-align:right;width:040px'>" & itemPriceReal.ToString("$#,###,###,###0.000") & "</td>"
                builder &= "<td style='text-align:right;'>0</td>"
                builder &= "<td style='text-align:right;width:100px'>" & itemPrice.ToString("$#,###,###,###0.000") & "</td>"
                builder &= "</tr>"
            End If

        Next

        builder &= "</table>"

        builder &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        builder &= "<tr style='font-size:8pt;'>"
        builder &= "<td></td>"
        builder &= "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        builder &= "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalCubic.ToString("#,###,###,###0") & "</b></td>"
        ' totalBoxes is printed without decimals here, so 48 shows as "48" rather than "48.00".
        builder &= "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalBoxes.ToString("#,###,###,###0") & "</b></td>"
        builder &= "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        builder &= "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & totalItems.ToString("$#,###,###,###0.000") & "</b></td>"
        builder &= "</tr>"

        builder &= "</table>"

        ' The logo source is resolved last, and the Replace below fills every "<src>" in the
        ' finished string.
        logoSRC = LoadImageLogo(logo)

        'replace <src> with image src
        builder = builder.Replace("<src>", logoSRC)

        Return builder
    End Function


#End Region
End Class
