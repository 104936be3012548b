' Builds the printer command text for an order's box shipping labels and returns it as one string.
' It first reads the order's total box count, the company row and the customer row, and picks
' per-box values such as the UPC, pull date and retail price. A first pass over dtBoxes writes a
' fixed-layout label for every box. A second pass then resolves each box's label type and looks up
' a template for the printer model. When a template is found, the fixed-layout text is discarded
' and the template's placeholders are filled instead. The method depends on helpers in the partial
' class and in other data managers for label types, templates, modes and sub-lines.
#Region "Imports"

Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Integration.Core

#End Region

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

    ''' <summary>
    ''' CustomerLabelsQuantity of 0 or less falls back to the customer's configured copy count, and
    ''' CustomerShippingLabelTypeId of 0 or less falls back to the customer's label type. LabelType
    ''' -1 lets each box's resolved type choose the template; any other value forces that template
    ''' type. IsCopy true keeps two-up templates whole instead of splitting them. The result can be
    ''' empty when the order's box total cannot be read.
    ''' </summary>
    Public Function PrintShippingLabelsStringFromPrinterModel(ByVal CompanyId As Integer, ByVal ServerPath As String, ByVal PrinterName As String, ByVal drWorkOrder As DataRow, ByVal dtBoxes As DataTable, ByVal PrinterModelId As Integer, ByVal LabelType As Integer, Optional ByVal CustomerLabelsQuantity As Integer = 0, Optional ByVal CustomerShippingLabelTypeId As Integer = -1, Optional ByVal IsCopy As Boolean = False) As String
        Dim dtCompany As New DataTable
        Dim CompanyShortName As String
        Dim CompanyOmitShippingLabelReference As Integer
        Dim CompanyTollFree As String
        Dim CompanyStreet As String
        Dim CompanyCity As String
        Dim CompanyState As String
        Dim AppPath As String
        Dim EmployeeName As String
        Dim CustomerName As String
        Dim CustomerPhone As String
        Dim CustomerEmail As String
        Dim CustomerAddress As String
        Dim CustomerCity As String
        Dim CustomerState As String
        Dim CustomerZipCode As String
        Dim LabelsQuantity As Integer
        ' The three queries below share this connection. SqlDataAdapter.Fill opens and closes it
        ' for each query, so it is never opened here explicitly.
        Dim cn As New Data.SqlClient.SqlConnection(ConnectionString)
        Dim cm As SqlClient.SqlDataAdapter
        Dim dm As DataManagerCustomers = New DataManagerCustomers(ConnectionString)
        Dim ShippingLabelTypeId As Integer
        Dim dmPrinting As New DataManagerPrinting(ConnectionString)
        Dim MaxDiffLabelPerRow As Integer
        Dim dmSales As New DataManagerSales(ConnectionString)
        ' Rotation label type, used in the second pass for boxes whose InventoryTypeId is 1.
        Dim RotationTypeId As Integer = GetRotationLabel()
        Dim ShippingMode As ShippingMode
        Dim InvoicingMode As InvoicingMode
        Dim LabelPrintingMode As LabelPrintingMode
        ' An explicit customer label type above zero wins. Otherwise the customer's stored type is
        ' read. This value drives the fixed-layout branches in the first pass.
        If CustomerShippingLabelTypeId > 0 Then
            ShippingLabelTypeId = CustomerShippingLabelTypeId
        Else
            ShippingLabelTypeId = dm.GetShippingLabelTypeId(drWorkOrder("CustomerId"))
        End If
        ' Fills ShippingMode, InvoicingMode and LabelPrintingMode from the order line through
        ' ByRef arguments. Only LabelPrintingMode is read later, to choose between customer-level
        ' and store-level (per box) addresses.
        dmSales.GetOrderModesByLineId(drWorkOrder("LineId"), ShippingMode, InvoicingMode, LabelPrintingMode)
        ' Total boxes across all lines of the order. The fixed layout prints it as the second
        ' number of "line boxes/total", and templates use it as <OrderBoxes>.
        Dim strSQL = "SELECT SUM(Boxes) AS Boxes FROM tblOrderLines WHERE OrderId = @OrderId"
        cm = New Data.SqlClient.SqlDataAdapter(strSQL, cn)
        cm.SelectCommand.Parameters.AddWithValue("@OrderId", drWorkOrder("OrderId"))
        cm.Fill(dtCompany)

        Try
            ' SUM always returns one row, but it is DBNull when the order has no lines. Converting
            ' that to Integer throws, and the method then returns an empty string before building
            ' any label.
            LabelsQuantity = dtCompany.Rows(0)("Boxes")
        Catch
            Return String.Empty
        End Try

        strSQL = "SELECT * FROM tblCompanies WHERE CompanyId = @CompanyId"
        cm = New Data.SqlClient.SqlDataAdapter(strSQL, cn)
        cm.SelectCommand.Parameters.AddWithValue("@CompanyId", CompanyId)
        ' Clear removes only the rows. The table keeps columns from earlier queries, and Fill adds
        ' the new ones. Columns are read by name, so the extra columns do not affect the reads
        ' below.
        dtCompany.Clear()
        cm.Fill(dtCompany)

        Dim dmCompanies = New DataManagerCompanies(ConnectionString)
        Dim PN As String = PrinterName
        ' Assumes the company exists. Rows(0) throws when no row matches CompanyId.
        CompanyShortName = dtCompany.Rows(0)("Name").ToString.Trim.ToUpper
        CompanyTollFree = dtCompany.Rows(0)("TollFreeNumber").ToString.Trim
        CompanyStreet = dtCompany.Rows(0)("Address").ToString.Trim
        CompanyCity = dtCompany.Rows(0)("City").ToString.Trim
        CompanyState = dtCompany.Rows(0)("State").ToString.Trim
        Dim CompanyCode As String = dtCompany.Rows(0)("Code").ToString.Trim
        Dim CompanyZipCode As String
        ' A null company zip leaves CompanyZipCode as Nothing. String.Replace with a Nothing value
        ' removes the placeholder, so <CompanyZipCode> prints as nothing.
        If dtCompany.Rows(0)("ZipCode") IsNot DBNull.Value Then
            CompanyZipCode = (dtCompany.Rows(0)("ZipCode")).ToString.Trim
        End If

        ' Copies printed per box. A customer quantity of 0 or 1 still yields one copy, because the
        ' repeat loops below only run when the quantity is above 1.
        Dim LabelQuantity As Integer = 1
        If CustomerLabelsQuantity > 0 Then
            LabelQuantity = CustomerLabelsQuantity
        Else
            LabelQuantity = dm.GetShippingLabelsQuantity(drWorkOrder("CustomerId"))
        End If

        ' Customer-level shipping address. In store-label mode the first pass overwrites these
        ' variables box by box. The values left after that pass (the last box's) are the ones
        ' copied into b later.
        strSQL = "SELECT * FROM qryCustomers WHERE CustomerId = @CustomerId"
        cm = New Data.SqlClient.SqlDataAdapter(strSQL, cn)
        cm.SelectCommand.Parameters.AddWithValue("@CustomerId", drWorkOrder("CustomerId"))
        dtCompany.Clear()
        cm.Fill(dtCompany)
        CustomerName = dtCompany.Rows(0)("Name").ToString.Trim.ToUpper
        If dtCompany.Rows(0)("Phone") IsNot DBNull.Value Then
            CustomerPhone = (dtCompany.Rows(0)("Phone")).ToString.Trim
        Else
            CustomerPhone = ""
        End If
        If dtCompany.Rows(0)("Address") IsNot DBNull.Value Then
            CustomerAddress = (dtCompany.Rows(0)("Address")).ToString.Trim
        Else
            CustomerAddress = ""
        End If
        If dtCompany.Rows(0)("City") IsNot DBNull.Value Then
            CustomerCity = (dtCompany.Rows(0)("City")).ToString.Trim
        Else
            CustomerCity = ""
        End If
        If dtCompany.Rows(0)("State") IsNot DBNull.Value Then
            CustomerState = (dtCompany.Rows(0)("State")).ToString.Trim
        Else
            CustomerState = ""
        End If
        If dtCompany.Rows(0)("ZipCode") IsNot DBNull.Value Then
            CustomerZipCode = (dtCompany.Rows(0)("ZipCode")).ToString.Trim
        Else
            CustomerZipCode = ""
        End If
        cn.Close()

        Dim i As Integer
        Dim IsEDILabel As Boolean
        Dim PackId As Integer = CInt(drWorkOrder("Boxes"))
        Dim c As Integer
        Dim str1 As String
        Dim j As Integer
        Dim pull As String
        ' Box-specific UPC wins. The order line's UPC is used when the box value is null, blank or
        ' "-". For example, UPCBox "-" with UPC "0123" gives "0123". The pull date and retail
        ' price below follow the same rule.
        If drWorkOrder("UPCBox") Is DBNull.Value Then
            pull = drWorkOrder("UPC").ToString.Trim
        Else
            If drWorkOrder("UPCBox").ToString.Trim = "" Or drWorkOrder("UPCBox").ToString.Trim = "-" Then
                pull = drWorkOrder("UPC").ToString.Trim
            Else
                pull = drWorkOrder("UPCBox").ToString.Trim
            End If
        End If
        Dim pullDateCustom As String
        If drWorkOrder("PullDateBox") Is DBNull.Value Then
            pullDateCustom = drWorkOrder("PullDate").ToString.Trim
        Else
            If drWorkOrder("PullDateBox").ToString.Trim = "" Or drWorkOrder("PullDateBox").ToString.Trim = "-" Then
                pullDateCustom = drWorkOrder("PullDate").ToString.Trim
            Else
                pullDateCustom = drWorkOrder("PullDateBox").ToString.Trim
            End If
        End If
        Dim retailPrice As String
        If drWorkOrder("RetailPriceBox") Is DBNull.Value Then
            retailPrice = drWorkOrder("RetailPrice").ToString.Trim
        Else
            If drWorkOrder("RetailPriceBox").ToString.Trim = "" Or drWorkOrder("RetailPriceBox").ToString.Trim = "-" Then
                retailPrice = drWorkOrder("RetailPrice").ToString.Trim
            Else
                retailPrice = drWorkOrder("RetailPriceBox").ToString.Trim
            End If
        End If
        Dim pullSplited As String()
        ' Multi-valued fields separated by "¦" keep only the first value, so "A¦B" becomes "A".
        ' The same trimming is applied to retail price and pull date below.
        If pull.IndexOf("¦") >= 0 Then
            pullSplited = pull.Split("¦")
            pull = pullSplited(0)
        End If
        Dim PriceSplited As String()
        Dim DateSplited As String()
        If retailPrice.IndexOf("¦") >= 0 Then
            DateSplited = retailPrice.Split("¦")
            retailPrice = DateSplited(0)
        End If
        If pullDateCustom.IndexOf("¦") >= 0 Then
            PriceSplited = pullDateCustom.Split("¦")
            pullDateCustom = PriceSplited(0)
        End If
        Dim ArmelliniBoxCode As String
        Dim ArmelliniAccountNumber As String
        ' The carrier box code and customer account are looked up only for this one carrier. The
        ' barcode built in the loop needs both, and they stay unset for every other carrier.
        If drWorkOrder("Carrier").ToString.Trim = "ARMELLINI" Then
            Dim dmCarriers As New DataManagerCarriers(ConnectionString)
            ArmelliniBoxCode = dmCarriers.GetCarrierBoxCode(CompanyId, drWorkOrder("BoxCode").ToString.Trim)
            ArmelliniAccountNumber = dmCarriers.GetCustomerAccount(drWorkOrder("CustomerId"), drWorkOrder("CarrierId"))
        End If

        ' One slot per box row, filled in the first pass. The array is handed to the
        ' printer-script builder when no template exists for label types 7 and 9.
        Dim BoxesIDs As Integer() = New Integer(dtBoxes.Rows.Count - 1) {}
        Dim c1T As String = ""
        str1 = ""
        Dim strArmelliniBarcode As String = ""
        i = 0
        Dim BoxId As Integer
        Dim drBox As DataRow
        For Each drBox In dtBoxes.Rows
            BoxId = drBox("BoxId")
            BoxesIDs(i) = drBox("BoxId")
            i = i + 1
            Dim PO As String = ""
            ' In store-label mode each box carries its own store address and customer. The PO
            ' number comes from that store's order header instead of the work order.
            If LabelPrintingMode = LabelPrintingMode.StoreLabel Then
                If Not drBox("Customer") Is DBNull.Value Then
                    CustomerName = (drBox("Customer")).ToString.Trim.ToUpper
                Else
                    CustomerName = ""
                End If
                If Not drBox("Phone") Is DBNull.Value Then
                    CustomerPhone = (drBox("Phone")).ToString.Trim
                Else
                    CustomerPhone = ""
                End If
                If Not drBox("Address") Is DBNull.Value Then
                    CustomerAddress = (drBox("Address")).ToString.Trim
                Else
                    CustomerAddress = ""
                End If
                If Not drBox("City") Is DBNull.Value Then
                    CustomerCity = (drBox("City")).ToString.Trim
                Else
                    CustomerCity = ""
                End If
                If Not drBox("State") Is DBNull.Value Then
                    CustomerState = (drBox("State")).ToString.Trim
                Else
                    CustomerState = ""
                End If
                If Not drBox("ZipCode") Is DBNull.Value Then
                    CustomerZipCode = (drBox("ZipCode")).ToString.Trim
                Else
                    CustomerZipCode = ""
                End If
                Dim drCustomerOrderHeader = dmSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drBox("CustomerId"))
                PO = drCustomerOrderHeader("PONumber").ToString.Trim
            Else
                If drWorkOrder("PONumber") IsNot DBNull.Value Then
                    PO = drWorkOrder("PONumber").ToString.Trim
                Else
                    PO = ""
                End If
            End If
            'ATENCION: Esto es la primera parte del sticker que no se está usando
            c1T = Chr(2) & "Kf0040"
            ' Each line of printer commands ends with vbCr. The Format masks zero-pad numbers:
            ' "#0000" turns 7 into "0007", and "#0000000000" turns box 1234 into "0000001234".
            c1T = c1T & Chr(2) & "L"
            c1T = c1T & "D11" & vbCr
            c1T = c1T & "1911S000120025800450045" & Format(drWorkOrder("LineBoxes"), "#0000") & "/" & Format(LabelsQuantity, "#0000") & vbCr
            c1T = c1T & "1D6303001380245" & Format(BoxId, "#0000000000") & vbCr
            ' Label type 8 uses a different layout from every other type. It has employee text cut
            ' to 16 characters, product name cut to 14 with the box code in brackets, and the slot
            ' cut to 5.
            If ShippingLabelTypeId <> 8 Then
                c1T = c1T & "1D6302300000230" & Format(BoxId, "#0000000000") & vbCr
                c1T = c1T & "1D6302300000030" & Format(BoxId, "#0000000000") & vbCr
                If drWorkOrder("Employee") IsNot DBNull.Value Then
                    c1T = c1T & "1911S000031023000270025" & drWorkOrder("Employee").ToString.Trim & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                    c1T = c1T & "1911S000031003000270025" & drWorkOrder("Employee").ToString.Trim & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                Else
                    c1T = c1T & "1911S000031023000270025" & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                    c1T = c1T & "1911S000031003000270025" & " - " & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
                End If
            Else
                If drWorkOrder("Employee") IsNot DBNull.Value Then
                    c1T = c1T & "1911S000035032000240020" & Left(drWorkOrder("Employee").ToString.Trim, 16) & vbCr
                    c1T = c1T & "1911S000035012000240020" & Left(drWorkOrder("Employee").ToString.Trim, 16) & vbCr
                Else
                    c1T = c1T & "1911S000035032000240020" & "-" & vbCr
                    c1T = c1T & "1911S000035012000240020" & "-" & vbCr
                End If
                c1T = c1T & "1D6302300000205" & Format(BoxId, "#0000000000") & vbCr
                c1T = c1T & "1D6302300000005" & Format(BoxId, "#0000000000") & vbCr
                c1T = c1T & "1911S000031020500320025" & Left(drWorkOrder("Name").ToString.Trim, 14) & " [" & drWorkOrder("BoxCode").ToString.Trim & "]" & vbCr
                c1T = c1T & "1911S000031000500320025" & Left(drWorkOrder("Name").ToString.Trim, 14) & " [" & drWorkOrder("BoxCode").ToString.Trim & "]" & vbCr
                ' Any exception while adding the slot text is swallowed, so the label is still
                ' built without it.
                Try
                    c1T = c1T & "1911S000005013000500040" & Left(drWorkOrder("Slot").ToString.Trim, 5) & vbCr
                    c1T = c1T & "1911S000005033000500040" & Left(drWorkOrder("Slot").ToString.Trim, 5) & vbCr
                Catch ex As Exception

                End Try
            End If
            If drWorkOrder("Carrier").ToString.Trim = "ARMELLINI" Then
                Dim prefixArmellini As String = "BBQCO"
                ' The barcode prefix comes from the ArmelliniCode app setting. The literal default
                ' is used when the setting is missing (Nothing) or reading it throws.
                Try
                    prefixArmellini = System.Configuration.ConfigurationManager.AppSettings("ArmelliniCode")
                Catch ex As Exception
                    prefixArmellini = "BBQCO"
                End Try
                If prefixArmellini Is Nothing Then
                    prefixArmellini = "BBQCO"
                End If
                ' The account number is padded with spaces to 7 characters and the box code to 3.
                ' For example, account "123" takes 4 trailing spaces. The box id placeholder stays
                ' in the string and is replaced per box.
                strArmelliniBarcode = prefixArmellini & ArmelliniAccountNumber &
                                                                    Space(7 - ArmelliniAccountNumber.Length) & "<ArmelliniBoxId>" & ArmelliniBoxCode &
                                                                                                Space(3 - ArmelliniBoxCode.Length) & "FLOWE" & vbCr
            End If
            ' strArmelliniBarcode is set once for the work order's carrier and never cleared, so
            ' every box gets its own copy of the barcode.
            If String.IsNullOrEmpty(strArmelliniBarcode) = False Then
                ' Box id is padded to at least 6 digits and then cut to the last 6. For example,
                ' 42 gives "000042" and 1234567 gives "234567".
                Dim boxId2Save As String = BoxId.ToString("#000000")
                boxId2Save = Right(boxId2Save, 6)
                c1T = c1T & "1E2205000580055" & strArmelliniBarcode.Replace("<ArmelliniBoxId>", boxId2Save)
            End If
            ' Fixed layout lines added to every label, whatever its type or data.
            c1T = c1T & "1X1100001160005l03930002" & vbCr
            c1T = c1T & "1X1100003190268l00020015" & vbCr
            c1T = c1T & "1X1100001180208l00020066" & vbCr
            c1T = c1T & "1X1100003170005l03930002" & vbCr
            c1T = c1T & "1X1100002780208l01900002" & vbCr
            c1T = c1T & "1X1100002550208l00020024" & vbCr
            c1T = c1T & "1X1100001830005l03930072" & vbCr

            ' Only the barcode is cut to 11 characters; pull itself keeps the full UPC for the
            ' template's <UPC>.
            If pull <> "-" And pull <> "" Then
                c1T = c1T & "1B2203501200019" & Left(pull, 11) & vbCr
                c1T = c1T & "1911S000167000500370020" & Left(drWorkOrder("Name"), 28) & vbCr
            End If
            ' The slot is cut to 11 characters and space-padded back to 11, so "A12" is followed
            ' by 8 spaces. Without a slot, the first 15 characters of the product name are printed
            ' followed by 11 spaces.
            Dim LocationId As String
            If Not drWorkOrder("Slot") Is DBNull.Value Then
                If drWorkOrder("Slot").ToString.Trim.Length > 11 Then
                    LocationId = Left(drWorkOrder("Slot").ToString.Trim, 11)
                Else
                    LocationId = drWorkOrder("Slot").ToString.Trim
                End If
                c1T = c1T & "1911S000190001001600146" & LocationId & Space(11 - LocationId.Length) & vbCr
            Else
                c1T = c1T & "1911S000200001001100090" & Left(drWorkOrder("Name"), 15) & Space(11) & vbCr
            End If
            If pullDateCustom <> "-" And pullDateCustom <> "" Then
                ' Type 6 prints a different caption and strips the text "Display Until" from the
                ' pull date. Every other type prints the pull date unchanged.
                If ShippingLabelTypeId = 6 Then
                    c1T = c1T & "1911S000170015000260027DISP UNTIL" & vbCr
                    c1T = c1T & "1911S000159015000270027" & pullDateCustom.Replace("Display Until", "") & vbCr
                Else
                    c1T = c1T & "1911S000170015000260027PULL DATE" & vbCr
                    c1T = c1T & "1911S000159015000270027" & pullDateCustom & vbCr
                End If
            End If
            If retailPrice <> "-" And retailPrice <> "" Then
                c1T = c1T & "1911S000147015000270030S.R.P." & vbCr
                c1T = c1T & "1911S000136015000270030" & retailPrice & vbCr
            End If
            c1T = c1T & "1911S000120015000380035" & drWorkOrder("BoxCode").ToString.Trim & " " & drWorkOrder("Pack") & vbCr
            c1T = c1T & "1911S000045000500270025" & drWorkOrder("Carrier").ToString.Trim & vbCr
            ' Each type derives a date from DueDate. Type 1 adds 9 days and prints MM/dd/yy. Type
            ' 3 adds 2 days. Type 2 adds 5 days for ProductId 1 or 2 and 7 days for others,
            ' printed as two-digit day then month. Types 4 and 5 print the pull date, and type 0
            ' prints only the due day number. Any other type prints no date line.
            If ShippingLabelTypeId = 1 Then
                c1T = c1T & "1911S000045004500450040DISPLAY UNTIL DATE - " & Format(CDate(drWorkOrder("DueDate")).AddDays(9), "MM/dd/yy") & vbCr
            ElseIf ShippingLabelTypeId = 3 Then
                c1T = c1T & "1911S000045022000260027WAREHOUSE ARRIVAL - " & Format(CDate(drWorkOrder("DueDate")).AddDays(2), "MM/dd/yy") & vbCr
            ElseIf ShippingLabelTypeId = 2 Then
                If drWorkOrder("ProductId") = 1 Or drWorkOrder("ProductId") = 2 Then
                    c1T = c1T & "1911S000043035000450040" & Format(CDate(drWorkOrder("DueDate")).AddDays(5), "ddMM") & vbCr
                Else
                    c1T = c1T & "1911S000043035000450040" & Format(CDate(drWorkOrder("DueDate")).AddDays(7), "ddMM") & vbCr
                End If
            ElseIf ShippingLabelTypeId = 4 Or ShippingLabelTypeId = 5 Then
                c1T = c1T & "1911S000043015000450040" & pullDateCustom & vbCr
            ElseIf ShippingLabelTypeId = 0 Then
                c1T = c1T & "1911S000045019500270025" & Day(CDate(drWorkOrder("DueDate"))).ToString & vbCr
            End If
            ' PO comes from the store order header in store-label mode and from the work order
            ' otherwise. It is empty when the work order has none.
            c1T = c1T & "1911S000258026000450048" & PO & vbCr
            c1T = c1T & "1911S000258021500450040" & "PO#" & vbCr
            c1T = c1T & "1911S000320027500300030" & Format(drWorkOrder("InvoiceId"), "#000000") & vbCr
            c1T = c1T & "1911S000320000500300030" & CompanyShortName & "  " & CompanyTollFree & vbCr
            c1T = c1T & "1911S000290000500700058" & CustomerName.Trim & vbCr
            c1T = c1T & "1911S000273000500370028" & CustomerAddress.Trim & vbCr
            c1T = c1T & "1911S000257000500370028" & CustomerCity.Trim & ", " & CustomerState.Trim & " " & CustomerZipCode.Trim & vbCr
            c1T = c1T & "E" & vbCr
            ' Type 5 appends a second label block holding the retail price and the box barcode.
            ' The block is added only when a retail price exists.
            If ShippingLabelTypeId = 5 Then
                If retailPrice <> "" Then
                    c1T = c1T & Chr(2) & "Kf0040"
                    c1T = c1T & Chr(2) & "L"
                    c1T = c1T & "D11" & vbCr
                    c1T = c1T & "1911S000190008002000200" & retailPrice & vbCr
                    c1T = c1T & "1D6301000500030" & Format(BoxId, "#0000000000") & vbCr
                    c1T = c1T & "E" & vbCr
                End If
            End If

            ' Repeats the finished label text so each box prints LabelQuantity copies. A quantity
            ' of 3 leaves three identical copies in c1T.
            If LabelQuantity > 1 Then
                Dim SingleLabel As String = c1T
                For c = 2 To LabelQuantity
                    c1T = c1T & SingleLabel
                Next
            End If
            ' str1 collects every box's fixed-layout text. It is returned as is only if the second
            ' pass never finds a template and does not build a printer script.
            str1 = str1 & c1T
        Next

        ' c counts boxes in the second pass. It picks the left or right half of two-up templates
        ' and detects the last box.
        c = 0
        Dim IsTemplateAdded As Boolean = False
        Dim lastDetailId = -1
        ' Keeps the label type resolved at the start, so a type changed for one box does not carry
        ' over to the next.
        Dim CustomerLabelTypeId As Integer = ShippingLabelTypeId
        For Each drLabelBox As DataRow In dtBoxes.Rows
            ' A box of inventory type 1 switches the label type to the rotation type for that
            ' box only. Every box starts again from the customer's type.
            ShippingLabelTypeId = CustomerLabelTypeId
            If (Not drLabelBox("InventoryTypeId") Is DBNull.Value) Then
                If (drLabelBox("InventoryTypeId") = 1) Then
                    If Not IsDBNull(RotationTypeId) Then
                        ShippingLabelTypeId = RotationTypeId
                    End If
                End If
            End If
            ' When boxes carry their own production work order line, drWorkOrder is reloaded from
            ' that line. The first box always loads. Later boxes reload only when LineId changes,
            ' and Rows(0) assumes the line is found.
            If dtBoxes.Columns.Contains("ProductionWorkOrderLineId") Then
                If lastDetailId = -1 Then
                    drWorkOrder = GetProductionWorkOrderLine(drLabelBox("ProductionWorkOrderLineId").ToString).Rows(0)
                    lastDetailId = CInt(drLabelBox("LineId").ToString)
                End If
                If Not lastDetailId = CInt(drLabelBox("LineId").ToString) Then
                    drWorkOrder = GetProductionWorkOrderLine(drLabelBox("ProductionWorkOrderLineId").ToString).Rows(0)
                    lastDetailId = CInt(drLabelBox("LineId").ToString)
                End If
            End If
            ' Customer comments packed as parts joined by "_$_" switch the label type to -1. For
            ' example, "note_$_C01_$_SO5" has three parts. A type of -1 reached any other way is
            ' resolved again from the explicit or stored customer type.
            Dim Comments = drWorkOrder("CustomerComments").ToString
            Dim commentParts As Array = Split(Comments, "_$_")
            If commentParts.Length >= 3 Then
                ShippingLabelTypeId = -1
            ElseIf ShippingLabelTypeId = -1 Then
                If CustomerShippingLabelTypeId > 0 Then
                    ShippingLabelTypeId = CustomerShippingLabelTypeId
                Else
                    ShippingLabelTypeId = dm.GetShippingLabelTypeId(drWorkOrder("CustomerId"))
                End If
            End If
            Dim Template As String
            ' With LabelType -1 the template and per-row label count follow the per-box type.
            ' Otherwise the caller's LabelType decides both, whatever the box resolved to.
            If LabelType = -1 Then
                Template = dmPrinting.GetShippingLabelTemplate(PrinterModelId, ShippingLabelTypeId)
                MaxDiffLabelPerRow = GetMaxDiffLabelPerRow(ShippingLabelTypeId)
            Else
                Template = dmPrinting.GetShippingLabelTemplate(PrinterModelId, LabelType)
                MaxDiffLabelPerRow = GetMaxDiffLabelPerRow(LabelType)
            End If
            ' The first box that finds a template discards the fixed-layout text from the first
            ' pass. Later template output is then built from an empty string.
            If Template <> "" And IsTemplateAdded = False Then
                str1 = ""
                IsTemplateAdded = True
            End If
            ' Collects everything a label can print. It is rebuilt for each box from the values
            ' resolved above and from the current drWorkOrder.
            Dim b As BoxLabeInfo
            b.CompanyAddress.Name = CompanyShortName
            b.CompanyAddress.Street = CompanyStreet
            b.CompanyAddress.City = CompanyCity
            b.CompanyAddress.State = CompanyState
            b.CompanyAddress.ZipCode = CompanyZipCode
            b.CompanyAddress.TollFree = CompanyTollFree
            b.CompanyAddress.Code = CompanyCode
            b.ShippingAddress.Name = CustomerName
            b.ShippingAddress.Street = CustomerAddress
            b.ShippingAddress.City = CustomerCity
            b.ShippingAddress.State = CustomerState
            b.ShippingAddress.ZipCode = CustomerZipCode
            b.ShippingAddress.Phone = CustomerPhone
            b.UPC.ProductName = drWorkOrder("Name").ToString.Trim
            b.UPC.UPCNumber = pull.Trim
            b.UPC.PullDate = pullDateCustom.Trim
            b.UPC.RetailPrice = retailPrice.Trim
            ' Line-level UPC comments are used when present. Otherwise the text comes from the
            ' UpcProductSourceText app setting, or is empty if reading the setting fails.
            b.UPC.UPCComments = GetUPCComments(drWorkOrder("LineId"))
            Dim ProductSource As String
            Try
                ProductSource = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
            Catch ex As Exception
                ProductSource = ""
            End Try
            If String.IsNullOrEmpty(b.UPC.UPCComments) Then
                b.UPC.UPCComments = ProductSource
            End If

            b.Carrier.Name = drWorkOrder("Carrier").ToString.Trim
            b.Carrier.Id = drWorkOrder("CarrierId")
            b.Customer.Name = CustomerName.Trim
            b.Customer.Id = drWorkOrder("CustomerId")
            ' Slot and its SSC number are optional. An exception while reading them leaves both
            ' fields as they are, and the box still gets a label.
            Try
                b.SlotNumber = drWorkOrder("Slot").ToString.Trim
                b.SscNumber = GetSscNumber(drWorkOrder("Slot").ToString.Trim).ToString.Trim
            Catch ex As Exception
            End Try
            b.ProductName = drWorkOrder("Name").ToString.Trim
            If Not drWorkOrder("PONumber") Is DBNull.Value Then
                b.PONumber = drWorkOrder("PONumber").ToString.Trim
            Else
                b.PONumber = ""
            End If
            ' The label's order number is the work order's InvoiceId.
            b.OrderId = drWorkOrder("InvoiceId")
            b.DueDate = drWorkOrder("DueDate")
            b.Pack = drWorkOrder("Pack")
            b.BoxCode = drWorkOrder("BoxCode").ToString.Trim
            If Not drWorkOrder("Employee") Is DBNull.Value Then
                b.Employee = drWorkOrder("Employee").ToString.Trim
            Else
                b.Employee = "-"
            End If
            b.OrderBoxes = LabelsQuantity
            b.LineBoxes = drWorkOrder("LineBoxes")
            If Not drWorkOrder("VendorCode") Is DBNull.Value Then
                b.VendorCode = drWorkOrder("VendorCode").ToString.Trim
            Else
                b.VendorCode = ""
            End If
            If Not drWorkOrder("ExternalSequenceNumber") Is DBNull.Value Then
                ' Integer.Parse throws when ExternalSequenceNumber is not an integer. A null value
                ' gives 0.
                b.ExternalSequenceNumber = Integer.Parse(drWorkOrder("ExternalSequenceNumber"))
            Else
                b.ExternalSequenceNumber = 0
            End If
            If Not drWorkOrder("IntegrationCode") Is DBNull.Value Then
                b.IntegrationCode = drWorkOrder("IntegrationCode").ToString.Trim
            Else
                b.IntegrationCode = ""
            End If
            If Not drWorkOrder("OrderLineComments") Is DBNull.Value Then
                b.OrderLineComments = drWorkOrder("OrderLineComments").ToString.Trim
            Else
                b.OrderLineComments = ""
            End If
            b.WOEmployee = drLabelBox("WOEmployee").ToString
            Dim base64 As String
            ' Templates that print more than one label per row hold two labels separated by
            ' "<endoflabel>". The marker becomes "?" before splitting. Even-numbered boxes take
            ' the first half and odd-numbered boxes the second. When the last box falls on an even
            ' position, "^XZ" is appended to its half, so with 3 boxes the third box ends the
            ' output. With IsCopy the whole template is used.
            If Not MaxDiffLabelPerRow.ToString Is Nothing AndAlso MaxDiffLabelPerRow > 1 Then
                If IsCopy = False Then
                    base64 = Template.Replace("<endoflabel>", "?")
                    Dim splittedTemplate = base64.Split("?")
                    If c Mod 2 = 0 And IsCopy = False Then
                        base64 = splittedTemplate(0)
                        If c = dtBoxes.Rows.Count - 1 Then
                            base64 = base64 & "^XZ"
                        End If
                    Else
                        base64 = splittedTemplate(1)
                    End If
                Else
                    base64 = Template
                End If
                ' AddComplementaryText fills this half-template with the box, work order and label
                ' data, and its result is appended to str1 for each box.
                str1 = str1 & AddComplementaryText(drLabelBox, drWorkOrder, base64, c1T, LabelQuantity, strArmelliniBarcode, b, LabelPrintingMode, IsCopy)
            Else
                If Template <> "" Then
                    IsEDILabel = False
                    ' Customer-label mode fills the shipping placeholders once from the customer
                    ' record. Store-label mode leaves them for the per-box loop below.
                    If LabelPrintingMode = LabelPrintingMode.CustomerLabel Then
                        Template = Template.Replace("<Customer>", drWorkOrder("CustomerCode").ToString.Trim)
                        Template = Template.Replace("<ShippingStreet>", b.ShippingAddress.Street)
                        Template = Template.Replace("<ShippingCity>", b.ShippingAddress.City)
                        Template = Template.Replace("<ShippingState>", b.ShippingAddress.State)
                        Template = Template.Replace("<ShippingZipCode>", b.ShippingAddress.ZipCode)
                        Template = Template.Replace("<PONumber>", b.PONumber)
                    End If
                    Template = Template.Replace("<CompanyCode>", b.CompanyAddress.Code)
                    Template = Template.Replace("<Company>", b.CompanyAddress.Name)
                    Template = Template.Replace("<CompanyTollFree>", b.CompanyAddress.TollFree)
                    Template = Template.Replace("<CompanyStreet>", b.CompanyAddress.Street)
                    Template = Template.Replace("<CompanyCity>", b.CompanyAddress.City)
                    Template = Template.Replace("<CompanyState>", b.CompanyAddress.State)
                    Template = Template.Replace("<CompanyZipCode>", b.CompanyAddress.ZipCode)
                    ' Order number is zero-padded to at least 6 digits, so 4521 becomes "004521".
                    Template = Template.Replace("<Order>", Format(b.OrderId, "#000000"))
                    Template = Template.Replace("<Slot>", b.SlotNumber)
                    Template = Template.Replace("<SscNumber>", b.SscNumber)
                    Template = Template.Replace("<Product>", b.ProductName)
                    ' For LabelType 2 <LineBoxes> is left in the template and filled per box in
                    ' the loop below. Every other type fills it here with the line's box count.
                    If LabelType <> 2 Then
                        Template = Template.Replace("<LineBoxes>", Format(b.LineBoxes, "#0000"))
                        If drBox.IsNull("LabelId") Then
                            Template = Template.Replace("<LineBoxes>", Format(b.LineBoxes, "#0000"))
                        Else
                            Template = Template.Replace("<LineBoxes>", Format(CInt(drBox("LabelId").ToString), "#0000"))
                        End If
                    End If

                    Dim StemsPerBunch As String = ""
                    ' StemsPerBunch is optional in the work order row. Without the column the
                    ' placeholder is removed.
                    If drWorkOrder.Table.Columns.Contains("StemsPerBunch") Then
                        StemsPerBunch = drWorkOrder("StemsPerBunch").ToString.Trim
                    End If

                    Template = Template.Replace("<OrderBoxes>", Format(b.OrderBoxes, "#0000"))
                    Template = Template.Replace("<BoxCode>", b.BoxCode)
                    Template = Template.Replace("<Pack>", b.Pack.ToString)
                    Template = Template.Replace("<unitsPerBox>", drWorkOrder("unitsPerBox").ToString())
                    Template = Template.Replace("<4COM>", drWorkOrder("CustomerReference").ToString())
                    Template = Template.Replace("<stemsPerBunch>", StemsPerBunch)

                    ' For three-part comments the first part is split at 29 characters. A
                    ' 40-character comment gives 29 characters in <Comment1> and 11 in <Comment2>.
                    ' The second and third parts fill <CustomerCode> and <SONumber>.
                    If (commentParts.Length = 3) Then
                        Dim comment1 As String = commentParts(0).ToString()
                        Dim customerCode As String = commentParts(1).ToString()
                        Dim soNumber As String = commentParts(2).ToString()

                        If comment1.Length < 29 Then
                            Template = Template.Replace("<Comment1>", comment1)
                            Template = Template.Replace("<Comment2>", "")
                        ElseIf (comment1.Length >= 29 And comment1.Length <= 48) Then
                            Template = Template.Replace("<Comment1>", comment1.Substring(0, 29))
                            Template = Template.Replace("<Comment2>", comment1.Substring(29))
                        Else
                            Template = Template.Replace("<Comment1>", comment1.Substring(0, 29))
                            Template = Template.Replace("<Comment2>", comment1.Substring(29, comment1.Length - 29))
                        End If

                        Template = Template.Replace("<CustomerCode>", customerCode)
                        Template = Template.Replace("<SONumber>", soNumber)
                    Else
                        ' Other comments are split at 19 characters using the whole comment text.
                        ' A 25-character comment gives 19 in <Comment1> and 6 in <Comment2>, and
                        ' the code and SO placeholders are removed.
                        If Comments.Length < 19 Then
                            Template = Template.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString())
                            Template = Template.Replace("<Comment2>", "")
                        ElseIf (Comments.Length >= 19 And Comments.Length <= 38) Then
                            Template = Template.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString().Substring(0, 19))
                            Template = Template.Replace("<Comment2>", drWorkOrder("CustomerComments").ToString().Substring(19))
                        Else
                            Template = Template.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString().Substring(0, 19))
                            Template = Template.Replace("<Comment2>", drWorkOrder("CustomerComments").ToString().Substring(19, Comments.Length - 19))
                        End If

                        Template = Template.Replace("<CustomerCode>", "")
                        Template = Template.Replace("<SONumber>", "")
                    End If

                    Template = Template.Replace("<Employee>", b.Employee)
                    Template = Template.Replace("<Carrier>", b.Carrier.Name)
                    ' <DueDay> prints the day number without padding. <DueDate> prints MM/dd/yyyy.
                    Template = Template.Replace("<DueDay>", b.DueDate.Day.ToString)
                    Template = Template.Replace("<PullDate>", b.UPC.PullDate)
                    Template = Template.Replace("<UPC>", b.UPC.UPCNumber)
                    Template = Template.Replace("<RetailPrice>", b.UPC.RetailPrice)
                    Template = Template.Replace("<DueDate>", b.DueDate.ToString("MM/dd/yyyy"))
                    ' Vendor codes longer than 4 characters after trimming keep their first 4
                    ' characters. Shorter ones are printed trimmed.
                    Dim vendorCode As String = If(b.VendorCode.Trim.Length > 4, b.VendorCode.Substring(0, 4), b.VendorCode.Trim)
                    Template = Template.Replace("<VendorCode>", vendorCode)
                    ' Sequence number is padded to at least two digits, so 5 becomes "05".
                    Template = Template.Replace("<ExternalSequenceNumber>", b.ExternalSequenceNumber.ToString("#00"))
                    Template = Template.Replace("<OrderLineComments>", b.OrderLineComments.Trim)
                    Template = Template.Replace("<UPCComments>", b.UPC.UPCComments)
                    Template = Template.Replace("<IntegrationCode>", b.IntegrationCode)
                    Template = Template.Replace("<ProductionWorkOrderId>", b.ProductionWorkOrderId)
                    Template = Template.Replace("<WOEmployee>", b.WOEmployee)
                    ' Both buffers are cleared, so str1 ends up holding only the labels built by
                    ' this pass. Each box that reaches this branch rebuilds str1 from the start.
                    c1T = ""
                    str1 = ""

                    Dim dmHardGood As New DataManagerHardgoods(ConnectionString)
                    ' The container's integration code is looked up from the recipe. RecipeId must
                    ' be present and numeric for CInt to succeed.
                    b.IntegrationCodeContainer = dmHardGood.GetHardgoodIntegrationCode(CInt(drWorkOrder("RecipeId").ToString), DataManagerHardgoods.HardgoodTypes.Container)
                    Template = Template.Replace("<IntegrationCodeContainer>", b.IntegrationCodeContainer)

                    ' Each box takes the sub-lines of its own LineId. They are read again only
                    ' when the LineId changes from the box before.
                    Dim dtOrderSubLine As DataTable = Nothing
                    Dim subLinesLineId As Integer = -1

                    ' Running label number used for <LineBoxes> with LabelType 2 when the work
                    ' order has no external sequence number. It starts at 1 and rises by one per
                    ' box.
                    Dim counterSubLines = 1
                    For Each drBox In dtBoxes.Rows
                        BoxId = drBox("BoxId")
                        ' Each box starts from the shared filled template with its own 10-digit
                        ' box id, so per-box replacements never change Template.
                        c1T = Template.Replace("<BoxId>", Format(BoxId, "#0000000000"))
                        If CInt(drBox("LineId")) <> subLinesLineId Then
                            subLinesLineId = CInt(drBox("LineId"))
                            dtOrderSubLine = GetOrderLineSubLines(subLinesLineId)
                        End If

                        ' Ship method and sub-line PO come from the sub-line whose id matches the
                        ' box. When the box has no sub-line id, or no sub-line matches, both are
                        ' blank.
                        If (dtOrderSubLine.Rows.Count > 0) AndAlso drBox("OrderSubLIneId") IsNot DBNull.Value Then
                            Dim result = dtOrderSubLine.Select("OrderSubLIneId =" + drBox("OrderSubLIneId").ToString())
                            If result.Length <> 0 Then
                                b.ShipMethodCode = result(0)("ShipMethodCode")
                                b.PONumberSubLine = result(0)("PONumber")
                            Else
                                b.ShipMethodCode = ""
                                b.PONumberSubLine = ""
                            End If
                        Else
                            b.ShipMethodCode = ""
                            b.PONumberSubLine = ""
                        End If

                        c1T = c1T.Replace("<ShipMethodCode>", b.ShipMethodCode.Trim)
                        c1T = c1T.Replace("<PONumberSubLine>", b.PONumberSubLine)

                        ' LabelType 2 prints the box's LabelId as the label number when an
                        ' external sequence number exists. Otherwise it prints the running
                        ' counter.
                        If LabelType = 2 Then
                            If Not drWorkOrder("ExternalSequenceNumber") Is DBNull.Value Then
                                c1T = c1T.Replace("<LineBoxes>", Format(CInt(drBox("LabelId").ToString), "#0000"))
                            Else
                                c1T = c1T.Replace("<LineBoxes>", Format(counterSubLines, "#0000"))
                            End If
                        End If

                        ' Store-label mode fills the shipping placeholders from each box's own
                        ' address. The PO is read from that store's order header, one lookup per
                        ' box.
                        If LabelPrintingMode = LabelPrintingMode.StoreLabel Then
                            If Not drBox("Customer") Is DBNull.Value Then
                                b.Customer.Name = (drBox("Customer")).ToString.Trim.ToUpper
                            Else
                                b.Customer.Name = ""
                            End If
                            If Not drBox("Phone") Is DBNull.Value Then
                                b.ShippingAddress.Phone = (drBox("Phone")).ToString.Trim
                            Else
                                b.ShippingAddress.Phone = ""
                            End If
                            If Not drBox("Address") Is DBNull.Value Then
                                b.ShippingAddress.Street = (drBox("Address")).ToString.Trim
                            Else
                                b.ShippingAddress.Street = ""
                            End If
                            If Not drBox("City") Is DBNull.Value Then
                                b.ShippingAddress.City = (drBox("City")).ToString.Trim
                            Else
                                b.ShippingAddress.City = ""
                            End If
                            If Not drBox("State") Is DBNull.Value Then
                                b.ShippingAddress.State = (drBox("State")).ToString.Trim
                            Else
                                b.ShippingAddress.State = ""
                            End If
                            If Not drBox("ZipCode") Is DBNull.Value Then
                                b.ShippingAddress.ZipCode = (drBox("ZipCode")).ToString.Trim
                            Else
                                b.ShippingAddress.ZipCode = ""
                            End If
                            c1T = c1T.Replace("<Customer>", b.Customer.Name)
                            c1T = c1T.Replace("<ShippingStreet>", b.ShippingAddress.Street)
                            c1T = c1T.Replace("<ShippingCity>", b.ShippingAddress.City)
                            c1T = c1T.Replace("<ShippingState>", b.ShippingAddress.State)
                            c1T = c1T.Replace("<ShippingZipCode>", b.ShippingAddress.ZipCode)
                            c1T = c1T.Replace("<PONumber>", dmSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drBox("CustomerId"))("PONumber").ToString.Trim)
                        End If
                        ' The carrier barcode gets this box's 6-digit id, built the same way as in
                        ' the first pass.
                        If Not String.IsNullOrEmpty(strArmelliniBarcode) Then
                            Dim boxId2Save As String = BoxId.ToString("#000000")
                            boxId2Save = Right(boxId2Save, 6)
                            c1T = c1T.Replace("<ArmelliniBarCode>", strArmelliniBarcode.Replace("<ArmelliniBoxId>", boxId2Save))
                        End If

                        ' Repeats the box's filled label so it prints LabelQuantity copies before
                        ' it is appended to str1.
                        If LabelQuantity > 1 Then
                            Dim SingleLabel As String = c1T
                            For j = 2 To LabelQuantity
                                c1T = c1T & SingleLabel
                            Next
                        End If

                        str1 += c1T
                        counterSubLines += 1
                        c1T = ""
                    Next
                Else
                    ' With no template, label types 7 and 9 get a whole printer script for all box
                    ' ids, which replaces str1. Any other type keeps whatever str1 already holds.
                    IsEDILabel = False
                    If ShippingLabelTypeId = 7 Or ShippingLabelTypeId = 9 Then
                        str1 = GetShippingLabelPrinterScript(ShippingLabelTypeId, b, BoxesIDs, vbCr, LabelQuantity)
                    End If
                End If
                IsEDILabel = False
            End If
            ' Advances the box position used for two-up halves and for the last-box check.
            c = c + 1
        Next
        ' Returns the fixed-layout text, the template-based labels or the printer script,
        ' whichever the passes above left in str1. It is empty only through the early return.
        Return str1

    End Function

End Class
