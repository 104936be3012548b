' Builds and sends inventory box labels for flowers and products, and serves the reason lookups
' for moved inventory. A print request first loads new boxes into inventory under a process-wide
' lock, or, for a reprint, fetches the existing box ids for the purchase order line. It then
' raises a printed-box event for those boxes. Unless labels are held back, it builds a per-box
' label script and resolves a printer and model; a stored template for that model replaces the
' built-in script when one exists. The finished text goes to the Windows spooler as one document
' through the winspool.drv declarations.
#Region " Imports "

Imports System.Text
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums.Flowers
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Tools.DataUtilities
Imports JalriNo.DataAccess.DataManagerGeneral
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess

#End Region

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region " Printer API "

    ''' <summary>
    ''' Win32 spooler entry points declared Ansi, so string arguments are marshalled as ANSI text;
    ''' PrintLabels calls them in the order open, start document, start page, write, end page, end
    ''' document, close.
    ''' </summary>
    Private Declare Ansi Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Integer) As Integer
    Private Declare Ansi Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As IntPtr, ByVal Level As Integer, ByRef pDocInfo As DOC_INFO_1) As Integer
    Private Declare Ansi Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Ansi Function WritePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr, ByVal pBuf As String, ByVal cdBuf As Integer, ByRef pcWritten As Integer) As Integer
    Private Declare Ansi Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Ansi Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Ansi Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer

#End Region

    Protected Shared LockThis As New Object
    ''' <summary>
    ''' Shared, so one lock spans every DataManagerInventory instance in the process; it serialises
    ''' box loading in LoadBoxesInFlowersInventoryWithDuplicateHandling.
    ''' </summary>
    Private Shared lockObject As New Object

    ''' <summary>
    ''' Turns a value into a SQL literal in place. An empty string, or Nothing (which VB compares
    ''' equal to ""), becomes the bare word NULL; anything else is quoted with each apostrophe
    ''' swapped for a backtick, so O'Hara becomes 'O`Hara'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else

            strVar = "'" & strVar.Replace("'", "`") & "'"

        End If
    End Sub

#Region " Constructors "

    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub
#End Region

#Region "Dumping Reasons"
    ''' <summary>
    ''' Returns every row of the dumping reasons table sorted by name.
    ''' </summary>
    Public Function GetFlowerMovingReasons() As DataTable

        Dim strSQL As String = "SELECT * FROM tblFlowerDumpingReasons"
        strSQL &= " ORDER BY Name"

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Looks up the id for a reason name. The argument is trimmed and its apostrophes are doubled
    ''' so it stays one SQL literal, and the column is left-trimmed to match, so "  Broken " is
    ''' compared as 'Broken'. Name must not be Nothing, and the table may come back empty or with
    ''' several rows if names repeat.
    ''' </summary>
    Public Function GetDumpingReasonId(ByVal Name As String) As DataTable
        Dim strSQL As String = " SELECT DumpingReasonId FROM tblFlowerDumpingReasons"
        strSQL &= " WHERE LTRIM(NAME) = '" & Name.ToString().Trim().Replace("'", "''") & "'"
        strSQL &= " ORDER BY Name"
        Return GetDataTable(strSQL)
    End Function

#End Region

