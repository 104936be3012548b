' Builds the shipping-label printer text for the boxes of one work-order line and sends it to a
' printer through PrintLabels. The work-order row supplies product, UPC, date, carrier and order
' data, and the company and customer rows are queried first. The label type and copy count come
' from the customer unless positive overrides are passed. A first pass over dtBoxes assembles raw
' label commands per box. When GetShippingLabelTemplate returns text for the label type, those
' commands are thrown away and a second pass fills that template's angle-bracket tokens, first
' once for the order and then once per box, with the oBoxLabels record carrying the values both
' passes share.
Imports GalviNor.Core.Text
Imports System.Configuration
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tongfang.BusinessEntities
Imports JalriNo.Tongfang.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Transportation.BusinessEntities
Imports JalriNo.Transportation.DataAccess
Imports JalriNo.Semillas.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.GS1.Controller
Imports Ionic.Zip
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing.Imaging
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports JalriNo.Common.Enums
Imports JalriNo.General.Enums
Imports JalriNo.Flowers.Enums
Imports JalriNo.Security.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.SaleOrders.BusinessEntities


Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns False early when the order's box total can't be read, or when no label text was
    ''' produced. Otherwise it returns the result of PrintLabels.
    ''' </summary>
    Public Function PrintShippingLabels(CompanyId As Integer, ServerPath As String, PrinterName As String, drWorkOrder As DataRow, dtBoxes As DataTable, Optional CustomerLabelsQuantity As Integer = 0, Optional CustomerShippingLabelTypeId As Integer = -1) As Boolean
        Dim dtPo As New DataTable
        ' The connection is never opened explicitly. Each SqlDataAdapter.Fill opens a closed
        ' connection and closes it again, so the three queries below share it without an Open
        ' call.
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(cnSQLStirng)
        Dim da As SqlClient.SqlDataAdapter

        Dim WorkLine As String

        Dim cntCustomers As New DataManagerCustomers(cnSQLStirng)
        Dim ShippingLabelTypeId As Integer

        Dim orderBoxes As Integer
        Dim upcBox As String
        Dim carrierBoxCode As String
        Dim customerAccount As String
        Dim Query As String
        Dim LabelTemplate As String
        Dim dmPrinting As New DataManagerPrinting(cnSQLStirng)
        Dim LabelName As String
        ' oBoxLabels collects the order-level values once after the first pass. Both the template
        ' tokens and the script for label types 7 and 9 read from it.
        Dim oBoxLabels As BoxLabeInfo
        Dim FunctionReturnValue As Boolean
        Dim cliEnteName, cliEntePhone, cliEnteAddress, cliEnteCity, cliEnteState, cliEnteZipCode As String
        Dim CustomerName, CustomerPhone, CustomerAddress, CustomerCity, CustomerState, CustomerZipCode As String
        Dim copies As Integer
        Dim labelsQuantity As Integer

        Dim cntSales As New DataManagerSales(cnSQLStirng)
        Dim OrderModeShippingLabelsDelivery As Enums.ShippingMode
        Dim OrderModeInvoicing As Enums.InvoicingMode
        Dim ShippingModeShippingLabelsPrinting As Enums.LabelPrintingMode
        Dim orderLineId As Integer

        ' An override of zero or less counts as not given, so label type 0 can only come from the
        ' customer's stored setting, never from the argument.
        If CustomerShippingLabelTypeId <= 0 Then
            ShippingLabelTypeId = cntCustomers.GetShippingLabelTypeId(CType(drWorkOrder("CustomerId"), Integer))
        Else
            ShippingLabelTypeId = CustomerShippingLabelTypeId
        End If

        orderLineId = CType(drWorkOrder("LineId"), Integer)
        ' ShippingModeShippingLabelsPrinting is passed here and is what later decides whether the
        ' address and PO come per box or once per order.
        cntSales.GetOrderModesByLineId(orderLineId, OrderModeShippingLabelsDelivery, OrderModeInvoicing, ShippingModeShippingLabelsPrinting)

        ' Totals Boxes over every line of the order, not just this line. It prints as the second
        ' number of the 'line boxes/order boxes' count.
        Query = "SELECT SUM(Boxes) AS Boxes FROM tblOrderLines WHERE OrderId = @OrderId"
        da = New SqlClient.SqlDataAdapter(Query, cn)
        da.SelectCommand.Parameters.AddWithValue("@OrderId", drWorkOrder("OrderId"))
        da.Fill(dtPo)
        ' SQL SUM over no rows, or over only NULLs, returns one row holding NULL. Assigning DBNull
        ' to the Integer throws, so an order without box counts ends the method with False before
        ' anything is printed.
        Try
            orderBoxes = dtPo.Rows(0)("Boxes")
        Catch
            Return False
        End Try

        Query = "SELECT * FROM tblCompanies WHERE CompanyId = @CompanyId"
        da = New SqlClient.SqlDataAdapter(Query, cn)
        da.SelectCommand.Parameters.AddWithValue("@CompanyId", CompanyId)
        ' dtPo is reused for each query. Clear drops the old rows but keeps the columns, so
        ' Rows(0) is always the row of the fresh result.
        dtPo.Clear()
        da.Fill(dtPo)

        Dim DevicePrinterName As String
        Dim LabelId As Integer
        Dim cntCompanies As New DataManagerCompanies(cnSQLStirng)
        ' LabelId is passed here and later selects both the stored template and which barcode text
        ' layout is written (0, 1 or any other value).
        cntCompanies.GetPrinterByPrintingTask(0, DevicePrinterName, LabelId, -1)

        ' These company columns are cast without a DBNull check, so each must hold a value. A
        ' missing company row or a null column throws instead of returning False.
        cliEnteName = CType(dtPo.Rows(0)("Name"), String).Trim.ToUpper
        cliEntePhone = CType(dtPo.Rows(0)("TollFreeNumber"), String).Trim
        cliEnteAddress = CType(dtPo.Rows(0)("Address"), String).Trim
        cliEnteCity = CType(dtPo.Rows(0)("City"), String).Trim
        cliEnteState = CType(dtPo.Rows(0)("State"), String).Trim
        cliEnteZipCode = CType(dtPo.Rows(0)("ZipCode"), String).Trim

        ' Uses the same override rule as the label type: a positive argument wins, otherwise the
        ' customer's stored quantity applies. A quantity of one or less prints each label once.
        labelsQuantity = 1
        If CustomerLabelsQuantity <= 0 Then
            labelsQuantity = cntCustomers.GetShippingLabelsQuantity(CType(drWorkOrder("CustomerId"), Integer))
        Else
            labelsQuantity = CustomerLabelsQuantity
        End If

        Query = "SELECT * FROM qryCustomers WHERE CustomerId = @CustomerId"
        da = New SqlClient.SqlDataAdapter(Query, cn)
        da.SelectCommand.Parameters.AddWithValue("@CustomerId", drWorkOrder("CustomerId"))
        dtPo.Clear()
        da.Fill(dtPo)

        ' Only the customer's Name is required; the other address fields fall back to empty
        ' strings. In Box printing mode the first pass replaces these values with each box's own
        ' customer.
        CustomerName = CType(dtPo.Rows(0)("Name"), String).Trim.ToUpper
        If dtPo.Rows(0)("Phone") IsNot DBNull.Value Then
            CustomerPhone = CType(dtPo.Rows(0)("Phone"), String).Trim
        Else
            CustomerPhone = ""
        End If
        If dtPo.Rows(0)("Address") IsNot DBNull.Value Then
            CustomerAddress = CType(dtPo.Rows(0)("Address"), String).Trim
        Else
            CustomerAddress = ""
        End If
        If dtPo.Rows(0)("City") IsNot DBNull.Value Then
            CustomerCity = CType(dtPo.Rows(0)("City"), String).Trim
        Else
            CustomerCity = ""
        End If
        If dtPo.Rows(0)("State") IsNot DBNull.Value Then
            CustomerState = CType(dtPo.Rows(0)("State"), String).Trim
        Else
            CustomerState = ""
        End If
        If dtPo.Rows(0)("ZipCode") IsNot DBNull.Value Then
            CustomerZipCode = CType(dtPo.Rows(0)("ZipCode"), String).Trim
        Else
            CustomerZipCode = ""
        End If

        ' The connection can be closed here because later lookups go through helper objects
        ' created from cnSQLStirng or through other methods of this class.
        cn.Close()
        da.Dispose()
        cn.Dispose()

        Dim boxId As Integer
        Dim Retail As Integer = CType(drWorkOrder("Boxes"), Integer)
        Dim dr As DataRow
        ' CheckSum is set in the first pass for type 21 and reused after the loop. The template
        ' path recomputes it with the box-code prefix.
        Dim CheckSum As Integer


        ' Box-level UPC, pull date and retail price win when present and not blank or '-'.
        ' Otherwise the line-level column is used, and that column must not be null. For example,
        ' UPCBox '-' with UPC '012345678905' gives upcBox '012345678905'.
        If drWorkOrder("UPCBox") Is DBNull.Value Then
            upcBox = CType(drWorkOrder("UPC"), String).Trim
        Else
            If CType(drWorkOrder("UPCBox"), String).Trim = "" Or CType(drWorkOrder("UPCBox"), String).Trim = "-" Then
                upcBox = CType(drWorkOrder("UPC"), String).Trim
            Else
                upcBox = CType(drWorkOrder("UPCBox"), String).Trim
            End If
        End If


        Dim pullDateBox As String
        If drWorkOrder("PullDateBox") Is DBNull.Value Then
            pullDateBox = CType(drWorkOrder("PullDate"), String).Trim
        Else
            If CType(drWorkOrder("PullDateBox"), String).Trim = "" Or CType(drWorkOrder("PullDateBox"), String).Trim = "-" Then
                pullDateBox = CType(drWorkOrder("PullDate"), String).Trim
            Else
                pullDateBox = CType(drWorkOrder("PullDateBox"), String).Trim
            End If
        End If


        Dim retailPriceBox As String
        If drWorkOrder("RetailPriceBox") Is DBNull.Value Then
            retailPriceBox = CType(drWorkOrder("RetailPrice"), String).Trim
        Else
            If CType(drWorkOrder("RetailPriceBox"), String).Trim = "" Or CType(drWorkOrder("RetailPriceBox"), String).Trim = "-" Then
                retailPriceBox = CType(drWorkOrder("RetailPrice"), String).Trim
            Else
                retailPriceBox = CType(drWorkOrder("RetailPriceBox"), String).Trim
            End If
        End If


        Dim upcBoxArr As String()
        ' UPC, retail price and pull date each keep only the part before the first '¦', so 'A¦B'
        ' becomes 'A'. Values without '¦' pass through unchanged.
        If upcBox.IndexOf("¦") >= 0 Then
            upcBoxArr = upcBox.Split("¦")
            upcBox = upcBoxArr(0)
        End If

        Dim retailPriceBoxArr As String()
        If retailPriceBox.IndexOf("¦") >= 0 Then
            retailPriceBoxArr = retailPriceBox.Split("¦")
            retailPriceBox = retailPriceBoxArr(0)
        End If

        Dim pullDateBoxArr As String()
        If pullDateBox.IndexOf("¦") >= 0 Then
            pullDateBoxArr = pullDateBox.Split("¦")
            pullDateBox = pullDateBoxArr(0)
        End If


        ' The carrier box code and customer account are fetched only for this one carrier name.
        ' They are read again only inside the same carrier check in the loop, so other carriers
        ' never need them.
        If CType(drWorkOrder("Carrier"), String).Trim = "ARMELLINI" Then
            Dim cntCarriers As New DataManagerCarriers(cnSQLStirng)
            carrierBoxCode = cntCarriers.GetCarrierBoxCode(CompanyId, CType(drWorkOrder("BoxCode"), String).Trim)
            customerAccount = cntCarriers.GetCustomerAccount(CType(drWorkOrder("CustomerId"), Integer), CType(drWorkOrder("CarrierId"), Integer))
        End If


        ' Sized to the box count and filled in loop order. The array goes to
        ' GetShippingLabelPrinterScript for types 7 and 9 when there is no template.
        Dim wokrOrderLineBoxesArray(dtBoxes.Rows.Count - 1) As Integer
        LabelTemplate = ""
        ' BoxesInRMS accumulates the printer text of every box and is what finally goes to
        ' PrintLabels. The carrier line text built in the loop is kept for the second pass.
        Dim BoxesInRMS As String = ""
        Dim ArmelliniBoxesInRMS As String = ""
        Dim i As Integer = 0
        ' First pass: builds inline label commands for every box. Each label starts with the
        ' Chr(2) header lines, carries one command per vbCr-terminated line, and ends with the 'E'
        ' line.
        For Each dr In dtBoxes.Rows
            boxId = CType(dr("BoxId"), Integer)
            wokrOrderLineBoxesArray(i) = CType(dr("BoxId"), Integer)
            i += 1
            Dim poNumberLine As String = ""

            ' Type 21 skips reading ProductionGroup here. For other types, a missing column or a
            ' null gives an empty WorkLine instead of an error. WorkLine is set again after the
            ' loop.
            If ShippingLabelTypeId <> 21 Then
                Try
                    If dr("ProductionGroup") IsNot DBNull.Value Then
                        WorkLine = CType(dr("ProductionGroup"), String)
                    Else
                        WorkLine = ""
                    End If
                Catch ex As Exception
                    WorkLine = ""
                Finally

                End Try
            End If


            ' In Box mode each box can go to a different store customer, so the address and PO
            ' number come from the box row and that customer's store order header. Otherwise the
            ' work order's PO and the customer read above apply to every box.
            If ShippingModeShippingLabelsPrinting = Enums.LabelPrintingMode.Box Then

                If dr("Customer") IsNot DBNull.Value Then
                    CustomerName = CType(dr("Customer"), String).Trim.ToUpper
                Else
                    CustomerName = ""
                End If
                If dr("Phone") IsNot DBNull.Value Then
                    CustomerPhone = CType(dr("Phone"), String).Trim
                Else
                    CustomerPhone = ""
                End If
                If dr("Address") IsNot DBNull.Value Then
                    CustomerAddress = CType(dr("Address"), String).Trim
                Else
                    CustomerAddress = ""
                End If
                If dr("City") IsNot DBNull.Value Then
                    CustomerCity = CType(dr("City"), String).Trim
                Else
                    CustomerCity = ""
                End If
                If dr("State") IsNot DBNull.Value Then
                    CustomerState = CType(dr("State"), String).Trim
                Else
                    CustomerState = ""
                End If
                If dr("ZipCode") IsNot DBNull.Value Then
                    CustomerZipCode = CType(dr("ZipCode"), String).Trim
                Else
                    CustomerZipCode = ""
                End If
                Dim dtStoreOrderHeader As DataRow
                dtStoreOrderHeader = cntSales.GetStoreOrderHeader(CType(drWorkOrder("OrderId"), Integer), CType(dr("CustomerId"), Integer))
                poNumberLine = dtStoreOrderHeader("PONumber").ToString.Trim
            Else
                poNumberLine = CType(drWorkOrder("PONumber"), String).Trim
            End If

            ' LabelTemplate restarts for each box, so the copies made below hold only this box's
            ' label.
            LabelTemplate = "" & Chr(2) & "Kf0040"
            LabelTemplate += "" & Chr(2) & "L"
            LabelTemplate += "D11" & vbCr
            ' Prints the box count as 'line boxes/order boxes', each padded by the '#0000' format
            ' to at least four digits: 3 of 12 gives '0003/0012'.
            LabelTemplate += "1911S000120025800450045" & Format(drWorkOrder("LineBoxes"), "#0000") & "/" & Format(orderBoxes, "#0000") & vbCr
            ' Box ids print as ten digits, so 4567 becomes '0000004567'. The same padding is used
            ' for every box-id field and for the <BoxId> token later.
            LabelTemplate += "1D6303001380245" & Format(boxId, "#0000000000") & vbCr
            ' Type 8 uses a different layout. Its employee lines (first 16 characters), product
            ' name (first 14) with the box code in brackets, and slot (first 5) replace the
            ' employee-and-invoice lines of other types.
            If ShippingLabelTypeId <> 8 Then
                LabelTemplate += "1D6302300000230" & Format(boxId, "#0000000000") & vbCr
                LabelTemplate += "1D6302300000030" & Format(boxId, "#0000000000") & vbCr
                If drWorkOrder("Employee") IsNot DBNull.Value Then
                    LabelTemplate += "1911S000031023000270025" & CType(drWorkOrder("Employee"), String).Trim & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                    LabelTemplate += "1911S000031003000270025" & CType(drWorkOrder("Employee"), String).Trim & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                Else
                    LabelTemplate += "1911S000031023000270025" & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                    LabelTemplate += "1911S000031003000270025" & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                End If
            Else
                If drWorkOrder("Employee") IsNot DBNull.Value Then
                    LabelTemplate += "1911S000035032000240020" & Left(CType(drWorkOrder("Employee"), String).Trim, 16) & vbCr
                    LabelTemplate += "1911S000035012000240020" & Left(CType(drWorkOrder("Employee"), String).Trim, 16) & vbCr
                Else
                    LabelTemplate += "1911S000035032000240020" & "-" & vbCr
                    LabelTemplate += "1911S000035012000240020" & "-" & vbCr
                End If

                LabelTemplate += "1D6302300000205" & Format(boxId, "#0000000000") & vbCr
                LabelTemplate += "1D6302300000005" & Format(boxId, "#0000000000") & vbCr
                LabelTemplate += "1911S000031020500320025" & Left(CType(drWorkOrder("Name"), String).Trim, 14) & " [" & CType(drWorkOrder("BoxCode"), String).Trim & "]" & vbCr
                LabelTemplate += "1911S000031000500320025" & Left(CType(drWorkOrder("Name"), String).Trim, 14) & " [" & CType(drWorkOrder("BoxCode"), String).Trim & "]" & vbCr
                ' The casts run before anything is appended. A null Slot therefore throws before
                ' either slot line is added, and the catch leaves the label without them.
                Try
                    LabelTemplate += "1911S000005013000500040" & Left(CType(drWorkOrder("Slot"), String).Trim, 5) & vbCr
                    LabelTemplate += "1911S000005033000500040" & Left(CType(drWorkOrder("Slot"), String).Trim, 5) & vbCr
                Catch ex As Exception
                End Try
            End If


            ' The carrier line is rebuilt on each pass from values that do not change between
            ' boxes, so every box gets the same text apart from its box id.
            If CType(drWorkOrder("Carrier"), String).Trim = "ARMELLINI" Then
                Dim armelliniCode As String = "BBQCO"
                Try
                    ' AppSettings returns Nothing for a missing key, and the check below turns
                    ' that back into the built-in default. The catch covers errors reading the
                    ' configuration.
                    armelliniCode = ConfigurationManager.AppSettings.Item("ArmelliniCode")
                Catch ex As Exception
                    armelliniCode = "BBQCO"
                End Try
                If armelliniCode Is Nothing Then
                    armelliniCode = "BBQCO"
                End If

                ' The account is padded with spaces to seven characters and the box code to three.
                ' Space throws on a negative count, so a longer account or code raises an
                ' exception. The box-id placeholder is filled per box.
                ArmelliniBoxesInRMS = armelliniCode & customerAccount & Space(7 - customerAccount.Length) & "<ArmelliniBoxId>" & carrierBoxCode & Space(3 - carrierBoxCode.Length) & "FLOWE" & vbCr
            End If
            If Not String.IsNullOrEmpty(ArmelliniBoxesInRMS) Then
                Dim bxID As String
                ' The '#000000' format pads to at least six digits and Right keeps the last six,
                ' so 42 gives '000042' and 1234567 gives '234567'.
                bxID = CType(boxId.ToString("#000000"), String)
                bxID = Right(bxID, 6)
                LabelTemplate += "1E2205000580055" & ArmelliniBoxesInRMS.Replace("<ArmelliniBoxId>", bxID)
            End If

            ' Constant command lines that carry no data; they are identical on every label.
            LabelTemplate += "1X1100001160005l03930002" & vbCr
            LabelTemplate += "1X1100003190268l00020015" & vbCr
            LabelTemplate += "1X1100001180208l00020066" & vbCr
            LabelTemplate += "1X1100003170005l03930002" & vbCr
            LabelTemplate += "1X1100002780208l01900002" & vbCr
            LabelTemplate += "1X1100002550208l00020024" & vbCr
            LabelTemplate += "1X1100001830005l03930072" & vbCr

            ' Type 21 prints '10', then the first 11 UPC characters, then a check digit computed
            ' over those 13 characters, and only when the UPC has at least 11 characters. Other
            ' types print the first 11 characters as they are. CheckSum keeps its last value after
            ' the loop.
            If upcBox <> "-" And upcBox <> "" Then
                If ShippingLabelTypeId = 21 Then
                    If upcBox.Length >= 11 Then
                        CheckSum = CalculateChecksumDigitGTIN13("10" & Left(upcBox, 11))

                        LabelTemplate += "1B220350120001910" & Left(upcBox, 11) & CheckSum.ToString & vbCr
                    End If
                Else
                    LabelTemplate += "1B2203501200019" & Left(upcBox, 11) & vbCr
                End If
                ' When a UPC is present, the product name is cut to 28 characters; Left returns
                ' the whole string when it is shorter.
                LabelTemplate += "1911S000167000500370020" & Left(CType(drWorkOrder("Name"), String), 28) & vbCr
            End If

            ' The slot is cut to 11 characters and right-padded with spaces to exactly 11, so
            ' 'A12' prints as 'A12' followed by eight spaces. Without a slot, the first 15
            ' characters of the product name print, followed by 11 spaces.
            If Not drWorkOrder("Slot") Is DBNull.Value Then
                Dim slotFlorag As String
                If CType(drWorkOrder("Slot"), String).Trim.Length > 11 Then
                    slotFlorag = Left(CType(drWorkOrder("Slot"), String).Trim, 11)
                Else
                    slotFlorag = CType(drWorkOrder("Slot"), String).Trim
                End If
                LabelTemplate += "1911S000190001001600146" & slotFlorag & Space(11 - slotFlorag.Length) & vbCr
            Else
                LabelTemplate += "1911S000200001001100090" & Left(CType(drWorkOrder("Name"), String), 15) & Space(11) & vbCr
            End If

            If pullDateBox <> "-" And pullDateBox <> "" Then
                ' Type 6 prints a display-until heading and strips the literal 'Display Until'
                ' text from the date value. Every other type prints the value unchanged under a
                ' pull-date heading.
                If ShippingLabelTypeId = 6 Then
                    LabelTemplate += "1911S000170015000260027DISP UNTIL" & vbCr
                    LabelTemplate += "1911S000159015000270027" & pullDateBox.Replace("Display Until", "") & vbCr
                Else
                    LabelTemplate += "1911S000170015000260027PULL DATE" & vbCr
                    LabelTemplate += "1911S000159015000270027" & pullDateBox & vbCr
                End If
            End If

            If retailPriceBox <> "-" And retailPriceBox <> "" Then
                LabelTemplate += "1911S000147015000270030S.R.P." & vbCr
                LabelTemplate += "1911S000136015000270030" & retailPriceBox & vbCr
            End If

            LabelTemplate += "1911S000120015000380035" & CType(drWorkOrder("BoxCode"), String).Trim & " " & CType(drWorkOrder("Pack"), String) & vbCr
            LabelTemplate += "1911S000045000500270025" & CType(drWorkOrder("Carrier"), String).Trim & vbCr


            ' Adds one date line chosen by label type, counted from DueDate. Type 1 adds nine days
            ' as MM/dd/yy and type 3 adds two days. Type 2 adds five days for ProductId 1 or 2 and
            ' seven otherwise, as ddMM. Types 4 and 5 print the pull date, and type 0 prints only
            ' the day of the month. Other types get no line.
            If ShippingLabelTypeId = 1 Then
                LabelTemplate += "1911S000045004500450040DISPLAY UNTIL DATE - " & Format(CType(drWorkOrder("DueDate"), Date).AddDays(9), "MM/dd/yy") & vbCr
            ElseIf ShippingLabelTypeId = 3 Then
                LabelTemplate += "1911S000045022000260027WAREHOUSE ARRIVAL - " & Format(CType(drWorkOrder("DueDate"), Date).AddDays(2), "MM/dd/yy") & vbCr
            ElseIf ShippingLabelTypeId = 2 Then
                If drWorkOrder("ProductId") = 1 Or drWorkOrder("ProductId") = 2 Then
                    LabelTemplate += "1911S000043035000450040" & Format(CType(drWorkOrder("DueDate"), Date).AddDays(5), "ddMM") & vbCr
                Else
                    LabelTemplate += "1911S000043035000450040" & Format(CType(drWorkOrder("DueDate"), Date).AddDays(7), "ddMM") & vbCr
                End If
            ElseIf ShippingLabelTypeId = 4 Or ShippingLabelTypeId = 5 Then
                LabelTemplate += "1911S000043015000450040" & pullDateBox & vbCr
            ElseIf ShippingLabelTypeId = 0 Then
                LabelTemplate += "1911S000045019500270025" & Day(CType(drWorkOrder("DueDate"), Date)).ToString & vbCr
            End If


            ' poNumberLine holds the per-box store PO in Box mode and the work-order PO otherwise.
            LabelTemplate += "1911S000258026000450048" & poNumberLine & vbCr

            LabelTemplate += "1911S000258021500450040" & "PO#" & vbCr


            LabelTemplate += "1911S000320027500300030" & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
            ' The company line joins name and toll-free number with two spaces. The last line
            ' reads 'CITY, STATE ZIP' from the customer values.
            LabelTemplate += "1911S000320000500300030" & cliEnteName & "  " & cliEntePhone & vbCr
            LabelTemplate += "1911S000290000500700058" & CustomerName.Trim & vbCr
            LabelTemplate += "1911S000273000500370028" & CustomerAddress.Trim & vbCr
            LabelTemplate += "1911S000257000500370028" & CustomerCity.Trim & ", " & CustomerState.Trim & " " & CustomerZipCode.Trim & vbCr
            ' 'E' closes this label. Anything appended after it starts a new label with its own
            ' Chr(2) header.
            LabelTemplate += "E" & vbCr

            ' Type 5 with a retail price adds a second, smaller label holding the price and the
            ' box barcode, so each such box yields two labels.
            If ShippingLabelTypeId = 5 Then
                If retailPriceBox <> "" Then
                    LabelTemplate += "" & Chr(2) & "Kf0040"
                    LabelTemplate += "" & Chr(2) & "L"
                    LabelTemplate += "D11" & vbCr
                    LabelTemplate += "1911S000190008002000200" & retailPriceBox & vbCr
                    LabelTemplate += "1D6301000500030" & Format(boxId, "#0000000000") & vbCr
                    LabelTemplate += "E" & vbCr
                End If
            End If

            ' Repeats the whole text for this box, including any type-5 price label, so a quantity
            ' of 3 sends it three times in a row.
            If labelsQuantity > 1 Then
                Dim singleLabel As String = LabelTemplate
                For copies = 2 To labelsQuantity
                    LabelTemplate += singleLabel
                Next
            End If

            BoxesInRMS += LabelTemplate
        Next

        ' The first pass is done here. A non-empty LabelName sends control down the template path,
        ' which replaces the inline commands. An empty one keeps the inline commands, except for
        ' types 7 and 9.
        LabelName = dmPrinting.GetShippingLabelTemplate(LabelId, ShippingLabelTypeId)
        Dim LabelRealName As String = dmPrinting.GetShippingLabelName(ShippingLabelTypeId)
        ' These are the values left after the loop, so in Box mode they belong to the last box's
        ' customer. The second pass overwrites the shipping fields again for each box.
        oBoxLabels.CompanyAddress.Name = cliEnteName
        oBoxLabels.CompanyAddress.Street = cliEnteAddress
        oBoxLabels.CompanyAddress.City = cliEnteCity
        oBoxLabels.CompanyAddress.State = cliEnteState
        oBoxLabels.CompanyAddress.ZipCode = cliEnteZipCode
        oBoxLabels.CompanyAddress.TollFree = cliEntePhone

        oBoxLabels.ShippingAddress.Name = CustomerName
        oBoxLabels.ShippingAddress.Street = CustomerAddress
        oBoxLabels.ShippingAddress.City = CustomerCity
        oBoxLabels.ShippingAddress.State = CustomerState
        oBoxLabels.ShippingAddress.ZipCode = CustomerZipCode
        oBoxLabels.ShippingAddress.Phone = CustomerPhone

        Dim WOEmployee As String
        Dim WOEmployeeId As String
        Dim WOEmployeeText As String
        Dim WOEmployeeInitial As String

        ' After the For Each, dr still holds the last row of dtBoxes, so the work-order
        ' employee comes from the last box only. An empty dtBoxes leaves dr as Nothing, and
        ' nothing is printed. When WOEmployee is DBNull, ProductionGroup must not be DBNull, or
        ' the cast throws.
        If dr Is Nothing Then Return False
        If dr("WOEmployee") IsNot DBNull.Value Then
            WOEmployee = CType(dr("WOEmployee"), String)
            WOEmployeeText = CType(dr("WOEmployee"), String)
        Else
            WOEmployeeText = CType(dr("ProductionGroup"), String)
        End If
        WorkLine = WOEmployeeText
        If WOEmployeeText <> "" Then
            Dim arrWorkLine() As String
            ' Builds initials from the words, so "GROUP NORTH" gives "GN". Empty words from
            ' repeated or trailing spaces are skipped.
            arrWorkLine = WOEmployeeText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            For Each strWorkLine As String In arrWorkLine
                WOEmployeeInitial &= strWorkLine.Substring(0, 1)
            Next
            oBoxLabels.WOEmployeeInitial = WOEmployeeInitial
        End If

        Try
            Dim TablaList As New DataTable
            Dim Fila As DataRow
            Dim rowWorkLine As String = ""

            ' A text that equals a trimmed work-group name from GetWorkGroups(0) prints in full;
            ' any other text prints as its initials. For example, 'LINE A' prints as 'LINE A' if a
            ' group has that name and as 'LA' if not. Any error clears WorkLine.
            TablaList = GetWorkGroups(0)
            For Each Fila In TablaList.Rows
                Dim text As String = Fila("Name")
                text = text.Trim
                If text = WorkLine Then
                    rowWorkLine = WorkLine
                End If
            Next

            If rowWorkLine = "" Then
                WorkLine = oBoxLabels.WOEmployeeInitial
            Else
                WorkLine = rowWorkLine
            End If


        Catch
            WorkLine = ""
        End Try


        oBoxLabels.WorkLine = WorkLine
        oBoxLabels.WOEmployee = WOEmployee
        oBoxLabels.WOEmployeeId = WOEmployeeId

        oBoxLabels.UPC.ProductName = CType(drWorkOrder("Name"), String).Trim

        ' Type 21 stores a 14-character code of '10', the first 11 UPC characters and the check
        ' digit, plus a spaced readable form. UPC '01234567890' with check digit 5 gives '1
        ' 0012345 67890 5'. A UPC shorter than 11 characters leaves both empty.
        If ShippingLabelTypeId = 21 Then
            If upcBox.Length >= 11 Then
                oBoxLabels.UPC.UPCNumber = "10" & Left(upcBox.Trim, 11) & CheckSum.ToString
                oBoxLabels.GS1128 = "1 0" & upcBox.Trim.Substring(0, 6) & " " & upcBox.Trim.Substring(6, 5) & " " & CheckSum.ToString
            Else
                oBoxLabels.UPC.UPCNumber = ""
                oBoxLabels.GS1128 = ""
            End If
        Else
            oBoxLabels.UPC.UPCNumber = upcBox.Trim
        End If


        Dim UPCComments As String = String.Empty
        Dim pullDateComment As String = String.Empty
        Dim UpcCommentsTmp As String
        Dim UPCCommentsArray As String()
        ' The text is split on '-'. The first part becomes the UPC comment, and the second becomes
        ' the pull-date comment only when there are exactly two parts: 'FRESH-WEEK' gives 'FRESH'
        ' and 'WEEK', while 'A-B-C' gives only 'A'.
        UpcCommentsTmp = GetUPCComments(CType(drWorkOrder("LineId"), Integer))
        UPCCommentsArray = UpcCommentsTmp.Split("-")
        If UPCCommentsArray.Length > 0 Then
            UPCComments = UPCCommentsArray(0)
            If UPCCommentsArray.Length = 2 Then
                pullDateComment = UPCCommentsArray(1)
            End If
        End If
        If ShippingLabelTypeId <> 21 Then
            oBoxLabels.UPC.UPCNumber = upcBox.Trim
        End If
        oBoxLabels.UPC.PullDate = pullDateBox.Trim
        oBoxLabels.UPC.RetailPrice = retailPriceBox.Trim
        oBoxLabels.UPC.UPCComments = UPCComments

        Dim UpcProductSourceText As String
        ' The configured product-source text fills an empty UPC comment. A missing key yields
        ' Nothing, and String.Replace with Nothing later removes the <UPCComments> token from the
        ' template.
        Try
            UpcProductSourceText = ConfigurationSettings.AppSettings.Item("UpcProductSourceText")
        Catch ex As Exception
            UpcProductSourceText = ""
        End Try
        If String.IsNullOrEmpty(oBoxLabels.UPC.UPCComments) Then
            oBoxLabels.UPC.UPCComments = UpcProductSourceText
        End If

        oBoxLabels.Carrier.Name = CType(drWorkOrder("Carrier"), String).Trim
        oBoxLabels.Carrier.Id = CType(drWorkOrder("CarrierId"), Integer)

        oBoxLabels.Customer.Name = CustomerName.Trim
        oBoxLabels.Customer.Id = CType(drWorkOrder("CustomerId"), Integer)

        ' A null Slot throws on the first cast, which leaves both slot fields unset while the rest
        ' of the method runs.
        Try
            oBoxLabels.SlotNumber = CType(drWorkOrder("Slot"), String).Trim
            oBoxLabels.SscNumber = GetSscNumber(CType(drWorkOrder("Slot"), String).Trim).ToString.Trim
        Catch ex As Exception

        End Try
        oBoxLabels.ProductName = CType(drWorkOrder("Name"), String).Trim
        oBoxLabels.PONumber = CType(drWorkOrder("PONumber"), String).Trim
        oBoxLabels.OrderId = CType(drWorkOrder("InvoiceId"), Integer)
        oBoxLabels.DueDate = CType(drWorkOrder("DueDate"), Date)
        oBoxLabels.Pack = CType(drWorkOrder("Pack"), Integer)
        oBoxLabels.BoxCode = CType(drWorkOrder("BoxCode"), String).Trim
        If drWorkOrder("Employee") IsNot DBNull.Value Then
            oBoxLabels.Employee = CType(drWorkOrder("Employee"), String).Trim
        Else
            oBoxLabels.Employee = "-"
        End If

        oBoxLabels.OrderBoxes = orderBoxes
        oBoxLabels.LineBoxes = CType(drWorkOrder("LineBoxes"), Integer)
        If drWorkOrder("VendorCode") IsNot DBNull.Value Then
            oBoxLabels.VendorCode = drWorkOrder("VendorCode").ToString.Trim
        Else
            oBoxLabels.VendorCode = ""
        End If
        ' The value is parsed as an integer, so a non-numeric text throws. It later prints with at
        ' least two digits, 7 as '07'.
        If drWorkOrder("ExternalSequenceNumber") IsNot DBNull.Value Then
            oBoxLabels.ExternalSequenceNumber = Integer.Parse(CType(drWorkOrder("ExternalSequenceNumber"), String))
        Else
            oBoxLabels.ExternalSequenceNumber = 0
        End If
        If drWorkOrder("IntegrationCode") IsNot DBNull.Value Then
            oBoxLabels.IntegrationCode = drWorkOrder("IntegrationCode").ToString.Trim
        Else
            oBoxLabels.IntegrationCode = ""
        End If
        If drWorkOrder("OrderLineComments") IsNot DBNull.Value Then
            oBoxLabels.OrderLineComments = drWorkOrder("OrderLineComments").ToString.Trim
        Else
            oBoxLabels.OrderLineComments = ""
        End If
        ' DBNull.ToString returns an empty string, so a null OrderSubComments needs no check.
        oBoxLabels.OrderSubComments = drWorkOrder("OrderSubComments").ToString.Trim

        ' One template, matched by its exact name, gets the product name cut to 20 characters.
        If LabelRealName = "Kroger v.1 P&A" Then
            If oBoxLabels.ProductName.Length > 20 Then
                oBoxLabels.ProductName = oBoxLabels.ProductName.Substring(0, 20)
            End If

        End If

        Dim IsContainerHardgoodIntegrationCodeEnabled As Boolean
        ' On the template path the tokens below are replaced by plain string replacement. Each
        ' token ends with '>', so '<Company>' never matches inside '<CompanyTollFree>', and the
        ' order of the replacements does not change the result.
        If LabelName <> "" Then
            IsContainerHardgoodIntegrationCodeEnabled = False

            ' In ByOrder mode the customer, shipping-address and PO tokens are filled once for all
            ' boxes. In Box mode they stay in the text and are filled per box in the second pass.
            If ShippingModeShippingLabelsPrinting = Enums.LabelPrintingMode.ByOrder Then
                LabelName = LabelName.Replace("<Customer>", oBoxLabels.Customer.Name)
                LabelName = LabelName.Replace("<ShippingStreet>", oBoxLabels.ShippingAddress.Street)
                LabelName = LabelName.Replace("<ShippingCity>", oBoxLabels.ShippingAddress.City)
                LabelName = LabelName.Replace("<ShippingState>", oBoxLabels.ShippingAddress.State)
                LabelName = LabelName.Replace("<ShippingZipCode>", oBoxLabels.ShippingAddress.ZipCode)
                LabelName = LabelName.Replace("<PONumber>", oBoxLabels.PONumber)

            End If

            LabelName = LabelName.Replace("<Company>", oBoxLabels.CompanyAddress.Name)
            LabelName = LabelName.Replace("<CompanyTollFree>", oBoxLabels.CompanyAddress.TollFree)
            LabelName = LabelName.Replace("<CompanyStreet>", oBoxLabels.CompanyAddress.Street)
            LabelName = LabelName.Replace("<CompanyCity>", oBoxLabels.CompanyAddress.City)
            LabelName = LabelName.Replace("<CompanyState>", oBoxLabels.CompanyAddress.State)
            LabelName = LabelName.Replace("<CompanyZipCode>", oBoxLabels.CompanyAddress.ZipCode)

            ' Numbers keep the widths used on the inline labels: the order id has six digits and
            ' the box counts have four.
            LabelName = LabelName.Replace("<Order>", Format(oBoxLabels.OrderId, "#000000"))
            LabelName = LabelName.Replace("<Slot>", oBoxLabels.SlotNumber)
            LabelName = LabelName.Replace("<SscNumber>", oBoxLabels.SscNumber)
            LabelName = LabelName.Replace("<Product>", oBoxLabels.ProductName)
            LabelName = LabelName.Replace("<LineBoxes>", Format(oBoxLabels.LineBoxes, "#0000"))
            LabelName = LabelName.Replace("<OrderBoxes>", Format(oBoxLabels.OrderBoxes, "#0000"))
            LabelName = LabelName.Replace("<BoxCode>", oBoxLabels.BoxCode)
            LabelName = LabelName.Replace("<Pack>", oBoxLabels.Pack.ToString)
            LabelName = LabelName.Replace("<Employee>", oBoxLabels.Employee)
            LabelName = LabelName.Replace("<Carrier>", oBoxLabels.Carrier.Name)
            LabelName = LabelName.Replace("<DueDay>", oBoxLabels.DueDate.Day.ToString)
            LabelName = LabelName.Replace("<PullDate>", oBoxLabels.UPC.PullDate)
            LabelName = LabelName.Replace("<UPC>", oBoxLabels.UPC.UPCNumber)
            LabelName = LabelName.Replace("<RetailPrice>", oBoxLabels.UPC.RetailPrice)
            ' DueDate prints here with a four-digit year, unlike the two-digit forms on the inline
            ' labels.
            LabelName = LabelName.Replace("<DueDate>", oBoxLabels.DueDate.ToString("MM/dd/yyyy"))
            ' Only the first four characters of the vendor code print, so 'ABCDE' gives 'ABCD'.
            Dim strVendorCode = If(oBoxLabels.VendorCode.Trim.Length > 4, oBoxLabels.VendorCode.Substring(0, 4), oBoxLabels.VendorCode.Trim)
            LabelName = LabelName.Replace("<VendorCode>", strVendorCode)
            LabelName = LabelName.Replace("<ExternalSequenceNumber>", oBoxLabels.ExternalSequenceNumber.ToString("#00"))
            LabelName = LabelName.Replace("<OrderLineComments>", oBoxLabels.OrderLineComments.Trim)
            LabelName = LabelName.Replace("<UPCComments>", oBoxLabels.UPC.UPCComments)
            LabelName = LabelName.Replace("<PullDateComment>", pullDateComment)
            LabelName = LabelName.Replace("<IntegrationCode>", oBoxLabels.IntegrationCode)
            LabelName = LabelName.Replace("<ProductionWorkOrderId>", oBoxLabels.ProductionWorkOrderId)
            LabelName = LabelName.Replace("<WOEmployee>", oBoxLabels.WOEmployee)
            LabelName = LabelName.Replace("<WOEmployeeInitial>", oBoxLabels.WOEmployeeInitial)
            LabelName = LabelName.Replace("<OrderSubComments>", oBoxLabels.OrderSubComments)
            ' <WorkGroup> is replaced only for types other than 21, and <GS1-128> only for type
            ' 21. Any token that is not replaced stays in the text as written.
            If ShippingLabelTypeId <> 21 Then
                LabelName = LabelName.Replace("<WorkGroup>", oBoxLabels.WorkLine)
            End If
            If ShippingLabelTypeId = 21 Then
                LabelName = LabelName.Replace("<GS1-128>", oBoxLabels.GS1128)
            End If

            ' The shipping-location lookup runs only when the template contains its token.
            If LabelName.Contains("<ShippingLocation>") Then
                Dim shippingLocationList As Object = GetShippingLocationByProduct(orderLineId)
                LabelName = LabelName.Replace("<ShippingLocation>", CStr(shippingLocationList))
            End If


            ' CheckSum is recomputed with the box-code prefix only when the UPC has at least
            ' 11 characters. Otherwise it is -1, so the whole UPC is padded instead.
            Dim gtinPrefix As String = GetGTINExtensionDigit(oBoxLabels.BoxCode)
            If oBoxLabels.UPC.UPCNumber <> "-" Or oBoxLabels.UPC.UPCNumber <> "" Then
                If oBoxLabels.UPC.UPCNumber.Length >= 11 Then
                    CheckSum = CalculateChecksumDigitGTIN13(gtinPrefix & Left(oBoxLabels.UPC.UPCNumber.Trim, 11))
                Else
                    CheckSum = -1
                End If
            End If

            If LabelName.Contains("<CodeBar>") AndAlso oBoxLabels.UPC.UPCNumber <> "-" AndAlso oBoxLabels.UPC.UPCNumber <> "" Then
                Dim CodeBarUpdated As String = ""
                Dim CodeBarUPCAI As String = ""
                If LabelId = 1 Then
                    ' The UPC is zero-padded to 12 digits after the prefix, and no check digit is
                    ' appended in this layout.
                    CodeBarUpdated = "(01)" & gtinPrefix & Format(Convert.ToDouble(oBoxLabels.UPC.UPCNumber), "#000000000000") & "(15)"
                    CodeBarUPCAI = "(10)"
                Else
                    ' With a check digit, the first 11 UPC digits are padded to 11 and followed by
                    ' it. Without one, the whole UPC is padded to 12 digits.
                    If CheckSum <> -1 Then
                        CodeBarUpdated = "01" & gtinPrefix & Format(Convert.ToDouble(Left(oBoxLabels.UPC.UPCNumber.Trim(), 11)), "#00000000000") & CheckSum.ToString() & "15"
                    Else
                        CodeBarUpdated = "01" & gtinPrefix & Format(Convert.ToDouble(oBoxLabels.UPC.UPCNumber.Trim()), "#000000000000") & "15"
                    End If
                    CodeBarUPCAI = "10"
                End If
                ' The PullDate '12/08/2018' to '181208'
                Dim tmpPullDate As String = oBoxLabels.UPC.PullDate
                If oBoxLabels.UPC.PullDate IsNot Nothing Then
                    ' A value containing 'sell by' in any letter case loses its first eight
                    ' characters, the length of 'Sell by ' including its trailing space.
                    If oBoxLabels.UPC.PullDate.ToLower.Contains("sell by") Then
                        tmpPullDate = oBoxLabels.UPC.PullDate.Substring(8)
                    End If
                End If
                ' The date must follow the MM/dd/yyyy layout. Substring(8) then yields the
                ' two-digit year, and any string shorter than eight characters throws.
                Dim tmpPullDateYear As String = tmpPullDate.Substring(8)
                Dim tmpPullDateMonth As String = tmpPullDate.Substring(0, 2)
                Dim tmpPullDateDay As String = tmpPullDate.Substring(3, 2)
                Dim pullDateCodeBar As String = tmpPullDateYear & tmpPullDateMonth & tmpPullDateDay
                Dim tmpOrderId As String = Format(oBoxLabels.OrderId, "#000000")
                ' The result is the prefix part, then the YYMMDD pull date, then the '10'
                ' identifier, then the six-digit order id.
                CodeBarUpdated += pullDateCodeBar & CodeBarUPCAI & tmpOrderId
                If LabelId = 0 Then
                    CodeBarUpdated = GetNumberExtemsSC(gtinPrefix, oBoxLabels.UPC.UPCNumber, CheckSum, pullDateCodeBar, tmpOrderId)
                End If
                LabelName = LabelName.Replace("<CodeBar>", CodeBarUpdated)
            Else
                LabelName = LabelName.Replace("<CodeBar>", "")
            End If


            ' <SimpleCodeBar> pads the whole UPC to 14 digits with no prefix or check digit. It is
            ' built whenever the token is present, so the UPC must then be numeric and the pull
            ' date long enough. LabelId 0 always gets the parenthesized form.
            If LabelName.Contains("<SimpleCodeBar>") Then
                Dim CodeBarUpdated As String = ""
                Dim CodeBarUPCAI As String = ""
                If LabelId = 1 Then
                    CodeBarUpdated = "(01)" & Format(Convert.ToDouble(oBoxLabels.UPC.UPCNumber), "#00000000000000") & "(15)"
                    CodeBarUPCAI = "(10)"
                Else
                    CodeBarUpdated = "01" & Format(Convert.ToDouble(oBoxLabels.UPC.UPCNumber), "#00000000000000") & "15"
                    CodeBarUPCAI = "10"
                End If
                ' The PullDate '12/08/2018' to '181208'
                Dim tmpPullDate As String = oBoxLabels.UPC.PullDate.Replace("`", "")
                Dim tmpPullDateYear As String = tmpPullDate.Substring(8)
                Dim tmpPullDateMonth As String = tmpPullDate.Substring(0, 2)
                Dim tmpPullDateDay As String = tmpPullDate.Substring(3, 2)
                Dim pullDateCodeBar As String = tmpPullDateYear & tmpPullDateMonth & tmpPullDateDay
                Dim tmpOrderId As String = Format(oBoxLabels.OrderId, "#000000")
                CodeBarUpdated += pullDateCodeBar & CodeBarUPCAI & tmpOrderId
                If LabelId = 0 Then
                    Dim CodeBarUpdatedTmp As String = "(01)" & Format(Convert.ToDouble(oBoxLabels.UPC.UPCNumber), "#00000000000000") & "(15)"
                    Dim CodeBarUPCAITmp As String = "(10)"
                    CodeBarUpdatedTmp += pullDateCodeBar & CodeBarUPCAITmp & tmpOrderId
                    CodeBarUpdated = CodeBarUpdatedTmp
                End If
                LabelName = LabelName.Replace("<SimpleCodeBar>", CodeBarUpdated)
            End If

            ' Both buffers are cleared, so the inline commands from the first pass are discarded.
            ' On the template path only the filled templates built below are printed.
            LabelTemplate = ""
            BoxesInRMS = ""

            Dim cntHgs As New DataManagerHardgoods(cnSQLStirng)
            ' RecipeId goes through ToString before the Integer conversion, so a null RecipeId
            ' becomes an empty string and the conversion throws.
            oBoxLabels.IntegrationCodeContainer = cntHgs.GetHardgoodIntegrationCode(CType(drWorkOrder("RecipeId").ToString, Integer), DataManagerHardgoods.HardgoodTypes.Container)
            LabelName = LabelName.Replace("<IntegrationCodeContainer>", oBoxLabels.IntegrationCodeContainer)

            ' dr still holds the last box row here, so the sub-lines come from that row's LineId,
            ' and dtBoxes must carry a LineId column.
            Dim dtOrderSubLines As DataTable = GetOrderLineSubLines(dr("LineId"))
            Dim shipMethodCodeRows As DataRow()
            ' Second pass: one filled copy of the template per box. Boxes for which
            ' GetAndValidateFloralRequestScript returns True get no template label here;
            ' BoxesInRMS is passed to that call as well.
            For Each dr In dtBoxes.Rows
                boxId = CType(dr("BoxId"), Integer)
                Dim isBoxAssignedToFloralRequest = GetAndValidateFloralRequestScript(boxId, BoxesInRMS)
                If isBoxAssignedToFloralRequest Then
                    Continue For
                End If
                ' Each box starts again from the same order-level text, so replacements made for
                ' one box never carry into the next.
                LabelTemplate = LabelName.Replace("<BoxId>", Format(boxId, "#0000000000"))
                If dtOrderSubLines.Rows.Count > 0 AndAlso dr("OrderSubLIneId") IsNot DBNull.Value Then
                    ' The filter is built from the box's sub-line id. A box without one gets
                    ' blank values below.
                    shipMethodCodeRows = dtOrderSubLines.Select("OrderSubLIneId =" + dr("OrderSubLIneId").ToString)
                    If shipMethodCodeRows.Length <> 0 Then
                        ' Only the first sub-line matching the box's sub-line id is used.
                        oBoxLabels.ShipMethodCode = shipMethodCodeRows(0)("ShipMethodCode")
                        oBoxLabels.PONumberSubLine = shipMethodCodeRows(0)("PONumber")
                    Else
                        oBoxLabels.ShipMethodCode = ""
                        oBoxLabels.PONumberSubLine = ""
                    End If
                Else
                    oBoxLabels.ShipMethodCode = ""
                    oBoxLabels.PONumberSubLine = ""
                End If
                LabelTemplate = LabelTemplate.Replace("<ShipMethodCode>", oBoxLabels.ShipMethodCode.Trim)
                LabelTemplate = LabelTemplate.Replace("<PONumberSubLine>", oBoxLabels.PONumberSubLine)
                ' In Box mode the customer and shipping tokens are still present because the
                ' ByOrder replacements were skipped, so they are filled from this box's row. The
                ' PO comes from the store order header of this box's customer.
                If ShippingModeShippingLabelsPrinting = Enums.LabelPrintingMode.Box Then '1ro: ES POR CAJA
                    If dr("Customer") IsNot DBNull.Value Then
                        oBoxLabels.Customer.Name = CType(dr("Customer"), String).Trim.ToUpper
                    Else
                        oBoxLabels.Customer.Name = ""
                    End If
                    If dr("Phone") IsNot DBNull.Value Then
                        oBoxLabels.ShippingAddress.Phone = CType(dr("Phone"), String).Trim
                    Else
                        oBoxLabels.ShippingAddress.Phone = ""
                    End If
                    If dr("Address") IsNot DBNull.Value Then
                        oBoxLabels.ShippingAddress.Street = CType(dr("Address"), String).Trim
                    Else
                        oBoxLabels.ShippingAddress.Street = ""
                    End If
                    If dr("City") IsNot DBNull.Value Then
                        oBoxLabels.ShippingAddress.City = CType(dr("City"), String).Trim
                    Else
                        oBoxLabels.ShippingAddress.City = ""
                    End If
                    If dr("State") IsNot DBNull.Value Then
                        oBoxLabels.ShippingAddress.State = CType(dr("State"), String).Trim
                    Else
                        oBoxLabels.ShippingAddress.State = ""
                    End If
                    If dr("ZipCode") IsNot DBNull.Value Then
                        oBoxLabels.ShippingAddress.ZipCode = CType(dr("ZipCode"), String).Trim
                    Else
                        oBoxLabels.ShippingAddress.ZipCode = ""
                    End If

                    LabelTemplate = LabelTemplate.Replace("<Customer>", oBoxLabels.Customer.Name)
                    LabelTemplate = LabelTemplate.Replace("<ShippingStreet>", oBoxLabels.ShippingAddress.Street)
                    LabelTemplate = LabelTemplate.Replace("<ShippingCity>", oBoxLabels.ShippingAddress.City)
                    LabelTemplate = LabelTemplate.Replace("<ShippingState>", oBoxLabels.ShippingAddress.State)
                    LabelTemplate = LabelTemplate.Replace("<ShippingZipCode>", oBoxLabels.ShippingAddress.ZipCode)
                    LabelTemplate = LabelTemplate.Replace("<WOEmployeeInitial>", oBoxLabels.WOEmployeeInitial)
                    LabelTemplate = LabelTemplate.Replace("<PONumber>", cntSales.GetStoreOrderHeader(CType(drWorkOrder("OrderId"), Integer), CType(dr("CustomerId"), Integer))("PONumber").ToString.Trim)
                End If

                ' The carrier barcode token gets the same text as the inline carrier line, with
                ' this box's six-digit id.
                If Not String.IsNullOrEmpty(ArmelliniBoxesInRMS) Then
                    Dim bxID As String
                    bxID = CType(boxId.ToString("#000000"), String)
                    bxID = Right(bxID, 6)
                    LabelTemplate = LabelTemplate.Replace("<ArmelliniBarCode>", ArmelliniBoxesInRMS.Replace("<ArmelliniBoxId>", bxID))
                End If
                ' Copies are appended after all replacements, so every copy is identical.
                If labelsQuantity > 1 Then
                    Dim singleLabel As String = LabelTemplate
                    For copies = 2 To labelsQuantity
                        LabelTemplate += singleLabel
                    Next
                End If
                BoxesInRMS += LabelTemplate

            Next
        Else
            IsContainerHardgoodIntegrationCodeEnabled = False
            ' With no template, types 7 and 9 replace the inline text with the script that
            ' GetShippingLabelPrinterScript builds from oBoxLabels and all box ids. Every other
            ' type prints the inline commands from the first pass.
            If ShippingLabelTypeId = 7 Or ShippingLabelTypeId = 9 Then BoxesInRMS = GetShippingLabelPrinterScript(ShippingLabelTypeId, oBoxLabels, wokrOrderLineBoxesArray, vbCr, labelsQuantity)
        End If

        FunctionReturnValue = False
        ' An empty BoxesInRMS returns False without calling PrintLabels; this happens, for
        ' example, when the second pass skipped every box. Otherwise the method returns the result
        ' of PrintLabels.
        If BoxesInRMS <> "" Then
            FunctionReturnValue = PrintLabels(PrinterName, BoxesInRMS)
        End If
        Return FunctionReturnValue
    End Function

End Class
