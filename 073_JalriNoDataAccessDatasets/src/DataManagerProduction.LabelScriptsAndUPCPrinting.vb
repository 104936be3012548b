' Builds printer command scripts for box shipping labels and sends UPC label text to printers for
' production work orders. GetShippingLabelPrinterScript builds one fixed-layout label per box id
' from a BoxLabeInfo. It repeats each label for the requested copy count and returns the combined
' script to the caller. The PrintUPCs overloads read a work-order row, fetch the line's UPC
' comments through a stored procedure and look up the customer group's pull-date coding flag; they
' clean up the values and pass them to GetUPCText and then PrintLabels, and combo work orders get
' one label run per recipe component. PrintUPCsString builds the same text without printing it,
' and GetSscNumber turns a slot into a GS1 SSCC number.
Imports JalriNo.DataAccess
Imports System.Data
Imports System.Data.SqlClient

Imports System.Web
Imports Newtonsoft.Json
Imports GalviNor.Azure.EventGridV4
Imports JalriNo.Tools
Imports JalriNo.GS1.Controller

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon
    ''' <summary>
    ''' Uses zeros as the company prefix and the slot as the serial reference, with the prefix sized
    ''' so that prefix and serial together take 16 characters. The result is whatever the
    ''' Gs1SsccIdentificationNumber object builds from those two parts, trimmed. For example, slot
    ''' "12345" (5 characters) gets a prefix of 11 zeros. The slot must be 16 characters or fewer,
    ''' because Left with a negative length throws.
    ''' </summary>
    Public Function GetSscNumber(ByVal Slot As String) As String
        Dim objGs1SsccIdentificationNumber As New Gs1SsccIdentificationNumber
        Dim ProductNumber As Int32
        Dim Zeros As String = "0000000000000000"
        ProductNumber = Slot.Length

        Zeros = Left(Zeros, Zeros.Length - Slot.Length)

        objGs1SsccIdentificationNumber.CompanyPrefix = Zeros
        objGs1SsccIdentificationNumber.SerialReference = Slot
        Slot = objGs1SsccIdentificationNumber.FullNumber
        Return Slot.Trim
    End Function

    ''' <summary>
    ''' Builds the printer script for box labels of type 7 or 9: one label block per entry in
    ''' BoxIds, each block repeated LabelsQuantity times, and all blocks joined in BoxIds order. Any
    ''' other LabelTypeId, or an empty BoxIds array, returns an empty string. chrEndLine is the line
    ''' terminator the caller passes for the target printer. Example: two box ids with
    ''' LabelsQuantity 3 give six labels, three for the first box and then three for the second.
    ''' </summary>
    Public Function GetShippingLabelPrinterScript(ByVal LabelTypeId As Integer, ByVal LabelInfo As BoxLabeInfo, ByVal BoxIds As Integer(), ByVal chrEndLine As String, ByVal LabelsQuantity As Integer) As String
        Dim strTempScript As String = ""
        Dim strPrinterScript As String = ""
        Dim BoxId As Integer
        Dim Slot As String

        ' The slot is trimmed and cut to at most 11 characters, and a missing slot becomes empty,
        ' so the Space(11 - length) padding on the SCC line never gets a negative count.
        If LabelInfo.SlotNumber IsNot Nothing Then
            If LabelInfo.SlotNumber.Trim.Length > 11 Then
                Slot = Left(LabelInfo.SlotNumber.Trim, 11)
            Else
                Slot = LabelInfo.SlotNumber.Trim
            End If
        Else
            Slot = ""
        End If
        ' The normalized slot is written back into LabelInfo, so the label lines below read the
        ' same value of at most 11 characters.
        LabelInfo.SlotNumber = Slot
        Select Case LabelTypeId
            Case 7 'Box Labels
                For Each BoxId In BoxIds
                    ' Each block opens with two commands prefixed by the STX control character
                    ' (ChrW(2)), then the layout lines, and ends with the "E" line added further
                    ' down.
                    strTempScript = ChrW(2) & "Kf0040"
                    strTempScript += ChrW(2) & "L"
                    strTempScript += "D11" & chrEndLine
                    ' The slot is padded with spaces to exactly 11 characters; for example,
                    ' "AB123" gets six trailing spaces.
                    strTempScript += "1911S00¦0270¦0010¦0150¦0120" & LabelInfo.SlotNumber & Space(11 - LabelInfo.SlotNumber.Length) & chrEndLine  'Print SCC Code
                    strTempScript += "1911S00¦0290¦0230¦0060¦0050¦PO#  " & LabelInfo.PONumber & chrEndLine
                    strTempScript += "1911S00¦0245¦0010¦0050¦0040" & LabelInfo.Pack.ToString & " PACK, " & LabelInfo.ProductName & chrEndLine
                    strTempScript += "1911S00¦0225¦0010¦0026¦0024¦Consumer UPC: " & LabelInfo.UPC.UPCNumber & chrEndLine
                    strTempScript += "1911S00¦0203¦0010¦0032¦0028¦Sell By: " & LabelInfo.UPC.PullDate & chrEndLine
                    strTempScript += "1911S00¦0172¦0210¦0028¦0028¦Ship To:" & chrEndLine
                    strTempScript += "1911S00¦0155¦0210¦0030¦0030" & LabelInfo.ShippingAddress.Name.ToUpper & chrEndLine
                    strTempScript += "1911S00¦0140¦0210¦0027¦0027" & LabelInfo.ShippingAddress.Street & chrEndLine
                    strTempScript += "1911S00¦0125¦0210¦0027¦0027" & LabelInfo.ShippingAddress.City & ", " & LabelInfo.ShippingAddress.State & " " & LabelInfo.ShippingAddress.ZipCode & chrEndLine
                    strTempScript += "1911S00¦0110¦0210¦0027¦0027" & LabelInfo.ShippingAddress.Phone & chrEndLine
                    strTempScript += "1911S00¦0172¦0010¦0028¦0028¦From:" & chrEndLine
                    strTempScript += "1911S00¦0155¦0010¦0030¦0030" & LabelInfo.CompanyAddress.Name.ToUpper & chrEndLine
                    strTempScript += "1911S00¦0140¦0010¦0027¦0027" & LabelInfo.CompanyAddress.Street & chrEndLine
                    strTempScript += "1911S00¦0125¦0010¦0027¦0027" & LabelInfo.CompanyAddress.City & ", " & LabelInfo.CompanyAddress.State & " " & LabelInfo.CompanyAddress.ZipCode & chrEndLine
                    strTempScript += "1911S00¦0110¦0010¦0027¦0027" & LabelInfo.CompanyAddress.TollFree & chrEndLine
                    strTempScript += "1X11000¦0090¦0005¦l¦0393¦0002" & chrEndLine
                    strTempScript += "1X11000¦0050¦0180¦l¦0002¦0038" & chrEndLine
                    strTempScript += "1X11000¦0050¦0320¦l¦0002¦0038" & chrEndLine
                    ' A box id of 0 puts an empty line where the barcode line would go, so the
                    ' block keeps the same number of lines.
                    If BoxId = 0 Then
                        strTempScript += chrEndLine
                    Else
                        ' The box id is zero-padded to ten digits, so 4521 prints as "0000004521".
                        strTempScript += "1D63023¦0050¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                    End If
                    ' The order id is padded to at least five digits, so 87 prints as "00087";
                    ' larger ids keep all their digits.
                    strTempScript += "1911S00¦0055¦0200¦0030¦0025¦Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    strTempScript += "1911S00¦0055¦0340¦0052¦0035" & LabelInfo.BoxCode & " " & LabelInfo.Pack.ToString & chrEndLine
                    ' Line and order box counts print as four-digit padded values, so box 3 of 12
                    ' becomes "0003/0012".
                    strTempScript += "1911S00¦0070¦0200¦0040¦0040" & Format(LabelInfo.LineBoxes, "#0000") & "/" & Format(LabelInfo.OrderBoxes, "#0000") & vbCr
                    strTempScript += "1911S00¦0032¦0050¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    strTempScript += "1911S00¦0032¦0270¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine

                    If BoxId = 0 Then
                        strTempScript += chrEndLine
                        strTempScript += chrEndLine
                    Else
                        ' Two more barcode lines for the same box id, at two horizontal positions;
                        ' a zero id gets two empty lines instead, so the line count matches.
                        strTempScript += "1D63023¦0000¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                        strTempScript += "1D63023¦0000¦0250" & Format(BoxId, "#0000000000") & chrEndLine
                    End If
                    strTempScript += "E" & chrEndLine
                    ' The broken-bar characters only separate fields for readability and are
                    ' stripped before sending. The replace runs over the whole block, so a broken
                    ' bar inside any data value, such as a name, address or PO number, is removed
                    ' too.
                    strTempScript = strTempScript.Replace("¦", "")
                    ' The finished single label is copied and appended until the block holds
                    ' LabelsQuantity copies; a quantity of 0 or 1 leaves one copy. For example, a
                    ' quantity of 3 appends the single label twice more.
                    If LabelsQuantity > 1 Then
                        Dim strSingleLabel As String = strTempScript
                        For i = 2 To LabelsQuantity
                            strTempScript += strSingleLabel
                        Next
                    End If
                    ' Each box's block goes after the blocks of the earlier boxes, so the result
                    ' follows the order of BoxIds.
                    strPrinterScript += strTempScript
                Next
            ' The type 9 layout has no slot line and no ship-to address. It prints the customer
            ' name and the product name cut to its first 16 characters, and puts the company name,
            ' city, state and toll-free number on one line. The box id, order and employee lines
            ' match type 7.
            Case 9 'Box Labels Bollard
                For Each BoxId In BoxIds
                    strTempScript = ChrW(2) & "Kf0040"
                    strTempScript += ChrW(2) & "L"
                    strTempScript += "D11" & chrEndLine
                    strTempScript += "1911S00¦0300¦0010¦0100¦0070¦PO# " & LabelInfo.PONumber & chrEndLine
                    strTempScript += "1911S00¦0260¦0010¦0100¦0065¦" & Left(LabelInfo.ProductName, 16) & "/" & LabelInfo.Pack.ToString & " PK" & chrEndLine
                    strTempScript += "1911S00¦0220¦0010¦0100¦0070¦BOX CODE: " & LabelInfo.BoxCode & chrEndLine
                    strTempScript += "1911S00¦0180¦0010¦0100¦0070¦GD: " & LabelInfo.UPC.PullDate & chrEndLine
                    strTempScript += "1911S00¦0140¦0010¦0100¦0065¦" & LabelInfo.Customer.Name & chrEndLine
                    strTempScript += "1911S00¦0095¦0010¦0050¦0030¦" & LabelInfo.CompanyAddress.Name & Space(4) & LabelInfo.CompanyAddress.City & ", " & LabelInfo.CompanyAddress.State & Space(4) & "Toll Free: " & LabelInfo.CompanyAddress.TollFree & chrEndLine
                    strTempScript += "1X11000¦0090¦0005¦l¦0393¦0002" & chrEndLine
                    strTempScript += "1X11000¦0050¦0180¦l¦0002¦0038" & chrEndLine
                    strTempScript += "1X11000¦0050¦0320¦l¦0002¦0038" & chrEndLine
                    If BoxId = 0 Then
                        strTempScript += chrEndLine
                    Else
                        strTempScript += "1D63023¦0050¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                    End If
                    strTempScript += "1911S00¦0055¦0200¦0030¦0025¦Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    strTempScript += "1911S00¦0055¦0340¦0052¦0035" & LabelInfo.BoxCode & " " & LabelInfo.Pack.ToString & chrEndLine
                    strTempScript += "1911S00¦0070¦0200¦0040¦0040" & Format(LabelInfo.LineBoxes, "#0000") & "/" & Format(LabelInfo.OrderBoxes, "#0000") & vbCr

                    strTempScript += "1911S00¦0032¦0050¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    strTempScript += "1911S00¦0032¦0270¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    If BoxId = 0 Then
                        strTempScript += chrEndLine
                        strTempScript += chrEndLine
                    Else
                        strTempScript += "1D63023¦0000¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                        strTempScript += "1D63023¦0000¦0250" & Format(BoxId, "#0000000000") & chrEndLine
                    End If



                    strTempScript += "E" & chrEndLine
                    strTempScript = strTempScript.Replace("¦", "")
                    If LabelsQuantity > 1 Then
                        Dim strSingleLabel As String = strTempScript
                        For i = 2 To LabelsQuantity
                            strTempScript += strSingleLabel
                        Next
                    End If
                    strPrinterScript += strTempScript
                Next
        End Select

        Return strPrinterScript
    End Function

    ''' <summary>
    ''' Runs the GetUPCComments stored procedure for the order line and returns the UPCComments
    ''' column of the first row of the first table. The procedure must return at least one row,
    ''' since Rows(0) on an empty table throws. A database null comes back as an empty string
    ''' through DBNull.ToString.
    ''' </summary>
    Public Function GetUPCComments(ByVal OrderLineId As Integer) As String
        Dim SqlParameters As New List(Of SqlParameter)
        SqlParameters.Add(New SqlParameter("@LineId", OrderLineId))
        Dim Ds As DataSet = ExecuteProcedureDataSet("GetUPCComments", SqlParameters)
        Return Ds.Tables(0).Rows(0)("UPCComments").ToString
    End Function

    ' New Printing System
    Public Function PrintUPCs(ByVal PrinterModel As DataManagerPrinting.PrinterModel, ByVal PrinterName As String, ByVal UPCType As Integer, ByVal Slot As String, ByVal drWorkOrder As DataRow) As Boolean
        ' Prints the UPC labels for one work-order row and takes the label quantity from the row's
        ' Boxes column. A single product prints one run; a combo prints one run per component of
        ' its recipe. The result is the PrintLabels outcome of the last run only, and it is False
        ' when GetUPCText returns empty text or a combo recipe has no rows.
        Dim UpcText As String
        Dim strComments = GetUPCComments(drWorkOrder("LineId"))
        Dim PullDate2 As String = ""
        Dim PullDate As String
        Dim UPC As String
        Dim BoxQuantity As Integer
        Dim ProductName As String
        Dim RetailPrice As String
        Dim recipeId As Integer

        Dim ValidReturn As Boolean


        ' Looks up the customer group's pull-date coding flag once for the whole call; the flag
        ' decides below whether each pull date is split into two codes.
        Dim CustomersWithPullDateCode = UsePullDateCoded(drWorkOrder("CustomerId"))
        UPC = CStr(drWorkOrder("UPC")).Trim
        PullDate = CStr(drWorkOrder("PullDate")).Trim
        RetailPrice = CStr(drWorkOrder("RetailPrice")).Trim
        recipeId = drWorkOrder("RecipeId")
        Dim TypeProduct As DataManagerProducts.ProductTypes = CInt(drWorkOrder("ProductId"))
        If drWorkOrder("IsCombo") = 0 Then
            ' Label quantity is boxes times pack size; for example, 4 boxes of a 6 pack give 24.
            BoxQuantity = drWorkOrder("Boxes") * drWorkOrder("Pack")  'THIS IS PACKS QUAN
            ProductName = CStr(drWorkOrder("Name")).Trim
            'UPC Printing Fix
            If UPC = "-" Then
                ' A single dash in the UPC, price or pull date column is turned into an empty
                ' string before it reaches GetUPCText.
                UPC = ""
            End If
            If RetailPrice = "-" Then
                RetailPrice = ""
            End If
            If PullDate = "-" Then
                PullDate = ""
            End If
            ' Only a flag that is present, not a database null, and equal to 1 triggers the split.
            ' Nothing or DBNull leaves PullDate as it is and PullDate2 empty.
            If Not CustomersWithPullDateCode Is Nothing AndAlso Not CustomersWithPullDateCode Is DBNull.Value Then
                If CInt(CustomersWithPullDateCode) = 1 Then
                    SetUsePullDateCoded(PullDate, PullDate2)
                End If
            End If
            ' This overload passes the last four arguments empty: no customer code, harvest code,
            ' pull date title or extra text.
            UpcText = GetUPCText(PrinterModel, UPCType, ProductName, UPC, RetailPrice, PullDate, Slot, strComments, BoxQuantity, PullDate2, String.Empty, String.Empty, "", "")
            ValidReturn = False
            ' Printing is tried only when GetUPCText produced text; otherwise the result stays
            ' False.
            If Not UpcText = "" Then
                ValidReturn = PrintLabels(PrinterName, UpcText)
            End If

        Else
            ' For combos, the UPCName, UPC, PullDate and RetailPrice columns each hold a list
            ' separated by broken bars, and the entries line up by position with the rows of the
            ' combo recipe.
            Dim tmpDataManager As New DataManagerProducts(ConnectionString)
            Dim tempName As String
            Dim arrayName As String()
            Dim arrayUPC As String()
            Dim arrayPulldata As String()
            Dim arrayPrice As String()

            tempName = CStr(drWorkOrder("UPCName")).Trim
            arrayName = tempName.Split("¦")

            arrayUPC = UPC.Split("¦")
            arrayPulldata = PullDate.Split("¦")
            arrayPrice = RetailPrice.Split("¦")

            ' Row N of the recipe uses entry N of each list, so every list needs at least as many
            ' entries as the recipe has rows, or the array indexing throws.
            Dim dtComboInfo = tmpDataManager.GetComboRecipe(recipeId)

            Dim ComboIndex As Integer = 0


            For Each drComboInfo As DataRow In dtComboInfo.Rows
                ' Each component's quantity is the work order's boxes times that component's
                ' Quantity; for example, 5 boxes with a component quantity of 2 give 10.
                BoxQuantity = drWorkOrder("Boxes") * drComboInfo("Quantity")
                ProductName = arrayName(ComboIndex)
                UPC = arrayUPC(ComboIndex)
                PullDate = arrayPulldata(ComboIndex)
                RetailPrice = arrayPrice(ComboIndex)

                If Not CustomersWithPullDateCode Is Nothing AndAlso Not CustomersWithPullDateCode Is DBNull.Value Then
                    If CInt(CustomersWithPullDateCode) = 1 Then
                        SetUsePullDateCoded(PullDate, PullDate2)
                    End If
                End If

                UpcText = GetUPCText(PrinterModel, UPCType, ProductName, UPC, RetailPrice, PullDate, Slot, strComments, BoxQuantity, PullDate2, String.Empty, String.Empty, "", "")
                ' ValidReturn is reset for each component, so the returned value reflects only the
                ' last component's print.
                ValidReturn = False
                If Not UpcText = "" Then
                    ValidReturn = PrintLabels(PrinterName, UpcText)
                End If
                ComboIndex += 1
            Next

        End If

        Return ValidReturn
    End Function

    ' New Printing System
    Public Function PrintUPCs(ByVal PrinterModel As DataManagerPrinting.PrinterModel, ByVal PrinterName As String, ByVal UPCType As Integer, ByVal Slot As String, ByVal drWorkOrder As DataRow, ByVal BoxIds As String) As Boolean
        ' Works like the row-based overload above, except that the label quantity comes from a
        ' comma-separated list of box ids instead of the row's Boxes column; the box ids
        ' themselves are not printed here.
        Dim UpcText As String
        Dim strComments = GetUPCComments(drWorkOrder("LineId"))
        Dim PullDate2 As String = ""
        Dim PullDate As String
        Dim UPC As String
        Dim BoxQuantity As Integer
        Dim ProductName As String
        Dim RetailPrice As String
        Dim ShipDate As String
        Dim recipeId As Integer
        Dim ValidReturn As Boolean

        Dim arrayBoxIds As String()

        arrayBoxIds = BoxIds.Split(",")
        ' The count is one less than the number of comma-separated parts, which matches a list
        ' with a trailing comma: "101,102,103," splits into four parts and gives 3.
        Dim TotalLabelsQuantity = arrayBoxIds.Length - 1
        Dim CustomersWithPullDateCode = UsePullDateCoded(drWorkOrder("CustomerId"))
        UPC = CStr(drWorkOrder("UPC")).Trim
        PullDate = CStr(drWorkOrder("PullDate")).Trim
        RetailPrice = CStr(drWorkOrder("RetailPrice")).Trim
        recipeId = drWorkOrder("RecipeId")
        Dim TypeProduct As DataManagerProducts.ProductTypes = CInt(drWorkOrder("ProductId"))
        If drWorkOrder("IsCombo") = 0 Then
            ' For example, 3 labels counted from BoxIds with a pack of 6 give a quantity of 18.
            BoxQuantity = TotalLabelsQuantity * drWorkOrder("Pack")  'THIS IS PACKS QUAN
            ProductName = CStr(drWorkOrder("Name")).Trim
            'UPC Printing Fix
            If UPC = "-" Then
                UPC = ""
            End If
            If RetailPrice = "-" Then
                RetailPrice = ""
            End If
            If PullDate = "-" Then
                PullDate = ""
            End If
            If Not CustomersWithPullDateCode Is Nothing AndAlso Not CustomersWithPullDateCode Is DBNull.Value Then
                If CInt(CustomersWithPullDateCode) = 1 Then
                    SetUsePullDateCoded(PullDate, PullDate2)
                End If
            End If
            UpcText = GetUPCText(PrinterModel, UPCType, ProductName, UPC, RetailPrice, PullDate, Slot, strComments, BoxQuantity, PullDate2, String.Empty, String.Empty, "", "")
            ValidReturn = False
            If Not UpcText = "" Then
                ValidReturn = PrintLabels(PrinterName, UpcText)
            End If

        Else
            Dim tmpDataManager As New DataManagerProducts(ConnectionString)
            Dim tempName As String
            Dim arrayName As String()
            Dim arrayUPC As String()
            Dim arrayPulldata As String()
            Dim arrayPrice As String()

            tempName = CStr(drWorkOrder("UPCName")).Trim
            arrayName = tempName.Split("¦")

            arrayUPC = UPC.Split("¦")
            arrayPulldata = PullDate.Split("¦")
            arrayPrice = RetailPrice.Split("¦")

            Dim dtComboInfo = tmpDataManager.GetComboRecipe(recipeId)

            Dim ComboIndex As Integer = 0


            For Each drComboInfo As DataRow In dtComboInfo.Rows
                ' Component quantity is the counted box ids times the component's Quantity.
                BoxQuantity = TotalLabelsQuantity * drComboInfo("Quantity")
                ProductName = arrayName(ComboIndex)
                UPC = arrayUPC(ComboIndex)
                PullDate = arrayPulldata(ComboIndex)
                RetailPrice = arrayPrice(ComboIndex)

                If Not CustomersWithPullDateCode Is Nothing AndAlso Not CustomersWithPullDateCode Is DBNull.Value Then
                    If CInt(CustomersWithPullDateCode) = 1 Then
                        SetUsePullDateCoded(PullDate, PullDate2)
                    End If
                End If

                UpcText = GetUPCText(PrinterModel, UPCType, ProductName, UPC, RetailPrice, PullDate, Slot, strComments, BoxQuantity, PullDate2, String.Empty, String.Empty, "", "")
                ValidReturn = False
                If Not UpcText = "" Then
                    ValidReturn = PrintLabels(PrinterName, UpcText)
                End If
                ComboIndex += 1
            Next

        End If

        Return ValidReturn
    End Function

    ''' <summary>
    ''' Returns the PullDateCoded value of the customer's group as a raw scalar. Callers treat
    ''' Nothing and DBNull as "not coded" and convert the value only otherwise.
    ''' </summary>
    Public Function UsePullDateCoded(ByVal CustomerId As Integer) As Object
        ' The customer id is an Integer, so only its numeric text goes into the SQL. The inner
        ' select finds the customer's group id, and the outer select reads that group's flag.
        Dim strSql As String = " SELECT PullDateCoded FROM tblCustomerGroups  WHERE GroupId = " _
            & "(SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString & ")"
        Return GetScalar(strSql)
    End Function

    ''' <summary>
    ''' Splits a two-character pull date into two one-character codes through its ByRef parameters:
    ''' "7K" becomes PullDate "7" and PullDate2 "K". Any other trimmed length, including empty,
    ''' blanks both values, so a coded customer sends empty pull dates on whenever the value is not
    ''' exactly two characters.
    ''' </summary>
    Public Sub SetUsePullDateCoded(ByRef PullDate As String, ByRef PullDate2 As String)
        Dim tempPullDate As String
        tempPullDate = PullDate
        If tempPullDate.Trim.Length = 2 Then
            PullDate = tempPullDate.Substring(0, 1)
            PullDate2 = tempPullDate.Substring(1, 1)
        Else
            PullDate = ""
            PullDate2 = ""
        End If
    End Sub

    ''' <summary>
    ''' Prints one UPC label run from values the caller supplies directly, with no database lookups.
    ''' It returns False without printing when GetUPCText returns empty text, and otherwise returns
    ''' the result of PrintLabels.
    ''' </summary>
    Public Function PrintUPCs(ByVal PrinterModel As DataManagerPrinting.PrinterModel, ByVal PrinterName As String, ByVal UPCType As Integer, ByVal Slot As String, ByVal Name As String, ByVal UPC As String, ByVal PullDate As String, ByVal RetailPrice As String, ByVal UPCComments As String, ByVal Quantity As Integer, ByVal PullDate2 As String, ByVal CodeCustomer As String, ByVal Codeharvest As String, Optional PullDateTitle As String = "", Optional AdditionalText As String = "") As Boolean
        Dim UpcText = GetUPCText(PrinterModel, UPCType, Name, UPC, RetailPrice, PullDate, Slot, UPCComments, Quantity, PullDate2, CodeCustomer, Codeharvest, PullDateTitle, AdditionalText)

        Dim ValidReturn As Boolean = False
        If Not UpcText = "" Then
            ValidReturn = PrintLabels(PrinterName, UpcText)
        End If
        Return ValidReturn
    End Function

    ''' <summary>
    ''' Builds the same UPC label text as the overload above from values the caller supplies, but
    ''' returns it instead of printing, so the caller decides where to send it. The result is empty
    ''' when GetUPCText produced nothing.
    ''' </summary>
    Public Function PrintUPCsString(ByVal PrinterModel As DataManagerPrinting.PrinterModel, ByVal PrinterName As String, ByVal UPCType As Integer, ByVal Slot As String, ByVal Name As String, ByVal UPC As String, ByVal PullDate As String, ByVal RetailPrice As String, ByVal UPCComments As String, ByVal Quantity As Integer, ByVal PullDate2 As String, ByVal CodeCustomer As String, ByVal Codeharvest As String, Optional PullDateTitle As String = "", Optional AdditionalText As String = "") As String
        Dim UpcText = GetUPCText(PrinterModel, UPCType, Name, UPC, RetailPrice, PullDate, Slot, UPCComments, Quantity, PullDate2, CodeCustomer, Codeharvest, PullDateTitle, AdditionalText)

        Dim ValidReturn As Boolean = False
        If Not UpcText = "" Then
        End If
        Return UpcText
    End Function
End Class
