' Saves and recalculates sales-order adjustments, running every statement through the SqlCommand
' the caller passes in, so all of them share its connection and any transaction on it.
' SaveOrderAdjustments inserts the order-level adjustment rows and writes their new ids back onto
' the objects. FillOrderLinesAdjustments rebuilds each line's adjustment list and picks a
' calculator from the provider type stored for each adjustment's application mode. It then calls
' SaveOrderLineAdjustments, which inserts the new line rows and rolls their amounts up into the
' order rows. Parameters added to the shared command are removed afterwards, so later statements
' on it see no leftover names.
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Partial Public Class DBManagerSales

    Inherits DBManagerCommon

    ''' <summary>
    ''' Both ids are integers joined into the SQL text. The row count from ExecuteNonQuery is
    ''' ignored, so an unknown LineId changes nothing and raises no error.
    ''' </summary>
    Public Sub UpdateRecipeId(ByVal OrderLineId As Integer, ByVal NewRecipeId As Integer, ByRef Command As SqlCommand)

        Try
            Dim Cmd As String = " UPDATE tblOrderLines SET RecipeId = " & NewRecipeId.ToString
            Cmd &= " WHERE LineId =" & OrderLineId.ToString

            Command.CommandText = Cmd

            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Sets the reference only when no order already uses it. Any failure, including SQL errors and
    ''' the duplicate case, leaves as an ArgumentException that carries just the original message.
    ''' </summary>
    Private Sub UpdateOrderReference(ByVal OrderReference As String, ByVal OrderId As Integer, ByVal Command As  _
    SqlClient.SqlCommand)
        Dim ReferenceParameter As SqlParameter = Nothing
        Try
            ' A Nothing reference is sent as DBNull; with SQL Server's default null comparison "=
            ' NULL" matches no rows, so the count is 0 and the update goes ahead.
            ReferenceParameter = Command.Parameters.AddWithValue("@OrderReference", If(CObj(OrderReference), DBNull.Value))

            Dim Cmd As String = " SELECT COUNT(OrderReference) AS OrderReference FROM tblOrders WHERE OrderReference = @OrderReference"

            'Ver si los reference existe en la DB
            Command.CommandText = Cmd

            Dim Cuenta As Integer = CInt(Command.ExecuteScalar())

            If Cuenta = 0 Then
                Try
                    Cmd = " UPDATE tblOrders SET OrderReference = @OrderReference"
                    Cmd &= " WHERE OrderId =" & OrderId.ToString

                    Command.CommandText = Cmd

                    Command.ExecuteNonQuery()

                Catch ex As Exception
                    Throw ex
                End Try
            Else
                ' This is thrown inside the outer Try, so the handler below catches it and wraps
                ' it again with the same text.
                Throw New ArgumentException("Order Reference: " & OrderReference & " Already Exists ")
            End If

        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        Finally
            ' ReferenceParameter is still Nothing if AddWithValue itself failed, and then there is
            ' nothing to remove.
            If ReferenceParameter IsNot Nothing Then
                Command.Parameters.Remove(ReferenceParameter)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Persiste los adjustments del pedido.
    ''' </summary>
    Public Function SaveOrderAdjustments(ByVal SaleOrder As SaleOrder, ByRef Command As SqlClient.SqlCommand)
        Try
            Dim Cmd As String
            ' Each adjustment gets its id from GetNextID on the same command, and the id is stored
            ' on the object. FillOrderLinesAdjustments later links line rows through that
            ' Adjustment.Id. An empty Adjustments list inserts nothing.
            For Each adjustment As OrderAdjustment In SaleOrder.Adjustments

                adjustment.Id = GetNextID("tblOrdersAdjustments", "OrderAdjustmentId", Command)

                Cmd = "INSERT INTO tblOrdersAdjustments "
                Cmd &= "(OrderAdjustmentId, OrderId, AdjustmentTypeId, AdjustmentName, AdjustmentApplicationModeId, Value, "
                Cmd &= " Amount) VALUES ("
                Cmd &= adjustment.Id.ToString
                Cmd &= "," & SaleOrder.Id.ToString
                Cmd += "," + FormatSQLString(adjustment.AdjustmentType.Id)
                ' Only the name goes in as a parameter; the ids, mode, value and amount are placed
                ' in the text through FormatSQLString.
                Cmd += ",@AdjustmentName"
                Cmd += "," + FormatSQLString(adjustment.AdjustmentType.ApplicationMode)
                Cmd += "," + FormatSQLString(adjustment.Value)
                Cmd += "," + FormatSQLString(adjustment.Amount)
                Cmd &= ")"

                ' The parameter is added on every pass and removed in Finally, so the command
                ' never holds two @AdjustmentName entries when the next adjustment is inserted.
                Dim NameParameter As SqlParameter = Command.Parameters.AddWithValue("@AdjustmentName", If(CObj(adjustment.AdjustmentType.Name), DBNull.Value))
                Try
                    Command.CommandText = Cmd
                    Command.ExecuteNonQuery()
                Finally
                    Command.Parameters.Remove(NameParameter)
                End Try
            Next

        Catch ex As Exception
            Throw ex
        End Try

        Return SaleOrder
    End Function
    ''' <summary>
    ''' Recupera los adjustment del pedido y los aplica a la Line
    ''' Realiza el calculo y lo devuelve
    ''' </summary>
    Public Function FillOrderLinesAdjustments(ByVal SaleOrder As SaleOrder, ByRef Command As SqlClient.SqlCommand) As SaleOrder
        ' This instance is used only to look up the provider type, and the lookup still runs on
        ' the caller's Command.
        Dim oCommon As New DBManagerCommon(Me.ConnString)

        ' The four calculators are created once and reused for every line and adjustment.
        Dim AdjustmentBase As IAdjustmentCalculator = New BaseAdjustmentCalculator
        Dim AdjustmentNetValue As IAdjustmentCalculator = New INetValueCalculate
        Dim AdjustmentPer As IAdjustmentCalculator = New IPercentageCalculate
        Dim AdjustmentPerOder As IAdjustmentCalculator = New IPerOrderCalculate

        Dim TotalAmount As Decimal

        Dim ApplicationModeName As String = String.Empty
        Dim AdjustmentProviderType As New AdjustmentModeProviderType
        For Each Line As SaleOrderLine In SaleOrder.Lines
            Line.OrderLineAdjustments.Clear()
        Next
        For Each Adjustment As OrderAdjustment In SaleOrder.Adjustments
            ' An application mode id with no matching enum value yields an empty string, and that
            ' empty name is passed to the provider lookup.
            ApplicationModeName = GetApplicationModeName(Adjustment.AdjustmentType.ApplicationMode)

            AdjustmentProviderType = oCommon.GetAdjustmentModeProviderType(ApplicationModeName, Command)

            'tambien hay que llenar el objeto OrderLineAdjusments
            'por cada line relacionar el adjustment
            For Each Line As SaleOrderLine In SaleOrder.Lines

                Dim LineAdjustment As New JalriNo.Common.BusinessEntities.OrderLineAdjustment
                ' -1 marks the entry as unsaved; SaveOrderLineAdjustments inserts only entries
                ' still holding -1.
                LineAdjustment.Id = -1
                LineAdjustment.LineId = Line.Id
                LineAdjustment.AdjustmentId = Adjustment.Id

                ' Amount is reset to the plain subtotal before each adjustment, so every
                ' calculator starts from it and not from an earlier adjustment's result. For
                ' example, Pack 10, Boxes 4 and Price 0.5 give 20.
                Line.Amount = (Line.Pack * Line.Boxes) * Line.Price 'asignamos el subtotal a la line

                'Con esto inhabilitamos el total amount del AdjustmentType
                'cada uno de los adjustments deberia ser unico en el pedido para un ApplicationMode
                'Lo importante es q el amount caluculado lo tome la line del pedido
                Line.OrderLineAdjustments.Add(LineAdjustment)

                ' A new object is made for each line, so values set for one line or branch cannot
                ' carry over to the next.
                Dim AdjustmentTypeCalculating As New JalriNo.General.BusinessEntities.AdjustmentType

                'Caso general se calcula el adjustment por Unidad y se asigna el amount a la Line del sale
                'Caso Special se refiere al pais USA que se usan dos adjustment Por Line y Por Order el totalamount es el total
                'del pedido y la profiteMargin value es el value del adjsutment por Line
                If AdjustmentProviderType.ApplicationModeProviderType = _
                    "JalriNo.Common.BaseAdjustmentCalculator, JalriNo.Common.BusinessEntities" Then

                    'Calcula el adjustment por cada Unidad que ingreso en el motivo Per Origin
                    AdjustmentTypeCalculating.ApplicationModeName = ApplicationModeName
                    AdjustmentTypeCalculating.Value = Adjustment.Value
                    ' The base calculator is given a total of 0, and no order total is fetched for
                    ' it.
                    AdjustmentTypeCalculating.TotalAmount = 0

                    'SL el subtotal del product Sl el resultado de la operacion Sl * Value
                    Line = AdjustmentBase.Calculate(Line, AdjustmentTypeCalculating)

                ElseIf AdjustmentProviderType.ApplicationModeProviderType = _
                               "JalriNo.Common.INetValueCalculate, JalriNo.Common.BusinessEntities" Then

                    'Suma el adjustment al Subtotal sin tener el cuenta las Unidades
                    AdjustmentTypeCalculating.ApplicationModeName = ApplicationModeName
                    AdjustmentTypeCalculating.Value = Adjustment.Value

                    'Nota: Solo se usa si aplica
                    TotalAmount = GetOrderTotalAmount(SaleOrder.Id, Command)
                    ' The order total is fetched again for every line of every adjustment, even
                    ' though SaleOrder.Id does not change inside the loop.
                    AdjustmentTypeCalculating.TotalAmount = TotalAmount
                    Line = AdjustmentNetValue.Calculate(Line, _
                                                            AdjustmentTypeCalculating)

                ElseIf AdjustmentProviderType.ApplicationModeProviderType = _
                                 "JalriNo.Common.IPercentageCalculate, JalriNo.Common.BusinessEntities" Then
                    'Calcula el adjustment de tipo % del Subtotal 

                    AdjustmentTypeCalculating.ApplicationModeName = ApplicationModeName
                    AdjustmentTypeCalculating.Value = Adjustment.Value

                    ' Same per-line fetch of the order total as in the net-value branch.
                    TotalAmount = GetOrderTotalAmount(SaleOrder.Id, Command)
                    AdjustmentTypeCalculating.TotalAmount = TotalAmount

                    Line = AdjustmentPer.Calculate(Line, _
                                                       AdjustmentTypeCalculating)

                ElseIf AdjustmentProviderType.ApplicationModeProviderType = _
                                   "JalriNo.Common.IPerOrderCalculate, JalriNo.Common.BusinessEntities" Then
                    'Calcula el adjustment de tipo PerOrder en el caso de USA profiteMargin
                    AdjustmentTypeCalculating.ApplicationModeName = ApplicationModeName
                    AdjustmentTypeCalculating.Value = Adjustment.Value

                    ' Same per-line fetch of the order total, here for the per-order calculator.
                    TotalAmount = GetOrderTotalAmount(SaleOrder.Id, Command)
                    AdjustmentTypeCalculating.TotalAmount = TotalAmount

                    Line = AdjustmentPerOder.Calculate(Line, _
                                                           AdjustmentTypeCalculating)
                End If
            Next
        Next

        ' Saving waits until every line holds an entry for every adjustment.
        SaleOrder = Me.SaveOrderLineAdjustments(SaleOrder, Command)

        Return SaleOrder
    End Function

    ''' <summary>
    ''' Each line goes through two passes: first its unsaved entries are inserted, then the
    ''' order-level amounts those entries point to are updated.
    ''' </summary>
    Public Function SaveOrderLineAdjustments(ByVal SaleOrder As SaleOrder, ByRef Command As System.Data.SqlClient.SqlCommand) As SaleOrder
        Try
            For Each Line As SaleOrderLine In SaleOrder.Lines
                For Each OrderLineAdjustment As OrderLineAdjustment In Line.OrderLineAdjustments
                    ' Entries that already have a real id are skipped, so they are not inserted
                    ' twice.
                    If OrderLineAdjustment.Id = -1 Then
                        Dim NextId As Long = GetNextID("tblOrderLinesAdjustments", "OrderLineAdjustmentId", Command)
                        Dim Cmd As String = "INSERT INTO tblOrderLinesAdjustments (OrderLineAdjustmentId, OrderLineId, OrderAdjustmentId, Amount"
                        Cmd &= ") VALUES ("
                        Cmd &= NextId.ToString & ","
                        Cmd &= OrderLineAdjustment.LineId.ToString & ","
                        Cmd &= OrderLineAdjustment.AdjustmentId.ToString & ","
                        ' InvariantCulture always writes the decimal point as ".", so 12.5 stays
                        ' "12.5" and never becomes "12,5", which would add a comma inside the
                        ' VALUES list.
                        Cmd &= OrderLineAdjustment.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

                        Command.CommandText = Cmd
                        Command.ExecuteNonQuery()
                    End If
                Next

                'Actualizar el amount del Adjustment
                'Ahora usaremos un amount para sumar
                For Each OrderLineAdjustment As OrderLineAdjustment In Line.OrderLineAdjustments
                    ' The order row's Amount is replaced by the sum over all line rows of that
                    ' adjustment in the table. It runs once per entry, so an adjustment shared by
                    ' several lines is recomputed each time with the same result. If no line rows
                    ' exist, SUM yields NULL.
                    Command.CommandText = " UPDATE tblOrdersAdjustments SET Amount = (SELECT SUM(Amount) FROM tblOrderLinesAdjustments "
                    Command.CommandText &= " WHERE OrderAdjustmentId = " & OrderLineAdjustment.AdjustmentId.ToString & ")"
                    Command.CommandText &= " WHERE OrderId = " & SaleOrder.Id.ToString & " AND OrderAdjustmentId = " & OrderLineAdjustment.AdjustmentId.ToString
                    Command.ExecuteNonQuery()
                Next
            Next
        Catch ex As Exception
            Throw ex
        End Try

        Return SaleOrder
    End Function

    ''' <summary>
    ''' Each id is compared with the enum values and returns that value's name. An id matching none
    ''' of the seven gives an empty string.
    ''' </summary>
    Public Function GetApplicationModeName(ByVal ApplicationModeId As Integer) As String
        Dim ApplicationModeName As String = String.Empty

        If ApplicationModeId = ApplicationMode.PerOrigin Then
            ApplicationModeName = ApplicationMode.PerOrigin.ToString
        ElseIf ApplicationModeId = ApplicationMode.PerUnit Then
            ApplicationModeName = ApplicationMode.PerUnit.ToString
        ElseIf ApplicationModeId = ApplicationMode.PerQuantity Then
            ApplicationModeName = ApplicationMode.PerQuantity.ToString
        ElseIf ApplicationModeId = ApplicationMode.PerLine Then
            ApplicationModeName = ApplicationMode.PerLine.ToString
        ElseIf ApplicationModeId = ApplicationMode.PerOrder Then
            ApplicationModeName = ApplicationMode.PerOrder.ToString
        ElseIf ApplicationModeId = ApplicationMode.PerBox Then
            ApplicationModeName = ApplicationMode.PerBox.ToString
        ElseIf ApplicationModeId = ApplicationMode.Percentage Then
            ApplicationModeName = ApplicationMode.Percentage.ToString
        End If

        Return ApplicationModeName
    End Function

    '/**** FIN ORDER LINE ADJUSTMENT **/


    Public Function SaveSaleOrderLine(ByVal SaleOrderId As Integer, ByVal SaleOrderLine As SaleOrderLine, ByVal Command As SqlClient.SqlCommand) As SaleOrderLine

        ' The line is deep-cloned first, so the insert or update works on a copy and the caller's
        ' object stays as it was; the copy is what is returned.
        SaleOrderLine = SaleOrderLine.DeepClone

        ' -1 marks a line not yet stored and sends it to the insert; any other id goes to the
        ' update.
        If SaleOrderLine.Id = -1 Then
            SaleOrderLine = Me.InsertSaleOrderLine(SaleOrderId, SaleOrderLine, Command)
        Else
            SaleOrderLine = Me.UpdateSaleOrderLine(SaleOrderId, SaleOrderLine, Command)
        End If

        Return SaleOrderLine
    End Function



End Class
