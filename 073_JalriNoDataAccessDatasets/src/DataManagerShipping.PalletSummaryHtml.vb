' Builds HTML fragments for pallet labels, item lists and storage locations in the shipping
' workflow, plus database helpers that number pallets and move boxes off pallets. Each builder
' concatenates table markup as a string. Text from the database is passed through
' WebUtility.HtmlEncode, while numbers and dates are written with fixed format patterns.
' GetPalletNumber supplies the "PALLET No." heading for every label variant by ranking the pallet
' among its invoice's pallets in PalletId order. AutomaticPrintPalletSummary fetches its own data:
' it queries the pallet's grouped boxes, then the order, and wraps a summary table and a detail
' table in one absolutely positioned page div.
Imports GenCode128
Imports System.Net

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns a one-row DataTable holding the item markup and its box total. A TypePackingList of
    ''' 2 repeats a four-row block per item: a Product header, the name, a Slot/BoxCode/Boxes
    ''' header, then the values. Any other value writes one shared header row and then one row per
    ''' item. With no rows, type 2 yields only the table tags, the other layout yields just the
    ''' header, and TotalBoxes is 0 in both cases.
    ''' </summary>
    Public Function getStrHTMLForItems(ByVal dtItems As DataTable, ByVal TypePackingList As Integer) As DataTable
        'type 2 = ProductAsItem y type 3 = BoxCodeAsItems
        Dim strHTML As String = ""
        ' Markup and box count go back together in one row, under columns "HTML" and "TotalBoxes",
        ' so the caller needs no second pass over the items to get the total.
        Dim dtHtml As New DataTable
        Dim itm As DataRow
        Dim TotalBoxes As Integer = 0
        dtHtml.Columns.Add("HTML", GetType(String))
        dtHtml.Columns.Add("TotalBoxes", GetType(Integer))
        Select Case TypePackingList
            Case 2 'ProductAsItem
                strHTML = "<table cellspacing='1' width='100%' style='font-size:25px;'>"
                For Each itm In dtItems.Rows
                    strHTML = strHTML & "<tr align='center' style='background-color:gray;'>"
                    strHTML = strHTML & "<td class='header' colspan='3'><b>Product</b></td>"
                    strHTML = strHTML & "</tr>"
                    strHTML = strHTML & "<tr align='center' style='background-color:white;'>"
                    ' ProductName and Slot are checked for DBNull and print "-" when empty.
                    ' BoxCode, Pack and Boxes are read with no check, so those columns must hold
                    ' values, because CStr and CInt throw on DBNull.
                    If Not itm.Item("ProductName") Is DBNull.Value Then
                        strHTML = strHTML & "<td colspan='3'>" & WebUtility.HtmlEncode(CStr(itm.Item("ProductName")).Trim) & "</td>"
                    Else
                        strHTML = strHTML & "<td colspan='3'>-</td>"
                    End If
                    strHTML = strHTML & "</tr>"
                    strHTML = strHTML & "<tr align='center' style='background-color:gray;'>"
                    strHTML = strHTML & "<td width='220' class='header'><b>Slot</b></td>"
                    strHTML = strHTML & "<td width='90' class='header'><b>BoxCode</b></td>"
                    strHTML = strHTML & "<td width='70' class='header'><b>Boxes</b></td>"
                    strHTML = strHTML & "</tr>"
                    strHTML = strHTML & "<tr align='center' style='background-color:white;'>"
                    If Not itm.Item("Slot") Is DBNull.Value Then
                        ' The slot is written at 85px and the box count at 65px, so these two
                        ' values stand out against the 25px table text in the per-product block.
                        strHTML = strHTML & "<td style='font-size:85px;'><b>" & WebUtility.HtmlEncode(CStr(itm.Item("Slot")).Trim) & "</b></td>"
                    Else
                        strHTML = strHTML & "<td>-</td>"
                    End If
                    ' Box code and pack size are joined with "x". For example, BoxCode "A12 " with
                    ' Pack 24 renders "A12x24", because the code is trimmed and the pack is
                    ' converted to text by the & operator.
                    strHTML = strHTML & "<td>" & WebUtility.HtmlEncode(CStr(itm.Item("BoxCode")).Trim) & "x" & itm.Item("Pack") & "</td>"
                    strHTML = strHTML & "<td style='font-size:65px;'><b>" & itm.Item("Boxes") & "<b></td>"
                    strHTML = strHTML & "</tr>"
                    ' The running total adds CInt of each row's Boxes. For example, rows with 3, 5
                    ' and 12 boxes return a TotalBoxes of 20.
                    TotalBoxes = TotalBoxes + CInt(itm.Item("Boxes"))
                Next
            ' This branch also covers type 3 and every other value, so unknown types fall back to
            ' the flat one-row-per-item layout.
            Case Else  'Boxcode as items

                strHTML = "<table cellspacing='1' width='100%' style='font-size:25px;'>"
                strHTML = strHTML & "<tr align='center' style='background-color:gray;'>"
                strHTML = strHTML & "<td width='220' class='header'>Slot</td>"
                strHTML = strHTML & "<td class='header'>Product</td>"
                strHTML = strHTML & "<td width='90' class='header'>BoxCode</td>"
                strHTML = strHTML & "<td width='70' class='header'>Boxes</td>"
                strHTML = strHTML & "</tr>"
                For Each itm In dtItems.Rows
                    strHTML = strHTML & "<tr align='center' style='background-color:white;'>"
                    If Not itm.Item("Slot") Is DBNull.Value Then
                        strHTML = strHTML & "<td><b>" & WebUtility.HtmlEncode(CStr(itm.Item("Slot")).Trim) & "</b></td>"
                    Else
                        strHTML = strHTML & "<td>-</td>"
                    End If
                    If Not itm.Item("ProductName") Is DBNull.Value Then
                        strHTML = strHTML & "<td>" & WebUtility.HtmlEncode(CStr(itm.Item("ProductName")).Trim) & "</td>"
                    Else
                        strHTML = strHTML & "<td>-</td>"
                    End If
                    strHTML = strHTML & "<td>" & WebUtility.HtmlEncode(CStr(itm.Item("BoxCode")).Trim) & "x" & itm.Item("Pack") & "</td>"
                    strHTML = strHTML & "<td><b>" & itm.Item("Boxes") & "<b></td>"
                    strHTML = strHTML & "</tr>"
                    TotalBoxes = TotalBoxes + CInt(itm.Item("Boxes"))
                Next
        End Select
        ' The closing tag is added after either branch, so both layouts share one end-of-table
        ' point.
        strHTML = strHTML & "</table>"
        dtHtml.Rows.Add(strHTML, TotalBoxes)
        Return dtHtml
    End Function

    ''' <summary>
    ''' Returns an empty string when dtOrders has no rows, so a caller can detect "no locations" by
    ''' testing for an empty result. Otherwise it writes one header row and one 50px row per
    ''' location. Zone, Area, RowId, ColumnStart, ColumnEnd and Level are read through CStr with no
    ''' DBNull check, so each must be non-null.
    ''' </summary>
    Public Function BuildStorageZoneAreaByOrders(ByVal dtOrders As DataTable) As String
        Dim Str As String = ""
        If dtOrders.Rows.Count > 0 Then
            Str = "<table cellspacing='1' width='100%' style='font-size:25px;'>"
            Str = Str & "<tr align='center' style='background-color:gray;'>"
            Str = Str & "<td style='font-size:35px;' class='header'><b>Zone</b></td>"
            Str = Str & "<td style='font-size:35px;' class='header'><b>Area</b></td>"
            Str = Str & "<td style='font-size:35px;' class='header'><b>Row</b></td>"
            Str = Str & "<td style='font-size:35px;' class='header'><b>Str Col</b></td>"
            Str = Str & "<td style='font-size:35px;' class='header'><b>End Col</b></td>"
            Str = Str & "<td style='font-size:35px;' class='header'><b>Level</b></td>"
            Str = Str & "</tr>"
            For Each item As DataRow In dtOrders.Rows
                Str = Str & "<tr align='center' style='background-color:white;'>"
                Str = Str & "<td style='font-size:50px;'>" & WebUtility.HtmlEncode(CStr(item.Item("Zone")).Trim) & "</td>"
                Str = Str & "<td style='font-size:50px;'>" & WebUtility.HtmlEncode(CStr(item.Item("Area")).Trim) & "</td>"
                Str = Str & "<td style='font-size:50px;'>" & WebUtility.HtmlEncode(CStr(item.Item("RowId")).Trim) & "</td>"
                Str = Str & "<td style='font-size:50px;'>" & WebUtility.HtmlEncode(CStr(item.Item("ColumnStart")).Trim) & "</td>"
                Str = Str & "<td style='font-size:50px;'>" & WebUtility.HtmlEncode(CStr(item.Item("ColumnEnd")).Trim) & "</td>"
                Str = Str & "<td style='font-size:50px;'>" & WebUtility.HtmlEncode(CStr(item.Item("Level")).Trim) & "</td>"
                Str = Str & "</tr>"
            Next
            Str = Str & "</table>"
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Builds a large-print shipping label. A logo row comes first, followed by the pallet number,
    ''' an oversized P.O. number at 140px and an oversized due date at 120px. TotalBoxes is taken as
    ''' a parameter, but this layout has no box-count cell. PONumber, Customer, Carrier and
    ''' CreatedBy are trimmed, so each must be a non-Nothing string or Trim throws.
    ''' </summary>
    Public Function BuildStrHtmlForShipping(ByVal InvoiceId As Integer, ByVal PalletId As Integer, ByVal PalletNumber As Integer, ByVal OrderId As Integer, ByVal LoadNumber As String, ByVal PONumber As String, ByVal Customer As String, ByVal Carrier As String, ByVal CreatedBy As String, ByVal DueDate As Date, ByVal TotalBoxes As Integer, ByVal CompLogo As String) As String
        Dim Str As String = ""


        Str = "<table cellspacing='1' width='100%' style='font-size:17px;'>"
        Str = Str & "<tr style='height:90px' align='center'>"
        ' The logo file name is encoded and appended to a relative Images/Logos path, so the
        ' rendered page must sit one folder below that directory for the image to resolve.
        Str = Str & "<td colspan='3' width='110'><img src='../Images/Logos/" & WebUtility.HtmlEncode(CompLogo) & "' style='width:200px;height:110px;'></td>"
        Str = Str & "</tr>"

        Str = Str & "<tr style='height:90px'>"

        ' GetPalletNumber runs its own query on every call and returns the pallet's 1-based
        ' position within the invoice, or -1 when the pallet is not listed.
        Str = Str & "<td width='170' style='font-size:40px'><b>PALLET No. " & GetPalletNumber(InvoiceId, PalletId) & "</b></td>"
        ' The "#0000000000" pattern pads the ID to ten digits. For example, PalletId 4521 prints
        ' as "0000004521".
        Str = Str & "<td><span style='font-size:40px;'>ID#:" & Format(PalletId, "#0000000000") & "</span></td>"

        Str = Str & "</tr>"

        Str = Str & "<tr style='height:160px' >"
        Str = Str & "<td style='font-size:40px'><b>P.O. #</b></td><td style='font-size:140px'><b>" & WebUtility.HtmlEncode(PONumber.Trim) & "</b></td>"
        Str = Str & "</tr>"

        ' The Load # row is written only when LoadNumber is not Nothing. Passing Nothing leaves
        ' that row out.
        If Not IsNothing(LoadNumber) And Not IsDBNull(LoadNumber) Then
            Str = Str & "<tr style='height:145px' >"
            Str = Str & "<td style='font-size:40px'>Load #</td><td style='font-size:40px'>" & WebUtility.HtmlEncode(LoadNumber.Trim) & "</td>"
            Str = Str & "</tr>"
        End If
        Str = Str & "<tr style='height:90px'>"
        ' The "#000000" pattern pads the order number to six digits. For example, 987 prints as
        ' "000987".
        Str = Str & "<td style='font-size:40px'>Order:</td><td style='font-size:40px'>" & Format(OrderId, "#000000") & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:90px'>"
        Str = Str & "<td style='font-size:40px'>Customer:</td><td style='font-size:50px'><b>" & WebUtility.HtmlEncode(Customer.Trim) & "</b></td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:90px'>"
        Str = Str & "<td style='font-size:40px'>Carrier:</td><td style='font-size:40px'>" & WebUtility.HtmlEncode(Carrier.Trim) & "</td>"
        Str = Str & "</tr>"

        Str = Str & "<tr style='height:160px' >"
        ' The "MM/dd/yyyy" pattern puts the month first. In .NET custom formats the "/" is
        ' replaced by the current culture's date separator.
        Str = Str & "<td style='font-size:40px'><b>DueDate:</b></td><td style='font-size:120px'><b>" & Format(DueDate, "MM/dd/yyyy") & "</b></td>"
        Str = Str & "</tr>"

        Str = Str & "<tr style='height:90px'>"
        Str = Str & "<td style='font-size:40px'>Created By:</td><td style='font-size:40px'>" & WebUtility.HtmlEncode(CreatedBy.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "</table>"

        Return Str

    End Function

    ''' <summary>
    ''' Builds a compact label with three parts: the logo on the left, the label rows in the middle,
    ''' and a large box count on the right. Both side cells use rowspan so they run the full height
    ''' of the label rows.
    ''' </summary>
    Public Function BuildStrHtmlForDefault(ByVal InvoiceId As Integer, ByVal PalletId As Integer, ByVal OrderId As Integer, ByVal LoadNumber As String, ByVal PONumber As String, ByVal Customer As String, ByVal Carrier As String, ByVal CreatedBy As String, ByVal DueDate As Date, ByVal TotalBoxes As Integer, ByVal CompLogo As String) As String
        Dim Str As String = ""
        ' RowSpan counts the rows the side cells must cover. The header, P.O., Order, Customer,
        ' Carrier, DueDate and Created By rows make 7, and the optional Load # row makes 8. Adding
        ' or removing a row below means changing these numbers, or the side cells will stop short
        ' or overrun.
        Dim RowSpan As Integer = 7
        If Not IsNothing(LoadNumber) And Not IsDBNull(LoadNumber) Then
            RowSpan = 8
        End If

        Str = "<table cellspacing='1' width='100%' style='font-size:17px;'>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td rowspan='" & RowSpan.ToString & "' width='110'><img src='../Images/Logos/" & WebUtility.HtmlEncode(CompLogo) & "' style='width:88px;height:110px;'></td>"
        Str = Str & "<td width='170' style='font-size:40px'><b>PALLET No. " & GetPalletNumber(InvoiceId, PalletId) & "</b></td>"
        Str = Str & "<td><span style='font-size:40px;'>ID#:" & Format(PalletId, "#0000000000") & "</span></td>"
        ' The box count is shown at 110px inside a fixed 150px cell. It is the only place this
        ' builder uses TotalBoxes.
        Str = Str & "<td rowspan='" & RowSpan.ToString & "' width='150' height='150' style='font-size:18px;font-weight:bold;' align='center' valign='middle'>Boxes:<br><span style='font-size:110px; width: 150px; height: 150px;'>" & TotalBoxes.ToString & "</span></td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:40px' >"
        Str = Str & "<td style='font-size:40px'>P.O. #</td><td style='font-size:40px'>" & WebUtility.HtmlEncode(PONumber.Trim) & "</td>"
        Str = Str & "</tr>"
        If Not IsNothing(LoadNumber) And Not IsDBNull(LoadNumber) Then
            Str = Str & "<tr style='height:40px' >"
            Str = Str & "<td style='font-size:40px'>Load #</td><td style='font-size:40px'>" & WebUtility.HtmlEncode(LoadNumber.Trim) & "</td>"
            Str = Str & "</tr>"
        End If
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td style='font-size:40px'>Order:</td><td style='font-size:40px'>" & Format(OrderId, "#000000") & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td>Customer:</td><td>" & WebUtility.HtmlEncode(Customer.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td>Carrier:</td><td>" & WebUtility.HtmlEncode(Carrier.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:40px' >"
        Str = Str & "<td style='font-size:40px'>DueDate:</td><td style='font-size:40px'>" & Format(DueDate, "MM/dd/yyyy") & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td>Created By:</td><td>" & WebUtility.HtmlEncode(CreatedBy.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "</table>"

        Return Str

    End Function

    ''' <summary>
    ''' Builds a label with a Code 128 barcode and no logo. It produces two tables: the first holds
    ''' the pallet details, the barcode and the box count, and the second holds a large P.O. number
    ''' and due date. PONumber, Customer, Carrier and CreatedBy must be non-Nothing because each is
    ''' trimmed.
    ''' </summary>
    Public Function BuildStrHtmlForBarCode(ByVal InvoiceId As Integer, ByVal PalletId As Integer, ByVal PalletNumber As Integer, ByVal OrderId As Integer, ByVal LoadNumber As String, ByVal PONumber As String, ByVal Customer As String, ByVal Carrier As String, ByVal CreatedBy As String, ByVal DueDate As Date, ByVal TotalBoxes As Integer) As String
        Dim Str As String = ""
        ' RowSpan 5 covers the header, Order, Customer, Carrier and Created By rows, and rises to
        ' 6 with the Load # row. P.O. and DueDate sit in the second table, so they are not
        ' counted.
        Dim RowSpan As Integer = 5
        If Not IsNothing(LoadNumber) And Not IsDBNull(LoadNumber) Then
            RowSpan = 6
        End If

        Str = "<table cellspacing='1' width='100%' style='font-size:17px;'>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td width='170' style='font-size:40px'><b>PALLET No. " & GetPalletNumber(InvoiceId, PalletId) & "</b></td>"
        Str = Str & "<td><span style='font-size:40px;'>ID#:" & Format(PalletId, "#0000000000") & "</span></td>"
        ' The barcode encodes "P" followed by the PalletNumber argument padded to six digits. For
        ' example, 42 becomes "P000042". The same text is printed under the image so it can be
        ' read by eye. The image src is whatever MakeBarcodeImageBase64 returns. This barcode uses
        ' the PalletNumber parameter, while the "PALLET No." heading comes from GetPalletNumber.
        Str = Str & "<td rowspan='" & RowSpan.ToString & "' colspan='2' style='text-align: center'>Pallet ID:<br /><img src='" & Code128Rendering.MakeBarcodeImageBase64("P" & PalletNumber.ToString("#000000")) & "' height='80px' width='144px' style='margin-left: -11px;' /><br><span style='font-size:16;FONT-FAMILY:Verdana'>P" & PalletNumber.ToString("#000000") & "</span></td>"
        Str = Str & "<td rowspan='" & RowSpan.ToString & "'  width='150' height='150' style='font-size:18px;font-weight:bold;' align='center' valign='middle'>Boxes:<br><span style='font-size:110px; width: 150px; height: 150px;'>" & TotalBoxes.ToString & "</span></td>"
        Str = Str & "</tr>"

        If Not IsNothing(LoadNumber) And Not IsDBNull(LoadNumber) Then
            Str = Str & "<tr style='height:40px' >"
            Str = Str & "<td style='font-size:40px'>Load #</td><td style='font-size:40px'>" & WebUtility.HtmlEncode(LoadNumber.Trim) & "</td>"
            Str = Str & "</tr>"
        End If
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td style='font-size:40px'>Order:</td><td style='font-size:40px'>" & Format(OrderId, "#000000") & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td>Customer:</td><td>" & WebUtility.HtmlEncode(Customer.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td>Carrier:</td><td>" & WebUtility.HtmlEncode(Carrier.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:20px'>"
        Str = Str & "<td>Created By:</td><td>" & WebUtility.HtmlEncode(CreatedBy.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "</table>"

        ' A second, separate table places the P.O. number at 110px and the due date at 50px below
        ' the barcode block, at full width.
        Str = Str & "<table cellspacing='1' width='100%' style='font-size:17px;'>"
        Str = Str & "<tr style='height:40px' >"
        Str = Str & "<td style='font-size:90px; width: 150px; height: 150px;'>P.O. #</td><td  style='font-size:110px; width: 150px; height: 150px;'>" & WebUtility.HtmlEncode(PONumber.Trim) & "</td>"
        Str = Str & "</tr>"
        Str = Str & "<tr style='height:40px' >"
        Str = Str & "<td style='font-size:50px;'>DueDate:</td><td style='font-size:50px;'>" & Format(DueDate, "MM/dd/yyyy") & "</td>"
        Str = Str & "</tr>"
        Str = Str & "</table>"
        Return Str
    End Function

    ''' <summary>
    ''' Builds a one-page pallet summary from a CompanyId and PalletId. It first groups the pallet's
    ''' boxes by code, product, slot and related fields. It then loads the order from the first
    ''' group's OrderId. Next it builds a detail table and a summary table, and finally nests both
    ''' in a positioned div. If the pallet has no boxes, strPallet is never assigned and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function AutomaticPrintPalletSummary(ByVal CompanyId As Integer, ByVal PalletId As Integer, ByVal PageTopMargin As Single) As String
        Dim dmc As New DataManagerCompanies(Me.ConnString)
        Dim dms As New DataManagerSales(Me.ConnString)
        Dim dtDetail, dtOrder As DataTable
        Dim itm As DataRow
        Dim TopMargin As Single
        Dim NumberOfPallets, TotalPallets, CustomerId, OrderId, InvoiceId, TotalBoxes, ColSpan As Integer
        Dim strPallet, str, HtmlDetail, HtmlSummary, CompLogo, SalesRep As String
        Dim Customer, PONumber, Carrier, TrailerNumber, LoadNumber As String
        Dim DueDate As Date

        ' The logo comes from the first row of the company info, so the company must exist.
        ' Rows(0) throws on an empty result.
        CompLogo = dmc.GetCompanyInfo(CompanyId).Rows(0).Item("Logo").ToString.Trim
        'Get Pallets Detail by Items
        str = "SELECT Boxes = COUNT(BoxId), BoxCode, OrderId, InvoiceId, CustomerId, Pack, ProductName, Slot, Employee  "
        ' Trailer and load numbers come from GetTrailerLoadNumber for each group's OrderId. TOP(1)
        ' keeps each subquery to a single value.
        str = str & " ,(SELECT TOP(1) TrailerNumber FROM [dbo].[GetTrailerLoadNumber](OrderId))TrailerNumber "
        str = str & " ,(SELECT TOP(1) LoadNumber FROM [dbo].[GetTrailerLoadNumber](OrderId))LoadNumber "
        str = str & " FROM qryBoxesTracking "
        ' GROUP BY returns one row per distinct BoxCode, order, invoice, customer, pack, product,
        ' slot and employee, with Boxes holding the count of box IDs. For example, twelve boxes
        ' sharing all of those values become one row with Boxes = 12.
        str = str & " WHERE PalletId = " & PalletId.ToString
        str = str & " GROUP BY BoxCode, OrderId, InvoiceId, CustomerId, Pack, ProductName, Slot, Employee"
        str = str & " ORDER BY BoxCode ASC"
        dtDetail = GetDataTable(str)
        If dtDetail.Rows.Count > 0 Then
            ' The order, invoice, employee, trailer and load are read from the first detail row
            ' only, so the header describes the order of the group that sorts first by BoxCode.
            OrderId = dtDetail.Rows(0).Item("OrderId")
            InvoiceId = dtDetail.Rows(0).Item("InvoiceId")
            SalesRep = CStr(dtDetail.Rows(0).Item("Employee")).Trim
            ' TrailerNumber and LoadNumber stay Nothing when the column is DBNull. Later, a
            ' Nothing value drops the Trailer cell and the Load # row.
            If Not IsNothing(dtDetail.Rows(0).Item("TrailerNumber")) And Not IsDBNull(dtDetail.Rows(0).Item("TrailerNumber")) Then
                TrailerNumber = CStr(dtDetail.Rows(0).Item("TrailerNumber")).Trim
            End If
            If Not IsNothing(dtDetail.Rows(0).Item("LoadNumber")) And Not IsDBNull(dtDetail.Rows(0).Item("LoadNumber")) Then
                LoadNumber = CStr(dtDetail.Rows(0).Item("LoadNumber")).Trim
            End If
            'Get Order Info
            str = "SELECT tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
            str = str & " tblOrders.CarrierId, tblCarriers.ShortName AS Carrier,"
            str = str & " qryCustomers.AccountNumber, qryCustomers.Name AS Customer"
            str = str & " FROM tblOrders INNER JOIN"
            str = str & " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
            str = str & " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
            str = str & " WHERE tblOrders.OrderId = " & OrderId.ToString
            ' The order query must return a row, because Rows(0) is read without a count check.
            ' Customer, PONumber and DueDate must also be non-null.
            dtOrder = GetDataTable(str)
            Customer = CStr(dtOrder.Rows(0).Item("Customer")).Trim
            PONumber = CStr(dtOrder.Rows(0).Item("PONumber")).Trim
            DueDate = dtOrder.Rows(0).Item("DueDate")
            ' Carrier comes through a LEFT OUTER JOIN and can be DBNull. CStr then throws, and the
            ' Catch turns that into an empty string so the Carrier row still renders.
            Try
                Carrier = CStr(dtOrder.Rows(0).Item("Carrier")).Trim
            Catch
                Carrier = ""
            End Try
            ' The detail table mirrors the flat layout of getStrHTMLForItems, with Slot, Product,
            ' BoxCode and Boxes columns. It adds a border and 18px cell text so it fits under the
            ' summary.
            HtmlDetail = "<table border='1' cellspacing='1' width='100%' style='font-size:25px;'>"
            HtmlDetail &= "<tr align='center' style='background-color:gray;'>"
            HtmlDetail &= "<td style='width:180px;text-align:center;padding:0px'>"
            HtmlDetail &= "Slot"
            HtmlDetail &= "</td>"
            HtmlDetail &= "<td style='text-align:center;padding:0px'> "
            HtmlDetail &= "Product"
            HtmlDetail &= "</td>"
            HtmlDetail &= "<td style='width:95px;text-align:center;padding:0px'> "
            HtmlDetail &= "BoxCode"
            HtmlDetail &= "</td>"
            HtmlDetail &= "<td style='width:80px;text-align:center;padding:0px'> "
            HtmlDetail &= "Boxes"
            HtmlDetail &= "</td>"
            HtmlDetail &= "</tr>"
            ' The total is reset and then summed over the grouped rows in the same way as
            ' getStrHTMLForItems. For example, groups of 10 and 14 boxes show 24.
            TotalBoxes = 0
            For Each itm In dtDetail.Rows
                HtmlDetail = HtmlDetail & "<tr align='center' style='background-color:white;'>"
                If Not itm.Item("Slot") Is DBNull.Value Then
                    HtmlDetail = HtmlDetail & "<td align='center' style='font-size:18px;'><b>" & WebUtility.HtmlEncode(CStr(itm.Item("Slot")).Trim) & "</b></td>"
                Else
                    HtmlDetail = HtmlDetail & "<td align='center'>-</td>"
                End If
                If Not itm.Item("ProductName") Is DBNull.Value Then
                    HtmlDetail = HtmlDetail & "<td align='center' style='font-size:18px;'>" & WebUtility.HtmlEncode(CStr(itm.Item("ProductName")).Trim) & "</td>"
                Else
                    HtmlDetail = HtmlDetail & "<td align='center' style='font-size:18px;'>-</td>"
                End If
                HtmlDetail = HtmlDetail & "<td align='center' style='font-size:18px;'>" & WebUtility.HtmlEncode(CStr(itm.Item("BoxCode")).Trim) & "x" & itm.Item("Pack") & "</td>"
                HtmlDetail = HtmlDetail & "<td align='center' style='font-size:18px;'>" & itm.Item("Boxes") & "</td>"
                HtmlDetail = HtmlDetail & "</tr>"
                TotalBoxes = TotalBoxes + CInt(itm.Item("Boxes"))
            Next
            HtmlDetail &= "</table>"
            'Pallet Summary
            HtmlSummary = "<table border='1' cellspacing='1' width='100%' style='font-size:17px;'>"
            HtmlSummary &= "<tr style='height:20px'>"
            ' The pallet's position comes from a separate query on tblPallets using the InvoiceId
            ' of the first detail row.
            HtmlSummary = HtmlSummary & "<td width='170'><b>PALLET No. " & GetPalletNumber(InvoiceId, PalletId) & "</b></td>"
            HtmlSummary = HtmlSummary & "<td><span style='font-size:12px;'>ID#:" & Format(PalletId, "#0000000000") & "</span></td>"
            HtmlSummary &= "</tr>"
            HtmlSummary = HtmlSummary & "<tr style='height:40px' >"
            HtmlSummary = HtmlSummary & "<td style='font-size:35px'>P.O. #</td><td style='font-size:35px'>" & WebUtility.HtmlEncode(PONumber.Trim) & "</td>"
            HtmlSummary = HtmlSummary & "</tr>"
            If Not IsNothing(LoadNumber) And Not IsDBNull(LoadNumber) Then
                HtmlSummary = HtmlSummary & "<tr style='height:40px' >"
                HtmlSummary = HtmlSummary & "<td style='font-size:35px'>Load #</td><td style='font-size:35px'>" & WebUtility.HtmlEncode(LoadNumber.Trim) & "</td>"
                HtmlSummary = HtmlSummary & "</tr>"
            End If
            HtmlSummary = HtmlSummary & "<tr style='height:20px'>"
            HtmlSummary = HtmlSummary & "<td>Order:</td><td>" & Format(OrderId, "#000000") & "</td>"
            HtmlSummary = HtmlSummary & "</tr>"
            HtmlSummary = HtmlSummary & "<tr style='height:20px'>"
            HtmlSummary = HtmlSummary & "<td>Customer:</td><td>" & WebUtility.HtmlEncode(Customer.Trim) & "</td>"
            HtmlSummary = HtmlSummary & "</tr>"
            HtmlSummary = HtmlSummary & "<tr style='height:20px'>"
            HtmlSummary = HtmlSummary & "<td>Carrier:</td><td>" & WebUtility.HtmlEncode(Carrier.Trim) & "</td>"
            HtmlSummary = HtmlSummary & "</tr>"
            HtmlSummary = HtmlSummary & "<tr style='height:40px' >"
            HtmlSummary = HtmlSummary & "<td style='font-size:35px'>DueDate:</td><td style='font-size:35px'>" & Format(DueDate, "MM/dd/yyyy") & "</td>"
            HtmlSummary = HtmlSummary & "</tr>"
            HtmlSummary = HtmlSummary & "<tr style='height:20px'>"
            ' Created By shows the Employee value from the first detail row.
            HtmlSummary = HtmlSummary & "<td>Created By:</td><td>" & WebUtility.HtmlEncode(SalesRep.Trim) & "</td>"
            HtmlSummary = HtmlSummary & "</tr>"
            HtmlSummary = HtmlSummary & "</table>"
            'Final str BY Pallet
            TopMargin = PageTopMargin
            ' ColSpan is 3 to cover the logo, summary and boxes cells. It becomes 4 when the
            ' trailer cell is added, so the detail table under them spans the full width.
            ColSpan = 3
            ' The div is absolutely positioned at an 11in by 8in size. Its top comes from
            ' PageTopMargin, and its left edge is fixed at 0.3in.
            strPallet = "<div style='position:absolute;width:11in;height:8in;top:" & TopMargin.ToString(System.Globalization.CultureInfo.InvariantCulture) & "in;left:0.3in'>"
            strPallet = strPallet & "<table border='0' cellspacing='0' width='98%' style='font-size:22pt;'>"
            strPallet = strPallet & "<tr vAlign='top'>"
            strPallet = strPallet & "<td width='110'><img src='../Images/Logos/" & WebUtility.HtmlEncode(CompLogo) & "' style='width:88px;height:110px;'></td>"
            strPallet = strPallet & "<td>" & HtmlSummary & "</td>"
            strPallet = strPallet & "<td width='120' height='150' style='font-size:20px;font-weight:bold;' align='center' valign='middle'>Boxes:<br><span style='font-size:100px;'>" & TotalBoxes.ToString & "</span></td>"
            ' The trailer cell appears only when the first detail row carried a trailer number.
            If Not IsNothing(TrailerNumber) And Not IsDBNull(TrailerNumber) Then
                strPallet = strPallet & "<td width='350' height='150' style='font-size:20px;font-weight:bold;' align='center' valign='middle'>Trailer:<br><span style='font-size:90px;'>" & WebUtility.HtmlEncode(TrailerNumber.ToString.Trim) & "</span></td>"
                ColSpan = 4
            End If
            strPallet = strPallet & "</tr>"
            strPallet = strPallet & "<tr><td colspan='3'>&nbsp;</td></tr>"
            strPallet = strPallet & "<tr>"
            strPallet = strPallet & "<td colspan='" & ColSpan.ToString & "'>" & HtmlDetail & "</td>"
            strPallet = strPallet & "</tr>"
            strPallet = strPallet & "</table>"
            strPallet = strPallet & "</div>"
        End If
        Return strPallet
    End Function

    ''' <summary>
    ''' Returns the 1-based position of PalletId among the invoice's pallets, sorted by ascending
    ''' PalletId. For example, if the invoice has pallets 501, 507 and 530, PalletId 507 returns 2.
    ''' If the invoice has no pallets, or PalletId is not among them, the result is -1.
    ''' </summary>
    Public Function GetPalletNumber(ByVal InvoiceId As Integer, ByVal PalletId As Integer) As Integer
        Dim Str As String = "SELECT PalletId FROM tblPallets WHERE InvoiceId = " & InvoiceId.ToString
        Str = Str & " ORDER BY PalletId ASC"
        Dim dt As DataTable = GetDataTable(Str)
        Dim itm As DataRow
        Dim PalletNumber, Pos As Integer
        PalletNumber = 0
        Pos = -1
        If dt.Rows.Count > 0 Then
            For Each itm In dt.Rows
                PalletNumber = PalletNumber + 1
                ' The loop stops at the first match. PalletNumber counts the rows visited so far,
                ' which becomes the position.
                If itm.Item("PalletId") = PalletId Then
                    Pos = PalletNumber
                    Exit For
                End If
            Next
        End If
        Return Pos
    End Function

    ''' <summary>
    ''' Returns how many tblPallets rows belong to the invoice, or 0 when there are none. The ORDER
    ''' BY does not affect the count.
    ''' </summary>
    Public Function GetTotalPallets(ByVal InvoiceId As Integer) As Integer
        Dim Str As String = "SELECT PalletId FROM tblPallets WHERE InvoiceId = " & InvoiceId.ToString
        Str = Str & " ORDER BY PalletId ASC"
        Dim dt As DataTable = GetDataTable(Str)
        Dim itm As DataRow
        If dt.Rows.Count > 0 Then
            Return dt.Rows.Count
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Finds the pallet that holds BoxId and clears PalletId on every inventory row of that pallet,
    ''' all in one transaction. Results come back through ByRef arguments: PalletId receives the
    ''' pallet found, or -1, and BoxesInPallet receives the number of rows released. Returns True
    ''' after a commit and False after a rollback. BoxId is passed ByRef but never changed.
    ''' </summary>
    Public Function BreakPallet(ByRef BoxId As Integer, ByRef PalletId As Integer, ByRef BoxesInPallet As Integer) As Boolean
        Dim bFlag As Boolean
        Dim str As String
        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim comm As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction = Nothing
        Try
            conn.Open()
            tx = conn.BeginTransaction
            comm.Connection = conn
            comm.Transaction = tx
            comm.CommandType = CommandType.Text
            str = "SELECT PalletId FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
            comm.CommandText = str
            ' ExecuteScalar returns Nothing when no row matches, and DBNull when the box has no
            ' pallet. Both cases set PalletId to -1, and the update below then filters on -1.
            Dim obj As Object = comm.ExecuteScalar()
            If Not obj Is Nothing And Not obj Is DBNull.Value Then
                PalletId = CInt(obj)
            Else
                PalletId = -1
            End If
            str = "UPDATE tblFinalProductInventory SET "
            str = str & " PalletId = NULL"
            str = str & " WHERE PalletId = " & PalletId.ToString
            comm.CommandText = str
            ' ExecuteNonQuery returns the number of rows updated, which becomes BoxesInPallet. For
            ' example, a pallet of 30 boxes yields 30.
            BoxesInPallet = comm.ExecuteNonQuery
            tx.Commit()
            bFlag = True
        Catch
            If Not tx Is Nothing Then tx.Rollback()
            PalletId = -1
            bFlag = False
        Finally
            conn.Close()
            If Not tx Is Nothing Then tx.Dispose()
            comm.Dispose()
            conn.Dispose()
        End Try
        Return bFlag
    End Function
    ''' <summary>
    ''' Returns the tracking row for one box, together with its store name, store order ID and
    ''' customer group. qryBoxesTracking is the preserved side of both RIGHT OUTER JOINs, so a box
    ''' with no store order or group still returns a row, with those columns set to DBNull. An
    ''' unknown BoxId yields an empty table.
    ''' </summary>
    Public Function GetBox(ByVal BoxId As Integer) As DataTable
        Dim str As String
        str = " SELECT qryBoxesTracking.BoxId AS BoxId, qryBoxesTracking.CompanyId, qryBoxesTracking.InvoiceId, qryBoxesTracking.Status, "
        str = str & " qryBoxesTracking.OrderId, qryBoxesTracking.PalletId, qryBoxesTracking.EmployeeId, qryBoxesTracking.Employee, "
        str = str & " qryBoxesTracking.PalletDateCreated, qryBoxesTracking.BoxesInPallet, qryBoxesTracking.CustomerId, qryBoxesTracking.PONumber, "
        str = str & " qryBoxesTracking.DueDate, qryBoxesTracking.Customer, qryBoxesTracking.Carrier, qryBoxesTracking.CutoffTime, "
        str = str & " qryBoxesTracking.BoxCode, qryBoxesTracking.Slot, qryBoxesTracking.Pack, qryBoxesTracking.ProductName, "
        str = str & " qryBoxesTracking.OrderLineId, qryBoxesTracking.WorkOrderId, qryBoxesTracking.BoxesInWO, qryBoxesTracking.DateAssigned, "
        str = str & " qryBoxesTracking.DateAssignedToStore, qryBoxesTracking.ProductId, qryBoxesTracking.RecipeId, qryBoxesTracking.AssignedTo, "
        str = str & " qryBoxesTracking.StatusName, qryBoxesTracking.AllowMixPallets, qryBoxesTracking.LineId, qryBoxesTracking.StoreId, qryCustomers.Name AS Store, "
        str = str & " tblStoreOrders.StoreOrderId AS StoreOrderId, qryCustomersAndGroups.CustomerGroup, qryCustomersAndGroups.GroupId "
        str = str & " FROM qryCustomers INNER JOIN "
        str = str & " tblOrderLines INNER JOIN "
        str = str & " tblStoreOrders ON tblOrderLines.OrderId = tblStoreOrders.OrderId ON "
        str = str & " qryCustomers.CustomerId = tblStoreOrders.StoreId RIGHT OUTER JOIN "
        str = str & " qryCustomersAndGroups RIGHT OUTER JOIN "
        str = str & " qryBoxesTracking ON qryCustomersAndGroups.CustomerId = qryBoxesTracking.CustomerId ON "
        str = str & " tblOrderLines.LineId = qryBoxesTracking.LineId AND tblStoreOrders.StoreId = qryBoxesTracking.StoreId "
        str = str & " WHERE BoxId = " & BoxId.ToString
        Return GetDataTable(str)
    End Function

End Class