#Region "Printing"

    ''' <summary>
    ''' Fills a table from the GetHardgoodMovingReasons stored procedure; the Using blocks close the
    ''' connection opened here even when Fill throws.
    ''' </summary>
    Public Function GetHardgoodMovingReasons() As DataTable
        Dim dt As New DataTable
        Using cn As New SqlClient.SqlConnection(Connect)
            Using cm As New SqlClient.SqlCommand("GetHardgoodMovingReasons", cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.Connection.Open()
                Using da As New SqlClient.SqlDataAdapter()
                    da.SelectCommand = cm
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Sends Text to the named printer as one document with one page. Returns False when
    ''' OpenPrinter reports failure (zero) or any call throws; once the printer opens, it returns
    ''' True whatever the later spooler calls return.
    ''' </summary>
    Private Function PrintLabels(ByVal PrinterName As String, ByVal Text As String) As Boolean
        Dim hPrinter As IntPtr
        Dim hJob As Integer
        Dim PrinterStat As Integer
        Dim pcWritten As Integer
        Try
            PrinterStat = OpenPrinter(PrinterName, hPrinter, 0)
            If PrinterStat = 0 Then
                Return False
            Else
                Dim DocGRStruct As DOC_INFO_1
                DocGRStruct.pDocName = "MyDoc"
                DocGRStruct.pOutputFile = vbNullString
                DocGRStruct.pDatatype = vbNullString
                hJob = StartDocPrinter(hPrinter, 1, DocGRStruct)
                StartPagePrinter(hPrinter)
                ' The count comes from Len(Text); pcWritten receives how much the spooler
                ' accepted.
                WritePrinter(hPrinter, Text, Len(Text), pcWritten)
                EndPagePrinter(hPrinter)
                EndDocPrinter(hPrinter)
                ClosePrinter(hPrinter)
                Return True
            End If
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives boxes for a purchase order line, or fetches them again on reprint, records the
    ''' printed-box event and, when ReleaseLabels is set, prints one label per box. Returns True
    ''' without printing when ReleaseLabels is False, and False when there is nothing to send or the
    ''' printer cannot be opened.
    ''' </summary>
    Public Function PrintFlowerLabels(ByVal CompanyId As Short, ByVal BoxesToReceive As Integer, ByVal OrderId As Integer, ByVal POId As Integer, ByVal drProduct As DataRow,
            ByVal bReprint As Boolean, ByVal ZoneId As Integer, ByVal ReleaseLabels As Boolean, Optional ByVal SelectedPrinter As String = Nothing, Optional ByVal SelectedPrinterModelId As Integer = Nothing, Optional ByVal ApprovedBy As String = Nothing, Optional ByVal Certification As String = Nothing) As Boolean

        Dim dtBoxes As DataTable
        Dim sb As New StringBuilder
        Dim drBox As DataRow

        Dim dmgSettings As New DataManagerSettings("")

        ' A reprint creates no boxes: it takes as many existing box ids for the line as the row's
        ' Boxes column gives. A first print loads BoxesToReceive new boxes and then fetches that
        ' many ids.
        If bReprint = True Then
            dtBoxes = GetFlowerBoxIds(drProduct("POLineId"), drProduct("Boxes"), FlowerBoxTypes.Flowers)
        Else
            Dim BoxesToLoad As Integer = BoxesToReceive
            LoadBoxesInFlowersInventoryWithDuplicateHandling(CompanyId, drProduct, BoxesToLoad, FlowerBoxTypes.Flowers, ZoneId, ApprovedBy)
            dtBoxes = GetFlowerBoxIds(drProduct("POLineId"), BoxesToLoad, FlowerBoxTypes.Flowers)
        End If

        ' Runs for reprints and first prints alike, and before the ReleaseLabels check, so the
        ' event is sent even when no label is printed.
        SendPrintedBoxEvent(dtBoxes, drProduct, ZoneId, ApprovedBy, OrderId, POId, bReprint)

        'We need to get Product Information from the drProduct row.
        sb.Clear()

        ' Boxes are already in inventory at this point; returning here only skips building and
        ' sending the labels.
        If Not ReleaseLabels Then
            Return True
        End If

        ' Builds the built-in script with one block per box. Each block opens with commands
        ' prefixed by STX (&H2), ends every record with a carriage return and closes with an E
        ' record. Product fields repeat on every label; only BoxId changes.
        For Each drBox In dtBoxes.Rows

            sb.Append(ChrW(&H2)).Append("Kf0040")
            sb.Append(ChrW(&H2)).Append("L")
            sb.Append("D11").Append(vbCr)

            sb.Append("1X1100002400001l03900002").Append(vbCr)
            sb.Append("1X1100000680001l03900002").Append(vbCr)
            sb.Append("1X1100000010267l00020067").Append(vbCr)


            sb.Append("1911S000200000200900075").Append(CStr(drProduct("Flower")).Trim.ToUpper).Append(" ").Append(CStr(drProduct("Color")).Trim.ToUpper).Append(vbCr)
            sb.Append("1911S000160000200900075").Append(CStr(drProduct("Grade")).Trim.ToUpper).Append(" ").Append(CStr(drProduct("Variety")).Trim.ToUpper).Append(vbCr)
            sb.Append("1911S000120000200900075").Append(CStr(drProduct("Stems"))).Append(" stems").Append(vbCr)

            ' Customer line precedence: with an InvoiceId it shows the zero-padded order number
            ' plus the customer, and Customer must then not be DBNull, since CStr would throw.
            ' With only a customer it shows the customer; with neither it reads OPEN INVENTORY.
            If Not drProduct("InvoiceId") Is DBNull.Value Then
                sb.Append("1911S000080000200700050").Append("ORDER# ").Append(Format(drProduct("InvoiceId"), "#000000")).Append("  ").Append(CStr(drProduct("Customer")).Trim.ToUpper).Append(vbCr)
            ElseIf Not drProduct("Customer") Is DBNull.Value Then
                sb.Append("1911S000080000200700050").Append(CStr(drProduct("Customer")).Trim.ToUpper).Append(vbCr)
            Else
                sb.Append("1911S000080000200700050OPEN INVENTORY").Append(vbCr)
            End If

            sb.Append("1911S000250000600900060").Append("P.O# ").Append(vbCr)
            ' "#000000" pads to at least six digits, so POId 4521 prints as 004521; longer ids
            ' print in full.
            sb.Append("1911S000250007400900120").Append(Format(POId, "#000000")).Append(vbCr)

            sb.Append("1D9304600000015").Append(CStr(drBox("BoxId")).Trim).Append(vbCr)
            sb.Append("1911S000029017000500040").Append("Box ID#").Append(vbCr)
            sb.Append("1911S000008017000500040").Append(CStr(drBox("BoxId")).Trim).Append(vbCr)

            ' Takes the last four characters of POLineId: 120037 gives "0037", which CInt turns
            ' into 37 and "#0000" pads back to 0037. An id shorter than four characters is used
            ' whole.
            sb.Append("1911S000010028001200120").Append(Format(CInt(Right(drProduct("POLineId"), 4)), "#0000")).Append(vbCr)

            sb.Append("1911S000250027000900075").Append(CStr(drProduct("BoxCode")).Trim).Append(" x ").Append(CStr(drProduct("Pack"))).Append(vbCr)
            sb.Append("E").Append(vbCr)
        Next

        Dim dmgCompanies As New DataManagerCompanies(Connect)

        Dim strPrinterName As String = ""
        Dim iPrinterModelId As Integer

        Dim dmgPrinting As New DataManagerPrinting(Connect)
        Dim strModel1 As String = ""
        Dim strModel2 As String = ""

        ' Without an explicit printer, the printer and model come from the company setup for the
        ' inventory label task in this zone, returned through ByRef arguments.
        ' SelectedPrinterModelId is 0 when omitted.
        If SelectedPrinter Is Nothing Then
            dmgCompanies.GetPrinterByPrintingTask(JalriNo.Enums.PrintingTask.PrintInventoryLabels, strPrinterName, iPrinterModelId, ZoneId)
        Else
            strPrinterName = SelectedPrinter
            iPrinterModelId = SelectedPrinterModelId
        End If

        ' A non-empty template stored for the printer model replaces the built-in script
        ' completely.
        strModel2 = dmgPrinting.GetInventoryLabelTemplate(iPrinterModelId, 0)

        If Not strModel2 = "" Then
            sb.Clear()
            sb.Append(FormatFlowerInventoryLabelScript(strModel2, POId, Certification, drProduct, dtBoxes, iPrinterModelId))
        End If
        Dim bOk As Boolean = False

        ' An empty script, as with no boxes, skips the spooler and returns False.
        If sb.Length > 0 Then
            bOk = PrintLabels(strPrinterName, sb.ToString)
        End If

        Return bOk

    End Function

    ''' <summary>
    ''' Loads boxes under the shared lock, so only one load runs at a time within the process. SQL
    ''' Server error 2627 is a unique key violation, meaning another process inserted the same boxes
    ''' first. It is rethrown as a plain Exception with a retry message, while any other
    ''' SqlException is rethrown unchanged.
    ''' </summary>
    Private Sub LoadBoxesInFlowersInventoryWithDuplicateHandling(ByVal CompanyId As Short, ByVal drProduct As DataRow, ByVal Boxes As Integer, ByVal BoxType As FlowerBoxTypes, ByVal ZoneId As Integer, ByVal ApprovedBy As String)

        Const DuplicateKeyErrorNumber As Integer = 2627

        SyncLock lockObject
            Try
                LoadBoxesInFlowersInventory(CompanyId, drProduct("POLineId"), Boxes, BoxType, drProduct("Pack"), ZoneId, ApprovedBy)
            Catch ex As SqlClient.SqlException
                Dim sqlEx As SqlClient.SqlException = ex
                If sqlEx.Number = DuplicateKeyErrorNumber Then
                    Throw New Exception("Currently, another reception process is underway. Kindly attempt your request once more.")
                End If
                Throw
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Same steps as PrintFlowerLabels but returns the label script instead of spooling it; the
    ''' printer lookup matters only for its model id, which picks the template. With ReleaseLabels
    ''' False it returns the text "True", and with no boxes and no template it returns an empty
    ''' string.
    ''' </summary>
    Public Function PrintFlowerLabelsString(ByVal CompanyId As Short, ByVal BoxesToReceive As Integer, ByVal OrderId As Integer, ByVal POId As Integer, ByVal drProduct As DataRow,
            ByVal bReprint As Boolean, ByVal ZoneId As Integer, ByVal ReleaseLabels As Boolean, Optional ByVal SelectedPrinter As String = Nothing, Optional ByVal SelectedPrinterModelId As Integer = Nothing, Optional ByVal ApprovedBy As String = Nothing, Optional ByVal Certification As String = Nothing) As String

        Dim dtBoxes As DataTable
        Dim script As String

        If bReprint = True Then
            dtBoxes = GetFlowerBoxIds(drProduct("POLineId"), drProduct("Boxes"), FlowerBoxTypes.Flowers)
        Else
            Dim BoxesToLoad As Integer = BoxesToReceive
            LoadBoxesInFlowersInventoryWithDuplicateHandling(CompanyId, drProduct, BoxesToLoad, FlowerBoxTypes.Flowers, ZoneId, ApprovedBy)
            dtBoxes = GetFlowerBoxIds(drProduct("POLineId"), BoxesToLoad, FlowerBoxTypes.Flowers)
        End If

        SendPrintedBoxEvent(dtBoxes, drProduct, ZoneId, ApprovedBy, OrderId, POId, bReprint)

        'We need to get Product Information from the drProduct row.
        script = ""

        If Not ReleaseLabels Then
            Return CStr(True)
        End If

        ' Same layout as the StringBuilder version in PrintFlowerLabels, built here by string
        ' concatenation.
        For Each drBox As DataRow In dtBoxes.Rows

            script &= ChrW(&H2) & "Kf0040"
            script &= ChrW(&H2) & "L"
            script &= "D11" & vbCr
            script &= "1X1100002400001l03900002" & vbCr
            script &= "1X1100000680001l03900002" & vbCr
            script &= "1X1100000010267l00020067" & vbCr

            script &= "1911S000200000200900075" & CStr(drProduct("Flower")).Trim.ToUpper & " " & CStr(drProduct("Color")).Trim.ToUpper & vbCr
            script &= "1911S000160000200900075" & CStr(drProduct("Grade")).Trim.ToUpper & " " & CStr(drProduct("Variety")).Trim.ToUpper & vbCr
            script &= "1911S000120000200900075" & CStr(drProduct("Stems")) & " stems" & vbCr

            If Not drProduct("InvoiceId") Is DBNull.Value Then
                script &= "1911S000080000200700050" & "ORDER# " & Format(drProduct("InvoiceId"), "#000000") & "  " & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
            ElseIf Not drProduct("Customer") Is DBNull.Value Then
                script &= "1911S000080000200700050" & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
            Else
                script &= "1911S000080000200700050OPEN INVENTORY" & vbCr
            End If

            script &= "1911S000250000600900060" & "P.O# " & vbCr
            script &= "1911S000250007400900120" & Format(POId, "#000000") & vbCr

            script &= "1D9304600000015" & CStr(drBox("BoxId")).Trim & vbCr
            script &= "1911S000029017000500040" & "Box ID#" & vbCr
            script &= "1911S000008017000500040" & CStr(drBox("BoxId")).Trim & vbCr
            script &= "1911S000010028001200120" & Format(CInt(Right(drProduct("POLineId"), 4)), "#0000") & vbCr
            script &= "1911S000250027000900075" & CStr(drProduct("BoxCode")).Trim & " x " & CStr(drProduct("Pack")) & vbCr
            script &= "E" & vbCr
        Next

        Dim dmgCompanies As New DataManagerCompanies(Connect)

        Dim strPrinterName As String = ""
        Dim iPrinterModelId As Integer

        Dim dmgPrinting As New DataManagerPrinting(Connect)
        Dim strModel1 As String = ""
        Dim strModel2 As String = ""

        If SelectedPrinter Is Nothing Then
            dmgCompanies.GetPrinterByPrintingTask(JalriNo.Enums.PrintingTask.PrintInventoryLabels, strPrinterName, iPrinterModelId, ZoneId)
        Else
            strPrinterName = SelectedPrinter
            iPrinterModelId = SelectedPrinterModelId
        End If

        strModel2 = dmgPrinting.GetInventoryLabelTemplate(iPrinterModelId, 0)

        If Not strModel2 = "" Then
            ' The template result replaces the built-in script entirely.
            script = FormatFlowerInventoryLabelScript(strModel2, POId, Certification, drProduct, dtBoxes, iPrinterModelId)
        End If
        Dim bOk As Boolean = False

        Return script

    End Function

    ''' <summary>
    ''' Fills a printer template in two passes. Product-level placeholders are replaced once over
    ''' the whole template. Each box then gets its own copy with &lt;BoxId&gt; and
    ''' &lt;DatePrinted&gt; filled, and the copies are joined with line breaks. Placeholders with no
    ''' source data here become empty text, or "-" for &lt;PullDate&gt;.
    ''' </summary>
    Private Function FormatFlowerInventoryLabelScript(ByVal printerScript As String, ByVal poId As Integer, ByVal certification As String, ByVal drProduct As DataRow, ByVal dtBoxes As DataTable, printerModelId As Integer) As String

        Dim sb As New StringBuilder
        Dim product As String = CStr(drProduct("Flower")).Trim.ToUpper & " " & CStr(drProduct("Color")).Trim.ToUpper
        product &= " " & CStr(drProduct("Grade")).Trim.ToUpper & " " & CStr(drProduct("Variety")).Trim.ToUpper
        ' Collapses the double space left by a blank field: Flower "Rose", Color "", Grade "60CM",
        ' Variety "Freedom" gives "ROSE  60CM FREEDOM" and then "ROSE 60CM FREEDOM". Trim removes
        ' edge spaces left by blank leading or trailing fields.
        product = product.Replace("  ", " ").Trim()
        Dim flowerBoxScript As New StringBuilder(printerScript)

        flowerBoxScript.Replace("<PONumber>", Format(poId, "#000000"))
        flowerBoxScript.Replace("<Product>", product)
        flowerBoxScript.Replace("<BoxCode>", CStr(drProduct("BoxCode")).Trim())
        flowerBoxScript.Replace("<Pack>", CStr(drProduct("Pack")))
        flowerBoxScript.Replace("<Quantity>", CStr(drProduct("Stems")))
        flowerBoxScript.Replace("<UoM>", "Stems")
        flowerBoxScript.Replace("<VendorCode>", "")
        flowerBoxScript.Replace("<IntegrationCode>", "")
        flowerBoxScript.Replace("<Vendor>", CStr(drProduct("Vendor")).Trim())
        flowerBoxScript.Replace("<FlorVerdeCertification>", certification)
        flowerBoxScript.Replace("<PullDate>", "-")
        flowerBoxScript.Replace("<Slot>", "")
        flowerBoxScript.Replace("<FirstSegmentAWBShipment>", "")
        flowerBoxScript.Replace("<FirstSegmentHomeAWB>", "")
        flowerBoxScript.Replace("<LastSegmentAWBShipment>", "")
        flowerBoxScript.Replace("<LastSegmentAWBHome>", "")
        flowerBoxScript.Replace("<CustomerAccountNumber>", "")
        flowerBoxScript.Replace("<MIdCode>", "")

        ' DueDate is optional in the row's table; a missing column or a DBNull both leave the
        ' placeholder empty, otherwise the date is written as MM/dd/yyyy.
        If drProduct.Table.Columns.Contains("DueDate") Then
            If drProduct("DueDate") Is DBNull.Value Then
                flowerBoxScript.Replace("<DueDate>", "")
            Else
                flowerBoxScript.Replace("<DueDate>", CDate(drProduct("DueDate")).ToString("MM/dd/yyyy"))
            End If
        Else
            flowerBoxScript.Replace("<DueDate>", "")
        End If

        ' Same precedence as the built-in label. An invoice yields "Order# " plus the six-digit
        ' number and the customer; a customer alone clears <Order>; with neither, OPEN INVENTORY
        ' is written as the customer.
        If Not drProduct("InvoiceId") Is DBNull.Value Then
            flowerBoxScript.Replace("<Order>", "Order# " & Format(drProduct("InvoiceId"), "#000000"))
            flowerBoxScript.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
        ElseIf Not drProduct("Customer") Is DBNull.Value Then
            flowerBoxScript.Replace("<Order>", "")
            flowerBoxScript.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
        Else
            flowerBoxScript.Replace("<Order>", "")
            flowerBoxScript.Replace("<Customer>", "OPEN INVENTORY")
        End If

        If Not drProduct("Reference") Is DBNull.Value Then
            flowerBoxScript.Replace("<Reference>", CStr(drProduct("Reference")).Trim)
        Else
            flowerBoxScript.Replace("<Reference>", "")
        End If

        ' When the table has no StemsPerBox column, the <StemsPerBox> placeholder is left in the
        ' text as is.
        If drProduct.Table.Columns.Contains("StemsPerBox") Then
            If Not drProduct("StemsPerBox") Is DBNull.Value Then
                flowerBoxScript.Replace("<StemsPerBox>", CStr(drProduct("StemsPerBox")).Trim)
            Else
                flowerBoxScript.Replace("<StemsPerBox>", "")
            End If
        End If
        flowerBoxScript.Replace("<Line>", Format(CInt(Right(drProduct("POLineId"), 4)), "#0000"))

        ' printerScript now holds the product-filled template that is reused for every box.
        printerScript = flowerBoxScript.ToString()

        Dim boxId As String = String.Empty
        Dim drBox As DataRow
        Dim strModelNoBarcode As Integer = 0
        Dim dmgSecurity As New JalriNo.General.DataAccess.DBManagerGeneral(Connect)
        ' The key is read once per call, before the loop, and handed to ReplaceDataRFID for each
        ' box.
        Dim wiscankey As String = dmgSecurity.GetWiscanHexaKey()

        For Each drBox In dtBoxes.Rows

            boxId = CStr(drBox("BoxId")).Trim
            Dim boxScript As String = printerScript.Replace("<BoxId>", boxId)

            ' DateCreated must not be DBNull for CDate to succeed.
            boxScript = boxScript.Replace("<DatePrinted>", CDate(drBox("DateCreated")).ToString("MM/dd/yyyy"))

            ' Model id 0, which is also what an omitted SelectedPrinterModelId gives, skips
            ' ReplaceDataRFID; every other model id passes the script through it with the key and
            ' box id.
            If Not printerModelId = strModelNoBarcode Then
                boxScript = ReplaceDataRFID(boxScript, wiscankey, boxId)
            End If

            ' AppendLine adds Environment.NewLine after each box, so a non-empty result ends with
            ' a line break.
            sb.AppendLine(boxScript)
        Next

        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Product counterpart of PrintFlowerLabels. Boxes are loaded or fetched with the Products box
    ''' type and looked up by purchase order line. The label shows the product name and code instead
    ''' of flower fields, and a template goes through FormatProductInventoryLabelScript. Return
    ''' values follow the same rules.
    ''' </summary>
    Public Function PrintProductLabels(ByVal CompanyId As Short, ByVal BoxesToReceive As Integer, ByVal OrderId As Integer, ByVal POId As Integer, ByVal Stems As Integer, ByVal drProduct As DataRow, ByVal bReprint As Boolean, ByVal ZoneId As Integer, ByVal ReleaseLabels As Boolean, Optional ByVal SelectedPrinted As String = Nothing, Optional ByVal SelectedPrinterModelId As Integer = Nothing, Optional ByVal ApprovedBy As String = Nothing, Optional ByVal Certification As String = Nothing) As Boolean
        Dim dtBoxes As DataTable
        Dim sb As String
        Dim drBox As DataRow

        If bReprint = True Then
            dtBoxes = GetFlowerBoxIdsByPOLineId(drProduct("POLineId"), drProduct("Boxes"), FlowerBoxTypes.Products)
        Else
            Dim BoxesToLoad As Integer = BoxesToReceive
            LoadBoxesInFlowersInventoryWithDuplicateHandling(CompanyId, drProduct, BoxesToLoad, FlowerBoxTypes.Products, ZoneId, ApprovedBy)
            dtBoxes = GetFlowerBoxIdsByPOLineId(drProduct("POLineId"), BoxesToLoad, FlowerBoxTypes.Products)
        End If

        SendPrintedBoxEvent(dtBoxes, drProduct, ZoneId, ApprovedBy, OrderId, POId, bReprint)

        'We need to get Product Information from the drProduct row.
        sb = ""

        If Not ReleaseLabels Then
            Return True
        End If

        For Each drBox In dtBoxes.Rows
            sb &= Chr(&H2) & "Kf0040"
            sb &= Chr(&H2) & "L"
            sb &= "D11" & vbCr
            sb &= "1X1100002400001l03900002" & vbCr
            sb &= "1X1100000680001l03900002" & vbCr
            sb &= "1X1100000010267l00020067" & vbCr

            ' Stems of -1 or less marks a combo, and the label reads "(Combo)" in place of a stem
            ' count.
            If Stems > -1 Then
                sb &= "1911S000200000200900060" & CStr(drProduct("Name")).Trim & vbCr
                sb &= "1911S000115000200900060" & Stems.ToString & " stems" & vbCr
            Else
                sb &= "1911S000200000200900060" & CStr(drProduct("Name")).Trim & vbCr
                sb &= "1911S000115000200900060" & "(Combo)" & vbCr
            End If

            sb &= "1911S000160000200900060" & CStr(drProduct("ProductCode")).Trim & vbCr

            If Not drProduct("InvoiceId") Is DBNull.Value Then
                sb &= "1911S000080000200700050" & "ORDER# " & Format(drProduct("InvoiceId"), "#000000") & "  " & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
            ElseIf Not drProduct("Customer") Is DBNull.Value Then
                sb &= "1911S000080000200700050" & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
            Else
                sb &= "1911S000080000200700050OPEN INVENTORY" & vbCr
            End If


            sb &= "1911S000250000600900060" & "P.O# " & vbCr
            sb &= "1911S000250007400900120" & Format(POId, "#000000") & vbCr

            sb &= "1D9304600000015" & CStr(drBox("BoxId")).Trim & vbCr
            sb &= "1911S000029017000500040" & "Box ID#" & vbCr
            sb &= "1911S000008017000500040" & CStr(drBox("BoxId")).Trim & vbCr
            sb &= "1911S000010028001200120" & Format(CInt(Right(drProduct("POLineId"), 4)), "#0000") & vbCr
            sb &= "1911S000250027000900075" & CStr(drProduct("BoxCode")).Trim & " x " & CStr(drProduct("Pack")) & vbCr

            sb &= "E" & vbCr
        Next

        Dim dmgCompanies As New DataManagerCompanies(Connect)

        Dim strPrinterName As String = ""
        Dim iPrinterModelId As Integer
        Dim dmgPrinting As New DataManagerPrinting(Connect)
        Dim strModel1 As String = ""
        Dim strModel2 As String = ""

        If SelectedPrinted Is Nothing Then
            dmgCompanies.GetPrinterByPrintingTask(JalriNo.Enums.PrintingTask.PrintInventoryLabels, strPrinterName, iPrinterModelId, ZoneId)
        Else
            strPrinterName = SelectedPrinted
            iPrinterModelId = SelectedPrinterModelId
        End If

        strModel2 = dmgPrinting.GetInventoryLabelTemplate(iPrinterModelId, 0)

        If Not strModel2 = "" Then
            sb = FormatProductInventoryLabelScript(strModel2, POId, Certification, Stems, False, drProduct, dtBoxes, iPrinterModelId)
        End If
        Dim bOk As Boolean = False

        ' Empty text sends nothing and returns False.
        If sb <> "" Then
            bOk = PrintLabels(strPrinterName, sb)
        End If

        Return bOk
    End Function

#End Region

#Region "Messaging"

#End Region
End Class 'DataManagerInventory
