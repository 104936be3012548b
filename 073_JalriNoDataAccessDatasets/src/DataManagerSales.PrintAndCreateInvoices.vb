Imports System.Data.SqlClient
Imports System.IO
Imports itextsharp.text.pdf
Imports itextsharp.text
Imports GenCode128
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities.DataManagerGeneralLedger
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess.ColumnHeader
Imports JalriNo.Flowers.DataAccess.DataManagerLogistics
Imports JalriNo.Flowers.DataAccess.DataManagerStorage
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.GS1.Controller
Imports GalviNor.Core.Text
Imports JalriNo.Tools
Imports GalviNor.Core
Imports GalviNor.Core.Services
Imports JalriNo.Integration.Core

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Gives numbers to the listed orders that lack an invoice, then renders every listed invoiced
    ''' order as printable HTML. The first phase runs in one transaction and writes the order
    ''' number, a change-log row and a tblInvoices row for each order. The second reads company,
    ''' customer and line data and emits one 8 by 11 inch div per page of up to 30 lines. A
    ''' first-phase failure returns an HTML error block instead.
    ''' </summary>
    Public Function PrintInvoices(ByVal CompanyId As Integer, ByVal OrderIds As String, _
        ByVal InvoicedBy As String, ByVal PageTopMargin As Single, _
        ByVal LogosFolder As String) As String

        Dim sTextInvoice As String
        Dim oCompanies As New DataManagerCompanies(ConnString)
        Dim oCustomers As New DataManagerCustomers(ConnString)

        Dim sResult As String
        Dim sSQL As String
        Dim sOrderIdList As String
        Dim dtInvoices, dtOrderLines, dtCustomer As DataTable
        Dim drInvoice, drOrderLine, drBillTo As DataRow
        Dim nOrderId As Integer
        Dim nCustomerId As Integer
        Dim nNewInvoice As Integer
        Dim sLogTime As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim nInvoicesCount As Integer
        Dim nInvoiceCounter As Integer
        Dim TotalAmount As Single

        Dim paymentConditionId As PaymentConditions
        ' Indexed by the customer's PaymentConditionId, so ids 0 to 7 map to these entries in
        ' order and any other id throws IndexOutOfRangeException during rendering.
        Dim paymentConditions As String() = _
            {"Cash", "Certified Check", "Wire Transfer", "FOB - NET 10", "FOB - NET 15", "FOB - NET 30", _
             "FOB - NET 45", "FOB - NET 60"}

        Dim ReportPage As Integer = 0   'Variable donde se va a guardar la página 
        'Datos de la compañia
        Dim sAddress, sCity, sState, sTollFreeNumber, sPhoneNumber, sFax, sZipCode, sLogo As String

        ' Fetched once before the transaction and raised by one per order, so a start of 1500 with
        ' three orders yields 1500, 1501 and 1502. The count is restricted to InvoiceTypeId 0
        ' regardless of the UseInvoiceNumberUniqueKey setting that CreateInvoices checks.
        nNewInvoice = GetNextID("tblInvoices", "Invoice", "InvoiceTypeId", "0")
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction

        Try
            ' Inside the Try, so an invalid id list surfaces as the HTML error block rather than
            ' as a thrown exception.
            sOrderIdList = ToIdList(OrderIds)
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            sSQL = "SELECT OrderId FROM tblOrders WHERE OrderId IN (" & sOrderIdList & ")"
            sSQL &= " AND Invoice IS NULL"
            ' Only orders still without an invoice are numbered; orders invoiced earlier skip this
            ' loop but are still rendered below.
            Dim dtToInvoice As DataTable = GetDataTable(sSQL)
            Dim nFirstRun As Integer = 0
            For Each drToInvoice As DataRow In dtToInvoice.Rows
                ' The transaction starts on the first row, so with nothing to number trans stays
                ' Nothing and no Commit or Rollback happens.
                If nFirstRun = 0 Then
                    trans = cn.BeginTransaction
                    cmd.Transaction = trans
                End If
                nOrderId = CType(drToInvoice("OrderId"), Integer)
                ' The order is stamped first because the tblInvoices insert below copies Invoice
                ' from tblOrders. The log shows the number padded to six digits, 42 as "000042",
                ' with a LogDate truncated to the minute.
                sSQL = "UPDATE tblOrders SET Invoice = " & nNewInvoice.ToString()
                sSQL &= " WHERE OrderId = " & nOrderId.ToString()

                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                sSQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                sSQL &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                sSQL &= nOrderId.ToString & ","
                sSQL &= "'" & InvoicedBy.Replace("'", "''") & "',"
                sSQL &= "'" & "Invoice" & "',"
                sSQL &= "'" & "-" & "',"
                sSQL &= "'" & Format(nNewInvoice, "#000000") & "',"
                sSQL &= "'" & "N/A" & "',"
                sSQL &= "'" & sLogTime & "'"
                sSQL &= ")"

                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                '*Actualizar el invoice
                sSQL = " INSERT INTO tblInvoices "
                ' The invoice copies the order with InvoiceTypeId 0, TotalPaid 0 and ShipToId
                ' equal to CustomerId. TotalAmount is the rounded sum of Boxes × Price × Pack:
                ' lines (2, 0.5, 10) and (1, 0.4, 25) give 20.00.
                sSQL &= " (InvoiceTypeId, Invoice, OrderId, CustomerId, PONumber, DueDate, TotalAmount, "
                sSQL &= " TotalPaid, Comments, CreatedBy, EDIStatus, StoreOrderId, ShipToId)"
                sSQL &= " SELECT 0 AS InvoiceTypeId, "
                sSQL &= " Invoice, OrderId, CustomerId, PONumber, DueDate, "
                sSQL &= " ROUND((SELECT SUM(Boxes * Price * Pack) FROM tblOrderLines "
                sSQL &= " WHERE OrderId = tblOrders.OrderId), 2) AS TotalAmount, 0 AS TotalPaid, "
                sSQL &= " NULL AS Comments, "
                sSQL &= " CreatedBy, 0 AS EDIStatus, NULL AS StoreOrderId, CustomerId AS ShipToId "
                sSQL &= " FROM tblOrders WHERE OrderId = " & nOrderId.ToString
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                nNewInvoice += 1
                nFirstRun += 1
            Next

            ' All orders numbered here are committed together; an error on any one rolls back
            ' every number and row from this call.
            If Not trans Is Nothing Then
                trans.Commit()
                trans.Dispose()
            End If
        Catch ex As Exception
            If Not trans Is Nothing Then
                trans.Rollback()
                trans.Dispose()
            End If
            sResult = "<div style='font-family:verdana;font-size:11px;'>" & _
                "<b>Error:</b><br>" & ex.Message & "<br>" & ex.Source & _
                "</div>"
            Return sResult
        Finally
            ' Finally also runs after the Catch returns, so the connection is closed before the
            ' error HTML reaches the caller.
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try


        ' Failures here are ignored and sTextInvoice stays Nothing, which concatenates as an empty
        ' footer cell.
        Try
            Dim sCompanyCode As String = oCompanies.GetCompanyInfo(CompanyId).Rows(0)("Code").ToString()

            sTextInvoice = GetInvoiceText(sCompanyCode)

        Catch ex As Exception

        End Try

        ' The letterhead comes from the company row. Each column read here except TollFreeNumber
        ' must be non-null, since CType of DBNull to String throws InvalidCastException outside
        ' any Try.
        dtInvoices = oCompanies.GetCompanyInfo(CompanyId)

        drInvoice = dtInvoices.Rows(0)
        sAddress = CType(drInvoice("Address"), String).Trim
        sCity = CType(drInvoice("City"), String).Trim
        sState = CType(drInvoice("State"), String).Trim

        If (Not drInvoice("TollFreeNumber") Is DBNull.Value) Then
            sTollFreeNumber = CType(drInvoice("TollFreeNumber"), String).Trim
        Else
            sTollFreeNumber = ""
        End If

        sPhoneNumber = CType(drInvoice("PhoneNumber"), String).Trim
        sFax = CType(drInvoice("Fax"), String).Trim
        sZipCode = CType(drInvoice("ZipCode"), String).Trim
        sLogo = CType(drInvoice("Logo"), String).Trim

        '1.***Crear la consulta para obtener los datos a llenar del invoice

        sResult = ""

        ' Selects every listed order that now has an invoice, including ones invoiced before this
        ' call. Inner joins drop orders lacking a matching carrier or whose customer's
        ' SalespersonId is not in tblUsers. TotalBoxes and TotalAmount are unrounded per-order
        ' sums over the lines.
        sSQL = " SELECT tblOrders.OrderId, tblOrders.Invoice, tblOrders.CustomerId, tblCustomers.SalespersonId, tblOrders.SalesPerson, tblCustomers.AccountNumber, tblOrders.PONumber, "
        sSQL &= " tblOrders.CarrierId, tblCarriers.Name AS Carrier, tblOrders.DueDate, "
        sSQL &= " (SELECT SUM(Boxes) FROM tblOrderLines WHERE (OrderId = tblOrders.OrderId)) AS TotalBoxes, "
        sSQL &= " (SELECT SUM(Boxes * Pack * Price) FROM tblOrderLines WHERE (OrderId = tblOrders.OrderId)) AS TotalAmount "
        sSQL &= " FROM tblCustomers INNER JOIN "
        sSQL &= " tblOrders INNER JOIN "
        sSQL &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId ON tblCustomers.CustomerId = tblOrders.CustomerId INNER JOIN "
        sSQL &= " tblUsers ON tblCustomers.SalespersonId = tblUsers.UserId "
        sSQL &= " WHERE OrderId IN (" & sOrderIdList & ")"
        sSQL &= " AND Invoice IS NOT NULL ORDER BY OrderId"

        dtInvoices = GetDataTable(sSQL)
        ' TotalAmount is used here as the running top offset, in inches, of the next page div, not
        ' as money. It starts at 0 and grows by PageTopMargin per page, so a margin of 11 places
        ' pages at 0in, 11in and 22in.
        TotalAmount = 0
        nInvoiceCounter = 0
        nInvoicesCount = 0

        For Each drInvoice In dtInvoices.Rows
            nInvoicesCount += 1
            nOrderId = CType(drInvoice("OrderId"), Integer)
            nCustomerId = CType(drInvoice("CustomerId"), Integer)

            dtCustomer = oCustomers.GetCustomer(nCustomerId)
            drBillTo = dtCustomer.Rows(0)

            ' Terms come from the order's own customer, read before drBillTo may be swapped for
            ' the bill-to customer's row.
            paymentConditionId = CType(drBillTo("PaymentConditionId"), Integer)

            Dim sCustomerBillTo, sBillToAddress, sBillToCity, sBillToState, sBillToZipCode As String
            Dim sShipToName, sShipToAddress, sShipToCity, sShipToState, sShipToZipCode As String
            Dim nBillToId As Integer

            Try
                sShipToName = CType(drBillTo("Name"), String).Trim
            Catch ex As Exception
                sShipToName = ""
            End Try
            Try
                sShipToAddress = CType(drBillTo("Address"), String).Trim
            Catch ex As Exception
                sShipToAddress = ""
            End Try
            Try
                sShipToCity = CType(drBillTo("City"), String).Trim
            Catch ex As Exception
                sShipToCity = ""
            End Try
            Try
                sShipToState = CType(drBillTo("State"), String).Trim
            Catch ex As Exception
                sShipToState = ""
            End Try
            Try
                sShipToZipCode = CType(drBillTo("ZipCode"), String).Trim
            Catch ex As Exception
                sShipToZipCode = ""
            End Try

            ' With a BillToId, the name is the customer's BillName or, if that is empty or
            ' unreadable, the bill-to customer's Name. drBillTo then switches to that customer, so
            ' the Bill* address lines come from it. Without one, BillName is used, falling back to
            ' Name when BillName cannot be read.
            If Not drBillTo("BillToId") Is DBNull.Value Then
                Try
                    sCustomerBillTo = CType(drBillTo("BillName"), String).Trim
                Catch ex As Exception
                    sCustomerBillTo = ""
                End Try

                nBillToId = CType(drBillTo("BillToId"), Integer)
                dtCustomer = oCustomers.GetCustomer(nBillToId)
                drBillTo = dtCustomer.Rows(0)

                If sCustomerBillTo = "" Then
                    sCustomerBillTo = CType(drBillTo("Name"), String).Trim
                End If
            Else
                Try
                    sCustomerBillTo = CType(drBillTo("BillName"), String).Trim
                Catch ex As Exception
                    sCustomerBillTo = CType(drBillTo("Name"), String).Trim
                End Try
            End If

            Try
                sBillToAddress = CType(drBillTo("BillAddress"), String).Trim
            Catch ex As Exception
                sBillToAddress = ""
            End Try
            Try
                sBillToCity = CType(drBillTo("BillCity"), String).Trim
            Catch ex As Exception
                sBillToCity = ""
            End Try
            Try
                sBillToState = CType(drBillTo("BillState"), String).Trim
            Catch ex As Exception
                sBillToState = ""
            End Try
            Try
                sBillToZipCode = CType(drBillTo("BillZipCode"), String).Trim
            Catch ex As Exception
                sBillToZipCode = ""
            End Try

            '2.***Crear la consulta para obtener las lineas
            sSQL = "SELECT Slot, Name, Boxes, Pack, Price FROM tblOrderLines WHERE OrderId = " & nOrderId.ToString
            dtOrderLines = GetDataTable(sSQL)

            ' Up to 30 lines fit on a page, so 65 lines give Math.Ceiling(65 / 30.0) = 3 pages of
            ' 30, 30 and 5. An order with no lines makes no page but is still counted in
            ' nInvoicesCount.
            Dim nInvoicePages As Integer = CType(Math.Ceiling(dtOrderLines.Rows.Count / 30.0), Int32)
            Dim nCurrentRow As Integer = 0

            Dim nImgWidth As Int64
            Dim nImgHeight As Int64

            For nInvoicePage As Integer = 1 To nInvoicePages

                ' The logo under LogosFolder is opened on each page only to measure it.
                ' GetBestImageBounding gets a 160 by 160 box and supplies nImgWidth and
                ' nImgHeight, while the img src uses the same file name under ../../Images/Logos/.
                Dim imgl As New StreamReader(LogosFolder + sLogo)

                Try
                    Using oLogo As System.Drawing.Image = System.Drawing.Image.FromStream(imgl.BaseStream)
                        DataManagerGeneral.GetBestImageBounding(oLogo, 160, 160, nImgWidth, nImgHeight)
                    End Using
                Finally
                    imgl.Close()
                End Try

                ' Each page is an absolutely positioned div whose top is the running offset held
                ' in TotalAmount.
                sResult &= "<div style='position:absolute;width:8in;height:11in;" & _
                    "top:" & TotalAmount.ToString() & "in'>"
                sResult &= "<br>"
                sResult &= "<br>"
                sResult &= "<table border='0' cellspacing='0' width='100%'>"
                sResult &= "<tr>"
                sResult &= "<td rowspan='6' style='width:160px;height:160px'><img style='width: " & nImgWidth.ToString() & "px; height:" & nImgHeight.ToString() & "px' src='../../Images/Logos/" & sLogo & "' /></td>"

                sResult &= "<td align='center'>" & sAddress & "</td>"
                '*Numero de invoice
                sResult &= "<td width='100' style='font-weight:bold;'>INVOICE No.</td><td width='120' style='font-weight:bold;'>" & _
                            Format(drInvoice("Invoice"), "#000000") & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td align='center'>" & sCity & ", " & sState & " " & sZipCode & "</td>"
                sResult &= "<td><b>Account</b></td>" & _
                    "<td>" & CType(drInvoice("AccountNumber"), String).Trim & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td></td>"
                sResult &= "<td><b>Page No.</b></td><td>" & nInvoicePage.ToString() & " of " & nInvoicePages.ToString & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td align='center'>Phone " & sPhoneNumber & "</td>"
                sResult &= "<td><b>P.O #</b></td>" & _
                    "<td>" & CType(drInvoice("PONumber"), String).Trim & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td align='center'>Fax " & sFax & "</td>"
                sResult &= "<td></td><td></td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                If sTollFreeNumber <> "" Then
                    sResult &= "<td align='center'>Toll Free " & sTollFreeNumber & "</td>"
                Else
                    sResult &= "<td></td>"
                End If
                sResult &= "<td></td><td></td>"
                sResult &= "</tr>"
                sResult &= "</table>"
                sResult &= "<br>"

                '*Agregar el ship to y bill to
                sResult &= "<table border='0' cellspacing='0' width='100%'>"
                sResult &= "<tr>"
                sResult &= "<td width='50%' align='center'>"

                sResult &= "<table border='0' cellspacing='1' width='300' height='90'>"
                sResult &= "<tr>"
                sResult &= "<td><b>Bill To:</b></td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td>" & System.Net.WebUtility.HtmlEncode(sCustomerBillTo) & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td>" & System.Net.WebUtility.HtmlEncode(sBillToAddress) & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td>" & System.Net.WebUtility.HtmlEncode(sBillToCity & ", " & sBillToState & " " & sBillToZipCode) & "</td>"
                sResult &= "</tr>"
                sResult &= "</table>"

                sResult &= "</td>"
                sResult &= "<td width='50%' align='center'>"

                sResult &= "<table border='0' cellspacing='1' width='300' height='90'>"
                sResult &= "<tr>"
                sResult &= "<td><b>Ship To:</b></td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td>" & System.Net.WebUtility.HtmlEncode(sShipToName) & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td>" & System.Net.WebUtility.HtmlEncode(sShipToAddress) & "</td>"
                sResult &= "</tr>"
                sResult &= "<tr>"
                sResult &= "<td>" & System.Net.WebUtility.HtmlEncode(sShipToCity & ", " & sShipToState & " " & sShipToZipCode) & "</td>"
                sResult &= "</tr>"
                sResult &= "</table>"

                sResult &= "</td>"
                sResult &= "</tr>"
                sResult &= "</table>"
                sResult &= "<br>"
                sResult &= "<br>"

                '*********************************TABLE HEADERS*****************************************************************
                '*Agregar encabezados de tabla grande
                sResult &= "<table cellspacing='1' width='100%'>"
                sResult &= "<tr align='center' style='font-size:8pt;background-color:gray;'>"
                sResult &= "<td width='25%' class='header'>Carrier</td>"
                sResult &= "<td width='25%' class='header'>Terms</td>"
                sResult &= "<td width='25%' class='header'>Sales Person</td>"
                sResult &= "<td width='25%' class='header'>Invoice Date</td>"

                sResult &= "</tr>"

                '*Agreagr los valores para el grid

                sResult &= "<tr align='center' style='font-size:8pt;'>"
                sResult &= "<td>" & CType(drInvoice("Carrier"), String).Trim & "</td>"
                sResult &= "<td>" & paymentConditions(paymentConditionId) & "</td>"
                If Not drInvoice("SalesPerson") Is DBNull.Value Then
                    sResult &= "<td>" & CType(drInvoice("SalesPerson"), String) & "</td>"
                Else
                    sResult &= "<td></td>"
                End If

                ' The Invoice Date column shows the order's DueDate as MM/dd/yyyy.
                sResult &= "<td>" & Format(drInvoice("DueDate"), "MM/dd/yyyy") & "</td>"

                sResult &= "</tr>"

                sResult &= "</table>"

                'Agregar encabezados de tabla pequeña
                sResult &= "<table cellspacing='1' width='100%'>"
                sResult &= "<tr align='center' style='font-size:8pt;background-color:gray;'>"

                sResult &= "<td width='110' class='header'>Item</td>"

                sResult &= "<td class='header'>Description</td>"
                sResult &= "<td width='60' class='header'>Boxes</td>"
                sResult &= "<td width='60' class='header'>Pack</td>"
                sResult &= "<td width='100' class='header'>Unit Price</td>"
                sResult &= "<td width='100' class='header'>Amount</td>"
                sResult &= "</tr>"

                '*Leno las lineas de cada pedido
                For i As Integer = nCurrentRow To dtOrderLines.Rows.Count - 1
                    ' Resumes at nCurrentRow and breaks after 30 rows, when i - nCurrentRow
                    ' reaches 29, storing i + 1 as the next start. Page two starts at 30, breaks
                    ' at 59 and leaves 60 for page three. The last page ends when rows run out.
                    drOrderLine = dtOrderLines.Rows(i)

                    sResult &= "<tr style='font-size:8pt;'>"
                    If Not drOrderLine("Slot") Is DBNull.Value Then
                        sResult &= "<td>" & CType(drOrderLine("Slot"), String) & "</td>"
                    Else
                        sResult &= "<td></td>"
                    End If
                    sResult &= "<td>" & CType(drOrderLine("Name"), String) & "</td>"

                    sResult &= "<td align='right'>" & CType(drOrderLine("Boxes"), String) & "</td>"
                    sResult &= "<td align='right'>" & CType(drOrderLine("Pack"), String) & "</td>"
                    sResult &= "<td align='right'>" & Format(drOrderLine("Price"), "###,##0.000") & "</td>"
                    ' Line amount is Boxes × Pack × Price with two decimals, while the unit price
                    ' shows three: 3 boxes of pack 12 at 0.125 show 0.125 and 4.50.
                    sResult &= "<td align='right'>" & _
                        Format(drOrderLine("Boxes") * drOrderLine("Pack") * drOrderLine("Price"), "###,##0.00") & "</td>"

                    sResult &= "</tr>"

                    If (i - nCurrentRow) = 29 Then
                        nCurrentRow = i + 1
                        Exit For
                    End If

                Next

                sResult &= "</table>"

                'Agregar tabla fijada en parte baja del invoice para poner texto de DMS, etc

                sResult &= "<table border='1' cellspacing='0' width='100%' style='font-size:6pt;position:absolute;top:9.7in;height:0.9in;'>"
                ' Fixed 9.7in down the page div, below the lines, holding the company text from
                ' GetInvoiceText.
                sResult &= "<tr valign='top'>"
                Try
                    sResult &= "<td>" & sTextInvoice & "</td>"
                Catch ex As Exception
                    sResult &= "<td></td>"
                End Try

                sResult &= "</tr>"
                sResult &= "</table>"

                '*Modificar para que ponga el resultado de total al final 
                '*(No agrupar las sumas de los invoices)
                If (nInvoicePage = nInvoicePages) Then
                    ' Totals appear only on an order's final page. drInvoice("TotalAmount") is the
                    ' unrounded line sum shown with two decimals, not the rounded amount stored in
                    ' tblInvoices.
                    sResult &= "<table border='0' cellspacing='0' width='100%'>"
                    sResult &= "<tr style='font-size:8pt;'>"

                    sResult &= "<td width='110'></td>"

                    sResult &= "<td align='right'><b>Total:</b></td>"
                    sResult &= "<td width='59' align='right' style='border-style:ridge;border-width:2px;'><b>" & _
                         CType(drInvoice("TotalBoxes"), String) & "</b></td>"
                    sResult &= "<td width='60'></td>"
                    sResult &= "<td width='100' align='right'><b>Total:</b></td>"
                    sResult &= "<td width='99' align='right' style='border-style:ridge;border-width:2px;'><b>" & _
                        Format(drInvoice("TotalAmount"), "###,##0.00") & "</b></td>"
                    sResult &= "</tr>"
                    sResult &= "</table>"
                End If

                sResult &= "</div>"

                ' Moves the next page div PageTopMargin inches lower.
                TotalAmount += PageTopMargin

            Next

        Next

        ' Carries nInvoicesCount, the number of order rows iterated above, in a hidden input.
        sResult &= "<input type='hidden' id='txtNInvoices' value='" & nInvoicesCount.ToString() & "' />"

        Return sResult

    End Function

    ''' <summary>
    ''' Returns TextInvoice from the first tblInvoiceText row for the code, with quotes doubled.
    ''' With no row the function ends without a Return and gives Nothing.
    ''' </summary>
    Public Function GetInvoiceText(ByVal CompanyCode As String) As String
        Dim sSQL As String
        Dim dtInvoiceText As DataTable

        sSQL = "SELECT * FROM tblInvoiceText"
        sSQL &= " WHERE CompanyCode = '" & Replace(CompanyCode, "'", "''") & "'"

        dtInvoiceText = GetDataTable(sSQL)

        If dtInvoiceText.Rows.Count > 0 Then
            Return dtInvoiceText.Rows(0)("TextInvoice").ToString
        End If

    End Function

    ''' <summary>
    ''' Normalises a comma-separated id list for SQL IN clauses. Each trimmed item must be an
    ''' integer with an optional sign or NULL in any case; anything else, including an empty item,
    ''' throws ArgumentException. " 12, +7 ,null" becomes "12,7,NULL", "1,,2" throws, and Nothing or
    ''' empty returns "".
    ''' </summary>
    Private Shared Function ToIdList(ByVal Ids As String) As String
        If String.IsNullOrEmpty(Ids) Then Return String.Empty
        Dim oIds As New System.Collections.Generic.List(Of String)
        For Each sId As String In Ids.Split(","c)
            Dim sValue As String = sId.Trim()
            Dim nId As Long
            If Long.TryParse(sValue, System.Globalization.NumberStyles.AllowLeadingSign, _
                System.Globalization.CultureInfo.InvariantCulture, nId) Then
                oIds.Add(nId.ToString(System.Globalization.CultureInfo.InvariantCulture))
            ElseIf String.Equals(sValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
                oIds.Add("NULL")
            Else
                Throw New ArgumentException("Invalid id list.")
            End If
        Next
        Return String.Join(",", oIds.ToArray())
    End Function

    ''' <summary>
    ''' Same lookup as GetInvoiceText, returning the whole table so callers see every matching row.
    ''' </summary>
    Public Function GetInvoiceTextTable(ByVal CompanyCode As String) As DataTable
        Dim sSQL As String

        sSQL = "SELECT * FROM tblInvoiceText"
        sSQL &= " WHERE CompanyCode = '" & Replace(CompanyCode, "'", "''") & "'"
        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Create Invoices based on Orders/StoreOrders.
    ''' StoreOrderIds param value must containt store order Ids when invoicing by stores.
    ''' StoreOrderIds param value must be null when invoicing using global orders.
    ''' </summary>
    Public Sub CreateInvoices(ByVal OrderIds As String, ByVal StoreOrderIds As String, ByVal InvoicedBy As String)
        ' DataManagerSettings takes its connection through a shared ConnString, so it is set
        ' before GetAccountingSettings is called below.
        DataManagerSettings.ConnString = ConnString
        Dim sSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim nOrderId As Integer
        Dim nStoreOrderId As Integer
        Dim nNewInvoice As Integer
        Dim sLogTime As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim oAccountingSettings As DataRow
        Dim bUseInvoiceNumberUniqueKey As Boolean
        Dim nMultiStoreBillingMode As MultiStoreBillingMode

        oAccountingSettings = DataManagerSettings.GetAccountingSettings
        If Not oAccountingSettings Is Nothing Then
            bUseInvoiceNumberUniqueKey = CType(oAccountingSettings("UseInvoiceNumberUniqueKey"), Boolean)
        Else
            bUseInvoiceNumberUniqueKey = False
        End If
        oAccountingSettings = Nothing

        ' With UseInvoiceNumberUniqueKey the next number is taken over all invoice types,
        ' otherwise over InvoiceTypeId 0. As in PrintInvoices, it is fetched once and raised per
        ' invoice row.
        If bUseInvoiceNumberUniqueKey Then
            nNewInvoice = GetNextID("tblInvoices", "Invoice")
        Else
            nNewInvoice = GetNextID("tblInvoices", "Invoice", "InvoiceTypeId", "0")
        End If

        ' Both lists are checked before any connection opens, so a malformed list throws
        ' ArgumentException without touching the database.
        Dim sOrderIdList As String = ToIdList(OrderIds)
        Dim sStoreOrderIdList As String = ToIdList(StoreOrderIds)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            ' One transaction spans every invoice this call creates, so an error on any row undoes
            ' all of them.
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            ' The first branch picks listed global orders with InvoicingMode 0 and no invoice. The
            ' second picks uninvoiced store orders that are listed and belong to listed orders,
            ' taking CustomerId from the parent order. An empty StoreOrderIds becomes IN (NULL),
            ' which matches nothing, leaving only global orders. UNION also drops duplicate rows.
            sSQL = "  SELECT OrderId, NULL AS StoreOrderId, CustomerId "
            sSQL &= " FROM tblOrders WHERE OrderId IN (" & sOrderIdList & ")"
            sSQL &= " AND Invoice IS NULL "
            sSQL &= " AND InvoicingMode = 0 "

            sSQL &= " UNION "

            sSQL &= " SELECT OrderId, StoreOrderId, CustomerId = (SELECT CustomerId FROM tblOrders WHERE OrderId = tblStoreOrders.OrderId) "
            sSQL &= " FROM tblStoreOrders WHERE OrderId IN (" & sOrderIdList & ")"
            sSQL &= " AND StoreOrderId IN (" & If(sStoreOrderIdList = "", "NULL", sStoreOrderIdList) & ")"
            sSQL &= " AND Invoice IS NULL"

            dt = GetDataTable(sSQL)

            For Each dr In dt.Rows
                nOrderId = CType(dr("OrderId"), Integer)
                ' A null StoreOrderId marks a row from the global branch, and -1 is used for it in
                ' the checks below.
                If Not dr("StoreOrderId") Is DBNull.Value Then
                    nStoreOrderId = CType(dr("StoreOrderId"), Integer)
                Else
                    nStoreOrderId = -1
                End If
                '*Global invoice
                If nStoreOrderId = -1 Then
                    sSQL = "UPDATE tblOrders SET Invoice = " & nNewInvoice.ToString()
                    sSQL &= " WHERE OrderId = " & nOrderId.ToString()
                Else
                    '*Store based invoice
                    sSQL = "UPDATE tblStoreOrders SET Invoice = " & nNewInvoice.ToString()
                    sSQL &= " WHERE StoreOrderId = " & nStoreOrderId.ToString()
                End If

                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                ' The log is keyed by OrderId, so an order invoiced through several stores gets
                ' one entry per store invoice, each with its own padded number.
                sSQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                sSQL &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                sSQL &= nOrderId.ToString & ","
                sSQL &= "'" & InvoicedBy.Replace("'", "''") & "',"
                sSQL &= "'" & "Invoice" & "',"
                sSQL &= "'" & "-" & "',"
                sSQL &= "'" & Format(nNewInvoice, "#000000") & "',"
                sSQL &= "'" & "N/A" & "',"
                sSQL &= "'" & sLogTime & "'"
                sSQL &= ")"

                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                ' Global invoices copy the order as PrintInvoices does, adding DateInvoiced from
                ' GetDate() and InvoicedBy through FormatSQLString. The InvoicingMode = 0
                ' condition repeats the selection rule.
                If nStoreOrderId = -1 Then
                    '*Global Invoice
                    sSQL = " INSERT INTO tblInvoices "
                    sSQL &= " (InvoiceTypeId, Invoice, OrderId, CustomerId, PONumber, DueDate, TotalAmount, "
                    sSQL &= " TotalPaid, Comments, CreatedBy, EDIStatus, StoreOrderId, ShipToId, DateInvoiced, InvoicedBy)"
                    sSQL &= " SELECT 0 AS InvoiceTypeId, "
                    sSQL &= " Invoice, OrderId, CustomerId, PONumber, DueDate, "
                    sSQL &= " ROUND((SELECT SUM(Boxes * Price * Pack) FROM tblOrderLines WHERE OrderId = tblOrders.OrderId), 2) AS TotalAmount, "
                    sSQL &= " 0 AS TotalPaid, NULL AS Comments, "
                    sSQL &= " CreatedBy, 0 AS EDIStatus, NULL AS StoreOrderId, CustomerId AS ShipToId, GetDate(), " & _
                        FormatSQLString(InvoicedBy)
                    sSQL &= " FROM tblOrders "
                    sSQL &= " WHERE OrderId = " & nOrderId.ToString
                    sSQL &= " AND InvoicingMode = 0"
                Else
                    '*Store based invoice
                    '*Invoice based on the configuration of automatic store invoicing
                    nMultiStoreBillingMode = GetCustomerMultiStoreBillingMode(CType(dr("CustomerId"), Integer))
                    sSQL = " INSERT INTO tblInvoices "
                    sSQL &= " (InvoiceTypeId, Invoice, OrderId, CustomerId, PONumber, DueDate, TotalAmount, "
                    sSQL &= " TotalPaid, Comments, CreatedBy, EDIStatus, StoreOrderId, ShipToId, DateInvoiced, InvoicedBy)"
                    sSQL &= " SELECT 0 AS InvoiceTypeId, Invoice, OrderId, "


                    '*Based on tblCustomers.MultiStoreBillingMode
                    If nMultiStoreBillingMode = MultiStoreBillingMode.BillToMainCustomer Then
                        '*Bill to retail (tblCustomers.CustomerId)
                        sSQL &= "CustomerId,"
                    ElseIf nMultiStoreBillingMode = MultiStoreBillingMode.BillToStore Then
                        '*Bill to store
                        sSQL &= "StoreId AS CustomerId,"
                    End If

                    sSQL &= " PONumber, DueDate, ROUND(TotalAmount, 2), 0 AS TotalPaid, NULL AS Comments, "
                    sSQL &= " (SELECT CreatedBy FROM tblStoreOrders WHERE StoreOrderId = qryStoreOrdersToInvoice.StoreOrderId) AS CreatedBy, 0 AS EDIStatus, StoreOrderId, "
                    sSQL &= " StoreId AS ShipToId, GetDate(), " & FormatSQLString(InvoicedBy)
                    sSQL &= " FROM qryStoreOrdersToInvoice "
                    sSQL &= " WHERE StoreOrderId = " & nStoreOrderId.ToString
                End If

                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                ' Each row, global or store, consumes one consecutive number.
                nNewInvoice += 1

            Next

            ' On error the Catch rolls back and rethrows, so unlike PrintInvoices the caller
            ' receives the exception.
            trans.Commit()

        Catch ex As Exception
            If Not trans Is Nothing Then trans.Rollback()
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            If Not trans Is Nothing Then trans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads MultiStoreBillingMode through GetScalar rather than the caller's command and casts its
    ''' integer to the enum.
    ''' </summary>
    Public Function GetCustomerMultiStoreBillingMode(ByVal CustomerId As Integer) As MultiStoreBillingMode
        Dim sSQL As String = " SELECT MultiStoreBillingMode FROM dbo.tblCustomers WHERE CustomerId = " & CustomerId.ToString
        Return CType(CInt(GetScalar(sSQL)), MultiStoreBillingMode)
    End Function

End Class
