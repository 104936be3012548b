' Saves the lines of a production work order through a caller-supplied SqlCommand and keeps each
' line's final-product box reservations in step with its box count. The MRP entry point merges
' lines that share a sale order line and saves the merged set through the general save routine. It
' then rebuilds the work order's BOM rows from the unmerged lines and runs a reservation stored
' procedure. The general save inserts lines whose Id is -1 and updates the others, adjusting
' reservations for each one, then deletes stored lines whose sale order line is no longer listed.
' The statements built here all run on the Command passed in, so they share its connection and any
' transaction set on it.
Imports JalriNo.BusinessEntities
Imports GalviNor.Core
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Integration.Core
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess

Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

    ''' <summary>
    ''' Saves one stored line per sale order line, but writes BOM rows per original line, so several
    ''' original lines can point at the same saved line.
    ''' </summary>
    Public Function SaveProductionWorkOrderLinesMrp(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlClient.SqlCommand) As List(Of ProductionWorkOrderLine)
        Dim RetVal As New List(Of ProductionWorkOrderLine)
        Dim SQLText As String

        Dim FakeWorkOrder As ProductionWorkOrder

        Dim CurrentUserName As String
        Dim CurrentOrderLineId As Integer

        Dim LinesCount As Integer

        CurrentUserName = ProductionWorkOrder.CreatedBy
        LinesCount = ProductionWorkOrder.Lines.Count

        ' The merged list is attached to a clone, so the caller's Lines stay unmerged for the BOM
        ' loop and the return value.
        FakeWorkOrder = CType(ProductionWorkOrder.DeepClone, ProductionWorkOrder)

        For Each Line As ProductionWorkOrderLine In ProductionWorkOrder.Lines

            If Not RetVal.Any(Function(l) l.SaleOrderLine.Id = Line.SaleOrderLine.Id) Then

                ' A clone is stored, so the summing below never changes the caller's line objects.
                RetVal.Add(Line.DeepClone)

            Else

                Dim CurrentLine As ProductionWorkOrderLine = RetVal.FirstOrDefault(Function(l) l.SaleOrderLine.Id = Line.SaleOrderLine.Id)
                CurrentLine.BoxesToProduce += Line.BoxesToProduce
                CurrentLine.BoxesProduced += Line.BoxesProduced

            End If

        Next

        FakeWorkOrder.Lines = RetVal

        ' SaveProductionWorkOrderLines sets Id on each merged line and returns that list, so
        ' RetVal now carries the saved line ids.
        RetVal = SaveProductionWorkOrderLines(FakeWorkOrder, Command)

        ' Every BOM row of the work order is removed first, so only lines with a positive
        ' ProgrammingId get rows again in the loop below.
        Command.CommandText = "DELETE FROM [tblProductionWorkOrderBoms] WHERE [WorkOrderId] = " + ProductionWorkOrder.Id.ToString
        Command.ExecuteNonQuery()

        For Each OrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
            If (OrderLine.ProgrammingId > 0) Then
                ' A saved line is matched by the sale order line only, since lines sharing a sale
                ' order line were merged into one saved line. A merged line keeps the
                ' ProgrammingId of the first line in its group.
                OrderLine.Id = RetVal.FirstOrDefault(Function(x)
                                                         Return x.SaleOrderLine.Id = OrderLine.SaleOrderLine.Id
                                                     End Function).Id

                Command.CommandType = CommandType.Text
                ' Each call passes the original line's own box counts, not the merged sums,
                ' together with the shared saved line id.
                Command.CommandText = "exec SaveProductionWorkOrderBoms " + FormatSQLString(ProductionWorkOrder.Id) + "," + FormatSQLString(OrderLine.Id) + "," _
                                + FormatSQLString(OrderLine.SaleOrderLine.Id) + "," + FormatSQLString(OrderLine.BomLineId) + "," _
                                + FormatSQLString(OrderLine.BoxesToProduce) + "," + FormatSQLString(OrderLine.BoxesProduced) + "," _
                                + FormatSQLString(OrderLine.ProgrammingId) + "," + FormatSQLString(OrderLine.Length) + "," _
                                + FormatSQLString(OrderLine.BaseProductionPieceRate) + "," _
                                + FormatSQLString(OrderLine.ProductionPieceRate) + ";"
                Command.ExecuteNonQuery()
            End If
        Next

        ' Runs only after the lines and BOM rows of this order have been written on the same
        ' Command.
        Command.CommandText = "MRPReserveBoxesForPartialization"
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.AddWithValue("@workOrderId", ProductionWorkOrder.Id)
        Command.ExecuteNonQuery()
        ' Clearing the parameter and returning to text mode leaves the shared Command ready for
        ' the caller's plain SQL statements.
        Command.Parameters.Clear()

        Command.CommandType = CommandType.Text

        ' Returns the caller's unmerged lines; only those with a positive ProgrammingId received a
        ' saved Id above.
        Return ProductionWorkOrder.Lines

    End Function

    ''' <summary>
    ''' Inserts or updates each line, adjusting its box reservations, and finally deletes this
    ''' order's stored lines whose sale order line is not in the list.
    ''' </summary>
    Public Function SaveProductionWorkOrderLines(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlClient.SqlCommand) As List(Of ProductionWorkOrderLine)

        Dim Line As ProductionWorkOrderLine
        Dim NewId As Integer

        Dim OrderLineIds As String
        Dim SQLText As String

        Dim CurrentUserName As String
        Dim CurrentOrderLineId As Integer

        CurrentUserName = ProductionWorkOrder.CreatedBy

        For Each Line In ProductionWorkOrder.Lines

            ' An Id of -1 marks a line that has no stored row yet.
            If Line.Id = -1 Then

                NewId = CInt(GetNextID("tblProductionWorkOrderLines", "ProductionWorkOrderLineId", Command))

                SQLText = " INSERT INTO tblProductionWorkOrderLines "
                SQLText += " (ProductionWorkOrderLineId, ProductionWorkOrderId, OrderLineId, BoxesToProduce, BoxesProduced, " _
                         + " MinutesWorked, Length, BaseProductionPieceRate, PaymentAmount, ProductionPieceRate) "
                SQLText += " VALUES ("
                SQLText += NewId.ToString + ","
                SQLText += ProductionWorkOrder.Id.ToString + ","
                SQLText += Line.SaleOrderLine.Id.ToString + ","
                SQLText += Line.BoxesToProduce.ToString + ","
                SQLText += Line.BoxesProduced.ToString + ","
                SQLText += FormatSQLString(Line.MinutesWorked) + ","
                SQLText += FormatSQLString(Line.Length) + ","
                SQLText += FormatSQLString(Line.BaseProductionPieceRate) + ","
                SQLText += FormatSQLString(Line.PaymentAmount) + ","
                SQLText += FormatSQLString(Line.ProductionPieceRate) + ")"

                ' The new id is set before the reservation call, so the reserved boxes carry this
                ' line's id; the call runs before the INSERT itself is executed.
                Line.Id = NewId
                InsertFinalProductInventoryBoxesReserving(Line, CurrentUserName, Command)

                ' Sale order line ids are collected here for the closing DELETE.
                OrderLineIds += Line.SaleOrderLine.Id.ToString + ","

                Command.CommandText = SQLText
                Command.ExecuteNonQuery()

                Line.Id = NewId

            Else

                ' Reservations are adjusted first, comparing the count from
                ' GetBoxesToProduceByProductionWorkorderLine with the new BoxesToProduce; the
                ' UPDATE then leaves BoxesProduced and MinutesWorked as stored.
                UpdateFinalProductInventoryBoxesReserving(Line, CurrentUserName, Command)

                SQLText = " UPDATE tblProductionWorkOrderLines SET "
                SQLText += " BoxesToProduce = " + Line.BoxesToProduce.ToString + ","
                SQLText += " Length = " + FormatSQLString(Line.Length) + ","
                SQLText += " BaseProductionPieceRate = " + FormatSQLString(Line.BaseProductionPieceRate) + ","
                SQLText += " PaymentAmount = " + FormatSQLString(Line.PaymentAmount) + ","
                SQLText += " ProductionPieceRate = " + FormatSQLString(Line.ProductionPieceRate)
                SQLText += " WHERE ProductionWorkOrderLineId = " + Line.Id.ToString + " AND ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString

                OrderLineIds += Line.SaleOrderLine.Id.ToString + ","

                Command.CommandText = SQLText
                Command.ExecuteNonQuery()

            End If

        Next

        ' With no lines nothing is deleted, so an empty list leaves the stored lines untouched.
        If ProductionWorkOrder.Lines.Count > 0 Then

            ' Drops the trailing comma, for example "10,11," becomes "10,11".
            OrderLineIds = OrderLineIds.Remove(OrderLineIds.Length - 1, 1)

            ' Rows are matched by sale order line id, not by line id, so a stored line survives
            ' whenever any listed line shares its sale order line.
            SQLText = " DELETE tblProductionWorkOrderLines WHERE OrderLineId NOT IN (" + OrderLineIds + ") AND ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString
            Command.CommandText = SQLText
            Command.ExecuteNonQuery()

        End If

        Return ProductionWorkOrder.Lines

    End Function

    ''' <summary>
    ''' Grows or shrinks a line's box reservations to match its BoxesToProduce, taking new box ids
    ''' from the inventory settings counter.
    ''' </summary>
    Public Sub UpdateFinalProductInventoryBoxesReserving(ByRef ProductionWorkOrderLine As ProductionWorkOrderLine, ByVal CreatedBy As String, ByRef Command As SqlClient.SqlCommand)
        Dim lInvetoryDBManager As New DBManagerSales(ConnString)

        Dim SQLText As String = ""
        Dim BoxesToReserve As Integer
        Dim MaxBoxId As Integer

        Dim BoxesToProduceRemoved As Integer = 0
        Dim BoxesToProduce As Integer

        Dim BoxesPending As Integer
        Dim BoxesAssigned As Integer

        Dim TotalPrintedBoxes As Integer

        Dim ThinSaleOrder As ThinSaleOrder = lInvetoryDBManager.GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId)
        Dim StoresTable As DataTable
        Dim CustomerId As Nullable(Of Integer)

        Dim SubLinesTable As DataTable

        Dim MaxBoxIdRow As DataRow
        Dim MaxBoxIdDBMAnager As New DBManagerSettings(ConnString)

        BoxesToReserve = GetBoxesToProduceByProductionWorkorderLine(ProductionWorkOrderLine.Id, Command)

        ' When the counts already match, no reservation is added or removed.
        If Not BoxesToReserve = ProductionWorkOrderLine.BoxesToProduce Then

            TotalPrintedBoxes = GetTotalBoxesPrinted(ProductionWorkOrderLine.Id, Command)

            ' Worked example: 10 reserved and a new count of 14 gives 4 boxes to add; a new count
            ' of 7 goes to the removal branch.
            BoxesToProduce = ProductionWorkOrderLine.BoxesToProduce - BoxesToReserve

            If BoxesToProduce > 0 Then

                If ThinSaleOrder.LabelPrintingMode = LabelPrintingMode.EachStoreIndependent Then
                    ' StoresTable is loaded only in this mode; otherwise it stays Nothing when
                    ' passed to the save call.
                    StoresTable = GetStoresToAssignInventoryBoxes(ProductionWorkOrderLine.SaleOrderLine.Id, Command)
                End If

                MaxBoxIdRow = MaxBoxIdDBMAnager.GetInventorySettings(Command)

                ' The setting holds the last id used, so one is added to get the first free id.
                MaxBoxId = CInt(MaxBoxIdRow.Item("FinalProductInventoryBoxId"))
                MaxBoxId += 1

                SubLinesTable = GetOrderLineSubLinesbyOrderIdAndLineId(ProductionWorkOrderLine.SaleOrderLine.Id)

                ' Nothing else in this loop changes BoxesToProduce or MaxBoxId, so the loop ends
                ' and ids advance only through SaveInsertFinalProductInventoryBoxesReserving.
                While BoxesToProduce > 0

                    If ThinSaleOrder.LabelPrintingMode = LabelPrintingMode.EachStoreIndependent Then
                        ' Picks the lowest CustomerId that still has pending boxes.
                        CustomerId = CInt(StoresTable.Compute("MIN(CustomerId)", "PendingBoxes > 0"))
                    Else
                        CustomerId = Nothing
                    End If

                    If SubLinesTable.Rows.Count > 0 Then

                        ' BoxesToProduceRemoved is never changed, so row 0 is always the current
                        ' sub line; once drained it is deleted and the next row moves to index 0.
                        BoxesPending = SubLinesTable.Rows(BoxesToProduceRemoved)("BoxesPending")

                        For i As Integer = 1 To BoxesPending

                            If BoxesToProduce = 0 Then
                                Exit For
                            End If

                            SaveInsertFinalProductInventoryBoxesReserving(StoresTable, Command, ThinSaleOrder, BoxesToProduce,
                                                                            MaxBoxId, CInt(ProductionWorkOrderLine.Id.ToString),
                                                                            CreatedBy, CustomerId, CType(SubLinesTable.Rows(BoxesToProduceRemoved)("OrderSubLineId"), Integer?))

                            ' The pending count goes down only in the in-memory table, tracking
                            ' how many boxes this sub line still needs.
                            SubLinesTable.Rows(BoxesToProduceRemoved)("BoxesPending") -= 1

                        Next

                        BoxesPending = SubLinesTable.Rows(BoxesToProduceRemoved)("BoxesPending")

                        If BoxesPending = 0 Then
                            SubLinesTable.Rows(BoxesToProduceRemoved).Delete()
                            ' AcceptChanges removes the deleted row for good, so index 0 then
                            ' refers to the next sub line.
                            SubLinesTable.AcceptChanges()
                        End If

                    Else

                        ' With no sub lines, boxes are reserved without an OrderSubLineId.
                        SaveInsertFinalProductInventoryBoxesReserving(StoresTable, Command, ThinSaleOrder, BoxesToProduce,
                                                                        MaxBoxId, CInt(ProductionWorkOrderLine.Id.ToString),
                                                                        CreatedBy, CustomerId, Nothing)

                    End If

                End While

                ' Steps back from the next free id to the last id handed out, which is stored back
                ' as the counter.
                MaxBoxId -= 1

                SQLText = " UPDATE [Settings.Inventory] SET FinalProductInventoryBoxId = " + MaxBoxId.ToString + " WHERE Id = 0"
                Command.CommandText = SQLText
                Command.ExecuteNonQuery()

            Else
                'Remove boxes

                BoxesToProduce = BoxesToReserve - ProductionWorkOrderLine.BoxesToProduce

                ' Example: 10 reserved and a new count of 7 with 5 printed removes 3 unprinted
                ' boxes; a new count of 4 with 5 printed throws.
                If TotalPrintedBoxes > 0 Then

                    If ProductionWorkOrderLine.BoxesToProduce < TotalPrintedBoxes Then
                        Throw New Exception("Some boxes were already printed")
                    End If

                    SQLText = " DELETE FROM tblFinalProductInventoryBoxesReserving "
                    SQLText += " WHERE BoxId IN (SELECT TOP " + BoxesToProduce.ToString + " BoxId FROM tblFinalProductInventoryBoxesReserving AS tblFinalProductInventoryBoxesReserving_2 WHERE "
                    SQLText += " tblFinalProductInventoryBoxesReserving_2.WorkOrderLineId = " + ProductionWorkOrderLine.Id.ToString + " AND tblFinalProductInventoryBoxesReserving_2.DatePrinted IS  NULL )"
                    Command.CommandText = SQLText
                    Command.ExecuteNonQuery()

                Else
                    ' With nothing printed, any of the line's reservations may be removed.
                    SQLText = " DELETE FROM tblFinalProductInventoryBoxesReserving "
                    SQLText += " WHERE BoxId IN (SELECT TOP " + BoxesToProduce.ToString + " BoxId FROM tblFinalProductInventoryBoxesReserving AS tblFinalProductInventoryBoxesReserving_2 WHERE "
                    SQLText += " tblFinalProductInventoryBoxesReserving_2.WorkOrderLineId = " + ProductionWorkOrderLine.Id.ToString + ")"
                    Command.CommandText = SQLText
                    Command.ExecuteNonQuery()

                End If

            End If
        End If

    End Sub


End Class
