' Builds shipping-label printer scripts for a set of boxes from one work order and sends them to
' the named printer. The method first loads the order's total box count, the company and customer
' rows, and the label type and copy count, which come from the customer unless the caller passes
' overrides. It then writes a fixed command script for every box. If the database holds a template
' for the printer model and label type, that script is thrown away and each box's label is rebuilt
' from the template. The result is PrintLabels' return value, or False when no script was produced
' or the order box total cannot be read.
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Integration.Core
Imports JalriNo.Tools.Data
Imports JalriNo.GS1.Controller
Imports JalriNo.DataAccess.Datasets.My.Resources
Imports GenCode128
Imports JalriNo.Inventory.BusinessEntities
Imports System.Drawing.Printing
Imports System.Configuration
Imports JalriNo.Common.AzureIntegration.Azure.Queries
Imports JalriNo.Common.AzureIntegration.Azure
Imports GalviNor.Core.DynamicEntities
Imports GalviNor.Core.Text
Imports GalviNor.Azure.EventGridV4
Imports GalviNor.Core.Services
Imports JalriNo.Enums
Imports JalriNo.Service
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Inventory.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon
#Region "Methods"

    ''' <summary>
    ''' Returns False early if the order's box sum cannot be read into an Integer. Values of zero or
    ''' less in CustomerLabelsQuantity and CustomerShippingLabelTypeId mean "use the customer's
    ''' setting". A LabelType of -1 picks each box's template from its own label type, and any other
    ''' value forces that template. IsCopy makes the template path use the whole template for every
    ''' box instead of alternating halves. drWorkOrder is reassigned inside the template loop when
    ''' dtBoxes has a ProductionWorkOrderLineId column.
    ''' </summary>
    Function PrintShippingLabelsFromPrinterModel(CompanyId As Integer, ServerPath As String, PrinterName As String, drWorkOrder As DataRow, dtBoxes As DataTable, PrinterModelId As Integer, LabelType As Integer, Optional CustomerLabelsQuantity As Integer = 0, Optional CustomerShippingLabelTypeId As Integer = -1, Optional IsCopy As Boolean = False) As Boolean
        Dim CompanyName As String
        Dim CompanyTollFree As String
        Dim CompanyAddress As String
        Dim CompanyCity As String
        Dim CompanyState As String
        Dim CompanyZip As String
        Dim dtCompany As New DataTable
        ' The connection is never opened here, because SqlDataAdapter.Fill opens a closed
        ' connection for the query and closes it again afterwards.
        Dim sqlCon As New SqlConnection(_ConnectionString)
        Dim sqlDA As SqlDataAdapter
        Dim sqlStr As String
        Dim Customer As String, CustomerPhone As String, CustomerAddress As String, CustomerCity As String, CustomerState As String, CustomerZipCode As String

        Dim dmCustomers As New DataManagerCustomers(Me._ConnectionString)
        Dim ShippingLabelTypeId As Integer
        Dim dmPrinting As New DataManagerPrinting(Me._ConnectionString)

        If (CustomerShippingLabelTypeId <= 0) Then
            ' The customer's configured label type drives the template lookup, the choice between
            ' the two script layouts and the type-specific date lines below.
            ShippingLabelTypeId = dmCustomers.GetShippingLabelTypeId(drWorkOrder("CustomerId"))
        Else
            ShippingLabelTypeId = CustomerShippingLabelTypeId
        End If

        Dim dmSales As New DataManagerSales(Me._ConnectionString)
        Dim orderShippingMode As ShippingMode
        Dim orderInvoicingMode As InvoicingMode
        Dim orderLabelPrintingMode As LabelPrintingMode
        ' The three modes are returned through ByRef arguments. Only the label printing mode is
        ' read later, and it decides whether address and PO data come from the order customer or
        ' from each box row.
        dmSales.GetOrderModesByLineId(drWorkOrder.Item("LineId"), orderShippingMode, orderInvoicingMode, orderLabelPrintingMode)


        Dim dtBoxesCount As New DataTable
        ' SUM returns one row even when the order has no lines, but the value is NULL in that
        ' case.
        sqlStr = "SELECT SUM(Boxes) AS Boxes FROM tblOrderLines WHERE OrderId = @OrderId"
        Dim sdaBoxesCount As New SqlDataAdapter(sqlStr, sqlCon)
        sdaBoxesCount.SelectCommand.Parameters.AddWithValue("@OrderId", drWorkOrder("OrderId"))
        sdaBoxesCount.Fill(dtBoxesCount)
        Dim OrderBoxes As Integer

        ' A NULL sum cannot convert to Integer, so an order with no line boxes makes the method
        ' print nothing and return False.
        Try
            OrderBoxes = dtBoxesCount.Rows(0).Item("Boxes")
        Catch
            Return False
        End Try

        sqlStr = "SELECT * FROM tblCompanies WHERE CompanyId = @CompanyId"
        sqlDA = New SqlDataAdapter(sqlStr, sqlCon)
        sqlDA.SelectCommand.Parameters.AddWithValue("@CompanyId", CompanyId)

        ' Clear empties only the rows, so when the table is reused for the customer query, Rows(0)
        ' is the customer row. Both queries assume a matching row exists, and Rows(0) throws if it
        ' does not.
        dtCompany.Clear()
        sqlDA.Fill(dtCompany)

        Dim dmCompany As New DataManagerCompanies(Me._ConnectionString)
        Dim PrintFile As String = PrinterName

        ' ******** DATE COMPANY INFO ********       
        CompanyName = dtCompany.Rows(0).Item("Name").ToString.Trim.ToUpper
        CompanyTollFree = dtCompany.Rows(0).Item("TollFreeNumber").ToString.Trim
        CompanyAddress = dtCompany.Rows(0).Item("Address").ToString.Trim
        CompanyCity = dtCompany.Rows(0).Item("City").ToString.Trim
        CompanyState = dtCompany.Rows(0).Item("State").ToString.Trim
        CompanyZip = dtCompany.Rows(0).Item("ZipCode").ToString.Trim

        ' ' ******** DATE COMPANY INFO ********
        Dim LabelsQuantity As Integer = 1

        If (CustomerLabelsQuantity <= 0) Then
            ' The copy count applies to every box: each box's finished script is appended to
            ' itself until it appears this many times.
            LabelsQuantity = dmCustomers.GetShippingLabelsQuantity(drWorkOrder("CustomerId"))
        Else
            LabelsQuantity = CustomerLabelsQuantity
        End If

        '   ********Getting Customer Info********
        sqlStr = "SELECT * FROM qryCustomers WHERE CustomerId = @CustomerId"
        sqlDA = New SqlDataAdapter(sqlStr, sqlCon)
        sqlDA.SelectCommand.Parameters.AddWithValue("@CustomerId", drWorkOrder("CustomerId"))
        dtCompany.Clear()
        ' dtCompany is reused for the customer row, so the company values must already be copied
        ' into locals before this Fill.
        sqlDA.Fill(dtCompany)

        Customer = dtCompany.Rows(0).Item("Name").ToString.Trim.ToUpper

        If (Not IsDBNull(dtCompany.Rows(0).Item("Phone"))) Then
            CustomerPhone = dtCompany.Rows(0).Item("Phone").ToString.Trim
        Else
            CustomerPhone = ""
        End If

        If (Not IsDBNull(dtCompany.Rows(0).Item("Address"))) Then
            CustomerAddress = dtCompany.Rows(0).Item("Address").ToString.Trim
        Else
            CustomerAddress = ""
        End If

        If (Not IsDBNull(dtCompany.Rows(0).Item("City"))) Then
            CustomerCity = dtCompany.Rows(0).Item("City").ToString.Trim
        Else
            CustomerCity = ""
        End If

        If (Not IsDBNull(dtCompany.Rows(0).Item("State"))) Then
            CustomerState = dtCompany.Rows(0).Item("State").ToString.Trim
        Else
            CustomerState = ""
        End If

        If (Not IsDBNull(dtCompany.Rows(0).Item("ZipCode"))) Then
            CustomerZipCode = dtCompany.Rows(0).Item("ZipCode").ToString.Trim
        Else
            CustomerZipCode = ""
        End If

        '   ********Getting Customer Info********

        sqlCon.Close()
        ' The adapters and connection are released before the loops. Queries made later go through
        ' other data managers.
        sqlDA.Dispose()
        sqlCon.Dispose()

        Dim NumBoxes As Integer = drWorkOrder("Boxes")
        ' A box-level value replaces the work-order value unless it is NULL, empty or "-". The
        ' same rule applies to the pull date and the retail price.
        Dim UPCNumber As String = If(drWorkOrder("UPCBox") Is DBNull.Value, CStr(drWorkOrder("UPC")).Trim(), If(CStr(drWorkOrder("UPCBox")).Trim() = "" Or CStr(drWorkOrder("UPCBox")).Trim() = "-", CStr(drWorkOrder("UPC")).Trim(), CStr(drWorkOrder("UPCBox")).Trim()))
        Dim PullDate As String = If(drWorkOrder("PullDateBox") Is DBNull.Value, CStr(drWorkOrder("PullDate")).Trim(), If(CStr(drWorkOrder("PullDateBox")).Trim() = "" Or CStr(drWorkOrder("PullDateBox")).Trim() = "-", CStr(drWorkOrder("PullDate")).Trim(), CStr(drWorkOrder("PullDateBox")).Trim()))
        Dim RetailPrice As String = If(drWorkOrder("RetailPriceBox") Is DBNull.Value, CStr(drWorkOrder("RetailPrice")).Trim(), If(CStr(drWorkOrder("RetailPriceBox")).Trim() = "" Or CStr(drWorkOrder("RetailPriceBox")).Trim() = "-", CStr(drWorkOrder("RetailPrice")).Trim(), CStr(drWorkOrder("RetailPriceBox")).Trim()))
        ' Only the first "¦"-separated segment is printed, so "012345678905¦X" becomes
        ' "012345678905".
        If UPCNumber.IndexOf("¦") >= 0 Then
            Dim sUPC As String() = UPCNumber.Split("¦")
            UPCNumber = sUPC(0)
        End If
        If RetailPrice.IndexOf("¦") >= 0 Then
            Dim sRetailPrice As String() = RetailPrice.Split("¦")
            RetailPrice = sRetailPrice(0)
        End If
        If PullDate.IndexOf("¦") >= 0 Then
            Dim sPullDate As String() = PullDate.Split("¦")
            PullDate = sPullDate(0)
        End If

        Dim DO_CarrierBoxCode As String
        Dim DO_CustomerCarrierAccount As String

        ' The carrier code and customer account are looked up only for this one carrier. The
        ' per-box barcode built from them is the only place they are used.
        If CStr(drWorkOrder("Carrier")).Trim() = "ARMELLINI" Then
            Dim dmc As DataManagerCarriers = New DataManagerCarriers(Me._ConnectionString)
            DO_CarrierBoxCode = dmc.GetCarrierBoxCode(CompanyId, CStr(drWorkOrder("BoxCode")).Trim())
            DO_CustomerCarrierAccount = dmc.GetCustomerAccount(drWorkOrder("CustomerId"), drWorkOrder("CarrierId"))
        End If


        ' BoxIdArray holds the box ids in row order for GetShippingLabelPrinterScript, which is
        ' used when no template exists.
        Dim BoxIdArray As Integer() = New Integer(dtBoxes.Rows.Count - 1) {}
        Dim StrScript As String = ""
        Dim StrScriptAll As String = ""
        Dim strArmelliniBarCode As String = ""

        Dim i As Integer = 0
        Dim BoxId As Integer
        Dim drBox As DataRow
        ' The first pass writes a fixed command script for each box. This script is kept only when
        ' no template is found for the printer model and label type.
        For Each drBox In dtBoxes.Rows
            BoxId = drBox("BoxId")
            BoxIdArray(i) = drBox("BoxId")
            i += 1
            Dim ponumber As String = ""
            ' EVALUATING IF DATASOURCE IS TO PRINT a location label FOR  CUSTOMER SHIPPING LABEL
            If (orderLabelPrintingMode = LabelPrintingMode.PerLocation) Then
                ' validate customer ========
                If (Not IsDBNull(drBox("Customer"))) Then
                    Customer = drBox("Customer").ToString.Trim.ToUpper
                Else
                    Customer = ""
                End If

                If (Not IsDBNull(drBox("Phone"))) Then
                    CustomerPhone = drBox("Phone").ToString.Trim
                Else
                    CustomerPhone = ""
                End If

                If (Not IsDBNull(drBox("Address"))) Then
                    CustomerAddress = drBox("Address").ToString.Trim
                Else
                    CustomerAddress = ""
                End If

                If (Not IsDBNull(drBox("City"))) Then
                    CustomerCity = drBox("City").ToString.Trim
                Else
                    CustomerCity = ""
                End If

                If (Not IsDBNull(drBox("State"))) Then
                    CustomerState = drBox("State").ToString.Trim
                Else
                    CustomerState = ""
                End If

                If (Not IsDBNull(drBox("ZipCode"))) Then
                    CustomerZipCode = drBox("ZipCode").ToString.Trim
                Else
                    CustomerZipCode = ""
                End If
                ' validate customer ========
                Dim drHeader As DataRow = dmSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drBox("CustomerId"))
                ponumber = drHeader("PONumber").ToString.Trim
            Else
                ponumber = CStr(drWorkOrder("PONumber")).Trim()
            End If

            StrScript = ChrW(2) & "Kf0040"
            StrScript = StrScript & ChrW(2) & "L"

            ' Line boxes and order boxes are padded to four digits each, so 3 and 12 print as
            ' "0003/0012".
            StrScript = StrScript & "D11" & vbCr &
                                          "1911S000120025800450045" & Format(drWorkOrder("LineBoxes"), "#0000") & "/" & Format(OrderBoxes, "#0000") & vbCr
            ' Box ids are padded to ten digits, so 4521 becomes "0000004521".
            StrScript = StrScript & "1D6303001380245" & Format(BoxId, "#0000000000") & vbCr

            ' Label type 8 uses its own layout with employee, description and slot fields. Every
            ' other type prints the box id twice, followed by the employee and a six-digit invoice
            ' id.
            If (ShippingLabelTypeId <> 8) Then
                StrScript = StrScript &
                                   "1D6302300000230" & Format(BoxId, "#0000000000") & vbCr &
                                   "1D6302300000030" & Format(BoxId, "#0000000000") & vbCr

                If (Not IsDBNull(drWorkOrder("Employee"))) Then
                    StrScript = StrScript &
                                      "1911S000031023000270025" & CStr(drWorkOrder("Employee")).Trim() & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr &
                                      "1911S000031003000270025" & CStr(drWorkOrder("Employee")).Trim() & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                Else
                    StrScript = StrScript &
                                      "1911S000031023000270025 - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr &
                                      "1911S000031003000270025 - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                End If
            Else


                If (Not IsDBNull(drWorkOrder("Employee"))) Then
                    ' The employee name is cut to 16 characters, and "-" is printed when no
                    ' employee is set.
                    StrScript = StrScript & "1911S000035032000240020" & Left(CStr(drWorkOrder("Employee")).Trim(), 16) & vbCr
                    StrScript = StrScript & "1911S000035012000240020" & Left(CStr(drWorkOrder("Employee")).Trim(), 16) & vbCr

                Else
                    StrScript = StrScript & "1911S000035032000240020" & "-" & vbCr
                    StrScript = StrScript & "1911S000035012000240020" & "-" & vbCr
                End If

                StrScript = StrScript & "1D6302300000205" & Format(BoxId, "#0000000000") & vbCr
                StrScript = StrScript & "1D6302300000005" & Format(BoxId, "#0000000000") & vbCr
                'DESCRIPCION
                StrScript = StrScript & "1911S000031020500320025" & Left(CStr(drWorkOrder("Name")).Trim(), 14) &
                 " [" & CStr(drWorkOrder("BoxCode")).Trim() & "]" & vbCr
                StrScript = StrScript & "1911S000031000500320025" & Left(CStr(drWorkOrder("Name")).Trim(), 14) &
                            " [" & CStr(drWorkOrder("BoxCode")).Trim() & "]" & vbCr

                ' A NULL slot makes CStr throw. The empty Catch then skips only the two slot
                ' lines.
                Try
                    StrScript = StrScript & "1911S000005013000500040" & Left(CStr(drWorkOrder("Slot")).Trim(), 5) & vbCr
                    StrScript = StrScript & "1911S000005033000500040" & Left(CStr(drWorkOrder("Slot")).Trim(), 5) & vbCr
                Catch ex As Exception

                End Try
            End If

            If (CStr(drWorkOrder("Carrier")).Trim() = "ARMELLINI") Then

                Dim CompanyCode As String = "BBQCO"

                Try
                    ' AppSettings returns Nothing for a missing key without throwing, which is why
                    ' the Nothing check below is needed in addition to the Catch.
                    CompanyCode = System.Configuration.ConfigurationManager.AppSettings("ArmelliniCode")
                Catch ex As Exception
                    CompanyCode = "BBQCO"
                End Try

                If CompanyCode Is Nothing Then
                    CompanyCode = "BBQCO"
                End If

                ' The account is padded with spaces to 7 characters and the carrier box code to 3.
                ' A placeholder holds the spot for the box id, which is filled in for each box. A
                ' value longer than its width makes Space throw.
                strArmelliniBarCode = CompanyCode & DO_CustomerCarrierAccount & Space(7 - DO_CustomerCarrierAccount.Length) & "<ArmelliniBoxId>" & DO_CarrierBoxCode & Space(3 - DO_CarrierBoxCode.Length) & "FLOWE" & vbCr

            End If
            ' strArmelliniBarCode keeps its value after the loop, and the template pass uses it
            ' again for the <ArmelliniBarCode> placeholder.
            If Not String.IsNullOrEmpty(strArmelliniBarCode) Then
                ' The box id is padded to at least six digits and then cut to its last six, so
                ' 4521 becomes "004521" and 12345678 becomes "345678".
                Dim ArmelliniBoxId As String = BoxId.ToString("#000000")
                ArmelliniBoxId = Microsoft.VisualBasic.Right(ArmelliniBoxId, 6)
                StrScript = StrScript & "1E2205000580055" & strArmelliniBarCode.Replace("<ArmelliniBoxId>", ArmelliniBoxId)

            End If

            StrScript = StrScript & "1X1100001160005l03930002" & vbCr &
                                     "1X1100003190268l00020015" & vbCr &
                                     "1X1100001180208l00020066" & vbCr &
                                     "1X1100003170005l03930002" & vbCr &
                                     "1X1100002780208l01900002" & vbCr &
                                     "1X1100002550208l00020024" & vbCr &
                                     "1X1100001830005l03930072" & vbCr

            ' The chain-tag barcode and the product name line appear only when a UPC is present.
            If (UPCNumber <> "-" And UPCNumber <> "") Then

                ' Cutting the UPC number to the maximum number of int digits in order to remove the checksum digit for the chain tag
                Dim ChainTagUPC As String = Microsoft.VisualBasic.Left(UPCNumber, 11)
                StrScript = StrScript & "1B2203501200019" & ChainTagUPC & vbCr


                StrScript = StrScript & "1911S000167000500370020" & Microsoft.VisualBasic.Left(CStr(drWorkOrder("Name")), 28) & vbCr

            End If

            'DESCRIPTION
            If (IsDBNull(drWorkOrder("Slot")) = False) Then
                'max lenght for slot is 11
                Dim slotdigit As String
                ' The slot is cut to 11 characters and padded with spaces to 11, so "A12" prints
                ' as "A12" followed by eight spaces.
                If CStr(drWorkOrder("Slot")).Trim.Length > 11 Then
                    slotdigit = Microsoft.VisualBasic.Left(CStr(drWorkOrder("Slot")).Trim(), 11)
                Else
                    slotdigit = CStr(drWorkOrder("Slot")).Trim()
                End If
                StrScript = StrScript & "1911S000190001001600146" & slotdigit & Space(11 - slotdigit.Length) & vbCr
            Else
                ' With no slot, the first 15 characters of the product name are printed in a
                ' different field, followed by 11 spaces.
                StrScript = StrScript & "1911S000200001001100090" & Left(CStr(drWorkOrder("Name")), 15) & Space(11) & vbCr
            End If


            If (PullDate <> "-" And PullDate <> "") Then
                ' Label type 6 uses a different caption and removes the literal "Display Until"
                ' text from the pull date value.
                If (ShippingLabelTypeId = 6) Then
                    StrScript = StrScript & "1911S000170015000260027DISP UNTIL" & vbCr
                    StrScript = StrScript & "1911S000159015000270027" & PullDate.Replace("Display Until", "") & vbCr
                Else
                    StrScript = StrScript & "1911S000170015000260027PULL DATE" & vbCr
                    StrScript = StrScript & "1911S000159015000270027" & PullDate & vbCr
                End If

            End If
            If (RetailPrice <> "-" And RetailPrice <> "") Then

                StrScript = StrScript & "1911S000147015000270030S.R.P." & vbCr
                StrScript = StrScript & "1911S000136015000270030" & RetailPrice & vbCr
            End If

            StrScript = StrScript & "1911S000120015000380035" & CStr(drWorkOrder("BoxCode")).Trim() & " " & CStr(drWorkOrder("Pack")) & vbCr

            StrScript = StrScript & "1911S000045000500270025" & CStr(drWorkOrder("Carrier")).Trim() & "" & vbCr
            ' Each label type adds its own date line from DueDate. Type 1 adds 9 days, type 3 adds
            ' 2 days, and type 2 adds 5 days for products 1 and 2 or 7 days for others, printed as
            ' day then month. Types 4 and 5 print the pull date, and type 0 prints only the day of
            ' the month. Other types add no line.
            If (ShippingLabelTypeId = 1) Then
                StrScript = StrScript & "1911S000045004500450040DISPLAY UNTIL DATE - " & Format(CDate(drWorkOrder("DueDate")).AddDays(9), "MM/dd/yy") & vbCr
            ElseIf (ShippingLabelTypeId = 3) Then
                StrScript = StrScript & "1911S000045022000260027WAREHOUSE ARRIVAL - " & Format(CDate(drWorkOrder("DueDate")).AddDays(2), "MM/dd/yy") & vbCr
            ElseIf (ShippingLabelTypeId = 2) Then
                If (drWorkOrder("ProductId") = 1 Or drWorkOrder("ProductId") = 2) Then
                    StrScript = StrScript & "1911S000043035000450040" & Format(CDate(drWorkOrder("DueDate")).AddDays(5), "ddMM") & vbCr
                Else
                    StrScript = StrScript & "1911S000043035000450040" & Format(CDate(drWorkOrder("DueDate")).AddDays(7), "ddMM") & vbCr
                End If
            ElseIf (ShippingLabelTypeId = 4 Or ShippingLabelTypeId = 5) Then
                StrScript = StrScript & "1911S000043015000450040" & PullDate & vbCr
            ElseIf (ShippingLabelTypeId = 0) Then
                StrScript = StrScript & "1911S000045019500270025" & Day(CDate(drWorkOrder("DueDate"))).ToString() & vbCr
            End If

            StrScript = StrScript & "1911S000258026000450048" & ponumber & vbCr
            StrScript = StrScript & "1911S000258021500450040" & "PO#" & vbCr


            StrScript = StrScript & "1911S000320027500300030" & Format(drWorkOrder("InvoiceId"), "#000000") & "" & vbCr 'INVOICE ID
            ' The company name and toll-free number are printed on every label, whatever the
            ' printing mode.
            StrScript = StrScript & "1911S000320000500300030" & CompanyName & "  " & CompanyTollFree & vbCr       'FULLFILMENT

            StrScript = StrScript & "1911S000290000500700058" & Customer.Trim & vbCr
            StrScript = StrScript & "1911S000273000500370028" & CustomerAddress.Trim & vbCr
            StrScript = StrScript & "1911S000257000500370028" & CustomerCity.Trim() & ", " & CustomerState.Trim() & " " & CustomerZipCode.Trim() & vbCr

            ' The "E" line closes one label block. Type 5 adds a second block below it with the
            ' retail price and the box id.
            StrScript = StrScript & "E" & vbCr

            If (ShippingLabelTypeId = 5) Then
                If RetailPrice <> "" Then
                    StrScript = StrScript & ChrW(2) & "Kf0040"
                    StrScript = StrScript & ChrW(2) & "L"
                    StrScript = StrScript & "D11" & vbCr
                    StrScript = StrScript & "1911S000190008002000200" & RetailPrice & vbCr
                    StrScript = StrScript & "1D6301000500030" & Format(BoxId, "#0000000000") & vbCr
                    StrScript = StrScript & "E" & vbCr
                End If
            End If

            ' The copies are appended to this box's script, so a quantity of 3 repeats the whole
            ' block, including any type 5 extra block, three times.
            If LabelsQuantity > 1 Then
                Dim SingleLabel As String = StrScript
                For copyNumber As Integer = 2 To LabelsQuantity
                    StrScript = StrScript & SingleLabel
                Next
            End If

            StrScriptAll = StrScriptAll & StrScript
        Next

        ' The rotation label type replaces the customer type in the template pass for boxes whose
        ' InventoryTypeId is 1.
        Dim RotationLabelType As Integer = GetRotationLabel()
        ' A template that is not empty selects the template path. An empty one keeps the fixed
        ' script, which is replaced only for label types 7 and 9.
        Dim LabelTemplate As String = dmPrinting.GetShippingLabelTemplate(PrinterModelId, ShippingLabelTypeId)
        Dim boxInfo As BoxLabeInfo

        boxInfo.CompanyAddress.Name = CompanyName
        boxInfo.CompanyAddress.Street = CompanyAddress
        boxInfo.CompanyAddress.City = CompanyCity
        boxInfo.CompanyAddress.State = CompanyState
        boxInfo.CompanyAddress.ZipCode = CompanyZip
        boxInfo.CompanyAddress.TollFree = CompanyTollFree

        boxInfo.ShippingAddress.Name = Customer
        boxInfo.ShippingAddress.Street = CustomerAddress
        boxInfo.ShippingAddress.City = CustomerCity
        boxInfo.ShippingAddress.State = CustomerState
        boxInfo.ShippingAddress.ZipCode = CustomerZipCode
        boxInfo.ShippingAddress.Phone = CustomerPhone

        boxInfo.UPC.ProductName = CStr(drWorkOrder("Name")).Trim()
        boxInfo.UPC.UPCNumber = UPCNumber.Trim()
        boxInfo.UPC.PullDate = PullDate.Trim()
        boxInfo.UPC.RetailPrice = RetailPrice.Trim()
        ' When the line has no UPC comments, the configured UpcProductSourceText is used instead,
        ' and that value becomes empty if reading the setting fails.
        boxInfo.UPC.UPCComments = GetUPCComments(CInt(drWorkOrder("LineId")))

        Dim UpcProductSourceText As String
        Try
            UpcProductSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UpcProductSourceText = ""
        End Try

        If String.IsNullOrEmpty(boxInfo.UPC.UPCComments) Then
            boxInfo.UPC.UPCComments = UpcProductSourceText
        End If

        boxInfo.Carrier.Name = CStr(drWorkOrder("Carrier")).Trim()
        boxInfo.Carrier.Id = CInt(drWorkOrder("CarrierId"))
        boxInfo.Customer.Name = Customer.Trim()
        boxInfo.Customer.Id = CInt(drWorkOrder("CustomerId"))

        ' A NULL slot throws at CStr, which leaves SlotNumber and SscNumber unset. The Catch keeps
        ' the failure from stopping the print.
        Try
            boxInfo.SlotNumber = CStr(drWorkOrder("Slot")).Trim()
            boxInfo.SscNumber = GetSscNumber(CStr(drWorkOrder("Slot")).Trim()).ToString().Trim()
        Catch ex As Exception

        End Try

        boxInfo.ProductName = CStr(drWorkOrder("Name")).Trim()
        boxInfo.PONumber = CStr(drWorkOrder("PONumber")).Trim()
        boxInfo.OrderId = CInt(drWorkOrder("InvoiceId"))
        boxInfo.DueDate = CDate(drWorkOrder("DueDate"))
        boxInfo.Pack = CInt(drWorkOrder("Pack"))
        boxInfo.BoxCode = CStr(drWorkOrder("BoxCode")).Trim()

        If Not IsDBNull(drWorkOrder("Employee")) Then
            boxInfo.Employee = CStr(drWorkOrder("Employee")).Trim()
        Else
            boxInfo.Employee = "-"
        End If

        boxInfo.OrderBoxes = OrderBoxes
        boxInfo.LineBoxes = CInt(drWorkOrder("LineBoxes"))

        If Not IsDBNull(drWorkOrder("VendorCode")) Then
            boxInfo.VendorCode = drWorkOrder("VendorCode").ToString().Trim()
        Else
            boxInfo.VendorCode = ""
        End If

        If Not IsDBNull(drWorkOrder("ExternalSequenceNumber")) Then
            ' The column must hold integer text. Any other text makes Integer.Parse throw, and the
            ' method then fails.
            boxInfo.ExternalSequenceNumber = Integer.Parse(CStr(drWorkOrder("ExternalSequenceNumber")))
        Else
            boxInfo.ExternalSequenceNumber = 0
        End If

        If Not IsDBNull(drWorkOrder("IntegrationCode")) Then
            boxInfo.IntegrationCode = drWorkOrder("IntegrationCode").ToString().Trim()
        Else
            boxInfo.IntegrationCode = ""
        End If

        If Not IsDBNull(drWorkOrder("OrderLineComments")) Then
            boxInfo.OrderLineComments = drWorkOrder("OrderLineComments").ToString().Trim()
        Else
            boxInfo.OrderLineComments = ""
        End If
        ' The work-order employee is taken from the last box row.
        If drBox IsNot Nothing Then boxInfo.WOEmployee = drBox("WOEmployee").ToString()

        Dim resp As Boolean = False

        If LabelTemplate <> "" Then
            resp = False

            ' In by-order mode, the shipping address and PO number come from the order customer
            ' and are filled in once. Per-location mode fills them for each box inside the
            ' template loop.
            If orderLabelPrintingMode = LabelPrintingMode.ByOrder Then
                LabelTemplate = LabelTemplate.Replace("<Customer>", boxInfo.Customer.Name)
                LabelTemplate = LabelTemplate.Replace("<ShippingStreet>", boxInfo.ShippingAddress.Street)
                LabelTemplate = LabelTemplate.Replace("<ShippingCity>", boxInfo.ShippingAddress.City)
                LabelTemplate = LabelTemplate.Replace("<ShippingState>", boxInfo.ShippingAddress.State)
                LabelTemplate = LabelTemplate.Replace("<ShippingZipCode>", boxInfo.ShippingAddress.ZipCode)
                LabelTemplate = LabelTemplate.Replace("<PONumber>", boxInfo.PONumber)
            End If

            LabelTemplate = LabelTemplate.Replace("<Company>", boxInfo.CompanyAddress.Name)
            LabelTemplate = LabelTemplate.Replace("<CompanyTollFree>", boxInfo.CompanyAddress.TollFree)
            LabelTemplate = LabelTemplate.Replace("<CompanyStreet>", boxInfo.CompanyAddress.Street)
            LabelTemplate = LabelTemplate.Replace("<CompanyCity>", boxInfo.CompanyAddress.City)
            LabelTemplate = LabelTemplate.Replace("<CompanyState>", boxInfo.CompanyAddress.State)
            LabelTemplate = LabelTemplate.Replace("<CompanyZipCode>", boxInfo.CompanyAddress.ZipCode)
            ' The order id is padded to six digits, so 123 becomes "000123".
            LabelTemplate = LabelTemplate.Replace("<Order>", Format(boxInfo.OrderId, "#000000"))
            LabelTemplate = LabelTemplate.Replace("<Slot>", boxInfo.SlotNumber)
            LabelTemplate = LabelTemplate.Replace("<SscNumber>", boxInfo.SscNumber)
            LabelTemplate = LabelTemplate.Replace("<Product>", boxInfo.ProductName)

            ' When the last box row has a LabelId, it fills the <LineBoxes> placeholder in place
            ' of the line's box count.
            If drBox Is Nothing OrElse drBox.IsNull("LabelId") Then
                LabelTemplate = LabelTemplate.Replace("<LineBoxes>", Format(boxInfo.LineBoxes, "#0000"))
            Else
                LabelTemplate = LabelTemplate.Replace("<LineBoxes>", Format(CInt(drBox("LabelId").ToString()), "#0000"))
            End If

            LabelTemplate = LabelTemplate.Replace("<OrderBoxes>", Format(boxInfo.OrderBoxes, "#0000"))
            LabelTemplate = LabelTemplate.Replace("<BoxCode>", boxInfo.BoxCode)
            LabelTemplate = LabelTemplate.Replace("<Pack>", boxInfo.Pack.ToString())
            LabelTemplate = LabelTemplate.Replace("<Employee>", boxInfo.Employee)
            LabelTemplate = LabelTemplate.Replace("<Carrier>", boxInfo.Carrier.Name)
            LabelTemplate = LabelTemplate.Replace("<DueDay>", boxInfo.DueDate.Day.ToString())
            LabelTemplate = LabelTemplate.Replace("<PullDate>", boxInfo.UPC.PullDate)
            LabelTemplate = LabelTemplate.Replace("<UPC>", boxInfo.UPC.UPCNumber)
            LabelTemplate = LabelTemplate.Replace("<RetailPrice>", boxInfo.UPC.RetailPrice)
            LabelTemplate = LabelTemplate.Replace("<DueDate>", boxInfo.DueDate.ToString("MM/dd/yyyy"))

            ' Vendor codes longer than four characters are cut to four, so "ABCDE" becomes "ABCD".
            Dim VendorCodeText As String = If(boxInfo.VendorCode.Trim().Length > 4, boxInfo.VendorCode.Substring(0, 4), boxInfo.VendorCode.Trim())
            LabelTemplate = LabelTemplate.Replace("<VendorCode>", VendorCodeText)
            ' The sequence number is padded to two digits, so 7 becomes "07".
            LabelTemplate = LabelTemplate.Replace("<ExternalSequenceNumber>", boxInfo.ExternalSequenceNumber.ToString("#00"))
            LabelTemplate = LabelTemplate.Replace("<OrderLineComments>", boxInfo.OrderLineComments.Trim())
            LabelTemplate = LabelTemplate.Replace("<UPCComments>", boxInfo.UPC.UPCComments)
            LabelTemplate = LabelTemplate.Replace("<IntegrationCode>", boxInfo.IntegrationCode)
            LabelTemplate = LabelTemplate.Replace("<ProductionWorkOrderId>", boxInfo.ProductionWorkOrderId)
            LabelTemplate = LabelTemplate.Replace("<WOEmployee>", boxInfo.WOEmployee)

            ' The fixed script from the first pass is discarded here, so only the template output
            ' is printed.
            StrScript = ""
            StrScriptAll = ""

            Dim dtSubLines As DataTable
            Dim dmHardgoods As New DataManagerHardgoods(Me._ConnectionString)
            ' The container integration code comes from the hardgood list of the work order's
            ' recipe.
            boxInfo.IntegrationCodeContainer = dmHardgoods.GetHardgoodIntegrationCode(CInt(drWorkOrder("RecipeId").ToString()), DataManagerHardgoods.HardgoodTypes.Container)
            LabelTemplate = LabelTemplate.Replace("<IntegrationCodeContainer>", boxInfo.IntegrationCodeContainer)

            Dim drSubLines As DataRow()
            Dim CurrentLineId As Integer = -1
            Dim MaxDiffLabelPerRow As Integer
            Dim LabelPart As String
            Dim LabelParts As String()
            Dim LabelIndex As Integer = 0
            ' The customer's label type is saved so that each box can start from it again after a
            ' rotation override on an earlier box.
            Dim CustomerLabelTypeId As Integer = ShippingLabelTypeId

            For Each drBox In dtBoxes.Rows
                ShippingLabelTypeId = CustomerLabelTypeId
                If Not IsDBNull(drBox("InventoryTypeId")) Then
                    If drBox("InventoryTypeId") = 1 Then
                        ' RotationLabelType is an Integer, so this check is always true. Inventory
                        ' type 1 therefore switches the label type for this box.
                        If Not IsDBNull(RotationLabelType) Then
                            ShippingLabelTypeId = RotationLabelType
                        End If
                    End If
                End If

                ' When boxes carry production work order lines, the work order row is reloaded on
                ' the first box and whenever LineId changes. Boxes should therefore be grouped by
                ' line, or the same line is fetched again.
                If dtBoxes.Columns.Contains("ProductionWorkOrderLineId") Then
                    If CurrentLineId = -1 Then
                        drWorkOrder = GetProductionWorkOrderLine(CInt(drBox("ProductionWorkOrderLineId").ToString())).Rows(0)
                        CurrentLineId = CInt(drBox("LineId").ToString())
                    End If

                    If CurrentLineId <> CInt(drBox("LineId").ToString()) Then
                        drWorkOrder = GetProductionWorkOrderLine(CInt(drBox("ProductionWorkOrderLineId").ToString())).Rows(0)
                        CurrentLineId = CInt(drBox("LineId").ToString())
                    End If
                End If

                ' Each box fetches a fresh template, so its placeholders are filled only by the
                ' replacements below or inside AddComplementaryText.
                If LabelType = -1 Then
                    LabelTemplate = dmPrinting.GetShippingLabelTemplate(PrinterModelId, ShippingLabelTypeId)
                    MaxDiffLabelPerRow = CInt(GetMaxDiffLabelPerRow(ShippingLabelTypeId))
                Else
                    LabelTemplate = dmPrinting.GetShippingLabelTemplate(PrinterModelId, LabelType)
                    MaxDiffLabelPerRow = CInt(GetMaxDiffLabelPerRow(LabelType))
                End If

                BoxId = CInt(drBox("BoxId"))

                ' A maximum above 1 means the template holds more than one label per row, split at
                ' <endoflabel>.
                If MaxDiffLabelPerRow.ToString() IsNot Nothing AndAlso MaxDiffLabelPerRow > 1 Then
                    If Not IsCopy Then
                        LabelPart = LabelTemplate.Replace("<endoflabel>", "?")
                        LabelParts = LabelPart.Split("?"c)

                        ' Boxes alternate between the first and second part of the template by
                        ' even or odd index. If the last box falls on an even index, ^XZ is
                        ' appended so that a lone first half still closes the format.
                        If LabelIndex Mod 2 = 0 And Not IsCopy Then
                            LabelPart = LabelParts(0)
                            If LabelIndex = dtBoxes.Rows.Count - 1 Then
                                LabelPart = LabelPart & "^XZ"
                            End If
                        Else
                            LabelPart = LabelParts(1)
                        End If
                    Else
                        LabelPart = LabelTemplate
                    End If

                    ' AddComplementaryText receives the chosen part, the current work order row
                    ' and the shared boxInfo, and returns the text for this box. LabelIndex counts
                    ' only boxes that take this branch.
                    StrScriptAll = StrScriptAll & AddComplementaryText(drBox, drWorkOrder, LabelPart, StrScript, LabelsQuantity, strArmelliniBarCode, boxInfo, orderLabelPrintingMode, IsCopy)
                    LabelIndex += 1
                Else
                    StrScript = LabelTemplate.Replace("<BoxId>", Format(BoxId, "#0000000000"))
                    ' The sub-lines are taken from this box's own LineId.
                    dtSubLines = GetOrderLineSubLines(CInt(drBox("LineId")))

                    ' The sub-line match sets the ship method code and sub-line PO number. When
                    ' there is no sub-line or no match, both become empty, so values from an
                    ' earlier box are not carried over.
                    If dtSubLines.Rows.Count > 0 AndAlso Not IsDBNull(drBox("OrderSubLIneId")) Then
                        drSubLines = dtSubLines.Select("OrderSubLIneId =" & drBox("OrderSubLIneId").ToString())
                        If drSubLines.Length <> 0 Then
                            boxInfo.ShipMethodCode = CStr(drSubLines(0)("ShipMethodCode"))
                            boxInfo.PONumberSubLine = CStr(drSubLines(0)("PONumber"))
                        Else
                            boxInfo.ShipMethodCode = ""
                            boxInfo.PONumberSubLine = ""
                        End If
                    Else
                        boxInfo.ShipMethodCode = ""
                        boxInfo.PONumberSubLine = ""
                    End If

                    StrScript = StrScript.Replace("<ShipMethodCode>", boxInfo.ShipMethodCode.Trim())
                    StrScript = StrScript.Replace("<PONumberSubLine>", boxInfo.PONumberSubLine)

                    ' Per-location boxes overwrite the shared boxInfo address with their own. The
                    ' PO number comes from the store order header for this box's customer.
                    If orderLabelPrintingMode = LabelPrintingMode.PerLocation Then
                        If Not IsDBNull(drBox("Customer")) Then
                            boxInfo.Customer.Name = CStr(drBox("Customer")).Trim().ToUpper()
                        Else
                            boxInfo.Customer.Name = ""
                        End If

                        If Not IsDBNull(drBox("Phone")) Then
                            boxInfo.ShippingAddress.Phone = CStr(drBox("Phone")).Trim()
                        Else
                            boxInfo.ShippingAddress.Phone = ""
                        End If

                        If Not IsDBNull(drBox("Address")) Then
                            boxInfo.ShippingAddress.Street = CStr(drBox("Address")).Trim()
                        Else
                            boxInfo.ShippingAddress.Street = ""
                        End If

                        If Not IsDBNull(drBox("City")) Then
                            boxInfo.ShippingAddress.City = CStr(drBox("City")).Trim()
                        Else
                            boxInfo.ShippingAddress.City = ""
                        End If

                        If Not IsDBNull(drBox("State")) Then
                            boxInfo.ShippingAddress.State = CStr(drBox("State")).Trim()
                        Else
                            boxInfo.ShippingAddress.State = ""
                        End If

                        If Not IsDBNull(drBox("ZipCode")) Then
                            boxInfo.ShippingAddress.ZipCode = CStr(drBox("ZipCode")).Trim()
                        Else
                            boxInfo.ShippingAddress.ZipCode = ""
                        End If

                        StrScript = StrScript.Replace("<Customer>", boxInfo.Customer.Name)
                        StrScript = StrScript.Replace("<ShippingStreet>", boxInfo.ShippingAddress.Street)
                        StrScript = StrScript.Replace("<ShippingCity>", boxInfo.ShippingAddress.City)
                        StrScript = StrScript.Replace("<ShippingState>", boxInfo.ShippingAddress.State)
                        StrScript = StrScript.Replace("<ShippingZipCode>", boxInfo.ShippingAddress.ZipCode)
                        StrScript = StrScript.Replace("<PONumber>", dmSales.GetStoreOrderHeader(CInt(drWorkOrder("OrderId")), CInt(drBox("CustomerId")))("PONumber").ToString().Trim())
                    End If

                    If Not String.IsNullOrEmpty(strArmelliniBarCode) Then
                        Dim ArmelliniBoxId As String = BoxId.ToString("#000000")
                        ArmelliniBoxId = Microsoft.VisualBasic.Right(ArmelliniBoxId, 6)
                        StrScript = StrScript.Replace("<ArmelliniBarCode>", strArmelliniBarCode.Replace("<ArmelliniBoxId>", ArmelliniBoxId))
                    End If

                    ' The copies are appended the same way as in the first pass, so each box
                    ' appears LabelsQuantity times in a row.
                    If LabelsQuantity > 1 Then
                        Dim SingleLabel As String = StrScript
                        For copyNumber As Integer = 2 To LabelsQuantity
                            StrScript = StrScript & SingleLabel
                        Next
                    End If
                End If

                StrScriptAll = StrScriptAll & StrScript
            Next
        Else
            resp = False
            ' Only label types 7 and 9 build a script when no template exists. For those two
            ' types, the fixed first-pass script is replaced.
            If ShippingLabelTypeId = 7 Or ShippingLabelTypeId = 9 Then
                StrScriptAll = GetShippingLabelPrinterScript(ShippingLabelTypeId, boxInfo, BoxIdArray, vbCr, LabelsQuantity)
            End If
        End If

        resp = False

        ' An empty script skips PrintLabels and returns False.
        If StrScriptAll <> "" Then
            resp = PrintLabels(PrinterName, StrScriptAll)
        End If
        Return resp

    End Function

#End Region ' Shipping labels 

End Class
