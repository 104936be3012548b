' Builds printer command text for UPC price labels and the HTML for printed work orders.
' GetUPCText first asks DataManagerPrinting for a stored label template for the printer model and
' label type. If one exists, it fills the template's placeholder tokens and wraps the result in
' the model's start, quantity and end symbols. Otherwise it builds one of several built-in layouts
' in two command styles; most of them write every field twice and halve the quantity. Field values
' are kept safe from each layout's delimiter cleanup by swapping hyphens and apostrophes for
' control characters and swapping them back afterwards. PrintWorkOrder either hands off to the
' default work-order rendering or places one special rendering twice, side by side.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Web
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Tools
Imports GalviNor.Core
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

#Region "Tables/Views"

#End Region

#Region "Stored Procedures"

#Region "Code Affecting Operations"
    ''' <summary>
    ''' Returns the whole command text for one print job. A template that is Nothing compares equal
    ''' to "" in VB, so it also leads to the built-in layouts. An UPCTypeId that matches no built-in
    ''' layout returns an empty string. CodeCustomer and Codeharvest are trimmed before any branch,
    ''' so they must not be Nothing. UPC, AdditionalText and PullDateTitle must also not be Nothing
    ''' on the template path. A missing Name is turned into an empty string.
    ''' </summary>
    Public Function GetUPCText(PrinterModel As DataManagerPrinting.PrinterModel, UPCTypeId As Integer, Name As String, UPC As String, RetailPrice As String, PullDate As String, Slot As String, UPCComments As String, Quantity As Integer, PullDate2 As String, CodeCustomer As String, Codeharvest As String, Optional PullDateTitle As String = "", Optional AdditionalText As String = "") As String

        Dim Barcode As String

        Dim NameToPrint2 As String

        ' The helper shares this manager's _dataSource and is used only to fetch the label
        ' template.
        Dim dataManagerPrinting = New DataManagerPrinting(_dataSource)

        'This variable contains the company customer code
        Dim CustomerCode As String

        Dim UPCCompanyCode As String
        Dim NameArray() As String

        Dim i As Integer


        Try
            ' The setting is read on every call. Any exception while reading it leaves an empty
            ' company text, so label building goes on.
            UPCCompanyCode = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UPCCompanyCode = ""
        End Try

        ' When the caller gives no comment, the configured company text fills the comment field in
        ' every layout and in the <UpcComment> token.
        If String.IsNullOrEmpty(UPCComments) Then
            UPCComments = UPCCompanyCode
        End If

        Barcode = dataManagerPrinting.GetUPCLabelTemplate(PrinterModel.Id, UPCTypeId)
        NameToPrint2 = ""

        If Not String.IsNullOrEmpty(Name) Then
            ' A semicolon splits the name into two printed lines. For example, "Roses;Red" gives
            ' Name "Roses" and NameToPrint2 "Red". Parts after the second are dropped.
            ' NameToPrint2 is used only by the <Product2> token on the template path.
            If Name.IndexOf(";") <> -1 Then
                NameArray = Name.Split(";")
                Name = NameArray(0).Trim
                NameToPrint2 = NameArray(1).Trim
            End If
        Else
            Name = ""
            NameToPrint2 = ""
        End If

        ' Both codes are trimmed and joined with a slash. For example, " C12 " and "H7" give "C12
        ' / H7". The result fills only the <Customer/CompanyCode> token.
        CustomerCode = CodeCustomer.Trim + " / " + Codeharvest.Trim

        'this generates the special export codes
        If Barcode <> "" Then

            ' Each Replace changes every occurrence of its token and does nothing if the token is
            ' absent. No token is contained in another one (for example "<PullDate>" is not inside
            ' "<PullDate2>"), so the order of these calls does not matter for plain values.
            Barcode = Barcode.Replace("<PullDate>", PullDate)
            Barcode = Barcode.Replace("<PullDate2>", PullDate2)
            Barcode = Barcode.Replace("<Product>", Name)
            Barcode = Barcode.Replace("<Product2>", NameToPrint2)
            Barcode = Barcode.Replace("<Slot>", Slot)
            Barcode = Barcode.Replace("<RetailPrice>", RetailPrice)
            Barcode = Barcode.Replace("<UpcComment>", UPCComments)
            Barcode = Barcode.Replace("<UPC>", UPC)
            Barcode = Barcode.Replace("<Customer/CompanyCode>", CustomerCode)
            Barcode = Barcode.Replace("<Customer>", CodeCustomer.Trim)
            Barcode = Barcode.Replace("<CompanyCode>", Codeharvest.Trim)
            Barcode = Barcode.Replace("<AdditionalText>", AdditionalText.Trim)
            Barcode = Barcode.Replace("<PullDateTitle>", PullDateTitle.Trim)

            ' <L4UPC> takes the four characters that end just before the last one. For
            ' "012345678905", Substring(7, 4) gives "7890". A UPC of four characters or fewer is
            ' used whole.
            If UPC.Length > 4 Then
                Barcode = Barcode.Replace("<L4UPC>", UPC.Substring(UPC.Length - 5, 4))
            Else
                Barcode = Barcode.Replace("<L4UPC>", UPC)
            End If

            ' On the template path the quantity is passed unchanged. It goes between the model's
            ' quantity symbol and end symbol, and the template text sits between the start symbol
            ' and that point.
            Barcode = PrinterModel.StartSymbol + Barcode + PrinterModel.QuantitySymbol + Quantity.ToString + PrinterModel.EndSymbol

            Return Barcode
        Else

            ' Hyphens inside the name, comment, price and pull date are held aside, so that
            ' the layouts that remove their separator dashes keep them. They are restored at
            ' the end.
            UPCComments = UPCComments?.Replace("-"c, ChrW(3))
            PullDate = PullDate?.Replace("-"c, ChrW(3))
            RetailPrice = RetailPrice?.Replace("-"c, ChrW(3))
            Name = Name?.Replace("-"c, ChrW(3))
            ' This layout has no separator dashes in its commands, so it skips the dash removal.
            ' Hyphens held aside are still restored by the common step at the end.
            If UPCTypeId = EnumUPCType.Name_Price_Customer_Pulldate Then
                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr
                ' Left returns the whole UPC when it is shorter than 11 characters, and an empty
                ' string when it is Nothing.
                Barcode = Barcode & "1B3303600250240" & Left(UPC, 11) & vbCr
                Barcode = Barcode & "1B3303600250022" & Left(UPC, 11) & vbCr

                ' Each field is written twice with different position digits. The quantity below
                ' is halved to match, rounding up.
                Barcode = Barcode & "1911S000075023500270024" & Name & vbCr
                Barcode = Barcode & "1911S000075002000270024" & Name & vbCr

                Barcode = Barcode & "1911S000010029900200025" & vbCr
                Barcode = Barcode & "1911S000010008600200025" & vbCr

                Barcode = Barcode & "1911S000010023500300035" & RetailPrice & vbCr
                Barcode = Barcode & "1911S000010002000300035" & RetailPrice & vbCr
                Barcode = Barcode & "1911S000000026400200020" & UPCComments & vbCr
                Barcode = Barcode & "1911S000000005000200020" & UPCComments & vbCr
                Barcode = Barcode & "1911S000010035500200020" & PullDate & vbCr
                Barcode = Barcode & "1911S000010013800200020" & PullDate & vbCr

                ' This rounds the half up. Quantity 5 gives 2.5, which is greater than Int(2.5) =
                ' 2, so "Q0003" is written. Quantity 4 gives CInt(2), so "Q0002". The "#0000"
                ' format pads to four digits.
                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "Q" & Format(Int(Quantity / 2) + 1, "#0000") & vbCr
                Else
                    Barcode = Barcode & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If

                Barcode = Barcode & "E"
            ElseIf UPCTypeId = EnumUPCType.Name_Slot_Price_Comment_Pulldate Then

                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr
                Barcode = Barcode & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr
                Barcode = Barcode & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "1911S000-0010-0150-0200-020" & UPCComments & vbCr
                Barcode = Barcode & "1911S000-0010-2300-0200-020" & UPCComments & vbCr

                Barcode = Barcode & "1911S000-0120-0150-0230-023" & PullDate & vbCr
                Barcode = Barcode & "1911S000-0120-2300-0230-023" & PullDate & vbCr

                Barcode = Barcode & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr
                Barcode = Barcode & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr

                Barcode = Barcode & "1911S000-1000-0150-0250-023" & Name & vbCr
                Barcode = Barcode & "1911S000-1000-2300-0250-023" & Name & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "Q" & Format(Int(Quantity / 2) + 1, "#0000") & vbCr
                Else
                    Barcode = Barcode & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If

                Barcode = Barcode & "E"
                ' Dashes only separate the field-position digits for readability. Hyphens
                ' inside the name, comment, price and pull date are held aside and restored.
                Barcode = Barcode.Replace("-", "")
            ElseIf UPCTypeId = EnumUPCType.Name_Slot_Price_Comment_CodeCompanyCode Then

                ' This layout writes the same four fields as the previous one at other positions.
                ' The customer and company codes are not placed here; they reach a label only
                ' through the template tokens.
                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr
                Barcode = Barcode & "1B22-0370-0310-075" & Left(UPC, 11) & vbCr
                Barcode = Barcode & "1B22-0370-0310-290" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "1911S000-0150-0850-0210-021" & UPCComments & vbCr
                Barcode = Barcode & "1911S000-0150-3000-0210-021" & UPCComments & vbCr

                Barcode = Barcode & "1911S000-0800-1350-0260-022" & PullDate & vbCr
                Barcode = Barcode & "1911S000-0800-3500-0260-022" & PullDate & vbCr

                Barcode = Barcode & "1911S000-0800-0850-0260-022" & RetailPrice & vbCr
                Barcode = Barcode & "1911S000-0800-3000-0260-022" & RetailPrice & vbCr

                Barcode = Barcode & "1911S000-0950-0850-0300-023" & Name & vbCr
                Barcode = Barcode & "1911S000-0950-3000-0300-023" & Name & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "Q" & Format(Int(Quantity / 2) + 1, "#0000") & vbCr
                Else
                    Barcode = Barcode & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If

                Barcode = Barcode & "E"
                Barcode = Barcode.Replace("-", "")
            ElseIf UPCTypeId = EnumUPCType.Name_Slot_Price_Comment_Pulldate_6LeadingUPC Then

                ' This layout uses a bracketed command style. Field definitions come first and
                ' data lines after them. The two-digit numbers in the data lines repeat the ones
                ' in the definitions: 00 to 04 for the left copy and 06 to 10 for the right copy.
                Barcode = "<[Cl'0396:1020:0364']>" & vbCr
                Barcode = Barcode & "<[Cc]>" & vbCr
                Barcode = Barcode & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr

                'left barcode

                Barcode = Barcode & "<[Fb'0160:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                Barcode = Barcode & "<[Fs'0160:0050''01''00''B:B''0020:0030']>" & vbCr

                Barcode = Barcode & "<[Fs'0480:0220''02''33''B:B''0040:0070']>" & vbCr
                Barcode = Barcode & "<[Fs'0140:0345''03''00''B:B''0020:0028']>" & vbCr
                Barcode = Barcode & "<[Fs'0140:0310''04''00''B:B''0020:0028']>" & vbCr

                'Right Barcode
                Barcode = Barcode & "<[Fb'0695:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                Barcode = Barcode & "<[Fs'0695:0050''07''00''B:B''0020:0030']>" & vbCr

                Barcode = Barcode & "<[Fs'1015:0220''08''33''B:B''0040:0070']>" & vbCr
                Barcode = Barcode & "<[Fs'0675:0345''09''00''B:B''0020:0028']>" & vbCr
                Barcode = Barcode & "<[Fs'0675:0310''10''00''B:B''0020:0028']>" & vbCr

                'Left Data
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                ' The data lines are added only after the field values have had their apostrophes
                ' swapped out. The conversion below turns every apostrophe that is left into ʺ, so
                ' an unswapped apostrophe in a value would be changed as well.
                Barcode = Barcode & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                Barcode = Barcode & "<[Ds'01''" & Name & "']>" & vbCr
                Barcode = Barcode & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                Barcode = Barcode & "<[Ds'03''" & UPCComments & "']>" & vbCr
                ' Any "Display Until" already in the pull date is removed before the fixed caption
                ' is added. The match is case-sensitive, so "Display Until X" prints as "DISPLAY
                ' UNTIL  X" with two spaces.
                Barcode = Barcode & "<[Ds'04''" & "DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr

                'Right Data
                Barcode = Barcode & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                Barcode = Barcode & "<[Ds'07''" & Name & "']>" & vbCr
                Barcode = Barcode & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                Barcode = Barcode & "<[Ds'09''" & UPCComments & "']>" & vbCr
                Barcode = Barcode & "<[Ds'10''" & "DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    ' The print-count command uses the same round-up halving as the other two-copy
                    ' layouts. For example, Quantity 7 gives "0004".
                    Barcode = Barcode & "<[Pi'" & Format(Int(Quantity / 2) + 1, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                Else
                    Barcode = Barcode & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If

                ' These commands are written with apostrophes as delimiters and are converted
                ' here. Apostrophes in the name, price or comment are held aside and restored.
                Barcode = Barcode.Replace("'", "ʺ")
                ' After this line, apostrophes remain only where field values had them. Hyphens
                ' held aside are restored later by the common step after all layouts.
                Barcode = Barcode.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = EnumUPCType.Name_Price_Comment_Pulldate_6LeadingUPC Then

                ' These commands match the previous layout except for the positions. The pull date
                ' is also printed as passed, with no caption added.
                Barcode = "<[Cl'0396:1020:0364']>" & vbCr
                Barcode = Barcode & "<[Cc]>" & vbCr
                Barcode = Barcode & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr

                'left barcode

                Barcode = Barcode & "<[Fb'0100:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                Barcode = Barcode & "<[Fs'0100:0050''01''00''B:B''0020:0030']>" & vbCr

                Barcode = Barcode & "<[Fs'0460:0250''02''33''B:B''0040:0070']>" & vbCr
                Barcode = Barcode & "<[Fs'0025:0280''03''00''B:B''0020:0028']>" & vbCr
                Barcode = Barcode & "<[Fs'0175:0330''04''00''B:B''0020:0028']>" & vbCr

                'Right Barcode
                Barcode = Barcode & "<[Fb'0635:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                Barcode = Barcode & "<[Fs'0635:0050''07''00''B:B''0020:0030']>" & vbCr

                Barcode = Barcode & "<[Fs'0995:0250''08''33''B:B''0040:0070']>" & vbCr
                Barcode = Barcode & "<[Fs'0560:0280''09''00''B:B''0020:0028']>" & vbCr
                Barcode = Barcode & "<[Fs'0710:0330''10''00''B:B''0020:0028']>" & vbCr

                'Left Data
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                Barcode = Barcode & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                Barcode = Barcode & "<[Ds'01''" & Name & "']>" & vbCr
                Barcode = Barcode & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                Barcode = Barcode & "<[Ds'03''" & UPCComments & "']>" & vbCr
                ' Unlike the previous layout, the pull date is not prefixed or cleaned of an
                ' existing caption here.
                Barcode = Barcode & "<[Ds'04''" & PullDate & "']>" & vbCr

                'Right Data
                Barcode = Barcode & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                Barcode = Barcode & "<[Ds'07''" & Name & "']>" & vbCr
                Barcode = Barcode & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                Barcode = Barcode & "<[Ds'09''" & UPCComments & "']>" & vbCr
                Barcode = Barcode & "<[Ds'10''" & PullDate & "']>" & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "<[Pi'" & Format(Int(Quantity / 2) + 1, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                Else
                    Barcode = Barcode & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If

                ' Apostrophes in the name, price, comment and pull date are held aside and
                ' restored after the delimiters are converted.
                Barcode = Barcode.Replace("'", "ʺ")
                Barcode = Barcode.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = EnumUPCType.Name_Grower_Comment_Pulldate_QuantityCases Then

                ' This layout prints a single copy: one barcode line and each field once. The
                ' quantity is therefore not halved, so Quantity 5 writes "Q0005".
                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr
                Barcode = Barcode & "1B22-0550-0350-175" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "1911S000-1170-1950-0450-050" & RetailPrice & vbCr

                Barcode = Barcode & "1911S000-1020-1780-0280-030" & PullDate & vbCr

                Barcode = Barcode & "1911S000-0220-1800-0200-020" & UPCComments & vbCr

                Barcode = Barcode & "1911S000-0080-1850-0260-026" & Name & vbCr

                Barcode = Barcode & "Q" & Format(Quantity, "#0000") & vbCr

                Barcode = Barcode & "E"
                Barcode = Barcode.Replace("-", "")
            ElseIf UPCTypeId = EnumUPCType.Name_Retail_Price_Slot_Pulldate Then
                Dim PullDateTextPosition As Integer

                PullDateTextPosition = 70
                If Not Name.Length < 18 Then PullDateTextPosition = 40

                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr

                Barcode = Barcode & "1B22-0400-0420-290" & Left(UPC, 11) & vbCr
                Barcode = Barcode & "1B22-0400-0420-077" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "1911A10-0160-0227" & Name & vbCr
                Barcode = Barcode & "1911A10-0160-0014" & Name & vbCr

                ' Dash removal below strips every "-" in the command text. That includes fixed
                ' captions, so the dash before "Display Until" goes too. Only field values are
                ' protected, by the hyphen hold.
                Barcode = Barcode & "1911001-0045-0227-Display Until" & vbCr
                Barcode = Barcode & "1911001-0045-0014-Display Until" & vbCr

                Barcode = Barcode & "1911A08-0032-0230" & PullDate & vbCr
                Barcode = Barcode & "1911A08-0032-0018" & PullDate & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "Q" & Format(Int(Quantity / 2) + 1, "#0000") & vbCr
                Else
                    Barcode = Barcode & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If

                Barcode = Barcode & "E"
                Barcode = Barcode.Replace("-", "")
            ElseIf UPCTypeId = EnumUPCType.Name_Retail_Slot_Comment_Pulldate Then
                Dim PullDateTextPosition As Integer

                PullDateTextPosition = 70
                If Not Name.Length < 18 Then PullDateTextPosition = 40

                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr

                ' This layout prints the name, comment and pull date twice. The retail price is
                ' not placed on it.
                Barcode = Barcode & "1B22-0400-0280-260" & Left(UPC, 11) & vbCr
                Barcode = Barcode & "1B22-0400-0280-047" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "1911A08-0095-0257" & Name & vbCr
                Barcode = Barcode & "1911A08-0095-0044" & Name & vbCr

                Barcode = Barcode & "1911001-0015-0257" & UPCComments & vbCr
                Barcode = Barcode & "1911001-0015-0044" & UPCComments & vbCr

                Barcode = Barcode & "1911A08-0078-0300" & PullDate & vbCr
                Barcode = Barcode & "1911A08-0078-0088" & PullDate & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "Q" & Format(Int(Quantity / 2) + 1, "#0000") & vbCr
                Else
                    Barcode = Barcode & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If

                Barcode = Barcode & "E"
                Barcode = Barcode.Replace("-", "")
            ElseIf UPCTypeId = EnumUPCType.Name_Price_Slot_Pulldate Then
                ' The barcode positions are the same as in the second layout. The order differs:
                ' the name is at the top, the comment is second, the price is in the large lines
                ' and the pull date is at the bottom.
                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr
                Barcode = Barcode & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr
                Barcode = Barcode & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "1911S000-0010-0150-0230-024" & Name & vbCr
                Barcode = Barcode & "1911S000-0010-2300-0230-024" & Name & vbCr

                Barcode = Barcode & "1911S000-0120-0150-0200-020" & UPCComments & vbCr
                Barcode = Barcode & "1911S000-0120-2300-0200-020" & UPCComments & vbCr

                Barcode = Barcode & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr
                Barcode = Barcode & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr

                Barcode = Barcode & "1911S000-1000-0150-0270-025" & PullDate & vbCr
                Barcode = Barcode & "1911S000-1000-2300-0270-025" & PullDate & vbCr

                If Quantity / 2 > Int(Quantity / 2) Then
                    Barcode = Barcode & "Q" & Format(Int(Quantity / 2) + 1, "#0000") & vbCr
                Else
                    Barcode = Barcode & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If

                Barcode = Barcode & "E"
                Barcode = Barcode.Replace("-", "")
            ElseIf UPCTypeId = EnumUPCType.DraverenRainbow_Style Then
                Barcode = Chr(2) & "Kf0040"
                Barcode = Barcode & Chr(2) & "L"
                Barcode = Barcode & "D11" & vbCr
                ' This layout prints a single copy, so the quantity below is not halved.
                Barcode = Barcode & "2B33-0550-1840-265" & Left(UPC, 11) & vbCr

                Barcode = Barcode & "2911S000-1350-3350-0200-020" & UPCComments & vbCr

                Try
                    ' The pull date is split at colons and printed on two lines, with the colon
                    ' kept on the first line. For example, "Best Before: Week 3" gives "Best
                    ' Before:" and "Week 3". If there is no colon, the second GetValue throws and
                    ' the catch keeps only the first line. If PullDate is Nothing, no pull-date
                    ' line is written. Text after a second colon is dropped.
                    Barcode = Barcode & "1911S000-1320-0500-0270-025" & CStr((PullDate.Split(":")).GetValue(0)).Trim & ":" & vbCr
                    Barcode = Barcode & "1911S000-1150-0450-0270-025" & CStr((PullDate.Split(":")).GetValue(1)).Trim & vbCr
                Catch ex As Exception

                End Try

                NameArray = Name.Split(" ")
                ' Names under 14 characters go on one line. A single word of 14 or more characters
                ' is cut to 14. Only names of several words that reach 14 characters are split
                ' across two lines.
                If Name.Length < 14 Then
                    Barcode = Barcode & "1911S000-1540-1700-0290-026" & Name & vbCr
                ElseIf NameArray.Length = 1 Then
                    Barcode = Barcode & "1911S000-1540-1700-0290-026" & Left(Name, 14) & vbCr
                Else
                    Dim CombinedString As String
                    Dim RemainderString As String
                    Dim EnoughSize As Boolean

                    CombinedString = ""
                    RemainderString = ""
                    EnoughSize = False

                    ' Words are packed greedily into the first line while the packed text plus
                    ' the next word stays under 14 characters. The first word that does not
                    ' fit, and every word after it, goes to the second line, which is cut to
                    ' 14. For example, "Red Rose Bouquet Mix" becomes "Red Rose" and "Bouquet
                    ' Mix". If the first word alone is 14 or more characters, it is cut to 14
                    ' on the first line.
                    For i = 0 To NameArray.Length - 1
                        If Not EnoughSize Then
                            ' CombinedString already ends with a space, so the length test counts
                            ' the gap. "Red " plus "Rose" is 8, which fits. "Red Rose " plus
                            ' "Bouquet" is 16, so "Bouquet" starts the second line. The
                            ' empty-CombinedString clause makes sure the first word is always
                            ' placed on the first line.
                            If (CombinedString + NameArray(i).Trim).Length < 14 OrElse CombinedString.Trim = "" Then
                                CombinedString += NameArray(i).Trim & " "
                            Else
                                EnoughSize = True
                                RemainderString += NameArray(i).Trim & " "
                            End If
                        Else
                            If EnoughSize Then
                                RemainderString += NameArray(i).Trim & " "
                            End If
                        End If
                    Next

                    Barcode = Barcode & "1911S000-1540-1700-0290-026" & Left(CombinedString.Trim, 14) & vbCr
                    ' The remainder is cut to 14 before trimming. "Bouquet Mix " stays whole and
                    ' is trimmed to "Bouquet Mix". A remainder of "Extra Long Name Here " would
                    ' become "Extra Long Nam".
                    Barcode = Barcode & "1911S000-1400-1700-0290-026" & Left(RemainderString, 14).Trim & vbCr
                End If

                Barcode = Barcode & "1911S000-0950-1700-0900-060" & RetailPrice & vbCr
                ' The full quantity is written, because this layout prints one copy per label.
                Barcode = Barcode & "Q" & Format(Quantity, "#0000") & vbCr

                Barcode = Barcode & "E"
                Barcode = Barcode.Replace("-", "")
            End If
            ' This restores the hyphens held aside in the name, comment, price and pull date in
            ' every built-in layout. With an unmatched layout type, Barcode is still the empty
            ' template value, so an empty string is returned.
            Barcode = Barcode?.Replace(ChrW(3), "-"c)
            Return Barcode
        End If
    End Function

    'this function prints the work order depending on the selected configuration
    Public Function PrintWorkOrder(CompanyId As Integer, drWorkOrder As DataRow, WorkOrderDocumentTypeId As Integer?) As String
        ' PrintWorkOrder only checks whether a document type is configured; its value is not read
        ' here. With no type, the default rendering is returned directly. With a type, one special
        ' rendering is made and its HTML is used twice.
        Dim WorkOrderToPrint As String
        Dim NormalWorkOrder As String
        Dim LoadingWorkOrder As String

        WorkOrderToPrint = ""
        NormalWorkOrder = ""
        LoadingWorkOrder = ""

        'Verificar si hay configuracion para la compañia
        If Not WorkOrderDocumentTypeId.HasValue Then
            ' This returns early, so the default output is not wrapped in the side-by-side divs
            ' built below.
            Return PrintDefaultWorkOrder(CompanyId, drWorkOrder)
        End If

        'Imprime la orden estandar de trabajo
        WorkOrderToPrint = PrintSpecialWorkOrder(CompanyId, drWorkOrder)
        ' Both divs hold identical HTML and share the productList class. They are placed at left
        ' 0px and left 580px, so the two copies print side by side.
        NormalWorkOrder = "<div style='LEFT:0px;POSITION:absolute;TOP:0PX' class='productList'>"
        NormalWorkOrder += WorkOrderToPrint
        NormalWorkOrder += "</div>"

        'Imprime la orden de carga de trabajador
        LoadingWorkOrder = "<div style='LEFT:580px;POSITION:absolute;TOP:0PX' class='productList' >"
        LoadingWorkOrder += WorkOrderToPrint
        LoadingWorkOrder += "</div>"

        ' The result is assigned to the function name and returned at End Function. The div at
        ' left 0 comes first in the markup.
        PrintWorkOrder = NormalWorkOrder + LoadingWorkOrder
    End Function

#End Region

#End Region

#Region "Functions"



#End Region

End Class
