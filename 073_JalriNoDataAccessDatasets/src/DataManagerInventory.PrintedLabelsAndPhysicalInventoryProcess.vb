' Builds printable inventory box labels for purchase order lines and records label printing on the
' order line. It also serves the data reads behind physical inventory counts, box tracing and
' movement reports. PrintInventoryItemLabels is the main path: it gets the boxes to label, raises
' the box-printed event, and fills one label template from the order line. It then emits one copy
' of that template per box identifier, with RFID data added. The order type is an integer where 0
' means flowers and any other value means products; it picks both the order line table and the box
' type. The remaining functions are separate queries or stored procedure calls that return
' DataTables, either through GetDataTable or over their own connections.
Imports System.Text
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools
Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

    ''' <summary>
    ''' Adds BoxesToReceive to the LabelsPrinted counter of one order line and stamps
    ''' DateLabelsPrinted, inside its own transaction. pOType 0 targets tblFlowerOrderLines and any
    ''' other value targets tblProductOrderLines; the row is matched by the POLineId column of
    ''' drOrderLine.
    ''' </summary>
    Private Sub UpdatePrintedLabels(BoxesToReceive As Integer, drOrderLine As DataRow, pOType As Integer)

        Dim strUpdateCommand As New StringBuilder
        strUpdateCommand.AppendLine("UPDATE ")
        If pOType = 0 Then
            strUpdateCommand.AppendLine("tblFlowerOrderLines")
        Else
            strUpdateCommand.AppendLine("tblProductOrderLines")
        End If
        strUpdateCommand.AppendLine(" SET DateLabelsPrinted = @DateLabelsPrinted,")
        ' The counter is incremented rather than overwritten, so repeated prints of the same line
        ' accumulate: 10 already printed plus 5 more gives 15.
        strUpdateCommand.AppendLine(" LabelsPrinted = LabelsPrinted + @BoxesToReceive")
        strUpdateCommand.AppendLine(" WHERE POLineId = @POLineId")

        Dim trn As SqlClient.SqlTransaction

        Using Connection = New SqlClient.SqlConnection(ConnectionString)
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strUpdateCommand.ToString, Connection)

                Try
                    Connection.Open()
                    trn = Connection.BeginTransaction
                    cmd.Transaction = trn

                    cmd.CommandTimeout = 60
                    ' The timestamp is sent as invariant text with seconds forced to 00, so a
                    ' print at 14:37:52 is stored as 14:37:00.
                    cmd.Parameters.AddWithValue("@DateLabelsPrinted", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("@BoxesToReceive", BoxesToReceive)
                    cmd.Parameters.AddWithValue("@POLineId", drOrderLine("POLineId"))

                    cmd.ExecuteNonQuery()
                    trn.Commit()

                Catch ex As Exception
                    ' trn stays Nothing if Open or BeginTransaction fails, so rollback is
                    ' attempted only once a transaction exists; the exception is rethrown to the
                    ' caller either way.
                    If trn IsNot Nothing Then trn.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the concatenated printer text for the boxes of one order line, or an empty string
    ''' when no inventory label template exists for PrinterModelId. When Identifiers is given, it
    ''' replaces the database boxes as the list of ids to print.
    ''' </summary>
    Public Function PrintInventoryItemLabels(BoxesToReceive As Integer, POId As Integer, drOrderLine As DataRow, bReprint As Boolean, POType As Integer, PrinterModelId As Integer, SelectedPrinter As String, Optional Identifiers As List(Of String) = Nothing,
                                             Optional IntegrationCodeOnInventoryLabel As Boolean = False) As String
        Dim rowCount As Integer
        Dim dtPurchaseOrderInventoryItems As DataTable
        Dim drBox As DataRow
        Dim Stems As Integer = 0
        Dim FlorVerdeCertification As String = ""


        ' A reprint re-reads the boxes counted as in transit on the line and still adds
        ' BoxesToReceive to LabelsPrinted, so reprints count toward the printed total.
        If bReprint Then
            Dim Conn As New SqlClient.SqlConnection(ConnectionString)
            Dim Cmd As New SqlClient.SqlCommand
            Dim Trn As SqlClient.SqlTransaction
            Dim ExtraBoxCommandText As String
            Try
                Conn.Open()
                Trn = Conn.BeginTransaction

                Cmd.Connection = Conn
                Cmd.CommandType = CommandType.Text
                Cmd.Transaction = Trn
                Cmd.CommandTimeout = 900

                ' The order type picks both the box type used for the read and the order line
                ' table that receives the update.
                If POType = 0 Then
                    dtPurchaseOrderInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), DataManagerInventory.FlowerBoxTypes.Flowers)
                    ExtraBoxCommandText = "UPDATE tblFlowerOrderLines SET"
                Else
                    dtPurchaseOrderInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), DataManagerInventory.FlowerBoxTypes.Products)
                    ExtraBoxCommandText = "UPDATE tblProductOrderLines SET"
                End If

                ' This is the same update as UpdatePrintedLabels, run on this method's own
                ' connection and transaction with a longer timeout.
                ExtraBoxCommandText += " DateLabelsPrinted = @DateLabelsPrinted"
                ExtraBoxCommandText += ", LabelsPrinted = LabelsPrinted + @BoxesToReceive"
                ExtraBoxCommandText += " WHERE POLineId = @POLineId"
                Cmd.CommandText = ExtraBoxCommandText
                Cmd.Parameters.AddWithValue("@DateLabelsPrinted", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture))
                Cmd.Parameters.AddWithValue("@BoxesToReceive", BoxesToReceive)
                Cmd.Parameters.AddWithValue("@POLineId", drOrderLine("POLineId"))
                Cmd.ExecuteNonQuery()

                Trn.Commit()
            Catch ex As Exception
                If Trn IsNot Nothing Then Trn.Rollback()
                Throw ex
            Finally
                ' Finally closes and disposes the connection, transaction and command whether the
                ' update committed or rolled back.
                Conn.Close()
                If Trn IsNot Nothing Then Trn.Dispose()
                Cmd.Dispose()
                Conn.Dispose()
            End Try

        Else
            ' When Identifiers is supplied no boxes are loaded or read here; the label loop
            ' further down iterates Identifiers instead of a box table.
            If Identifiers Is Nothing Then
                Dim BoxesToPrint As Integer = BoxesToReceive
                If POType = 0 Then
                    ' LoadBoxesPurchaseOrderInventoryItems receives the line's Pack and BoxCode
                    ' and runs before GetPurchaseOrderInventoryItems, which then reads
                    ' BoxesToPrint boxes of the same type for the same POLineId.
                    LoadBoxesPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesToPrint, DataManagerInventory.FlowerBoxTypes.Flowers, drOrderLine("Pack"), drOrderLine("BoxCode"))
                    dtPurchaseOrderInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesToPrint, DataManagerInventory.FlowerBoxTypes.Flowers)
                Else
                    LoadBoxesPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesToPrint, DataManagerInventory.FlowerBoxTypes.Products, drOrderLine("Pack"), drOrderLine("BoxCode"))
                    dtPurchaseOrderInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesToPrint, DataManagerInventory.FlowerBoxTypes.Products)
                End If
            End If
        End If



        rowCount = -1 ' unique not boxes 

        ' The event helper receives the box table, -1 as the row count, the order type, the
        ' reprint flag and POId. It runs before the template lookup, so it fires even when no
        ' template is found and the method returns an empty string.
        SendThirdBoxPrintedEvent(dtPurchaseOrderInventoryItems, drOrderLine, rowCount, POType, bReprint, POId)


        Dim strBoxPrint As String = ""

        Dim dbCompanies As New DataManagerCompanies(ConnectionString)
        Dim strLabel As String = ""

        Dim strProduct As String
        Dim strPackTemplate As String
        Dim dataManagerPrinting As New DataManagerPrinting(ConnectionString)
        strProduct = ""
        strPackTemplate = ""

        strLabel = SelectedPrinter
        ' With the integration flag set, the template lookup receives it as a third argument;
        ' otherwise the two-argument form is used. The second argument is 0 in both cases.
        If Not IntegrationCodeOnInventoryLabel Then
            strPackTemplate = dataManagerPrinting.GetInventoryLabelTemplate(PrinterModelId, 0)
        Else
            strPackTemplate = dataManagerPrinting.GetInventoryLabelTemplate(PrinterModelId, 0, IntegrationCodeOnInventoryLabel)
        End If

        ' All placeholders are filled once on the shared template. Only <BoxId> and the RFID data
        ' differ per label, so the loop at the end reuses this result for every box.
        If strPackTemplate <> "" Then
            strBoxPrint = ""
            strProduct = CStr(drOrderLine("Name")).Trim
            ' POId is zero-padded to six digits, so 1234 becomes 001234. The print date is today's
            ' date as MM/dd/yy.
            strPackTemplate = strPackTemplate.Replace("<PONumber>", Format(POId, "#000000"))
            strPackTemplate = strPackTemplate.Replace("<DatePrinted>", Format(Date.Today, "MM/dd/yy"))
            strPackTemplate = strPackTemplate.Replace("<Product>", strProduct)
            strPackTemplate = strPackTemplate.Replace("<BoxCode>", CStr(drOrderLine("BoxCode")).Trim)
            strPackTemplate = strPackTemplate.Replace("<Pack>", CStr(drOrderLine("Pack")))
            ' With the flag set, the IntegrationCode column must exist, and a DBNull value prints
            ' blank through ToString. Without the flag the column is optional, and a missing
            ' column or DBNull also prints blank.
            If IntegrationCodeOnInventoryLabel Then
                strPackTemplate = strPackTemplate.Replace("<IntegrationCode>", drOrderLine("IntegrationCode").ToString().Trim)
            Else
                If drOrderLine.Table.Columns.Contains("IntegrationCode") AndAlso drOrderLine("IntegrationCode") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<IntegrationCode>", CStr(drOrderLine("IntegrationCode")).Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<IntegrationCode>", "")
                End If
            End If
            ' Flower lines never show a vendor code. Product lines use VendorCode first, fall back
            ' to ProductCode, then print blank; each source needs both the column and a non-null
            ' value.
            If POType = 0 Then
                strPackTemplate = strPackTemplate.Replace("<VendorCode>", "")
            Else
                If drOrderLine.Table.Columns.Contains("VendorCode") AndAlso drOrderLine("VendorCode") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<VendorCode>", CStr(drOrderLine("VendorCode")).Trim)
                Else
                    If drOrderLine.Table.Columns.Contains("ProductCode") AndAlso drOrderLine("ProductCode") IsNot DBNull.Value Then
                        strPackTemplate = strPackTemplate.Replace("<VendorCode>", CStr(drOrderLine("ProductCode")).Trim)
                    Else
                        strPackTemplate = strPackTemplate.Replace("<VendorCode>", "")
                    End If
                End If

            End If
            strPackTemplate = strPackTemplate.Replace("<Vendor>", CStr(drOrderLine("Vendor")).Trim)
            ' FlorVerdeCertification is initialised to an empty string and not reassigned, so this
            ' token is always blanked.
            strPackTemplate = strPackTemplate.Replace("<FlorVerdeCertification>", FlorVerdeCertification)
            ' Stems stays 0 when the column is missing or null, and TryParse also yields 0 on
            ' non-numeric text. A negative count is shown as a combo: -1 prints (Combo) with no
            ' unit, while 250 prints 250 with Stems.
            If drOrderLine.Table.Columns.Contains("Stems") AndAlso drOrderLine("Stems") IsNot DBNull.Value Then Integer.TryParse(CStr(drOrderLine("Stems")), Stems)
            If Stems < 0 Then
                strPackTemplate = strPackTemplate.Replace("<Quantity>", "(Combo)")
                strPackTemplate = strPackTemplate.Replace("<UoM>", "")
            Else
                strPackTemplate = strPackTemplate.Replace("<Quantity>", CStr(Stems))
                strPackTemplate = strPackTemplate.Replace("<UoM>", "Stems")
            End If

            ' Reference is read without a Contains check, so drOrderLine must carry this column,
            ' as it must for InvoiceId, Customer, Name, BoxCode, Pack, Vendor and POLineId.
            If drOrderLine("Reference") IsNot DBNull.Value Then
                strPackTemplate = strPackTemplate.Replace("<Reference>", CStr(drOrderLine("Reference")).Trim)
            Else
                strPackTemplate = strPackTemplate.Replace("<Reference>", "")
            End If

            ' The customer text depends on which values are present. InvoiceId 123 with customer
            ' north prints Order# 000123 and NORTH; a customer without an invoice prints only
            ' NORTH; neither prints OPEN INVENTORY.
            If drOrderLine("InvoiceId") IsNot DBNull.Value Then
                strPackTemplate = strPackTemplate.Replace("<Order>", "Order# " & Format(drOrderLine("InvoiceId"), "#000000"))
                strPackTemplate = strPackTemplate.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper)
            ElseIf drOrderLine("Customer") IsNot DBNull.Value Then
                strPackTemplate = strPackTemplate.Replace("<Order>", "")
                strPackTemplate = strPackTemplate.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper)
            Else
                strPackTemplate = strPackTemplate.Replace("<Order>", "")
                strPackTemplate = strPackTemplate.Replace("<Customer>", "OPEN INVENTORY")
            End If

            ' DueDate is formatted as MM/dd/yyyy, while PullDate below is inserted as its plain
            ' string form with no date formatting.
            If drOrderLine.Table.Columns.Contains("DueDate") Then
                If drOrderLine("DueDate") Is DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<DueDate>", "")
                Else
                    strPackTemplate = strPackTemplate.Replace("<DueDate>", CDate(drOrderLine("DueDate")).ToString("MM/dd/yyyy"))
                End If
            Else
                strPackTemplate = strPackTemplate.Replace("<DueDate>", "")
            End If
            If drOrderLine.Table.Columns.Contains("PullDate") Then
                If drOrderLine("PullDate") Is DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<PullDate>", "")
                Else
                    strPackTemplate = strPackTemplate.Replace("<PullDate>", CStr(drOrderLine("PullDate")).Trim)
                End If
            Else
                strPackTemplate = strPackTemplate.Replace("<PullDate>", "")
            End If

            ' For this and the following optional columns, the token is replaced only when the
            ' column exists. If the row lacks the column, the token is left in the template text
            ' untouched.
            If drOrderLine.Table.Columns.Contains("FirstSegmentAWBShipment") Then
                If drOrderLine("FirstSegmentAWBShipment") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<FirstSegmentAWBShipment>", drOrderLine("FirstSegmentAWBShipment").ToString().Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<FirstSegmentAWBShipment>", "")
                End If
            End If
            If drOrderLine.Table.Columns.Contains("FirstSegmentHomeAWB") Then
                If drOrderLine("FirstSegmentHomeAWB") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<FirstSegmentHomeAWB>", drOrderLine("FirstSegmentHomeAWB").ToString().Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<FirstSegmentHomeAWB>", "")
                End If
            End If

            If drOrderLine.Table.Columns.Contains("LastSegmentAWBShipment") Then
                If drOrderLine("LastSegmentAWBShipment") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<LastSegmentAWBShipment>", drOrderLine("LastSegmentAWBShipment").ToString().Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<LastSegmentAWBShipment>", "")
                End If
            End If
            If drOrderLine.Table.Columns.Contains("LastSegmentAWBHome") Then
                If drOrderLine("LastSegmentAWBHome") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<LastSegmentAWBHome>", drOrderLine("LastSegmentAWBHome").ToString().Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<LastSegmentAWBHome>", "")
                End If
            End If
            If drOrderLine.Table.Columns.Contains("CustomerAccountNumber") Then
                If drOrderLine("CustomerAccountNumber") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<CustomerAccountNumber>", drOrderLine("CustomerAccountNumber").ToString().Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<CustomerAccountNumber>", "")
                End If
            End If

            ' Slot needs both the Slot and SlotNumber columns to be present. A non-null Slot wins,
            ' then SlotNumber, otherwise the token prints blank.
            If drOrderLine.Table.Columns.Contains("Slot") AndAlso drOrderLine.Table.Columns.Contains("SlotNumber") Then
                If drOrderLine("Slot") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<Slot>", drOrderLine("Slot").ToString().Trim)
                Else
                    If drOrderLine("SlotNumber") IsNot DBNull.Value Then
                        strPackTemplate = strPackTemplate.Replace("<Slot>", drOrderLine("SlotNumber").ToString().Trim)
                    Else
                        strPackTemplate = strPackTemplate.Replace("<Slot>", "")
                    End If
                End If
            End If
            If drOrderLine.Table.Columns.Contains("MIdCode") Then
                If drOrderLine("MIdCode") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<MIdCode>", drOrderLine("MIdCode").ToString().Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<MIdCode>", "")
                End If
            End If

            If drOrderLine.Table.Columns.Contains("StemsPerBox") Then
                If drOrderLine("StemsPerBox") IsNot DBNull.Value Then
                    strPackTemplate = strPackTemplate.Replace("<StemsPerBox>", CStr(drOrderLine("StemsPerBox")).Trim)
                Else
                    strPackTemplate = strPackTemplate.Replace("<StemsPerBox>", "")
                End If
            End If
            ' <Line> takes the last four characters of POLineId and pads them to four digits:
            ' 1234567 gives 4567, 50012 gives 0012, and 42 gives 0042.
            strPackTemplate = strPackTemplate.Replace("<Line>", Format(CInt(Right(CStr(drOrderLine("POLineId")), 4)), "#0000"))

            Dim dbGeneral As New DBManagerGeneral(ConnectionString)

            Dim wiscanKey As String
            ' The key is read once per call and reused for the RFID data of every label.
            wiscanKey = dbGeneral.GetWiscanHexaKey()

            ' Each identifier appends one filled copy of the template. ReplaceDataRFID receives
            ' the whole accumulated text each time, so labels appended earlier pass through it
            ' again on later iterations.
            If Identifiers IsNot Nothing Then
                For Each identifier As String In Identifiers
                    strBoxPrint += strPackTemplate.Replace("<BoxId>", identifier)
                    strBoxPrint = ReplaceDataRFID(strBoxPrint, wiscanKey, identifier)
                Next

            Else
                ' Database boxes print their Identifier column: the untrimmed value goes into
                ' <BoxId>, while the trimmed value is used for the RFID data.
                For Each drBox In dtPurchaseOrderInventoryItems.Rows
                    Dim SecureUniqueIdentifier As String

                    SecureUniqueIdentifier = CStr(drBox("Identifier")).Trim
                    strBoxPrint += strPackTemplate.Replace("<BoxId>", CStr(drBox("Identifier")))
                    strBoxPrint = ReplaceDataRFID(strBoxPrint, wiscanKey, SecureUniqueIdentifier)


                Next
            End If


        End If


        ' The result is empty when no template exists or when there were no boxes or identifiers
        ' to print.
        Return strBoxPrint

    End Function

    ''' <summary>
    ''' Looks up a box by its identifier text and returns its inventory row, with the physical
    ''' inventory flag, dumping reason and exit date. It returns Nothing when the identifier
    ''' resolves to no BoxId or the box has no tblFlowersInventory row.
    ''' </summary>
    Public Function NotMovedReason(CompanyId As Short, BoxId As String) As DataRow

        Dim dtNot As DataTable

        Dim strSQL As String
        Dim dbSupplyChain As New DBManagerSupplyChain(ConnectionString)
        ' The identifier string is converted to the numeric BoxId that keys tblFlowersInventory.
        Dim BoxId2 As Integer? = dbSupplyChain.GetBoxIdFromIdentifier(BoxId.ToString)
        If BoxId2.HasValue Then
            strSQL = " SELECT BoxId, InPhysicalInventory, DumpingReasonId, DateOut FROM tblFlowersInventory WHERE BoxId = " + BoxId2.ToString()
            dtNot = GetDataTable(strSQL)
        End If
        ' dtNot is assigned only when a BoxId was found, so this Nothing check covers the
        ' unresolved identifier as well as an empty result.
        If Not dtNot Is Nothing AndAlso dtNot.Rows.Count > 0 Then
            Return dtNot.Rows(0)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the employees and production groups whose work orders produced the given final
    ''' product box, with each employee's WorkEndDate, the order line BoxCode and BoxesPerPallet.
    ''' Grouping on every selected column yields distinct rows, even when several work order lines
    ''' link the same employee to the box.
    ''' </summary>
    Public Function GetInfoEmployeeAndBox(BoxId As Integer) As DataTable
        Dim strSQL As String
        ' tblBoxes is matched after LTRIM on both sides, so box codes that differ only in leading
        ' spaces still join.
        strSQL = "SELECT tblProductionWorkOrders.EmployeeId, tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroupId, " _
        & " tblProductionWorkOrders.ProductionGroup, tblEmployees.WorkEndDate, tblOrderLines.BoxCode, tblBoxes.BoxesPerPallet " _
        & " FROM tblProductionWorkOrderEmployees " _
        & " INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrderEmployees.ProductionWorkOrderId " _
        & " INNER JOIN tblFinalProductInventory ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId " _
        & " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId " _
        & " INNER JOIN tblEmployees ON tblEmployees.EmployeeId = tblProductionWorkOrderEmployees.EmployeeId " _
        & " INNER JOIN tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId " _
        & " INNER JOIN tblBoxes ON LTRIM(tblBoxes.BoxCode) = LTRIM(tblOrderLines.BoxCode)" _
        & " WHERE tblFinalProductInventory.BoxId = " & BoxId.ToString().Trim() _
        & "  GROUP BY tblProductionWorkOrders.EmployeeId, tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroupId, " _
        & " tblProductionWorkOrders.ProductionGroup, tblEmployees.WorkEndDate, tblOrderLines.BoxCode, tblBoxes.BoxesPerPallet"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Runs the same query as GetInfoEmployeeAndBox but filters on PalletId, so it collects the
    ''' employees behind every box on the pallet.
    ''' </summary>
    Public Function getInfoEmployeeAndPallet(PalletId As Integer) As DataTable
        Dim strSQL As String
        strSQL = "SELECT tblProductionWorkOrders.EmployeeId, tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroupId, " _
        & " tblProductionWorkOrders.ProductionGroup, tblEmployees.WorkEndDate, tblOrderLines.BoxCode, tblBoxes.BoxesPerPallet " _
        & " FROM tblProductionWorkOrderEmployees " _
        & " INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrderEmployees.ProductionWorkOrderId " _
        & " INNER JOIN tblFinalProductInventory ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId " _
        & " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId " _
        & " INNER JOIN tblEmployees ON tblEmployees.EmployeeId = tblProductionWorkOrderEmployees.EmployeeId " _
        & " INNER JOIN tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId " _
        & " INNER JOIN tblBoxes ON LTRIM(tblBoxes.BoxCode) = LTRIM(tblOrderLines.BoxCode)" _
        & " WHERE tblFinalProductInventory.PalletId = " & PalletId.ToString().Trim() _
        & "  GROUP BY tblProductionWorkOrders.EmployeeId, tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroupId, " _
        & " tblProductionWorkOrders.ProductionGroup, tblEmployees.WorkEndDate, tblOrderLines.BoxCode, tblBoxes.BoxesPerPallet"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns every row and column of tblshippinglabels, with no filter or ordering.
    ''' </summary>
    Public Function Getshippinglabels() As DataTable
        Dim strSQL As String
        strSQL = "SELECT * FROM tblshippinglabels"
        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Lists each distinct StartedBy value of the physical inventories under the column name Name,
    ''' sorted alphabetically.
    ''' </summary>
    Public Function GetDistictUserInventoryStart() As DataTable
        Dim strSQL As String
        strSQL = "SELECT DISTINCT StartedBy AS Name" _
                 + " FROM tblFlowersPhysicalInventories" _
                 + " ORDER BY StartedBy "
        Return GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' Calls GetInventoryMovementOutputSaved with the date range passed as text, so the procedure
    ''' decides how the strings are parsed. The adapter fills from the already open connection, and
    ''' the Using blocks close it afterwards.
    ''' </summary>
    Public Function GetInventoryOutMovement(_From As String, _To As String) As DataTable

        Dim dtData As New DataTable
        Using Connection As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand("GetInventoryMovementOutputSaved", Connection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                cmd.Parameters.AddWithValue("@DateFrom", _From)
                cmd.Parameters.AddWithValue("@DateTo", _To)
                Using adp As New SqlClient.SqlDataAdapter()
                    adp.SelectCommand = cmd
                    adp.Fill(dtData)
                End Using
            End Using
        End Using
        Return dtData

    End Function
    ''' <summary>
    ''' Returns up to Boxes inventory boxes of one order line and box type, newest BoxId first; a
    ''' Boxes value of 0 gives TOP 0 and an empty table.
    ''' </summary>
    Public Function GetFlowerBoxIdsByPOLineId(POLineId As Integer, Boxes As Integer, BoxType As FlowerBoxTypes) As DataTable

        Dim strSQL As New StringBuilder

        strSQL.AppendLine(String.Format("SELECT  TOP {0} ", Boxes))
        ' In the output, the numeric inventory BoxId comes back as ReferenceBoxId and the item
        ' Identifier comes back as BoxId, so callers reading BoxId get the identifier text.
        strSQL.AppendLine("tblFlowersInventory.BoxId AS ReferenceBoxId,tblFlowersInventory.DateCreated, tblInventoryItems.Identifier AS BoxId, tblFlowersInventory.InventoryItemId ")
        strSQL.AppendLine("FROM tblFlowersInventory ")
        strSQL.AppendLine("INNER JOIN tblInventoryItems ON tblInventoryItems.InventoryItemId = tblFlowersInventory.InventoryItemId ")
        strSQL.AppendLine(String.Format("WHERE tblFlowersInventory.POLineId = {0} ", POLineId))
        ' The enum is written as its integer value to match the BoxType column.
        strSQL.AppendLine(String.Format("AND tblFlowersInventory.BoxType = {0}", CInt(BoxType)))
        strSQL.AppendLine("ORDER BY tblFlowersInventory.BoxId DESC ")

        Return GetDataTable(strSQL.ToString)

    End Function
    ''' <summary>
    ''' Runs GetActionsPhysicalInventory for the items of one inventory and zone inside a
    ''' transaction. The transaction commits only after the result set is filled; any failure rolls
    ''' back and rethrows.
    ''' </summary>
    Public Function GetActionsPhysicalInventory(ByVal dtInventoryItems As DataTable, ByVal inventoryId As Integer, ByVal zonaId As Integer) As DataTable

        Dim connection As New SqlClient.SqlConnection(ConnectionString)
        Dim command As New SqlClient.SqlCommand()
        connection.Open()
        command.Connection = connection
        Dim trn As SqlClient.SqlTransaction = connection.BeginTransaction()
        command.Transaction = trn
        command.CommandTimeout = 500

        Dim dt As DataTable

        Try

            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetActionsPhysicalInventory"
            ' A DataTable value makes SqlClient send this parameter as a table-valued parameter,
            ' so its columns must match the table type the procedure declares.
            command.Parameters.AddWithValue("@InventoryItems", dtInventoryItems)
            command.Parameters.AddWithValue("@InventoryId", inventoryId)
            command.Parameters.AddWithValue("@ZonaId", zonaId)

            Using adapter = New SqlClient.SqlDataAdapter(command)
                dt = New DataTable
                adapter.Fill(dt)
            End Using

            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw ex
        Finally
            ' The connection is closed in Finally on success and failure alike; by then the
            ' transaction has ended through Commit or Rollback.
            connection.Close()
            command.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns one page of pending items for the inventory, using the same transactional stored
    ''' procedure pattern. Items and NumbePages are passed unchanged for the procedure to page with.
    ''' </summary>
    Public Function GetInventoryPendingItems(ByVal InventoryId As Integer, ByVal Items As Integer, ByVal NumbePages As Integer) As DataTable
        Dim connection As New SqlClient.SqlConnection(ConnectionString)
        Dim command As New SqlClient.SqlCommand()
        connection.Open()
        command.Connection = connection
        Dim trn As SqlClient.SqlTransaction = connection.BeginTransaction()
        command.Transaction = trn
        command.CommandTimeout = 500

        Dim dt As DataTable

        Try

            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetInventoryPendingItems"
            command.Parameters.AddWithValue("@InventoryId", InventoryId)
            command.Parameters.AddWithValue("@Items", Items)
            command.Parameters.AddWithValue("@NumbePages", NumbePages)

            Using adapter = New SqlClient.SqlDataAdapter(command)
                dt = New DataTable
                adapter.Fill(dt)
            End Using

            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Counts the processed transactions of one inventory by action code: 0 Lost, 1 Skip, 2 Load, 3
    ''' Entry. Only rows with Process = 1 count. ISNULL turns the sums over no rows into 0, and
    ''' actions 0, 0, 2 give Lost 2, Skip 0, Load 1, Entry 0.
    ''' </summary>
    Public Function GetSummaryInvenotryProcess(ByVal InventoryId As Integer) As DataTable
        Dim strSQL = "Select isnull(sum(case PhysicalInventoryAction when 0 then 1 else 0 end), 0) Lost "
        strSQL += ",isnull(sum(case PhysicalInventoryAction when 1 then 1 else 0 end),0) Skip"
        strSQL += ",isnull(sum(case PhysicalInventoryAction when 2 then 1 else 0 end),0) Load"
        strSQL += ",isnull(sum(case PhysicalInventoryAction when 3 then 1 else 0 end),0) Entry"
        strSQL += " FROM tblfinalproductInventoryPostharvestTransaction"
        strSQL += " WHERE InventoryId =" + InventoryId.ToString() + " AND Process= 1"
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Returns one page of the physical inventory report for a date range, passed as text, with
    ''' paging by page and items. It uses the same transactional pattern as the other stored
    ''' procedure reads.
    ''' </summary>
    Public Function GetReportPhysicalInventory(ByVal dateFrom As String,
                                               ByVal dateTo As String,
                                               ByVal page As Integer,
                                               ByVal items As Integer) As DataTable
        Dim connection As New SqlClient.SqlConnection(ConnectionString)
        Dim command As New SqlClient.SqlCommand()
        connection.Open()
        command.Connection = connection
        Dim trn As SqlClient.SqlTransaction = connection.BeginTransaction()
        command.Transaction = trn
        command.CommandTimeout = 500

        Dim dt As DataTable

        Try

            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetReportPhysicalInventory"
            command.Parameters.AddWithValue("@BeginDate", dateFrom)
            command.Parameters.AddWithValue("@EndDate", dateTo)
            command.Parameters.AddWithValue("@Page", page)
            command.Parameters.AddWithValue("@Items", items)

            Using adapter = New SqlClient.SqlDataAdapter(command)
                dt = New DataTable
                adapter.Fill(dt)
            End Using

            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds a DataPhysicalInventory from the five result sets returned by GetDataPhycialInventory
    ''' for one zone and inventory, without a transaction.
    ''' </summary>
    Public Function GetDataPhycialInventory(ByVal zonaId As Integer, ByVal InventoryId As Integer) As DataPhysicalInventory

        Dim connection As New SqlClient.SqlConnection(ConnectionString)
        Dim command As New SqlClient.SqlCommand()
        Dim ds As New DataSet
        Dim dtDataPhysical As New DataPhysicalInventory
        Dim inventoryOpen As Boolean = True

        command.CommandType = CommandType.StoredProcedure
        command.CommandText = "GetDataPhycialInventory"
        command.Parameters.AddWithValue("@ZonaId", zonaId)
        command.Parameters.AddWithValue("@InventoryId", InventoryId)

        ' The adapter keeps a reference to the command, so setting the connection and timeout
        ' after creating the adapter still applies when Fill runs.
        Dim adapter = New SqlClient.SqlDataAdapter(command)

        connection.Open()
        command.Connection = connection
        command.CommandTimeout = 500

        Try
            adapter.Fill(ds)

            ' Result set 0 holds the action totals in the column order Lost, Skip, Load, Entry,
            ' and set 4 holds the pending count for the current inventory as text. A missing set
            ' or an empty first row throws, and the exception is rethrown.
            dtDataPhysical.Lost = ds.Tables(0).Rows(0)(0)
            dtDataPhysical.Skip = ds.Tables(0).Rows(0)(1)
            dtDataPhysical.Load = ds.Tables(0).Rows(0)(2)
            dtDataPhysical.Entry = ds.Tables(0).Rows(0)(3)
            dtDataPhysical.PendingCurrentInventory = ds.Tables(4).Rows(0)(0).ToString()


            ' Set 1 lists the box ids already processed, and the first cell of set 2 is the
            ' pending total.
            For Each dr As DataRow In ds.Tables(1).Rows
                dtDataPhysical.BoxIdProcess.Add(dr("BoxId"))
            Next
            dtDataPhysical.Pending = ds.Tables(2).Rows(0)(0)

            ' A non-empty second column in set 3 marks the inventory as no longer open. A null
            ' value becomes an empty string through ToString and leaves it open.
            If Not String.IsNullOrEmpty(ds.Tables(3).Rows(0)(1).ToString()) Then
                inventoryOpen = False
            End If

            dtDataPhysical.InventoryOpen = inventoryOpen

        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try

        Return dtDataPhysical


    End Function
End Class
