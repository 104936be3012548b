' Builds printable order acknowledgment pages as HTML strings for one order, in two variants with
' the same layout: a header with the company logo and address, bill-to and ship-to boxes, a terms
' and shipping strip, one row per order line, and a totals footer. Each function reads the order
' lines through DataManagerSales, the customer addresses through DataManagerCustomers, and the
' issuing company's logo and address through DataManagerCompanies, all built with the inherited
' ApplicationKey. The first order line supplies the header fields, and every line feeds the
' running totals. The markup is built by string concatenation, and a <src> token in the logo tag
' is replaced with the LoadImageLogo output only after the whole page is built. The second variant
' takes its order number differently, can add a vendor line, prints the UPC as plain text and ends
' with a signature row.
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.DataAccess
Imports System.Web
Imports System.Data.OleDb

Imports JalriNo.DataAccess.Datasets.DataAccessCustomers

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns the first variant's page for OrderId, using CompanyId for the issuing company;
    ''' ImageIndex is used only in the logo tag's id. Header fields come from the first order line.
    ''' With no lines, PONumber, order and dtDate stay Nothing and print as empty text, and the two
    ''' customer addresses keep the blank instances created below.
    ''' </summary>
    Public Function GetSingleBillOfLadingSafewayHTMLString(ByVal OrderId As Integer, ByVal CompanyId As Integer, ByVal ImageIndex As Integer) As String
        Dim dataMgrSales As New DataManagerSales(ApplicationKey)
        Dim dataMgrCustomers As New DataManagerCustomers(ApplicationKey)
        Dim dataMgrCompanies As New DataManagerCompanies(ApplicationKey)

        Dim result As String = ""
        Dim dt As New DataTable
        Dim row As DataRow
        Dim PONumber As String

        ' Shipping and billing start as new, empty Address objects so the page can still be
        ' rendered when the order has no lines; the company address is always fetched further
        ' down.
        Dim CompanyAddress As DataManagerCompanies.Address = Nothing
        Dim ShippingAddress As DataManagerCompanies.Address = New DataManagerCompanies.Address
        Dim BillingAddress As DataManagerCompanies.Address = New DataManagerCompanies.Address

        Dim order As String
        Dim dtDate As String

        ' Order-level columns (PONumber, CustomerId, IntegrationOrderNumber, DueDate) are read
        ' from the first row only, while line columns (LineId, Boxes, Price, Pack, Slot, Name) are
        ' read from every row in the loop below.
        dt = dataMgrSales.GetOrderLines(OrderId)
        If dt.Rows.Count > 0 Then
            row = dt.Rows(0)
            PONumber = row("PONumber").ToString

            ShippingAddress = dataMgrCustomers.GetShippingAddress(row("CustomerId"))
            BillingAddress = dataMgrCustomers.GetBillingAddress(row("CustomerId"))

            ' An integration order number, when present, is printed in place of the internal order
            ' id.
            If Not row("IntegrationOrderNumber") Is DBNull.Value Then
                order = row("IntegrationOrderNumber").ToString
            Else
                ' Pads to at least six digits: 42 becomes 000042, while 1234567 stays 1234567.
                order = OrderId.ToString("#000000")
            End If

            ' The ORDER DATE cell prints only the date, as MM/dd/yyyy.
            dtDate = DateTime.Parse(row("DueDate")).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Amount, Quantity and Boxes are overwritten for each line, while Total, TotalQuantity and
        ' TotalUnits start at zero and accumulate across all lines for the footer.
        Dim Amount As Double
        Dim TotalUnits As Integer = 0
        Dim TotalQuantity As Integer = 0
        Dim Quantity As Integer
        Dim Boxes As Integer
        Dim UPCLabel As String
        Dim Total As Double = 0
        Dim LogoCompany As String

        ' The logo value is only handed to LoadImageLogo at the very end; CompanyAddress fills the
        ' left-hand column of the header.
        LogoCompany = dataMgrCompanies.GetCompanyLogo(CompanyId)
        CompanyAddress = dataMgrCompanies.GetCompanyAddress(CompanyId)

        result = ""
        result &= "<br><br>"

        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'HEADER
        result &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"

        result &= "<tr>"
        result &= "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' <src> is a placeholder token, not a real attribute, and is replaced once the markup is
        ' complete. The id carries ImageIndex, so an index of 2 yields imgLogo2.
        result &= "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"
        result &= "</td>"
        result &= "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        result &= "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        result &= "<td style='width:100px;'>" & dtDate & "</td>"
        result &= "</tr>"

        result &= "<tr>"
        ' Database text is passed through HtmlEncode, which turns < into &lt;, so encoded values
        ' can never supply the literal <src> token the final Replace searches for.
        result &= "<td style='text-align:center;vertical-align:bottom'>" & HttpUtility.HtmlEncode(CompanyAddress.Name) & "</td>"
        result &= "<td><b>P.O#:</b></td>"
        result &= "<td>" & HttpUtility.HtmlEncode(PONumber) & "</td>"
        result &= "</tr>"

        result &= "<tr>"
        result &= "<td style='text-align:center;vertical-align:middle'>" & HttpUtility.HtmlEncode(CompanyAddress.Street) & ", " & HttpUtility.HtmlEncode(CompanyAddress.City) & " " & HttpUtility.HtmlEncode(CompanyAddress.State) & " " & HttpUtility.HtmlEncode(CompanyAddress.ZipCode) & "</td>"
        result &= "<td><b>INVOICE/ORDER #:</b></td>"
        result &= "<td>" & HttpUtility.HtmlEncode(order) & "</td>"
        result &= "</tr>"

        result &= "<tr>"
        ' The company state is printed again on a row of its own, below the full address line.
        result &= "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(CompanyAddress.State) & "</td>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "</tr>"

        ' Two empty rows push the phone number further down the left column.
        result &= "<tr>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "</tr>"

        result &= "<tr>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "</tr>"

        result &= "<tr>"
        result &= "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(CompanyAddress.Phone) & "</td>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "</tr>"
        result &= "</table><br />"

        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'BILLING
        result &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        ' Two fixed-size boxes sit side by side, bill-to on the left and ship-to on the right.
        ' Customer addresses print StateCode, whereas the company header prints State.
        result &= "<tr>"
        result &= "<td style='width:50%;text-align:center'>"
        result &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        result &= "<tr>"
        result &= "<td><b>Bill To:</b></td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(BillingAddress.Name) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(BillingAddress.Street) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(BillingAddress.City) & ", " & HttpUtility.HtmlEncode(BillingAddress.StateCode) & " " & HttpUtility.HtmlEncode(BillingAddress.ZipCode) & "</td>"
        result &= "</tr>"
        result &= "</table>"
        result &= "</td>"
        result &= "<td style='width:50%;text-align:center'>"
        result &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        result &= "<tr>"
        result &= "<td><b>Ship To:</b></td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(ShippingAddress.Name) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(ShippingAddress.Street) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(ShippingAddress.City) & ", " & HttpUtility.HtmlEncode(ShippingAddress.StateCode) & " " & HttpUtility.HtmlEncode(ShippingAddress.ZipCode) & "</td>"
        result &= "</tr>"
        result &= "</table>"
        result &= "</td>"
        result &= "</tr>"
        result &= "</table><br>"


        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'SHIPPING
        result &= "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        result &= "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        result &= "<td style='width:15%'>CUSTOMER No.</td>"
        result &= "<td style='width:35%'>TERMS/SHIP VIA</td>"
        result &= "<td style='width:10%'>FRT/SHP DTE</td>"
        result &= "<td style='width:40%'>SHIPPING INSTRUCTIONS</td>"
        result &= "</tr>"

        result &= "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' The customer number, the terms and carrier, and the freight/ship date cell are fixed
        ' text, the same for every order. Only the shipping instruction depends on the order,
        ' through the ship-to name.
        result &= "<td style='text-align:left;background:white;'>000000038501</td>"
        result &= "<td style='text-align:left;background:white;'>Net 30<br />Torvovio Truck </td>"
        result &= "<td style='text-align:center;background:white;'>05/14/08</td>"
        ' The label keeps the instruction on one line and clips overflow with an ellipsis instead
        ' of making the row taller.
        result &= "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & HttpUtility.HtmlEncode(ShippingAddress.Name) & "</label></td>"
        result &= "</tr>"
        result &= "</table>"

        result &= "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        result &= "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"

        ' Eight header columns, matched one for one by the eight cells that each visible line
        ' emits below.
        result &= "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        result &= "<td>UPC</td>"
        result &= "<td style='width:040px'>BOXES</td>"
        result &= "<td style='width:110px'>QUANTITY</td>"
        result &= "<td style='width:020px'>UM</td>"
        result &= "<td style='width:040px'>UNIT<br>PRICE</td>"
        result &= "<td style='width:020px'>DIS </td>"
        result &= "<td style='width:100px'>EXTENDED<br>PRICE</td>"

        result &= "</tr>"

        ' Reuses the row variable from the header step. Each line is valued as Boxes times Price
        ' times Pack: Boxes 3, Pack 12 and Price 0.5 give Quantity 36 and Amount 18, shown as
        ' 36.00 and $18.000.
        For Each row In dt.Rows
            ' The returned label is inserted into the page later without HTML encoding.
            UPCLabel = dataMgrSales.GetUPCFromOrderLine(row("LineId"), True)
            Boxes = Integer.Parse(row("Boxes"))
            ' Boxes, Price and Pack are converted to text and parsed, so a null or non-numeric
            ' value throws. Quantity goes through Int32.Parse and needs whole numbers in Boxes and
            ' Pack, while Amount uses Double.Parse and accepts fractions.
            Amount = Double.Parse(row("Boxes")) * Double.Parse(row("Price")) * Double.Parse(row("Pack"))
            Quantity = Int32.Parse(row("Boxes")) * Int32.Parse(row("Pack"))
            ' Totals are added before the zero check. A line with zero boxes adds zero to all
            ' three totals, so hiding it leaves the footer unchanged.
            Total += Amount
            TotalQuantity += Quantity
            TotalUnits += Boxes
            ' Lines with zero boxes are left off the page entirely.
            If Int32.Parse(Boxes) <> 0 Then
                result &= "<tr style='font-size:8pt;height:70px; background-color:white; vertical-align:middle;'>"
                ' Without a slot, the cell still starts with a line break, so the product name
                ' stays on the second line just as it does when a slot is shown.
                If Not IsDBNull(row("Slot")) Then
                    result &= "<td>" & HttpUtility.HtmlEncode(row("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(row("Name").ToString) & "</label></td>"
                Else
                    result &= "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(row("Name").ToString) & "</label></td>"
                End If

                ' Price is read separately as a Decimal for display, while Amount keeps the Double
                ' product computed above.
                Dim Price As Decimal = CDec(row("Price"))

                ' The UPC text is wrapped in a font tag with a fixed face at 15pt, inside a
                ' centred cell.
                result &= "<td style='text-align:center; font-size:15pt;'><font face='IDAutomationUPCEANS'>" & UPCLabel & "</font></td>"
                ' The pattern adds thousands separators and always shows at least one digit: 1234
                ' prints as 1,234 and 0 as 0.
                result &= "<td><label style='width:040px; text-align:right;'>" & Boxes.ToString("#,###,###,###0") & "</label><br></td>"
                ' Quantity is an Integer but is formatted with two decimals, so 36 prints as
                ' 36.00; the pack size is printed beneath it.
                result &= "<td><label style='width:110px; text-align:right;'>" & Quantity.ToString("#,###,###,###0.00") & "</label><br><label style='width:100%;text-align:left'>Pack " & HttpUtility.HtmlEncode(row("Pack").ToString) & " Wet</label></td>"
                result &= "<td style='text-align:left;'>EA</td>"
                ' Money cells use three decimals: a price of 0.5 prints as $0.500.
                result &= "<td style='text-align:right;width:040px'>" & Price.ToString("$#,###,###,###0.000") & "</td>"
                ' The discount column always prints 0.
                result &= "<td style='text-align:right;'>0</td>"
                result &= "<td style='text-align:right;width:100px'>" & Amount.ToString("$#,###,###,###0.000") & "</td>"
                result &= "</tr>"
            End If
        Next
        result &= "</table>"

        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'FOOTER
        result &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        result &= "<tr style='font-size:8pt;'>"
        result &= "<td></td>"
        result &= "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        ' The footer cells are sized to sit under the BOXES, QUANTITY and EXTENDED PRICE columns.
        ' TotalUnits sums boxes, not pack units.
        result &= "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalUnits.ToString("#,###,###,###0") & "</b></td>"
        result &= "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalQuantity.ToString("#,###,###,###0.00") & "</b></td>"
        result &= "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        result &= "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & Total.ToString("$#,###,###,###0.000") & "</b></td>"
        result &= "</tr>"
        result &= "</table>"

        ' Runs last so the logo markup goes into the finished string. Replace swaps every
        ' occurrence of <src>, and encoded database text cannot produce one.
        Dim imageStr As String = LoadImageLogo(LogoCompany)
        result = result.Replace("<src>", imageStr)
        '////////////////////////////////////////////////////////////////////////////////////////////////////////

        Return result
    End Function

    ''' <summary>
    ''' Returns the second variant for the same inputs. Unlike the first, ShippingAddress starts as
    ''' Nothing, so the order must have at least one line or reading its fields below raises a
    ''' NullReferenceException.
    ''' </summary>
    Public Function GetSingleBillOfLadingAlbertsonHTMLString(ByVal OrderId As Integer, ByVal CompanyId As Integer, ByVal ImageIndex As Integer) As String
        Dim dataMgrSales As New DataManagerSales(ApplicationKey)
        Dim dataMgrCustomers As New DataManagerCustomers(ApplicationKey)
        Dim dataMgrCompanies As New DataManagerCompanies(ApplicationKey)

        Dim result As String = ""
        Dim dt As New DataTable
        Dim row As DataRow
        Dim PONumber As String

        Dim CompanyAddress As DataManagerCompanies.Address = Nothing
        Dim ShippingAddress As DataManagerCompanies.Address = Nothing
        Dim BillingAddress As DataManagerCompanies.Address = New DataManagerCompanies.Address

        Dim order As String
        Dim dtDate As String

        dt = dataMgrSales.GetOrderLines(OrderId)
        If dt.Rows.Count > 0 Then
            row = dt.Rows(0)
            PONumber = row("PONumber").ToString

            ShippingAddress = dataMgrCustomers.GetShippingAddress(row("CustomerId"))
            BillingAddress = dataMgrCustomers.GetBillingAddress(row("CustomerId"))

            ' IntegrationOrderNumber is not consulted here; the padded OrderId is always printed,
            ' so 42 prints as 000042.
            order = OrderId.ToString("#000000")

            ' DueDate is turned into text, parsed with DateTime.Parse under the current culture,
            ' and printed as MM/dd/yyyy in the invariant culture.
            dtDate = DateTime.Parse(row("DueDate")).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If

        Dim Amount As Double
        Dim TotalUnits As Integer = 0
        Dim TotalQuantity As Integer = 0
        Dim Quantity As Integer
        Dim Boxes As Integer
        Dim UPCLabel As String
        Dim Total As Double = 0
        Dim LogoCompany As String

        LogoCompany = dataMgrCompanies.GetCompanyLogo(CompanyId)
        CompanyAddress = dataMgrCompanies.GetCompanyAddress(CompanyId)

        ' result already starts as an empty string, so the page is appended straight onto it.
        result &= "<br><br>"

        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'HEADER
        result &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"

        result &= "<tr>"
        result &= "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' Same placeholder scheme as the first variant: the id embeds ImageIndex and <src> is
        ' replaced at the end.
        result &= "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"
        result &= "</td>"
        result &= "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        result &= "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        result &= "<td style='width:100px;'>" & dtDate & "</td>"
        result &= "</tr>"

        result &= "<tr>"
        result &= "<td style='text-align:center;vertical-align:bottom'>" & HttpUtility.HtmlEncode(CompanyAddress.Name) & "</td>"
        result &= "<td><b>P.O#:</b></td>"
        result &= "<td>" & HttpUtility.HtmlEncode(PONumber) & "</td>"
        result &= "</tr>"

        result &= "<tr>"
        result &= "<td style='text-align:center;vertical-align:middle'>" & HttpUtility.HtmlEncode(CompanyAddress.Street) & ", " & HttpUtility.HtmlEncode(CompanyAddress.City) & " " & HttpUtility.HtmlEncode(CompanyAddress.State) & " " & HttpUtility.HtmlEncode(CompanyAddress.ZipCode) & "</td>"
        result &= "<td><b>INVOICE/ORDER #:</b></td>"
        result &= "<td>" & HttpUtility.HtmlEncode(order) & "</td>"
        result &= "</tr>"

        ' Both branches emit exactly two rows, so the header keeps the same height. For one
        ' specific company name, compared after trimming surrounding spaces, the first of those
        ' rows is a fixed vendor number line and the state moves down a row.
        If CompanyAddress.Name.Trim = "Torvovio North Bouquet Co." Then
            result &= "<tr>"
            result &= "<td style='text-align:center;vertical-align:top'>Vendor DSD# 1100852</td>"
            result &= "<td></td>"
            result &= "<td></td>"
            result &= "</tr>"
            result &= "<tr>"
            result &= "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(CompanyAddress.State) & "</td>"
            result &= "<td></td>"
            result &= "<td></td>"
            result &= "</tr>"
        Else
            ' For every other company, the state comes first and is followed by an empty spacer
            ' row.
            result &= "<tr>"
            result &= "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(CompanyAddress.State) & "</td>"
            result &= "<td></td>"
            result &= "<td></td>"
            result &= "</tr>"

            result &= "<tr>"
            result &= "<td></td>"
            result &= "<td></td>"
            result &= "<td></td>"
            result &= "</tr>"
        End If

        ' The phone row closes the header in both branches.
        result &= "<tr>"
        result &= "<td style='text-align:center;vertical-align:top'>" & HttpUtility.HtmlEncode(CompanyAddress.Phone) & "</td>"
        result &= "<td></td>"
        result &= "<td></td>"
        result &= "</tr>"
        result &= "</table><br />"

        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'BILLING
        result &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        ' The bill-to and ship-to boxes are laid out exactly as in the first variant.
        result &= "<tr>"
        result &= "<td style='width:50%;text-align:center'>"
        result &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        result &= "<tr>"
        result &= "<td><b>Bill To:</b></td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(BillingAddress.Name) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(BillingAddress.Street) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(BillingAddress.City) & ", " & HttpUtility.HtmlEncode(BillingAddress.StateCode) & " " & HttpUtility.HtmlEncode(BillingAddress.ZipCode) & "</td>"
        result &= "</tr>"
        result &= "</table>"
        result &= "</td>"
        result &= "<td style='width:50%;text-align:center'>"
        result &= "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        result &= "<tr>"
        result &= "<td><b>Ship To:</b></td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(ShippingAddress.Name) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(ShippingAddress.Street) & "</td>"
        result &= "</tr>"
        result &= "<tr>"
        result &= "<td>" & HttpUtility.HtmlEncode(ShippingAddress.City) & ", " & HttpUtility.HtmlEncode(ShippingAddress.StateCode) & " " & HttpUtility.HtmlEncode(ShippingAddress.ZipCode) & "</td>"
        result &= "</tr>"
        result &= "</table>"
        result &= "</td>"
        result &= "</tr>"
        result &= "</table><br>"


        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'SHIPPING
        result &= "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        ' Three columns at 15, 45 and 40 percent; this variant has no freight/ship date column.
        result &= "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        result &= "<td style='width:15%'>CUSTOMER No.</td>"
        result &= "<td style='width:45%'>TERMS/SHIP VIA</td>"
        result &= "<td style='width:40%'>SHIPPING INSTRUCTIONS</td>"
        result &= "</tr>"

        result &= "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' The customer number and the terms and carrier are fixed text here as well.
        result &= "<td style='text-align:left;background:white;'>000000038501</td>"
        result &= "<td style='text-align:left;background:white;'>Net 30<br />Torvovio Truck </td>"
        result &= "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & HttpUtility.HtmlEncode(ShippingAddress.Name) & "</label></td>"
        result &= "</tr>"
        result &= "</table>"

        result &= "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        result &= "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"

        result &= "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        result &= "<td>UPC</td>"
        ' This column is headed UNITS but shows the Boxes value, and the footer sums the same
        ' value.
        result &= "<td style='width:040px'>UNITS</td>"
        result &= "<td style='width:110px'>QUANTITY</td>"
        result &= "<td style='width:020px'>UM</td>"
        result &= "<td style='width:040px'>UNIT<br>PRICE</td>"
        result &= "<td style='width:020px'>DIS </td>"
        result &= "<td style='width:100px'>EXTENDED<br>PRICE</td>"

        result &= "</tr>"

        ' Each line is valued the same way as in the first variant, as Boxes times Price times
        ' Pack.
        For Each row In dt.Rows
            UPCLabel = dataMgrSales.GetUPCFromOrderLine(row("LineId"), True)
            UPCLabel = dataMgrSales.GetUPCFromOrderLine(row("LineId"), True)
            Boxes = Integer.Parse(row("Boxes"))
            Amount = Double.Parse(row("Boxes")) * Double.Parse(row("Price")) * Double.Parse(row("Pack"))
            Quantity = Int32.Parse(row("Boxes")) * Int32.Parse(row("Pack"))
            Total += Amount
            TotalQuantity += Quantity
            TotalUnits += Boxes
            ' Lines with zero boxes are skipped for display; they still add zero to the totals.
            If Int32.Parse(Boxes) <> 0 Then
                result &= "<tr style='font-size:8pt;height:70px; background-color:white; vertical-align:middle;'>"
                If Not IsDBNull(row("Slot")) Then
                    result &= "<td>" & HttpUtility.HtmlEncode(row("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(row("Name").ToString) & "</label></td>"
                Else
                    result &= "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & HttpUtility.HtmlEncode(row("Name").ToString) & "</label></td>"
                End If

                Dim Price As Decimal = CDec(row("Price"))

                ' The UPC label goes in as plain cell text, with no font wrapper and no HTML
                ' encoding.
                result &= "<td>" & UPCLabel & "</td>"
                result &= "<td><label style='width:040px; text-align:right;'>" & Boxes.ToString("#,###,###,###0") & "</label><br></td>"
                ' Quantity prints with two decimals and, unlike the first variant, without the
                ' pack-size note.
                result &= "<td><label style='width:110px; text-align:right;'>" & Quantity.ToString("#,###,###,###0.00") & "</label></td>"
                result &= "<td style='text-align:left;'>EA</td>"
                result &= "<td style='text-align:right;width:040px'>" & Price.ToString("$#,###,###,###0.000") & "</td>"
                result &= "<td style='text-align:right;'>0</td>"
                result &= "<td style='text-align:right;width:100px'>" & Amount.ToString("$#,###,###,###0.000") & "</td>"
                result &= "</tr>"
            End If
        Next
        result &= "</table>"

        '////////////////////////////////////////////////////////////////////////////////////////////////////////
        'FOOTER
        result &= "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        result &= "<tr style='font-size:8pt;'>"
        result &= "<td></td>"
        result &= "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        ' Totals use the same formats as the line cells, so a total of 1234 boxes prints as 1,234.
        result &= "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalUnits.ToString("#,###,###,###0") & "</b></td>"
        result &= "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalQuantity.ToString("#,###,###,###0.00") & "</b></td>"
        result &= "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        result &= "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & Total.ToString("$#,###,###,###0.000") & "</b></td>"
        result &= "</tr>"
        ' An extra row adds vertical space with stacked line breaks, then a signature caption and
        ' a blank line spanning two columns.
        result &= " <tr valign='bottom' style='font-size:8pt;'>"
        result &= "<td> <br> <br> <br><br><br><b>Signature:</b></td>"
        result &= "<td colspan='2'>_____________________________________________</td>"
        result &= "</tr>"
        result &= "</table>"


        ' The logo replacement again runs only after the footer is appended, so the whole page is
        ' searched for the token.
        Dim imageStr As String = LoadImageLogo(LogoCompany)
        result = result.Replace("<src>", imageStr)
        '////////////////////////////////////////////////////////////////////////////////////////////////////

        Return result
    End Function

End Class
