' Builds the HTML for one order's bill of lading panel and returns it as a string. The method
' first appends a complete template in which every dynamic value is an angle-bracket token such as
' <lblCustomerHTML>, and only then swaps each token with StringBuilder.Replace. The values come
' from the company record, the order row, the carrier account lookup, the order lines and the
' company's box sizes. The order lines also produce a product table with a box-size dropdown for
' each line, a table of box counts grouped by size, and a total volume in cubic feet. The logo's
' <src> token is replaced last, by the attribute string that LoadImageLogo builds.
Imports JalriNo.Tools.Convert
Imports JalriNo.Tools.Converters
Imports JalriNo.Tools.Dates
Imports JalriNo.Tools.Numbers
Imports JalriNo.Tools.Strings
Imports JalriNo.SupplyChain.BusinessEntities.OrdersHelper
Imports JalriNo.SupplyChain.BusinessEntities.LoadHelper
Imports JalriNo.SupplyChain.DataAccess.EDIHelper
Imports JalriNo.BusinessEntities.PickListHelper
Imports JalriNo.SupplyChain.BusinessEntities.ReceivingHelper
Imports JalriNo.SupplyChain.BusinessEntities.PalletHelper
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities.ProductsHelper
Imports JalriNo.DataAccess.Datasets.TransactionInfo
Imports JalriNo.DataAccess.Datasets.DataManagerEdiUpc
Imports JalriNo.DataAccess.Datasets.OrdersDataManager
Imports JalriNo.General.BusinessEntities.ConfigVariables
Imports JalriNo.Edi.BusinessEntities.EdiEntities.TradingPartner
Imports JalriNo.Edi.DataAccess.SpsManager
Imports JalriNo.Edi.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.DataAccess
Imports GalviNor.Core.Services.Email
Imports System.Text

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns the finished markup. OrderId selects the order and its lines, and CompanyId selects
    ''' the company header, logo and box-size list. ImageIndex is only formatted into the logo's
    ''' element id, so separate calls can give their logo images distinct ids.
    ''' </summary>
    Public Function GetDefaultBillOfLadingHTMLString(ByVal OrderId As String, ByVal CompanyId As String, ByVal ImageIndex As Integer) As String
        Dim BoLPanel As New StringBuilder
        ' Every helper manager is built on this instance's ConnectionString, so all the lookups
        ' below read the same database.
        Dim dmCompanies As New DataManagerCompanies(ConnectionString)
        Dim dmSales As New DataManagerSales(ConnectionString)
        Dim dmShipp As New DataManagerShipping(ConnectionString)
        Dim dmProd As New DataManagerProducts(ConnectionString)
        Dim dmCarrier As New DataManagerCarriers(ConnectionString)
        Dim dtCompInfo As DataTable
        ' Only the first row of the company table is read further down.
        dtCompInfo = dmCompanies.GetCompanyInfo(CompanyId)
        'Header 1
        BoLPanel.Append("<span style='padding:4px 4px 4px 4px;margin:2px 2px 2px 2px;background-color:#3a6ea5;font-size:10pt;font-weight:bold;color:White;border-style:outset;border-width:1px;'>")
        ' The heading row puts the print-format dropdown, the Save and Accept buttons and the
        ' reference number side by side. The reference number is a token that is filled from the
        ' order's InvoiceId.
        BoLPanel.Append(" <table class='pageHeader' style='font-size:10pt;font-weight:bold;color:White;' width='98%' cellspacing='0' border='0'>")
        BoLPanel.Append(" <tr height='18'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append(" Shipping - Bill Of Lading")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td width='145px'>")
        ' The first option has an empty value and acts as the prompt. The option values are
        ' written here as literal text and are not built from data.
        BoLPanel.Append(" <select id='cmbPrintSpecial' runat='server' style='width: 143px'>")
        BoLPanel.Append("<option value='' style='color: gray;'>[Print Special B.O.L]</option>")
        BoLPanel.Append("  <option value='WalmartBOL'>Walmart B.O.L</option>")
        BoLPanel.Append(" <option value='SafewayBOL'>Safeway B.O.L</option>")
        BoLPanel.Append(" <option value='SafewayBOLKDN'>Safeway B.O.L (KDN)</option>")
        BoLPanel.Append("  <option value='AlbertsonBOLKDN'>Albertson B.O.L KDN</option>")
        BoLPanel.Append("  <option value='SafewayFTD'>FTD/Safeway</option>")
        BoLPanel.Append("  <option value='SafewayFTD2'>FTD/Safeway2</option>")
        BoLPanel.Append("  <option value='SafewayBOLDSD'>Safeway B.O.L (DSD)</option>")
        BoLPanel.Append("  </select>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td width='60'>")
        BoLPanel.Append(" <input type='button' id='btnSave' value='Save' style='width: 100%' class='button4'>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td width='90'>")
        BoLPanel.Append(" <input type='button' id='btnAccept' value='Accept B.O.L' style='width: 100%' class='button4'>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td width='110' align='right'>")
        ' <lblInvoicedHTML> is replaced by the zero-padded invoice number once the order row has
        ' been read.
        BoLPanel.Append(" Ref #&nbsp;<label id='lblInvoiceId' runat='server'><lblInvoicedHTML></label>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" </tr>")
        BoLPanel.Append(" </table>")
        BoLPanel.Append(" </span>")
        'Header 2
        BoLPanel.Append("<div style='width: 706px'>")
        BoLPanel.Append("<table style='font-size: 12px; width: 100%' border='0'>")
        BoLPanel.Append("<tr height='22'>")
        BoLPanel.Append("<td width='90px'>")
        BoLPanel.Append("<b>Account #:</b>")
        BoLPanel.Append("</td>") 'Account
        BoLPanel.Append("<td width='200px'>")
        BoLPanel.Append("<label id='lblAccount' runat='server'><lblAccountHTML>")
        BoLPanel.Append("</label>")
        BoLPanel.Append("</td>")
        ' This empty cell spans 45 rows and acts as a spacer column between the order fields and
        ' the shipper block.
        BoLPanel.Append("<td rowspan='45'>")
        BoLPanel.Append("&nbsp;")
        BoLPanel.Append("</td>")

        BoLPanel.Append("<td width='180' align='center'>")
        BoLPanel.Append("<b>Shipped From:</b>")
        BoLPanel.Append("</td>")
        ' The logo cell spans the first five rows of this table, so it sits beside the consignee,
        ' address, date and PO rows.
        BoLPanel.Append("<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>")
        ' <src> is a bare token inside the img tag and is later replaced with a complete src='...'
        ' attribute. For example, an ImageIndex of 2 gives id='imgLogo2'.
        BoLPanel.AppendFormat("<img id='imgLogo{0}' <src> runat='server' />", ImageIndex.ToString())
        BoLPanel.Append("</td>")
        BoLPanel.Append("</tr>")
        BoLPanel.Append("<tr id='trLogo'  runat='server' height='22'>")
        BoLPanel.Append("<td>")
        BoLPanel.Append("<b>Consignee:</b>")
        BoLPanel.Append("</td>")
        BoLPanel.Append("<td>")
        BoLPanel.Append("<label id='lblCustomer' runat='server'><lblCustomerHTML>")
        BoLPanel.Append("</label>")
        BoLPanel.Append("</td>")
        BoLPanel.Append("<td rowspan='4' valign='top' align='center'>")
        BoLPanel.Append(" <span id='lblCompanyName' runat='Server' style='height: 17px; width: 180px; text-overflow: ellipsis;'><lblCompanyNameHTML>")
        BoLPanel.Append("</span>")
        BoLPanel.Append(" <br />")
        BoLPanel.Append(" <span id='lblCompanyAddress' runat='server' style='height: 17px;'><lblCompanyAddressHTML></span>")
        BoLPanel.Append(" <br />")
        BoLPanel.Append(" <span id='lblCompanyState' runat='server' style='height: 17px;'><lblCompanyStateHTML></span>")
        BoLPanel.Append(" <br />")
        ' The toll-free token comes after the closing span tag, so the number is placed next to
        ' the empty span rather than inside it.
        BoLPanel.Append(" <span id='lblCompanyTollFree' runat='server' style='height: 17px;'></span><lblCompanyTollFreeHTML>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append("</tr>")
        BoLPanel.Append("<tr height='22'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append(" <b>City, State:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append(" <label id='lblAddress' runat='server'><lblAddressHTML>")
        BoLPanel.Append(" </label>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" </tr>")

        BoLPanel.Append("<tr height='22'>")
        BoLPanel.Append("<td>")
        BoLPanel.Append(" <b>Ship Date:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append("<label id='lblDueDate' runat='server'><lblDueDateHTML>")
        BoLPanel.Append("</label>")
        BoLPanel.Append("</td>")
        BoLPanel.Append("  </tr>")

        BoLPanel.Append(" <tr height='22'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append("  <b>P.O Number:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append("<label id='lblPONumber' runat='server'><lblPONumberHTML>")
        BoLPanel.Append(" </label>")
        BoLPanel.Append("</td>")
        BoLPanel.Append("</tr>")
        BoLPanel.Append(" </table>")
        BoLPanel.Append("</div>")
        BoLPanel.Append(" <br>")

        'Productos
        BoLPanel.Append(" <div id='divProductsTable' style='width: 715px' runat='server'><divProductsTableHTML>")
        ' <divProductsTableHTML> is filled with the product table and the box-size totals table,
        ' both built later in one builder.
        BoLPanel.Append("</div>")


        BoLPanel.Append("<div style='width: 715px'>")
        BoLPanel.Append("  <table style='font-size: 12px' width='100%'>")
        BoLPanel.Append("  <tr height='30'>")
        BoLPanel.Append("  <td width='245'>")
        BoLPanel.Append("   <b>Total Cases:</b>")
        BoLPanel.Append("</td>")
        BoLPanel.Append(" <td width='70' align='center'>")
        BoLPanel.Append("<b>")
        ' Filled from the order's TotalBoxes column rather than from the line-by-line sum.
        BoLPanel.Append(" <label id='lblBoxes' style='font-size: 16px' runat='server'><lblBoxesHTML>")
        BoLPanel.Append(" </label>")
        BoLPanel.Append(" </b>")
        BoLPanel.Append("</td>")
        BoLPanel.Append("<td>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append("</tr>")

        BoLPanel.Append(" <tr valign='top' height='22'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append(" <b>Total Cubes:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td align='left' colspan='2'>")
        BoLPanel.Append(" <b>")
        ' Filled with the computed cubic feet, for example "15.00ft³".
        BoLPanel.Append(" <label id='lblBoxesVolume' style='font-size: 16px' runat='server'><lblBoxesVolumeHTML>")
        BoLPanel.Append(" </label>")
        BoLPanel.Append("</b>")
        BoLPanel.Append("</td>")
        BoLPanel.Append(" </tr>")

        BoLPanel.Append("<tr valign='top' height='22'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append("   <b>Carrier:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td align='left' colspan='2'>")
        ' No options are appended to this carrier select here. Its onchange attribute calls
        ' changeCarrier.
        BoLPanel.Append("  <select id='cmbCarrier' style='border-right: 1px solid; border-top: 1px solid; border-left: 1px solid;")
        BoLPanel.Append("    width: 110px; border-bottom: 1px solid' onchange='changeCarrier();' runat='server'>")
        BoLPanel.Append("  </select>")
        BoLPanel.Append(" </td>")

        BoLPanel.Append("</tr>")

        BoLPanel.Append("<tr valign='top' height='22'>")
        BoLPanel.Append("     <td>")
        BoLPanel.Append(" <b>Pallets Shipped:</b>")
        BoLPanel.Append("</td>")
        BoLPanel.Append("<td align='left' colspan='2'>")
        BoLPanel.Append("  <input id='txtPalletsShipped' type='text' class='textbox' style='font-size: 11px;")
        ' The token sits inside a single-quoted value attribute. HtmlText encodes an apostrophe as
        ' &#39;, so the value stays inside the attribute.
        BoLPanel.Append("   width: 110px; text-align: center' value='<txtPalletsShippedHTML>' runat='server'>")
        BoLPanel.Append(" &nbsp;")
        BoLPanel.Append(" <input type='checkbox' id='chkPalletExchange' runat='server'>")
        BoLPanel.Append("Pallet(Exchange)")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" </tr>")
        BoLPanel.Append(" <tr valign='top'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append(" <b>Comments:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td align='left' colspan='2'>")
        ' The token sits inside the textarea's content, so the encoded shipping comments show as
        ' its initial text.
        BoLPanel.Append("   <textarea id='txtComments' style='font-size: 11px; width: 423px; height: 80px' runat='server'><txtCommentsHTML></textarea>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" </tr>")
        BoLPanel.Append(" <tr valign='top'>")
        BoLPanel.Append(" <td>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append(" <td align='left' colspan='2' style='color: red'>")
        ' This token is replaced by the full temperature sentence, which is shown in red by the
        ' surrounding cell's style.
        BoLPanel.Append("  <lblTemperatureBOL>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append("</tr>")

        BoLPanel.Append("<tr valign='bottom' height='60'>")
        BoLPanel.Append("  <td>")
        BoLPanel.Append("    <b>Signature:</b>")
        BoLPanel.Append(" </td>")
        BoLPanel.Append("<td colspan='2'>")
        ' A fixed underline for a handwritten signature; no data goes here.
        BoLPanel.Append(" ____________________________")
        BoLPanel.Append("                 </td>")
        BoLPanel.Append(" </tr>")
        BoLPanel.Append("  <tr>")
        BoLPanel.Append("    <td>")
        BoLPanel.Append("    </td>")
        BoLPanel.Append("  </tr>")
        BoLPanel.Append(" </table>")
        BoLPanel.Append(" </div>")

        Dim customerName As String
        Dim customerAddress As String
        Dim customerCity As String
        Dim customerState As String
        Dim customerEmail As String
        Dim companyName As String
        Dim companyAddress As String
        Dim companyCity As String
        Dim companyState As String
        Dim companyTollFree As String
        Dim companyEmail As String

        Dim dtOrder As DataTable
        Dim dtLines As DataTable
        Dim dtBoxSizes As DataTable
        Dim drOrder As DataRow
        Dim drLine As DataRow
        Dim drBox As DataRow
        Dim sb As StringBuilder
        Dim cntLine As Integer
        Dim InvoiceId As Integer
        Dim Customer As String
        Dim PONumber As String
        Dim Carrier As String
        Dim DueDate As String
        Dim TemperatureBOL As String
        Dim CarrierId As String
        Dim BoxesVolume As Single
        Dim BoxCode As String
        Dim AccountNumber As String
        Dim BoxesTotal As Hashtable
        Dim Box As DataManagerHardgoods.BoxSize
        Dim BoxQty As Integer
        Dim TotalBoxes As String
        Dim PalletsShipped As String
        Dim Comments As String
        Dim sbBoxTotals As StringBuilder
        Dim ImageName As String
        Dim ImageToPrint As String

        Try
            ' CStr on DBNull throws, and so does Rows(0) on an empty table. The catch turns either
            ' case, or a missing column, into an empty name. The three blocks below follow the
            ' same pattern.
            companyName = CStr(dtCompInfo.Rows(0)("Name")).Trim()
        Catch ex As Exception
            companyName = ""
        End Try

        Try
            companyAddress = CStr(dtCompInfo.Rows(0)("Address")).Trim()
        Catch ex As Exception
            companyAddress = ""
        End Try

        Try
            companyCity = CStr(dtCompInfo.Rows(0)("City")).Trim()
        Catch ex As Exception
            companyCity = ""
        End Try

        Try
            companyState = CStr(dtCompInfo.Rows(0)("State")).Trim()
        Catch ex As Exception
            companyState = ""
        End Try

        ' The toll-free number is tested for DBNull directly rather than wrapped in Try, so a null
        ' value becomes an empty string without an exception.
        If dtCompInfo.Rows(0)("TollFreeNumber") IsNot DBNull.Value Then
            companyTollFree = CStr(dtCompInfo.Rows(0)("TollFreeNumber")).Trim()
        Else
            companyTollFree = ""
        End If

        ' Each placeholder is swapped for text that has already been HTML-encoded, so its '<'
        ' becomes '&lt;'. A value can therefore never form a token such as '<src>' that a
        ' later Replace would then match. StringBuilder.Replace edits this same builder, so
        ' the reassignment only keeps the variable pointing at it.
        BoLPanel = BoLPanel.Replace("<lblCompanyNameHTML>", HtmlText(companyName))
        BoLPanel = BoLPanel.Replace("<lblCompanyAddressHTML>", HtmlText(companyAddress))
        ' City and state are joined with " - " before encoding. For example, "Austin" and "TX"
        ' give "Austin - TX", and two empty values still leave " - ".
        BoLPanel = BoLPanel.Replace("<lblCompanyStateHTML>", HtmlText(companyCity & " - " & companyState))
        BoLPanel = BoLPanel.Replace("<lblCompanyTollFreeHTML>", HtmlText(companyTollFree))

        'Order Info
        sb = New StringBuilder
        ' Maps each BoxSize value to the number of boxes of that size across all rendered lines.
        BoxesTotal = New Hashtable()
        ' The logo file name is read here but is only used when the final <src> replacement is
        ' made.
        ImageToPrint = dmCompanies.GetCompanyLogo(CompanyId)
        sb.Clear()
        dtOrder = dmSales.GetOrder(OrderId)
        ' This is the default used when the order's TemperatureBOL is DBNull; the panel then reads
        ' "Set Temperature at 36°F".
        TemperatureBOL = "36"

        If dtOrder.Rows(0)("TemperatureBOL") IsNot DBNull.Value Then
            TemperatureBOL = CStr(dtOrder.Rows(0)("TemperatureBOL")).Trim()
        End If

        Dim SbTemBol As New StringBuilder
        ' The stored temperature is encoded before it is placed into the sentence. The rest of the
        ' sentence is fixed text.
        SbTemBol.AppendFormat("Set Temperature at {0}°F", HtmlText(TemperatureBOL))

        BoLPanel = BoLPanel.Replace("<lblTemperatureBOL>", SbTemBol.ToString())


        ' The column value is converted implicitly to Integer. The "#000000" format pads it to at
        ' least six digits, so 4521 becomes "004521", while 1234567 stays as it is.
        InvoiceId = dtOrder.Rows(0)("InvoiceId")
        ' Only digits are produced here, so the value is inserted without encoding.
        BoLPanel = BoLPanel.Replace("<lblInvoicedHTML>", InvoiceId.ToString("#000000"))

        Customer = CStr(dtOrder.Rows(0)("Customer")).Trim()
        BoLPanel = BoLPanel.Replace("<lblCustomerHTML>", HtmlText(Customer))

        If dtOrder.Rows(0)("PONumber") IsNot DBNull.Value Then
            PONumber = CStr(dtOrder.Rows(0)("PONumber")).Trim()
        Else
            PONumber = ""
        End If

        BoLPanel = BoLPanel.Replace("<lblPONumberHTML>", HtmlText(PONumber))

        ' CStr gives the column's default string form. If the column holds a date, that form
        ' follows the current culture's date format.
        DueDate = CStr(dtOrder.Rows(0)("DueDate")).Trim()

        BoLPanel = BoLPanel.Replace("<lblDueDateHTML>", HtmlText(DueDate))

        Try
            ' Forms "City, State", for example "Austin, TX". A DBNull in either column makes CStr
            ' throw, and the catch then leaves the address empty.
            customerAddress = CStr(dtOrder.Rows(0)("City")).Trim() & ", " & CStr(dtOrder.Rows(0)("State")).Trim()
        Catch ex As Exception
            customerAddress = ""
        End Try

        BoLPanel = BoLPanel.Replace("<lblAddressHTML>", HtmlText(customerAddress))

        ' The object is converted implicitly to String and encoded when it is placed into the
        ' total cases label.
        TotalBoxes = dtOrder.Rows(0)("TotalBoxes")
        BoLPanel = BoLPanel.Replace("<lblBoxesHTML>", HtmlText(TotalBoxes))

        ' The carrier id is used only to look up this customer's account number with that carrier.
        CarrierId = dtOrder.Rows(0)("CarrierId")

        PalletsShipped = dtOrder.Rows(0)("PalletsShipped")

        BoLPanel = BoLPanel.Replace("<txtPalletsShippedHTML>", HtmlText(PalletsShipped))


        ' The account shown is specific to this customer and this carrier, which is why CarrierId
        ' has to be read first.
        AccountNumber = dmCarrier.GetCustomerAccount(dtOrder.Rows(0)("CustomerId"), CarrierId)

        BoLPanel = BoLPanel.Replace("<lblAccountHTML>", HtmlText(AccountNumber))

        If dtOrder.Rows(0)("ShippingComments") IsNot DBNull.Value Then
            Comments = CStr(dtOrder.Rows(0)("ShippingComments")).Trim()
        Else
            Comments = ""
        End If

        BoLPanel = BoLPanel.Replace("<txtCommentsHTML>", HtmlText(Comments))


        ' The order lines drive the product rows. The company's box sizes are fetched once and
        ' reused as the option list for every line's dropdown.
        dtLines = dmShipp.GetOrderLines(OrderId)
        dtBoxSizes = dmProd.GetBoxSizes(CompanyId)
        sb.Append("<table cellspacing='1px' align='center' class='items' style='font-size:11px;width:100%'>")
        sb.Append("<tr height='22px' align='center' bgcolor='#b0c4de'>")
        sb.Append("<td>Product Description</td>")
        sb.Append("<td width='70px'>Quantity</td>")
        sb.Append("<td width='115px'>Slot</td>")
        sb.Append("<td width='115px'>UPC</td>")
        sb.Append("<td width='130px'>Box Size</td>")
        sb.Append("</tr>")
        ' cntLine counts only the lines that are rendered. Because zero-box lines are skipped
        ' without counting, the ids txtLine0, cmbBox0, txtLine1 and so on stay consecutive.
        cntLine = 0
        BoxesVolume = 0
        For Each drLine In dtLines.Rows
            ' Lines with zero boxes produce no row. They also add nothing to the volume or the
            ' size totals.
            If Not drLine("Boxes") = 0 Then
                sb.Append("<tr style='background-color: #EBEBEB;'>")
                sb.AppendFormat("<td style='font-size:11px;' class='items' align='left'>{0}</td>", HtmlText(CStr(drLine("Name")).Trim))
                sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", HtmlText(CStr(drLine("Boxes"))))
                sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", HtmlText(drLine("Slot").ToString()))
                ' An IsCombo value of 0 shows the line's UPC column; any other value shows UPCBox.
                ' A null value in the chosen column shows "-".
                If drLine("IsCombo") = 0 Then
                    If Not drLine("UPC") Is DBNull.Value Then
                        ' Left keeps at most the first 11 characters of the trimmed code. A
                        ' shorter code is shown whole.
                        sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", HtmlText(Left(CStr(drLine("UPC")).Trim, 11)))
                    Else
                        sb.Append("<td style='font-size:11px;' class='items' align='center'>-</td>")
                    End If
                Else
                    If Not drLine("UPCBox") Is DBNull.Value Then
                        sb.AppendFormat("<td style='font-size:11px;' class='items' align='center'>{0}</td>", HtmlText(Left(CStr(drLine("UPCBox")).Trim, 11)))
                    Else
                        sb.Append("<td style='font-size:11px;' class='items' align='center'>-</td>")
                    End If
                End If

                sb.Append("<td class='items' align='center'>")
                ' The hidden input with the same index carries the line's LineId. This lets
                ' changeBoxCode(n) pair dropdown n with the order line it belongs to.
                sb.AppendFormat("<input type='hidden' id='txtLine{0}' value='{1}'>", cntLine.ToString, HtmlText(CStr(drLine("LineId"))))
                sb.AppendFormat("<select id='cmbBox{0}' style='width:100%;' onchange='changeBoxCode({0});'>", cntLine.ToString)
                ' The first option always has the value -1. When all three dimensions are 0 it is
                ' preselected in red as "(Box Unknown)". Otherwise it is an unselected "0 x 0 x 0"
                ' entry, and the matching size below is selected instead.
                If drLine("BoxLength") = 0 And drLine("BoxWidth") = 0 And drLine("BoxHeight") = 0 Then
                    sb.Append("<option selected value='-1' style='color:red;'>(Box Unknown)</option>")
                Else
                    sb.Append("<option value='-1'>0 x 0 x 0</option>")
                End If

                For Each drBox In dtBoxSizes.Rows
                    ' A box size matches when the trimmed string forms of length, width, height
                    ' and box code are all equal. Because these are text comparisons, "12" and
                    ' "12.0" do not match. Every matching row is marked selected.
                    If CStr(drBox("Length")).Trim = CStr(drLine("BoxLength")).Trim And _
                    CStr(drBox("Width")).Trim = CStr(drLine("BoxWidth")).Trim And _
                    CStr(drBox("Height")).Trim = CStr(drLine("BoxHeight")).Trim And _
                    CStr(drBox("BoxCode")).Trim = CStr(drLine("BoxCode")).Trim Then
                        sb.AppendFormat("<option selected value='{0}'>{1} x {2} x {3}</option>", HtmlText(CStr(drBox("BoxCode")).Trim), HtmlText(CStr(drBox("Length")).Trim), HtmlText(CStr(drBox("Width")).Trim), HtmlText(CStr(drBox("Height")).Trim))
                    Else
                        sb.AppendFormat("<option value='{0}'>{1} x {2} x {3}</option>", HtmlText(CStr(drBox("BoxCode")).Trim), HtmlText(CStr(drBox("Length")).Trim), HtmlText(CStr(drBox("Width")).Trim), HtmlText(CStr(drBox("Height")).Trim))
                    End If
                Next
                sb.Append("</select>")
                sb.Append("</tr>")

                ' The line's dimensions are copied into Box, which then serves both the volume
                ' calculation and the totals key.
                Box.Length = drLine("BoxLength")
                Box.Width = drLine("BoxWidth")
                Box.Height = drLine("BoxHeight")
                BoxQty = drLine("Boxes")

                ' Each dimension is divided by 12, which treats dimensions as inches and gives
                ' cubic feet. For example, 20 boxes of 18 x 12 x 6 give 20 × 1.5 × 1 × 0.5 = 15
                ' cubic feet.
                BoxesVolume += (((drLine("Boxes") * Box.Length / 12) * Box.Width / 12) * Box.Height / 12)

                ' A new size is first added with a count of 0, so the increment below works the
                ' same for the first line of that size and for every later one.
                If Not BoxesTotal.Contains(Box) Then
                    BoxesTotal.Add(Box, 0)
                End If
                BoxesTotal(Box) += BoxQty
                cntLine += 1
            End If
        Next
        sb.Append("</table>")
        'TotalBoxes
        sbBoxTotals = New StringBuilder
        sbBoxTotals.Append("<table cellspacing='1' bgcolor='gray'>")
        sbBoxTotals.Append("<tr align='center' style='background-color: #EBEBEB;'><td width='105px'>Box Size</td><td width='70px'>Quantity</td></tr>")

        ' A Hashtable has no defined enumeration order, so the rows of the size totals table are
        ' not sorted by size or by line order.
        For Each kvp As DictionaryEntry In BoxesTotal
            Box = kvp.Key
            BoxQty = kvp.Value
            sbBoxTotals.Append("<tr bgcolor='white'>")
            ' Dimensions come from the BoxSize key, so two lines whose boxes are equal as BoxSize
            ' values appear as one row with their quantities summed.
            sbBoxTotals.AppendFormat("<td>{0} x {1} x {2}</td>", Box.Length.ToString, Box.Width.ToString, Box.Height.ToString)
            sbBoxTotals.AppendFormat("<td align='center'>{0}</td>", BoxQty.ToString())
            sbBoxTotals.Append("</tr>")
        Next
        sbBoxTotals.Append("</table>")

        ' The "0.00" format rounds to two decimals using the current culture's decimal separator.
        ' Code point 179 is the superscript three, so 15 gives "15.00ft³".
        BoLPanel = BoLPanel.Replace("<lblBoxesVolumeHTML>", BoxesVolume.ToString("0.00") & "ft" & Char.ConvertFromUtf32(179))

        sb.Append("<br>")
        sb.Append(sbBoxTotals.ToString)

        ' The product table, a line break and the totals table are inserted together into the
        ' products div.
        BoLPanel = BoLPanel.Replace("<divProductsTableHTML>", sb.ToString)

        ' LoadImageLogo returns a whole attribute string rather than a bare path, so it can take
        ' the place of the <src> token directly.
        ImageName = LoadImageLogo(ImageToPrint)

        BoLPanel = BoLPanel.Replace("<src>", ImageName)
        Return BoLPanel.ToString
    End Function

    ''' <summary>
    ''' Encodes the trimmed file name and wraps it in a src attribute. For example, "logo.png" gives
    ''' src='../Images/Logos/logo.png'.
    ''' </summary>
    Private Function LoadImageLogo(ByVal fileNameLogo As String) As String
        ' The path is relative to the page's own URL, so the page must sit one folder below
        ' the folder that holds Images. A Nothing file name throws on Trim.
        Return "src='../Images/Logos/" & HtmlText(fileNameLogo.Trim()) & "'"

    End Function

    ''' <summary>
    ''' Every data value in the panel passes through here before it is inserted.
    ''' WebUtility.HtmlEncode escapes the characters &lt;, &gt;, &amp;, " and ', so a value cannot
    ''' open a tag or close an attribute.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As String) As String
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

End Class
