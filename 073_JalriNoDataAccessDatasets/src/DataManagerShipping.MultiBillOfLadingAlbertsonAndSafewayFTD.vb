' Builds two printable order-acknowledgment documents as HTML strings, each from the lines of one
' store order plus customer and company lookups made through sibling data managers. Each method
' reads header fields from the first order line and emits a fixed sequence of tables: a company
' header with the logo, bill-to and ship-to boxes, terms, one row per line that has boxes, and a
' totals row. As the last step it swaps a logo placeholder for the result of LoadImageLogo.
' Running totals build up in the same loop that writes the line rows. Name, address, PO, invoice,
' slot and UPC text pass through EncodeHtmlText before they are concatenated, and the placeholder
' swap relies on that. The second method also reads a separate order record for a comments footer.
Imports JalriNo.General.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities.DataGroups
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Datasets
Imports JalriNo.Flowers.DataAccess
Imports System.Data
Imports System.Net
Imports GenCode128
Imports JalriNo.Common.DataAccess

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "  Methods  "

#Region "Menu"

#End Region

    ''' <summary>
    ''' Returns one complete acknowledgment as HTML for StoreOrderId. CompanyId selects the header
    ''' company and logo. ImageIndex is appended to the logo img id, so several documents rendered
    ''' into one page get distinct ids when callers pass distinct indexes. Header values are read
    ''' only from the first order line, so if lines differ in PO, store or due date, only the first
    ''' line's values appear.
    ''' </summary>
    Public Function GetMultiBillOfLadingAlbertsonHTMLString(ByVal StoreOrderId As Integer,
                                                 ByVal CompanyId As Integer,
                                                 ByVal ImageIndex As Integer) As String
        Dim _dmSales As New DataManagerSales(ConnectionString)
        Dim _dmCustomers As New DataManagerCustomers(ConnectionString)
        Dim _dmCompanies As New DataManagerCompanies(ConnectionString)

        Dim _return As String = ""

        Dim _data As New DataTable
        Dim _rowOrder As DataRow

        Dim _upc As String
        Dim _bd As String
        Dim _company As String
        Dim _state As String
        Dim _amount As Double
        Dim _total As Double

        Dim _co As New DataManagerCompanies.Address

        Dim _shipTo As New DataManagerCompanies.Address
        Dim _billTo As New DataManagerCompanies.Address
        _shipTo = New DataManagerCompanies.Address
        _billTo = New DataManagerCompanies.Address

        ' Every later step depends on this table: its first row feeds the header, and every row
        ' feeds the line table and the totals.
        _data = _dmSales.GetStoreOrderLines(StoreOrderId)

        Dim _po As String
        Dim _idx As Integer
        Dim _orderDate As String
        Dim _invoice As String

        ' With no lines, _po, _invoice and _orderDate stay Nothing. EncodeHtmlText and VB string
        ' concatenation both turn Nothing into empty text, so those header cells print blank and
        ' the totals print as zero, for example $0.000.
        If _data.Rows.Count > 0 Then
            _rowOrder = _data.Rows(0)
            _po = _rowOrder("PONumber").ToString
            ' Ship-to is looked up by the line's StoreId while bill-to uses CustomerId, so the two
            ' boxes can show different parties.
            _shipTo = _dmCustomers.GetShippingAddress(_rowOrder("StoreId"))
            _billTo = _dmCustomers.GetBillingAddress(_rowOrder("CustomerId"))
            ' When IntegrationOrderNumber is DBNull, the invoice number falls back to the store
            ' order id padded to at least six digits: 42 prints as 000042, while 1234567 keeps all
            ' seven digits.
            If Not _rowOrder("IntegrationOrderNumber") Is System.DBNull.Value Then
                _invoice = _rowOrder("IntegrationOrderNumber").ToString
            Else
                _invoice = StoreOrderId.ToString("#000000")
            End If

            ' Formatting with the invariant culture fixes the output as two-digit month, day and
            ' four-digit year with slashes, whatever the server culture. A DueDate whose text
            ' cannot be parsed throws here.
            _orderDate = Date.Parse(_rowOrder("DueDate")).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If

        Dim _unitAmount As Integer
        Dim _totalUnits As Integer
        Dim _box As Integer

        ' The logo data is fetched here but used only at the very end, when the placeholder inside
        ' the img tag is replaced.
        Dim _logoData As String = _dmCompanies.GetCompanyLogo(CompanyId)
        Dim _logoSize As Integer = 100

        Dim _msg As String
        Dim _totalBoxes As Integer
        Dim _phone As String

        ' The company address supplies the header name, street line, state and phone. _co.Name is
        ' trimmed further down, so the lookup must return a name that is not Nothing, or Trim
        ' throws.
        _co = _dmCompanies.GetCompanyAddress(CompanyId)
        _phone = _co.Phone


        _return += "<br><br>"

        _return += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"

        _return += "<tr>"
        ' The logo cell spans five rows, so the company lines and the date, PO and invoice column
        ' sit to its right.
        _return += "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"
        ' "<src>" is a placeholder token that the Replace at the end swaps for the logo.
        ' Replace hits every occurrence. Text from the data is HTML-encoded, so it turns into
        ' "&lt;src&gt;" and cannot match.
        _return += "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"

        _return += "</td>"

        _return += "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        _return += "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        _return += "<td style='width:100px;'>" & _orderDate & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td style='text-align:center;vertical-align:bottom'>" & EncodeHtmlText(_co.Name) & "</td>"
        _return += "<td><b>P.O#:</b></td>"
        _return += "<td>" & EncodeHtmlText(_po) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td style='text-align:center;vertical-align:middle'>" & EncodeHtmlText(_co.Street) & ", " & EncodeHtmlText(_co.City) & " " & EncodeHtmlText(_co.State) & " " & EncodeHtmlText(_co.ZipCode) & "</td>"
        _return += "<td><b>INVOICE/ORDER #:</b></td>"
        _return += "<td>" & EncodeHtmlText(_invoice) & "</td>"
        _return += "</tr>"

        ' Both branches add exactly two rows, so the header always has the same number of rows.
        ' For one hard-coded company name, the first row carries a fixed vendor number and the
        ' state moves to the second row. Otherwise the state comes first and an empty row follows.
        ' The comparison is exact and case-sensitive after trimming.
        If _co.Name.Trim = "Torvovio North Bouquet Co." Then
            _return += "<tr>"
            _return += "<td style='text-align:center;vertical-align:top'>Vendor DSD# 1100852</td>"
            _return += "<td></td>"
            _return += "<td></td>"
            _return += "</tr>"
            _return += "<tr>"
            _return += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(_co.State) & "</td>"
            _return += "<td></td>"
            _return += "<td></td>"
            _return += "</tr>"
        Else
            _return += "<tr>"
            _return += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(_co.State) & "</td>"
            _return += "<td></td>"
            _return += "<td></td>"
            _return += "</tr>"
            _return += "<tr>"
            _return += "<td></td>"
            _return += "<td></td>"
            _return += "<td></td>"
            _return += "</tr>"
        End If

        _return += "<tr>"
        _return += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(_phone) & "</td>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "</tr>"
        _return += "</table><br />"

        _return += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        _return += "<tr>"
        _return += "<td style='width:50%;text-align:center'>"

        ' Bill-to and ship-to sit in the two halves of one outer row. Each is a fixed 300 by 90
        ' pixel bordered table with a name, a street and a city, state and zip line.
        _return += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        _return += "<tr>"
        _return += "<td><b>Bill To:</b></td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_billTo.Name) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_billTo.Street) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        ' Customer addresses print StateCode here, while the company header above prints State.
        _return += "<td>" & EncodeHtmlText(_billTo.City) & ", " & EncodeHtmlText(_billTo.StateCode) & " " & EncodeHtmlText(_billTo.ZipCode) & "</td>"
        _return += "</tr>"
        _return += "</table>"
        _return += "</td>"


        _return += "<td style='width:50%;text-align:center'>"
        _return += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        _return += "<tr>"
        _return += "<td><b>Ship To:</b></td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_shipTo.Name) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_shipTo.Street) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_shipTo.City) & ", " & EncodeHtmlText(_shipTo.StateCode) & " " & EncodeHtmlText(_shipTo.ZipCode) & "</td>"
        _return += "</tr>"
        _return += "</table>"
        _return += "</td>"
        _return += "</tr>"
        _return += "</table><br>"

        _return += "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        _return += "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        _return += "<td style='width:15%'>CUSTOMER No.</td>"
        _return += "<td style='width:45%'>TERMS/SHIP VIA</td>"
        _return += "<td style='width:40%'>SHIPPING INSTRUCTIONS</td>"
        _return += "</tr>"
        _return += "<tr style='text-align:center;font-size:8pt;height:30px'>"
        ' The customer number and terms are literal text, identical for every order. In this row
        ' only the delivery instruction takes data: the ship-to name.
        _return += "<td style='text-align:left;background:white;'>000000038501</td>"
        _return += "<td style='text-align:left;background:white;'>Net 30<br />Torvovio Truck </td>"
        ' The nowrap and ellipsis styling keeps a long ship-to name on one line inside the cell.
        _return += "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & EncodeHtmlText(_shipTo.Name) & "</label></td>"
        _return += "</tr>"
        _return += "</table>"


        ' The totals table after the loop sizes its cells close to these column widths. Changing
        ' columns here usually needs a matching change there to keep the totals under their
        ' columns.
        _return += "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        _return += "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        _return += "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        _return += "<td>UPC</td>"
        _return += "<td style='width:040px'>UNITS</td>"
        _return += "<td style='width:110px'>QUANTITY</td>"
        _return += "<td style='width:020px'>UM</td>"
        _return += "<td style='width:040px'>UNIT<br>PRICE</td>"
        _return += "<td style='width:020px'>DIS </td>"
        _return += "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        _return += "</tr>"

        ' The loop reuses _rowOrder, which held the first row for the header. The header values
        ' were already copied into locals and written out, so replacing the row does not change
        ' them.
        For Each _rowOrder In _data.Rows

            _bd = _dmSales.GetUPCFromOrderLine(_rowOrder("LineId"), True)
            ' The UPC comes from a separate lookup keyed by LineId, made once per line.
            _upc = _dmSales.GetUPCFromOrderLine(_rowOrder("LineId"), True)
            ' _box is the box count for this line.
            _box = Integer.Parse(_rowOrder("Boxes"))
            ' Amount is the line's stored extended price. It is printed and summed as is, not
            ' recomputed from price and quantity.
            _amount = Double.Parse(_rowOrder("Amount"))

            ' Quantity in units is boxes times pack: 3 boxes of pack 12 give 36, printed as 36.00.
            ' Boxes and Pack must hold whole-number text, because a value such as 3.00 makes
            ' Integer.Parse throw. A product beyond the Integer range raises OverflowException.
            _unitAmount = Integer.Parse(_rowOrder("Boxes")) * Integer.Parse(_rowOrder("Pack"))

            ' The totals grow before the zero-box check below. A line with 0 boxes prints no row,
            ' but its Amount still counts toward the dollar total.
            _total += _amount
            _totalUnits += _unitAmount
            ' _totalBoxes holds the running box count printed in the Total row.
            _totalBoxes += _box

            ' Only lines with a nonzero box count get a table row, so a negative count still
            ' prints.
            If Integer.Parse(_box) <> 0 Then
                _return += "<tr style='font-size:8pt;height:70px; background-color:white; vertical-align:middle;'>"
                ' Without a slot the cell starts with a line break, so the name stays on the
                ' second line and lines up with rows that have a slot.
                If Not _rowOrder("Slot") Is System.DBNull.Value Then
                    _return += "<td>" & EncodeHtmlText(_rowOrder("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(_rowOrder("Name").ToString) & "</label></td>"
                Else
                    _return += "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(_rowOrder("Name").ToString) & "</label></td>"
                End If
                ' Price is converted from the row implicitly, so a DBNull price on a printed line
                ' raises InvalidCastException.
                Dim _price As Decimal = _rowOrder("Price")

                _return += "<td>" & EncodeHtmlText(_upc) & "</td>"
                _return += "<td><label style='width:040px; text-align:right;'>" & _box.ToString("#,###,###,###0") & "</label><br></td>"
                _return += "<td><label style='width:110px; text-align:right;'>" & _unitAmount.ToString("#,###,###,###0.00") & "</label></td>"
                _return += "<td style='text-align:left;'>EA</td>"
                ' Prices use three decimals and a literal dollar sign: 1.5 prints as $1.500 and
                ' 1234.5 as $1,234.500.
                _return += "<td style='text-align:right;width:040px'>" & _price.ToString("$#,###,###,###0.000") & "</td>"
                ' The discount column always shows the literal 0.
                _return += "<td style='text-align:right;'>0</td>"
                _return += "<td style='text-align:right;width:100px'>" & _amount.ToString("$#,###,###,###0.000") & "</td>"
                _return += "</tr>"

            End If

        Next

        _return += "</table>"

        _return += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        _return += "<tr style='font-size:8pt;'>"

        _return += "<td></td>"
        _return += "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        ' The box total prints with digit grouping and no decimals. The unit total uses two
        ' decimals even though it is a whole number, so 1234 units show as 1,234.00.
        _return += "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & _totalBoxes.ToString("#,###,###,###0") & "</b></td>"
        _return += "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & _totalUnits.ToString("#,###,###,###0.00") & "</b></td>"
        _return += "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        _return += "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & _total.ToString("$#,###,###,###0.000") & "</b></td>"

        _return += "</tr>"
        _return += " <tr valign='bottom' style='font-size:8pt;'>"
        ' The leading line breaks push the signature label down toward the underscore line in the
        ' next cell, which the bottom vertical alignment of the row keeps level.
        _return += "<td> <br> <br> <br><br><br><b>Signature:</b></td>"
        _return += "<td colspan='2'>_____________________________________________</td>"
        _return += "</tr>"
        _return += "</table>"

        ' LoadImageLogo receives the raw logo data fetched at the start. Its result is inserted
        ' without encoding, and because the placeholder sits inside the img tag, that text becomes
        ' part of the tag's attributes.
        Dim _lo As String = LoadImageLogo(_logoData)
        _return = _return.Replace("<src>", _lo)


        Return _return

    End Function

    ''' <summary>
    ''' Builds the same kind of acknowledgment with these differences: both addresses come from the
    ''' line's CustomerId, the header has a single phone row and no name-specific rows, and the
    ''' bill-to box repeats the company phone. The quantity cell also adds a Pack line, rows are
    ''' shorter, there is no signature line, and the order's Comments print in a footer. OrderId
    ''' must identify an existing order, because its first row is read unconditionally.
    ''' </summary>
    Public Function GetMultiBillOfLadingSafewayFTDHTMLString(ByVal StoreOrderId As Integer,
                                                 ByVal CompanyId As Integer,
                                                 ByVal OrderId As Integer,
                                                 ByVal ImageIndex As Integer) As String
        Dim _dmSales As New DataManagerSales(ConnectionString)
        Dim _dmCustomers As New DataManagerCustomers(ConnectionString)
        Dim _dmCompanies As New DataManagerCompanies(ConnectionString)

        ' _return starts as Nothing. VB concatenation treats a Nothing string as empty, so the
        ' first append still yields just the line breaks.
        Dim _return As String

        Dim _data As New DataTable
        Dim _orderInfo As New DataTable
        Dim _rowOrder As DataRow

        Dim _upc As String
        Dim _bd As String
        Dim _company As String
        Dim _state As String
        Dim _amount As Double
        Dim _total As Double

        Dim _co As New DataManagerCompanies.Address

        Dim _shipTo As New DataManagerCompanies.Address
        Dim _billTo As New DataManagerCompanies.Address
        Dim _phone As String = ""

        _data = _dmSales.GetStoreOrderLines(StoreOrderId)
        ' The order record is read only for its Comments column.
        _orderInfo = _dmSales.GetOrder(OrderId)
        Dim _po As String
        Dim _idx As Integer
        Dim _orderDate As String
        Dim _invoice As String
        Dim _comments As String
        ' Rows(0) is read without a row-count check, so an OrderId with no order row raises an
        ' exception. A DBNull comment leaves _comments as Nothing, which prints as empty text in
        ' the footer.
        If Not _orderInfo.Rows(0)("Comments") Is DBNull.Value Then
            _comments = _orderInfo.Rows(0)("Comments")
        End If
        If _data.Rows.Count > 0 Then
            _rowOrder = _data.Rows(0)
            _po = _rowOrder("PONumber").ToString
            ' The shipping lookup gets the customer id here, not the store id used in the method
            ' above, so both boxes come from the same key.
            _shipTo = _dmCustomers.GetShippingAddress(_rowOrder("CustomerId"))
            _billTo = _dmCustomers.GetBillingAddress(_rowOrder("CustomerId"))
            If Not _rowOrder("IntegrationOrderNumber") Is System.DBNull.Value Then
                _invoice = _rowOrder("IntegrationOrderNumber").ToString
            Else
                _invoice = StoreOrderId.ToString("#000000")
            End If

            _orderDate = Date.Parse(_rowOrder("DueDate")).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If

        Dim _aq As Integer
        Dim _totalUnits As Integer
        Dim _totalBoxes As Integer

        Dim _logoData As String = _dmCompanies.GetCompanyLogo(CompanyId)
        Dim _logoSize As Integer = 100

        Dim _msg As String

        _co = _dmCompanies.GetCompanyAddress(CompanyId)

        _return += "<br><br>"

        _return += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"


        _return += "<tr>"
        _return += "<td id='imgContainer' rowspan='5' style='width:160px;height:160px;vertical-align:top'>"

        _return += "<img id='imgLogo" & ImageIndex.ToString & "' <src> runat='server' />"

        _return += "</td>"

        _return += "<td style='font-weight:bold;text-align:center'>ORDER ACKNOWLEDGMENT</td>"
        _return += "<td style='width:120px;font-weight:bold;'>ORDER DATE:</td>"
        _return += "<td style='width:100px;'>" & _orderDate & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td style='text-align:center;vertical-align:bottom'>" & EncodeHtmlText(_co.Name) & "</td>"
        _return += "<td><b>P.O#:</b></td>"
        _return += "<td>" & EncodeHtmlText(_po) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td style='text-align:center;vertical-align:middle'>" & EncodeHtmlText(_co.Street) & ", " & EncodeHtmlText(_co.City) & " " & EncodeHtmlText(_co.State) & " " & EncodeHtmlText(_co.ZipCode) & "</td>"
        _return += "<td><b>INVOICE/ORDER #:</b></td>"
        _return += "<td>" & EncodeHtmlText(_invoice) & "</td>"
        _return += "</tr>"

        _return += "<tr>"
        ' Only one row follows the invoice line here, the company phone; there are no state or
        ' vendor rows.
        _return += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(_co.Phone) & "</td>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "</tr>"

        _return += "</table><br />"


        _return += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        _return += "<tr>"
        _return += "<td style='width:50%;text-align:center'>"

        _return += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        _return += "<tr>"
        _return += "<td><b>Bill To:</b></td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_billTo.Name) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_billTo.Street) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_billTo.City) & ", " & EncodeHtmlText(_billTo.StateCode) & " " & EncodeHtmlText(_billTo.ZipCode) & "</td>"
        _return += "</tr>"
        ' The bill-to box also carries the company phone, followed by two empty rows.
        _return += "<tr>"
        _return += "<td style='text-align:center;vertical-align:top'>" & EncodeHtmlText(_co.Phone) & "</td>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "<td></td>"
        _return += "</tr>"
        _return += "</table>"
        _return += "</td>"

        _return += "<td style='width:50%;text-align:center'>"
        _return += "<table border='0' style='width:300px;height:90px;border:solid 1px black;left:10px;' cellspacing='1'>"
        _return += "<tr>"
        _return += "<td><b>Ship To:</b></td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_shipTo.Name) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_shipTo.Street) & "</td>"
        _return += "</tr>"
        _return += "<tr>"
        _return += "<td>" & EncodeHtmlText(_shipTo.City) & ", " & EncodeHtmlText(_shipTo.StateCode) & " " & EncodeHtmlText(_shipTo.ZipCode) & "</td>"
        _return += "</tr>"
        _return += "</table>"
        _return += "</td>"
        _return += "</tr>"
        _return += "</table><br>"

        _return += "<table style='width:100%;background-color:gray;left:10px;' cellspacing='1' cellpadding='0'>"
        _return += "<tr style='text-align:center;font-size:8pt;background-color:lightgrey;'>"
        _return += "<td style='width:15%'>CUSTOMER No.</td>"
        _return += "<td style='width:40%'>TERMS/SHIP VIA</td>"
        _return += "<td style='width:45%'>SHIPPING INSTRUCTIONS</td>"
        _return += "</tr>"
        _return += "<tr style='text-align:center;font-size:8pt;height:30px'>"
        _return += "<td style='text-align:left;background:white;'>000000038501</td>"
        _return += "<td style='text-align:left;background:white;'>Net 30<br />Torvovio Truck </td>"
        _return += "<td style='text-align:left;background:white;' valign='top'><label style='width:100%;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>Deliver to " & EncodeHtmlText(_shipTo.Name) & "</label></td>"
        _return += "</tr>"
        _return += "</table>"


        _return += "<table border='0' cellpadding='0' cellspacing='1' style='width:100%;background-color:gray;left:10px;'>"
        _return += "<tr style='font-size:8pt;background-color:lightgrey;text-align:center'>"
        _return += "<td style='width:200px'>SLOT/DESCRIPTION</td>"
        _return += "<td>UPC</td>"
        ' The column holds the box count in both layouts; only this header reads BOXES where the
        ' other reads UNITS.
        _return += "<td style='width:040px'>BOXES</td>"
        _return += "<td style='width:110px'>QUANTITY</td>"
        _return += "<td style='width:020px'>UM</td>"
        _return += "<td style='width:040px'>UNIT<br>PRICE</td>"
        _return += "<td style='width:020px'>DIS </td>"
        _return += "<td style='width:100px'>EXTENDED<br>PRICE</td>"
        _return += "</tr>"

        Dim _box As Integer
        Dim _unitAmount As Integer

        For Each _rowOrder In _data.Rows

            _upc = _dmSales.GetUPCFromOrderLine(_rowOrder("LineId"), True)
            _box = Integer.Parse(_rowOrder("Boxes"))
            _amount = Double.Parse(_rowOrder("Amount"))
            ' Units are boxes times pack, as in the method above, with the same whole-number and
            ' overflow rules for Integer.Parse and the multiplication.
            _unitAmount = Integer.Parse(_rowOrder("Boxes")) * Integer.Parse(_rowOrder("Pack"))
            _total += _amount
            _totalUnits += _unitAmount
            ' The totals grow before the zero-box check, so a line with 0 boxes is left out of the
            ' table but its Amount still counts toward the dollar total.
            _totalBoxes += _box


            If Integer.Parse(_box) <> 0 Then
                _return += "<tr style='font-size:8pt;height:30px; background-color:white; vertical-align:middle;'>"
                If Not _rowOrder("Slot") Is System.DBNull.Value Then
                    _return += "<td>" & EncodeHtmlText(_rowOrder("Slot").ToString) & "<br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(_rowOrder("Name").ToString) & "</label></td>"
                Else
                    _return += "<td><br><label style='width=184px;text-overflow:ellipsis; overflow:hidden;white-space:nowrap;'>" & EncodeHtmlText(_rowOrder("Name").ToString) & "</label></td>"
                End If
                Dim _price As Decimal = _rowOrder("Price")

                _return += "<td>" & EncodeHtmlText(_upc) & "</td>"
                _return += "<td><label style='width:040px; text-align:right;'>" & _box.ToString("#,###,###,###0") & "</label><br></td>"
                ' Below the unit quantity the cell adds a "Pack N Wet" line with the row's Pack
                ' value: Boxes 2 and Pack 10 show 20.00 above "Pack 10 Wet".
                _return += "<td><label style='width:110px; text-align:right;'>" & _unitAmount.ToString("#,###,###,###0.00") & "</label><br><label style='width:100%;text-align:left'>Pack " & EncodeHtmlText(_rowOrder("Pack").ToString) & " Wet</label></td>"
                _return += "<td style='text-align:left;'>EA</td>"
                _return += "<td style='text-align:right;width:040px'>" & _price.ToString("$#,###,###,###0.000") & "</td>"
                _return += "<td style='text-align:right;'>0</td>"
                _return += "<td style='text-align:right;width:100px'>" & _amount.ToString("$#,###,###,###0.000") & "</td>"
                _return += "</tr>"
            End If
        Next

        _return += "</table>"

        _return += "<table style='width:100%;left:10px;' border='0' cellspacing='0'>"
        _return += "<tr style='font-size:8pt;'>"
        _return += "<td></td>"
        _return += "<td style='width:20px;text-align:right'><b>Total:</b></td>"
        _return += "<td style='width:38px;text-align:right;border-style:ridge;border-width:2px;'><b>" & _totalBoxes.ToString("#,###,###,###0") & "</b></td>"
        _return += "<td style='width:108px;text-align:right;border-style:ridge;border-width:2px;'><b>" & _totalUnits.ToString("#,###,###,###0.00") & "</b></td>"
        _return += "<td style='width:96px;text-align:right;border-style:ridge;border-width:0px;'></td>"
        _return += "<td style='width:98px;text-align:right;border-style:ridge;border-width:2px;'><b>" & _total.ToString("$#,###,###,###0.000") & "</b></td>"
        _return += "</tr>"


        _return += "</table>"

        ' This table is absolutely positioned 900 pixels from the top of its containing block. The
        ' comments therefore stay in a fixed place however many line rows come before them.
        _return += "<table style='width:100%;left:10px;top:900px;position:absolute' border='0' ' cellspacing='0'>"
        _return += "<tr style='font-size:8pt;'>"
        _return += "<td style='width:200px' colspan='3'></td>"
        ' Comments pass through EncodeHtmlText, so markup characters in them print as literal
        ' text.
        _return += "<td style='text-align:left'>" & EncodeHtmlText(_comments) & "</td>"
        _return += "</tr>"

        _return += "</table>"

        ' As in the method above, the logo markup is inserted last, and the one Replace fills the
        ' placeholder written into the img tag at the top.
        Dim _lo As String = LoadImageLogo(_logoData)
        _return = _return.Replace("<src>", _lo)


        Return _return



    End Function

    ''' <summary>
    ''' Converts any value to text and HTML-encodes it. Convert.ToString turns Nothing into an empty
    ''' string, and DBNull into one as well, so callers can pass raw row values. HtmlEncode escapes
    ''' ampersands, angle brackets and both kinds of quote: "A&amp;B &lt;x&gt;" becomes "A&amp;amp;B
    ''' &amp;lt;x&amp;gt;", and an apostrophe becomes &amp;#39;, which keeps it from closing the
    ''' single-quoted attributes used throughout.
    ''' </summary>
    Private Shared Function EncodeHtmlText(ByVal value As Object) As String
        Return WebUtility.HtmlEncode(Convert.ToString(value))
    End Function


#End Region

End Class
