' Builds printer-ready box label text by replacing placeholder tokens in label templates with
' order, company, shipping, UPC, comment and box data, and reads label and scan counts from the
' database. AddComplementaryText splits the printer script into templates and fills one template,
' or two in turn for a copy, from BoxLabelInfo, the work-order row, the box row and a per-call
' order-line query. It then concatenates the filled labels into one string. The counting methods
' each open their own connection, run one parameterized scalar query and close it in Finally.
' GetCodeHarver passes its query to the inherited GetDataTable.
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.BusinessEntities.General_Entities
Imports JalriNo.BusinessEntities.Integration
Imports JalriNo.BusinessEntities.Production
Imports JalriNo.BusinessEntities.SupplyChain
Imports JalriNo.DataAccess.General
Imports JalriNo.DataAccess.Integration
Imports JalriNo.DataAccess.Products
Imports JalriNo.DataAccess.SupplyChain
Imports JalriNo.Enums
Imports JalriNo.Inventory.BusinessEntities
Imports GalviNor.Core.Text
Imports JalriNo.SupplyChain.BusinessEntities


Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

#Region "Complementary Text"
    ''' <summary>
    ''' Returns the concatenated label text for one box, or an empty string if the order line's
    ''' Boxes value can't be read. drWorkOrder must expose CustomerCode, OrderId, LineId,
    ''' unitsPerBox, CustomerReference and CustomerComments. drBoxes must expose LabelId and BoxId,
    ''' plus Customer, Phone, Address, City, State, ZipCode and CustomerId in FillOutPerBox mode.
    ''' The incoming TextScript value is never used, because it is overwritten before any reading.
    ''' </summary>
    Public Function AddComplementaryText(
        drBoxes As DataRow,
        drWorkOrder As DataRow,
        PrinterScript As String,
        TextScript As String,
        LabelsQuantity As Integer,
        ArmelliniBarCode As String,
        BoxLabelInfo As BoxLabeInfo,
        ByRef LabelPrintingMode As LabelPrintingMode,
        Optional IsCopy As Boolean = False) As String

        ' Used only in FillOutPerBox mode, to look up the store order header that supplies the
        ' per-box PO number.
        Dim objDataManagerSales As New DataManagerSales(Me.GetConnString)
        Dim LabelList As String
        Dim ScriptList As New List(Of String)
        Dim Text As String() 'Array donde se guardan las etiquetas por separado
        Dim BoxId As Integer
        Dim nLabel As Integer = 0
        Dim LabelsCount As Integer = 0
        Dim StemsPerBunch As String = ""

        'leer todas las label
        PrinterScript = PrinterScript.Replace("<endoflabel>", "?")
        ' Each segment between <endoflabel> markers becomes one template. A script that ends with
        ' a marker yields a final empty segment, for example "A<endoflabel>" gives ["A", ""],
        ' which the copy loop's wrap test relies on.
        Text = PrinterScript.Split("?")


        For nLabel = 0 To Text.Length - 1
            ScriptList.Add(Text(nLabel))
        Next

        'empeza con el primer label de todos los labels a imprimir (texto libre mas uno de delivery box)
        'label para delivery
        nLabel = 0
        ' Clears the ByVal parameters so TextScript only ever holds the label being built and
        ' LabelList only the accumulated result.
        TextScript = ""
        LabelList = ""

        ' The Contains guard lets callers pass work-order rows without a StemsPerBunch column; in
        ' that case <stemsPerBunch> is replaced with an empty string.
        If drWorkOrder.Table.Columns.Contains("StemsPerBunch") Then StemsPerBunch = drWorkOrder("StemsPerBunch").ToString().Trim()

        If IsCopy Then
            Dim LabelStore As String = String.Empty

            ' LabelsCount starts at 0 and goes up by one each pass, so the body runs exactly twice
            ' unless the order-line lookup returns early. The two labels come from consecutive
            ' templates chosen by nLabel.
            Do While LabelsCount <= 1
                'keep in mind that drBoxes is the work order lines to print in this case box
                drBoxes = drBoxes

                ' Every pass starts from a fresh template, so replacements made in the previous
                ' pass don't carry over.
                PrinterScript = ScriptList.Item(nLabel) 'asign the label 0 to print script 

                ' In FillOut mode the customer code and shipping fields come from shared data
                ' before the box-specific steps. In FillOutPerBox mode these tokens are left in
                ' place, and the later per-box block fills them from drBoxes instead.
                If LabelPrintingMode = LabelPrintingMode.FillOut Then 'modo lleno
                    'lines of the invoice we are going to print the company that is making this delivery
                    PrinterScript = PrinterScript.Replace("<Customer>", drWorkOrder("CustomerCode").ToString.Trim)

                    'lines of the invoice we are going to print the shipping address of the company
                    PrinterScript = PrinterScript.Replace("<ShippingStreet>", BoxLabelInfo.ShippingAddress.Street)

                    PrinterScript = PrinterScript.Replace("<ShippingCity>", BoxLabelInfo.ShippingAddress.City)

                    PrinterScript = PrinterScript.Replace("<ShippingState>", BoxLabelInfo.ShippingAddress.State)

                    PrinterScript = PrinterScript.Replace("<ShippingZipCode>", BoxLabelInfo.ShippingAddress.ZipCode)

                    'lines of the invoice we are going to print the customer po number of the order line of the delivery
                    PrinterScript = PrinterScript.Replace("<PONumber>", BoxLabelInfo.PONumber)
                End If 'modo lleno
                'nueva info del delivery print 

                PrinterScript = PrinterScript.Replace("<CompanyCode>", BoxLabelInfo.CompanyAddress.Code)
                ' Each token includes its closing bracket, so <Company> never matches inside
                ' <CompanyCode> or <CompanyStreet>, and the order of these replacements doesn't
                ' matter.
                PrinterScript = PrinterScript.Replace("<Company>", BoxLabelInfo.CompanyAddress.Name)
                PrinterScript = PrinterScript.Replace("<CompanyTollFree>", BoxLabelInfo.CompanyAddress.TollFree)
                PrinterScript = PrinterScript.Replace("<CompanyStreet>", BoxLabelInfo.CompanyAddress.Street)
                PrinterScript = PrinterScript.Replace("<CompanyCity>", BoxLabelInfo.CompanyAddress.City)
                PrinterScript = PrinterScript.Replace("<CompanyState>", BoxLabelInfo.CompanyAddress.State)
                PrinterScript = PrinterScript.Replace("<CompanyZipCode>", BoxLabelInfo.CompanyAddress.ZipCode)

                ' Pads the order id to at least six digits: 42 becomes "000042", while 1234567
                ' stays at seven digits.
                PrinterScript = PrinterScript.Replace("<Order>", Format(BoxLabelInfo.OrderId, "#000000"))
                PrinterScript = PrinterScript.Replace("<Slot>", BoxLabelInfo.SlotNumber)

                PrinterScript = PrinterScript.Replace("<SscNumber>", BoxLabelInfo.SscNumber)
                PrinterScript = PrinterScript.Replace("<Product>", BoxLabelInfo.ProductName)

                'lines of the invoice we have to send the number of boxes of the lines of the delivery
                If drBoxes.IsNull("LabelId") Then
                    ' A non-null LabelId on the box row takes precedence over
                    ' BoxLabelInfo.LineBoxes. Either value is padded to four digits, so 5 becomes
                    ' "0005".
                    PrinterScript = PrinterScript.Replace("<LineBoxes>", Format(BoxLabelInfo.LineBoxes, "#0000"))
                Else
                    PrinterScript = PrinterScript.Replace("<LineBoxes>", Format(CInt(drBoxes("LabelId").ToString()), "#0000"))
                End If
                Dim BoxStr As String
                Dim dtBox As New DataTable
                Dim conString As New SqlClient.SqlConnection(Me.GetConnString)
                ' Queries the order line's total box count on every pass, using the order and line
                ' ids from the work-order row.
                BoxStr = "SELECT Boxes FROM tblOrderLines WHERE OrderId = @OrderId AND LineId = @LineId"
                Dim dad As New SqlDataAdapter(BoxStr, conString)
                dad.SelectCommand.Parameters.AddWithValue("@OrderId", drWorkOrder("OrderId"))
                dad.SelectCommand.Parameters.AddWithValue("@LineId", drWorkOrder("LineId"))
                ' Fill opens the closed connection itself and closes it again afterwards.
                dad.Fill(dtBox)

                Dim Boxes As String
                Try
                    ' If no order line matches, or its Boxes value can't be converted to a string,
                    ' the catch ends the whole call with an empty string, and labels already added
                    ' to LabelList are discarded.
                    Boxes = dtBox.Rows(0)("Boxes")
                Catch
                    Return String.Empty
                End Try


                ' Left-pads with zeros to four characters: "7" becomes "0007", and values already
                ' four or more characters long are left unchanged.
                PrinterScript = PrinterScript.Replace("<OrderBoxes>", Boxes.PadLeft(4, "0"))

                PrinterScript = PrinterScript.Replace("<BoxCode>", BoxLabelInfo.BoxCode)
                PrinterScript = PrinterScript.Replace("<Pack>", BoxLabelInfo.Pack.ToString)
                PrinterScript = PrinterScript.Replace("<unitsPerBox>", drWorkOrder("unitsPerBox").ToString)

                PrinterScript = PrinterScript.Replace("<4COM>", drWorkOrder("CustomerReference").ToString)
                PrinterScript = PrinterScript.Replace("<stemsPerBunch>", StemsPerBunch)

                Dim customercomments As String
                customercomments = drWorkOrder("CustomerComments").ToString
                Dim ab As Array
                ' A structured comment has the form text_$_customer code_$_SO number. Only exactly
                ' three parts, meaning exactly two separators, takes the structured path; any
                ' other count treats the whole string as plain comment text.
                ab = Split(customercomments, "_$_")
                If ab.Length = 3 Then
                    Dim CommentText As String = ab(0).ToString
                    Dim CustomerCode As String = ab(1).ToString
                    Dim SONumber As String = ab(2).ToString
                    ' The comment text is split at 29 characters. A 35-character text puts 29
                    ' characters in Comment1 and 6 in Comment2. Both longer branches give Comment2
                    ' everything from position 29 onward, so a 60-character text puts 31
                    ' characters in Comment2.
                    If CommentText.Length < 29 Then
                        PrinterScript = PrinterScript.Replace("<Comment1>", CommentText)
                        PrinterScript = PrinterScript.Replace("<Comment2>", "")
                    ElseIf CommentText.Length >= 29 And CommentText.Length <= 48 Then
                        PrinterScript = PrinterScript.Replace("<Comment1>", CommentText.Substring(0, 29))
                        PrinterScript = PrinterScript.Replace("<Comment2>", CommentText.Substring(29))
                    Else
                        PrinterScript = PrinterScript.Replace("<Comment1>", CommentText.Substring(0, 29))
                        PrinterScript = PrinterScript.Replace("<Comment2>", CommentText.Substring(29, CommentText.Length - 29))
                    End If
                    PrinterScript = PrinterScript.Replace("<CustomerCode>", CustomerCode)

                    PrinterScript = PrinterScript.Replace("<SONumber>", SONumber)

                Else
                    ' A plain comment is split at 19 characters. A 25-character comment gives 19
                    ' characters and 6 characters. An empty comment makes Split return a single
                    ' part, so it lands here with Comment1 and Comment2 both empty. The
                    ' structured-only tokens are blanked so they don't print literally.
                    If customercomments.Length < 19 Then
                        PrinterScript = PrinterScript.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString)
                        PrinterScript = PrinterScript.Replace("<Comment2>", "")
                    ElseIf customercomments.Length >= 19 And customercomments.Length <= 38 Then
                        PrinterScript = PrinterScript.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString.Substring(0, 19))
                        PrinterScript = PrinterScript.Replace("<Comment2>", drWorkOrder("CustomerComments").ToString.Substring(19))
                    Else
                        PrinterScript = PrinterScript.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString.Substring(0, 19))
                        PrinterScript = PrinterScript.Replace("<Comment2>", drWorkOrder("CustomerComments").ToString.Substring(19, customercomments.Length - 19))
                    End If

                    PrinterScript = PrinterScript.Replace("<CustomerCode>", "")

                    PrinterScript = PrinterScript.Replace("<SONumber>", "")
                End If


                PrinterScript = PrinterScript.Replace("<Employee>", BoxLabelInfo.Employee)

                PrinterScript = PrinterScript.Replace("<Carrier>", BoxLabelInfo.Carrier.Name)
                ' Only the day of the month is printed, so a due date on the 3rd gives "3", with
                ' no padding.
                PrinterScript = PrinterScript.Replace("<DueDay>", BoxLabelInfo.DueDate.Day.ToString)
                PrinterScript = PrinterScript.Replace("<PullDate>", BoxLabelInfo.UPC.PullDate)
                PrinterScript = PrinterScript.Replace("<UPC>", BoxLabelInfo.UPC.UPCNumber)
                PrinterScript = PrinterScript.Replace("<RetailPrice>", BoxLabelInfo.UPC.RetailPrice)

                ' Formats the due date as month/day/year with two-digit month and day.
                PrinterScript = PrinterScript.Replace("<DueDate>", BoxLabelInfo.DueDate.ToString("MM/dd/yyyy"))

                Dim tempVendorCode As String
                ' Keeps at most four characters of the trimmed vendor code, so "ABCDEF" prints as
                ' "ABCD".
                If BoxLabelInfo.VendorCode.Trim.Length > 4 Then
                    tempVendorCode = BoxLabelInfo.VendorCode.Trim.Substring(0, 4)
                Else
                    tempVendorCode = BoxLabelInfo.VendorCode.Trim
                End If
                PrinterScript = PrinterScript.Replace("<VendorCode>", tempVendorCode)

                ' Pads the sequence number to at least two digits, so 7 becomes "07".
                PrinterScript = PrinterScript.Replace("<ExternalSequenceNumber>", BoxLabelInfo.ExternalSequenceNumber.ToString("#00"))

                PrinterScript = PrinterScript.Replace("<OrderLineComments>", BoxLabelInfo.OrderLineComments.Trim())
                PrinterScript = PrinterScript.Replace("<UPCComments>", BoxLabelInfo.UPC.UPCComments)

                PrinterScript = PrinterScript.Replace("<IntegrationCode>", BoxLabelInfo.IntegrationCode)
                PrinterScript = PrinterScript.Replace("<ProductionWorkOrderId>", BoxLabelInfo.ProductionWorkOrderId)
                PrinterScript = PrinterScript.Replace("<WOEmployee>", BoxLabelInfo.WOEmployee)

                BoxId = drBoxes("BoxId")
                ' From here on the result is held in TextScript. The box id is zero-padded to ten
                ' digits, so 1234 becomes "0000001234".
                TextScript = PrinterScript.Replace("<BoxId>", Format(BoxId, "#0000000000"))

                ' Per-box mode copies the box row's customer and address into BoxLabelInfo,
                ' blanking DBNull fields, and then fills the shipping tokens that the FillOut
                ' branch skipped.
                If LabelPrintingMode = LabelPrintingMode.FillOutPerBox Then 'modo lleno
                    If Not drBoxes("Customer") Is DBNull.Value Then
                        ' The customer name is trimmed and uppercased before printing.
                        BoxLabelInfo.Customer.Name = CStr(drBoxes("Customer")).Trim.ToUpper
                    Else
                        BoxLabelInfo.Customer.Name = ""
                    End If

                    If Not drBoxes("Phone") Is DBNull.Value Then
                        BoxLabelInfo.ShippingAddress.Phone = CStr(drBoxes("Phone")).Trim
                    Else
                        BoxLabelInfo.ShippingAddress.Phone = ""
                    End If

                    If Not drBoxes("Address") Is DBNull.Value Then
                        BoxLabelInfo.ShippingAddress.Street = CStr(drBoxes("Address")).Trim
                    Else
                        BoxLabelInfo.ShippingAddress.Street = ""
                    End If

                    If Not drBoxes("City") Is DBNull.Value Then
                        BoxLabelInfo.ShippingAddress.City = CStr(drBoxes("City")).Trim
                    Else
                        BoxLabelInfo.ShippingAddress.City = ""
                    End If

                    If Not drBoxes("State") Is DBNull.Value Then
                        BoxLabelInfo.ShippingAddress.State = CStr(drBoxes("State")).Trim
                    Else
                        BoxLabelInfo.ShippingAddress.State = ""
                    End If

                    If Not drBoxes("ZipCode") Is DBNull.Value Then
                        BoxLabelInfo.ShippingAddress.ZipCode = CStr(drBoxes("ZipCode")).Trim
                    Else
                        BoxLabelInfo.ShippingAddress.ZipCode = ""
                    End If

                    TextScript = TextScript.Replace("<Customer>", BoxLabelInfo.Customer.Name)
                    TextScript = TextScript.Replace("<ShippingStreet>", BoxLabelInfo.ShippingAddress.Street)
                    TextScript = TextScript.Replace("<ShippingCity>", BoxLabelInfo.ShippingAddress.City)
                    TextScript = TextScript.Replace("<ShippingState>", BoxLabelInfo.ShippingAddress.State)
                    TextScript = TextScript.Replace("<ShippingZipCode>", BoxLabelInfo.ShippingAddress.ZipCode)
                    ' The PO number comes from the store order header found by the work order's
                    ' OrderId and the box row's CustomerId, not from BoxLabelInfo.PONumber.
                    TextScript = TextScript.Replace("<PONumber>", objDataManagerSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drBoxes("CustomerId"))("PONumber").ToString().Trim)

                End If 'modo lleno

                ' This step runs only when a barcode template is supplied. Its <ArmelliniBoxId>
                ' token is filled first, and the result then replaces <ArmelliniBarCode> in the
                ' label.
                If Not String.IsNullOrEmpty(ArmelliniBarCode) Then
                    Dim ArmelliniBoxId As String
                    ' Keeps the last six digits of the box id: 42 becomes "000042", and 1234567
                    ' becomes "234567".
                    ArmelliniBoxId = BoxId.ToString("#000000")
                    ArmelliniBoxId = Right(ArmelliniBoxId, 6)
                    TextScript = TextScript.Replace("<ArmelliniBarCode>", ArmelliniBarCode.Replace("<ArmelliniBoxId>", ArmelliniBoxId))
                End If

                ' Repeats the completed label, so a LabelsQuantity of 3 gives three identical
                ' copies back to back, and a value of 1 or less gives one copy.
                If LabelsQuantity > 1 Then
                    Dim n As Integer
                    Dim SingleLabel As String = TextScript

                    For n = 2 To LabelsQuantity
                        TextScript &= SingleLabel
                    Next
                End If

                LabelList &= TextScript
                nLabel = nLabel + 1
                ' Moves to the next template and wraps to the first one when past the end, or when
                ' the next template is the final empty segment. With ["A", ""], both passes
                ' therefore print template A.
                If nLabel > ScriptList.Count - 1 OrElse (nLabel = ScriptList.Count - 1 AndAlso ScriptList.Item(nLabel).Trim = "") Then nLabel = 0
                LabelsCount = LabelsCount + 1
            Loop
            LabelList &= LabelStore
        Else 'copy
            'label for the boxes with the information DRBOXES

            'keep in mind that drBoxes is the work order lines to print in this case box
            drBoxes = drBoxes

            ' Outside copy mode only the first template is filled, once.
            PrinterScript = ScriptList.Item(nLabel) 'asign the label 0 to print script

            ' For this one customer code, the Alias column is written into the work-order row
            ' itself, so later reads of CustomerCode on the same row, including the caller's, see
            ' the alias.
            If drWorkOrder("CustomerCode").ToString.Trim = "ML01990" Then
                drWorkOrder("CustomerCode") = drWorkOrder("Alias")
            End If

            If LabelPrintingMode = LabelPrintingMode.FillOut Then 'modo lleno
                'lines of the invoice we are going to print the company that is making this delivery
                PrinterScript = PrinterScript.Replace("<Customer>", drWorkOrder("CustomerCode").ToString.Trim)

                'lines of the invoice we are going to print the shipping address of the company
                PrinterScript = PrinterScript.Replace("<ShippingStreet>", BoxLabelInfo.ShippingAddress.Street)

                PrinterScript = PrinterScript.Replace("<ShippingCity>", BoxLabelInfo.ShippingAddress.City)

                PrinterScript = PrinterScript.Replace("<ShippingState>", BoxLabelInfo.ShippingAddress.State)

                PrinterScript = PrinterScript.Replace("<ShippingZipCode>", BoxLabelInfo.ShippingAddress.ZipCode)

                'lines of the invoice we are going to print the customer po number of the order line of the delivery
                PrinterScript = PrinterScript.Replace("<PONumber>", BoxLabelInfo.PONumber)
            End If 'modo lleno

            'nueva info del delivery print 


            PrinterScript = PrinterScript.Replace("<CompanyCode>", BoxLabelInfo.CompanyAddress.Code)
            PrinterScript = PrinterScript.Replace("<Company>", BoxLabelInfo.CompanyAddress.Name)
            PrinterScript = PrinterScript.Replace("<CompanyTollFree>", BoxLabelInfo.CompanyAddress.TollFree)
            PrinterScript = PrinterScript.Replace("<CompanyStreet>", BoxLabelInfo.CompanyAddress.Street)
            PrinterScript = PrinterScript.Replace("<CompanyCity>", BoxLabelInfo.CompanyAddress.City)
            PrinterScript = PrinterScript.Replace("<CompanyState>", BoxLabelInfo.CompanyAddress.State)
            PrinterScript = PrinterScript.Replace("<CompanyZipCode>", BoxLabelInfo.CompanyAddress.ZipCode)

            PrinterScript = PrinterScript.Replace("<Order>", Format(BoxLabelInfo.OrderId, "#000000"))
            PrinterScript = PrinterScript.Replace("<Slot>", BoxLabelInfo.SlotNumber)

            PrinterScript = PrinterScript.Replace("<SscNumber>", BoxLabelInfo.SscNumber)
            PrinterScript = PrinterScript.Replace("<Product>", BoxLabelInfo.ProductName)

            'lines of the invoice we have to send the number of boxes of the lines of the delivery
            If drBoxes.IsNull("LabelId") Then
                PrinterScript = PrinterScript.Replace("<LineBoxes>", Format(BoxLabelInfo.LineBoxes, "#0000"))
            Else
                PrinterScript = PrinterScript.Replace("<LineBoxes>", Format(CInt(drBoxes("LabelId").ToString()), "#0000"))
            End If
            Dim BoxStr As String
            Dim dtBox As New DataTable
            Dim conString As New SqlClient.SqlConnection(Me.GetConnString)
            BoxStr = "SELECT Boxes FROM tblOrderLines WHERE OrderId = @OrderId AND LineId = @LineId"
            Dim dad As New SqlDataAdapter(BoxStr, conString)
            dad.SelectCommand.Parameters.AddWithValue("@OrderId", drWorkOrder("OrderId"))
            dad.SelectCommand.Parameters.AddWithValue("@LineId", drWorkOrder("LineId"))
            dad.Fill(dtBox)

            Dim Boxes As String
            Try
                Boxes = dtBox.Rows(0)("Boxes")
            Catch
                Return String.Empty
            End Try


            PrinterScript = PrinterScript.Replace("<OrderBoxes>", Boxes.PadLeft(4, "0"))


            PrinterScript = PrinterScript.Replace("<BoxCode>", BoxLabelInfo.BoxCode)
            ' Unlike the copy branch, <Pack> is filled from the work order's unitsPerBox here, not
            ' from BoxLabelInfo.Pack.
            PrinterScript = PrinterScript.Replace("<Pack>", drWorkOrder("unitsPerBox").ToString)

            PrinterScript = PrinterScript.Replace("<unitsPerBox>", drWorkOrder("unitsPerBox").ToString)

            PrinterScript = PrinterScript.Replace("<4COM>", drWorkOrder("CustomerReference").ToString)
            PrinterScript = PrinterScript.Replace("<stemsPerBunch>", StemsPerBunch)

            Dim customercomments As String
            customercomments = drWorkOrder("CustomerComments").ToString
            Dim ab As Array
            ab = Split(customercomments, "_$_")
            If ab.Length = 3 Then
                Dim CommentText As String = ab(0).ToString
                Dim CustomerCode As String = ab(1).ToString
                Dim SONumber As String = ab(2).ToString
                If CommentText.Length < 29 Then
                    PrinterScript = PrinterScript.Replace("<Comment1>", CommentText)
                    PrinterScript = PrinterScript.Replace("<Comment2>", "")
                ElseIf CommentText.Length >= 29 And CommentText.Length <= 48 Then
                    PrinterScript = PrinterScript.Replace("<Comment1>", CommentText.Substring(0, 29))
                    PrinterScript = PrinterScript.Replace("<Comment2>", CommentText.Substring(29))
                Else
                    PrinterScript = PrinterScript.Replace("<Comment1>", CommentText.Substring(0, 29))
                    PrinterScript = PrinterScript.Replace("<Comment2>", CommentText.Substring(29, CommentText.Length - 29))
                End If
                PrinterScript = PrinterScript.Replace("<CustomerCode>", CustomerCode)

                PrinterScript = PrinterScript.Replace("<SONumber>", SONumber)

            Else
                If customercomments.Length < 19 Then
                    PrinterScript = PrinterScript.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString)
                    PrinterScript = PrinterScript.Replace("<Comment2>", "")
                ElseIf customercomments.Length >= 19 And customercomments.Length <= 38 Then
                    PrinterScript = PrinterScript.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString.Substring(0, 19))
                    PrinterScript = PrinterScript.Replace("<Comment2>", drWorkOrder("CustomerComments").ToString.Substring(19))
                Else
                    PrinterScript = PrinterScript.Replace("<Comment1>", drWorkOrder("CustomerComments").ToString.Substring(0, 19))
                    PrinterScript = PrinterScript.Replace("<Comment2>", drWorkOrder("CustomerComments").ToString.Substring(19, customercomments.Length - 19))
                End If

                PrinterScript = PrinterScript.Replace("<CustomerCode>", "")

                PrinterScript = PrinterScript.Replace("<SONumber>", "")
            End If

            PrinterScript = PrinterScript.Replace("<Employee>", BoxLabelInfo.Employee)

            PrinterScript = PrinterScript.Replace("<Carrier>", BoxLabelInfo.Carrier.Name)
            PrinterScript = PrinterScript.Replace("<DueDay>", BoxLabelInfo.DueDate.Day.ToString)
            PrinterScript = PrinterScript.Replace("<PullDate>", BoxLabelInfo.UPC.PullDate)
            PrinterScript = PrinterScript.Replace("<UPC>", BoxLabelInfo.UPC.UPCNumber)
            PrinterScript = PrinterScript.Replace("<RetailPrice>", BoxLabelInfo.UPC.RetailPrice)

            PrinterScript = PrinterScript.Replace("<DueDate>", BoxLabelInfo.DueDate.ToString("MM/dd/yyyy"))

            Dim tempVendorCode As String
            If BoxLabelInfo.VendorCode.Trim.Length > 4 Then
                tempVendorCode = BoxLabelInfo.VendorCode.Trim.Substring(0, 4)
            Else
                tempVendorCode = BoxLabelInfo.VendorCode.Trim
            End If
            PrinterScript = PrinterScript.Replace("<VendorCode>", tempVendorCode)
            PrinterScript = PrinterScript.Replace("<ExternalSequenceNumber>", BoxLabelInfo.ExternalSequenceNumber.ToString("#00"))
            PrinterScript = PrinterScript.Replace("<OrderLineComments>", BoxLabelInfo.OrderLineComments.Trim())
            PrinterScript = PrinterScript.Replace("<UPCComments>", BoxLabelInfo.UPC.UPCComments)

            PrinterScript = PrinterScript.Replace("<IntegrationCode>", BoxLabelInfo.IntegrationCode)
            PrinterScript = PrinterScript.Replace("<ProductionWorkOrderId>", BoxLabelInfo.ProductionWorkOrderId)
            PrinterScript = PrinterScript.Replace("<WOEmployee>", BoxLabelInfo.WOEmployee)

            BoxId = drBoxes("BoxId")
            TextScript = PrinterScript.Replace("<BoxId>", Format(BoxId, "#0000000000"))

            ' Because the box row's address is written into BoxLabelInfo, any caller holding the
            ' same object afterwards sees this box's shipping fields.
            If LabelPrintingMode = LabelPrintingMode.FillOutPerBox Then 'modo lleno
                If Not drBoxes("Customer") Is DBNull.Value Then
                    BoxLabelInfo.Customer.Name = CStr(drBoxes("Customer")).Trim.ToUpper
                Else
                    BoxLabelInfo.Customer.Name = ""
                End If

                If Not drBoxes("Phone") Is DBNull.Value Then
                    BoxLabelInfo.ShippingAddress.Phone = CStr(drBoxes("Phone")).Trim
                Else
                    BoxLabelInfo.ShippingAddress.Phone = ""
                End If

                If Not drBoxes("Address") Is DBNull.Value Then
                    BoxLabelInfo.ShippingAddress.Street = CStr(drBoxes("Address")).Trim
                Else
                    BoxLabelInfo.ShippingAddress.Street = ""
                End If

                If Not drBoxes("City") Is DBNull.Value Then
                    BoxLabelInfo.ShippingAddress.City = CStr(drBoxes("City")).Trim
                Else
                    BoxLabelInfo.ShippingAddress.City = ""
                End If

                If Not drBoxes("State") Is DBNull.Value Then
                    BoxLabelInfo.ShippingAddress.State = CStr(drBoxes("State")).Trim
                Else
                    BoxLabelInfo.ShippingAddress.State = ""
                End If

                If Not drBoxes("ZipCode") Is DBNull.Value Then
                    BoxLabelInfo.ShippingAddress.ZipCode = CStr(drBoxes("ZipCode")).Trim
                Else
                    BoxLabelInfo.ShippingAddress.ZipCode = ""
                End If

                TextScript = TextScript.Replace("<Customer>", BoxLabelInfo.Customer.Name)
                TextScript = TextScript.Replace("<ShippingStreet>", BoxLabelInfo.ShippingAddress.Street)
                TextScript = TextScript.Replace("<ShippingCity>", BoxLabelInfo.ShippingAddress.City)
                TextScript = TextScript.Replace("<ShippingState>", BoxLabelInfo.ShippingAddress.State)
                TextScript = TextScript.Replace("<ShippingZipCode>", BoxLabelInfo.ShippingAddress.ZipCode)
                TextScript = TextScript.Replace("<PONumber>", objDataManagerSales.GetStoreOrderHeader(drWorkOrder("OrderId"), drBoxes("CustomerId"))("PONumber").ToString().Trim)

            End If 'modo lleno

            If Not String.IsNullOrEmpty(ArmelliniBarCode) Then
                Dim ArmelliniBoxId As String
                ArmelliniBoxId = BoxId.ToString("#000000")
                ArmelliniBoxId = Right(ArmelliniBoxId, 6)
                TextScript = TextScript.Replace("<ArmelliniBarCode>", ArmelliniBarCode.Replace("<ArmelliniBoxId>", ArmelliniBoxId))
            End If

            If LabelsQuantity > 1 Then
                Dim n As Integer
                Dim SingleLabel As String = TextScript

                For n = 2 To LabelsQuantity
                    TextScript &= SingleLabel
                Next
            End If

            LabelList &= TextScript
            nLabel = nLabel + 1
            ' nLabel isn't read again in this branch, so this wrap has no effect on the single
            ' label returned.
            If nLabel > ScriptList.Count - 1 Then nLabel = 0


        End If 'copy

        ' Holds two labels in copy mode and one label otherwise, each repeated LabelsQuantity
        ' times.
        Return LabelList
    End Function


#End Region


    ''' <summary>
    ''' Reads MaxDiffLabelPerRow for one shipping label id from the printer model scripts table. The
    ''' function has no declared return type, so it returns the integer as a String held in an
    ''' Object.
    ''' </summary>
    Public Function GetMaxDiffLabelPerRow(LabelType As Integer)
        Dim SqlStr As String = ""
        Dim conString As New SqlClient.SqlConnection(Me.GetConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim IsOK As String = ""

        SqlStr = "SELECT MaxDiffLabelPerRow FROM tblShippingLabelPrinterModelScripts "
        SqlStr &= " WHERE ShippingLabelId = @ShippingLabelId"

        cmd.Connection = conString
        ' The connection is opened before the Try block, so an open failure propagates directly.
        ' Once it is open, Finally always closes and disposes it.
        cmd.Connection.Open()
        Try

            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr
            cmd.Parameters.AddWithValue("@ShippingLabelId", LabelType)
            ' CInt turns a missing row (Nothing) into 0 before the value is stored as text, so an
            ' unknown label id returns "0".
            IsOK = CInt(cmd.ExecuteScalar())

        Catch ex As Exception
            Throw ex
        Finally
            conString.Close()
            conString.Dispose()
            cmd.Dispose()
        End Try
        Return IsOK
    End Function

    ''' <summary>
    ''' Counts scanned boxes across all lines of one production work order. Final-inventory rows are
    ''' joined to lines through their WorkOrderId column, and boxes with Status -1 are excluded.
    ''' </summary>
    Public Function GetBoxesScannedByProductionWorkOrderId(ProductionWorkOrderId As Integer) As Integer
        Dim SqlStr As String = ""
        Dim conString As New SqlClient.SqlConnection(Me.GetConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim BoxesScanned As Integer

        ' COUNT of a column skips nulls, so lines with no matching inventory add 0. An aggregate
        ' without GROUP BY always returns one row, so an unknown work order also gives 0 rather
        ' than no result.
        SqlStr = "SELECT ISNULL(COUNT(tblFinalProductInventory.BoxId),0) AS BoxesScanned"

        SqlStr &= " FROM tblProductionWorkOrders INNER JOIN tblProductionWorkOrderLines"
        SqlStr &= " ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId"
        SqlStr &= " LEFT OUTER JOIN tblFinalProductInventory"
        SqlStr &= " ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId"
        ' Putting the status filter in the join condition, rather than in WHERE, drops only the
        ' excluded inventory rows while every work-order line stays in the outer join.
        SqlStr &= " AND tblFinalProductInventory.Status <>-1 "
        SqlStr &= " WHERE tblProductionWorkOrders.ProductionWorkOrderId = @ProductionWorkOrderId"

        cmd.Connection = conString
        cmd.Connection.Open()
        Try

            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr
            cmd.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrderId)
            ' The scalar count is converted to Integer when assigned.
            BoxesScanned = cmd.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            conString.Close()
            conString.Dispose()
            cmd.Dispose()

        End Try

        Return BoxesScanned
    End Function

    ''' <summary>
    ''' Same count as the work-order version, but limited to a single production work-order line,
    ''' with no join to the header table.
    ''' </summary>
    Public Function GetBoxesScannedByProductionWorkOrderLineId(ProductionWorkOrderLineId As Integer) As Integer
        Dim SqlStr As String = ""
        Dim conString As New SqlClient.SqlConnection(Me.GetConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim BoxesScanned As Integer

        SqlStr = "SELECT ISNULL(COUNT(tblFinalProductInventory.BoxId),0) AS BoxesScanned"

        ' The left join keeps the line even when it has no inventory, so the count is 0 in that
        ' case and also for an unknown line id.
        SqlStr &= " FROM tblProductionWorkOrderLines LEFT OUTER JOIN tblFinalProductInventory"
        SqlStr &= " ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId"
        SqlStr &= " AND tblFinalProductInventory.Status <> -1 "
        SqlStr &= " WHERE tblProductionWorkOrderLines.ProductionWorkOrderLineId = @ProductionWorkOrderLineId"

        cmd.Connection = conString
        cmd.Connection.Open()
        Try

            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr
            cmd.Parameters.AddWithValue("@ProductionWorkOrderLineId", ProductionWorkOrderLineId)
            BoxesScanned = cmd.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            conString.Close()
            conString.Dispose()
            cmd.Dispose()

        End Try

        Return BoxesScanned
    End Function

    ''' <summary>
    ''' Returns the Prefix column of every row in the general settings table as a DataTable built by
    ''' the inherited GetDataTable.
    ''' </summary>
    Public Function GetCodeHarver() As DataTable
        Dim SqlStr As String = "  SELECT Prefix"
        SqlStr &= " FROM [dbo].[Settings.General]"

        Return GetDataTable(SqlStr)
    End Function

End Class
