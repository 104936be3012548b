' Records work order tracking events and removes boxes from final product inventory, keeping box
' counters on work order lines, work order headers and sales order lines in step. The two tracking
' methods read the current time through the database function GetDateApplyingOffsetTimeZone and
' insert zero-length events. One inserts a FirstAttended event for a group's open work order that
' has none yet. The other closes the open type 0 event and then inserts a Shipped event. The two
' DeleteBoxesInFinalProductInventory overloads run every per-box write on one command inside one
' transaction, choose a path from the work order's assigned and finished state, and log each
' deletion through RegisterLogShippingLabelDeleted. GetPalletsCount counts the inventory boxes
' left on each pallet in a comma-separated list, which can be built from the pallet ids the
' list-based overload returns.
Imports System.Data.SqlClient
Imports GalviNor.Core.Win.DataAccess
Imports Newtonsoft.Json
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums


Partial Public Class DBManagerProduction
    Inherits Common.DataAccess.DBManagerCommon


    ''' <summary>
    ''' Selects work orders of the group that are assigned, not finished and have at least one
    ''' assigned employee, and looks only at the first row returned. If that row has no tracking
    ''' record, it inserts a FirstAttended event whose start and end are both the current offset
    ''' time, with Duration 0. The query has no ORDER BY, so when several work orders or tracking
    ''' rows match, the database decides which row comes first. When no row matches, nothing is
    ''' written.
    ''' </summary>
    Public Sub RegisterProductionWorkOrderEventsTrackingManual(ProductionGruopId As Integer)
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim CommandText As String

        Dim cmd As New SqlCommand
        Connection.Open()
        cmd.Connection = Connection
        Try

        ' The LEFT JOIN keeps work orders that have no tracking rows, so a NULL
        ' ProductionWorkOrderEventsTrackingId marks a work order that has never had an event.
        ' Because the employee DateAssigned is in the select list, DISTINCT still returns one row
        ' per distinct employee assignment date and tracking row.
        CommandText = " SELECT DISTINCT tblProductionWorkOrders.ProductionWorkOrderId,tblProductionWorkOrders.ProductionGroupId,tblProductionWorkOrderEmployees.DateAssigned,tblProductionWorkOrderEventsTracking.ProductionWorkOrderEventsTrackingId "
        CommandText &= " FROM tblProductionWorkOrders "
        CommandText &= " INNER JOIN tblProductionWorkOrderEmployees  ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderEmployees.ProductionWorkOrderId"
        CommandText &= " LEFT JOIN tblProductionWorkOrderEventsTracking ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderEventsTracking.ProductionWorkOrderId "
        CommandText &= " WHERE tblProductionWorkOrders.DateAssigned IS NOT NULL"
        CommandText &= " AND tblProductionWorkOrders.DateFinished IS NULL"
        CommandText &= " AND tblProductionWorkOrders.ProductionGroupId = " & ProductionGruopId.ToString
        CommandText &= " AND tblProductionWorkOrderEmployees.DateAssigned IS NOT NULL"

        ' cmd already holds the opened connection, so this query and the later scalar and insert
        ' run on the same connection.
        Dim dtProductionGroups As DataTable = Me.GetDataTable(CommandText, cmd)

        If dtProductionGroups.Rows.Count > 0 Then
            ' The parameter is overwritten with the group id from the row. The WHERE clause
            ' already filters on that id, so the value stays the same.
            ProductionGruopId = CInt(dtProductionGroups.Rows(0)("ProductionGroupId"))
            Dim ProductionWorkOrderId As Integer = CInt(dtProductionGroups.Rows(0)("ProductionWorkOrderId"))
            ' The tracking id is kept as a string, so DBNull becomes String.Empty and the check
            ' below treats it as "no event yet". IIf evaluates both branches before it chooses
            ' one.
            Dim ProductionWorkOrderEventsTrackingId As String = IIf(IsDBNull(dtProductionGroups.Rows(0)("ProductionWorkOrderEventsTrackingId")), String.Empty, dtProductionGroups.Rows(0)("ProductionWorkOrderEventsTrackingId"))


            If String.IsNullOrEmpty(ProductionWorkOrderEventsTrackingId) Then
                '<--- El WO no tiene eventos :(
                Dim ActualDate As String
                ' The current time comes from the database server, with its offset function
                ' applied to GETDATE(). Both StartDate and EndDate use this same value, which is
                ' passed back as a string parameter.
                CommandText = "SELECT dbo.GetDateApplyingOffsetTimeZone(GETDATE())"
                cmd.CommandText = CommandText
                ActualDate = cmd.ExecuteScalar.ToString()   'Obtenemos la hora Actual

                CommandText = "INSERT INTO tblProductionWorkOrderEventsTracking(ProductionWorkOrderId ,ProductionGroupId ,StartDate ,EndDate ,EventType ,Duration )"
                ' Giving the same @ActualDate to StartDate and EndDate, with Duration 0, stores
                ' the event as already closed and of zero length.
                CommandText &= " VALUES(@ProductionWorkOrderId	,@ProductionGroupId	,@ActualDate ,@ActualDate ,@EventType ,@Duration)"   'Dando tiempo 0 
                Try
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = CommandText
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrderId)
                    cmd.Parameters.AddWithValue("@ProductionGroupId", ProductionGruopId)
                    cmd.Parameters.AddWithValue("@ActualDate", ActualDate)
                    cmd.Parameters.AddWithValue("@EventType", ProductionWorkOrderTrackingEventTypes.FirstAttended)
                    cmd.Parameters.AddWithValue("@Duration", 0)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw ex
                Finally
                    ' This inner Finally closes and disposes the connection and command right
                    ' after the insert. The outer Finally then calls Close and Dispose again on
                    ' the same objects, and SqlConnection and SqlCommand accept repeated calls.
                    cmd.Connection.Close()
                    cmd.Connection.Dispose()
                    cmd.Dispose()
                End Try
            End If


        End If

        Finally
            Connection.Close()
            Connection.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Closes the open event for this work order and group, then inserts a zero-length Shipped
    ''' event at the same instant. The closed event gets the current offset time as EndDate and its
    ''' length in minutes as Duration. If no open event matches, ExecuteScalar returns Nothing and
    ''' CInt turns it into 0. The UPDATE then touches only a row with id 0, and the Shipped insert
    ''' still runs.
    ''' </summary>
    Public Sub RegisterProductionWorkOrderEventsTrackingShipped(ProductionWorkOrderId As Integer, ProductionGruopId As Integer)
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand

        Dim CommandText As String = String.Empty
        Connection.Open()
        cmd.Connection = Connection

        Try
            CommandText = " SELECT  ProductionWorkOrderEventsTrackingId"
            CommandText &= " FROM tblProductionWorkOrderEventsTracking"
            CommandText &= " WHERE ProductionGroupId = " & ProductionGruopId.ToString
            CommandText &= " AND ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
            ' Only an event of type 0 that has no EndDate counts as open here.
            CommandText &= " AND EndDate IS NULL  AND EventType = 0"
            cmd.CommandText = CommandText
            ' ExecuteScalar takes the first column of the first row. If several open events match,
            ' only one of them is closed.
            Dim ProductionWorkOrderEventsTrackingId As Integer = CInt(cmd.ExecuteScalar())
            Dim ActualDate As String
            '-------Actualizando la fecha de termino del WOET-----------
            CommandText = "SELECT dbo.GetDateApplyingOffsetTimeZone(GETDATE())"
            cmd.CommandText = CommandText
            ActualDate = cmd.ExecuteScalar.ToString()   'Obtenemos la hora Actual

            CommandText = " UPDATE tblProductionWorkOrderEventsTracking"
            CommandText &= " SET EndDate  = @ActualDate "
            ' DATEDIFF(MI, ...) counts minute boundaries crossed, not elapsed time. For example, a
            ' start at 10:00:50 and an end at 10:01:10 give 1, although only 20 seconds passed.
            ' The result is cast to DECIMAL(18,10) for the Duration column.
            CommandText &= " ,Duration = CAST(DATEDIFF(MI,tblProductionWorkOrderEventsTracking.StartDate,@ActualDate)AS DECIMAL(18,10)) "
            CommandText &= " WHERE ProductionWorkOrderEventsTrackingId = " & ProductionWorkOrderEventsTrackingId.ToString

            cmd.CommandText = CommandText
            ' cmd is reused for every statement, so its parameters are cleared before @ActualDate
            ' is added.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ActualDate", ActualDate)

            cmd.ExecuteNonQuery()
            '-------Insertando el nuevo WOET-----------

            CommandText = " INSERT INTO tblProductionWorkOrderEventsTracking(ProductionWorkOrderId ,ProductionGroupId ,StartDate ,EndDate ,EventType ,Duration )"
            CommandText &= " VALUES(@ProductionWorkOrderId	,@ProductionGroupId	,@ActualDate,@ActualDate ,@EventType	,@Duration)"

            cmd.CommandType = CommandType.Text
            cmd.CommandText = CommandText
            ' The UPDATE's @ActualDate is removed here and added again, together with the insert's
            ' other parameters.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrderId)
            cmd.Parameters.AddWithValue("@ProductionGroupId", ProductionGruopId)
            cmd.Parameters.AddWithValue("@ActualDate", ActualDate)
            cmd.Parameters.AddWithValue("@EventType", ProductionWorkOrderTrackingEventTypes.Shipped)
            cmd.Parameters.AddWithValue("@Duration", 0)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes boxes belonging to one known work order, inside one transaction. If the work order
    ''' has no DateAssigned, the boxes are treated as reservations: each lowers its line's
    ''' BoxesToProduce, its reservation row is deleted, and the header total is recomputed.
    ''' Otherwise the boxes are produced inventory: each lowers BoxesProduced, is logged, its
    ''' inventory row is deleted, and the header total is recomputed. A finished work order is then
    ''' recalculated once. Any exception rolls back every box.
    ''' </summary>
    Public Sub DeleteBoxesInFinalProductInventory(BoxesId As List(Of Integer), ProductionWorkOrderId As Integer)
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim CommandText As String
        Dim ProductionWorkOrder As New ProductionWorkOrder

        ' The work order is loaded before the connection opens, so this read is not part of the
        ' transaction below. The object created on the previous line is replaced.
        ProductionWorkOrder = GetProductionWorkOrder(ProductionWorkOrderId)

        Connection.Open()
        Dim Trans As SqlTransaction = Connection.BeginTransaction()

        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Trans


        Dim BoxId As Integer
        Dim LineId As Integer

        Try
            ' The ElseIf below tests the negation of this condition, so exactly one of the two
            ' loops runs.
            If Not ProductionWorkOrder.DateAssigned.HasValue Then
                For Each BoxId In BoxesId

                    Dim BoxesToProduce As Integer
                    Dim TotalBoxestoProduce As Integer
                    Dim ListIndex As Integer
                    ' The lookup goes through Command, so it runs inside the transaction and sees
                    ' the rows already changed for earlier boxes.
                    LineId = GetproductionWorkOrderLineIdFromFinalInVentoryBoxesReserving(CInt(BoxId), Command)

                    ' The line count is read fresh for each box and lowered by one. For example,
                    ' two boxes on a line that stores 12 write 11 and then 10.
                    BoxesToProduce = GetBoxesToProduceByProductionWorkorderLine(LineId, Command)
                    BoxesToProduce = BoxesToProduce - 1

                    ' The in-memory line is kept equal to the value written to the database.
                    ' RecalculateWorkOrder is only called from the assigned branch.
                    ListIndex = GetObjectIndexOf(ProductionWorkOrder.Lines, LineId)
                    ProductionWorkOrder.Lines(ListIndex).BoxesToProduce = BoxesToProduce

                    ' The stored procedure gets the box and its line while the box's reservation
                    ' row still exists. Parameters are cleared afterwards so the text commands
                    ' that follow run without stale parameters.
                    Command.Parameters.AddWithValue("@BoxId", BoxId)
                    Command.Parameters.AddWithValue("@WorkOrderLineId", LineId)
                    Command.CommandText = "MRPUpdateBoxesWorkOrderBoms"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.ExecuteNonQuery()
                    Command.CommandType = CommandType.Text
                    Command.Parameters.Clear()

                    CommandText = " UPDATE tblProductionWorkOrderLines SET BoxesToProduce = " & BoxesToProduce.ToString
                    CommandText &= " WHERE ProductionWorkOrderLineId = " & LineId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = " DELETE FROM tblFinalProductInventoryBoxesReserving WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    ' The header total is recomputed after the line update, so it already includes
                    ' the lowered line count.
                    TotalBoxestoProduce = GetTotalboxesToProduce(ProductionWorkOrderId, Command)
                    CommandText = " UPDATE tblProductionWorkOrders SET BoxesToProduce = " & TotalBoxestoProduce.ToString
                    CommandText &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    ProductionWorkOrder.BoxesToProduce = TotalBoxestoProduce
                Next

            ElseIf ProductionWorkOrder.DateAssigned.HasValue Then
                For Each BoxId In BoxesId

                    Dim BoxesPoduced As Integer
                    Dim TotalBoxesPoduced As Integer
                    Dim ListIndex As Integer
                    ' For an assigned work order, the line is found through the inventory table
                    ' rather than the reservation table, because the boxes are inventory rows.
                    LineId = GetproductionWorkOrderLineIdFromFinalInVentory(CInt(BoxId), Command)

                    BoxesPoduced = GetBoxesProducedByProductionWorkorderLine(LineId, Command)
                    BoxesPoduced = BoxesPoduced - 1

                    ListIndex = GetObjectIndexOf(ProductionWorkOrder.Lines, LineId)
                    ProductionWorkOrder.Lines(ListIndex).BoxesProduced = BoxesPoduced

                    Command.Parameters.AddWithValue("@BoxId", BoxId)
                    Command.Parameters.AddWithValue("@WorkOrderLineId", LineId)
                    Command.CommandText = "MRPUpdateBoxesWorkOrderBoms"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.ExecuteNonQuery()
                    Command.CommandType = CommandType.Text
                    Command.Parameters.Clear()

                    CommandText = " UPDATE tblProductionWorkOrderLines SET BoxesProduced = " & BoxesPoduced.ToString
                    CommandText &= " WHERE ProductionWorkOrderLineId = " & LineId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()
                    ' The deletion is logged before the inventory row is deleted. The log call
                    ' leaves CommandType set to StoredProcedure, so the next line sets it back to
                    ' Text.
                    RegisterLogShippingLabelDeleted(Command, BoxId, "")
                    Command.CommandType = CommandType.Text

                    CommandText = " DELETE FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    'Actualizo cantidades en cabeceros

                    TotalBoxesPoduced = GetTotalboxesProduced(ProductionWorkOrderId, Command)
                    CommandText = " UPDATE tblProductionWorkOrders SET BoxesProduced = " & TotalBoxesPoduced.ToString
                    CommandText &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    ProductionWorkOrder.BoxesProduced = TotalBoxesPoduced
                Next
                ' Recalculation runs once, after all boxes are removed, and only for a finished
                ' work order. It uses the in-memory object, whose line and header counters were
                ' updated in the loop.
                If ProductionWorkOrder.DateFinished.HasValue Then
                    RecalculateWorkOrder(ProductionWorkOrder, Command)
                End If

            End If
            ' Commit is reached only after every box has succeeded. Otherwise the Catch rolls back
            ' all of the boxes.
            Trans.Commit()

        Catch ex As Exception
            Trans.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Trans.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes boxes from any work orders and returns the ids of the pallets those boxes were on.
    ''' It first reads each box's info outside the transaction to collect distinct work order ids
    ''' and pallet ids, and loads each work order once. Each box then takes one of three paths, all
    ''' inside one transaction: unassigned, assigned but unfinished, or finished. Finished work
    ''' orders that have employees are recalculated, the transaction commits, and
    ''' DeleteProductionWorkOrdersAutomatically runs after the commit.
    ''' </summary>
    Public Function DeleteBoxesInFinalProductInventory(BoxesId As List(Of Integer), Optional UserName As String = "") As HashSet(Of Integer)
        Dim Settings As New DBManagerSettings(Me.connectionString)
        Dim ProductionDataRow As DataRow
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim CommandText As String
        Dim ProductionWorkOrder As New ProductionWorkOrder

        Dim LineId As Integer
        Dim ProductionWorkOrderIdFromBox As Integer
        Dim BoxesToProducebyLine As Integer
        Dim BoxesProducedbyLine As Integer
        Dim TotalBoxestoProduce As Integer
        Dim TotalBoxesPoduced As Integer
        Dim ProduceInfo As DataTable
        Dim ProduceInfoRow As DataRow
        Dim PalletsId As New HashSet(Of Integer) 'para saber que paletas hay que actualizar
        Dim WorkOrdersId As New List(Of Integer)
        Dim WorkOrdersFound As New List(Of ProductionWorkOrder)
        Dim OrderShipmentLineId As Integer?
        Dim ShipmentLineStillHasBoxes As Integer
        'Verificamos de que Workorders son las cajas para cambiar la informacion en el listado
        For Each BoxId In BoxesId
            ProduceInfo = GetProducedBoxInfo(BoxId.ToString)
            ' Only the first row of the box info is used. A box with no row throws here, before
            ' any transaction exists, so nothing has been written yet.
            ProduceInfoRow = ProduceInfo.Rows(0)
            ' Checking Contains keeps WorkOrdersId distinct, so each work order is loaded only
            ' once. For example, five boxes from two work orders lead to two loads.
            If Not WorkOrdersId.Contains(CInt(ProduceInfoRow("ProductionWorkOrderId"))) Then
                WorkOrdersId.Add(CInt(ProduceInfoRow("ProductionWorkOrderId")))
            End If
            ' A box with no pallet adds nothing to the returned set.
            If ProduceInfoRow("PalletId") IsNot DBNull.Value Then
                If Not PalletsId.Contains(CInt(ProduceInfoRow("PalletId"))) Then
                    PalletsId.Add(CInt(ProduceInfoRow("PalletId")))
                End If
            End If

        Next

        For Each WorkorderId In WorkOrdersId
            ' These loaded objects are the in-memory state whose counters are lowered for each box
            ' and later recalculated.
            ProductionWorkOrder = GetProductionWorkOrder(WorkorderId)
            WorkOrdersFound.Add(ProductionWorkOrder)
        Next


        Connection.Open()
        Dim Trans As SqlTransaction = Connection.BeginTransaction()

        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Trans

        ' Read once, before the loop. Its AllowDeleteBoxesAfterShipping value decides whether the
        ' two assigned paths check DateShipped.
        ProductionDataRow = Settings.GetProductionSettings()

        Try

            'hay que validar que las  cajas no esten en una shipmeng line
            'si esta hay que actualizar cantidades en shipline
            'borrar el registro en la tabla intermedia
            'las cantidades en finalproduct son iguales
            'borrar el tracking en productinventory
            'Verificar las pallet si quedan cajas si queda una caja mas no se borra
            'si no se borra la pallet
            'todo lo anterior si esta shippeda
            'si no esta en shipped solo borrar las cajas y actualizar cantidades en work orders.
            For Each BoxId In BoxesId
                ' The box info is read again, this time through Command, so it reflects changes
                ' already made to earlier boxes in this transaction.
                ProduceInfo = GetProducedBoxInfo(BoxId.ToString, Command)
                ProduceInfoRow = ProduceInfo.Rows(0)
                LineId = CInt(ProduceInfoRow("WorkOrderLineId"))
                ProductionWorkOrderIdFromBox = ProduceInfoRow("ProductionWorkOrderId")
                ShipmentLineStillHasBoxes = 0
                OrderShipmentLineId = Nothing
                ' Picks the in-memory work order and line by their "Id" value from the objects
                ' loaded above. Their counters are lowered next.
                Dim wok As ProductionWorkOrder = FindObjectByValue(Of ProductionWorkOrder)(WorkOrdersFound, "Id", ProductionWorkOrderIdFromBox)
                Dim lin As ProductionWorkOrderLine = FindObjectByValue(Of ProductionWorkOrderLine)(wok.Lines, "Id", LineId)
                ' In memory, BoxesProduced is lowered only while it is above zero, so it never
                ' goes negative, while BoxesToProduce is always lowered. For example, a line with
                ' 0 produced and 5 to produce becomes 0 and 4.
                If lin.BoxesProduced > 0 Then
                    lin.BoxesProduced -= 1
                    wok.BoxesProduced -= 1
                End If
                lin.BoxesToProduce -= 1
                wok.BoxesToProduce -= 1
                ' Every box is logged before the path is chosen. A row that matches none of the
                ' branches below is therefore logged and nothing else.
                RegisterLogShippingLabelDeleted(Command, BoxId, UserName)
                Command.CommandType = CommandType.Text
                ' Branch choice: Assigned = 0 takes the reservation path even if DateFinished is
                ' set. Assigned = 1 with no DateFinished takes the unfinished path. Any remaining
                ' row with a DateFinished takes the finished path.
                If ProduceInfoRow("Assigned") = 0 Then
                    'La linea todavia no ha sido asignada
                    BoxesToProducebyLine = GetBoxesToProduceByProductionWorkorderLine(LineId, Command)
                    BoxesToProducebyLine = BoxesToProducebyLine - 1

                    ' The sales order line's BoxesToProduced is read and lowered by one, so it
                    ' stays in step with the work order line.
                    Dim BoxesToProducedByLine As Integer = GetBoxesToProducedByLineId(CInt(ProduceInfoRow("OrderLineId")), Command)
                    BoxesToProducedByLine -= 1

                    Command.Parameters.AddWithValue("@BoxId", BoxId)
                    Command.Parameters.AddWithValue("@WorkOrderLineId", LineId)
                    Command.CommandText = "MRPUpdateBoxesWorkOrderBoms"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.ExecuteNonQuery()
                    Command.CommandType = CommandType.Text
                    Command.Parameters.Clear()

                    CommandText = " UPDATE tblProductionWorkOrderLines SET BoxesToProduce = " & BoxesToProducebyLine.ToString
                    CommandText &= " WHERE ProductionWorkOrderLineId = " & LineId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = " UPDATE tblOrderLines SET BoxesToProduced = " & BoxesToProducedByLine.ToString
                    CommandText &= " WHERE LineId = " & ProduceInfoRow("OrderLineId").ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    ' On this path the box exists only as a reservation, so the reservation row is
                    ' deleted instead of an inventory row.
                    CommandText = " DELETE FROM tblFinalProductInventoryBoxesReserving WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    TotalBoxestoProduce = GetTotalboxesToProduce(CInt(ProduceInfoRow("ProductionWorkOrderId")), Command)
                    CommandText = " UPDATE tblProductionWorkOrders SET BoxesToProduce = " & TotalBoxestoProduce.ToString
                    CommandText &= " WHERE ProductionWorkOrderId = " & ProduceInfoRow("ProductionWorkOrderId").ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()
                ElseIf ProduceInfoRow("Assigned") = 1 And ProduceInfoRow("DateFinished") Is DBNull.Value Then
                    BoxesToProducebyLine = GetBoxesToProduceByProductionWorkorderLine(LineId, Command)
                    BoxesToProducebyLine = BoxesToProducebyLine - 1

                    Dim BoxesToProducedByLine As Integer = GetBoxesToProducedByLineId(CInt(ProduceInfoRow("OrderLineId")), Command)
                    BoxesToProducedByLine -= 1

                    '----->Nuevo
                    If ProductionDataRow("AllowDeleteBoxesAfterShipping") = 1 Then
                        CommandText = "SELECT DateShipped FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
                        Command.CommandText = CommandText
                        Dim DateShipped As Object = Command.ExecuteScalar()
                        If Not DateShipped Is DBNull.Value Then
                            Throw New Exception("Error! Box " & BoxId.ToString & " is Shipped " & CStr(DateShipped))
                        End If
                    End If
                    '<------Fin Nuevo
                    Command.Parameters.AddWithValue("@BoxId", BoxId)
                    Command.Parameters.AddWithValue("@WorkOrderLineId", LineId)
                    Command.CommandText = "MRPUpdateBoxesWorkOrderBoms"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                    Command.CommandType = CommandType.Text

                    CommandText = " UPDATE tblProductionWorkOrderLines SET BoxesToProduce = " & BoxesToProducebyLine.ToString
                    CommandText &= " WHERE ProductionWorkOrderLineId = " & LineId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = " UPDATE tblOrderLines SET BoxesToProduced = " & BoxesToProducedByLine.ToString
                    CommandText &= " WHERE LineId = " & ProduceInfoRow("OrderLineId").ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = " DELETE FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    ' Writes an audit row for the sales order. The OrderId comes from the
                    ' in-memory line's SaleOrderLine, and LogDate is GETDATE(). Only ChangedBy is
                    ' a parameter, and a Nothing UserName is stored as an empty string.
                    CommandText = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    CommandText &= "FieldName, OldValue, NewValue, Product, LogDate, LineId) VALUES ("
                    CommandText &= lin.SaleOrderLine.OrderId.ToString & ","
                    CommandText &= "@ChangedBy, "
                    CommandText &= "'Del Box',"
                    CommandText &= "'-',"
                    CommandText &= "'-',"
                    CommandText &= "NULL,"
                    CommandText &= "GETDATE(),"
                    CommandText &= ProduceInfoRow("OrderLineId").ToString
                    CommandText &= ")"

                    Command.CommandText = CommandText
                    Command.Parameters.AddWithValue("@ChangedBy", If(UserName, String.Empty))
                    Command.ExecuteNonQuery()
                    ' Cleared so that @ChangedBy does not reach the next command.
                    Command.Parameters.Clear()

                    TotalBoxestoProduce = GetTotalboxesToProduce(CInt(ProduceInfoRow("ProductionWorkOrderId")), Command)
                    CommandText = " UPDATE tblProductionWorkOrders SET BoxesToProduce = " & TotalBoxestoProduce.ToString
                    CommandText &= " WHERE ProductionWorkOrderId = " & ProduceInfoRow("ProductionWorkOrderId").ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                ElseIf Not ProduceInfoRow("DateFinished") Is DBNull.Value Then 'Ocurre cuando la W.O. esta despachada.
                    BoxesToProducebyLine = GetBoxesToProduceByProductionWorkorderLine(LineId, Command)
                    BoxesToProducebyLine = BoxesToProducebyLine - 1

                    BoxesProducedbyLine = GetBoxesProducedByProductionWorkorderLine(LineId, Command)
                    BoxesProducedbyLine = BoxesProducedbyLine - 1

                    Dim BoxesToProducedByLine As Integer = GetBoxesToProducedByLineId(CInt(ProduceInfoRow("OrderLineId")), Command)
                    BoxesToProducedByLine -= 1

                    If ProductionDataRow("AllowDeleteBoxesAfterShipping") = 1 Then
                        CommandText = "SELECT DateShipped FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
                        Command.CommandText = CommandText
                        Dim DateShipped As Object = Command.ExecuteScalar()
                        If Not DateShipped Is DBNull.Value Then
                            Throw New Exception("Error! Box " & BoxId.ToString & " is Shipped " & CStr(DateShipped))
                        End If
                    End If

                    Command.Parameters.AddWithValue("@BoxId", BoxId)
                    Command.Parameters.AddWithValue("@WorkOrderLineId", LineId)
                    Command.CommandText = "MRPUpdateBoxesWorkOrderBoms"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.ExecuteNonQuery()
                    Command.CommandType = CommandType.Text
                    Command.Parameters.Clear()

                    CommandText = " UPDATE tblProductionWorkOrderLines SET BoxesToProduce = " & BoxesToProducebyLine.ToString & ","
                    CommandText &= " BoxesProduced = " & BoxesProducedbyLine.ToString                                               'Actualizo Cajas producidas tambien
                    CommandText &= " WHERE ProductionWorkOrderLineId = " & LineId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = " UPDATE tblOrderLines SET BoxesToProduced = " & BoxesToProducedByLine.ToString
                    CommandText &= " WHERE LineId = " & ProduceInfoRow("OrderLineId").ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = "SELECT OrderShipmentLineId FROM tblOrderShipmentLinesFinalProductInventory WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    ' ExecuteScalar returns Nothing when the box is on no shipment line, so the
                    ' Integer? has no value and the shipment update is skipped.
                    OrderShipmentLineId = CType(Command.ExecuteScalar(), Integer?)

                    If OrderShipmentLineId.HasValue Then

                        ' The box's own link row still exists at this point, so the count includes
                        ' it, and subtracting one gives the boxes left. For example, 3 linked
                        ' boxes set BoxesAssigned to 2.
                        CommandText = " SELECT ISNULL(COUNT(*),0) FROM tblOrderShipmentLinesFinalProductInventory WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString
                        Command.CommandText = CommandText
                        ShipmentLineStillHasBoxes = CInt(Command.ExecuteScalar)
                        If ShipmentLineStillHasBoxes > 0 Then
                            ShipmentLineStillHasBoxes -= 1
                            ' BoxesAssigned is set to the remaining link count instead of lowering
                            ' its stored value.
                            CommandText = " UPDATE tblorderShipmentLines SET BoxesAssigned = " & ShipmentLineStillHasBoxes.ToString
                            CommandText &= " WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString
                            Command.CommandText = CommandText
                            Command.ExecuteNonQuery()
                        End If
                    End If

                    ' The link row is deleted only after the count above, which is why that count
                    ' had to subtract this box.
                    CommandText = " DELETE FROM tblOrderShipmentLinesFinalProductInventory WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = " DELETE FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()

                    CommandText = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    CommandText &= "FieldName, OldValue, NewValue, Product, LogDate, LineId) VALUES ("
                    CommandText &= lin.SaleOrderLine.OrderId.ToString & ","
                    CommandText &= "@ChangedBy, "
                    CommandText &= "'Del Box',"
                    CommandText &= "'-',"
                    CommandText &= "'-',"
                    CommandText &= "NULL,"
                    CommandText &= "GETDATE(),"
                    CommandText &= ProduceInfoRow("OrderLineId").ToString
                    CommandText &= ")"

                    Command.CommandText = CommandText
                    Command.Parameters.AddWithValue("@ChangedBy", If(UserName, String.Empty))
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    'Actualizo Cantidades de Header

                    TotalBoxestoProduce = GetTotalboxesToProduce(CInt(ProduceInfoRow("ProductionWorkOrderId")), Command)
                    TotalBoxesPoduced = GetTotalboxesProduced(CInt(ProduceInfoRow("ProductionWorkOrderId")), Command)
                    CommandText = " UPDATE tblProductionWorkOrders SET BoxesToProduce = " & TotalBoxestoProduce.ToString & ","
                    CommandText &= " BoxesProduced = " & TotalBoxesPoduced.ToString
                    CommandText &= " WHERE ProductionWorkOrderId = " & ProduceInfoRow("ProductionWorkOrderId").ToString
                    Command.CommandText = CommandText
                    Command.ExecuteNonQuery()


                End If
            Next
            ' Recalculation runs once per work order, after all boxes, and only for work orders
            ' that are finished and have at least one employee. It runs inside the transaction
            ' before the commit.
            For Each wo In WorkOrdersFound
                If wo.Employees IsNot Nothing AndAlso wo.Employees.Count > 0 Then

                    If wo.DateFinished IsNot Nothing Then
                        RecalculateWorkOrder(wo, Command)
                    End If

                End If
            Next

            Trans.Commit()

            ' Runs after the commit, so the box deletions above are already saved whatever this
            ' call does.
            DeleteProductionWorkOrdersAutomatically(WorkOrdersFound, Command)
            ' The pallet ids were gathered before the transaction from every box that had a
            ' PalletId, whichever branch the box later took.
            Return PalletsId    'retorno una lista con las paletas que hay que actualizar despues de borrar la caja

        Catch ex As Exception
            Trans.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Trans.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Splits the comma-separated pallet ids with STRING_SPLIT and counts the inventory rows for
    ''' each one. OUTER APPLY keeps pallets that have no boxes, with count 0. For example, "5,9"
    ''' with pallet 9 empty returns two rows, and the row for 9 has count 0. PalletId comes back as
    ''' the split string value. WITH (NOLOCK) reads rows without waiting on locks, including
    ''' uncommitted ones.
    ''' </summary>
    Public Function GetPalletsCount(PalletsID As String) As DataTable


        Dim CommandText As String

        ' CommandText starts as Nothing, and VB's += on strings treats Nothing as empty, so the
        ' first append gives the plain text.
        CommandText += " SELECT spl.value AS PalletId,  cou.[count] "
        CommandText += " FROM STRING_SPLIT ( @PalletsID, ',') AS spl "
        CommandText += " OUTER APPLY (SELECT COUNT(1) [count] FROM tblFinalProductInventory with (nolock) "
        CommandText += " WHERE PalletId = SPL.value ) cou "

        Dim dt As New DataTable
        Using Connection As New SqlConnection(Me.ConnString)
            Using cmd As New SqlCommand(CommandText, Connection)
                ' A Nothing list is passed as String.Empty, so the parameter is never null.
                cmd.Parameters.AddWithValue("@PalletsID", If(PalletsID, String.Empty))
                Using Adapter As New SqlDataAdapter(cmd)
                    Adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function


    ''' <summary>
    ''' Logs one deleted box by running SaveLogShippingLabelDeleted on the caller's command, and
    ''' therefore inside the caller's transaction. The command must have no parameters on entry, or
    ''' the extra ones are sent to the procedure. Parameters are cleared on exit, but CommandType
    ''' stays StoredProcedure, so callers set it back to Text.
    ''' </summary>
    Private Sub RegisterLogShippingLabelDeleted(Command As SqlCommand, BoxId As Integer, UserName As String) 'Registra la eliminación de Shipping Labels.
        Command.Parameters.AddWithValue("@BoxId", BoxId)
        Command.Parameters.AddWithValue("@DeletedBy", UserName)
        Command.CommandText = "SaveLogShippingLabelDeleted"
        Command.CommandType = CommandType.StoredProcedure
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

End Class
