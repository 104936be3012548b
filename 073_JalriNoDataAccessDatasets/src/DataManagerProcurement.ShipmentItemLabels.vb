' Builds printer label text for the boxes of one purchase order line by filling a template script
' chosen by document name and printer model. Each angle-bracket token is replaced with a value
' from the order line row, with blanks or fallback values for null columns. The filled script is
' then copied once per box, with that box's identifier in <BoxId>, and the copies are concatenated
' into one string. Box identifiers come either from the caller or from the purchase order's
' inventory items. GetJulianDay produces the shipping date code, and GetUSDAByIntegrationCode from
' the General part of the class produces the product code.
Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon


#Region "Miscellaneous"

#End Region 'Miscellaneous

#Region "Labels"

    ''' <summary>
    ''' drOrderLine must contain the columns Name, BoxCode, Pack, ProductCode, VendorCode, Vendor,
    ''' Reference, InvoiceId, Customer, the four AWB segment columns, CustomerAccountNumber,
    ''' MIdCode, Slot, SlotNumber and POLineId, or the indexer throws. ShippingDate, LocationCode
    ''' and IntegrationCode are optional. When identifiers is supplied, it replaces the inventory
    ''' lookup.
    ''' </summary>
    Public Function PrintShipmentItemLabels(ByVal POId As Integer, ByVal drOrderLine As DataRow, ByVal PrinterModelId As Integer, ByVal PoType As Integer, ByVal SelectedPrinter As String, Optional DocumentName As String = "", Optional identifiers As List(Of String) = Nothing) As String

        Dim dtbBoxes As DataTable
        Dim drBox As DataRow
        Dim sLabel As String
        Dim FlorVerdeCertification As String = ""
        Dim FullBoxes As Integer = 0
        sLabel = ""

        Dim viewColor As Boolean
        Dim mgrCompanies As New DataManagerCompanies(ConnectionString)
        Dim myPrinter As String = ""

        Dim mgrProc As New DBManagerProcurement(ConnectionString)
        Dim Product As String = ""
        Dim sScript As String = ""
        Dim mgrInv As New DataManagerInventory(ConnectionString)

        myPrinter = SelectedPrinter
        ' The template is looked up per document name and printer model, and every replacement
        ' below works on this one string.
        sScript = mgrProc.GetShippingLabelPrinterModelScripts(DocumentName, PrinterModelId)

        If identifiers Is Nothing Then

            ' Inventory boxes are read only when the caller passes no identifiers, and they are
            ' used only by the loop in the Else branch at the end.
            dtbBoxes = mgrInv.GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("Boxes"), PoType)

        End If

        ' When no template exists for this document and printer model, nothing is filled and the
        ' method returns an empty string.
        If sScript <> "" Then
            sLabel = ""
            Product = CStr(drOrderLine("Name")).Trim()

            ' The PO number is zero-padded to six digits, so 42 becomes "000042", while 1234567
            ' keeps all seven digits.
            sScript = sScript.Replace("<PONumber>", Format(POId, "#000000"))
            sScript = sScript.Replace("<DatePrinted>", Format(Date.Today, "MM/dd/yy"))
            sScript = sScript.Replace("<Product>", Product)
            sScript = sScript.Replace("<BoxCode>", CStr(drOrderLine("BoxCode")).Trim())
            sScript = sScript.Replace("<Pack>", CStr(drOrderLine("Pack")))
            If drOrderLine("ProductCode") Is DBNull.Value Then
                sScript = sScript.Replace("<VendorCode>", "")

            Else
                sScript = sScript.Replace("<VendorCode>", CStr(drOrderLine("VendorCode")).Trim())
            End If

            sScript = sScript.Replace("<Vendor>", CStr(drOrderLine("Vendor")).Trim())
            sScript = sScript.Replace("<FlorVerdeCertification>", FlorVerdeCertification)

            ' FullBoxes is 0 at this point, so this branch runs: <Quantity> becomes "(Combo)" and
            ' <UoM> is blanked.
            If FullBoxes > -1 Then
                sScript = sScript.Replace("<Quantity>", "(Combo)")
                sScript = sScript.Replace("<UoM>", "")
            Else
                sScript = sScript.Replace("<Quantity>", CStr(FullBoxes))
                sScript = sScript.Replace("<UoM>", "Stems")
            End If

            If drOrderLine("Reference") IsNot DBNull.Value Then
                sScript = sScript.Replace("<Reference>", CStr(drOrderLine("Reference")).Trim())

            Else
                sScript = sScript.Replace("<Reference>", "")

            End If

            ' When an invoice exists, Customer is converted with CStr and must not be null.
            ' Without an invoice, a null customer prints as "OPEN INVENTORY" and <Order> is left
            ' blank.
            If drOrderLine("InvoiceId") IsNot DBNull.Value Then
                sScript = sScript.Replace("<Order>", "Order# " & Format(drOrderLine("InvoiceId"), "#000000"))
                sScript = sScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim().ToUpper())
            Else
                If drOrderLine("Customer") IsNot DBNull.Value Then
                    sScript = sScript.Replace("<Order>", "")
                    sScript = sScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim().ToUpper())
                Else
                    sScript = sScript.Replace("<Order>", "")
                    sScript = sScript.Replace("<Customer>", "OPEN INVENTORY")
                End If
            End If

            If drOrderLine("FirstSegmentAWBShipment") IsNot DBNull.Value Then
                sScript = sScript.Replace("<FirstSegmentAWBShipment>", drOrderLine("FirstSegmentAWBShipment").ToString().Trim())
            Else
                sScript = sScript.Replace("<FirstSegmentAWBShipment>", "")
            End If

            If drOrderLine("FirstSegmentHomeAWB") IsNot DBNull.Value Then
                sScript = sScript.Replace("<FirstSegmentHomeAWB>", drOrderLine("FirstSegmentHomeAWB").ToString().Trim())
            Else
                sScript = sScript.Replace("<FirstSegmentHomeAWB>", "")
            End If

            If drOrderLine("LastSegmentAWBShipment") IsNot DBNull.Value Then
                sScript = sScript.Replace("<LastSegmentAWBShipment>", drOrderLine("LastSegmentAWBShipment").ToString().Trim())
            Else
                sScript = sScript.Replace("<LastSegmentAWBShipment>", "")
            End If

            If drOrderLine("LastSegmentAWBHome") IsNot DBNull.Value Then
                sScript = sScript.Replace("<LastSegmentAWBHome>", drOrderLine("LastSegmentAWBHome").ToString().Trim())
            Else
                sScript = sScript.Replace("<LastSegmentAWBHome>", "")
            End If

            If drOrderLine("CustomerAccountNumber") IsNot DBNull.Value Then
                sScript = sScript.Replace("<CustomerAccountNumber>", drOrderLine("CustomerAccountNumber").ToString().Trim())
            Else
                sScript = sScript.Replace("<CustomerAccountNumber>", "")
            End If

            If drOrderLine("MIdCode") IsNot DBNull.Value Then
                sScript = sScript.Replace("<MIdCode>", drOrderLine("MIdCode").ToString().Trim())
            Else
                sScript = sScript.Replace("<MIdCode>", "")
            End If

            ' Slot takes precedence over SlotNumber, and the placeholder is blank only when both
            ' are null.
            If drOrderLine("Slot") IsNot DBNull.Value Then
                sScript = sScript.Replace("<Slot>", drOrderLine("Slot").ToString().Trim())
            Else
                If drOrderLine("SlotNumber") IsNot DBNull.Value Then
                    sScript = sScript.Replace("<Slot>", drOrderLine("SlotNumber").ToString().Trim())
                Else
                    sScript = sScript.Replace("<Slot>", "")
                End If
            End If

            ' When the ShippingDate column is absent or null, <ShippingDate> is not replaced and
            ' stays in the script. The same holds for <LocationCode> below.
            If drOrderLine.Table.Columns.Contains("ShippingDate") Then
                If Not drOrderLine("ShippingDate") Is DBNull.Value Then
                    ' The date goes through its string form and back through CDate before
                    ' GetJulianDay turns it into a month letter and a day.
                    sScript = sScript.Replace("<ShippingDate>", GetJulianDay(CDate(drOrderLine("ShippingDate").ToString().Trim())))
                End If
            End If

            If drOrderLine.Table.Columns.Contains("LocationCode") Then
                If Not drOrderLine("LocationCode") Is DBNull.Value Then
                    sScript = sScript.Replace("<LocationCode>", drOrderLine("LocationCode").ToString().Trim())
                End If
            End If

            If drOrderLine.Table.Columns.Contains("IntegrationCode") Then
                If Not drOrderLine("IntegrationCode") Is DBNull.Value Then
                    Dim integrationCodeOrderLine = drOrderLine("IntegrationCode").ToString()
                    Dim USDACode = GetUSDAByIntegrationCode(integrationCodeOrderLine)
                    sScript = sScript.Replace("<ProductCode>", USDACode)
                    ' IntegrationCode needs at least four characters, because Substring(0, 4)
                    ' throws ArgumentOutOfRangeException on a shorter value.
                    sScript = sScript.Replace("<IntegrationCode>", integrationCodeOrderLine.ToString().Substring(0, 4))
                End If
            End If

            ' These two replacements blank out <IntegrationCode> and <ProductCode> when the block
            ' above did not run, so the tokens never reach the printer.
            sScript = sScript.Replace("<IntegrationCode>", String.Empty)
            sScript = sScript.Replace("<ProductCode>", String.Empty)
            ' Only the last four characters of POLineId are kept and then padded to four digits:
            ' 1234567 gives "4567", 100034 gives "0034", and 45 gives "0045".
            sScript = sScript.Replace("<Line>", Format(CInt(Microsoft.VisualBasic.Right(CStr(drOrderLine("POLineId")), 4)), "#0000"))

            If identifiers IsNot Nothing Then
                For Each boxIdentifier In identifiers
                    ' Each identifier produces one full copy of the filled script, and the copies
                    ' are joined with no separator, so every template must stand on its own as a
                    ' label. An empty list yields an empty string.
                    sLabel += sScript.Replace("<BoxId>", boxIdentifier)
                Next

            Else

                ' Produces one label per inventory row, with the row's Identifier value in
                ' <BoxId>.
                For Each drBox In dtbBoxes.Rows
                    sLabel += sScript.Replace("<BoxId>", drBox("Identifier"))
                Next
            End If


        End If


        Return sLabel

    End Function

    ''' <summary>
    ''' Encodes a date as the month letter followed by the unpadded day number. The letter is
    ''' Chr(month + 64), so month 1 gives "A" and month 12 gives "L". Month 3, day 5 gives "C5", and
    ''' month 3, day 15 gives "C15".
    ''' </summary>
    Public Function GetJulianDay(JulianDate As Date) As String
        Dim MonthLetterOffset As Integer = 64
        Dim MonthLetter = Chr(Integer.Parse(JulianDate.Month.ToString()) + MonthLetterOffset).ToString
        Dim Day = JulianDate.Day.ToString
        Return MonthLetter & Day
    End Function

    ''' <summary>
    ''' Fills the same template as PrintShipmentItemLabels, with the same required row columns, but
    ''' always takes box ids from identifiers and does not handle LocationCode, IntegrationCode or
    ''' ProductCode.
    ''' </summary>
    Public Function PrintShipmentItemSpecificInventoryItemLabels(ByVal POId As Integer, ByVal drOrderLine As DataRow, identifiers As List(Of String), ByVal PoType As Integer, ByVal PrinterModelId As Integer, ByVal SelectedPrinter As String, Optional DocumentName As String = "") As String

        Dim dtbBoxes As DataTable
        Dim drBox As DataRow
        Dim sLabel As String
        Dim FlorVerdeCertification As String = ""
        Dim FullBoxes As Integer = 0
        sLabel = ""

        Dim viewColor As Boolean
        Dim mgrCompanies As New DataManagerCompanies(ConnectionString)
        Dim myPrinter As String = ""

        Dim mgrProc As New DBManagerProcurement(ConnectionString)
        Dim Product As String = ""
        Dim sScript As String = ""
        Dim mgrInv As New DataManagerInventory(ConnectionString)

        myPrinter = SelectedPrinter
        sScript = mgrProc.GetShippingLabelPrinterModelScripts(DocumentName, PrinterModelId)

        dtbBoxes = mgrInv.GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("Boxes"), PoType)

        If sScript <> "" Then
            sLabel = ""
            Product = CStr(drOrderLine("Name")).Trim()

            sScript = sScript.Replace("<PONumber>", Format(POId, "#000000"))
            sScript = sScript.Replace("<DatePrinted>", Format(Date.Today, "MM/dd/yy"))
            sScript = sScript.Replace("<Product>", Product)
            sScript = sScript.Replace("<BoxCode>", CStr(drOrderLine("BoxCode")).Trim())
            sScript = sScript.Replace("<Pack>", CStr(drOrderLine("Pack")))
            If drOrderLine("ProductCode") Is DBNull.Value Then
                sScript = sScript.Replace("<VendorCode>", "")

            Else
                sScript = sScript.Replace("<VendorCode>", CStr(drOrderLine("VendorCode")).Trim())
            End If

            sScript = sScript.Replace("<Vendor>", CStr(drOrderLine("Vendor")).Trim())
            sScript = sScript.Replace("<FlorVerdeCertification>", FlorVerdeCertification)

            If FullBoxes > -1 Then
                sScript = sScript.Replace("<Quantity>", "(Combo)")
                sScript = sScript.Replace("<UoM>", "")
            Else
                sScript = sScript.Replace("<Quantity>", CStr(FullBoxes))
                sScript = sScript.Replace("<UoM>", "Stems")
            End If

            If drOrderLine("Reference") IsNot DBNull.Value Then
                sScript = sScript.Replace("<Reference>", CStr(drOrderLine("Reference")).Trim())

            Else
                sScript = sScript.Replace("<Reference>", "")

            End If

            If drOrderLine("InvoiceId") IsNot DBNull.Value Then
                sScript = sScript.Replace("<Order>", "Order# " & Format(drOrderLine("InvoiceId"), "#000000"))
                sScript = sScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim().ToUpper())
            Else
                If drOrderLine("Customer") IsNot DBNull.Value Then
                    sScript = sScript.Replace("<Order>", "")
                    sScript = sScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim().ToUpper())
                Else
                    sScript = sScript.Replace("<Order>", "")
                    sScript = sScript.Replace("<Customer>", "OPEN INVENTORY")
                End If
            End If

            If drOrderLine("FirstSegmentAWBShipment") IsNot DBNull.Value Then
                sScript = sScript.Replace("<FirstSegmentAWBShipment>", drOrderLine("FirstSegmentAWBShipment").ToString().Trim())
            Else
                sScript = sScript.Replace("<FirstSegmentAWBShipment>", "")
            End If

            If drOrderLine("FirstSegmentHomeAWB") IsNot DBNull.Value Then
                sScript = sScript.Replace("<FirstSegmentHomeAWB>", drOrderLine("FirstSegmentHomeAWB").ToString().Trim())
            Else
                sScript = sScript.Replace("<FirstSegmentHomeAWB>", "")
            End If

            If drOrderLine("LastSegmentAWBShipment") IsNot DBNull.Value Then
                sScript = sScript.Replace("<LastSegmentAWBShipment>", drOrderLine("LastSegmentAWBShipment").ToString().Trim())
            Else
                sScript = sScript.Replace("<LastSegmentAWBShipment>", "")
            End If

            If drOrderLine("LastSegmentAWBHome") IsNot DBNull.Value Then
                sScript = sScript.Replace("<LastSegmentAWBHome>", drOrderLine("LastSegmentAWBHome").ToString().Trim())
            Else
                sScript = sScript.Replace("<LastSegmentAWBHome>", "")
            End If

            If drOrderLine("CustomerAccountNumber") IsNot DBNull.Value Then
                sScript = sScript.Replace("<CustomerAccountNumber>", drOrderLine("CustomerAccountNumber").ToString().Trim())
            Else
                sScript = sScript.Replace("<CustomerAccountNumber>", "")
            End If

            If drOrderLine("Slot") IsNot DBNull.Value Then
                sScript = sScript.Replace("<Slot>", drOrderLine("Slot").ToString().Trim())
            Else
                If drOrderLine("SlotNumber") IsNot DBNull.Value Then
                    sScript = sScript.Replace("<Slot>", drOrderLine("SlotNumber").ToString().Trim())
                Else
                    sScript = sScript.Replace("<Slot>", "")
                End If
            End If

            If drOrderLine("MIdCode") IsNot DBNull.Value Then
                sScript = sScript.Replace("<MIdCode>", drOrderLine("MIdCode").ToString().Trim())
            Else
                sScript = sScript.Replace("<MIdCode>", "")
            End If

            If drOrderLine.Table.Columns.Contains("ShippingDate") Then
                If Not drOrderLine("ShippingDate") Is DBNull.Value Then
                    sScript = sScript.Replace("<ShippingDate>", GetJulianDay(CDate(drOrderLine("ShippingDate").ToString().Trim())))
                End If
            End If

            ' Applies the same last-four-digits rule as in PrintShipmentItemLabels: 1234567 gives
            ' "4567".
            sScript = sScript.Replace("<Line>", Format(CInt(Microsoft.VisualBasic.Right(CStr(drOrderLine("POLineId")), 4)), "#0000"))

            ' Each identifier string is converted to Integer and then back to text for the
            ' replacement, so "00123" prints as "123" and a non-numeric identifier throws
            ' InvalidCastException.
            For Each boxIdentifier As Integer In identifiers

                sLabel += sScript.Replace("<BoxId>", boxIdentifier)

            Next

        End If


        Return sLabel

    End Function


#End Region 'Labels

End Class
