' Builds the printer text for one work order line's shipping labels, with one label per box in
' dtBoxes, each repeated LabelQuantity times. Order, company and ship-to data come from the
' GetShippingLabel procedure. UPC, pull date and retail price come from the work order row, where
' the box-level columns take precedence. A first loop over the boxes writes raw printer commands
' directly, and the values it leaves behind are gathered into boxLabeInfoWorkLine. If a template
' exists for the printer model and label type, the shared placeholders are filled once and a
' second box loop adds the per-box values, replacing the raw commands. With no template, label
' types 7 and 9 go to GetShippingLabelPrinterScript, and all other types return the raw commands
' from the first loop.
Imports System.Data.SqlClient
Imports JalriNo.Enums

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns the full printer text for all boxes, or String.Empty when the procedure reports no
    ''' Boxes or dtBoxes has no rows. A value of zero or less in CustomerLabelsQuantity or
    ''' CustomerShippingLabelTypeId means the customer's stored setting is looked up. A
    ''' PrinterModelId of Nothing means the printer model is looked up as well. drWorkOrder must
    ''' carry every column read below, such as OrderId, CustomerId, LineId, UPC, PullDate,
    ''' RetailPrice, BoxCode, Carrier and InvoiceId.
    ''' </summary>
    Public Function PrintShippingLabelsString(CompanyId As Integer, ServerPath As String, PrinterName As String,
                                              drWorkOrder As DataRow, dtBoxes As DataTable,
                                              Optional CustomerLabelsQuantity As Integer = 0,
                                              Optional CustomerShippingLabelTypeId As Integer = -1,
                                              Optional PrinterModelId As Integer? = Nothing,
                                              Optional IsMrpActive As Boolean = False) As String

        ' All helper managers share this instance's Session. Their lookups therefore run in the
        ' same session context as ExecuteProcedureDataSet below.
        Dim customersManager As New DataManagerCustomers(Session)
        Dim printingManager As New DataManagerPrinting(Session)
        Dim salesManager As New DataManagerSales(Session)
        Dim companiesManager As New DataManagerCompanies(Session)

        Dim CompanyName, CompanyCode, CompanyTollFreeNumber, CompanyAddress, CompanyCity, CompanyState, CompanyZipCode As String

        Dim ShippingLabelTypeId As Integer
        ' The default of -1, and any other value of zero or less, means the label type comes from
        ' the customer record. Any positive value is used as given. Every later layout decision
        ' branches on ShippingLabelTypeId.
        If CustomerShippingLabelTypeId <= 0 Then
            ShippingLabelTypeId = customersManager.GetShippingLabelTypeId(drWorkOrder("CustomerId"))
        Else
            ShippingLabelTypeId = CustomerShippingLabelTypeId
        End If

        Dim LineId As Integer = drWorkOrder("LineId")

        Dim orderShippingMode As ShippingMode
        Dim orderInvoicingMode As InvoicingMode
        Dim orderLabelPrintingMode As LabelPrintingMode
        ' The three mode variables are passed uninitialised so the call can set them. Only
        ' orderLabelPrintingMode is read later. Master takes the ship-to name and address from
        ' each box row, while Slave fills the address placeholders once from the order-level
        ' values.
        salesManager.GetOrderModesByLineId(LineId, orderShippingMode, orderInvoicingMode, orderLabelPrintingMode)

        Dim listParameters As New List(Of SqlParameter)
        ' OrderId and CustomerId go through CStr and then Integer.Parse. A null or non-numeric
        ' value throws here, before any label text is built.
        listParameters.Add(New SqlParameter("@orderId", Integer.Parse(CStr(drWorkOrder("OrderId")))))
        listParameters.Add(New SqlParameter("@companyId", CompanyId))
        listParameters.Add(New SqlParameter("@customerId", Integer.Parse(CStr(drWorkOrder("CustomerId")))))

        ' The result is read as three tables. Table 0 holds the Boxes count, table 1 holds the
        ' selling company's name, code and address, and table 2 holds the ship-to customer and
        ' CompanyPrefix. Each of them is read at row 0.
        Dim DataSetLabel As DataSet = ExecuteProcedureDataSet("GetShippingLabel", listParameters)
        Dim Boxes As Integer
        ' And evaluates both tests. Having no row, or having no Boxes column, ends the method with
        ' String.Empty, and no label of any kind is produced.
        If DataSetLabel.Tables(0).Rows.Count > 0 And DataSetLabel.Tables(0).Columns.Contains("Boxes") Then
            Boxes = Integer.Parse(CStr(DataSetLabel.Tables(0).Rows(0)("Boxes")))
        Else
            Return String.Empty
        End If

        Dim LabelQuantity As Integer
        Dim PrintInstruction1 As String

        Dim PrintProduction As Boolean

        ' PrinterModelId is set to 0 before the lookup. If the call leaves it unchanged, the later
        ' Select Case blocks take their Case 0 or Case Else paths.
        If Not PrinterModelId.HasValue Then
            PrinterModelId = 0
            companiesManager.GetPrinterByPrintingTask(0, PrintInstruction1, PrinterModelId, -1)
        End If

        ' Table 1 must have a row, or this line throws. The name and code are upper-cased for
        ' printing, while the address parts keep their original case.
        CompanyName = CStr(DataSetLabel.Tables(1).Rows(0)("Name")).Trim.ToUpper
        CompanyCode = CStr(DataSetLabel.Tables(1).Rows(0)("Code")).Trim.ToUpper
        CompanyTollFreeNumber = CStr(DataSetLabel.Tables(1).Rows(0)("TollFreeNumber")).Trim
        CompanyAddress = CStr(DataSetLabel.Tables(1).Rows(0)("Address")).Trim
        CompanyCity = CStr(DataSetLabel.Tables(1).Rows(0)("City")).Trim
        CompanyState = CStr(DataSetLabel.Tables(1).Rows(0)("State")).Trim
        CompanyZipCode = CStr(DataSetLabel.Tables(1).Rows(0)("ZipCode")).Trim

        LabelQuantity = 1 'potentially this value could be stored in the customer with dynamic info
        ' The starting value of 1 is always overwritten. A positive CustomerLabelsQuantity wins;
        ' otherwise the customer's stored quantity is used.
        If CustomerLabelsQuantity <= 0 Then
            LabelQuantity = customersManager.GetShippingLabelsQuantity(drWorkOrder("CustomerId"))
        Else
            LabelQuantity = CustomerLabelsQuantity
        End If

        Dim ShippingCustomerName, ShippingCustomerPhone, ShippingCustomerAddress, ShippingCustomerCity, ShippingCustomerState, ShippingCustomerZipCode, CompanyPrefix As String

        ' Name is read without a null check, so it must not be DBNull. The other ship-to fields
        ' and CompanyPrefix fall back to an empty string when null.
        ShippingCustomerName = CStr(DataSetLabel.Tables(2).Rows(0)("Name")).Trim.ToUpper
        ShippingCustomerPhone = If(Not IsDBNull(DataSetLabel.Tables(2).Rows(0)("Phone")), CStr(DataSetLabel.Tables(2).Rows(0)("Phone")).Trim, String.Empty)
        ShippingCustomerAddress = If(Not IsDBNull(DataSetLabel.Tables(2).Rows(0)("Address")), CStr(DataSetLabel.Tables(2).Rows(0)("Address")).Trim, String.Empty)
        ShippingCustomerCity = If(Not IsDBNull(DataSetLabel.Tables(2).Rows(0)("City")), CStr(DataSetLabel.Tables(2).Rows(0)("City")).Trim, String.Empty)
        ShippingCustomerState = If(Not IsDBNull(DataSetLabel.Tables(2).Rows(0)("State")), CStr(DataSetLabel.Tables(2).Rows(0)("State")).Trim, String.Empty)
        ShippingCustomerZipCode = If(Not IsDBNull(DataSetLabel.Tables(2).Rows(0)("ZipCode")), CStr(DataSetLabel.Tables(2).Rows(0)("ZipCode")).Trim, String.Empty)
        CompanyPrefix = If(Not IsDBNull(DataSetLabel.Tables(2).Rows(0)("CompanyPrefix")), CStr(DataSetLabel.Tables(2).Rows(0)("CompanyPrefix")).Trim, String.Empty)

        Dim WOLineBoxes As Integer = drWorkOrder("Boxes")

        'Order UPC 
        Dim UPC As String
        ' The box-level value is used only when it is non-null, non-blank and not "-". For
        ' example, a UPCBox of "-" falls back to UPC, and a UPCBox of "123" is used as is.
        ' PullDate and RetailPrice below follow the same rule.
        If drWorkOrder("UPCBox") Is DBNull.Value Then
            UPC = CStr(drWorkOrder("UPC")).Trim()
        ElseIf CStr(drWorkOrder("UPCBox")).Trim = "" Or CStr(drWorkOrder("UPCBox")).Trim = "-" Then
            UPC = CStr(drWorkOrder("UPC")).Trim()
        Else
            UPC = CStr(drWorkOrder("UPCBox")).Trim()
        End If

        Dim PullDate As String
        'Order PullDate 
        If drWorkOrder("PullDateBox") Is DBNull.Value Then
            PullDate = CStr(drWorkOrder("PullDate")).Trim()
        ElseIf CStr(drWorkOrder("PullDateBox")).Trim = "" Or CStr(drWorkOrder("PullDateBox")).Trim = "-" Then
            PullDate = CStr(drWorkOrder("PullDate")).Trim()
        Else
            PullDate = CStr(drWorkOrder("PullDateBox")).Trim()
        End If

        Dim RetailPrice As String
        'Order RetailPrice
        If drWorkOrder("RetailPriceBox") Is DBNull.Value Then
            RetailPrice = CStr(drWorkOrder("RetailPrice")).Trim()
        ElseIf CStr(drWorkOrder("RetailPriceBox")).Trim = "" Or CStr(drWorkOrder("RetailPriceBox")).Trim = "-" Then
            RetailPrice = CStr(drWorkOrder("RetailPrice")).Trim()
        Else
            RetailPrice = CStr(drWorkOrder("RetailPriceBox")).Trim()
        End If
        Dim s() As String

        ' Only the text before the first "¦" is kept. For example, "ABC¦DEF" becomes "ABC". Values
        ' without the character are left untouched.
        If UPC.IndexOf("¦") >= 0 Then
            s = UPC.Split(CChar("¦"))
            UPC = s.GetValue(0)
        End If

        If RetailPrice.IndexOf("¦") >= 0 Then
            s = RetailPrice.Split(CChar("¦"))
            RetailPrice = s.GetValue(0)
        End If

        If PullDate.IndexOf("¦") >= 0 Then
            s = PullDate.Split(CChar("¦"))
            PullDate = s.GetValue(0)
        End If

        '*************************************************************
        'Get barcode and account for Armellini
        Dim carriersManager As DataManagerCarriers
        Dim BoxBarCodeArmellini, AccountArmellini, ArmelliniBarCodeFormat As String
        ' The carrier is matched against the exact upper-case text after trimming. When it
        ' matches, the carrier box code and customer account are fetched once here and reused for
        ' every box.
        If CStr(drWorkOrder("Carrier")).Trim = "ARMELLINI" Then
            carriersManager = New DataManagerCarriers(Session)
            BoxBarCodeArmellini = carriersManager.GetCarrierBoxCode(CompanyId, CStr(drWorkOrder("BoxCode")).Trim)
            AccountArmellini = carriersManager.GetCustomerAccount(CInt(drWorkOrder("CustomerId")), CInt(drWorkOrder("CarrierId")))
        End If
        '**************************************************************

        Dim BoxesId(dtBoxes.Rows.Count - 1) As Integer
        Dim BoxId, LabelIndex As Integer
        Dim CheckSum As Integer
        Dim PrepowerLabel As String = ""
        Dim PrepowerLabels As String = ""
        Dim ArmelliniBarCode As String
        ArmelliniBarCode = ""
        Dim drBox As DataRow
        Dim BoxesOrder As Integer = 0
        Dim OrderSubComments As String

        ' This first pass writes a raw command block for each box and records every BoxId in
        ' BoxesId in row order. BoxesId is later passed to GetShippingLabelPrinterScript. The
        ' ship-to variables assigned inside the loop keep the last box's values after it ends.
        For Each drBox In dtBoxes.Rows
            BoxId = drBox("BoxId")
            BoxesId(BoxesOrder) = CInt(drBox("BoxId"))
            BoxesOrder += 1
            OrderSubComments = ""
            '-----------------SLAVE INFORMATION---------------------------
            If orderLabelPrintingMode = LabelPrintingMode.Master Then
                ShippingCustomerName = If(Not IsDBNull(drBox("Customer")), CStr(drBox("Customer")).Trim.ToUpper, String.Empty)
                ShippingCustomerPhone = If(Not IsDBNull(drBox("Phone")), CStr(drBox("Phone")).Trim, String.Empty)
                ShippingCustomerAddress = If(Not IsDBNull(drBox("Address")), CStr(drBox("Address")).Trim, String.Empty)
                ShippingCustomerCity = If(Not IsDBNull(drBox("City")), CStr(drBox("City")).Trim, String.Empty)
                ShippingCustomerState = If(Not IsDBNull(drBox("State")), CStr(drBox("State")).Trim, String.Empty)
                ShippingCustomerZipCode = If(Not IsDBNull(drBox("ZipCode")), CStr(drBox("ZipCode")).Trim, String.Empty)

                Dim sellerPOData As DataRow = salesManager.GetStoreOrderHeader(CInt(drWorkOrder("OrderId")), CInt(drBox("CustomerId")))
                OrderSubComments = sellerPOData("PONumber").ToString().Trim()
            Else
                OrderSubComments = CStr(drWorkOrder("PONumber")).Trim()
            End If

            '-----------------------------------------------
            PrepowerLabel = Chr(2) + "Kf0040"

            ' Each box block begins with these fixed commands. The lines after them add text
            ' fields whose values are appended to fixed command prefixes.
            PrepowerLabel += Chr(2) + "L"
            PrepowerLabel += "D11" & vbCr
            ' The counter pairs drWorkOrder LineBoxes with the order's Boxes, each padded to four
            ' digits. For example, 3 and 12 print as "0003/0012".
            PrepowerLabel += "1911S000120025800450045" + Format(drWorkOrder("LineBoxes"), "#0000") + "/" + Format(Boxes, "#0000") + vbCr


            ' The "#0000000000" format pads BoxId to ten digits, so 4521 prints as "0000004521".
            ' The same padding is used for every BoxId field below, including the template
            ' placeholder.
            PrepowerLabel += "1D6303001380245" + Format(BoxId, "#0000000000") + vbCr
            ' Type 8 uses its own layout. It truncates the employee to 16 characters and the
            ' product name to 14, and adds the box code in brackets and a five-character slot. All
            ' other types print two box id barcodes plus the employee and invoice number.
            If ShippingLabelTypeId <> 8 Then
                PrepowerLabel += "1D6302300000230" + Format(BoxId, "#0000000000") + vbCr
                PrepowerLabel += "1D6302300000030" + Format(BoxId, "#0000000000") + vbCr

                If Not drWorkOrder("Employee") Is DBNull.Value Then
                    PrepowerLabel += "1911S000031023000270025" + CStr(drWorkOrder("Employee")).Trim + " - " + Format(drWorkOrder("InvoiceId"), "#000000") + vbCr
                    PrepowerLabel += "1911S000031003000270025" + CStr(drWorkOrder("Employee")).Trim + " - " + Format(drWorkOrder("InvoiceId"), "#000000") + vbCr
                Else

                    PrepowerLabel += "1911S000031023000270025" & " - " + Format(drWorkOrder("InvoiceId"), "#000000") + vbCr
                    PrepowerLabel += "1911S000031003000270025" & " - " + Format(drWorkOrder("InvoiceId"), "#000000") + vbCr
                End If
            Else
                If Not drWorkOrder("Employee") Is DBNull.Value Then
                    PrepowerLabel += "1911S000035032000240020" + Left(CStr(drWorkOrder("Employee")).Trim, 16) + vbCr
                    PrepowerLabel += "1911S000035012000240020" + Left(CStr(drWorkOrder("Employee")).Trim, 16) + vbCr
                Else
                    PrepowerLabel += "1911S000035032000240020-" + vbCr
                    PrepowerLabel += "1911S000035012000240020-" + vbCr
                End If

                PrepowerLabel += "1D6302300000205" + Format(BoxId, "#0000000000") + vbCr
                PrepowerLabel += "1D6302300000005" + Format(BoxId, "#0000000000") + vbCr
                PrepowerLabel += "1911S000031020500320025" + Left(CStr(drWorkOrder("Name")).Trim, 14) + " [" + CStr(drWorkOrder("BoxCode")).Trim + "]" + vbCr
                PrepowerLabel += "1911S000031000500320025" + Left(CStr(drWorkOrder("Name")).Trim, 14) + " [" + CStr(drWorkOrder("BoxCode")).Trim + "]" + vbCr
                ' CStr of a DBNull Slot throws. The empty Catch then skips both slot lines, and
                ' the rest of the label is still built.
                Try
                    PrepowerLabel += "1911S000005013000500040" + Left(CStr(drWorkOrder("Slot")).Trim, 5) + vbCr
                    PrepowerLabel += "1911S000005033000500040" + Left(CStr(drWorkOrder("Slot")).Trim, 5) + vbCr
                Catch ex As Exception

                End Try
            End If

            'ARMELLINI
            If CStr(drWorkOrder("Carrier")).Trim = "ARMELLINI" Then
                ' The format prefix defaults to "BBQCO". The ArmelliniCode app setting overrides
                ' it when present, and a missing setting (Nothing) or a read error restores the
                ' default.
                ArmelliniBarCodeFormat = "BBQCO"
                Try
                    ArmelliniBarCodeFormat = System.Configuration.ConfigurationManager.AppSettings("ArmelliniCode")
                Catch ex As Exception
                    ArmelliniBarCodeFormat = "BBQCO"
                End Try
                If ArmelliniBarCodeFormat Is Nothing Then
                    ArmelliniBarCodeFormat = "BBQCO"
                End If

                ' The account is right-padded to 7 characters and the carrier box code to 3. For
                ' example, the account "AB12" gets three spaces. The "<ArmelliniBoxId>" marker is
                ' left in the text so that each box can substitute its own id.
                ArmelliniBarCode = ArmelliniBarCodeFormat + AccountArmellini + Space(7 - AccountArmellini.Length) + "<ArmelliniBoxId>" + BoxBarCodeArmellini + Space(3 - BoxBarCodeArmellini.Length) + "FLOWE" + vbCr
            End If

            ' ArmelliniBarCode is set only on the carrier-match path and is never cleared. Once
            ' set, it is added to every box of this call.
            If Not String.IsNullOrEmpty(ArmelliniBarCode) Then
                Dim ArmelliniBoxId As String = BoxId.ToString("#000000")
                ArmelliniBoxId = Right(ArmelliniBoxId, 6)
                PrepowerLabel += "1E2205000580055" + ArmelliniBarCode.Replace("<ArmelliniBoxId>", ArmelliniBoxId)
            End If
            '***************************************************

            PrepowerLabel += "1X1100001160005l03930002" + vbCr
            PrepowerLabel += "1X1100003190268l00020015" + vbCr
            PrepowerLabel += "1X1100001180208l00020066" + vbCr
            PrepowerLabel += "1X1100003170005l03930002" + vbCr
            PrepowerLabel += "1X1100002780208l01900002" + vbCr
            PrepowerLabel += "1X1100002550208l00020024" + vbCr
            PrepowerLabel += "1X1100001830005l03930072" + vbCr

            ' The barcode is skipped when UPC is "-" or empty. Type 21 needs at least 11
            ' characters, prefixes "10" and appends a computed check digit. Other types use the
            ' first 11 characters as they stand.
            If UPC <> "-" And UPC <> "" Then
                If ShippingLabelTypeId = 21 Then
                    If UPC.Length >= 11 Then '' If UPC length is less than 11 the UPC barcode and Gs1128 is not generated.
                        ' The check digit is computed over 13 digits, made of "10" plus the first
                        ' 11 UPC characters. CheckSum keeps this value after the loop, and it is
                        ' later used to build the type 21 UPCNumber and GS1128 fields.
                        CheckSum = CalculateChecksumDigitGTIN13("10" & Left(UPC, 11))
                        PrepowerLabel += "1B220350120001910" + Left(UPC, 11) + CheckSum.ToString + vbCr
                    End If
                Else
                    PrepowerLabel += "1B2203501200019" + Left(UPC, 11) + vbCr
                End If
                PrepowerLabel += "1911S000167000500370020" + Left(CStr(drWorkOrder("Name")), 28) + vbCr
            End If

            Dim Slot As String

            ' A slot longer than 11 characters is cut to 11, and a shorter one is padded with
            ' spaces to 11. For example, "A12" gets eight spaces. Without a slot, the first 15
            ' characters of the product name plus 11 spaces are printed instead.
            If Not drWorkOrder("Slot") Is DBNull.Value Then
                If CStr(drWorkOrder("Slot")).Trim.Length > 11 Then
                    Slot = Left(CStr(drWorkOrder("Slot")).Trim, 11)
                Else
                    Slot = CStr(drWorkOrder("Slot")).Trim
                End If

                PrepowerLabel += "1911S000190001001600146" + Slot + Space(11 - Slot.Length) + vbCr
            Else
                PrepowerLabel += "1911S000200001001100090" + Left(CStr(drWorkOrder("Name")), 15) + Space(11) + vbCr
            End If

            ' Type 6 labels the date "DISP UNTIL" and strips the words "Display Until" from the
            ' value. All other types print it under "PULL DATE" unchanged.
            If PullDate <> "-" And PullDate <> "" Then
                If ShippingLabelTypeId = 6 Then
                    PrepowerLabel += "1911S000170015000260027DISP UNTIL" + vbCr
                    PrepowerLabel += "1911S000159015000270027" + PullDate.Replace("Display Until", "") + vbCr
                Else
                    PrepowerLabel += "1911S000170015000260027PULL DATE" + vbCr
                    PrepowerLabel += "1911S000159015000270027" + PullDate + vbCr
                End If

            End If

            If RetailPrice <> "-" And RetailPrice <> "" Then
                PrepowerLabel += "1911S000147015000270030S.R.P." + vbCr
                PrepowerLabel += "1911S000136015000270030" + RetailPrice + vbCr
            End If


            PrepowerLabel += "1911S000120015000380035" & CStr(drWorkOrder("BoxCode")).Trim + " " + CStr(drWorkOrder("Pack")) + vbCr
            PrepowerLabel += "1911S000045000500270025" + CStr(drWorkOrder("Carrier")).Trim + vbCr

            ' Some label types print a date derived from DueDate. Type 1 adds 9 days in MM/dd/yy
            ' form, and type 3 adds 2 days. Type 2 adds 5 days for ProductId 1 or 2 and 7 days
            ' otherwise, in ddMM form. Types 4 and 5 print the pull date, and type 0 prints only
            ' the day of the month.
            If ShippingLabelTypeId = 1 Then
                PrepowerLabel += "1911S000045004500450040DISPLAY UNTIL DATE - " + Format(CDate(drWorkOrder("DueDate")).AddDays(9), "MM/dd/yy") + vbCr

            ElseIf ShippingLabelTypeId = 3 Then
                PrepowerLabel += "1911S000045022000260027WAREHOUSE ARRIVAL - " + Format(CDate(drWorkOrder("DueDate")).AddDays(2), "MM/dd/yy") + vbCr
            ElseIf ShippingLabelTypeId = 2 Then

                If drWorkOrder("ProductId") = 1 Or drWorkOrder("ProductId") = 2 Then
                    PrepowerLabel += "1911S000043035000450040" + Format(CDate(drWorkOrder("DueDate")).AddDays(5), "ddMM") + vbCr
                Else
                    PrepowerLabel += "1911S000043035000450040" + Format(CDate(drWorkOrder("DueDate")).AddDays(7), "ddMM") + vbCr
                End If

            ElseIf ShippingLabelTypeId = 4 Or ShippingLabelTypeId = 5 Then
                'Pull Date
                PrepowerLabel += "1911S000043015000450040" + PullDate + vbCr

            ElseIf ShippingLabelTypeId = 0 Then
                PrepowerLabel += "1911S000045019500270025" + Day(CDate(drWorkOrder("DueDate"))).ToString + vbCr

            End If

            ' OrderSubComments holds the PO number chosen earlier. In Master mode it is the
            ' store's PO, otherwise the work order's PO.
            PrepowerLabel += "1911S000258026000450048" + OrderSubComments + vbCr
            PrepowerLabel += "1911S000258021500450040PO#" + vbCr

            PrepowerLabel += "1911S000320027500300030" + Format(drWorkOrder("InvoiceId"), "#000000") + vbCr

            PrepowerLabel += "1911S000320000500300030" + CompanyName + "  " + CompanyTollFreeNumber + vbCr
            PrepowerLabel += "1911S000290000500700058" + ShippingCustomerName.Trim + vbCr

            PrepowerLabel += "1911S000273000500370028" + ShippingCustomerAddress.Trim + vbCr
            PrepowerLabel += "1911S000257000500370028" + ShippingCustomerCity.Trim + ", " + ShippingCustomerState.Trim + " " + ShippingCustomerZipCode.Trim + vbCr
            ' This line ends the box's main block. Type 5 can append a second, smaller block after
            ' it.
            PrepowerLabel += "E" + vbCr

            ' Type 5 appends the second block only when a retail price exists. That block carries
            ' the price and another box id barcode.
            If ShippingLabelTypeId = 5 Then
                If RetailPrice <> "" Then
                    PrepowerLabel += Chr(2) + "Kf0040"

                    PrepowerLabel += Chr(2) + "L"
                    PrepowerLabel += "D11" & vbCr
                    PrepowerLabel += "1911S000190008002000200" + RetailPrice + vbCr

                    PrepowerLabel += "1D6301000500030" + Format(BoxId, "#0000000000") + vbCr
                    PrepowerLabel += "E" + vbCr
                End If
            End If
            ' The finished block for one box is repeated. For example, a LabelQuantity of 3 gives
            ' the block followed by two more copies. Quantities of 1 or less leave a single copy.
            If LabelQuantity > 1 Then
                Dim SingleLabel As String = PrepowerLabel
                For LabelIndex = 2 To LabelQuantity
                    PrepowerLabel += SingleLabel
                Next
            End If

            PrepowerLabels += PrepowerLabel
        Next

        ' The template depends on both the printer model and the label type, while the template
        ' name depends on the type alone. An empty template selects the no-template branch at the
        ' end.
        Dim bartenderTemplate As String = printingManager.GetShippingLabelTemplate(PrinterModelId, ShippingLabelTypeId)
        Dim bartenderTemplateName As String = printingManager.GetShippingLabelName(ShippingLabelTypeId)
        Dim ProductionGroup, ProductionEmployee As String
        Dim WorkLine As String
        Dim boxLabeInfoWorkLine As BoxLabeInfo
        ' drBox still refers to the last row of the loop above, so these values come from the
        ' last box. An empty dtBoxes gives no labels. When WOEmployee is null,
        ' ProductionGroup is used instead.
        If drBox Is Nothing Then Return String.Empty
        ' A WOEmployee value fills both ProductionGroup and WOEmployee. When it is null, only
        ' ProductionEmployee is set, from the ProductionGroup column, and
        ' boxLabeInfoWorkLine.WOEmployee keeps its default.
        If drBox("WOEmployee") IsNot DBNull.Value Then
            ProductionGroup = CStr(drBox("WOEmployee"))
            ProductionEmployee = CStr(drBox("WOEmployee"))
            boxLabeInfoWorkLine.WOEmployee = CStr(drBox("WOEmployee"))

        Else
            ProductionEmployee = CStr(drBox("ProductionGroup"))
        End If

        WorkLine = ProductionEmployee
        ' The initials are the first character of each space-separated word. For example, "Night
        ' Shift A" gives "NSA". These initials are the fallback WorkLine when no work group
        ' matches.
        If ProductionEmployee <> "" Then
            Dim strArrayEmployee As String() = ProductionEmployee.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim StrWorkLine As String = Nothing
            For Each element As String In strArrayEmployee
                StrWorkLine = StrWorkLine + element.Substring(0, 1)
            Next
            boxLabeInfoWorkLine.WOEmployeeInitial = StrWorkLine
        End If

        ' WorkLine keeps the full employee text only if it equals a trimmed work group name
        ' exactly. Otherwise the initials are used, and a failure while reading the groups leaves
        ' WorkLine empty.
        Try
            Dim workgroupTable As DataTable
            workgroupTable = New DataTable
            Dim workGroupName As String = ""
            workgroupTable = Me.GetWorkGroups(0)

            Dim drGroup As DataRow
            Dim groupName As String
            For Each drGroup In workgroupTable.Rows
                groupName = drGroup("Name")
                groupName = groupName.Trim()
                If groupName = WorkLine Then
                    workGroupName = WorkLine
                End If
            Next
            If workGroupName = "" Then
                WorkLine = boxLabeInfoWorkLine.WOEmployeeInitial
            Else
                WorkLine = workGroupName
            End If
        Catch ex As Exception
            WorkLine = ""
        End Try

        boxLabeInfoWorkLine.WorkLine = WorkLine


        'Fill General Info
        boxLabeInfoWorkLine.CompanyAddress.Name = CompanyName
        ' From here on, the values gathered above are copied into boxLabeInfoWorkLine. In Master
        ' mode the ship-to fields hold the last box's values, and the second loop overwrites them
        ' per box.
        boxLabeInfoWorkLine.CompanyAddress.Street = CompanyAddress
        boxLabeInfoWorkLine.CompanyAddress.City = CompanyCity
        boxLabeInfoWorkLine.CompanyAddress.State = CompanyState
        boxLabeInfoWorkLine.CompanyAddress.ZipCode = CompanyZipCode
        boxLabeInfoWorkLine.CompanyAddress.TollFree = CompanyTollFreeNumber

        boxLabeInfoWorkLine.ShippingAddress.Name = ShippingCustomerName
        boxLabeInfoWorkLine.ShippingAddress.Street = ShippingCustomerAddress
        boxLabeInfoWorkLine.ShippingAddress.City = ShippingCustomerCity
        boxLabeInfoWorkLine.ShippingAddress.State = ShippingCustomerState
        boxLabeInfoWorkLine.ShippingAddress.ZipCode = ShippingCustomerZipCode
        boxLabeInfoWorkLine.ShippingAddress.Phone = ShippingCustomerPhone

        boxLabeInfoWorkLine.CompanyPrefix = CompanyPrefix

        'Fill UPC Info
        boxLabeInfoWorkLine.UPC.ProductName = CStr(drWorkOrder("Name")).Trim
        ' Type 21 reuses CheckSum from the first loop, whose condition was the same. For example,
        ' a UPC of "01234567890" with check digit d gives UPCNumber "1001234567890d" and GS1128 "1
        ' 0012345 67890 d". Other types store the trimmed UPC.
        If ShippingLabelTypeId = 21 Then
            If UPC.Length >= 11 Then '' If UPC length is less than 11 the UPC barcode is not generated.
                boxLabeInfoWorkLine.UPC.UPCNumber = "10" & Left(UPC.Trim, 11) & CheckSum.ToString
                boxLabeInfoWorkLine.GS1128 = "1 0" & UPC.Trim.Substring(0, 6) + " " + UPC.Trim.Substring(6, 5) & " " & CheckSum.ToString
            Else
                boxLabeInfoWorkLine.UPC.UPCNumber = ""
                boxLabeInfoWorkLine.GS1128 = "" '' If UPC length is less than 11 the Gs1128 is not generated.
            End If
        Else
            boxLabeInfoWorkLine.UPC.UPCNumber = UPC.Trim
        End If
        '**************
        Dim UPCComment As String = String.Empty
        Dim UPCPullDateComment As String = String.Empty
        ' The UPC comments are split on "-". For example, "ABC-XYZ" gives UPCComment "ABC" and a
        ' pull date comment of "XYZ". Text with no "-" becomes the UPC comment, and with three or
        ' more parts the pull date comment stays empty.
        Dim comments As String = Me.GetUPCComments(drWorkOrder("LineId"))
        Dim splitComments As String() = comments.Split("-")
        If splitComments.Length > 0 Then
            UPCComment = splitComments(0)
            If splitComments.Length = 2 Then
                UPCPullDateComment = splitComments(1)
            End If
        End If
        boxLabeInfoWorkLine.UPC.PullDate = PullDate.Trim
        boxLabeInfoWorkLine.UPC.RetailPrice = RetailPrice.Trim
        boxLabeInfoWorkLine.UPC.UPCComments = UPCComment

        Dim UpcProductSourceText As String = ""
        ' The UpcProductSourceText app setting is used only when the UPC comments are empty. A
        ' read error leaves it as an empty string.
        Try
            UpcProductSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UpcProductSourceText = ""
        End Try

        If String.IsNullOrEmpty(boxLabeInfoWorkLine.UPC.UPCComments) Then
            boxLabeInfoWorkLine.UPC.UPCComments = UpcProductSourceText
        End If

        'Fill Carrier Info            
        boxLabeInfoWorkLine.Carrier.Name = CStr(drWorkOrder("Carrier")).Trim
        boxLabeInfoWorkLine.Carrier.Id = CInt(drWorkOrder("CarrierId"))

        'fill Customer Info
        boxLabeInfoWorkLine.Customer.Name = ShippingCustomerName.Trim
        boxLabeInfoWorkLine.Customer.Id = CInt(drWorkOrder("CustomerId"))

        'Fill Slot Info
        Try
            boxLabeInfoWorkLine.SlotNumber = CStr(drWorkOrder("Slot")).Trim
            boxLabeInfoWorkLine.SscNumber = Me.GetSscNumber(CStr(drWorkOrder("Slot")).Trim).ToString.Trim
        Catch ex As Exception
            'There is a miss call to the function with a string instead of a slot
        End Try

        'Others
        If drWorkOrder.Table.Columns.Contains("ComboName") Then
            boxLabeInfoWorkLine.ProductName = CStr(drWorkOrder("ComboName")).Trim
        Else
            boxLabeInfoWorkLine.ProductName = CStr(drWorkOrder("Name")).Trim
        End If
        boxLabeInfoWorkLine.PONumber = CStr(drWorkOrder("PONumber")).Trim
        boxLabeInfoWorkLine.OrderId = CInt(drWorkOrder("InvoiceId"))
        boxLabeInfoWorkLine.DueDate = CDate(drWorkOrder("DueDate"))
        boxLabeInfoWorkLine.Pack = CInt(drWorkOrder("Pack"))
        boxLabeInfoWorkLine.BoxCode = CStr(drWorkOrder("BoxCode")).Trim
        boxLabeInfoWorkLine.Employee = If(Not IsDBNull(drWorkOrder("Employee")), CStr(drWorkOrder("Employee")).Trim, String.Empty)

        boxLabeInfoWorkLine.OrderBoxes = Boxes 'Total boxes of the order
        boxLabeInfoWorkLine.LineBoxes = CInt(drWorkOrder("LineBoxes"))


        boxLabeInfoWorkLine.VendorCode = If(Not IsDBNull(drWorkOrder("VendorCode")), CStr(drWorkOrder("VendorCode")).ToString.Trim, String.Empty)
        ' ExternalSequenceNumber goes through CStr and Integer.Parse. A null value becomes 0, but
        ' non-numeric text throws.
        boxLabeInfoWorkLine.ExternalSequenceNumber = If(Not IsDBNull(drWorkOrder("ExternalSequenceNumber")), Integer.Parse(CStr(drWorkOrder("ExternalSequenceNumber"))), 0)
        boxLabeInfoWorkLine.IntegrationCode = If(Not IsDBNull(drWorkOrder("IntegrationCode")), CStr(drWorkOrder("IntegrationCode")).ToString.Trim, String.Empty)
        boxLabeInfoWorkLine.OrderLineComments = If(Not IsDBNull(drWorkOrder("OrderLineComments")), CStr(drWorkOrder("OrderLineComments")).ToString.Trim, String.Empty)
        boxLabeInfoWorkLine.OrderSubComments = drWorkOrder("OrderSubComments").ToString().Trim()
        boxLabeInfoWorkLine.ProductionWorkOrderId = drWorkOrder("ProductionWorkOrderId").ToString()
        boxLabeInfoWorkLine.CompanyAddress.AccountNumber = drWorkOrder("CustomerCode").ToString().Trim()
        boxLabeInfoWorkLine.ERPNo = drWorkOrder("ERPNo").ToString()

        ' Only templates with this exact name get the product name cut to 20 characters.
        If bartenderTemplateName = "Kroger v.1 P&A" Then
            If boxLabeInfoWorkLine.ProductName.Length > 20 Then
                boxLabeInfoWorkLine.ProductName = boxLabeInfoWorkLine.ProductName.Substring(0, 20)
            End If
        End If

        ' The template branch clears the raw commands from the first loop and rebuilds the output
        ' from the template. Shared placeholders are filled first, then the per-box values inside
        ' the loop below.
        If bartenderTemplate <> "" Then


            PrintProduction = False


            ' In Slave mode the order-level address and PO number are written into the template
            ' once. In Master mode these placeholders stay in place until each box fills them with
            ' its own values.
            If orderLabelPrintingMode = LabelPrintingMode.Slave Then
                bartenderTemplate = bartenderTemplate.Replace("<Customer>", boxLabeInfoWorkLine.Customer.Name)
                bartenderTemplate = bartenderTemplate.Replace("<ShippingStreet>", boxLabeInfoWorkLine.ShippingAddress.Street)
                bartenderTemplate = bartenderTemplate.Replace("<ShippingCity>", boxLabeInfoWorkLine.ShippingAddress.City)
                bartenderTemplate = bartenderTemplate.Replace("<ShippingState>", boxLabeInfoWorkLine.ShippingAddress.State)
                bartenderTemplate = bartenderTemplate.Replace("<ShippingZipCode>", boxLabeInfoWorkLine.ShippingAddress.ZipCode)
                bartenderTemplate = bartenderTemplate.Replace("<PONumber>", boxLabeInfoWorkLine.PONumber)
            End If

            bartenderTemplate = bartenderTemplate.Replace("<Company>", boxLabeInfoWorkLine.CompanyAddress.Name)
            bartenderTemplate = bartenderTemplate.Replace("<CompanyTollFree>", boxLabeInfoWorkLine.CompanyAddress.TollFree)
            bartenderTemplate = bartenderTemplate.Replace("<CompanyStreet>", boxLabeInfoWorkLine.CompanyAddress.Street)
            bartenderTemplate = bartenderTemplate.Replace("<CompanyCity>", boxLabeInfoWorkLine.CompanyAddress.City)
            bartenderTemplate = bartenderTemplate.Replace("<CompanyState>", boxLabeInfoWorkLine.CompanyAddress.State)
            bartenderTemplate = bartenderTemplate.Replace("<CompanyZipCode>", boxLabeInfoWorkLine.CompanyAddress.ZipCode)

            bartenderTemplate = bartenderTemplate.Replace("<Order>", Format(boxLabeInfoWorkLine.OrderId, "#000000"))
            bartenderTemplate = bartenderTemplate.Replace("<Slot>", boxLabeInfoWorkLine.SlotNumber)
            bartenderTemplate = bartenderTemplate.Replace("<SscNumber>", boxLabeInfoWorkLine.SscNumber)


            bartenderTemplate = bartenderTemplate.Replace("<Product>", boxLabeInfoWorkLine.ProductName)

            ' <LineBoxes> is padded to four digits, so 5 becomes "0005". <Boxes> takes the same
            ' number without padding, and <OrderBoxes> takes the padded order total.
            bartenderTemplate = bartenderTemplate.Replace("<LineBoxes>", Format(boxLabeInfoWorkLine.LineBoxes, "#0000"))
            bartenderTemplate = bartenderTemplate.Replace("<Boxes>", CStr(boxLabeInfoWorkLine.LineBoxes))

            bartenderTemplate = bartenderTemplate.Replace("<OrderBoxes>", Format(boxLabeInfoWorkLine.OrderBoxes, "#0000"))

            bartenderTemplate = bartenderTemplate.Replace("<BoxCode>", boxLabeInfoWorkLine.BoxCode)
            bartenderTemplate = bartenderTemplate.Replace("<Pack>", boxLabeInfoWorkLine.Pack.ToString)
            bartenderTemplate = bartenderTemplate.Replace("<Employee>", boxLabeInfoWorkLine.Employee)

            bartenderTemplate = bartenderTemplate.Replace("<Carrier>", boxLabeInfoWorkLine.Carrier.Name)

            bartenderTemplate = bartenderTemplate.Replace("<DueDay>", boxLabeInfoWorkLine.DueDate.Day.ToString)


            bartenderTemplate = bartenderTemplate.Replace("<PullDate>", boxLabeInfoWorkLine.UPC.PullDate)

            bartenderTemplate = bartenderTemplate.Replace("<UPC>", boxLabeInfoWorkLine.UPC.UPCNumber)
            ' These placeholders take the first six and last six characters of UPCNumber. UPC
            ' values shorter than six characters come out whole.
            bartenderTemplate = bartenderTemplate.Replace("<firtsUPC>", Left(boxLabeInfoWorkLine.UPC.UPCNumber, 6))
            bartenderTemplate = bartenderTemplate.Replace("<LastUPC>", Right(boxLabeInfoWorkLine.UPC.UPCNumber, 6))

            bartenderTemplate = bartenderTemplate.Replace("<RetailPrice>", boxLabeInfoWorkLine.UPC.RetailPrice)

            bartenderTemplate = bartenderTemplate.Replace("<DueDate>", boxLabeInfoWorkLine.DueDate.ToString("MM/dd/yyyy"))
            ' Vendor codes longer than 4 characters are cut to 4, so "ABCDE" becomes "ABCD".
            Dim labelVendorCode As String = If(boxLabeInfoWorkLine.VendorCode.Trim.Length > 4, boxLabeInfoWorkLine.VendorCode.Substring(0, 4), boxLabeInfoWorkLine.VendorCode.Trim)
            bartenderTemplate = bartenderTemplate.Replace("<VendorCode>", labelVendorCode)
            ' The "#00" format gives at least two digits, so 5 prints as "05" and 123 as "123".
            bartenderTemplate = bartenderTemplate.Replace("<ExternalSequenceNumber>", boxLabeInfoWorkLine.ExternalSequenceNumber.ToString("#00"))
            bartenderTemplate = bartenderTemplate.Replace("<AccountNumber>", boxLabeInfoWorkLine.CompanyAddress.AccountNumber)
            bartenderTemplate = bartenderTemplate.Replace("<CompanyCode>", CompanyCode)
            bartenderTemplate = bartenderTemplate.Replace("<OrderLineComments>", boxLabeInfoWorkLine.OrderLineComments.Trim())
            bartenderTemplate = bartenderTemplate.Replace("<UPCComments>", boxLabeInfoWorkLine.UPC.UPCComments)
            bartenderTemplate = bartenderTemplate.Replace("<PullDateComment>", UPCPullDateComment)
            bartenderTemplate = bartenderTemplate.Replace("<IntegrationCode>", boxLabeInfoWorkLine.IntegrationCode)
            bartenderTemplate = bartenderTemplate.Replace("<ProductionWorkOrderId>", boxLabeInfoWorkLine.ProductionWorkOrderId)
            bartenderTemplate = bartenderTemplate.Replace("<WOEmployee>", boxLabeInfoWorkLine.WOEmployee)
            bartenderTemplate = bartenderTemplate.Replace("<WOEmployeeInitial>", boxLabeInfoWorkLine.WOEmployeeInitial)
            bartenderTemplate = bartenderTemplate.Replace("<OrderSubComments>", boxLabeInfoWorkLine.OrderSubComments)
            bartenderTemplate = bartenderTemplate.Replace("<ERPNo>", boxLabeInfoWorkLine.ERPNo)
            ' Type 21 gets the GS1-128 text and never fills <WorkGroup>. Every other type fills
            ' <WorkGroup> and leaves <GS1-128> untouched.
            If ShippingLabelTypeId <> 21 Then 'If the label is Geodis Label the WorkGroup code is not printed
                bartenderTemplate = bartenderTemplate.Replace("<WorkGroup>", boxLabeInfoWorkLine.WorkLine)
            End If
            If ShippingLabelTypeId = 21 Then 'If the label is Geodis Label 
                bartenderTemplate = bartenderTemplate.Replace("<GS1-128>", boxLabeInfoWorkLine.GS1128)
            End If
            ' The shipping location is queried only when the template actually contains its
            ' placeholder.
            If bartenderTemplate.Contains("<ShippingLocation>") Then
                Dim shippingLocation = GetShippingLocationByProduct(LineId)
                bartenderTemplate = bartenderTemplate.Replace("<ShippingLocation>", shippingLocation)
            End If

            ' The extension digit depends on the box code. The check digit is recomputed over
            ' the extension plus the first 11 UPC characters when the UPC has at least 11
            ' characters; otherwise CheckSum is -1, so the whole UPC is padded instead.
            Dim GTINExtensionDigit As String = GetGTINExtensionDigit(boxLabeInfoWorkLine.BoxCode)
            If boxLabeInfoWorkLine.UPC.UPCNumber <> "-" Or boxLabeInfoWorkLine.UPC.UPCNumber <> "" Then
                If Not (boxLabeInfoWorkLine.UPC.UPCNumber.Length < 11) Then 'If the UPC length is less than 11 the Gs1Barcode is not generated.
                    CheckSum = CalculateChecksumDigitGTIN13(GTINExtensionDigit & Left(boxLabeInfoWorkLine.UPC.UPCNumber.Trim, 11))
                Else
                    CheckSum = -1
                End If
            End If

            ' The composite barcode is built only if the template asks for it and a UPC exists.
            ' Otherwise the placeholder is removed.
            If bartenderTemplate.Contains("<CodeBar>") AndAlso boxLabeInfoWorkLine.UPC.UPCNumber <> "-" AndAlso boxLabeInfoWorkLine.UPC.UPCNumber <> "" Then
                Dim strCodeBar As String = ""
                Dim strTextPonumber As String = ""
                ' Model 1 wraps each application identifier in parentheses, as in "(01)", "(15)"
                ' and "(10)". Other models use the bare digits. Format pads the numeric UPC to 12
                ' digits, so "01234567890" becomes "001234567890".
                Select Case PrinterModelId
                    Case 1
                        strCodeBar = "(01)" + GTINExtensionDigit + Format(System.Convert.ToDouble(boxLabeInfoWorkLine.UPC.UPCNumber), "#000000000000") + "(15)"
                        strTextPonumber = "(10)"
                    Case Else
                        If CheckSum <> -1 Then
                            ' With a valid CheckSum, the first 11 UPC characters are padded to 11
                            ' digits and the recomputed check digit is appended. With a CheckSum
                            ' of -1, the whole UPC is padded to 12 digits.
                            strCodeBar = "01" + GTINExtensionDigit + Format(System.Convert.ToDouble(Left(boxLabeInfoWorkLine.UPC.UPCNumber.Trim, 11)), "#00000000000") + CheckSum.ToString + "15"
                        Else
                            strCodeBar = "01" + GTINExtensionDigit + Format(System.Convert.ToDouble(boxLabeInfoWorkLine.UPC.UPCNumber.Trim), "#000000000000") + "15"
                        End If
                        strTextPonumber = "10"
                End Select

                ' The pull date loses its first 8 characters when it contains "sell by", which is
                ' the length of "Sell by ". What remains must be shaped MM/dd/yyyy for the slicing
                ' below.
                Dim dateNoQuotationMarkPullDate As String = boxLabeInfoWorkLine.UPC.PullDate
                If boxLabeInfoWorkLine.UPC.PullDate IsNot Nothing Then
                    If boxLabeInfoWorkLine.UPC.PullDate.ToLower.Contains("sell by") Then
                        dateNoQuotationMarkPullDate = boxLabeInfoWorkLine.UPC.PullDate.Substring(8)
                    End If
                End If
                ' From MM/dd/yyyy text, index 8 gives the last two year digits, index 0 the month
                ' and index 3 the day, so the result is yyMMdd. Text shorter than 8 characters
                ' throws here.
                Dim pullYear As String = dateNoQuotationMarkPullDate.Substring(8)
                Dim pullMonth As String = dateNoQuotationMarkPullDate.Substring(0, 2)
                Dim pullDay As String = dateNoQuotationMarkPullDate.Substring(3, 2)
                Dim dateFormated As String = pullYear & pullMonth & pullDay
                Dim strOrderId As String = Format(boxLabeInfoWorkLine.OrderId, "#000000")
                strCodeBar += dateFormated + strTextPonumber + strOrderId
                ' For printer model 0, the composite built above is replaced entirely. The text
                ' comes from GetNumberExtemsSC, built from the same parts.
                Select Case PrinterModelId
                    Case 0 'SC
                        strCodeBar = Me.GetNumberExtemsSC(GTINExtensionDigit, boxLabeInfoWorkLine.UPC.UPCNumber, CheckSum, dateFormated, strOrderId)
                End Select
                bartenderTemplate = bartenderTemplate.Replace("<CodeBar>", strCodeBar)
            Else
                bartenderTemplate = bartenderTemplate.Replace("<CodeBar>", "")
            End If

            ' This placeholder pads the whole UPC to 14 digits and adds the same date and order
            ' suffix. Model 0 takes the parenthesised form, the same as model 1. Backtick
            ' characters are removed from the pull date before slicing.
            If bartenderTemplate.Contains("<SimpleCodeBar>") Then
                Dim strCodeBar As String = ""
                Dim strTextPonumber As String = ""
                Select Case PrinterModelId
                    Case 1
                        strCodeBar = "(01)" + Format(System.Convert.ToDouble(boxLabeInfoWorkLine.UPC.UPCNumber), "#00000000000000") + "(15)"
                        strTextPonumber = "(10)"
                    Case Else
                        strCodeBar = "01" + Format(System.Convert.ToDouble(boxLabeInfoWorkLine.UPC.UPCNumber), "#00000000000000") + "15"
                        strTextPonumber = "10"
                End Select

                Dim pullDateStr As String = boxLabeInfoWorkLine.UPC.PullDate.Replace("`", "")
                Dim pullYear As String = pullDateStr.Substring(8)
                Dim pullMonth As String = pullDateStr.Substring(0, 2)
                Dim pullDay As String = pullDateStr.Substring(3, 2)
                Dim dateFormated As String = pullYear & pullMonth & pullDay
                Dim strOrderId As String = Format(boxLabeInfoWorkLine.OrderId, "#000000")
                strCodeBar += dateFormated + strTextPonumber + strOrderId

                If PrinterModelId = 0 Then
                    Dim tempCodeBar As String = "(01)" & Format(System.Convert.ToDouble(boxLabeInfoWorkLine.UPC.UPCNumber), "#00000000000000") + "(15)"
                    Dim strTextPonumber2 As String = "(10)"
                    tempCodeBar += dateFormated + strTextPonumber2 + strOrderId
                    strCodeBar = tempCodeBar
                End If

                bartenderTemplate = bartenderTemplate.Replace("<SimpleCodeBar>", strCodeBar)
            End If

            PrepowerLabel = ""
            PrepowerLabels = ""
            Dim DM As New DataManagerHardgoods(Session)
            ' RecipeId is converted with CInt, so the row must hold a numeric value there. The
            ' container integration code is looked up once and shared by every box.
            boxLabeInfoWorkLine.IntegrationCodeContainer = DM.GetHardgoodIntegrationCode(CInt(drWorkOrder("RecipeId").ToString), DataManagerHardgoods.HardgoodTypes.Container)
            bartenderTemplate = bartenderTemplate.Replace("<IntegrationCodeContainer>", boxLabeInfoWorkLine.IntegrationCodeContainer)

            ' drBox still refers to the last box row here. Its LineId selects the sub-lines, which
            ' are fetched once and searched for each box.
            Dim dtorderLineSubLines As DataTable = GetOrderLineSubLines(drBox("LineId"))

            Dim drsubline As DataRow()

            ' Each box starts again from the same filled template. Boxes for which
            ' GetAndValidateFloralRequestScript returns True get no template label in this loop.
            For Each drBox In dtBoxes.Rows
                BoxId = drBox("BoxId")
                If GetAndValidateFloralRequestScript(BoxId, PrepowerLabels) Then
                    Continue For
                End If
                PrepowerLabel = bartenderTemplate.Replace("<BoxId>", Format(BoxId, "#0000000000"))
                If PrepowerLabel.Contains("<SlotCodeBar>") Then
                    Dim GTINExtension As String = "0"
                    Dim SerialNumber As String = "00"
                    ' The slot barcode uses extension "0", serial "00", the company prefix and
                    ' BoxId padded to nine digits.
                    Dim slotBarcode As String = GetBarCodeGS1(Format(BoxId, "#000000000"), boxLabeInfoWorkLine.CompanyPrefix, GTINExtension, SerialNumber)
                    PrepowerLabel = PrepowerLabel.Replace("<SlotCodeBar>", slotBarcode)
                End If
                Dim Quantity As String
                Quantity = String.Empty
                ' <Quantity> takes the box's Sequence value when that column exists, and is left
                ' empty otherwise.
                If dtBoxes.Columns.Contains("Sequence") Then
                    Quantity = drBox("Sequence").ToString
                End If
                PrepowerLabel = PrepowerLabel.Replace("<Quantity>", Quantity)
                ' The ship method and sub-line PO come from the first sub-line whose id matches
                ' the box. A box with no sub-line id, or with no match, gets empty values.
                If dtorderLineSubLines.Rows.Count > 0 AndAlso drBox("OrderSubLIneId") IsNot DBNull.Value Then
                    drsubline = dtorderLineSubLines.Select("OrderSubLIneId =" & drBox("OrderSubLIneId").ToString())
                    If drsubline.Length <> 0 Then
                        boxLabeInfoWorkLine.ShipMethodCode = drsubline(0)("ShipMethodCode")
                        boxLabeInfoWorkLine.PONumberSubLine = drsubline(0)("PONumber")
                    Else
                        boxLabeInfoWorkLine.ShipMethodCode = ""
                        boxLabeInfoWorkLine.PONumberSubLine = ""
                    End If
                Else
                    boxLabeInfoWorkLine.ShipMethodCode = ""
                    boxLabeInfoWorkLine.PONumberSubLine = ""
                End If

                PrepowerLabel = PrepowerLabel.Replace("<ShipMethodCode>", boxLabeInfoWorkLine.ShipMethodCode.Trim)
                PrepowerLabel = PrepowerLabel.Replace("<PONumberSubLine>", boxLabeInfoWorkLine.PONumberSubLine)
                ' In Master mode each box writes its own customer and address into its copy of the
                ' template. The PO is read again from that customer's store order header for every
                ' box.
                If orderLabelPrintingMode = LabelPrintingMode.Master Then
                    boxLabeInfoWorkLine.Customer.Name = If(Not IsDBNull(drBox("Customer")), CStr(drBox("Customer")).Trim.ToUpper, String.Empty)
                    boxLabeInfoWorkLine.ShippingAddress.Phone = If(Not IsDBNull(drBox("Phone")), CStr(drBox("Phone")).Trim, String.Empty)
                    boxLabeInfoWorkLine.ShippingAddress.Street = If(Not IsDBNull(drBox("Address")), CStr(drBox("Address")).Trim, String.Empty)
                    boxLabeInfoWorkLine.ShippingAddress.City = If(Not IsDBNull(drBox("City")), CStr(drBox("City")).Trim, String.Empty)
                    boxLabeInfoWorkLine.ShippingAddress.State = If(Not IsDBNull(drBox("State")), CStr(drBox("State")).Trim, String.Empty)
                    boxLabeInfoWorkLine.ShippingAddress.ZipCode = If(Not IsDBNull(drBox("ZipCode")), CStr(drBox("ZipCode")).Trim, String.Empty)
                    PrepowerLabel = PrepowerLabel.Replace("<Customer>", boxLabeInfoWorkLine.Customer.Name)
                    PrepowerLabel = PrepowerLabel.Replace("<ShippingStreet>", boxLabeInfoWorkLine.ShippingAddress.Street)
                    PrepowerLabel = PrepowerLabel.Replace("<ShippingCity>", boxLabeInfoWorkLine.ShippingAddress.City)
                    PrepowerLabel = PrepowerLabel.Replace("<ShippingState>", boxLabeInfoWorkLine.ShippingAddress.State)
                    PrepowerLabel = PrepowerLabel.Replace("<ShippingZipCode>", boxLabeInfoWorkLine.ShippingAddress.ZipCode)

                    PrepowerLabel = PrepowerLabel.Replace("<WOEmployeeInitial>", boxLabeInfoWorkLine.WOEmployeeInitial)
                    PrepowerLabel = PrepowerLabel.Replace("<PONumber>", salesManager.GetStoreOrderHeader(CInt(drWorkOrder("OrderId")), CInt(drBox("CustomerId")))("PONumber").ToString().Trim())
                End If

                ' The "<ArmelliniBoxId>" marker becomes the box id, padded to six digits and cut
                ' to its last six. For example, 42 gives "000042" and 1234567 gives "234567".
                If Not String.IsNullOrEmpty(ArmelliniBarCode) Then
                    Dim ArmelliniBoxId As String = BoxId.ToString("#000000")
                    ArmelliniBoxId = Microsoft.VisualBasic.Right(ArmelliniBoxId, 6)
                    PrepowerLabel = PrepowerLabel.Replace("<ArmelliniBarCode>", ArmelliniBarCode.Replace("<ArmelliniBoxId>", ArmelliniBoxId))
                End If

                ' The filled label for one box is repeated LabelQuantity times, in the same way as
                ' in the first loop.
                If LabelQuantity > 1 Then
                    Dim SingleLabel As String = PrepowerLabel
                    For LabelIndex = 2 To LabelQuantity
                        PrepowerLabel += SingleLabel
                    Next
                End If

                PrepowerLabels += PrepowerLabel

            Next

        Else
            PrintProduction = False
            ' Without a template, types 7 and 9 replace the output with
            ' GetShippingLabelPrinterScript's result. It receives the collected box ids and
            ' LabelQuantity. All other types return the raw commands built in the first loop.
            If ShippingLabelTypeId = 7 Or ShippingLabelTypeId = 9 Then
                PrepowerLabels = GetShippingLabelPrinterScript(ShippingLabelTypeId, boxLabeInfoWorkLine, BoxesId, vbCr, LabelQuantity)
            End If
        End If


        PrintProduction = False
        Return PrepowerLabels

    End Function

End Class
