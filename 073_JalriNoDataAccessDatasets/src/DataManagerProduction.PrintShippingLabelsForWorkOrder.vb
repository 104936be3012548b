' Builds printer command text for the shipping labels of every inventory box on one production
' work order line, sends it to a named printer, and returns whether printing succeeded.
' PrintShippingLabels first gathers the order box total, the company and ship-to data, and the
' box-level UPC, pull date and retail price, then loops over the boxes to build a fixed-layout
' script. If a template exists for the printer position and label type, that script is dropped.
' The template's placeholders are filled from a BoxLabeInfo value, and the template is then copied
' once per box with the box id and per-box store data. Without a template, label types 7 and 9 get
' a script from GetShippingLabelPrinterScript, and other types keep the fixed-layout script. Each
' box's text is repeated as many times as the customer's label quantity.
Imports JalriNo.ValueTypes.Common
Imports JalriNo.BusinessEntities
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports GalviNor.Core.Services.eSCMConversion
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports System.Security.AccessControl
Imports System.Net.Mail
Imports JalriNo.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.General.DataAccess
Imports System.Configuration
Imports JalriNo.Common.DataAccess

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon
#Region "Shipping"

    ''' <summary>
    ''' Print shipping labels 
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="ServerPath"></param>
    ''' <param name="PrinterName"></param>
    ''' <param name="drWorkOrder"></param>
    ''' <param name="mrpIsActive"></param>
    ''' <returns></returns>
    Public Function PrintShippingLabels(ByVal CompanyId As Integer, ByVal ServerPath As String, ByVal PrinterName As String, ByVal drWorkOrder As DataRow, Optional ByVal mrpIsActive As Boolean = False) As Boolean
        ' WorkOrderId, EmployeeId and WOEmployee are assigned only inside the first box loop, so
        ' after it they hold the last box's values or the last non-null value seen; with no boxes
        ' they stay Nothing.
        Dim WorkOrderId As String
        Dim EmployeeId As String
        Dim WOGroup As String
        Dim WOEmployee As String
        ' drInventoryBox is the loop variable of both box loops and stays set to the last row
        ' after the first loop; the sub-line lookup before the second loop depends on that.
        Dim drInventoryBox As DataRow
        Dim dtInventoryBoxes As New DataTable
        ' dtCompany is a scratch table reused for three queries: the order box total, the company
        ' row and the customer row; each later query clears its rows before filling.
        Dim dtCompany As New DataTable
        Dim con As New SqlConnection(ConnectionString)
        Dim da As SqlDataAdapter
        ' CheckSumDigit is first set in the first loop for label type 21, and recomputed with the
        ' box code's GTIN extension digit before the bar code text is built.
        Dim CheckSumDigit As Integer
        Dim Label As BoxLabeInfo
        Dim WOEmployeeInitial As String
        Dim dmCustomer As DataManagerCustomers = New DataManagerCustomers(ConnectionString)
        ' The customer's shipping label type id selects the layout branches of the fixed-format
        ' script, the template lookup and the fallback script builder.
        Dim ShippingLabelTypeId As Integer = dmCustomer.GetShippingLabelTypeId(drWorkOrder("CustomerId"))
        Dim dmPrint As DataManagerPrinting = New DataManagerPrinting(ConnectionString)
        Dim dmSales As DataManagerSales = New DataManagerSales(ConnectionString)
        Dim WOInitial As String
        Dim ShippingModeId As ShippingMode
        Dim InvoicingModeId As InvoicingMode
        Dim LabelPrintingModeId As LabelPrintingMode
        Dim OrderLineId As Integer
        ' we add the work Groups Validation 
        WOGroup = ""
        ' The three mode variables are set by this call and nowhere else here; LabelPrintingModeId
        ' decides whether the ship-to fields come from the customer row or from each box's store.
        OrderLineId = drWorkOrder("LineId")
        dmSales.GetOrderModesByLineId(OrderLineId, ShippingModeId, InvoicingModeId, LabelPrintingModeId)

        con.Open()
        ' The total of Boxes across all lines of the order prints as the denominator of the line
        ' box count, e.g. 3 line boxes of 12 order boxes print as 0003/0012.
        Dim SqlText As String = "SELECT SUM(Boxes) AS Boxes FROM tblOrderLines WHERE OrderId = @OrderId"
        da = New SqlDataAdapter(SqlText, con)
        da.SelectCommand.Parameters.AddWithValue("@OrderId", drWorkOrder("OrderId"))
        da.Fill(dtCompany)
        con.Close()
        Dim OrderBoxes As Integer
        Try
            ' When the order has no lines, SUM yields DBNull and the conversion fails, so the
            ' method returns False before anything is printed.
            OrderBoxes = dtCompany.Rows(0)("Boxes")
        Catch
            Return False
        End Try

        ' Without MRP the boxes are looked up by the work order line alone; with MRP the
        ' programming id and BOM line id are passed as well.
        If mrpIsActive = False Then
            dtInventoryBoxes = GetProductionWorkOrderLineInventoryBoxes(drWorkOrder("ProductionWorkOrderLineId"))
        Else
            dtInventoryBoxes = GetProductionWorkOrderLineInventoryBoxes(drWorkOrder("ProductionWorkOrderLineId"), drWorkOrder("ProgrammingId"), drWorkOrder("BomLineId"))
        End If

        ' We get company information

        Dim Company As String
        Dim CompanyAddres As String
        Dim CompanyCity As String
        Dim CompanyState As String
        Dim CompanyZipCode As String

        SqlText = "SELECT * FROM tblCompanies WHERE CompanyId = @CompanyId"
        da = New SqlDataAdapter(SqlText, con)
        da.SelectCommand.Parameters.AddWithValue("@CompanyId", CompanyId)
        ' Clear removes rows only; columns from the previous query remain, which does not matter
        ' because every read is by column name.
        dtCompany.Clear()
        ' Fill opens the closed connection itself and closes it again, which is how this and the
        ' customer query run after con.Close above.
        da.Fill(dtCompany)

        Dim dmCompanies As DataManagerCompanies = New DataManagerCompanies(ConnectionString)
        Dim PrinterID As String
        Dim PrinterPosition As Integer
        ' Only PrinterPosition is used afterward; it picks the template and switches the bar code
        ' text between bracketed and plain application identifiers.
        dmCompanies.GetPrinterByPrintingTask(0, PrinterID, PrinterPosition, -1)
        ' Rows(0) assumes the company exists; a missing row raises an exception rather than
        ' returning False.
        Company = dtCompany.Rows(0)("Name").ToString.Trim.ToUpper
        Dim CompanyTollFread As String

        ' A null toll-free number becomes an empty string, so the header line and the
        ' <CompanyTollFree> placeholder print nothing for it.
        If Not dtCompany.Rows(0)("TollFreeNumber") Is System.DBNull.Value Then
            CompanyTollFread = dtCompany.Rows(0)("TollFreeNumber").ToString.Trim
        Else
            CompanyTollFread = ""
        End If

        CompanyAddres = dtCompany.Rows(0)("Address").ToString.Trim
        CompanyCity = dtCompany.Rows(0)("City").ToString.Trim
        CompanyState = dtCompany.Rows(0)("State").ToString.Trim
        CompanyZipCode = dtCompany.Rows(0)("ZipCode").ToString.Trim

        'we search for the quantity we need in here...
        Dim ShippingLabelsQuantity As Integer = 1
        ' Each box's label text is repeated this many times, in both the fixed-format and the
        ' template paths.
        ShippingLabelsQuantity = dmCustomer.GetShippingLabelsQuantity(drWorkOrder("CustomerId"))

        ' We get customer information
        Dim ShipToCustomer As String
        Dim ShipToCustomerPhone As String
        Dim ShipToCustomerAddress As String
        Dim ShipToCustomerCity As String
        Dim ShipToCustomerState As String
        Dim ShipToCustomerZipCode As String


        ' qryCustomers supplies the default ship-to block; in ByStore mode it is overwritten per
        ' box by store fields.
        SqlText = "SELECT * FROM qryCustomers WHERE CustomerId = @CustomerId"
        da = New SqlDataAdapter(SqlText, con)
        da.SelectCommand.Parameters.AddWithValue("@CustomerId", drWorkOrder("CustomerId"))
        dtCompany.Clear()
        da.Fill(dtCompany)
        ShipToCustomer = dtCompany.Rows(0)("Name").ToString.Trim.ToUpper

        If Not dtCompany.Rows(0)("Phone") Is System.DBNull.Value Then
            ShipToCustomerPhone = dtCompany.Rows(0)("Phone").ToString.Trim
        Else
            ShipToCustomerPhone = ""
        End If

        If Not dtCompany.Rows(0)("Address") Is System.DBNull.Value Then
            ShipToCustomerAddress = dtCompany.Rows(0)("Address").ToString.Trim
        Else
            ShipToCustomerAddress = ""
        End If

        If Not dtCompany.Rows(0)("City") Is System.DBNull.Value Then
            ShipToCustomerCity = dtCompany.Rows(0)("City").ToString.Trim
        Else
            ShipToCustomerCity = ""
        End If

        If Not dtCompany.Rows(0)("State") Is System.DBNull.Value Then
            ShipToCustomerState = dtCompany.Rows(0)("State").ToString.Trim
        Else
            ShipToCustomerState = ""
        End If

        If Not dtCompany.Rows(0)("ZipCode") Is System.DBNull.Value Then
            ShipToCustomerZipCode = dtCompany.Rows(0)("ZipCode").ToString.Trim
        Else
            ShipToCustomerZipCode = ""
        End If

        ' con was already closed by the earlier Fill; Close on a closed connection does nothing,
        ' and nothing after this uses con.
        con.Close()
        da.Dispose()
        con.Dispose()

        Dim LabelPrinted As Boolean
        Dim BoxId As Integer
        Dim BoxQuantity As Integer = drWorkOrder("Boxes")
        Dim UPC As String
        Dim PullDate As String
        Dim ArmelliniBoxId As String
        Dim ArmelliniSCC As String

        Dim RetailPrice As String

        ' Box-specific UPC, pull date and retail price override the line values unless they are
        ' null, blank or a single "-", e.g. UPCBox "-" with UPC "012345678905" gives
        ' "012345678905".
        If (drWorkOrder("UPCBox") Is System.DBNull.Value) Then
            UPC = CStr(drWorkOrder("UPC")).Trim
        Else
            If CStr(drWorkOrder("UPCBox")).Trim = "" OrElse CStr(drWorkOrder("UPCBox")).Trim = "-" Then
                UPC = CStr(drWorkOrder("UPC")).Trim
            Else
                UPC = CStr(drWorkOrder("UPCBox")).Trim
            End If
        End If
        If (drWorkOrder("PullDateBox") Is System.DBNull.Value) Then
            PullDate = CStr(drWorkOrder("PullDate")).Trim
        Else
            If CStr(drWorkOrder("PullDateBox")).Trim = "" OrElse CStr(drWorkOrder("PullDateBox")).Trim = "-" Then
                PullDate = CStr(drWorkOrder("PullDate")).Trim
            Else
                PullDate = CStr(drWorkOrder("PullDateBox")).Trim
            End If
        End If

        If (drWorkOrder("RetailPriceBox") Is System.DBNull.Value) Then
            RetailPrice = CStr(drWorkOrder("RetailPrice")).Trim
        Else
            If CStr(drWorkOrder("RetailPriceBox")).Trim = "" OrElse CStr(drWorkOrder("RetailPriceBox")).Trim = "-" Then
                RetailPrice = CStr(drWorkOrder("RetailPrice")).Trim
            Else
                RetailPrice = CStr(drWorkOrder("RetailPriceBox")).Trim
            End If
        End If

        ' When a value holds several entries separated by "¦", only the first is kept, so "A¦B"
        ' prints as "A".
        If (UPC.IndexOf("¦") >= 0) Then
            Dim words As String() = UPC.Split(New Char() {"¦"c})
            UPC = words(0)
        End If

        If (RetailPrice.IndexOf("¦") >= 0) Then
            Dim words As String() = RetailPrice.Split(New Char() {"¦"c})
            RetailPrice = words(0)
        End If

        If (PullDate.IndexOf("¦") >= 0) Then
            Dim words As String() = PullDate.Split(New Char() {"¦"c})
            PullDate = words(0)
        End If

        ' We get Armellini information

        If CStr(drWorkOrder("Carrier")).Trim = "ARMELLINI" Then
            Dim dmCarriers As DataManagerCarriers = New DataManagerCarriers(ConnectionString)
            ' The work order's box code is mapped for the company, and the customer's account with
            ' this carrier is read; both go into the Armellini bar code text built per box.
            ArmelliniBoxId = dmCarriers.GetCarrierBoxCode(CompanyId, CStr(drWorkOrder("BoxCode")).Trim)
            ArmelliniSCC = dmCarriers.GetCustomerAccount(drWorkOrder("CustomerId"), drWorkOrder("CarrierId"))
        End If

        Dim Slot As String
        Dim orderLineScript As String
        Dim ShippingLabelTypeName As String
        Dim ShippingLabelTemplate As String
        Dim reportScript As String
        Dim BoxIdArray() As Integer

        Dim ArmelliniBarCodeNumber As String
        Dim ArmelliniSCCNumber As String


        'this block make is possible to print the label for MRP... Only changes on ShipgLabelScript and Order lin Script 
        Dim CounterBoxId As Integer = 0
        ' One slot per inventory box; with zero rows, ReDim to -1 yields an empty array, which is
        ' what GetShippingLabelPrinterScript then receives.
        ReDim BoxIdArray(dtInventoryBoxes.Rows.Count - 1)

        orderLineScript = ""
        reportScript = ""
        ArmelliniBarCodeNumber = ""

        ' First pass: builds the fixed-layout printer script for each box into reportScript. This
        ' script is printed only when no template exists and the type is neither 7 nor 9.
        For Each drInventoryBox In dtInventoryBoxes.Rows
            BoxId = drInventoryBox("BoxId")
            BoxIdArray(CounterBoxId) = drInventoryBox("BoxId")
            CounterBoxId = CounterBoxId + 1
            Dim PONumber As String = ""

            WorkOrderId = drInventoryBox("ProductionWorkOrderId")

            ' EmployeeId is overwritten only when the box has a value, so a null keeps the
            ' previous box's employee.
            If Not drInventoryBox("WOEmployeeId") Is System.DBNull.Value Then
                EmployeeId = drInventoryBox("WOEmployeeId")
            End If

            ' WOInitial falls back to the production group when the box has no work order
            ' employee; it later feeds the initials and the work group match.
            If Not drInventoryBox("WOEmployee") Is System.DBNull.Value Then
                WOEmployee = drInventoryBox("WOEmployee")
                WOInitial = drInventoryBox("WOEmployee")
            Else
                WOInitial = drInventoryBox("ProductionGroup")
            End If


            ''---------------------------------------------------------
            ''OBTENER CUSTOMER & DETALLES DE LA WO
            If LabelPrintingModeId = LabelPrintingMode.ByStore Then
                If Not drInventoryBox("Store") Is System.DBNull.Value Then
                    ShipToCustomer = CStr(drInventoryBox("Store")).Trim.ToUpper
                Else
                    ShipToCustomer = ""
                End If

                If Not drInventoryBox("StorePhone") Is System.DBNull.Value Then
                    ShipToCustomerPhone = CStr(drInventoryBox("StorePhone")).Trim
                Else
                    ShipToCustomerPhone = ""
                End If

                If Not drInventoryBox("StoreAddress") Is System.DBNull.Value Then
                    ShipToCustomerAddress = CStr(drInventoryBox("StoreAddress")).Trim
                Else
                    ShipToCustomerAddress = ""
                End If

                If Not drInventoryBox("StoreCity") Is System.DBNull.Value Then
                    ShipToCustomerCity = CStr(drInventoryBox("StoreCity")).Trim
                Else
                    ShipToCustomerCity = ""
                End If

                If Not drInventoryBox("StoreState") Is System.DBNull.Value Then
                    ShipToCustomerState = CStr(drInventoryBox("StoreState")).Trim
                Else
                    ShipToCustomerState = ""
                End If

                If Not drInventoryBox("StoreZipCode") Is System.DBNull.Value Then
                    ShipToCustomerZipCode = CStr(drInventoryBox("StoreZipCode")).Trim
                Else
                    ShipToCustomerZipCode = ""
                End If

                ' The store's own order header supplies the PO number; a box without a customer id
                ' prints an empty PO.
                If Not drInventoryBox("CustomerId") Is System.DBNull.Value Then
                    Dim drStoreOrderHeader As DataRow
                    drStoreOrderHeader = dmSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drInventoryBox("CustomerId"))
                    PONumber = drStoreOrderHeader("PONumber").ToString.Trim
                Else
                    PONumber = ""
                End If
            Else
                PONumber = CStr(drWorkOrder("PONumber")).Trim
            End If
            ''---------------------------------------------------------

            orderLineScript = Chr(2) & "Kf0040"
            orderLineScript = orderLineScript & Chr(2) & "L"

            ' Bar code Status
            ' Loading the Upce with text, and Line of Chars 
            orderLineScript = orderLineScript & "D11" & vbCr
            orderLineScript += "1911S000120025800450045" & Format(drWorkOrder("LineBoxes"), "#0000") & "/" & Format(OrderBoxes, "#0000") & vbCr
            ' Box ids are zero padded to ten digits, so box 4321 prints as 0000004321.
            orderLineScript += "1D6303001380245" & Format(BoxId, "#0000000000") & vbCr

            ' Type 8 uses its own layout: the employee is cut to 16 characters, the product name
            ' is cut to 14 and followed by the box code in brackets, and the slot is cut to 5
            ' characters.
            If ShippingLabelTypeId <> 8 Then

                orderLineScript += "1D6302300000230" & Format(BoxId, "#0000000000") & vbCr
                orderLineScript += "1D6302300000030" & Format(BoxId, "#0000000000") & vbCr

                ' Other types print the employee and the invoice number padded to six digits, e.g.
                ' invoice 812 as 000812; a null employee prints "-" in its place.
                If Not (drWorkOrder("Employee") Is System.DBNull.Value) Then
                    orderLineScript += "1911S000031023000270025" & CStr(drWorkOrder("Employee")).Trim & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                    orderLineScript += "1911S000031003000270025" & CStr(drWorkOrder("Employee")).Trim & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                Else
                    orderLineScript += "1911S000031023000270025- - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                    orderLineScript += "1911S000031003000270025- - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                End If

            Else

                If Not (drWorkOrder("Employee") Is System.DBNull.Value) Then
                    orderLineScript += "1911S000035032000240020" & Left(CStr(drWorkOrder("Employee")).Trim, 16) & vbCr
                    orderLineScript += "1911S000035012000240020" & Left(CStr(drWorkOrder("Employee")).Trim, 16) & vbCr
                Else
                    orderLineScript += "1911S000035032000240020-" & vbCr
                    orderLineScript += "1911S000035012000240020-" & vbCr
                End If

                orderLineScript += "1D6302300000205" & Format(BoxId, "#0000000000") & vbCr
                orderLineScript += "1D6302300000005" & Format(BoxId, "#0000000000") & vbCr
                orderLineScript += "1911S000031020500320025" & Left(CStr(drWorkOrder("Name")).Trim, 14) & " [" & CStr(drWorkOrder("BoxCode")).Trim & "]" & vbCr
                orderLineScript += "1911S000031000500320025" & Left(CStr(drWorkOrder("Name")).Trim, 14) & " [" & CStr(drWorkOrder("BoxCode")).Trim & "]" & vbCr

                ' A DBNull slot makes CStr throw; the empty catch just leaves the two slot lines
                ' out.
                Try
                    orderLineScript += "1911S000005013000500040" & Left(CStr(drWorkOrder("Slot")).Trim, 5) & vbCr
                    orderLineScript += "1911S000005033000500040" & Left(CStr(drWorkOrder("Slot")).Trim, 5) & vbCr
                Catch ex As Exception
                End Try

            End If

            If CStr(drWorkOrder("Carrier")).Trim = "ARMELLINI" Then
                'READING THE OPTION FROM WEBCONFIG FILE
                ArmelliniSCCNumber = "BBQCO"
                Try
                    ArmelliniSCCNumber = ConfigurationManager.AppSettings.Item("ArmelliniCode")
                Catch ex As Exception
                    ArmelliniSCCNumber = "BBQCO"
                End Try
                If ArmelliniSCCNumber Is Nothing Then
                    ArmelliniSCCNumber = "BBQCO"
                End If
                ' The account is right padded to 7 characters and the carrier box code to 3, with
                ' a "<ArmelliniBoxId>" marker between them so each box can insert its own id; an
                ' account longer than 7 or a box code longer than 3 makes Space throw.
                ArmelliniBarCodeNumber = ArmelliniSCCNumber + ArmelliniSCC + Space(7 - ArmelliniSCC.Length) + "<ArmelliniBoxId>" + ArmelliniBoxId + Space(3 - ArmelliniBoxId.Length) + "FLOWE" & vbCr
            End If

            If Not String.IsNullOrEmpty(ArmelliniBarCodeNumber) Then
                ' BoxId is padded to six digits and only the last six are kept, e.g. 42 gives
                ' 000042 and 1234567 gives 234567.
                Dim boxIdString As String = BoxId.ToString("#000000")
                boxIdString = Right(boxIdString, 6)
                orderLineScript = orderLineScript & "1E2205000580055" & ArmelliniBarCodeNumber.Replace("<ArmelliniBoxId>", boxIdString)
            End If

            ' These frame lines are identical for every label and every type.
            orderLineScript += "1X1100001160005l03930002" & vbCr
            orderLineScript += "1X1100003190268l00020015" & vbCr
            orderLineScript += "1X1100001180208l00020066" & vbCr
            orderLineScript += "1X1100003170005l03930002" & vbCr
            orderLineScript += "1X1100002780208l01900002" & vbCr
            orderLineScript += "1X1100002550208l00020024" & vbCr
            orderLineScript += "1X1100001830005l03930072" & vbCr

            If UPC <> "-" AndAlso UPC <> "" Then

                ' Type 21 prints "10", the first eleven UPC characters and the check digit over
                ' those 13 digits; a type 21 UPC shorter than 11 characters prints no bar code.
                ' Other types print the first eleven characters as they are.
                If ShippingLabelTypeId = 21 Then
                    If UPC.Length >= 11 Then
                        CheckSumDigit = CalculateChecksumDigitGTIN13("10" & Left(UPC, 11))
                        orderLineScript += "1B220350120001910" & Left(UPC, 11) & CheckSumDigit.ToString & vbCr
                    End If
                Else
                    orderLineScript += "1B2203501200019" & Left(UPC, 11) & vbCr
                End If

                ' The product name is cut to 28 characters and printed only together with a UPC.
                orderLineScript += "1911S000167000500370020" & Left(drWorkOrder("Name"), 28) & vbCr
            End If

            ' The slot is cut or space padded to exactly 11 characters, e.g. "A12" becomes "A12"
            ' plus eight spaces; with no slot, the first 15 characters of the product name are
            ' printed instead.
            If Not (drWorkOrder("Slot") Is System.DBNull.Value) Then
                If CStr(drWorkOrder("Slot")).Trim.Length > 11 Then
                    Slot = Left(CStr(drWorkOrder("Slot")).Trim, 11)
                Else
                    Slot = CStr(drWorkOrder("Slot")).Trim
                End If

                orderLineScript += "1911S000190001001600146" & Slot & Space(11 - Slot.Length) & vbCr
            Else
                orderLineScript += "1911S000200001001100090" & Left(drWorkOrder("Name"), 15) & Space(11) & vbCr
            End If

            If PullDate <> "-" AndAlso PullDate <> "" Then
                ' Type 6 prints DISP UNTIL and strips the words "Display Until" from the pull date
                ' text, so those words are not shown twice.
                If ShippingLabelTypeId = 6 Then

                    orderLineScript += "1911S000170015000260027DISP UNTIL" & vbCr
                    orderLineScript += "1911S000159015000270027" & PullDate.Replace("Display Until", "") & vbCr

                Else
                    orderLineScript += "1911S000170015000260027PULL DATE" & vbCr
                    orderLineScript += "1911S000159015000270027" & PullDate & vbCr
                End If
            End If


            ' The S.R.P. caption and the price print only when a price is present and is not "-".
            If RetailPrice <> "-" AndAlso RetailPrice <> "" Then
                orderLineScript += "1911S000147015000270030S.R.P." & vbCr
                orderLineScript += "1911S000136015000270030" & RetailPrice & vbCr
            End If

            orderLineScript += "1911S000120015000380035" & CStr(drWorkOrder("BoxCode")).Trim & " " & CStr(drWorkOrder("Pack")) & vbCr
            orderLineScript += "1911S000045000500270025" & CStr(drWorkOrder("Carrier")).Trim & vbCr


            ' Due date lines per type: type 1 adds 9 days and prints MM/dd/yy, and type 3 adds 2
            ' days. Type 2 adds 5 days for product ids 1 and 2 and 7 otherwise, printed day then
            ' month (day 28 of a 31-day month plus 5 prints 02 and the next month). Types 4 and 5
            ' print the pull date, and type 0 prints only the unpadded due day.
            If ShippingLabelTypeId = 1 Then
                orderLineScript = orderLineScript & "1911S000045004500450040DISPLAY UNTIL DATE - " & Format(CDate(drWorkOrder("DueDate")).AddDays(9), "MM/dd/yy") & vbCr

            ElseIf ShippingLabelTypeId = 3 Then
                orderLineScript = orderLineScript & "1911S000045022000260027WAREHOUSE ARRIVAL - " & Format(CDate(drWorkOrder("DueDate")).AddDays(2), "MM/dd/yy") & vbCr

            ElseIf ShippingLabelTypeId = 2 Then
                If drWorkOrder("ProductId") = 1 Or drWorkOrder("ProductId") = 2 Then
                    orderLineScript = orderLineScript & "1911S000043035000450040" & Format(CDate(drWorkOrder("DueDate")).AddDays(5), "ddMM") & vbCr
                Else
                    orderLineScript = orderLineScript & "1911S000043035000450040" & Format(CDate(drWorkOrder("DueDate")).AddDays(7), "ddMM") & vbCr
                End If

            ElseIf ShippingLabelTypeId = 4 Or ShippingLabelTypeId = 5 Then
                orderLineScript = orderLineScript & "1911S000043015000450040" & PullDate & vbCr
            ElseIf ShippingLabelTypeId = 0 Then
                orderLineScript = orderLineScript & "1911S000045019500270025" & Day(CDate(drWorkOrder("DueDate"))).ToString & vbCr
            End If

            ' The PO number, invoice number, company with toll-free number and the ship-to block
            ' fill the top of the label; the ship-to values are the customer's or, in ByStore
            ' mode, this box's store.
            orderLineScript += "1911S000258026000450048" & PONumber & vbCr
            orderLineScript += "1911S000258021500450040PO#" & vbCr
            orderLineScript += "1911S000320027500300030" & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
            orderLineScript += "1911S000320000500300030" & Company & "  " & CompanyTollFread & vbCr
            orderLineScript += "1911S000290000500700058" & ShipToCustomer.Trim & vbCr
            orderLineScript += "1911S000273000500370028" & ShipToCustomerAddress.Trim & vbCr
            orderLineScript += "1911S000257000500370028" & ShipToCustomerCity.Trim & ", " & ShipToCustomerState.Trim & " " & ShipToCustomerZipCode.Trim & vbCr
            orderLineScript += "E" & vbCr

            ' Type 5 adds a second, small label block per box with the retail price and the box
            ' bar code, so that block is also repeated by the label quantity below.
            If ShippingLabelTypeId = 5 Then
                If (RetailPrice <> "") Then
                    'Retail price Laber

                    orderLineScript += Chr(2) & "Kf0040"
                    orderLineScript += Chr(2) & "L"

                    ' Loading the Upce with text, and Line of Chars 
                    orderLineScript += "D11" & vbCr
                    orderLineScript += "1911S000190008002000200" & RetailPrice & vbCr  'money value
                    orderLineScript += "1D6301000500030" & Format(BoxId, "#0000000000") & vbCr
                    orderLineScript += "E" & vbCr

                End If
            End If

            ' Copies the finished text of this box, so a quantity of 3 yields three identical
            ' blocks in a row; 0 or 1 leaves a single block.
            If ShippingLabelsQuantity > 1 Then
                Dim QtyLabels As Integer
                Dim SingleLabelScript As String = orderLineScript

                For QtyLabels = 2 To ShippingLabelsQuantity
                    orderLineScript = orderLineScript & SingleLabelScript
                Next

            End If

            ' reportScript collects the blocks of all boxes in loop order.
            reportScript = reportScript & orderLineScript
        Next

        ' An empty template selects the fallback paths below; the type name is used only for the
        ' truncation rule at the end of the With block.
        ShippingLabelTemplate = dmPrint.GetShippingLabelTemplate(PrinterPosition, ShippingLabelTypeId)
        ShippingLabelTypeName = dmPrint.GetShippingLabelName(ShippingLabelTypeId)

        Dim pullDateBreakingRules As String
        Dim pullDateSubCommentLine As String
        Dim comments As String
        Dim pullDateCommentArray As String()

        ' Label collects the values for the template placeholders once, from the work order row
        ' and from the company and ship-to data as they stand after the first loop.
        With Label
            .CompanyAddress.Name = Company
            .CompanyAddress.Street = CompanyAddres
            .CompanyAddress.City = CompanyCity
            .CompanyAddress.State = CompanyState
            .CompanyAddress.ZipCode = CompanyZipCode
            .CompanyAddress.TollFree = CompanyTollFread

            .ShippingAddress.Name = ShipToCustomer
            .ShippingAddress.Street = ShipToCustomerAddress
            .ShippingAddress.City = ShipToCustomerCity
            .ShippingAddress.State = ShipToCustomerState
            .ShippingAddress.ZipCode = ShipToCustomerZipCode
            .ShippingAddress.Phone = ShipToCustomerPhone

            .UPC.ProductName = CStr(drWorkOrder("Name")).Trim

            ' CheckSumDigit here is the one from the first loop; it depends only on the UPC, so it
            ' is the same for every box. For UPC "01234567890", GS1128 reads "1 0012345 67890 "
            ' followed by the check digit.
            If ShippingLabelTypeId = 21 Then
                If UPC.Length >= 11 Then
                    .UPC.UPCNumber = "10" & Left(UPC.Trim, 11) & CheckSumDigit.ToString
                    .GS1128 = "1 0" & UPC.Trim.Substring(0, 6) & " " & UPC.Trim.Substring(6, 5) & " " & CheckSumDigit.ToString
                Else
                    .UPC.UPCNumber = ""
                    .GS1128 = ""
                End If
            Else
                .UPC.UPCNumber = UPC.Trim
            End If

            pullDateBreakingRules = String.Empty
            pullDateSubCommentLine = String.Empty
            comments = GetUPCComments(drWorkOrder("LineId"))
            ' The UPC comments are split on "-": "Keep cold-Sell in 5 days" gives the rule "Keep
            ' cold" and the sub-line "Sell in 5 days". With three or more parts, only the first is
            ' kept and the sub-line stays empty.
            pullDateCommentArray = comments.Split("-"c)
            If pullDateCommentArray.Length > 0 Then
                pullDateBreakingRules = pullDateCommentArray(0)
                If pullDateCommentArray.Length = 2 Then
                    pullDateSubCommentLine = pullDateCommentArray(1)
                End If
            End If

            .UPC.PullDate = PullDate.Trim
            .UPC.RetailPrice = RetailPrice.Trim
            .UPC.UPCComments = pullDateBreakingRules
            .ProductionWorkOrderId = WorkOrderId
            .WOEmployee = WOEmployee
            .WOEmployeeId = EmployeeId
            ' WOInitial holds the last box's employee or production group.
            WOGroup = WOInitial
            ' Initials take the first letter of each space-separated word, so a two-word name
            ' gives two letters. Empty words from repeated or trailing spaces are skipped.
            If WOInitial <> "" Then
                Dim WOArray As String() = WOInitial.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                For Each WOName As String In WOArray
                    WOEmployeeInitial &= WOName.Substring(0, 1)
                Next
                .WOEmployeeInitial = WOEmployeeInitial
            End If

            ' If the last box's name matches a work group name after trimming, WorkLine is that
            ' group; otherwise it is the employee's initials, e.g. "Ab Cd" gives "AC". Any error
            ' while reading groups leaves WorkLine empty.
            Try
                Dim dtWorkGroups As New DataTable
                Dim rowWG As DataRow
                Dim NewWOGroup As String = ""
                dtWorkGroups = GetWorkGroups(0)
                For Each rowWG In dtWorkGroups.Rows
                    Dim wg As String = rowWG("Name")
                    wg = wg.Trim
                    If wg = WOGroup Then
                        NewWOGroup = WOGroup
                    End If
                Next
                If NewWOGroup = "" Then
                    WOGroup = .WOEmployeeInitial
                Else
                    WOGroup = NewWOGroup
                End If
            Catch ex As Exception
                WOGroup = ""
            End Try
            .WorkLine = WOGroup

            Dim UPCProductSourceText As String

            Try
                ' The UpcProductSourceText setting replaces empty UPC comments; a missing key
                ' yields Nothing, which leaves the comments empty.
                UPCProductSourceText = (System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText"))
            Catch ex As Exception
                UPCProductSourceText = ""
            End Try

            If String.IsNullOrEmpty(.UPC.UPCComments) Then
                .UPC.UPCComments = UPCProductSourceText
            End If

            .Carrier.Name = CStr(drWorkOrder("Carrier")).Trim
            .Carrier.Id = drWorkOrder("CarrierId")

            .Customer.Name = ShipToCustomer.Trim

            .Customer.Id = drWorkOrder("CustomerId")

            ' A DBNull slot makes CStr throw, and SlotNumber keeps its default.
            Try
                .SlotNumber = CStr(drWorkOrder("Slot")).Trim
            Catch ex As Exception

            End Try


            .ProductName = CStr(drWorkOrder("Name")).Trim
            ' The template PO number is always the work order's; ByStore labels replace it per box
            ' with the PO number from the store order header.
            .PONumber = CStr(drWorkOrder("PONumber")).Trim
            ' OrderId on the label is the invoice number, printed as six digits for <Order> and in
            ' the bar codes.
            .OrderId = drWorkOrder("InvoiceId")
            .DueDate = drWorkOrder("DueDate")
            .Pack = drWorkOrder("Pack")
            .BoxCode = CStr(drWorkOrder("BoxCode")).Trim
            ' A null employee shows as "-" in <Employee>, matching the fixed layout.
            If Not (drWorkOrder("Employee") Is System.DBNull.Value) Then
                .Employee = CStr(drWorkOrder("Employee")).Trim
            Else
                .Employee = "-"
            End If
            .OrderBoxes = OrderBoxes
            .LineBoxes = drWorkOrder("LineBoxes")
            If Not drWorkOrder("VendorCode") Is DBNull.Value Then
                .VendorCode = drWorkOrder("VendorCode").ToString.Trim
            Else
                .VendorCode = ""
            End If

            If Not drWorkOrder("ExternalSequenceNumber") Is DBNull.Value Then
                .ExternalSequenceNumber = Integer.Parse(drWorkOrder("ExternalSequenceNumber"))
            Else
                .ExternalSequenceNumber = 0
            End If

            'IntegrationCode
            If Not drWorkOrder("IntegrationCode") Is DBNull.Value Then
                .IntegrationCode = drWorkOrder("IntegrationCode").ToString.Trim
            Else
                .IntegrationCode = ""
            End If

            If Not drWorkOrder("OrderLineComments") Is DBNull.Value Then
                .OrderLineComments = drWorkOrder("OrderLineComments").ToString.Trim
            Else
                .OrderLineComments = ""
            End If

            ' DBNull.ToString returns an empty string, so a null value prints nothing without a
            ' separate check.
            .OrderSubComments = drWorkOrder("OrderSubComments").ToString.Trim

            .ERPNo = drWorkOrder("ERPNo").ToString

            ' For this one template type, matched by its name, the product name is cut to 20
            ' characters.
            If ShippingLabelTypeName = "Kroger v.1 P&A" Then
                If Label.ProductName.Length > 20 Then
                    Label.ProductName = Label.ProductName.Substring(0, 20)
                End If
            End If
        End With


        ' Template path: placeholders are filled once in a shared template, which is then copied
        ' per box in the second loop. Each placeholder includes its closing bracket, so
        ' "<PONumber>" does not touch "<PONumberSubLine>" and "<UPC>" does not touch
        ' "<UPCComments>".
        If Not ShippingLabelTemplate = "" Then
            LabelPrinted = False

            ' Only Regular mode fills the customer and PO placeholders here; in ByStore mode they
            ' stay in the template and are filled per box from the store data.
            If LabelPrintingModeId = LabelPrintingMode.Regular Then
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Customer>", Label.Customer.Name)
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ShippingStreet>", Label.ShippingAddress.Street)
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ShippingCity>", Label.ShippingAddress.City)
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ShippingState>", Label.ShippingAddress.State)
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ShippingZipCode>", Label.ShippingAddress.ZipCode)
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<PONumber>", Label.PONumber)
            End If

            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Company>", Label.CompanyAddress.Name)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CompanyTollFree>", Label.CompanyAddress.TollFree)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CompanyStreet>", Label.CompanyAddress.Street)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CompanyCity>", Label.CompanyAddress.City)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CompanyState>", Label.CompanyAddress.State)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CompanyZipCode>", Label.CompanyAddress.ZipCode)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Order>", Format(Label.OrderId, "#000000"))
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Slot>", Label.SlotNumber)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Product>", Label.ProductName)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<LineBoxes>", Format(Label.LineBoxes, "#0000"))
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<OrderBoxes>", Format(Label.OrderBoxes, "#0000"))
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<BoxCode>", Label.BoxCode)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Pack>", Label.Pack.ToString)

            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Employee>", Label.Employee)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<Carrier>", Label.Carrier.Name)

            ' <DueDay> is the unpadded day of the month, while <DueDate> prints MM/dd/yyyy.
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<DueDay>", Label.DueDate.Day.ToString)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<PullDate>", Label.UPC.PullDate)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<UPC>", Label.UPC.UPCNumber)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<RetailPrice>", Label.UPC.RetailPrice)

            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<DueDate>", Label.DueDate.ToString("MM/dd/yyyy"))
            Dim VendorCode As String
            ' The vendor code is cut to four characters, e.g. "AB123" gives "AB12".
            VendorCode = If(Label.VendorCode.Trim.Length > 4, Label.VendorCode.Substring(0, 4), Label.VendorCode.Trim)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<VendorCode>", VendorCode)
            ' The number gets at least two digits: 5 prints as 05 and 123 as 123.
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ExternalSequenceNumber>", Label.ExternalSequenceNumber.ToString("#00"))
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<OrderLineComments>", Label.OrderLineComments.Trim)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<UPCComments>", Label.UPC.UPCComments)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<PullDateComment>", pullDateSubCommentLine)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<IntegrationCode>", Label.IntegrationCode)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<WOEmployee>", Label.WOEmployee)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<WOEmployeeInitial>", Label.WOEmployeeInitial)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ProductionWorkOrderId>", Label.ProductionWorkOrderId)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<OrderSubComments>", Label.OrderSubComments)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ERPNo>", Label.ERPNo)
            ' Type 21 leaves <WorkGroup> in the text and is the only type whose <GS1-128>
            ' placeholder is filled.
            If ShippingLabelTypeId <> 21 Then
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<WorkGroup>", Label.WorkLine) 'workGroup in the shippingLabel
            End If
            If ShippingLabelTypeId = 21 Then
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<GS1-128>", Label.GS1128)

            End If
            ' The shipping location is looked up only when the template asks for it.
            If ShippingLabelTemplate.Contains("<ShippingLocation>") Then
                Dim scmShippingLocationByProduct = GetShippingLocationByProduct(OrderLineId)
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<ShippingLocation>", scmShippingLocationByProduct)
            End If

            ' CheckSumDigit is computed again here with the box code's GTIN extension digit
            ' instead of "10". When the UPC is shorter than 11 characters it is -1, so the
            ' whole UPC is padded instead.
            Dim GTINNumber As String = GetGTINExtensionDigit(Label.BoxCode)

            ' Prefix to Codebar with 7 chars(extension digit + GS1 Code )
            If Not Label.UPC.UPCNumber = "-" Or Not Label.UPC.UPCNumber = "" Then
                If Not Label.UPC.UPCNumber.Length() < 11 Then
                    CheckSumDigit = CalculateChecksumDigitGTIN13(GTINNumber & Left(Label.UPC.UPCNumber.Trim, 11))
                Else
                    CheckSumDigit = -1
                End If
            End If

            ' Builds GS1 element strings with application identifiers 01 (GTIN), 15 (best before
            ' date) and 10 (batch or lot), bracketed when PrinterPosition is 1 and plain
            ' otherwise. With GTIN digit 1, UPC 01234567890 and check digit c, a plain code starts
            ' 01101234567890c15, followed by the YYMMDD pull date, 10 and the six-digit invoice
            ' number.
            If ShippingLabelTemplate.Contains("<CodeBar>") AndAlso Label.UPC.UPCNumber <> "-" AndAlso Label.UPC.UPCNumber <> "" Then
                Dim CodeBar As String
                CodeBar = ""
                Dim UCCPrefix As String = ""
                If PrinterPosition = 1 Then
                    CodeBar = "(01)" & GTINNumber & Format(Convert.ToDouble(Label.UPC.UPCNumber), "#000000000000") & "(15)" 'Prefix 
                    UCCPrefix = "(10)"
                Else
                    If CheckSumDigit <> -1 Then
                        CodeBar = "01" & GTINNumber & Format(Convert.ToDouble(Left(Label.UPC.UPCNumber.Trim, 11)), "#00000000000") & CheckSumDigit.ToString & "15"
                    Else
                        CodeBar = "01" & GTINNumber & Format(Convert.ToDouble(Label.UPC.UPCNumber.Trim), "#000000000000") & "15"
                    End If
                    UCCPrefix = "10"
                End If

                ' When the pull date contains "sell by", its first eight characters are dropped,
                ' the length of "sell by" plus one space.
                Dim PullDateForCodeBar As String = Label.UPC.PullDate
                If Not Label.UPC.PullDate Is Nothing AndAlso Label.UPC.PullDate.ToLower.Contains("sell by") Then
                    PullDateForCodeBar = Label.UPC.PullDate.Substring(8)
                End If
                ' Expects MM/dd/yyyy text: characters 0 and 1 give the month, 3 and 4 the day, and
                ' the characters from 8 on the last two year digits, so the pull date is written
                ' YYMMDD; shorter text makes Substring throw.
                Dim year = PullDateForCodeBar.Substring(8)
                Dim Month = PullDateForCodeBar.Substring(0, 2)
                Dim Day = PullDateForCodeBar.Substring(3, 2)
                Dim PullDatoBar As String = year + Month + Day
                Dim OrdenForCodebar = Format(Label.OrderId, "#000000")

                CodeBar = CodeBar + PullDatoBar + UCCPrefix + OrdenForCodebar

                ' For PrinterPosition 0, the string is replaced entirely by the result
                ' GetNumberExtemsSC builds from the same pieces.
                If PrinterPosition = 0 Then
                    CodeBar = GetNumberExtemsSC(GTINNumber, Label.UPC.UPCNumber, CheckSumDigit, PullDatoBar, OrdenForCodebar)
                End If

                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CodeBar>", CodeBar)
            Else
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<CodeBar>", "")
            End If

            ' The simple bar code uses the UPC padded to 14 digits without the GTIN extension
            ' digit or the check digit, and strips backticks from the pull date first; position 0
            ' uses the bracketed form.
            If ShippingLabelTemplate.Contains("<SimpleCodeBar>") Then
                Dim SimpleCodeBar As String
                SimpleCodeBar = ""
                Dim UCCPrefix As String = ""
                If PrinterPosition = 1 Then
                    SimpleCodeBar = "(01)" & Format(Convert.ToDouble(Label.UPC.UPCNumber), "#00000000000000") & "(15)"
                    UCCPrefix = "(10)"
                Else
                    SimpleCodeBar = "01" & Format(Convert.ToDouble(Label.UPC.UPCNumber), "#00000000000000") & "15"
                    UCCPrefix = "10"
                End If

                Dim PullDateForCodeBar As String = Label.UPC.PullDate.Replace("`", "")
                Dim Year = PullDateForCodeBar.Substring(8)
                Dim Month = PullDateForCodeBar.Substring(0, 2)
                Dim Day = PullDateForCodeBar.Substring(3, 2)
                Dim PullDatoBar As String = Year + Month + Day
                Dim OrdenForCodebar = Format(Label.OrderId, "#000000")

                SimpleCodeBar = SimpleCodeBar + PullDatoBar + UCCPrefix + OrdenForCodebar
                If PrinterPosition = 0 Then
                    Dim codebar1 As String = "(01)" & Format(Convert.ToDouble(Label.UPC.UPCNumber), "#00000000000000") & "(15)"
                    Dim codebar2 As String = "(10)"
                    codebar1 = codebar1 + PullDatoBar + codebar2 + OrdenForCodebar
                    SimpleCodeBar = codebar1
                End If
                ShippingLabelTemplate = ShippingLabelTemplate.Replace("<SimpleCodeBar>", SimpleCodeBar)
            End If
            ' The fixed-layout script from the first loop is discarded here, so in the template
            ' path only template copies are printed.
            orderLineScript = ""
            reportScript = ""

            Dim dmHardgoods As New DataManagerHardgoods(ConnectionString)

            ' The integration code of the container hardgood for the work order's recipe fills
            ' <IntegrationCodeContainer>.
            Label.IntegrationCodeContainer = dmHardgoods.GetHardgoodIntegrationCode(CInt(drWorkOrder("RecipeId")), DataManagerHardgoods.HardgoodTypes.Container)
            ShippingLabelTemplate = ShippingLabelTemplate.Replace("<IntegrationCodeContainer>", Label.IntegrationCodeContainer)

            ' drInventoryBox is still the last row from the first box loop, so this sub-line
            ' table belongs to that box's LineId and is used for every box. With no inventory
            ' boxes the variable is Nothing and an empty table is used.
            Dim dtSubline As DataTable = If(drInventoryBox Is Nothing, New DataTable, GetOrderLineSubLines(drInventoryBox("LineId")))
            Dim drSubLine As DataRow()
            ' Second pass: one copy of the filled template per box. ShippingLabelTemplate itself
            ' is not changed in this loop, so every box starts from the same remaining
            ' placeholders.
            For Each drInventoryBox In dtInventoryBoxes.Rows
                BoxId = drInventoryBox("BoxId")
                ' When the floral request check returns True, the box gets no template label here
                ' and the loop goes on with the next box.
                Dim isFloralRequestScript = GetAndValidateFloralRequestScript(BoxId, reportScript)
                If (isFloralRequestScript) Then
                    Continue For
                End If
                ' <BoxId> becomes the ten-digit padded id, e.g. 4321 as 0000004321.
                orderLineScript = ShippingLabelTemplate.Replace("<BoxId>", Format(BoxId, "#0000000000"))

                'load pipe from shippingLabels
                If dtSubline.Rows.Count > 0 AndAlso drInventoryBox("OrderSubLIneId") IsNot DBNull.Value Then
                    ' The box's sub-line is found by OrderSubLIneId in the sub-line table; its
                    ' ship method code and PO number fill the sub-line placeholders, and a missing
                    ' match or a null sub-line id gives empty strings.
                    drSubLine = dtSubline.Select("OrderSubLIneId =" & drInventoryBox("OrderSubLIneId").ToString)
                    If drSubLine.Length <> 0 Then
                        Label.ShipMethodCode = drSubLine(0)("ShipMethodCode")
                        Label.PONumberSubLine = drSubLine(0)("PONumber")
                    Else
                        Label.ShipMethodCode = ""
                        Label.PONumberSubLine = ""
                    End If
                Else
                    Label.ShipMethodCode = ""
                    Label.PONumberSubLine = ""
                End If

                orderLineScript = orderLineScript.Replace("<ShipMethodCode>", Label.ShipMethodCode.Trim)
                orderLineScript = orderLineScript.Replace("<PONumberSubLine>", Label.PONumberSubLine)

                'end pipe

                If LabelPrintingModeId = LabelPrintingMode.ByStore Then
                    If Not drInventoryBox("Store") Is System.DBNull.Value Then
                        Label.Customer.Name = CStr(drInventoryBox("Store")).Trim.ToUpper
                    Else
                        Label.Customer.Name = ""
                    End If

                    If Not drInventoryBox("StorePhone") Is System.DBNull.Value Then
                        Label.ShippingAddress.Phone = CStr(drInventoryBox("StorePhone")).Trim
                    Else
                        Label.ShippingAddress.Phone = ""
                    End If

                    If Not drInventoryBox("StoreAddress") Is System.DBNull.Value Then
                        Label.ShippingAddress.Street = CStr(drInventoryBox("StoreAddress")).Trim
                    Else
                        Label.ShippingAddress.Street = ""
                    End If

                    If Not drInventoryBox("StoreCity") Is System.DBNull.Value Then
                        Label.ShippingAddress.City = CStr(drInventoryBox("StoreCity")).Trim
                    Else
                        Label.ShippingAddress.City = ""
                    End If

                    If Not drInventoryBox("StoreState") Is System.DBNull.Value Then
                        Label.ShippingAddress.State = CStr(drInventoryBox("StoreState")).Trim
                    Else
                        Label.ShippingAddress.State = ""
                    End If

                    If Not drInventoryBox("StoreZipCode") Is System.DBNull.Value Then
                        Label.ShippingAddress.ZipCode = CStr(drInventoryBox("StoreZipCode")).Trim
                    Else
                        Label.ShippingAddress.ZipCode = ""
                    End If

                    orderLineScript = orderLineScript.Replace("<Customer>", Label.Customer.Name)
                    orderLineScript = orderLineScript.Replace("<ShippingStreet>", Label.ShippingAddress.Street)
                    orderLineScript = orderLineScript.Replace("<ShippingCity>", Label.ShippingAddress.City)
                    orderLineScript = orderLineScript.Replace("<ShippingState>", Label.ShippingAddress.State)
                    orderLineScript = orderLineScript.Replace("<ShippingZipCode>", Label.ShippingAddress.ZipCode)
                    orderLineScript = orderLineScript.Replace("<WOEmployee>", Label.WOEmployee)
                    orderLineScript = orderLineScript.Replace("<WOEmployeeInitial>", Label.WOEmployeeInitial)
                    orderLineScript = orderLineScript.Replace("<ProductionWorkOrderId>", Label.ProductionWorkOrderId)
                    If Not drInventoryBox("CustomerId") Is System.DBNull.Value Then
                        orderLineScript = orderLineScript.Replace("<PONumber>", dmSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drInventoryBox("CustomerId"))("PONumber").ToString.Trim)
                    Else
                        orderLineScript = orderLineScript.Replace("<PONumber>", "")
                    End If
                End If

                ' Each box gets the Armellini bar code with its own six-digit id in place of the
                ' marker.
                If Not String.IsNullOrEmpty(ArmelliniBarCodeNumber) Then
                    Dim boxIdString As String = BoxId.ToString("#000000")
                    boxIdString = Right(boxIdString, 6)

                    orderLineScript = orderLineScript.Replace("<ArmelliniBarCode>", ArmelliniBarCodeNumber.Replace("<ArmelliniBoxId>", boxIdString))
                End If

                ' This repeats the box text by the customer's label quantity, the same as in the
                ' first loop.
                If ShippingLabelsQuantity > 1 Then
                    Dim QtyLabels As Integer
                    Dim SingleLabelScript As String = orderLineScript

                    For QtyLabels = 2 To ShippingLabelsQuantity
                        orderLineScript = orderLineScript & SingleLabelScript
                    Next

                End If

                reportScript = reportScript & orderLineScript
            Next
        Else
            ' With no template, only types 7 and 9 get a replacement script built from Label and
            ' all box ids; for other types reportScript keeps the fixed-layout script from the
            ' first loop.
            If ShippingLabelTypeId = 7 Or ShippingLabelTypeId = 9 Then
                reportScript = GetShippingLabelPrinterScript(ShippingLabelTypeId, Label, BoxIdArray, Chr(13), ShippingLabelsQuantity)
            End If
        End If

        LabelPrinted = False

        ' Nothing is sent when the script is empty, e.g. when there are no boxes, and False is
        ' returned; otherwise the result of PrintLabels is returned.
        If Not reportScript = "" Then
            LabelPrinted = PrintLabels(PrinterName, reportScript)
        End If

        Return LabelPrinted
    End Function


#End Region


End Class
