' Members that the other DBManagerProduction pieces call: loading a production work order (header,
' lines, employees, additional tasks), the production cost loaders, and the box reservations
' (tblFinalProductInventoryBoxesReserving) made for a new work order line.
Partial Public Class DBManagerProduction

    ''' <summary>
    ''' Fills the header columns of tblProductionWorkOrders (as UpdateProductionWorkOrder writes
    ''' them). The lines distribution method is the production setting WorkOrderLinesDistributionMethod.
    ''' </summary>
    Protected Sub LoadThinProductionWorkOrder(ByVal DataReader As IDataReader, ByVal WorkOrder As ThinProductionWorkOrder)
        ' The id is read straight from the reader with CInt rather than through ReaderValue and
        ' Cast, so a NULL or absent ProductionWorkOrderId column throws here instead of getting a
        ' default.
        WorkOrder.Id = CInt(DataReader("ProductionWorkOrderId"))
        WorkOrder.MainTask = New ProductionMainTask
        ' MainTaskName is the alias that ReadThinProductionWorkOrder gives the joined task name;
        ' any other reader passed in must supply a column of that name, and a work order whose
        ' task row is gone gets its name from a NULL.
        WorkOrder.MainTask.Id = CInt(Cast(ReaderValue(DataReader, "MainTaskId"), TypeCode.Int32, False))
        WorkOrder.MainTask.Name = CStr(Cast(ReaderValue(DataReader, "MainTaskName"), TypeCode.String, False))
        ' After this branch SubTask is never Nothing: a NULL id gives an object with Id -1.
        ' UpdateProductionWorkOrder reads SubTask.Id with no null check, so it depends on this.
        If ReaderValue(DataReader, "SubTaskId") Is DBNull.Value OrElse ReaderValue(DataReader, "SubTaskId") Is Nothing Then
            WorkOrder.SubTask = New ProductionSubTask
            WorkOrder.SubTask.Id = -1
        Else
            ' When the lookup returns Nothing for an id that is set, the same Id -1 object is
            ' used, so a dangling SubTaskId loads like an empty one.
            WorkOrder.SubTask = If(GetProductionSubTask(CInt(ReaderValue(DataReader, "SubTaskId"))), New ProductionSubTask With {.Id = -1})
        End If
        ' UpdateProductionWorkOrder writes these ids back and clears both the id and the name
        ' columns only when the id is exactly -1.
        WorkOrder.EmployeeId = CInt(Cast(ReaderValue(DataReader, "EmployeeId"), TypeCode.Int32, False))
        WorkOrder.Employee = Cast(ReaderValue(DataReader, "Employee"), TypeCode.String, True)
        WorkOrder.ProductionGroupId = CInt(Cast(ReaderValue(DataReader, "ProductionGroupId"), TypeCode.Int32, False))
        WorkOrder.ProductionGroup = Cast(ReaderValue(DataReader, "ProductionGroup"), TypeCode.String, True)
        WorkOrder.NumberOfEmployees = CInt(Cast(ReaderValue(DataReader, "NumberOfEmployees"), TypeCode.Int32, False))
        ' The flag goes back out as a literal 1 or 0 in UpdateProductionWorkOrder.
        WorkOrder.EmployeesAddedByBatch = CBool(Cast(ReaderValue(DataReader, "EmployeesAddedByBatch"), TypeCode.Boolean, False))
        WorkOrder.PaymentType = CInt(Cast(ReaderValue(DataReader, "PaymentTypeId"), TypeCode.Int32, False))
        ' These three dates are assigned as Cast returns them, without CDate, unlike CreationDate
        ' and DateModified below, which are forced to a date.
        WorkOrder.EstimatedDateAssignment = Cast(ReaderValue(DataReader, "EstimatedDateAssignment"), TypeCode.DateTime, True)
        WorkOrder.DateAssigned = Cast(ReaderValue(DataReader, "DateAssigned"), TypeCode.DateTime, True)
        WorkOrder.DateFinished = Cast(ReaderValue(DataReader, "DateFinished"), TypeCode.DateTime, True)
        WorkOrder.AssignedBy = CStr(Cast(ReaderValue(DataReader, "AssignedBy"), TypeCode.String, False))
        WorkOrder.FinishedBy = CStr(Cast(ReaderValue(DataReader, "FinishedBy"), TypeCode.String, False))
        WorkOrder.BoxesToProduce = CInt(Cast(ReaderValue(DataReader, "BoxesToProduce"), TypeCode.Int32, False))
        WorkOrder.BoxesProduced = CInt(Cast(ReaderValue(DataReader, "BoxesProduced"), TypeCode.Int32, False))
        ' If(..., 0D) turns a Nothing result from Cast into 0, so a NULL total loads as 0.
        ' BreakMinutes is loaded here although UpdateProductionWorkOrder does not write it.
        WorkOrder.BreakMinutes = CDec(If(Cast(ReaderValue(DataReader, "BreakMinutes"), TypeCode.Decimal, True), 0D))
        WorkOrder.TotalMinutesWorked = CDec(If(Cast(ReaderValue(DataReader, "TotalMinutesWorked"), TypeCode.Decimal, True), 0D))
        WorkOrder.TotalHoursWorked = CDec(If(Cast(ReaderValue(DataReader, "TotalHoursWorked"), TypeCode.Decimal, True), 0D))
        WorkOrder.TotalPaymentAmount = CDec(If(Cast(ReaderValue(DataReader, "TotalPaymentAmount"), TypeCode.Decimal, True), 0D))
        ' This is the comma-joined names text that UpdateSetProductionWorkOrderAdditionalTask
        ' writes, for example "Cut,Pack". It is kept apart from the AdditionalTasks list, which
        ' GetProductionWorkOrder fills from its own table.
        WorkOrder.AdditionalTasksString = CStr(Cast(ReaderValue(DataReader, "AdditionalTasks"), TypeCode.String, False))
        WorkOrder.Comments = CStr(Cast(ReaderValue(DataReader, "Comments"), TypeCode.String, False))
        WorkOrder.CreatedBy = CStr(Cast(ReaderValue(DataReader, "CreatedBy"), TypeCode.String, False))
        ' The column is DateCreated while the property is CreationDate.
        WorkOrder.CreationDate = CDate(Cast(ReaderValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        WorkOrder.ModifiedBy = CStr(Cast(ReaderValue(DataReader, "ModifiedBy"), TypeCode.String, False))
        WorkOrder.DateModified = CDate(Cast(ReaderValue(DataReader, "DateModified"), TypeCode.DateTime, False))

        ' A new DBManagerSettings reads the production settings on every call. When the row is
        ' Nothing or lacks the column, LinesDistributionMethod keeps the value the new object
        ' already had.
        Dim Settings As New DBManagerSettings(ConnString)
        Dim ProductionSettings As DataRow = Settings.GetProductionSettings()
        If ProductionSettings IsNot Nothing AndAlso ProductionSettings.Table.Columns.Contains("WorkOrderLinesDistributionMethod") Then
            WorkOrder.LinesDistributionMethod = CInt(Cast(ProductionSettings("WorkOrderLinesDistributionMethod"), TypeCode.Int32, False))
        End If
    End Sub

    ''' <summary>
    ''' It fills the object the caller passes in, so GetThinProductionWorkOrder and
    ''' GetProductionWorkOrder can share it. GetProductionWorkOrder passes its ProductionWorkOrder
    ''' here as a ThinProductionWorkOrder. The result is True only when a row was read.
    ''' </summary>
    Private Function ReadThinProductionWorkOrder(ByVal ProductionWorkOrderId As Integer, ByVal WorkOrder As ThinProductionWorkOrder) As Boolean
        Dim Found As Boolean = False
        ' With NOLOCK the header is read as it stands, including rows written by a transaction
        ' that has not committed yet, and such a transaction does not block the read.
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand(
            "SELECT tblProductionWorkOrders.*, tblProductionMainTasks.Name AS MainTaskName FROM tblProductionWorkOrders WITH (NOLOCK)" &
            " LEFT JOIN tblProductionMainTasks ON tblProductionMainTasks.ProductionMainTaskId = tblProductionWorkOrders.MainTaskId" &
            " WHERE tblProductionWorkOrders.ProductionWorkOrderId = @ProductionWorkOrderId", Connection)
            Command.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrderId)
            Connection.Open()
            Using Reader As SqlDataReader = Command.ExecuteReader()
                ' Only the first row is loaded. When no row comes back, Found stays False and the
                ' object is left untouched.
                If Reader.Read() Then
                    LoadThinProductionWorkOrder(Reader, WorkOrder)
                    Found = True
                End If
            End Using
        End Using
        Return Found
    End Function

    ''' <summary>The work order header, or Nothing when there is no such work order.</summary>
    Public Function GetThinProductionWorkOrder(ByVal ProductionWorkOrderId As Integer) As ThinProductionWorkOrder
        Dim WorkOrder As New ThinProductionWorkOrder
        If Not ReadThinProductionWorkOrder(ProductionWorkOrderId, WorkOrder) Then Return Nothing
        Return WorkOrder
    End Function

    ''' <summary>
    ''' The work order with its lines (each with its sale order line), its employees and its
    ''' additional tasks; Nothing when there is no such work order. Callers such as
    ''' SaveProductionWorkOrderEmployees and ChangeWorkOrdersDate load it on its own connection
    ''' while their transaction holds the order's rows, so the work order tables are read
    ''' without waiting for that transaction (which would never end).
    ''' </summary>
    Public Function GetProductionWorkOrder(ByVal ProductionWorkOrderId As Integer) As ProductionWorkOrder
        ' The header is read first, so for a missing work order Nothing comes back before any of
        ' the three child queries run.
        Dim WorkOrder As New ProductionWorkOrder
        If Not ReadThinProductionWorkOrder(ProductionWorkOrderId, WorkOrder) Then Return Nothing

        ' Each child table is read through GetTable on its own short connection. The ORDER BY on
        ' the key column makes each list come out in ascending id order.
        Dim LineRows As DataTable = GetTable("SELECT * FROM tblProductionWorkOrderLines WITH (NOLOCK) WHERE ProductionWorkOrderId = @Id ORDER BY ProductionWorkOrderLineId", ProductionWorkOrderId)
        Dim EmployeeRows As DataTable = GetTable("SELECT * FROM tblProductionWorkOrderEmployees WITH (NOLOCK) WHERE ProductionWorkOrderId = @Id ORDER BY ProductionWorkOrderEmployeeId", ProductionWorkOrderId)
        Dim TaskRows As DataTable = GetTable("SELECT * FROM tblProductionWorkOrderAdditionalTasks WITH (NOLOCK) WHERE ProductionWorkOrderId = @Id ORDER BY ProductionWorkOrderAdditionalTaskId", ProductionWorkOrderId)

        ' One DBManagerSales serves every line, but each line still makes its own
        ' GetThinSaleOrderLine call.
        Dim SalesManager As New DBManagerSales(ConnString)
        For Each Row As DataRow In LineRows.Rows
            Dim Line As New ProductionWorkOrderLine
            Line.Id = CInt(Row("ProductionWorkOrderLineId"))
            Line.ProductionWorkOrderId = ProductionWorkOrderId
            ' OrderLineId goes through CInt directly, so a NULL value there throws.
            Line.SaleOrderLine = SalesManager.GetThinSaleOrderLine(CInt(Row("OrderLineId")))
            Line.BoxesToProduce = CInt(Cast(Row("BoxesToProduce"), TypeCode.Int32, False))
            Line.BoxesProduced = CInt(Cast(Row("BoxesProduced"), TypeCode.Int32, False))
            Line.MinutesWorked = CDec(If(Cast(Row("MinutesWorked"), TypeCode.Decimal, True), 0D))
            ' HoursWorked is worked out from the minutes instead of being read from a column: 90
            ' minutes gives 1.5 hours, and NULL minutes give 0 hours.
            Line.HoursWorked = Line.MinutesWorked / 60D
            Line.Length = CStr(Cast(Row("Length"), TypeCode.String, False))
            Line.BaseProductionPieceRate = CDec(If(Cast(Row("BaseProductionPieceRate"), TypeCode.Decimal, True), 0D))
            Line.PaymentAmount = CDec(If(Cast(Row("PaymentAmount"), TypeCode.Decimal, True), 0D))
            Line.ProductionPieceRate = CDec(If(Cast(Row("ProductionPieceRate"), TypeCode.Decimal, True), 0D))
            WorkOrder.Lines.Add(Line)
        Next

        Dim HumanResources As New DBManagerHumanResources(ConnString)
        For Each Row As DataRow In EmployeeRows.Rows
            Dim WorkOrderEmployee As New ProductionWorkOrderEmployee
            WorkOrderEmployee.Id = CInt(Row("ProductionWorkOrderEmployeeId"))
            WorkOrderEmployee.ProductionWorkOrderId = ProductionWorkOrderId
            ' When GetThinEmployee returns Nothing, a ThinEmployee holding only the id is used
            ' instead. Employee is then never Nothing, and DeleteEmployeesInProductionWorkGroup
            ' can read Employee.Id.
            WorkOrderEmployee.Employee = If(HumanResources.GetThinEmployee(CInt(Row("EmployeeId"))), New ThinEmployee With {.Id = CInt(Row("EmployeeId"))})
            WorkOrderEmployee.DateAssigned = Cast(Row("DateAssigned"), TypeCode.DateTime, True)
            WorkOrderEmployee.DateFinished = Cast(Row("DateFinished"), TypeCode.DateTime, True)
            ' These two columns are checked before reading, so when a table lacks them the
            ' properties keep their defaults. Every other column here throws if it is absent.
            If Row.Table.Columns.Contains("MinutesWorked") Then WorkOrderEmployee.MinutesWorked = CDec(If(Cast(Row("MinutesWorked"), TypeCode.Decimal, True), 0D))
            If Row.Table.Columns.Contains("HoursWorked") Then WorkOrderEmployee.HoursWorked = CDec(If(Cast(Row("HoursWorked"), TypeCode.Decimal, True), 0D))
            WorkOrderEmployee.BaseHourlyRate = CDec(If(Cast(Row("BaseHourlyRate"), TypeCode.Decimal, True), 0D))
            WorkOrderEmployee.HourlyRate = CDec(If(Cast(Row("HourlyRate"), TypeCode.Decimal, True), 0D))
            WorkOrderEmployee.PaymentAmount = CDec(If(Cast(Row("PaymentAmount"), TypeCode.Decimal, True), 0D))
            WorkOrderEmployee.BreakMinutes = CDec(If(Cast(Row("BreakMinutes"), TypeCode.Decimal, True), 0D))
            WorkOrder.Employees.Add(WorkOrderEmployee)
        Next

        For Each Row As DataRow In TaskRows.Rows
            Dim AdditionalTask As New ProductionWorkOrderAdditionalTask
            AdditionalTask.Id = CInt(Row("ProductionWorkOrderAdditionalTaskId"))
            AdditionalTask.ProductionWorkOrderId = ProductionWorkOrderId
            ' Only the task id is filled and Task.Name stays unset.
            ' UpdateSetProductionWorkOrderAdditionalTask builds its names string from Task.Name,
            ' so an object loaded here needs its names filled in before it goes there.
            AdditionalTask.Task.Id = CInt(Row("TaskId"))
            AdditionalTask.BaseProductionPieceRate = CDec(If(Cast(Row("BaseProductionPieceRate"), TypeCode.Decimal, True), 0D))
            WorkOrder.AdditionalTasks.Add(AdditionalTask)
        Next

        Return WorkOrder
    End Function

    Private Function GetTable(ByVal SQL As String, ByVal Id As Integer) As DataTable
        Dim Table As New DataTable
        Using Connection As New SqlConnection(ConnString), Adapter As New SqlDataAdapter(SQL, Connection)
            Adapter.SelectCommand.Parameters.AddWithValue("@Id", Id)
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    ''' <summary>Maps a tblBaseProductionCost row (the columns SaveProductionCosts writes).</summary>
    Protected Function LoadBaseProductionCost(ByVal DataReader As IDataReader) As BaseProductionCost
        ' Every cost goes through Cast with False and then CDec, so each property ends up as a
        ' Decimal.
        Dim Entity As New BaseProductionCost
        Entity.Id = CInt(DataReader("BaseProductionCostId"))
        Entity.FlowersShrinkPercentage = CDec(Cast(DataReader("FlowersShrinkPercentage"), TypeCode.Decimal, False))
        Entity.HardgoodsShrinkPercentage = CDec(Cast(DataReader("HardgoodsShrinkPercentage"), TypeCode.Decimal, False))
        Entity.BoxShrinkPercentage = CDec(Cast(DataReader("BoxShrinkPercentage"), TypeCode.Decimal, False))
        Entity.LaborCost = CDec(Cast(DataReader("LaborCost"), TypeCode.Decimal, False))
        Entity.LaborPercentage = CDec(Cast(DataReader("LaborPercentage"), TypeCode.Decimal, False))
        Entity.OverheadCost = CDec(Cast(DataReader("OverheadCost"), TypeCode.Decimal, False))
        Entity.OverheadPercentage = CDec(Cast(DataReader("OverheadPercentage"), TypeCode.Decimal, False))
        Entity.NetMarginPercentage = CDec(Cast(DataReader("NetMarginPercentage"), TypeCode.Decimal, False))
        Return Entity
    End Function

    ''' <summary>Maps a tblWeeklyProductionCosts row (the columns SaveProductionCosts writes); NULL costs stay Nothing.</summary>
    Protected Function LoadWeeklyProductionCost(ByVal DataReader As IDataReader) As WeeklyProductionCost
        ' The weekly costs keep Cast's result without CDec. BoxShrinkPercentage is the one
        ' exception and is converted with CDec, as the base costs are.
        Dim Entity As New WeeklyProductionCost
        Entity.Id = CInt(DataReader("WeeklyProductionCostId"))
        Entity.WeekId = CInt(DataReader("WeekId"))
        Entity.LaborCost = Cast(DataReader("LaborCost"), TypeCode.Decimal, True)
        Entity.LaborPercentage = Cast(DataReader("LaborPercentage"), TypeCode.Decimal, True)
        Entity.OverheadCost = Cast(DataReader("OverheadCost"), TypeCode.Decimal, True)
        Entity.OverheadPercentage = Cast(DataReader("OverheadPercentage"), TypeCode.Decimal, True)
        Entity.NetMarginPercentage = Cast(DataReader("NetMarginPercentage"), TypeCode.Decimal, True)
        Entity.BoxShrinkPercentage = CDec(Cast(DataReader("BoxShrinkPercentage"), TypeCode.Decimal, False))
        Return Entity
    End Function

    ''' <summary>
    ''' The sub-lines of a sale order line that still wait for boxes, in id order: OrderSubLineId
    ''' and BoxesPending (boxes less cancelled, reserved and already in final inventory). It runs on
    ''' its own connection while the caller's transaction may hold reservations just written for
    ''' other lines, so those are read without waiting for that transaction.
    ''' </summary>
    Public Function GetOrderLineSubLinesbyOrderIdAndLineId(ByVal LineId As Integer) As DataTable
        ' The pending expression is built once and used twice, as the selected column and in the
        ' WHERE. For example, 10 boxes less 2 cancelled, 3 reserved and 1 in inventory gives 4.
        ' Sub-lines at 0 or below are left out.
        Dim Pending As String = "(ISNULL(tblOrderSubLines.Boxes, 0) - ISNULL(tblOrderSubLines.BoxesCancelled, 0)" &
            " - (SELECT COUNT(BoxId) FROM tblFinalProductInventoryBoxesReserving WITH (NOLOCK) WHERE tblFinalProductInventoryBoxesReserving.OrderSubLineId = tblOrderSubLines.OrderSubLineId)" &
            " - (SELECT COUNT(BoxId) FROM tblFinalProductInventory WHERE tblFinalProductInventory.OrderSubLineId = tblOrderSubLines.OrderSubLineId))"
        Return GetTable("SELECT OrderSubLineId, " & Pending & " AS BoxesPending FROM tblOrderSubLines" &
                        " WHERE LineId = @Id AND " & Pending & " > 0 ORDER BY OrderSubLineId", LineId)
    End Function

    ''' <summary>
    ''' Reserves one box (the next box id) for the work order line, its store and sub-line, on the
    ''' caller's command. Counts BoxesToProduce down and MaxBoxId up. When boxes go to each store
    ''' on its own, the store's pending count drops and, once it reaches 0, the next store with
    ''' pending boxes (lowest CustomerId) takes the following boxes.
    ''' </summary>
    Public Sub SaveInsertFinalProductInventoryBoxesReserving(ByVal StoresTable As DataTable, ByVal Command As SqlCommand, ByVal ThinSaleOrder As ThinSaleOrder,
                                                             ByRef BoxesToProduce As Integer, ByRef MaxBoxId As Integer, ByVal WorkOrderLineId As Integer,
                                                             ByVal CreatedBy As String, ByRef CustomerId As Integer?, ByVal OrderSubLineId As Integer?)
        ' The command is shared with the caller's other statements in one transaction, so its
        ' parameters are cleared before this insert and again after it.
        Command.Parameters.Clear()
        Command.CommandText = " INSERT INTO tblFinalProductInventoryBoxesReserving (BoxId, WorkOrderLineId, CustomerId, OrderSubLineId, CreatedBy, DateCreated) " &
                              " VALUES (@BoxId, @WorkOrderLineId, @CustomerId, @OrderSubLineId, @CreatedBy, GETDATE())"
        Command.Parameters.AddWithValue("@BoxId", MaxBoxId)
        Command.Parameters.AddWithValue("@WorkOrderLineId", WorkOrderLineId)
        ' CObj makes both branches of If an Object, so a value that is present goes as the integer
        ' and a missing one as DBNull.
        Command.Parameters.AddWithValue("@CustomerId", If(CustomerId.HasValue, CObj(CustomerId.Value), DBNull.Value))
        Command.Parameters.AddWithValue("@OrderSubLineId", If(OrderSubLineId.HasValue, CObj(OrderSubLineId.Value), DBNull.Value))
        ' A CreatedBy of Nothing is sent as NULL.
        Command.Parameters.AddWithValue("@CreatedBy", If(CObj(CreatedBy), DBNull.Value))
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()

        ' Both values are ByRef, so the caller's loop sees them change. MaxBoxId 101 with
        ' BoxesToProduce 3 becomes 102 and 2 after one call.
        MaxBoxId += 1
        BoxesToProduce -= 1

        ' Store bookkeeping happens only in EachStoreIndependent mode, with a stores table and a
        ' current store. In every other case CustomerId is passed through unchanged.
        If ThinSaleOrder.LabelPrintingMode = LabelPrintingMode.EachStoreIndependent AndAlso StoresTable IsNot Nothing AndAlso CustomerId.HasValue Then
            ' Only the in-memory ReservingBoxes column changes here; nothing about stores is
            ' written to the database.
            For Each Store As DataRow In StoresTable.Select("CustomerId = " & CustomerId.Value.ToString())
                Store("ReservingBoxes") = CInt(Store("ReservingBoxes")) + 1
            Next
            ' The store moves on only while boxes remain. When no row has PendingBoxes > 0,
            ' Compute returns DBNull and CustomerId keeps its current value.
            If BoxesToProduce > 0 AndAlso StoresTable.Select("CustomerId = " & CustomerId.Value.ToString() & " AND PendingBoxes > 0").Length = 0 Then
                Dim NextStore As Object = StoresTable.Compute("MIN(CustomerId)", "PendingBoxes > 0")
                If Not IsDBNull(NextStore) Then CustomerId = CInt(NextStore)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reserves the boxes of a new work order line (all its BoxesToProduce), spread over the
    ''' stores and sub-lines of its sale order line the way UpdateFinalProductInventoryBoxesReserving
    ''' adds boxes, and stores the last box id used in the inventory settings.
    ''' </summary>
    Public Sub InsertFinalProductInventoryBoxesReserving(ByVal ProductionWorkOrderLine As ProductionWorkOrderLine, ByVal CreatedBy As String, ByRef Command As SqlCommand)
        ' A line with zero or negative boxes returns before any lookup, reservation or settings
        ' update.
        Dim BoxesToProduce As Integer = ProductionWorkOrderLine.BoxesToProduce
        If BoxesToProduce <= 0 Then Return

        Dim SalesManager As New DBManagerSales(ConnString)
        Dim ThinSaleOrder As ThinSaleOrder = SalesManager.GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId)
        Dim StoresTable As DataTable = Nothing
        Dim CustomerId As Integer? = Nothing
        Dim SettingsManager As New DBManagerSettings(ConnString)

        ' Outside EachStoreIndependent mode StoresTable stays Nothing and CustomerId stays
        ' Nothing, so every reservation gets a NULL CustomerId.
        If ThinSaleOrder.LabelPrintingMode = LabelPrintingMode.EachStoreIndependent Then
            StoresTable = GetStoresToAssignInventoryBoxes(ProductionWorkOrderLine.SaleOrderLine.Id, Command)
        End If

        ' The setting holds the last id used, so the first new box takes the next one: a stored
        ' 500 makes the first box 501. It is read through the caller's command, so it sees that
        ' transaction's earlier writes.
        Dim MaxBoxId As Integer = CInt(SettingsManager.GetInventorySettings(Command).Item("FinalProductInventoryBoxId")) + 1
        Dim SubLinesTable As DataTable = GetOrderLineSubLinesbyOrderIdAndLineId(ProductionWorkOrderLine.SaleOrderLine.Id)

        ' Each pass fills the first remaining sub-line until it or the boxes run out. With
        ' BoxesToProduce 5 and sub-lines pending 3 and 4, the first takes 3 and is removed, the
        ' second takes 2 and keeps 2 pending.
        While BoxesToProduce > 0
            If ThinSaleOrder.LabelPrintingMode = LabelPrintingMode.EachStoreIndependent Then
                ' Each pass starts again from the lowest CustomerId with pending boxes. Within a
                ' pass, SaveInsertFinalProductInventoryBoxesReserving may move CustomerId on as
                ' stores fill.
                CustomerId = CInt(StoresTable.Compute("MIN(CustomerId)", "PendingBoxes > 0"))
            End If

            If SubLinesTable.Rows.Count > 0 Then
                Dim SubLine As DataRow = SubLinesTable.Rows(0)
                While CInt(SubLine("BoxesPending")) > 0 AndAlso BoxesToProduce > 0
                    SaveInsertFinalProductInventoryBoxesReserving(StoresTable, Command, ThinSaleOrder, BoxesToProduce, MaxBoxId,
                                                                  ProductionWorkOrderLine.Id, CreatedBy, CustomerId, CInt(SubLine("OrderSubLineId")))
                    SubLine("BoxesPending") = CInt(SubLine("BoxesPending")) - 1
                End While
                ' A sub-line whose count is not yet 0 keeps its remainder; this happens only when
                ' BoxesToProduce ran out first, and the outer loop then ends.
                If CInt(SubLine("BoxesPending")) = 0 Then
                    SubLine.Delete()
                    ' AcceptChanges takes the deleted row out of Rows, so Rows(0) becomes the next
                    ' sub-line. Without it the deleted row would stay at index 0, and reading its
                    ' fields would throw.
                    SubLinesTable.AcceptChanges()
                End If
            Else
                ' Once no sub-line has pending boxes, each pass reserves one box with a NULL
                ' OrderSubLineId.
                SaveInsertFinalProductInventoryBoxesReserving(StoresTable, Command, ThinSaleOrder, BoxesToProduce, MaxBoxId,
                                                              ProductionWorkOrderLine.Id, CreatedBy, CustomerId, Nothing)
            End If
        End While

        ' The stored value is the last id used, not the next free one.
        Command.CommandText = " UPDATE [Settings.Inventory] SET FinalProductInventoryBoxId = @FinalProductInventoryBoxId WHERE Id = 0"
        Command.Parameters.Clear()
        ' MaxBoxId has already moved one past the last box: with the first box at 501 and 5 boxes,
        ' it ends at 506, and 505 is stored.
        Command.Parameters.AddWithValue("@FinalProductInventoryBoxId", MaxBoxId - 1)
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

End Class
