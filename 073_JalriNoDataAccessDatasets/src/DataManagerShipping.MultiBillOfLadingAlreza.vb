' Builds an HTML bill of lading for one store order as a stack of absolutely positioned
' letter-size pages. GetMultiBillOfLadingAlrezaHTMLString reads company, order, customer and
' merchandiser data and builds a header that ends with a per-product-type summary table and
' totals. For each summary row with boxes it calls CreateProductTableAlrezaLines. That method
' splits the group's item rows into small tables, each no longer than the column line budget, and
' queues them in a shared list with their line counts. PrintAlrezaFooterTables then lays the
' queued tables out two columns per page, repeating the header and footer and filling the page
' placeholders.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Integration.Core
Imports GenCode128

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Alreza"


#End Region

    ''' <summary>
    ''' Builds the whole bill of lading: a header block repeated on every page, followed by detail
    ''' segments that PrintAlrezaFooterTables lays out. The placeholders &lt;ImageIndexValue&gt;,
    ''' &lt;PageIndex&gt; and &lt;TotalPages&gt; stay in the header until the pages are assembled.
    ''' </summary>
    Public Function GetMultiBillOfLadingAlrezaHTMLString(ByVal StoreOrderId As Integer, ByVal CompanyId As Integer) As String
        ' Every helper manager is built on this instance's connection string, so all reads go to
        ' the same database.
        Dim dmsales As New DataManagerSales(ConnectionString)
        Dim dmshipping As New DataManagerShipping(ConnectionString)
        Dim dmcustomers As New DataManagerCustomers(ConnectionString)
        Dim dmts As New DataManagerCompanies(ConnectionString)
        Dim dmvm As New DataManagerVendorManagement(ConnectionString)


        ' dsDetail supplies the single-valued header fields from its first row, while dtOrderLines
        ' supplies the per-product-type summary rows that drive the detail segments.
        Dim dsDetail, dtOrderLines, dtCompanyInfo As DataTable
        Dim drStoreOrder, drOrderLine As DataRow


        Dim customer As Object

        Dim storeId As Integer
        Dim currentProductId As Integer = 0
        Dim sku As String
        Dim counter As Integer = 0
        Dim companyName, companyAddress, companyCity, companyState, merchandiserName As String

        Dim orderId As Integer
        Dim pack As Integer
        Dim price As Double
        Dim slot As String

        ' Each entry is a three-slot array; slot 0 holds one closed detail table and slot 1 its
        ' line count as text. CreateProductTableAlrezaLines appends to it in order, and
        ' PrintAlrezaFooterTables reads it in that same order.
        Dim dtOrders As New List(Of String())
        ' Only the first company row is used, so an empty result makes Rows(0) throw. Each of the
        ' four text fields falls back to an empty string on DBNull, so the address line still
        ' concatenates; a missing city yields two commas side by side.
        dtCompanyInfo = dmts.GetCompanyInfo(CompanyId)
        If dtCompanyInfo.Rows(0)("Name") IsNot DBNull.Value Then
            companyName = CStr(dtCompanyInfo.Rows(0)("Name")).Trim()
        Else
            companyName = ""
        End If
        If dtCompanyInfo.Rows(0)("Address") IsNot DBNull.Value Then
            companyAddress = CStr(dtCompanyInfo.Rows(0)("Address")).Trim()
        Else
            companyAddress = ""
        End If
        If dtCompanyInfo.Rows(0)("City") IsNot DBNull.Value Then
            companyCity = CStr(dtCompanyInfo.Rows(0)("City")).Trim()
        Else
            companyCity = ""
        End If
        If dtCompanyInfo.Rows(0)("State") IsNot DBNull.Value Then
            companyState = CStr(dtCompanyInfo.Rows(0)("State")).Trim()
        Else
            companyState = ""
        End If


        ' The store order row supplies both the order id and the store id, and the store id also
        ' selects the merchandiser name.
        drStoreOrder = dmshipping.GetStoreOrder(StoreOrderId)
        orderId = drStoreOrder("OrderId")
        storeId = drStoreOrder("StoreId")
        merchandiserName = dmvm.GetMerchandiserNameByStore(storeId)
        ' The first returned line supplies CustomerId, OrderId, DueDate and Customer, so the order
        ' needs at least one line or Rows(0) throws.
        dsDetail = dmsales.GetStoreOrderLines(CompanyId, orderId, storeId, "ProductId, Slot", "ASC")
        ' The alias stays an Object because it can be DBNull, which is checked before it is
        ' written into the Store # cell.
        customer = dmcustomers.GetCustomer(dsDetail.Rows(0)("CustomerId")).Rows(0)("Alias")
        Dim logo As String = dtCompanyInfo.Rows(0)("Logo").ToString()

        Dim htmlHeaderString As String
        ' The variable starts as Nothing, and VB concatenation treats Nothing as an empty string,
        ' so the first &= works without initialising it.
        htmlHeaderString &= "<div style='width:666px;' id='divCompany' runat='server'>"
        htmlHeaderString &= "<table style='font-size:12px;width:666px;' border='0'>"
        htmlHeaderString &= "<tr>"
        htmlHeaderString &= "<td id='imgContainer' rowspan='6' style='width:150px;height:50px' valign='top'>"
        htmlHeaderString &= "<img id='imgLogo<ImageIndexValue>'/>"
        htmlHeaderString &= "</td>"

        htmlHeaderString &= "<td colspan='3' style='width:366px;height:25px' align='center'>"
        htmlHeaderString &= "<span id='lblCompany' valign='bottom' style='font-weight:bold;font-size:15px;text-align:center;' runat='server'>" + companyName + "</span>"
        htmlHeaderString &= "</td>"
        htmlHeaderString &= "<td valign='top' style='width:150px;' rowspan='6'><font style='font-size:10px;'><b>Page No.&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</b></font>"
        ' Both placeholders stay literal here because the header is copied onto every page; the
        ' total is known only after all pages are laid out.
        htmlHeaderString &= "<span id='lblPage' runat='server' style='font-size:11px'>&nbsp;&nbsp;<PageIndex> of <TotalPages></span><br />"
        htmlHeaderString &= "<font style='font-size:11px'><b>Invoice #:&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</b></font>"
        ' The "#000000" format pads to at least six digits, so order 1234 prints as 001234, and
        ' longer ids print in full.
        htmlHeaderString &= "<span id='lblInvoiceNumber' runat='server' style='font-size:11px'>" + Format(dsDetail.Rows(0)("OrderId"), "#000000") + "</span><br />"
        htmlHeaderString &= "<font style='font-size:11px'><b>Invoice Date:&nbsp;</b></font>"
        ' CStr turns the due date into text before trimming, so a Date value appears in the
        ' current culture's short format.
        htmlHeaderString &= "<span id='lblInvoiceDate' runat='server' style='font-size:11px'>" + CStr(dsDetail.Rows(0)("DueDate")).Trim() + "</span>"
        htmlHeaderString &= "</td>"
        htmlHeaderString &= "</tr>"

        htmlHeaderString &= "<tr>"
        htmlHeaderString &= "<td colspan='3' valign='bottom' style='text-align:center; height:18px;'>"
        htmlHeaderString &= "<span id='lblVendorNumber' style='font-size:10px' runat='server'><nobr>Vendor #: 37280</nobr></span>"
        htmlHeaderString &= "</td>"
        htmlHeaderString &= "</tr>"

        htmlHeaderString &= "<tr>"
        htmlHeaderString &= "<td colspan='3' valign='top' style='background-position: center center;background-image:url(../Images/rectBackGround.gif);background-repeat:no-repeat;text-align:center; height: 16px;'>"
        htmlHeaderString &= "<span id='lblAddress' style='font-size:10px;position:relative;left:3' runat='server'>" + companyAddress + ", " + companyCity + ", " + companyState + "</span>"
        htmlHeaderString &= "</td>"
        htmlHeaderString &= "</tr>"

        htmlHeaderString &= "<td colspan='3' style='text-align:center;'></td>"
        htmlHeaderString &= "<tr>"
        htmlHeaderString &= "<td colspan='3' style='text-align:center;'>"
        htmlHeaderString &= "</td>"
        htmlHeaderString &= "</tr>"

        htmlHeaderString &= "<tr style='height:20'>"
        htmlHeaderString &= "<td colspan='3' align='center' style='border:solid 1px black;text-align:left'>"
        htmlHeaderString &= "<font style='font-weight:bold;font-size:15px;left:5px;position:relative'>Ship to:</font> &nbsp;"
        htmlHeaderString &= "<span id='lblShipTo' style='font-size:15px;left:2px;position:relative' runat='server'>" + CStr(dsDetail.Rows(0)("Customer")).Trim() + "</span>"
        htmlHeaderString &= "<br><font style='font-weight:bold;font-size:15px;left:5px;position:relative'>Store #:</font> &nbsp;"
        ' The alias is concatenated late-bound with +; on DBNull the span is written empty so the
        ' header layout keeps the same shape.
        If customer IsNot DBNull.Value Then
            htmlHeaderString += "<span id='lblStore' style='font-size:15px;left:2px;position:relative' runat='server'>" + customer + "</span>"
        Else
            htmlHeaderString &= "<span id='lblStore' style='font-size:15px;left:2px;position:relative' runat='server'></span>"
        End If

        htmlHeaderString &= "</td>"
        htmlHeaderString &= "</tr>"
        htmlHeaderString &= "</table>"
        htmlHeaderString &= "</div>"
        htmlHeaderString &= "<br/>"
        htmlHeaderString &= "<div style='position:relative;width:666px;'>"
        htmlHeaderString &= "<table style='left:8px;font-size:12px;width:100%' cellspacing='1' border='0' bgcolor='black'>"
        htmlHeaderString &= "<tr bgcolor='LightGrey'>"
        htmlHeaderString &= "<td width='55' align='center' style='height:16px;font-weight:bold'>FORBB</td>"
        htmlHeaderString &= "<td width='55' align='center' style='height:16px'><span style='font-weight:bold'>DEPT:</span>27</td>"
        htmlHeaderString &= "<td width='499' align='left' style='height:16px;font-weight:bold'>&nbsp;MERCHANDISER:" + merchandiserName + "</td>"
        htmlHeaderString &= "<td width='57' align='center' style='height:16px;font-weight:bold'>Net 30</td>"
        htmlHeaderString &= "</tr>"
        htmlHeaderString &= "</table>"
        htmlHeaderString &= "</div>"

        ' These summary rows use the same ProductId, Slot sort as the plain lines, so groups
        ' appear in product order and then slot order.
        dtOrderLines = dmsales.GetMultiStoreOrderLinesByProductType(CompanyId, orderId, storeId, "ProductId, Slot", "ASC")
        ' Each summary row also sits in the header that repeats on every page, so each row takes
        ' one line from a column's 30-line budget. For example, 4 summary rows leave 26 lines per
        ' column.
        Dim numberLines As Integer = 30 - dtOrderLines.Rows.Count

        ' firstDetail is the running line count of the current column across all product groups,
        ' starting empty at 0; it goes by reference into each CreateProductTableAlrezaLines call
        ' so a group continues where the previous one stopped.
        Dim firstDetail As Integer = 0

        htmlHeaderString &= "<div id='divProductsTable' style='position:relative;top:5;width:666px;' runat='server'>"
        htmlHeaderString &= "<table cellspacing='1px' align='center' bgcolor='black' style='font-size:11px;width:100%'>"
        htmlHeaderString &= "<tr align='center' bgcolor='LightGrey'>"
        htmlHeaderString &= "<td rowspan='2' width='336' align='left'>SKU # &nbsp;Description</td>"
        htmlHeaderString &= "<td rowspan='2' width='50px'>Pack<br>Size</td>"
        htmlHeaderString &= "<td rowspan='2' width='50px'>Buckets</td>"
        htmlHeaderString &= "<td colspan='3' width='120px'>Units</td>"
        htmlHeaderString &= "<td rowspan='2' width='50px'>Price</td>"
        htmlHeaderString &= "<td rowspan='2' width='60px'>Total</td>"
        htmlHeaderString &= "</tr>"
        htmlHeaderString &= "<tr align='center' bgcolor='#ebebeb'>"
        htmlHeaderString &= "<td width='40px'>IN</td>"
        htmlHeaderString &= "<td width='40px'>OUT</td>"
        htmlHeaderString &= "<td width='40px'>NET</td>"
        htmlHeaderString &= "</tr>"
        Dim totalBunches As Integer = 0
        Dim totalUnits As Integer = 0
        Dim htmlFooterString As String
        For Each drOrderLine In dtOrderLines.Rows
            ' A summary row with zero boxes gets no summary line and no detail segments, and it
            ' adds nothing to the totals.
            If Not drOrderLine("TotalBoxes") = 0 Then
                currentProductId = drOrderLine("ProductId")
                pack = drOrderLine("Pack")
                price = drOrderLine("Price")
                htmlHeaderString &= "<tr height='20' bgcolor='white'>"
                ' With no slot, the SKU cell gets non-breaking-space padding so the type name
                ' keeps its indent, and the literal text "IS NULL" is passed on as the slot filter
                ' in place of DBNull.
                If drOrderLine("Slot") Is DBNull.Value Then
                    sku = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                    slot = "IS NULL"
                Else
                    sku = drOrderLine("Slot")
                    slot = drOrderLine("Slot")
                End If
                ' The product type name is looked up by ProductId and upper-cased; the detail
                ' segment headings use the same expression, so the two stay in step.
                htmlHeaderString &= "<td style='font-size:10px;' align='left'>" + sku + " " + DataManagerProducts.ProductTypeNames(currentProductId).ToString().ToUpper() + "</td>"
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>" + CStr(drOrderLine("Pack")) + "</td>"
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>" + CStr(drOrderLine("TotalBoxes")) + "</td>"
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>" + CStr(drOrderLine("UnitsIN")) + "</td>"
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>&nbsp;</td>"
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>&nbsp;</td>"
                ' Price is shown with two decimals, so 3.5 prints as 3.50.
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>" + Format(drOrderLine("Price"), "0.00") + "</td>"
                htmlHeaderString &= "<td style='font-size:10px;' align='right'>&nbsp;</td>"

                htmlHeaderString &= "</tr>"


                ' The returned HTML is discarded; the call matters for what it appends to dtOrders
                ' and for how it advances firstDetail.
                CreateProductTableAlrezaLines(orderId, storeId, sku, currentProductId, pack, price, slot, CompanyId, firstDetail, numberLines, dtOrders)
                totalBunches += CInt(drOrderLine("TotalBoxes"))
                ' The sum is worked out in Double and narrowed back to Integer on assignment, so
                ' any fractional units are rounded away.
                totalUnits += CDbl(CStr(drOrderLine("UnitsIN")))
            End If
        Next
        ' A blank spacer row separates the item rows from the bold Totals row below it.
        htmlHeaderString &= "<tr height='20' bgcolor='white'>"
        htmlHeaderString &= "<td colspan='2' align='right'>&nbsp;</td>"
        htmlHeaderString &= "<td align='center'>&nbsp;</td>"
        htmlHeaderString &= "<td align='center'>&nbsp;</td>"
        htmlHeaderString &= "<td>&nbsp;</td>"
        htmlHeaderString &= "<td>&nbsp;</td>"
        htmlHeaderString &= "<td align='center'>&nbsp;</td>"
        htmlHeaderString &= "<td>&nbsp;</td>"
        htmlHeaderString &= "</tr>"
        htmlHeaderString &= "<tr style='height:20px;font-weight:bold;background-color:White'>"
        htmlHeaderString &= "<td colspan='2' align='right'>Totals</td>"
        htmlHeaderString &= "<td align='right'>" + totalBunches.ToString() + "</td>"
        htmlHeaderString &= "<td align='right'>" + totalUnits.ToString() + "</td>"
        htmlHeaderString &= "<td>&nbsp;</td>"
        htmlHeaderString &= "<td>&nbsp;</td>"
        htmlHeaderString &= "<td align='right'>&nbsp;</td>"
        htmlHeaderString &= "<td>&nbsp;</td>"
        htmlHeaderString &= "</tr>"
        htmlHeaderString &= "</table>"
        htmlHeaderString &= "</div>"
        htmlHeaderString &= "<br>"
        ' The footer is built once and appended unchanged to every page, and its signature lines
        ' use absolute offsets inside the page's positioned container.
        htmlFooterString &= "<div style='position:relative;top:12;text-align:right;width:666px;left:-14px'>"
        htmlFooterString &= "<table cellspacing='1' bgcolor='black' style='z-index:2005'>"
        htmlFooterString &= "<tr bgcolor='white'>"
        htmlFooterString &= "<td height='80' width='250'>"
        htmlFooterString &= "<span style='position: absolute; left:410px; top: 5;width:238'>PROOF OF DELIVERY</span>"
        htmlFooterString &= "<div style='border-top: black 1px solid;position: absolute; left:410; top: 35;width:238'></div>"
        htmlFooterString &= "<span style='font-size: 7pt; left: 410px; width: 238px; position: absolute; top: 37px'>Driver Signature</span>"
        htmlFooterString &= "<span style='font-size: 7pt; left: 512px; width: 25px; position: absolute; top: 37px'>Date</span>"
        htmlFooterString &= "<div style='border-top: black 1px solid;position: absolute; left:410; top: 67;width:238'></div>"
        htmlFooterString &= "<span style='font-size: 7pt; left: 410px; width: 238px; position: absolute; top: 69px'>Alreza Signature</span>"
        htmlFooterString &= "<span style='font-size: 7pt; left: 512px; width: 25px; position: absolute; top: 69px'>Date</span>"
        htmlFooterString &= "</td>"
        htmlFooterString &= "</tr>"
        htmlFooterString &= "</table>"
        htmlFooterString &= "</div>"
        ' Date and time are captured once while the footer is built, so every page shows the same
        ' timestamp, with the time on a 12-hour clock plus AM/PM.
        htmlFooterString &= "<span id='lblDate' style='position:relative;left:-260px' runat='server'>" + Now().ToString("MM/dd/yyyy") + "</span>&nbsp;&nbsp;"
        htmlFooterString &= "<span id='lblTime' style='position:relative;left:-250px' runat='server'>" + Now().ToString("hh:mm:ss tt") + "</span>"

        Dim htmlString As String

        ' htmlString starts as Nothing, so the result is just the assembled pages.
        htmlString &= PrintAlrezaFooterTables(dtOrders, htmlHeaderString, htmlFooterString, numberLines)

        Return htmlString

    End Function
    ''' <summary>
    ''' Splits one product group's item rows into segments so that no column exceeds NumberLines.
    ''' CounterLines carries the column fill in and out of the call, and each finished segment is
    ''' added to TablesLines with its own line count.
    ''' </summary>
    Public Function CreateProductTableAlrezaLines(ByVal OrderId As Integer, ByVal StoreId As Integer, ByVal Sku As String, ByVal CurrentProductId As Integer, ByVal Pack As Integer, ByVal Price As Double, ByVal Slot As String, ByVal CompanyId As Integer, ByRef CounterLines As Integer, ByRef NumberLines As Integer, ByRef TablesLines As List(Of String())) As String
        Dim dmsales As New DataManagerSales(ConnectionString)

        Dim htmlBodyString, htmlTableProductString, htmlAggregatorString As String
        ' The arrays have three slots (indexes 0 to 2), but only slot 0 (HTML) and slot 1 (line
        ' count) are filled.
        Dim aggregatorArray() As String = New String(2) {}


        Dim counter As Integer = 1
        ' The product heading counts as one line, both here and in counter. This makes the
        ' per-segment counts of a full column add up to exactly NumberLines, and
        ' PrintAlrezaFooterTables switches columns only on that exact total.
        CounterLines += 1
        ' Item rows are fetched for this group's product, pack, price and slot together, so two
        ' summary rows that differ only in price or pack get separate detail lists.
        Dim dtDetail As DataTable = dmsales.GetMultiStoreOrder(CompanyId, OrderId, StoreId, "ProductId", "ASC", CurrentProductId, Pack, Price, Slot)
        ' The heading markup is kept apart so each continuation segment can begin with the same
        ' heading after a column break.
        htmlTableProductString &= "<table border='0' cellspading='0' cellspacing='1px' align='left' bgcolor='black' style='font-size:11px;width:100%;'>"
        htmlTableProductString &= "<tr align='center' bgcolor='LightGrey'>"
        htmlTableProductString &= "<td style='font-size:10px;text-align:left'>" + Sku + " " + DataManagerProducts.ProductTypeNames(CurrentProductId).ToString().ToUpper() + "</td>"
        htmlTableProductString &= "<td style='font-size:10px;width:35px;' align='center'>IN</td>"
        htmlTableProductString &= "<td style='font-size:10px;width:35px;' align='center'>OUT</td>"
        htmlTableProductString &= "</tr>"
        htmlBodyString &= htmlTableProductString.ToString()
        For Each drDetail As DataRow In dtDetail.Rows
            ' Items with zero bunches are skipped and take no line.
            If Not drDetail("TotalBunches") = 0 Then

                ' The check runs before a row is added. With a budget of 26 and the column at 10
                ' lines, a group adds its heading (11) and then 15 rows, reaching 26 with a
                ' segment count of 16. The next row closes that segment, queues it, and starts a
                ' fresh one.
                If CounterLines = NumberLines Then
                    htmlBodyString &= "</table>"
                    aggregatorArray = New String(2) {}
                    aggregatorArray(0) = htmlBodyString.ToString()
                    aggregatorArray(1) = counter.ToString()
                    TablesLines.Add(aggregatorArray)
                    htmlBodyString = ""
                    htmlBodyString &= htmlTableProductString.ToString()
                    ' Both counters restart at 1 because the repeated heading takes the first line
                    ' of the new column.
                    CounterLines = 1
                    counter = 1
                End If
                htmlBodyString &= "<tr height='20' bgcolor='white'>"
                ' The full item name also goes in the title attribute, so it stays readable on
                ' hover when the label is cut off with an ellipsis. The code is the product code,
                ' a dash and the recipe id padded to five digits, so recipe 42 shows as 00042.
                htmlBodyString &= "<td style='font-size:10px;' align='left' title='" + CStr(drDetail("Name")) + "'><label style='text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" + DataManagerProducts.ProductCodes(CInt(CStr(drDetail("ProductId")))) + "-" + Format(drDetail("RecipeId"), "00000") + " " + CStr(drDetail("Name")) + "</label></td>"
                htmlBodyString &= "<td style='font-size:10px;' align='right'>" + CStr(drDetail("TotalBunches")) + "</td>"
                htmlBodyString &= "<td style='font-size:10px;' align='right'>&nbsp;</td>"
                htmlBodyString &= "</tr>"
                counter += 1
                CounterLines = CounterLines + 1
            End If
        Next
        htmlBodyString &= "</table>"
        If CounterLines = NumberLines Then
            CounterLines = 0
        End If
        aggregatorArray = New String(2) {}
        aggregatorArray(0) = htmlBodyString.ToString()
        aggregatorArray(1) = counter.ToString()
        ' The last segment is always queued, even when it holds only the heading. This happens
        ' when the heading itself lands on the last line of a column.
        TablesLines.Add(aggregatorArray)
        htmlAggregatorString &= htmlBodyString
        ' Only the last segment's HTML is returned; earlier segments exist only in TablesLines.
        Return htmlAggregatorString
    End Function
    ''' <summary>
    ''' Lays the queued segments out as pages with two 333px columns. The outer loop fills the left
    ''' column, and the inner loop fills the right one. Because segments from
    ''' CreateProductTableAlrezaLines add up to exactly NumberLines per full column, simple equality
    ''' tests find each column's end.
    ''' </summary>
    Public Function PrintAlrezaFooterTables(ByRef TablesLines As List(Of String()), ByVal HTMLHeaderString As String, ByVal HTMLFooterString As String, ByRef NumberLines As Integer) As String

        Dim aggregatorArray() As String = New String(2) {}

        ' NumberDetailPart holds the line count of the column being filled.
        Dim NumberDetailPart As Integer = 0

        Dim j As Integer
        ' pageIndex is the zero-based index of the page being written.
        Dim pageIndex As Integer = 0
        Dim htmlString As String
        ' index is also advanced inside the loop body, so after the right column is filled the
        ' outer loop resumes past the segments already placed.
        For index As Integer = 0 To TablesLines.Count - 1
            'Aqui se anade el HTmlHeaderString al inicio de linea
            If NumberDetailPart = 0 Then


                htmlString &= "<div style='position:absolute;width:8in;height:11.00in;top:" + "0px;text-align:center;'>"
                htmlString &= "<div id='divGroup' style='position:relative;left:-8px;top:5px;width:666px;height:880px;'>"
                ' pageIndex is zero-based. It gives each page's logo a distinct id (imgLogo0,
                ' imgLogo1, ...), while the page label shows pageIndex + 1.
                htmlString &= HTMLHeaderString.Replace("<ImageIndexValue>", pageIndex.ToString()).Replace("<PageIndex>", (pageIndex + 1).ToString())
                htmlString &= "<table id='tblTable' style='position:relative;left:-8px;top:5px;width:100%;'>"
                htmlString &= "<tr>"
                htmlString &= "<td valign='top'>"
                htmlString &= "<div id='divProductsLineTable' style='width:333px;'>"
                htmlString &= "<table border='0' cellspading='0' cellspacing='0' style='width:333px;'>"
            End If
            'Aqui preguntamos si el index que esta caminando es diferente al NumberLines
            'para asi pintar el detalle normal.
            'Si el index que esta caminando es igual al NumberLines cerramos la tabla padre incluyendo el
            'HtmlFooterString.
            If NumberDetailPart = NumberLines Then
                NumberDetailPart = 0
                ' The fill has just been reset, so this test always passes and the right column is
                ' always opened.
                If NumberDetailPart = 0 Then
                    htmlString &= "</table>"
                    htmlString &= "</div>"
                    htmlString &= "</td>"
                    htmlString &= "<td valign='top'>"
                    htmlString &= "<div id='divProductsLineTable' style='width:333px;'>"
                    htmlString &= "<table border='0' cellspading='0' cellspacing='0' style='width:333px;'>"
                End If
                ' j and index advance together, so j serves only to bound the loop, and index ends
                ' on the first segment not yet placed.
                For j = index To TablesLines.Count - 1
                    'Aqui verificamos de una vez si esta el HTML completo en la cola que nos 
                    'tengo pueda exceder la ultima pagina.Ahora verificamos para ver si se puede
                    'llenar esa pagina.Si se puede llenar, manda a llenar la pagina.
                    If NumberDetailPart < NumberLines Then
                        aggregatorArray = TablesLines(index)
                        htmlString &= "<tr><td>"
                        htmlString &= aggregatorArray(0)
                        htmlString &= "</td></tr>"
                        NumberDetailPart += CInt(aggregatorArray(1))
                    Else
                        NumberDetailPart = 0
                        Exit For
                    End If
                    index = index + 1
                Next
                ' A new page is opened only if segments remain; when the right column used the
                ' last segment, index equals the count and the final closing markup handles the
                ' page.
                If index < TablesLines.Count Then
                    htmlString &= "</table>"
                    htmlString &= "</div>"
                    htmlString &= "</td>"
                    htmlString &= "</tr>"
                    htmlString &= "</table>"
                    htmlString &= "</div>"
                    htmlString &= HTMLFooterString.ToString()
                    htmlString &= "</div>"
                    pageIndex += 1
                    ' Pages are stacked by absolute position 1055px apart, so the third page
                    ' (pageIndex = 2) starts at 2110px.
                    htmlString &= "<div style='position:absolute;width:8in;height:11.00in;top:" + (pageIndex * 1055).ToString() + "px;text-align:center;'>"
                    htmlString &= "<div id='divGroup' style='position:relative;left:-8px;top:5px;width:666px;height:880px;'>"
                    htmlString &= HTMLHeaderString.Replace("<ImageIndexValue>", pageIndex.ToString()).Replace("<PageIndex>", (pageIndex + 1).ToString())
                    htmlString &= "<table id='tblTable' style='position:relative;left:-8px;top:5px;width:100%;'>"
                    htmlString &= "<tr>"
                    htmlString &= "<td valign='top'>"
                    htmlString &= "<div id='divProductsLineTable' style='width:333px;'>"
                    htmlString &= "<table border='0' cellspading='0' cellspacing='0' style='width:333px;'>"
                End If
            End If

            ' This writes the segment at index into the left column. When the inner loop has
            ' already placed every segment, index equals the count and the outer loop ends.
            If Not index = TablesLines.Count Then
                aggregatorArray = TablesLines(index)
                htmlString &= "<tr><td aling='left'>"
                htmlString &= aggregatorArray(0)
                htmlString &= "</td></tr>"
                NumberDetailPart += CInt(aggregatorArray(1))
            Else
                Exit For

            End If
        Next
        ' These close the columns, the page table and the page containers of the last page, which
        ' also gets the footer.
        htmlString &= "</table>"
        htmlString &= "</div>"
        htmlString &= "</td>"
        htmlString &= "</tr>"
        htmlString &= "</table>"
        htmlString &= "</div>"
        htmlString &= HTMLFooterString.ToString()
        htmlString &= "</div>"
        ' The total page count is known only here, so it replaces the placeholder in every page
        ' header at once. The "Consumer Bunch" replacement is case-sensitive, so upper-cased type
        ' names are left unchanged.
        htmlString = htmlString.Replace("Consumer Bunch", "GARDEN BUNCH").Replace("<TotalPages>", (pageIndex + 1).ToString())
        Return htmlString

    End Function

End Class
