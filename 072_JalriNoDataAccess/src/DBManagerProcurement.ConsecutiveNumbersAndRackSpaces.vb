' Creates box identifiers and rack positions for purchase-order lines loaded onto a shipment, and
' keeps the sequence ranges and inventory links that tie shipment lines to those boxes.
' GenerateConsecutiveNumbersPlatform reads the box identifier counter from inventory settings,
' creates one inventory item per box, links each item to its PO line with rack 0, and writes the
' advanced counter back. UpdateRackSpaces then walks those links and packs them into numbered
' racks by fractional full-box volume. The sequence-number methods give each shipment line a
' contiguous Start/End range that continues from the shipment's current maximum. The two
' RemovePOInFlowerOrderShipment overloads undo a PO's presence on a shipment inside their own
' transaction, while most other methods run on the caller's SqlCommand.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.util
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports Gs.Core
Imports Gs.Core.Filters
Imports JalriNo.Common.Util
Imports System.Data.OleDb


Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon
    ''' <summary>
    ''' For each row in drsFlowerOrderLines with Boxes &gt; 0, and only when
    ''' HavePurchaseOrderInventoryItems reports no existing items for the PO line, sets
    ''' BoxesInTransit and then creates Boxes inventory items and their purchase-order links. A
    ''' rerun therefore does not duplicate boxes for a line that already has items.
    ''' </summary>
    Public Sub GenerateConsecutiveNumbersPlatform(ByVal FlowerOrderId As Integer,
     ByVal ProductPurchaseOrder As ProductPurchaseOrder,
     ByVal FlowerPurchaseOrder As FlowerPurchaseOrder,
     ByVal POLineId As Integer,
     ByVal drsFlowerOrderLines() As DataRow,
     ByRef Command As SqlCommand)
        Dim strSql As String
        Dim productsManager As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim InventoryItem As New JalriNo.SupplyChain.BusinessEntities.InventoryItem
        Dim PurchaseOrderInventoryItem As New JalriNo.BusinessEntities.PurchaseOrderInventoryItem
        Dim FlowerOrderShipmentLineId As Integer
        Dim dbm As New DBManagerSettings(ConnString)
        Dim dbs As New SupplyChain.DataAccess.DBManagerSupplyChain(ConnString)
        Dim PurchaseOrderId As Integer
        Dim i As Integer = 1

        Dim dr As DataRow
        ' The counter, format and maximum are read once, advanced in memory across all lines, and
        ' persisted only at the end. A failure part-way never reaches the counter update.
        dr = dbm.GetInventorySettings(Command)
        Dim IdentCounter As Long = CLng(dr("BoxIdentifierCounter"))
        Dim IdentifierFormat As String = dr("BoxIdentifierFormat").ToString()
        Dim IdentifierMaxValue As Long = CLng(dr("BoxIdentifierMaxValue"))
        'Guardamos las lineas
        'Siempre pedira un contenedo particular por linea de compra
        'colocamos los container en las lineas de compras, 
        Try
            Dim Pack As Integer, Container As Integer
            For Each dtrLine As DataRow In drsFlowerOrderLines
                If dtrLine("Boxes") > 0 Then
                    ' When both orders are supplied, the product order wins. The Object variable
                    ' is late-bound, so POType and VendorId are resolved at run time from
                    ' whichever order type was chosen.
                    Dim objPurchaseorder As Object = If(ProductPurchaseOrder Is Nothing,
                                                    FlowerPurchaseOrder, ProductPurchaseOrder)

                    Dim POType As Integer = objPurchaseorder.POType
                    POLineId = POLineId
                    Dim fbox As Decimal = CDec(dtrLine("FullBoxes"))
                    Dim boxCode As String = dtrLine("BoxCode").ToString().Trim()
                    If ProductPurchaseOrder Is Nothing Then
                        ' Pack comes from the PO line whose Id equals POLineId. If no such line
                        ' exists, indexing the empty list with (0) throws, and the exception
                        ' propagates out of the method.
                        Pack = (From z As FlowerPurchaseOrderLine In FlowerPurchaseOrder.Lines
                                        Where z.Id = POLineId
                                        Select p = z.Pack).ToList()(0)
                    Else
                        Pack = (From z As ProductPurchaseOrderLine In ProductPurchaseOrder.Lines
                                        Where z.Id = POLineId
                                        Select p = z.Pack).ToList()(0)
                    End If
                    Dim Rack As Integer
                    Dim BoxesToGenerate As Integer = Nothing
                    'Validamos que no se haya generado ya la identificacion para esta linea de compra
                    Rack = -1
                    BoxesToGenerate = CInt(dtrLine("Boxes"))
                    Dim haveItems As Boolean = False
                    haveItems = HavePurchaseOrderInventoryItems(POLineId, POType, Rack, Command)
                    If haveItems = False Then
                        '-----------------------------------------------------
                        'valida si ya se genero un dato para esta linea de compra
                        'UPDATE
                        If POType = POTypes.Flowers Then
                            strSql = " UPDATE tblFlowerOrderLines  SET BoxesInTransit = " & dtrLine("Boxes").ToString()
                            strSql &= " WHERE POLineId = " & POLineId.ToString()
                        Else
                            strSql = " UPDATE tblProductOrderLines SET BoxesInTransit = " & dtrLine("Boxes").ToString()
                            strSql &= " WHERE POLineId = " & POLineId.ToString()
                        End If
                        'para el reporte de inventario pendiente
                        Command.CommandText = strSql
                        Command.ExecuteNonQuery()


                        Dim validation = False
                        ' Each iteration produces one identifier and one inventory item, so a line
                        ' with 5 boxes consumes 5 counter values.
                        For i = 1 To BoxesToGenerate
                            IdentCounter = IdentCounter + 1
                            ' Identifiers wrap back to 1 after the configured maximum. Example:
                            ' with a maximum of 99999 and the counter at 99999, the increment
                            ' gives 100000, which exceeds the maximum, so the next box gets 1.
                            If IdentCounter > IdentifierMaxValue Then
                                'reseteamos el contador.
                                IdentCounter = 1
                            End If
                            'Creamos los Items
                            InventoryItem = New JalriNo.SupplyChain.BusinessEntities.InventoryItem()
                            Dim val As Object
                            val = IdentCounter
                            ' VB Format applies the configured custom format to the number.
                            ' Example: with a format of 000000, a counter of 42 becomes 000042.
                            ' Backticks in the result are turned into apostrophes.
                            Dim Identifier = Format(val, IdentifierFormat).Replace("`", "'").Trim
                            InventoryItem.Identifier = Identifier.ToString()
                            InventoryItem.Pack = Pack
                            InventoryItem.ContainerCode = boxCode
                            InventoryItem.DateCreated = DateTime.Now.Date
                            ' Only the first identifier generated for each PO line is checked. It
                            ' is compared against the most recent inventory item that already
                            ' carries the same identifier, which catches a wrapped counter reusing
                            ' recent labels.
                            If Not validation Then
                                Dim dtfilter As DateTime
                                Dim drs As New DataTable
                                dtfilter = DateTime.Now.Date
                                strSql = " SELECT TOP(1) * FROM tblInventoryItems WHERE Identifier = " + FormatSQLString(InventoryItem.Identifier) + " ORDER BY DateCreated DESC"
                                drs = GetDataTable(strSql, Command)
                                If drs.Rows.Count > 0 Then
                                    Dim lastDTCreated As Date = CDate(drs.Rows(0)("DateCreated"))
                                    ' DateDiff by month counts calendar-month boundaries, not
                                    ' elapsed days. Example: last created Jan 31 and today Feb 1
                                    ' gives 1, so the exception is thrown. Last created Nov 15 and
                                    ' today Feb 1 gives 3, so generation continues. A last date in
                                    ' the future gives a negative value and also throws.
                                    Dim diffDate = DateDiff(DateInterval.Month, lastDTCreated, dtfilter)
                                    If diffDate <= 1 Then
                                        Throw New Exception("Please insert PO to AWB again to avoid labels issues")
                                    End If
                                End If
                                validation = True
                            End If
                            'Insertamos
                            InventoryItem = dbs.SaveInventoryItem(InventoryItem, Command)

                            'Insertamos el lazo con tblPurchaseOrderInventoryItems
                            PurchaseOrderInventoryItem = New JalriNo.BusinessEntities.PurchaseOrderInventoryItem
                            PurchaseOrderInventoryItem.InventoryItemId = InventoryItem.InventoryItemId
                            PurchaseOrderInventoryItem.POLineId = POLineId
                            PurchaseOrderInventoryItem.FlowerOrderShipmentLineId = Rack
                            PurchaseOrderInventoryItem.POTypeId = POType
                            ' Links are created with rack 0. UpdateRackSpaces later assigns real
                            ' rack numbers to them.
                            PurchaseOrderInventoryItem.Rack = New Integer?(0)
                            Dim vendorid As Integer = objPurchaseorder.VendorId
                            SavePurchaseOrderIventoryItemPlattform(PurchaseOrderInventoryItem, vendorid, Command)
                        Next
                    End If
                End If

            Next

            ' The last counter value is saved once for the whole call, so the next call continues
            ' numbering from here.
            dbm.UpdateInventoryBoxIdentifierCounter(IdentCounter, Command)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Returns the shipment-line id for a PO line and PO type, or Nothing. When no command is
    ''' passed, it opens its own connection. Any query error also yields Nothing rather than an
    ''' exception.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLineIdByPOLineId(ByVal POLineId As Integer, ByVal POType As Integer, Optional ByVal Command As SqlCommand = Nothing) As Integer?

        Dim Connection As SqlConnection
        If Command Is Nothing Then
            Connection = New SqlConnection(ConnString)
            Command = New SqlCommand
            Connection.Open()
            Command.Connection = Connection
        End If
        Dim FlowerOrderShipmentLineId As Object
        Dim strSql As String

        strSql = " SELECT FlowerOrderShipmentLineId FROM tblFlowerOrderShipmentLines WHERE POLineId = " & POLineId.ToString() & " AND POTypeId = " & POType.ToString()
        Command.CommandText = strSql
        Try

            ' ExecuteScalar gives Nothing when no row matches. A DBNull value makes CInt throw,
            ' and the Catch turns that into Nothing too.
            FlowerOrderShipmentLineId = Command.ExecuteScalar()
            If FlowerOrderShipmentLineId IsNot Nothing Then
                Return CInt(FlowerOrderShipmentLineId)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            ' Connection is only set when this method opened it, so a caller's command and
            ' connection are left open.
            If Connection IsNot Nothing Then
                Connection.Close()
                Command.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Assigns rack numbers to the purchase-order inventory links of each order line, filling racks
    ''' up to the rack-space capacity from procurement settings. Each box counts as FullBoxes /
    ''' Boxes of a rack space. Numbering resumes from the highest rack already used on this
    ''' shipment.
    ''' </summary>
    Public Sub UpdateRackSpaces(ByVal FlowerOrderShipmentId As Integer, ByVal dtFlowerOrderShipmentLines As DataTable, ByVal dtFlowerOrderLines As DataTable, ByRef Command As SqlCommand)
        Dim Connection As SqlConnection
        Dim strSql As String
        Dim dbm As New DBManagerSettings(ConnString)
        Dim drInvSettings As DataRow
        Dim RackSpacesMaxValue As Nullable(Of Integer)
        Dim RackSpacesMaxValueDeci As Decimal
        Dim RackSpacesCounterDeci As Decimal
        Dim lineNumbersPerCode As Integer = 1
        Dim boxesNumbersPerCode As Decimal
        Dim FlowerOrderShipmentLineId As Integer
        Dim i As Integer = 1
        Dim RackSpacesCounter As Integer = 1
        'Obtenemos el máximo valor de spaces
        drInvSettings = dbm.GetInventorySettings(Command)
        RackSpacesMaxValue = dbm.GetProcurementSettingsRackSpaces(Command)
        RackSpacesMaxValueDeci = CDec(RackSpacesMaxValue)
        ' The CTE collects the distinct (Rack, shipment line) pairs for this shipment. The outer
        ' query sums FullBoxes of the shipment lines in each rack and keeps only the highest rack
        ' number with its total fill.
        strSql = "WITH  Racks AS("
        strSql &= " SELECT DISTINCT Rack, FlowerOrderShipmentLineId"
        strSql &= "  FROM tblPurchaseOrderInventoryItems "
        strSql &= "  WHERE FlowerOrderShipmentLineId IN(SELECT FlowerOrderShipmentLineId FROM tblFlowerorderShipmentLines where FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & "))"
        strSql &= " SELECT TOP 1 Racks.Rack AS Rack, SUM(tblFlowerOrderShipmentLines.FullBoxes) AS FullBoxes"
        strSql &= "  FROM tblFlowerOrderShipmentLines INNER JOIN Racks ON "
        strSql &= " tblFlowerOrderShipmentLines.FlowerOrderShipmentLineId = Racks.FlowerOrderShipmentLineId"
        strSql &= " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
        strSql &= " GROUP BY Racks.Rack "
        strSql &= " ORDER BY Racks.Rack DESC "

        Dim dt As DataTable = GetDataTable(strSql, Command)
        If dt.Rows.Count > 0 Then
            If Not dt.Rows(0)("Rack") Is DBNull.Value Then
                Dim fb As Decimal = CDec(dt.Rows(0)("FullBoxes"))
                Dim rack As Nullable(Of Integer) = CInt(dt.Rows(0)("Rack"))
                ' A full last rack means numbering starts on the next rack at zero fill. Otherwise
                ' filling continues in that rack from its current total. Example with capacity 10:
                ' rack 3 holding 10 gives rack 4 at 0, and rack 3 holding 6.5 continues in rack 3
                ' from 6.5.
                If fb >= RackSpacesMaxValueDeci Then
                    RackSpacesCounter = rack + 1
                    RackSpacesCounterDeci = 0
                Else
                    RackSpacesCounter = rack
                    RackSpacesCounterDeci = fb
                End If
            Else
                RackSpacesCounter = 1
            End If
        Else
            RackSpacesCounter = 1
        End If

        Try
            For Each drLine As DataRow In dtFlowerOrderLines.Rows
                If drLine("Boxes") > 0 Then
                    Dim boxes As Integer = CInt(drLine("Boxes"))
                    Dim fullBoxes As Decimal = CDec(drLine("FullBoxes"))
                    Dim poLineId = CInt(drLine("POLineId"))
                    ' Boxes is known to be positive here, so the division is safe. Example: 4
                    ' boxes with 2 full boxes gives 0.5 of a rack space per box.
                    boxesNumbersPerCode = fullBoxes / boxes
                    ' Type 1 links are fetched in shipment-line order, and each row receives the
                    ' current rack number.
                    Dim dtPurchaseOrderInvItems As DataTable = GetPurchaseOrderInventoryItems(poLineId, 1, Command)
                    For Each drPoInvItem As DataRow In dtPurchaseOrderInvItems.Rows
                        RackSpacesCounterDeci = RackSpacesCounterDeci + boxesNumbersPerCode
                        ' A box that would overflow the rack moves whole to the next rack,
                        ' carrying the excess as that rack's starting fill. Example with capacity
                        ' 10: fill 9.75 plus 0.5 gives 10.25, so the rack advances and the fill
                        ' becomes 0.25.
                        If RackSpacesCounterDeci > RackSpacesMaxValueDeci Then
                            RackSpacesCounter = RackSpacesCounter + 1
                            RackSpacesCounterDeci = RackSpacesCounterDeci - RackSpacesMaxValueDeci
                        End If
                        strSql = " UPDATE tblPurchaseOrderInventoryItems SET Rack = " & (RackSpacesCounter).ToString()
                        strSql &= " WHERE PurchaseOrderInventoryItemId = " & drPoInvItem("PurchaseOrderInventoryItemId").ToString()
                        Command.CommandText = strSql
                        Command.ExecuteNonQuery()
                        ' A box that fills the rack exactly stays in it. The next box then starts
                        ' a new rack at zero fill, so an exact fit is not counted as an overflow.
                        If RackSpacesCounterDeci = RackSpacesMaxValueDeci Then
                            RackSpacesCounter = RackSpacesCounter + 1
                            RackSpacesCounterDeci = 0
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns every link row for the PO line and type, ordered by shipment line so rack assignment
    ''' follows shipment-line order. With no declared return type, the result is typed as Object.
    ''' </summary>
    Public Function GetPurchaseOrderInventoryItems(ByVal POLineId As Integer, ByVal POTypeId As Integer, ByRef Command As SqlCommand)
        Dim dt As DataTable
        Dim strSql As String
        strSql = "SELECT * FROM tblPurchaseOrderInventoryItems WHERE POLineId = " & POLineId.ToString() & " AND POTypeId = " & POTypeId.ToString()
        strSql &= " ORDER BY FlowerOrderShipmentLineId ASC"
        dt = GetDataTable(strSql, Command)
        Return dt
    End Function
    ''' <summary>
    ''' Keeps the shipment line's stored StartSequenceNumber and sets EndSequenceNumber to Start +
    ''' Boxes - 1. Example: Start 5000 with 3 boxes gives End 5002. When Boxes is not positive,
    ''' nothing is updated.
    ''' </summary>
    Public Sub UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumberFromPurchaseOrder(ByVal FlowerOrderShipmentId As Integer, ByVal ProductPurchaseOrderLine As BusinessEntities.ProductPurchaseOrderLine, ByRef Command As SqlCommand)
        Dim strSql As String
        Dim StartSequenceNumberForInventory As Integer
        Dim EndSequenceNumberForInventory As Integer
        Dim Boxes As Integer
        Dim count As Integer
        strSql = " SELECT StartSequenceNumber FROM tblFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() _
                                                                                & " AND POLineId = " & ProductPurchaseOrderLine.Id.ToString()
        Command.CommandText = strSql
        ' With no matching row, ExecuteScalar returns Nothing and CInt gives 0. A DBNull
        ' StartSequenceNumber makes CInt throw.
        StartSequenceNumberForInventory = CInt(Command.ExecuteScalar())
        EndSequenceNumberForInventory = StartSequenceNumberForInventory - 1
        If ProductPurchaseOrderLine.Boxes > 0 Then
            Boxes = ProductPurchaseOrderLine.Boxes
            For count = 1 To Boxes
                EndSequenceNumberForInventory = EndSequenceNumberForInventory + 1
            Next
            strSql = " UPDATE tblFlowerOrderShipmentLines SET "
            strSql = strSql & " StartSequenceNumber = " & StartSequenceNumberForInventory.ToString() & ","
            strSql = strSql & " EndSequenceNumber = " & EndSequenceNumberForInventory.ToString()
            strSql = strSql & " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() _
                            & " AND POLineId = " & ProductPurchaseOrderLine.Id.ToString()
            Command.CommandText = strSql
            Command.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Deletes the newest BoxesToDelete link rows for the PO line, highest id first, regardless of
    ''' POTypeId. Only the links in tblPurchaseOrderInventoryItems are removed; the inventory items
    ''' stay. A count of 0 selects and deletes nothing.
    ''' </summary>
    Public Sub DeletePurchaseOrderInventoryItems(ByVal BoxesToDelete As Integer, _
    ByVal ProductPurchaseOrderLine As BusinessEntities.ProductPurchaseOrderLine, _
    ByRef Command As SqlCommand)
        Dim strSql As String
        Dim dt As DataTable
        strSql = " SELECT TOP (" & BoxesToDelete.ToString() & ") * FROM tblPurchaseOrderInventoryItems WHERE POLineId = " & ProductPurchaseOrderLine.Id.ToString()
        strSql &= " ORDER BY PurchaseOrderInventoryItemId DESC "

        dt = GetDataTable(strSql, Command)
        For Each dr As DataRow In dt.Rows
            strSql = " DELETE  FROM tblPurchaseOrderInventoryItems WHERE PurchaseOrderInventoryItemId = " & dr("PurchaseOrderInventoryItemId").ToString()
            Command.CommandText = strSql
            Command.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Gives one shipment line the next free sequence range on its shipment, starting right after
    ''' the shipment's current maximum EndSequenceNumber. Example: maximum 12 and a 4-box line gives
    ''' 13 to 16. Calling it again for the same line moves the line past its own previous end,
    ''' because MAX includes that line.
    ''' </summary>
    Public Sub UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumber(ByVal FlowerOrderShipmentId As Integer, ByVal drFlowerOrderLine As DataRow, ByRef Command As SqlCommand, Optional ByVal PoType As Integer = 0)
        Dim strSql As String
        Dim Boxes As Integer
        Dim PurchaseOrdertype As Integer
        Dim poLineId As Integer
        Dim maxEndSequenceNumber As Integer = 1
        Dim StartSequenceNumber As Integer = 1
        Dim EndSequenceNumber As Integer
        'si es AWB
        Dim isAwb As Boolean = False

        'consultamos
        strSql = "SELECT MAX(EndSequenceNumber) FROM tblFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
        Command.CommandText = strSql
        Dim MaxSequenceNumber As Nullable(Of Integer)
        Try
            ' MAX over no rows, or over only NULL ends, returns DBNull, and CInt throws. The Catch
            ' maps that to Nothing, which marks this as the shipment's first numbered line.
            MaxSequenceNumber = CInt(Command.ExecuteScalar())
        Catch ex As Exception
            MaxSequenceNumber = Nothing
        End Try

        If MaxSequenceNumber IsNot Nothing Then
            EndSequenceNumber = MaxSequenceNumber.Value
            StartSequenceNumber = MaxSequenceNumber + 1
        Else
            ' For a shipment's first line, IsLEAWBShipment decides the base: those shipments start
            ' at 5000 and others at 1. Example: a first 3-box line on such a shipment gets 5000 to
            ' 5002.
            isAwb = IsLEAWBShipment(Integer.Parse(CStr(FlowerOrderShipmentId)))
            If isAwb = True Then
                StartSequenceNumber = 5000
                EndSequenceNumber = StartSequenceNumber - 1
            Else
                StartSequenceNumber = 1
                EndSequenceNumber = 0
            End If

        End If
        Try
            If drFlowerOrderLine("Boxes") > 0 Then
                ' PoType is a value type, so the supplied value, including the default 0, is what
                ' goes into the POTypeId filter below.
                If IsNothing(PoType) Then
                    PurchaseOrdertype = 1
                Else
                    PurchaseOrdertype = PoType
                End If
                poLineId = CInt(drFlowerOrderLine("POLineId"))
                Boxes = CInt(drFlowerOrderLine("Boxes"))
                EndSequenceNumber = EndSequenceNumber + Boxes
                strSql = " UPDATE tblFlowerOrderShipmentLines SET "
                strSql = strSql & " StartSequenceNumber = " & StartSequenceNumber.ToString() & ","
                strSql = strSql & " EndSequenceNumber = " & EndSequenceNumber.ToString()
                strSql = strSql & " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() _
                                & " AND POLineId = " & poLineId.ToString() _
                                & " AND POTypeId = " & PurchaseOrdertype.ToString()

                Command.CommandText = strSql
                Command.ExecuteNonQuery()
                StartSequenceNumber = EndSequenceNumber + 1
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' In its own transaction, removes a purchase order from a shipment. It first deletes the
    ''' adjustments of the order's shipment lines, then the inventory links, then the shipment lines
    ''' themselves. Dependents go first so no adjustment or link is left pointing at a removed
    ''' shipment line.
    ''' </summary>
    Sub RemovePOInFlowerOrderShipment(ByVal FlowerOrderId As Integer, ByVal FlowerOrderShipmentId As Integer, ByVal POType As Integer)
        Dim strSql As String
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim dt As DataTable
        Dim Transaction As SqlClient.SqlTransaction
        ' Shipment lines are read before the connection opens and the transaction begins, and are
        ' then filtered in memory by POId.
        dt = GetFlowerOrderShipmentLinesDataTable(FlowerOrderShipmentId)
        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction
        Dim drsFowerOrderShipmentLines As DataRow() = dt.Select("POId = " & FlowerOrderId.ToString())
        Try
            For Each dr As DataRow In drsFowerOrderShipmentLines
                strSql = "DELETE FROM tblFlowerOrderShipmentLinesAdjustments WHERE FlowerOrderShipmentLineId = " & dr("FlowerOrderShipmentLineId").ToString()
                Command.CommandType = CommandType.Text
                Command.CommandText = strSql
                Command.ExecuteNonQuery()
            Next
            'Eliminamos los lazos con las inventarios
            strSql = " DELETE FROM tblPurchaseOrderInventoryItems "
            strSql = strSql & " WHERE FlowerOrderSHipmentLineId IN("
            strSql = strSql & " SELECT FlowerOrderShipmentLineId from tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString() & ") AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & ")"
            Command.CommandType = CommandType.Text
            Command.CommandText = strSql
            Command.ExecuteNonQuery()
            If POType = POTypes.Flowers Then
                strSql = " DELETE FROM tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblFlowerOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString() & ") AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
            Else
                strSql = " DELETE FROM tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString() & ") AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
            End If
            Command.CommandType = CommandType.Text
            Command.CommandText = strSql
            Command.ExecuteNonQuery()
            ' The commit comes only after all three deletions, so any failure rolls back the whole
            ' removal before rethrowing.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Does the same removal for one vendor's view of the shipment. It also resets BoxesInTransit
    ''' on the order's lines, undoing what GenerateConsecutiveNumbersPlatform set, and it can drop
    ''' the vendor from the shipment. The vendor count is read before the transaction starts.
    ''' </summary>
    Sub RemovePOInFlowerOrderShipment(ByVal FlowerOrderId As Integer,
                                      ByVal FlowerOrderShipmentId As Integer,
                                      ByVal POType As Integer, ByVal VendorId As Integer)
        Dim strSql As String
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim dt As DataTable
        Dim Transaction As SqlClient.SqlTransaction
        Connection.Open()
        strSql = "SELECT COUNT(VendorId) FROM qryFlowerOrderShipmentPurchaseOrders"
        strSql += " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & " AND VendorId=" & VendorId.ToString()
        Command.CommandText = strSql
        Command.Connection = Connection
        Dim counterVendors As Integer = 0

        ' COUNT returns a number even when nothing matches, so counterVendors ends up as the
        ' number of view rows for this shipment and vendor.
        If Command.ExecuteScalar Is Nothing OrElse Command.ExecuteScalar Is DBNull.Value Then
            counterVendors = 0
        Else
            counterVendors = CInt(Command.ExecuteScalar.ToString())
        End If

        Transaction = Connection.BeginTransaction
        Command.Transaction = Transaction
        dt = GetSPFlowerOrderShipmentLinesDataTable(FlowerOrderShipmentId)
        Dim drsFowerOrderShipmentLines As DataRow() = dt.Select("PurchaseOrderId = " & FlowerOrderId.ToString())
        Dim listString As String = Nothing
        Try
            For Each dr As DataRow In drsFowerOrderShipmentLines
                ' Builds a comma-separated id list for a single IN delete. With no matching lines,
                ' listString stays Nothing, so TrimEnd throws and the whole removal is rolled
                ' back.
                listString += dr("FlowerOrderShipmentLineId").ToString() & ","
            Next
            listString = listString.TrimEnd(","c)
            strSql = "DELETE FROM tblFlowerOrderShipmentLinesAdjustments WHERE FlowerOrderShipmentLineId in( " & listString & ")"
            Command.CommandType = CommandType.Text
            Command.CommandText = strSql
            Command.ExecuteNonQuery()

            'Eliminamos los lazos con las inventarios
            strSql = " DELETE FROM tblPurchaseOrderInventoryItems "
            strSql = strSql & " WHERE FlowerOrderSHipmentLineId IN("
            strSql = strSql & " SELECT FlowerOrderShipmentLineId from tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString() & ") AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & ")"
            Command.CommandType = CommandType.Text
            Command.CommandText = strSql
            Command.ExecuteNonQuery()
            If POType = POTypes.Flowers Then
                ' Both statements run as one batch in one ExecuteNonQuery. The BoxesInTransit
                ' reset covers every line of the order, not only those on this shipment.
                strSql = " DELETE FROM tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblFlowerOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString() & ") AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
                ' Reseteamos valor en las líneas de compra
                strSql &= " UPDATE tblFlowerOrderLines SET BoxesInTransit = 0 WHERE FlowerOrderId = " & FlowerOrderId.ToString()
            Else
                strSql = " DELETE FROM tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString() & ") AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
                ' Reseteamos valor en las líneas de compra
                strSql &= " UPDATE tblProductOrderLines SET BoxesInTransit = 0 WHERE FlowerOrderId = " & FlowerOrderId.ToString()

            End If

            Command.CommandType = CommandType.Text
            Command.CommandText = strSql
            Command.ExecuteNonQuery()
            'Delete the vendor of the shipment when is 1 and make the process when the vendor is not 0, with 0 means ALL
            If VendorId <> 0 Then
                ' Removes the vendor from the shipment only when the earlier count was exactly 1.
                If counterVendors = 1 Then
                    strSql = " DELETE FROM tblFlowerOrderShipmentsVendors "
                    strSql += " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & " AND VendorId=" & VendorId.ToString()
                    Command.CommandType = CommandType.Text
                    Command.CommandText = strSql
                    Command.ExecuteNonQuery()
                End If
            End If

            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the shipment's AWB number as text, or an empty string on any error. A missing
    ''' shipment makes ExecuteScalar return Nothing, its ToString throws, and the Catch returns "".
    ''' A DBNull value converts to "".
    ''' </summary>
    Public Function GetShipmentAWBNumber(ByVal FlowerShipmentId As Integer) As String
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim strSql As String
        Dim AWBNumber As String
        Connection.Open()
        Command.Connection = Connection
        Try
            strSql = " SELECT AWBNumber FROM tblFlowerOrderShipments WHERE FlowerOrderShipmentId = " & FlowerShipmentId.ToString()
            Command.CommandType = CommandType.Text
            Command.CommandText = strSql
            AWBNumber = Command.ExecuteScalar().ToString()
        Catch ex As Exception
            AWBNumber = ""
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return AWBNumber
    End Function
End Class
