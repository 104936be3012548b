' Builds printable HTML for a store order: an order acknowledgment in the FTD function and an
' invoice in the DSD function. Each function reads the order's lines through DataManagerSales and
' takes the PO, due date and customer addresses from the first line. It fetches the company's logo
' and address through DataManagerCompanies. It then concatenates a header table, Bill To and Ship
' To boxes, a terms table, one row for each line with nonzero boxes, and a totals row. The logo
' goes in last: an "<src>" placeholder in the img tag is replaced with the text from
' LoadImageLogo. The two functions share only AppUser, which each passes to its own new manager
' instances.
Imports System.Net
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools.TextHandler
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Datasets.SBOUInventory

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' StoreOrderId selects the lines, OrderId is used only to read the order's Comments, CompanyId
    ''' selects the logo and company address, and ImageIndex only shapes the logo element's id. The
    ''' result is a bare HTML fragment with no page wrapper.
    ''' </summary>
    Public Function GetMultiBillOfLadingZennotorFTD2HTMLString(StoreOrderId As Integer, CompanyId As Integer, OrderId As Integer, ImageIndex As Integer) As String
        Dim ManagerCompanies As New DataManagerCompanies(AppUser)
        Dim ManagerSales As New DataManagerSales(AppUser)
        Dim ManagerCustomers As New DataManagerCustomers(AppUser)
        Dim HTML As String
        Dim dtStoreOrderLines As DataTable
        Dim dtOrder As DataTable
        Dim comments As String
        Dim row As DataRow
        Dim row2 As DataRow
        ' strPO is printed as the P.O# value, while PONumber is printed as the INVOICE/ORDER #
        ' value.
        Dim strPO As String
        Dim PONumber As String
        ' Both addresses start as empty instances, so the address cells can still be built when
        ' the order has no lines and the lookups below are skipped.
        Dim customerShippingAddress As New DataManagerCompanies.Address
        Dim customerBillingAddress As New DataManagerCompanies.Address
        dtStoreOrderLines = ManagerSales.GetStoreOrderLines(StoreOrderId)
        ' GetOrder's result is indexed at Rows(0) with no count check, so it must return at least
        ' one row or the indexer throws.
        dtOrder = ManagerSales.GetOrder(OrderId)

        ' A DBNull comment leaves comments unassigned, so it stays Nothing when passed to
        ' EncodeHtmlText.
        If Not dtOrder.Rows(0)("Comments") Is DBNull.Value Then
            comments = dtOrder.Rows(0)("Comments")
        End If
        Dim dateOrder As Date
        ' Header values come only from the first line; later lines are never consulted for PO,
        ' customer or due date. With no lines, strPO, PONumber and dateOrder keep their defaults,
        ' and the line table below gets no rows.
        If (dtStoreOrderLines.Rows.Count > 0) Then
            row = dtStoreOrderLines.Rows(0)
            strPO = row("PONumber").ToString()
            ' In this variant both the shipping and the billing address are looked up by the
            ' line's CustomerId.
            customerShippingAddress = ManagerCustomers.GetShippingAddress(row("CustomerId"))
            customerBillingAddress = ManagerCustomers.GetBillingAddress(row("CustomerId"))
            If Not row("IntegrationOrderNumber") Is DBNull.Value Then
                PONumber = row("IntegrationOrderNumber").ToString()
            Else
                ' With no integration number, the store order id is padded to at least six digits:
                ' 42 gives "000042", and 1234567 stays "1234567".
                PONumber = StoreOrderId.ToString("#000000")
            End If
            ' DueDate is turned into text and parsed again under the current culture; .Date drops
            ' the time part. A DBNull DueDate makes CStr throw before Parse runs.
            dateOrder = Date.Parse(CStr(row("DueDate"))).Date
        End If
        Dim UPC As String
        Dim Boxes As Integer
        Dim Quantity As Integer
        Dim Amount As Double
        Dim TotalBoxes As Integer = 0
        Dim TotalQuantity As Integer = 0
        Dim Totalamount As Double = 0
        Dim ImageLogoURL = ManagerCompanies.GetCompanyLogo(CompanyId)
        Dim CompanyAddress As DataManagerCompanies.Address = ManagerCompanies.GetCompanyAddress(CompanyId)
        ' HTML starts as Nothing, and VB string concatenation treats Nothing as empty, so the
        ' first append yields just "<br><br>".
        HTML += "<br><br>"
        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr>"
        ' The index makes ids differ between calls, for example ImageIndex 3 gives imgLogo3.
        HTML += "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' "<src>" is a placeholder that is swapped for the logo at the end. All text from data
        ' passes through EncodeHtmlText, which turns "<" into "&lt;", so this tag is the only
        ' place "<src>" can occur.
        HTML += "<img id='imgLogo" & ImageIndex.ToString() & "' <src> runat='server' />"
        HTML += "</td>"
        HTML += "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        HTML += "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        ' The Date is concatenated directly, so it is formatted by the current culture and is not
        ' passed through EncodeHtmlText.
        HTML += "<td style='width:100px;'>" & dateOrder & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:bottom'>" & EncodeHtmlText(CompanyAddress.Name) & "</td>"
        HTML += "<td><b>P.O#:</b></td>"
        HTML += "<td>" & EncodeHtmlText(strPO) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:middle'>" & EncodeHtmlText(CompanyAddress.Street) & ", " & EncodeHtmlText(CompanyAddress.City) & " " & EncodeHtmlText(CompanyAddress.State) & " " & EncodeHtmlText(CompanyAddress.ZipCode) & "</td>"
        HTML += "<td><b>INVOICE/ORDER #:</b></td>"
        HTML += "<td>" & EncodeHtmlText(PONumber) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(CompanyAddress.Phone) & "</td>"
        HTML += "<td>Comments:</td>"
        HTML += "<td>" & EncodeHtmlText(comments) & "</td>"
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
        HTML += "<td>" & EncodeHtmlText(customerBillingAddress.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerBillingAddress.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerBillingAddress.City) & ", " & EncodeHtmlText(customerBillingAddress.StateCode) & " " & EncodeHtmlText(customerBillingAddress.ZipCode) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' The phone row in the Bill To box takes its value from CompanyAddress, not from the
        ' billing address.
        HTML += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(CompanyAddress.Phone) & "</td>"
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
        HTML += "</table>"
        HTML += "</td>"
        HTML += "<td style='width:50%;text-align:center'>"
        HTML += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        HTML += "<tr>"
        HTML += "<td><b>Ship To:</b></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerShippingAddress.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerShippingAddress.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerShippingAddress.City) & ", " & EncodeHtmlText(customerShippingAddress.StateCode) & " " & EncodeHtmlText(customerShippingAddress.ZipCode) & "</td>"
        HTML += "</tr>"
        HTML += "</table>"
        HTML += "</td>"
        HTML += "</tr>"
        HTML += "</table><br>"
        HTML += "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        HTML += "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        HTML += "<td style='width:15%'>CUSTOMER No.</td>"
        HTML += "<td style='width:40%'>TERMS/SHIP VIA</td>"
        HTML += "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        HTML += "</tr>"
        HTML += "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' Customer number, terms and carrier are fixed literal text, identical for every order and
        ' customer.
        HTML += "<td style='text-align:left;background:white;'>000000038501</td>"
        HTML += "<td style='text-align:left;background:white;'>Net 30<br />Kendal Truck </td>"
        ' The nowrap and ellipsis style keeps a long ship-to name on one line.
        HTML += "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & EncodeHtmlText(customerShippingAddress.Name) & "</label></td>"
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
        ' Totals are added before the zero-box check below. A line with 0 boxes and an Amount of
        ' 5.00 prints no row, yet still adds 5.00 to Totalamount.
        For Each row2 In dtStoreOrderLines.Rows
            ' The UPC lookup runs once per line, including lines that are later skipped for having
            ' zero boxes.
            UPC = ManagerSales.GetUPCFromOrderLine(CInt(row2("LineId")), True)
            ' Boxes, Amount and Pack go through CStr and then Parse, so a DBNull or non-numeric
            ' value throws and aborts the whole document.
            Boxes = Integer.Parse(CStr(row2("Boxes")))
            Amount = Double.Parse(CStr(row2("Amount")))
            ' Quantity is boxes times pack size, for example 4 boxes of pack 25 gives 100.
            Quantity = Integer.Parse(CStr(row2("Boxes"))) * Integer.Parse(CStr(row2("Pack")))
            Totalamount = Totalamount + Amount
            TotalQuantity = TotalQuantity + Quantity
            TotalBoxes = TotalBoxes + Boxes
            ' Only lines with nonzero boxes get a visible table row.
            If Integer.Parse(CStr(Boxes)) <> 0 Then
                HTML += "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
                ' When Slot is null the cell still starts with <br>, so the product name stays on
                ' the second line in both branches.
                If Not row2("Slot") Is DBNull.Value Then
                    HTML += "<td>" & EncodeHtmlText(row2("Slot")) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(row2("Name")) & "</label></td>"
                Else
                    HTML += "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(row2("Name")) & "</label></td>"
                End If
                ' Price is shown with three decimals, for example 1.5 prints as "$1.500".
                Dim Price As Decimal = CDec(row2("Price"))
                HTML += "<td>" & EncodeHtmlText(UPC) & "</td>"
                ' The "#,###,###,###0" format adds group separators and always prints at least one
                ' digit: 1234 gives "1,234" and 0 gives "0".
                HTML += "<td><label style='width:040px; text-align:right;'>" & Boxes.ToString("#,###,###,###0") & "</label><br></td>"
                ' The integer quantity is printed with two decimals, so 100 gives "100.00", and
                ' the pack size is shown beneath it.
                HTML += "<td><label style='width:110px; text-align:right;'>" & Quantity.ToString("#,###,###,###0.00") & "</label><br>" & "<label style='width:100%;text-align:left'>Pack " & EncodeHtmlText(row2("Pack")) & " Wet</label></td>"
                HTML += "<td style='text-align:left;'>EA</td>"
                HTML += "<td style='text-align:right;width:040px'>" & Price.ToString("$#,###,###,###0.000") & "</td>"
                ' The discount column is the literal 0 and does not come from the line data.
                HTML += "<td style='text-align:right;'>0</td>"
                ' The extended price is the line's stored Amount and is not computed here from
                ' Price and Quantity.
                HTML += "<td style='text-align:right;width:100px'>" & Amount.ToString("$#,###,###,###0.000") & "</td>"
                HTML += "</tr>"
            End If
        Next
        HTML += "</table>"
        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr style='font-size:8pt;'>"
        HTML += "<td></td>"
        HTML += "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        ' These totals include lines that had zero boxes. The unlabelled cell with zero border
        ' width sits under the UM and unit price columns.
        HTML += "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalBoxes.ToString("#,###,###,###0") & "</b></td>"
        HTML += "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalQuantity.ToString("#,###,###,###0.00") & "</b></td>"
        HTML += "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        HTML += "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & Totalamount.ToString("$#,###,###,###0.000") & "</b></td>"
        HTML += "</tr>"
        HTML += "</table>"
        ' The logo is loaded only after all the text is built, and the text of its result replaces
        ' the placeholder inside the img tag.
        Dim html2EncodedImage = LoadImageLogo(ImageLogoURL)
        HTML = HTML.Replace("<src>", html2EncodedImage.ToString)
        Return HTML
    End Function

    ''' <summary>
    ''' Unlike the FTD function, this one takes no OrderId and prints no comments, titles the
    ''' document INVOICE, and adds fixed account and category lines. Without an As clause the
    ''' declared return type is Object, although the value returned is the built String.
    ''' </summary>
    Public Function GetMultiBillOfLadingZennotorDSDHTMLString(StoreOrderId As Integer, CompanyId As Integer, ImageIndex As Integer)
        Dim ManagerCompanies As New DataManagerCompanies(AppUser)
        Dim ManagerSales As New DataManagerSales(AppUser)
        Dim ManagerCustomers As New DataManagerCustomers(AppUser)
        Dim HTML As String
        Dim dtStoreOrderLines As DataTable
        Dim strPO As String
        Dim row As DataRow
        Dim row2 As DataRow
        Dim PONumber As String
        Dim dateOrder As Date
        Dim customerShippingAddress As New DataManagerCompanies.Address
        Dim customerBillingAddress As New DataManagerCompanies.Address
        dtStoreOrderLines = ManagerSales.GetStoreOrderLines(StoreOrderId)
        If (dtStoreOrderLines.Rows.Count > 0) Then
            row = dtStoreOrderLines.Rows(0)
            strPO = row("PONumber").ToString()
            ' Here the Ship To address is looked up by the line's StoreId, while the Bill To
            ' address still uses CustomerId.
            customerShippingAddress = ManagerCustomers.GetShippingAddress(row("StoreId"))
            customerBillingAddress = ManagerCustomers.GetBillingAddress(row("CustomerId"))
            If Not row("IntegrationOrderNumber") Is DBNull.Value Then
                PONumber = row("IntegrationOrderNumber").ToString()
            Else
                PONumber = StoreOrderId.ToString("#000000")
            End If
            ' As in the FTD function, a DBNull DueDate throws here, and with no lines dateOrder
            ' keeps its default value.
            dateOrder = Date.Parse(CStr(row("DueDate"))).Date
        End If
        Dim UPC As String
        Dim Boxes As Integer
        Dim Quantity As Integer
        Dim Amount As Double
        Dim TotalBoxes As Integer = 0
        Dim TotalQuantity As Integer = 0
        Dim Totalamount As Double = 0
        Dim ImageLogoURL = ManagerCompanies.GetCompanyLogo(CompanyId)
        Dim CompanyAddress As DataManagerCompanies.Address = ManagerCompanies.GetCompanyAddress(CompanyId)
        HTML += "<br><br>"
        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr>"
        HTML += "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' This is the same "<src>" placeholder that is swapped for the logo at the end of this
        ' function.
        HTML += "<img id='imgLogo" & ImageIndex.ToString() & "' <src> runat='server' />"
        HTML += "</td>"
        HTML += "<td style='font-weight:bold;text-align:center'>INVOICE</td>"
        HTML += "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        HTML += "<td style='width:100px;'>" & dateOrder & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:bottom'>" & EncodeHtmlText(CompanyAddress.Name) & "</td>"
        HTML += "<td><b>P.O#:</b></td>"
        HTML += "<td>" & EncodeHtmlText(strPO) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:middle'>" & EncodeHtmlText(CompanyAddress.Street) & ", " & EncodeHtmlText(CompanyAddress.City) & " " & EncodeHtmlText(CompanyAddress.State) & " " & EncodeHtmlText(CompanyAddress.ZipCode) & "</td>"
        HTML += "<td><b>INVOICE/ORDER #:</b></td>"
        HTML += "<td>" & EncodeHtmlText(PONumber) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(CompanyAddress.Phone) & "</td>"
        ' Two spacer rows come before the account line, which places it lower in the header block.
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "<td></td>"
        HTML += "</tr>"
        HTML += "<tr>"
        ' The account text is a fixed literal, identical on every invoice.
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
        HTML += "<td>" & EncodeHtmlText(customerBillingAddress.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerBillingAddress.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerBillingAddress.City) & ", " & EncodeHtmlText(customerBillingAddress.StateCode) & " " & EncodeHtmlText(customerBillingAddress.ZipCode) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(CompanyAddress.Phone) & "</td>"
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
        HTML += "<td>" & EncodeHtmlText(customerShippingAddress.Name) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerShippingAddress.Street) & "</td>"
        HTML += "</tr>"
        HTML += "<tr>"
        HTML += "<td>" & EncodeHtmlText(customerShippingAddress.City) & ", " & EncodeHtmlText(customerShippingAddress.StateCode) & " " & EncodeHtmlText(customerShippingAddress.ZipCode) & "</td>"
        HTML += "</tr>"
        HTML += "</table>"
        HTML += "</td>"
        HTML += "</tr>"
        HTML += "</table><br>"
        HTML += "<table>"
        HTML += "<tr style='text-align:left;font-size:8pt;'>"
        ' The category line is fixed text and does not depend on the order's lines.
        HTML += "<td style='width:100%'>FRESH CUT FLOWERS - FLORAL/85 - 22</td>"
        HTML += "</tr>"
        HTML += "</table><br>"
        HTML += "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        HTML += "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        HTML += "<td style='width:15%'>CUSTOMER No.</td>"
        HTML += "<td style='width:40%'>TERMS/SHIP VIA</td>"
        HTML += "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        HTML += "</tr>"
        HTML += "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' These terms values are the same fixed literals as in the FTD function.
        HTML += "<td style='text-align:left;background:white;'>000000038501</td>"
        HTML += "<td style='text-align:left;background:white;'>Net 30<br />Kendal Truck </td>"
        HTML += "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & EncodeHtmlText(customerShippingAddress.Name) & "</label></td>"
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
        ' As in the FTD function, the totals accumulate before the zero-box check, so skipped
        ' lines still count toward Totalamount.
        For Each row2 In dtStoreOrderLines.Rows
            UPC = ManagerSales.GetUPCFromOrderLine(CInt(row2("LineId")), True)
            Boxes = Integer.Parse(CStr(row2("Boxes")))
            Amount = Double.Parse(CStr(row2("Amount")))
            ' A DBNull or non-numeric Boxes, Amount or Pack value throws here as well.
            Quantity = Integer.Parse(CStr(row2("Boxes"))) * Integer.Parse(CStr(row2("Pack")))
            Totalamount = Totalamount + Amount
            TotalQuantity = TotalQuantity + Quantity
            TotalBoxes = TotalBoxes + Boxes
            If Integer.Parse(CStr(Boxes)) <> 0 Then
                HTML += "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
                If Not row2("Slot") Is DBNull.Value Then
                    HTML += "<td>" & EncodeHtmlText(row2("Slot")) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(row2("Name")) & "</label></td>"
                Else
                    HTML += "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(row2("Name")) & "</label></td>"
                End If
                Dim Price As Decimal = CDec(row2("Price"))
                HTML += "<td>" & EncodeHtmlText(UPC) & "</td>"
                HTML += "<td><label style='width:040px; text-align:right;'>" & Boxes.ToString("#,###,###,###0") & "</label><br></td>"
                ' In this variant the quantity column shows only the pack label, with no numeric
                ' quantity.
                HTML += "<td><label style='width:110px; text-align:right;'><label style='width:100%;text-align:left'>Pack " & EncodeHtmlText(row2("Pack")) & " Wet</label></td>"
                HTML += "<td style='text-align:left;'>EA</td>"
                HTML += "<td style='text-align:right;width:040px'>" & Price.ToString("$#,###,###,###0.000") & "</td>"
                HTML += "<td style='text-align:right;'>0</td>"
                HTML += "<td style='text-align:right;width:100px'>" & Amount.ToString("$#,###,###,###0.000") & "</td>"
                HTML += "</tr>"
            End If
        Next
        HTML += "</table>"
        HTML += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        HTML += "<tr style='font-size:8pt;'>"
        HTML += "<td></td>"
        HTML += "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        ' The totals row uses the same layout and number formats as the FTD totals row.
        HTML += "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalBoxes.ToString("#,###,###,###0") & "</b></td>"
        HTML += "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & TotalBoxes.ToString("#,###,###,###0") & "</b></td>"
        HTML += "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        HTML += "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & Totalamount.ToString("$#,###,###,###0.000") & "</b></td>"
        HTML += "</tr>"
        HTML += "</table>"
        Dim html2EncodedImage = LoadImageLogo(ImageLogoURL)
        ' String.Replace swaps every occurrence of the placeholder, and the image tag above is its
        ' only source in the built text.
        HTML = HTML.Replace("<src>", html2EncodedImage.ToString)
        Return HTML
    End Function

End Class
