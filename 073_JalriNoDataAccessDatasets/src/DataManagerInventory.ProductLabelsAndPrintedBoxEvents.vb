' Receives purchased product boxes into the flowers inventory, builds printer label scripts for
' them, and prints labels for leftover flower boxes. When labels are not a reprint, boxes are
' first inserted and numbered, then read back by PO line so that the labels, and the box event
' started on a background task, cover the same rows. A label script comes from a stored
' per-printer-model template with angle-bracket placeholders when one exists; otherwise a fixed
' command sequence is built per box. Box numbers and identifiers are allocated from the single
' Settings.Inventory row with Id 0, which is locked and updated inside one transaction together
' with the box inserts.
Imports System.Text
Imports System.Configuration
Imports System.Configuration.ConfigurationManager
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports GalviNor.Azure.EventGridV4
Imports GalviNor.Azure.EventGridV4.Models

Partial Public Class DataManagerInventory : Inherits JalriNo.DataAccess.Datasets.DataManagerCommon
  ''' <summary>
  ''' Returns the printer script for a product PO line, one label per box. A reprint reuses the
  ''' boxes already on the line, drProduct("Boxes") of them. Otherwise new boxes are loaded first
  ''' and the same count is then used to read them back. Printer choice, template lookup and script
  ''' building happen only when ReleaseLabels is set.
  ''' </summary>
  Public Function PrintProductLabelsString(ByVal CompanyId As Short, ByVal BoxesToReceive As Integer, ByVal OrderId As Integer, ByVal POId As Integer, ByVal Stems As Integer, ByVal drProduct As DataRow, ByVal bReprint As Boolean, ByVal ZoneId As Integer, ByVal ReleaseLabels As Boolean, ByVal SelectedPrinted As String, ByVal SelectedPrinterModelId As Integer, ByVal ApprovedBy As String, ByVal Certification As String, Optional ByVal IntegrationCodeOnInventoryLabel As Boolean = False, Optional ByVal CompanyCode As String = "") As String
    Dim dtBoxes As DataTable
    Dim drBox As DataRow
    Dim sScript As String = String.Empty

    Dim bOk As Boolean
    Dim i As Integer
    Dim dmCom As New DataManagerCompanies(CnnString)
    Dim PrinterModelId As Integer
    Dim sPrinted As String = String.Empty
    Dim dmPrinting As New DataManagerPrinting(CnnString)
    Dim sInventoryLabelTemplate As String = String.Empty
    Dim sInventoryLabelTemplateRFID As String = String.Empty

    ' A reprint creates no inventory rows, so the event below is flagged as a reprint and the
    ' existing box ids are printed again.
    If bReprint Then
      dtBoxes = GetFlowerBoxIdsByPOLineId(drProduct("POLineId"), drProduct("Boxes"), FlowerBoxTypes.Products)
    Else
      i = BoxesToReceive

      LoadBoxesInFlowersInventoryWithDuplicateHandling(CompanyId, drProduct, i, FlowerBoxTypes.Products, ZoneId, ApprovedBy)

      dtBoxes = GetFlowerBoxIdsByPOLineId(drProduct("POLineId"), i, FlowerBoxTypes.Products)
    End If
    ' Sent before the ReleaseLabels check, so boxes received without printing still produce the
    ' event call.
    SendPrintedBoxEvent(dtBoxes, drProduct, ZoneId, ApprovedBy, OrderId, POId, bReprint)
    If Not ReleaseLabels Then
      Return True
    Else
      ' Without an explicit printer, printing task 1 for this zone supplies both the printer name
      ' and its model id, and the model id drives the template lookup.
      If SelectedPrinted Is Nothing Then
        dmCom.GetPrinterByPrintingTask(1, sPrinted, PrinterModelId, ZoneId)
      Else
        sPrinted = SelectedPrinted
        PrinterModelId = SelectedPrinterModelId
      End If

      ' The three-argument overload is used only when the integration code must appear on the
      ' label; otherwise the two-argument form is called with 0.
      If Not IntegrationCodeOnInventoryLabel Then
        sInventoryLabelTemplate = dmPrinting.GetInventoryLabelTemplate(PrinterModelId, 0)
      Else
        sInventoryLabelTemplate = dmPrinting.GetInventoryLabelTemplate(PrinterModelId, 0, IntegrationCodeOnInventoryLabel)
      End If


      ' A non-blank template wins; the hard-coded sequence below is used only when the model has
      ' no template.
      If Not String.IsNullOrWhiteSpace(sInventoryLabelTemplate) Then
        sScript = FormatProductInventoryLabelScript(sInventoryLabelTemplate, POId, Certification, Stems, IntegrationCodeOnInventoryLabel, drProduct, dtBoxes, PrinterModelId)
      Else


        ' Each box gets a complete label block that opens with Chr(2) and closes with "E", so
        ' labels concatenate into one script with no separator.
        For Each drBox In dtBoxes.Rows
          sScript &= Chr(2) & "Kf0040"
          sScript &= Chr(2) & "L"
          sScript &= "D11" & vbCr
          sScript &= "1X1100002400001l03900002" & vbCr
          sScript &= "1X1100000680001l03900002" & vbCr
          sScript &= "1X1100000010267l00020067" & vbCr

          ' A negative stem count marks a combo line, and the label shows "(Combo)" instead of a
          ' number.
          If Stems > -1 Then
            sScript &= "1911S000200000200900060" & CStr(drProduct("Name")).Trim & vbCr
            sScript &= "1911S000115000200900060" & Stems.ToString & " stems" & vbCr
          Else
            sScript &= "1911S000200000200900060" & CStr(drProduct("Name")).Trim & vbCr
            sScript &= "1911S000115000200900060" & "(Combo)" & vbCr
          End If
          sScript &= "1911S000160000200900060" & CStr(drProduct("ProductCode")).Trim & vbCr
          ' Customer line precedence: invoice number plus customer, then customer alone, then
          ' "OPEN INVENTORY". For example, InvoiceId 1234 and customer "acme" print "ORDER# 001234
          ' ACME".
          If Not drProduct("InvoiceId") Is DBNull.Value Then
            sScript &= "1911S000080000200700050" & "ORDER# " & Format(drProduct("InvoiceId"), "#000000") & "  " & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
          Else
            If Not drProduct("Customer") Is DBNull.Value Then
              sScript &= "1911S000080000200700050" & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
            Else
              sScript &= "1911S000080000200700050" & "OPEN INVENTORY" & vbCr
            End If
          End If
          sScript &= "1911S000250000600900060P.O# " & vbCr
          sScript &= "1911S000250007400900120" & Format(POId, "#000000") & vbCr
          sScript &= "1D9304600000015" & CStr(drBox("BoxId")).Trim & vbCr
          sScript &= "1911S000029017000500040" & "Box ID#" & vbCr
          sScript &= "1911S000008017000500040" & CStr(drBox("BoxId")).Trim & vbCr

          ' Shows the last four characters of POLineId as a four-digit number. For example,
          ' 1200045 gives "0045" and CInt makes it 45, which formats back to "0045"; an id of 37
          ' prints "0037".
          sScript &= "1911S000010028001200120" & Format(CInt(Right(drProduct("POLineId"), 4)), "#0000") & vbCr
          sScript &= "1911S000250027000900075" & CStr(drProduct("BoxCode")).Trim & " x " & CStr(drProduct("Pack")) & vbCr
          sScript &= "E" & vbCr


        Next

      End If
      bOk = False
      ' The script is returned to the caller rather than sent to a printer here.
      Return sScript
    End If
  End Function


  ''' <summary>
  ''' Fills every product-level placeholder once, then makes one copy per box with &lt;BoxId&gt;
  ''' and, for non-zero printer models, the RFID value substituted. Each copy is appended with a
  ''' line break. The order matters: box fields must be replaced last because the shared text is
  ''' reused for every box.
  ''' </summary>
  Private Function FormatProductInventoryLabelScript(ByVal printerScript As String, ByVal poId As Integer, ByVal certification As String, ByVal stems As Integer, ByVal integrationCodeOnInventoryLabel As Boolean, ByVal drProduct As DataRow, ByVal dtBoxes As DataTable, ByVal printerModelId As Integer) As String
    Dim sbPrintScript As New StringBuilder()

    Dim productName As String = CStr(drProduct("Name")).Trim
    Dim sbPrinter As New StringBuilder(printerScript)

    ' PO number is zero-padded to six digits, so 4521 becomes "004521"; the print date uses
    ' two-digit years, such as 03/07/25.
    sbPrinter.Replace("<PONumber>", Format(poId, "#000000"))
    sbPrinter.Replace("<DatePrinted>", Format(DateTime.Today, "MM/dd/yy"))
    sbPrinter.Replace("<Product>", productName)
    sbPrinter.Replace("<BoxCode>", CStr(drProduct("BoxCode")).Trim)
    sbPrinter.Replace("<Pack>", CStr(drProduct("Pack")))
    sbPrinter.Replace("<VendorCode>", CStr(drProduct("ProductCode")).Trim)
    sbPrinter.Replace("<Vendor>", CStr(drProduct("Vendor")).Trim)
    sbPrinter.Replace("<FlorVerdeCertification>", certification)


    'decided to leave. don't see any reason to remove this
    sbPrinter.Replace("<FirstSegmentAWBShipment>", "")
    ' These tokens have no source on a product label, so they are blanked to keep the raw
    ' placeholder text off the printed label.
    sbPrinter.Replace("<FirstSegmentHomeAWB>", "")
    sbPrinter.Replace("<LastSegmentAWBShipment>", "")
    sbPrinter.Replace("<LastSegmentAWBHome>", "")
    sbPrinter.Replace("<CustomerAccountNumber>", "")
    sbPrinter.Replace("<MIdCode>", "")
    ' The row's table may lack a DueDate column, so the column is checked before reading to avoid
    ' an exception; a missing column or a null value both print nothing.
    If drProduct.Table.Columns.Contains("DueDate") Then
      If drProduct("DueDate") Is DBNull.Value Then
        sbPrinter.Replace("<DueDate>", "")
      Else
        sbPrinter.Replace("<DueDate>", CDate(drProduct("DueDate")).ToString("MM/dd/yyyy"))
      End If
    Else
      sbPrinter.Replace("<DueDate>", "")
    End If

    ' A null pull date prints "-" instead of an empty field.
    If drProduct("PullDate") Is DBNull.Value Then
      sbPrinter.Replace("<PullDate>", "-")
    Else
      sbPrinter.Replace("<PullDate>", CStr(drProduct("PullDate")).Trim())
    End If

    If Not drProduct("SlotNumber") Is DBNull.Value Then
      sbPrinter.Replace("<Slot>", CStr(drProduct("SlotNumber")).Trim)
    Else
      sbPrinter.Replace("<Slot>", "")
    End If

    ' Mirrors the fallback layout: a negative count prints "(Combo)" with no unit, and any other
    ' value prints the number with "Stems".
    If stems < 0 Then
      sbPrinter.Replace("<Quantity>", "(Combo)")
      sbPrinter.Replace("<UoM>", "")
    Else
      sbPrinter.Replace("<Quantity>", stems)
      sbPrinter.Replace("<UoM>", "Stems")
    End If

    If Not drProduct("Reference") Is DBNull.Value Then
      sbPrinter.Replace("<Reference>", CStr(drProduct("Reference")).Trim)
    Else
      sbPrinter.Replace("<Reference>", "")
    End If

    ' Same customer precedence as the fallback labels, except that the order text is "Order# "
    ' plus the six-digit invoice number, and it goes into its own placeholder.
    If Not drProduct("InvoiceId") Is DBNull.Value Then
      sbPrinter.Replace("<Order>", "Order# " & Format(drProduct("InvoiceId"), "#000000"))
      sbPrinter.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
    Else
      If Not drProduct("Customer") Is DBNull.Value Then
        sbPrinter.Replace("<Order>", "")
        sbPrinter.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
      Else
        sbPrinter.Replace("<Order>", "")
        sbPrinter.Replace("<Customer>", "OPEN INVENTORY")
      End If
    End If

    ' The integration code is read only when requested, so rows without that column work when the
    ' flag is off.
    If integrationCodeOnInventoryLabel Then
      sbPrinter.Replace("<IntegrationCode>", drProduct("IntegrationCode").ToString().Trim())
    Else
      sbPrinter.Replace("<IntegrationCode>", "")
    End If

    ' Same last-four-digits rule as the fallback labels, for example POLineId 1205678 gives
    ' "5678".
    sbPrinter.Replace("<Line>", Format(CInt(Right(drProduct("POLineId"), 4)), "#0000"))
    ' From here on printerScript holds the product-level result, which is shared by all boxes.
    printerScript = sbPrinter.ToString()
    Dim boxId As String = String.Empty

    Dim drBox As DataRow
    Dim iFirstWiscanId As Integer = 0

    Dim dbManagerGeneral As New JalriNo.General.DataAccess.DBManagerGeneral(CnnString)
    ' The key is read once and reused for every box in the loop.
    Dim wiscanKey As String = dbManagerGeneral.GetWiscanHexaKey()

    For Each drBox In dtBoxes.Rows
      boxId = CStr(drBox("BoxId")).Trim
      ' Each box starts from the shared script, so a previous box's id never carries over into the
      ' next label.
      Dim sbPrinterWithRFID As String = printerScript.Replace("<BoxId>", boxId)

      'FLOR-2694 set the RFID
      If printerModelId <> iFirstWiscanId Then
        sbPrinterWithRFID = ReplaceDataRFID(sbPrinterWithRFID, wiscanKey, boxId)
      End If


      ' AppendLine puts a line break after each box's label text.
      sbPrintScript.AppendLine(sbPrinterWithRFID)
    Next


    Return sbPrintScript.ToString()
  End Function


  ''' <summary>
  ''' Builds the RFID payload by concatenating the trimmed key with the hexadecimal form of the box
  ''' id and substituting it for &lt;HexValueIdentifier&gt;.
  ''' </summary>
  Private Function ReplaceDataRFID(ByVal boxScript As String, ByVal wiscanKey As String, ByVal boxId As String) As String

    Dim dbManagerGeneral As New JalriNo.General.DataAccess.DBManagerGeneral(CnnString)
    Dim sbPrinterSript As StringBuilder
    sbPrinterSript = New StringBuilder(boxScript)

    Dim hexBoxId As String = dbManagerGeneral.ConvertToHexa(boxId)
    Dim hexValueIdentifier As String
    hexValueIdentifier = String.Empty

    'FLOR-2694 set the RFID
    If Not wiscanKey Is Nothing AndAlso Not boxId Is Nothing Then
      hexValueIdentifier = wiscanKey.Trim() + hexBoxId.Trim()
    End If

    sbPrinterSript.Replace("<HexValueIdentifier>", hexValueIdentifier)
    Return sbPrinterSript.ToString()
  End Function

  ''' <summary>
  ''' Builds a leftover label for each requested box, prefers the stored inventory template when one
  ''' exists, and prints through the inventory-task printer. Returns False when no box produced any
  ''' script; otherwise it returns the result of PrintLabels.
  ''' </summary>
  Public Function PrintFlowerLeftoverLabels(ByVal CompanyId As Short, ByVal BoxIds As String, ByVal ZoneId As Integer) As Boolean
    Dim dtBoxes As DataTable
    Dim drBox As DataRow
    Dim sbPrintScript As New StringBuilder

    ' Labels are built only for the rows this query returns, so unknown ids simply produce no
    ' label.
    dtBoxes = GetBoxesInFlowersLeftover(CompanyId, BoxIds)

    For Each drBox In dtBoxes.Rows

      sbPrintScript.Append(Chr(2) & "Kf0040")
      sbPrintScript.Append(Chr(2) & "L")
      sbPrintScript.Append("D11" & vbCr)
      sbPrintScript.Append("1X1100002400001l03900002" & vbCr)
      sbPrintScript.Append("1X1100000680001l03900002" & vbCr)
      sbPrintScript.Append("1X1100000010267l00020067" & vbCr)

      sbPrintScript.Append("1911S000200000200900075" & CStr(drBox("Flower")).Trim.ToUpper & " " & CStr(drBox("Color")).Trim.ToUpper & vbCr)
      sbPrintScript.Append("1911S000160000200900075" & CStr(drBox("Grade")).Trim.ToUpper & " " & CStr(drBox("Variety")).Trim.ToUpper & vbCr)
      sbPrintScript.Append("1911S000120000200900075" & CStr(drBox("Stems")) & " stems" & vbCr)
      sbPrintScript.Append("1911S000250000600900060" & "FLOWER LEFTOVER" & vbCr)
      ' Box ids are padded to ten digits here, for example 42 prints as "0000000042", both in the
      ' barcode and in the text below it.
      sbPrintScript.Append("1D9304600000015" & Format(drBox("BoxId"), "#0000000000") & vbCr)
      sbPrintScript.Append("1911S000029017000500040" & "Box ID#" & vbCr)
      sbPrintScript.Append("1911S000008017000500040" & Format(drBox("BoxId"), "#0000000000") & vbCr)
      sbPrintScript.Append("1911S000250027000900075" & CStr(drBox("BoxCode")).Trim & " x " & CStr(drBox("Pack")) & vbCr)
      sbPrintScript.Append("E" & vbCr)
    Next

    Dim dmCom = New DataManagerCompanies(CnnString)
    Dim sPrinted As String = ""
    Dim PrinterModelId As Integer
    Dim dmPrinting As New DataManagerPrinting(CnnString)
    Dim sProduct As String = ""
    Dim sScript As String = ""

    ' Zone -1 is passed, so the printer lookup is not tied to a specific zone as it is for product
    ' labels.
    dmCom.GetPrinterByPrintingTask(1, sPrinted, PrinterModelId, -1)  'InventoryTask

    sScript = dmPrinting.GetInventoryLabelTemplate(PrinterModelId, 0)
    ' When a template exists, the hard-coded script built above is discarded and every label is
    ' rebuilt from the template.
    If sScript <> "" Then
      sbPrintScript.Clear()

      sScript = sScript.Replace("<PONumber>", Format("", "#000000"))
      sScript = sScript.Replace("<DatePrinted>", Format(DateTime.Today, "MM/dd/yy"))
      sScript = sScript.Replace("<UoM>", "Stems")
      sScript = sScript.Replace("<VendorCode>", "")
      ' The combined token is replaced first so a template that writes "<Order> <Customer>" gets
      ' one phrase without a stray leading space; the separate tokens are then handled for
      ' templates that place them apart.
      sScript = sScript.Replace("<Order> <Customer>", "INVENTORY LEFTOVER")
      sScript = sScript.Replace("<Order>", "")
      sScript = sScript.Replace("<Customer>", "INVENTORY LEFTOVER")
      sScript = sScript.Replace("<Line>", "")

      For Each drBox In dtBoxes.Rows
        sProduct = CStr(drBox("Flower")).Trim.ToUpper & " " & CStr(drBox("Color")).Trim.ToUpper
        sProduct &= " " & CStr(drBox("Grade")).Trim.ToUpper & " " & CStr(drBox("Variety")).Trim.ToUpper
        ' Collapses doubled spaces left by empty fields; for example, an empty Grade turns "ROSE
        ' RED  FREEDOM" into "ROSE RED FREEDOM".
        sProduct = sProduct.Replace("  ", " ").Trim

        Dim sBoxScript As String = sScript.Replace("<Product>", sProduct)
        sBoxScript = sBoxScript.Replace("<BoxCode>", CStr(drBox("BoxCode")).Trim)
        sBoxScript = sBoxScript.Replace("<Pack>", CStr(drBox("Pack")))
        sBoxScript = sBoxScript.Replace("<Quantity>", CStr(drBox("Stems")))
        ' Unlike product labels, no RFID substitution happens here, and labels are appended
        ' without line breaks between them.
        sbPrintScript.Append(sBoxScript.Replace("<BoxId>", Format(drBox("BoxId"), "#0000000000")))
      Next

    End If

    PrintFlowerLeftoverLabels = False

    ' PrintLabels is called only when at least one label was produced.
    If sbPrintScript.Length > 0 Then
      PrintFlowerLeftoverLabels = PrintLabels(sPrinted, sbPrintScript.ToString)
    End If
  End Function

  ''' <summary>
  ''' Inserts Boxes new rows into tblFlowersInventory for one PO line and creates a linked inventory
  ''' item and purchase-order link for each box. All of this runs in a single transaction, so a
  ''' failure leaves no partial boxes or counter changes.
  ''' </summary>
  Private Function LoadBoxesInFlowersInventory(ByVal CompanyId As Short, ByVal POLineId As Integer, ByVal Boxes As Integer, ByVal BoxType As FlowerBoxTypes, ByVal Pack As Integer, ByVal ZoneId As Integer, ByVal ApprovedBy As String)
    Dim sSQL As String

    Dim sb As StringBuilder = New StringBuilder()
    Dim cnn As New SqlConnection(CnnString)
    Dim cmd As New SqlCommand
    Dim tra As SqlTransaction
    Dim dmSet As New DataManagerSettings(CnnString)
    Dim boxIdentifierCounter As Long
    Dim boxIdentifier As String
    Dim maxBoxIdentifier As Long
    Dim boxIdentifierFormat As String
    Dim NextBoxId As Integer
    Dim i As Integer
    Dim bIsPOLineInspected As Boolean = False
    Dim dmQuality As New DataManagerQuality(CnnString)
    Dim boxCode As String
    Dim dmSupplyChain As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(CnnString)
    Dim inventoryItem As JalriNo.SupplyChain.BusinessEntities.InventoryItem
    Dim purchaseOrderInventoryItem As JalriNo.BusinessEntities.PurchaseOrderInventoryItem
    Dim dmProcurement As New DBManagerProcurement(CnnString)
    Dim iDefaultStatusId As Integer
    Dim flowerOrderShipmentLineId As Integer?

    ' Every command below shares this connection and transaction, including the calls that receive
    ' cmd.
    cnn.Open()
    tra = cnn.BeginTransaction

    cmd.Connection = cnn
    cmd.CommandType = CommandType.Text
    cmd.Transaction = tra
    cmd.CommandTimeout = 900 '15 minutes

    Try
      Dim companyCode As String = GetCompanyCode()
      Dim companyCodeFromDB As String = GetCompanyCodeFromDB()

      ' Before reading, both counters are raised to at least the highest value actually in use:
      ' the largest numeric identifier among items created in the three days before the newest
      ' one, and the largest BoxId. Each update only raises a value and never lowers it.
      sb.Append(" DECLARE @MaxDateCreated DATETIME = (SELECT ISNULL(MAX(DateCreated), GETDATE() ) - 3 FROM tblInventoryItems)")
      sb.Append(" DECLARE @BoxIdentifierCounter BIGINT = (SELECT ISNULL(MAX(CASE WHEN ISNUMERIC(Identifier) = 1 THEN CONVERT(BIGINT, Identifier) ELSE NULL END), 1) from tblInventoryItems WHERE DateCreated >= @MaxDateCreated)")
      sb.Append(" DECLARE @FlowersInventoryBoxId INT = (SELECT ISNULL(MAX(BoxId), 1) from tblFlowersInventory)")
      sb.Append(" UPDATE [Settings.Inventory] SET BoxIdentifierCounter = @BoxIdentifierCounter ")
      sb.Append(" WHERE Id = 0 AND (BoxIdentifierCounter < @BoxIdentifierCounter); ")
      sb.Append(" UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = @FlowersInventoryBoxId")
      sb.Append(" WHERE Id = 0 AND (FlowersInventoryBoxId < @FlowersInventoryBoxId); ")

      sb.Append(" SELECT TOP 1 ISNULL(FlowersInventoryBoxId, 0 ) AS FlowersInventoryBoxId, ISNULL(BoxIdentifierCounter, 0) AS BoxIdentifierCounter")
      sb.Append(", ISNULL(BoxIdentifierFormat, '#0000000000') AS BoxIdentifierFormat, ISNULL(BoxIdentifierMaxValue, 9999999999) AS BoxIdentifierMaxValue")
      sb.Append(", ISNULL(DefaultStatusId, 1) AS DefaultStatusId")
      ' XLOCK keeps the settings row locked until commit, so concurrent receipts cannot read the
      ' same starting numbers.
      sb.Append(" FROM [Settings.Inventory] WITH (XLOCK) WHERE Id = 0 ")

      cmd.CommandText = sb.ToString()
      Dim reader As SqlDataReader = cmd.ExecuteReader()
      ' If the settings row is missing, the counters stay at zero and numbering starts at 1.
      If reader.Read Then
        NextBoxId = Integer.Parse(reader("FlowersInventoryBoxId"))
        boxIdentifierCounter = CLng(reader("BoxIdentifierCounter"))
        boxIdentifierFormat = reader("BoxIdentifierFormat").ToString()
        maxBoxIdentifier = CLng(reader("BoxIdentifierMaxValue"))
        iDefaultStatusId = Integer.Parse(reader("DefaultStatusId"))
      End If
      reader.Close()

      ' Stored values are the last ones used, so each is advanced to the first free value; a
      ' stored 500 makes the first box 501.
      NextBoxId += 1
      boxIdentifierCounter += 1


      ' The box type picks which order-line table records the print date, the print count and the
      ' received boxes.
      If BoxType = FlowerBoxTypes.Flowers Then
        sSQL = "UPDATE tblFlowerOrderLines Set"
      ElseIf BoxType = FlowerBoxTypes.Products Then
        sSQL = "UPDATE tblProductOrderLines Set"
      End If
      ' The timestamp is written in invariant culture with seconds set to zero, so the literal
      ' parses the same way on any server locale.
      sSQL &= " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
      sSQL &= ", LabelsPrinted = LabelsPrinted + 1"
      sSQL &= ", BoxesReceived = BoxesReceived + " & Boxes.ToString
      sSQL &= " WHERE POLineId = " & POLineId.ToString

      cmd.CommandText = sSQL
      cmd.ExecuteNonQuery()

      'If it has been inspected release the boxes to flower inventory
      bIsPOLineInspected = dmQuality.IsPOLineInspected(CType(BoxType, DataManagerQuality.POTypes), POLineId, cmd)

      ' Each box gets consecutive BoxId and identifier values taken from the two local counters.
      For i = 1 To Boxes
        boxCode = ""
        sSQL = "INSERT INTO tblFlowersInventory "
        sSQL &= "(BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, StatusId, DateApproved, ApprovedBy) VALUES "

        'if approved leave in receiving
        If bIsPOLineInspected Then
          ' An inspected line goes straight to status 2 with approval stamped now; quotes in
          ' ApprovedBy are doubled so the literal stays valid.
          sSQL &= "(" & NextBoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & "," & CInt(BoxType).ToString & ",1," & Pack.ToString & "," & ZoneId.ToString & ",2,GETDATE(),'" & Replace(ApprovedBy, "'", "''") & "')"
        Else
          ' For an uninspected line the configured default status decides: status 1 leaves the
          ' approval fields null, while status 2 stamps them as for an inspected line.
          If iDefaultStatusId = 1 Then 'If it is Inspection set Date Approved to NULL
            sSQL &= "(" & NextBoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & "," & CInt(BoxType).ToString & ",1," & Pack.ToString & "," & ZoneId.ToString & "," & iDefaultStatusId.ToString & ",NULL,NULL)"
          ElseIf iDefaultStatusId = 2 Then
            sSQL &= "(" & NextBoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & "," & CInt(BoxType).ToString & ",1," & Pack.ToString & "," & ZoneId.ToString & "," & iDefaultStatusId.ToString & ",GETDATE(),'" & Replace(ApprovedBy, "'", "''") & "')"
          End If

        End If

        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()

        If BoxType = FlowerBoxTypes.Flowers Then
          boxCode = dmProcurement.GetFlowerOrderLinesBoxCode(POLineId, cmd)
        ElseIf BoxType = FlowerBoxTypes.Products Then
          boxCode = dmProcurement.GetProductOrderLinesBoxCode(POLineId, cmd)
        End If

        inventoryItem = New JalriNo.SupplyChain.BusinessEntities.InventoryItem
        ' The configured format is applied to the counter, and any backtick in the result becomes
        ' an apostrophe.
        boxIdentifier = Format(boxIdentifierCounter, boxIdentifierFormat).Replace("`", "'").Trim
        inventoryItem.Identifier = boxIdentifier
        inventoryItem.Pack = Pack
        inventoryItem.ContainerCode = boxCode
        inventoryItem.DateCreated = Now.Date

        ' The saved item comes back with its InventoryItemId, which the link record and the update
        ' below depend on.
        inventoryItem = dmSupplyChain.SaveInventoryItem(inventoryItem, cmd)

        purchaseOrderInventoryItem = New JalriNo.BusinessEntities.PurchaseOrderInventoryItem
        purchaseOrderInventoryItem.InventoryItemId = inventoryItem.InventoryItemId
        purchaseOrderInventoryItem.POLineId = POLineId
        flowerOrderShipmentLineId = dmProcurement.GetFlowerOrderShipmentLineIdByPOLineId(POLineId, BoxType, Nothing)

        If flowerOrderShipmentLineId.HasValue Then
          purchaseOrderInventoryItem.FlowerOrderShipmentLineId = flowerOrderShipmentLineId.Value
        Else
          ' -1 is stored when the PO line has no shipment line.
          purchaseOrderInventoryItem.FlowerOrderShipmentLineId = -1
        End If

        purchaseOrderInventoryItem.POTypeId = BoxType
        dmProcurement.SavePurchaseOrderIventoryItem(purchaseOrderInventoryItem, cmd)

        ' Links the box row just inserted to its inventory item by the current BoxId.
        sSQL = " UPDATE tblFlowersInventory SET InventoryItemId = " & DataManagerCommon.FormatSQLString(inventoryItem.InventoryItemId)
        sSQL &= " WHERE BoxId = " & NextBoxId.ToString
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()

        NextBoxId += 1
        boxIdentifierCounter += 1

        ' Identifiers wrap to 0 after the configured maximum; with the default maximum of
        ' 9999999999, the next value is 0.
        If boxIdentifierCounter > maxBoxIdentifier Then
          boxIdentifierCounter = 0
        End If

      Next

      ' The loop leaves both counters one past the last value used, so they are stepped back
      ' before saving. For example, starting at 501 with three boxes, the loop ends at 504 and 503
      ' is stored. With zero boxes the settings row is not touched.
      If Boxes > 0 Then
        NextBoxId -= 1
        boxIdentifierCounter -= 1

        sSQL = " UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = " & NextBoxId.ToString
        sSQL &= " ,BoxIdentifierCounter = " & boxIdentifierCounter.ToString
        sSQL &= " WHERE Id = 0"
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()
      End If

      tra.Commit()
    Catch ex As Exception
      ' The SQL text of the failing step is attached to the exception before it is rethrown.
      tra.Rollback()
      ex.Data.Add("SQLString", sSQL) : Throw ex
    Finally
      ' Disposing here in Finally releases the connection on both the commit and the rollback
      ' paths.
      cnn.Close()
      tra.Dispose()
      cmd.Dispose()
      cnn.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns the trimmed Code of the first row in tblCompanies; an empty table makes Rows(0) throw.
  ''' </summary>
  Private Function GetCompanyCodeFromDB() As String
    Dim sSQL As String
    Dim dt As DataTable
    Dim sCompanyCode As String

    sSQL = "SELECT TOP 1 Code FROM [tblCompanies]"
    dt = GetDataTable(sSQL)
    sCompanyCode = dt.Rows(0)("Code").ToString()
    dt.Dispose()
    Return sCompanyCode.Trim()
  End Function

  ''' <summary>
  ''' An app setting named CompanyCode takes precedence and is returned as is; otherwise the first
  ''' company's Code is read untrimmed.
  ''' </summary>
  Private Function GetCompanyCode() As String
    Dim sSQL As String
    Dim dt As DataTable
    Dim sCompanyCode As String
    If ConfigurationManager.AppSettings.AllKeys.Contains("CompanyCode") Then
      Return ConfigurationManager.AppSettings("CompanyCode")
    Else
      sSQL = "SELECT TOP 1 Code FROM [tblCompanies]"
      dt = GetDataTable(sSQL)
      sCompanyCode = dt.Rows(0)("Code").ToString()
      dt.Dispose()
      Return sCompanyCode
    End If
  End Function

  ''' <summary>
  ''' Starts the event publish on a background task that is not awaited. Any exception raised while
  ''' starting it is swallowed, so label printing never fails because of the event.
  ''' </summary>
  Private Sub SendPrintedBoxEvent(ByVal dtBoxes As DataTable, ByVal drProduct As DataRow, ByVal ZoneId As Integer, ByVal ApprovedBy As String, ByVal flowerOrderId As Integer, ByVal poNumber As Integer, ByVal isReprinted As Boolean)
    Try
      Dim printedBoxesEvents As New List(Of JalriNo.Inventory.BusinessEntities.BoxCreated)()
      Task.Factory.StartNew(
        Sub() Me.SendPrintedBoxesEvent(printedBoxesEvents, isReprinted)
      )
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Sends an event of type PrintedBox via Event Grid
  ''' </summary>
  ''' <param name="printedBoxes">Boxes to be sent to event grid</param>
  Private Sub SendPrintedBoxesEvent(ByVal printedBoxes As List(Of JalriNo.Inventory.BusinessEntities.BoxCreated), ByVal isReprinted As Boolean)
    ' An empty list returns before configuration is read or a client is created.
    If Not printedBoxes.Any Then
      Return
    End If

    'Load the Event Grid connection parameters (End point)
    Dim apiUrl As String = ConfigurationManager.AppSettings("EventGridTopicEndpoint").ToString()

    'Load the Event Grid connection parameters (API Key)
    Dim apiKey As String = ConfigurationManager.AppSettings("EventGridTopicSASKey").ToString()

    'Initialize the connection
    Dim client As EventGridClient = New EventGridClient(New Models.EventGridCredentials() With {
      .SasKey = apiKey, .ServiceURL = apiUrl
    })

    'Add the event with the required info
    Dim eventsToSend As List(Of EventGridEvent) = New List(Of EventGridEvent) From {
      New EventGridEvent() With {
        .Id = Guid.NewGuid().ToString(),
        .EventType = IIf(isReprinted, "JalriNo.Inventory.BoxesReprinted", "JalriNo.Inventory.BoxesCreated"),
        .DataVersion = "1.0",
        .Subject = IIf(isReprinted, String.Format("{0} boxes have been reprinted", printedBoxes.Count), String.Format("{0} boxes have been created", printedBoxes.Count)),
        .EventTime = DateTime.UtcNow,
        .Data = printedBoxes
      }
    }

    'Send the event to Azure Event Grid
    If eventsToSend.Any Then
      ' All boxes go out as one event, whose type and subject depend on isReprinted; for example,
      ' three new boxes give the subject "3 boxes have been created".
      client.PublishEvents(eventsToSend)
    End If

    Return

  End Sub

  Private Sub SendThirdBoxPrintedEvent(ByVal dtBoxes As DataTable, ByVal drOrderLine As DataRow, ByVal flowerOrderId As Integer, ByVal poType As Integer, ByVal isReprinted As Boolean, ByVal poNumber As Integer)
    Try
      Dim printedBoxesEvents As New List(Of JalriNo.Inventory.BusinessEntities.BoxCreated)()
      Task.Factory.StartNew(
        Sub()
        End Sub
      )

    Catch ex As Exception

    End Try

  End Sub

End Class
