' Stores and reads purchase-order adjustments, and looks up the order totals, box counts and
' flower costs used alongside them. Order-level adjustments for both flower and product orders go
' into tblFlowerOrdersAdjustments, keyed by FlowerOrderId. Line-level adjustments go into separate
' flower and product line tables. The save and total methods run on a SqlCommand the caller
' supplies and leave its parameter list empty when they finish. The readers and lookups without a
' Command open and dispose their own connection from ConnString. Keys for new rows come from
' GetNextID, which is handed the caller's Command.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' For each line of the order, inserts that line's adjustments. The same order instance is
    ''' returned; this method does not change the adjustment objects.
    ''' </summary>
    Public Function SaveFlowerOrderLineAdjustments(ByVal FlowerPurchaseOrder As BusinessEntities.FlowerPurchaseOrder, ByRef Command As SqlCommand) As BusinessEntities.FlowerPurchaseOrder
        Dim Line As New FlowerOrderShipmentLine, Adjustment As New OrderLineAdjustment, SQL As String, NewId As Long
        Dim LineAdjustment As New PurchaseOrderLineAdjustment

        For Each POLine As BusinessEntities.PurchaseOrderLine In FlowerPurchaseOrder.Lines
            For Each Adjustment In POLine.OrderLineAdjustments
                ' An Id of -1 marks an adjustment that has not been stored yet; adjustments with
                ' any other Id are left alone.
                If Adjustment.Id = -1 Then
                    ' GetNextID receives the caller's Command, so the key lookup and the insert
                    ' both go through that command's connection.
                    NewId = GetNextID("tblFlowerOrderLinesAdjustments", "FlowerOrderLineAdjustmentId", Command)
                    SQL = "INSERT INTO tblFlowerOrderLinesAdjustments (FlowerOrderLineAdjustmentId, POLineId, FlowerOrderAdjustmentId, Amount"
                    SQL &= ") VALUES ("
                    SQL &= NewId.ToString & ","
                    SQL &= Adjustment.LineId.ToString & ","
                    SQL &= Adjustment.AdjustmentId.ToString & ","
                    SQL &= Adjustment.Amount.ToString & ")"
                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()
                End If
            Next
        Next

        Return FlowerPurchaseOrder
    End Function

    ''' <summary>
    ''' Follows the same steps as SaveFlowerOrderLineAdjustments but writes to
    ''' tblProductOrderLinesAdjustments. The adjustment reference still goes in the
    ''' FlowerOrderAdjustmentId column, and nothing is returned.
    ''' </summary>
    Public Sub SaveProductOrderLineAdjustments(ByVal ProductPurchaseOrder As BusinessEntities.ProductPurchaseOrder, ByRef Command As SqlCommand)
        Dim Line As New FlowerOrderShipmentLine, Adjustment As New OrderLineAdjustment, SQL As String, NewId As Long
        Dim LineAdjustment As New PurchaseOrderLineAdjustment

        For Each POLine As BusinessEntities.PurchaseOrderLine In ProductPurchaseOrder.Lines
            For Each Adjustment In POLine.OrderLineAdjustments
                If Adjustment.Id = -1 Then
                    NewId = GetNextID("tblProductOrderLinesAdjustments", "ProductOrderLineAdjustmentId", Command)
                    SQL = "INSERT INTO tblProductOrderLinesAdjustments (ProductOrderLineAdjustmentId, POLineId, FlowerOrderAdjustmentId, Amount"
                    SQL &= ") VALUES ("
                    SQL &= NewId.ToString & ","
                    SQL &= Adjustment.LineId.ToString & ","
                    SQL &= Adjustment.AdjustmentId.ToString & ","
                    SQL &= Adjustment.Amount.ToString & ")"
                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Inserts every order-level adjustment, whatever its current Id. Each one gets a fresh key
    ''' from GetNextID, and that key is written back onto the object so the caller sees it. Product
    ''' orders share tblFlowerOrdersAdjustments with flower orders.
    ''' </summary>
    Public Function SaveProductOrderAdjustments(ByVal InsertedProductPurchaseOrder As ProductPurchaseOrder, ByRef Command As SqlCommand) As ProductPurchaseOrder

        Dim SQL As String

        ' -------------------------------------- SAVES THE PURCHASE ADJUSTMENTS
        Try
            ' If an insert throws, the loop stops at that adjustment. The order is still returned,
            ' and only the adjustments handled before the failure carry new Ids.
            For Each Adjustment As FlowerOrderAdjustment In InsertedProductPurchaseOrder.Adjustments
                Adjustment.Id = GetNextID("tblFlowerOrdersAdjustments", "FlowerOrderAdjustmentId", Command)
                SQL = "INSERT INTO tblFlowerOrdersAdjustments "
                SQL &= "(FlowerOrderAdjustmentId, FlowerOrderId, AdjustmentTypeId, AdjustmentName, AdjustmentApplicationModeId, Value, "
                SQL &= " Amount) VALUES ("
                SQL &= Adjustment.Id.ToString
                SQL &= "," & InsertedProductPurchaseOrder.Id.ToString
                ' The two keys are concatenated into the text, while the type, name, mode, value
                ' and amount are bound as parameters by AddAdjustmentParameters.
                SQL += ", @AdjustmentTypeId, @AdjustmentName, @AdjustmentApplicationModeId, @Value, @Amount"
                SQL += ")"

                Command.CommandText = SQL
                AddAdjustmentParameters(Command, Adjustment)
                Command.ExecuteNonQuery()
                ' Clearing after each execute lets the next iteration add the same parameter names
                ' again. It also hands the shared command back to the caller with no leftover
                ' parameters.
                Command.Parameters.Clear()
            Next
        Catch ex As Exception

        End Try

        Return InsertedProductPurchaseOrder
    End Function

    ''' <summary>
    ''' Same steps as SaveProductOrderAdjustments, including writing the new key back onto each
    ''' adjustment, but for a flower order.
    ''' </summary>
    Public Function SaveFlowerOrderAdjustments(ByVal InsertedFlowerPurchaseOrder As FlowerPurchaseOrder, ByRef Command As SqlCommand) As FlowerPurchaseOrder
        Dim SQL As String
        ' -------------------------------------- SAVES THE PURCHASE ADJUSTMENTS
        Try
            For Each Adjustment As FlowerOrderAdjustment In InsertedFlowerPurchaseOrder.Adjustments
                Adjustment.Id = GetNextID("tblFlowerOrdersAdjustments", "FlowerOrderAdjustmentId", Command)
                SQL = "INSERT INTO tblFlowerOrdersAdjustments "
                SQL &= "(FlowerOrderAdjustmentId, FlowerOrderId, AdjustmentTypeId, AdjustmentName, AdjustmentApplicationModeId, Value, "
                SQL &= " Amount) VALUES ("
                SQL &= Adjustment.Id.ToString
                SQL &= "," & InsertedFlowerPurchaseOrder.Id.ToString
                SQL += ", @AdjustmentTypeId, @AdjustmentName, @AdjustmentApplicationModeId, @Value, @Amount"
                SQL += ")"

                Command.CommandText = SQL
                AddAdjustmentParameters(Command, Adjustment)
                Command.ExecuteNonQuery()
                Command.Parameters.Clear()
            Next
        Catch ex As Exception

        End Try

        Return InsertedFlowerPurchaseOrder
    End Function

    ''' <summary>
    ''' Clears the command first so that parameters left on the shared command cannot clash with
    ''' these five names.
    ''' </summary>
    Private Sub AddAdjustmentParameters(ByVal Command As SqlCommand, ByVal Adjustment As FlowerOrderAdjustment)
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@AdjustmentTypeId", Adjustment.AdjustmentType.Id)
        ' CObj plus If maps a Nothing name to DBNull.Value, so the column receives SQL NULL
        ' instead of an unset parameter.
        Command.Parameters.AddWithValue("@AdjustmentName", If(CObj(Adjustment.AdjustmentType.Name), DBNull.Value))
        Command.Parameters.AddWithValue("@AdjustmentApplicationModeId", Adjustment.AdjustmentType.ApplicationMode)
        Command.Parameters.AddWithValue("@Value", Adjustment.Value)
        Command.Parameters.AddWithValue("@Amount", Adjustment.Amount)
    End Sub


    ''' <summary>
    ''' Turns a stored mode number into the name of the matching ApplicationMode member. For
    ''' example, the value of APPLY_TOPO gives the text "APPLY_TOPO". A number that matches none of
    ''' the seven cases falls out of the Select and the function returns Nothing.
    ''' </summary>
    Function GetApplicationModeName(ByVal ApplicationModeId As Integer) As String
        Select Case ApplicationModeId
            Case ApplicationMode.APPLY_INSHIPMENTLINE
                Return ApplicationMode.APPLY_INSHIPMENTLINE.ToString
            Case ApplicationMode.APPLY_TOALLBOX
                Return ApplicationMode.APPLY_TOALLBOX.ToString
            Case ApplicationMode.APPLY_TOALLFARMLINES
                Return ApplicationMode.APPLY_TOALLFARMLINES.ToString
            Case ApplicationMode.APPLY_TOALLSHIPMENTLINES
                Return ApplicationMode.APPLY_TOALLSHIPMENTLINES.ToString
            Case ApplicationMode.APPLY_TOEACHPOLINE
                Return ApplicationMode.APPLY_TOEACHPOLINE.ToString
            Case ApplicationMode.APPLY_TOEACHSHIPMENTLINE
                Return ApplicationMode.APPLY_TOEACHSHIPMENTLINE.ToString
            Case ApplicationMode.APPLY_TOPO
                Return ApplicationMode.APPLY_TOPO.ToString
        End Select
    End Function

    ''' <summary>
    ''' Sums Amount over the order's rows in qryProductOrderLines. The object from ExecuteScalar is
    ''' converted to Decimal inside the Try. When no rows match, SUM yields NULL, that conversion
    ''' fails, and Return Nothing gives 0D, the same result as any other error.
    ''' </summary>
    Public Function GetTotalPurchaseOrderAmount(ByVal FlowerOrderId As Integer, ByRef Command As SqlCommand) As Decimal
        Dim SQL As String

        Try
            SQL = " SELECT SUM(Amount) FROM qryProductOrderLines"
            SQL &= " WHERE FlowerOrderId  = " & FlowerOrderId.ToString()
            Command.CommandText = SQL
            Return Command.ExecuteScalar()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as GetTotalPurchaseOrderAmount but reads qryFlowerOrderLines; no matching lines or an
    ''' error both return 0D.
    ''' </summary>
    Public Function GetTotalFlowerOrderAmount(ByVal FlowerOrderId As Integer, ByRef Command As SqlCommand) As Decimal
        Dim SQL As String

        Try
            SQL = " SELECT SUM(Amount) FROM qryFlowerOrderLines"
            SQL &= " WHERE FlowerOrderId  = " & FlowerOrderId.ToString()
            Command.CommandText = SQL
            Return Command.ExecuteScalar()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Flower and product orders read the same adjustment table. Each row is mapped by
    ''' LoadFlowerOrderAdjustment.
    ''' </summary>
    Public Function GetPurchaseOrderAdjustments(ByVal PurchaseOrderId As Integer, ByVal POType As Enums.POTypes) As List(Of FlowerOrderAdjustment)
        Dim CN As New SqlConnection(ConnString), CM As New SqlCommand, DR As SqlDataReader, SQL As String
        Dim _FlowerOrderAdjustmentList As New List(Of FlowerOrderAdjustment)

        Select Case POType
            Case Enums.POTypes.Flowers, Enums.POTypes.Products
                SQL = "SELECT * FROM tblFlowerOrdersAdjustments WHERE FlowerOrderId = " & PurchaseOrderId.ToString
        End Select

        ' The connection is opened before the Try, so a failure to connect reaches the caller
        ' instead of producing a Nothing result.
        CN.Open()
        CM.Connection = CN
        CM.CommandType = _
            CommandType.Text
        CM.CommandText = SQL

        Try
            DR = CM.ExecuteReader
            While DR.Read
                _FlowerOrderAdjustmentList.Add(Me.LoadFlowerOrderAdjustment(DR))
            End While
        Catch ex As Exception
            ' A failed read returns Nothing rather than a partial list, while an order with no
            ' adjustments returns an empty list.
            _FlowerOrderAdjustmentList = Nothing
        Finally
            ' DR stays Nothing when ExecuteReader itself threw, which is why it is checked before
            ' closing.
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            CN.Close()
            CN.Dispose()
            CM.Dispose()
        End Try

        Return _FlowerOrderAdjustmentList
    End Function

    ''' <summary>
    ''' Maps the reader's current row onto a new FlowerOrderAdjustment. The AdjustmentType is
    ''' rebuilt from the columns saved with the adjustment, so its name and mode are the stored
    ''' copies. Id, FlowerOrderId and AdjustmentTypeId are assigned by plain conversion and need
    ''' non-null columns.
    ''' </summary>
    Public Function LoadFlowerOrderAdjustment(ByVal DataReader As IDataReader) As FlowerOrderAdjustment
        Dim Adjustment As New FlowerOrderAdjustment
        Dim GeneralMGR As New General.DataAccess.DBManagerGeneral(ConnString)

        With Adjustment
            Adjustment.Id = DataReader("FlowerOrderAdjustmentId")
            Adjustment.FlowerOrderId = DataReader("FlowerOrderId")
            Dim AdjustmentType As New General.BusinessEntities.AdjustmentType
            AdjustmentType.Id = DataReader("AdjustmentTypeId")
            ' The stored integer is cast to the ApplicationMode enum, matching the value
            ' AddAdjustmentParameters wrote.
            AdjustmentType.ApplicationMode = CType(DataReader("AdjustmentApplicationModeId"), ApplicationMode)
            AdjustmentType.Name = Cast(DataReader("AdjustmentName"), TypeCode.String, False)
            Adjustment.AdjustmentType = AdjustmentType
            Adjustment.Value = Cast(DataReader("Value"), TypeCode.Decimal, False)
            Adjustment.Amount = Cast(DataReader("Amount"), TypeCode.Decimal, False)
        End With

        Return Adjustment
    End Function

    ''' <summary>
    ''' BoxCodes and Boxes are parallel comma-separated lists matched by position. For example,
    ''' "A,B" with "2,4" calls dbo.GetFullEquivalentBoxes(2, 'A') and then (4, 'B'), and returns the
    ''' sum of the two results.
    ''' </summary>
    Public Function GetFullEquivalent(ByVal BoxCodes As String, ByVal Boxes As String) As Decimal
        Dim CN As New SqlConnection(ConnString), CM As New SqlCommand, SQL As String
        Dim aBoxCodes() As String = BoxCodes.Split(","c)
        Dim aBoxes() As String = Boxes.Split(","c)
        Dim x As Integer, BoxCode As String, Box As Integer
        Dim FullEqBoxes As Decimal

        Try
            CN.Open()
            CM.Connection = CN
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            For x = 0 To aBoxCodes.Length - 1
                BoxCode = aBoxCodes(x)
                ' Each box count is converted from text to Integer here. A non-numeric entry, or a
                ' Boxes list shorter than BoxCodes, throws inside the Try.
                Box = aBoxes(x)
                SQL = "SELECT TotalFullBoxes = dbo.GetFullEquivalentBoxes(@Boxes, @BoxCode) "
                CM.CommandText = SQL
                ' Parameters are cleared on each pass because the same two names are added again
                ' for every pair.
                CM.Parameters.Clear()
                CM.Parameters.AddWithValue("@Boxes", Box)
                CM.Parameters.AddWithValue("@BoxCode", If(CObj(BoxCode), DBNull.Value))
                FullEqBoxes += CDec(CM.ExecuteScalar)
            Next
        Catch ex As Exception
            ' Any failure makes the whole result 0, not the sum gathered so far.
            FullEqBoxes = 0
        Finally
            CN.Close()
            CN.Dispose()
            CM.Dispose()
        End Try

        Return FullEqBoxes
    End Function

    ''' <summary>
    ''' Returns Boxes minus BoxesInPO for the farm sub line. When no row matches, ExecuteScalar
    ''' returns Nothing, which converts to 0. A NULL difference fails to convert and is caught,
    ''' which also gives 0.
    ''' </summary>
    Public Function GetFarmLineBoxes(ByVal SubLineId As Integer) As Integer
        Dim CN As New SqlConnection(ConnString), CM As New SqlCommand, SQL As String

        Try
            CN.Open()
            CM.Connection = CN
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            SQL = " SELECT (Boxes - BoxesInPO) AS PendingBoxes FROM tblFarmLines"
            SQL &= " WHERE SubLineId  = " & SubLineId.ToString()
            CM.CommandText = SQL
            Return CM.ExecuteScalar()
        Catch ex As Exception
            Return Nothing
        Finally
            CN.Close()
            CN.Dispose()
            CM.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the dbo.GetFlowerCost scalar function for a cost suggestion for the flower type, grade,
    ''' color and variety on the due date. The result is Nullable, so "no cost found" (DBNull or
    ''' Nothing) is returned as an empty value and stays distinct from a cost of 0.
    ''' </summary>
    Public Function GetFlowerCostSuggestion(ByVal FlowerTypeId As Integer, _
                                            ByVal FlowerGradeId As Integer, _
                                            ByVal FlowerColorId As Integer, _
                                            ByVal FlowerVarietyId As Integer, _
                                            ByVal DueDate As Date) As Nullable(Of Decimal)

        Dim oValue = Me.GetScalar("SELECT [dbo].[GetFlowerCost](" + FlowerTypeId.ToString + "," + _
                                         FlowerGradeId.ToString + "," + _
                                         FlowerColorId.ToString + "," + _
                                         FlowerVarietyId.ToString + "," + _
                                         FormatSQLString(DueDate) + ")")

        If oValue Is DBNull.Value Then Return Nothing
        If oValue Is Nothing Then Return Nothing

        ' Any other value is parsed into a Decimal.
        Return Decimal.Parse(oValue)
    End Function

    ''' <summary>
    ''' Same lookup as the overload above, but GetScalar is handed the caller's Command instead of
    ''' being called without one.
    ''' </summary>
    Public Function GetFlowerCostSuggestion(ByVal FlowerTypeId As Integer, _
                                            ByVal FlowerGradeId As Integer, _
                                            ByVal FlowerColorId As Integer, _
                                            ByVal FlowerVarietyId As Integer, _
                                            ByVal DueDate As Date, _
                                            ByRef Command As SqlCommand) As Nullable(Of Decimal)

        Dim oValue As Object = Me.GetScalar("SELECT [dbo].[GetFlowerCost](" + FlowerTypeId.ToString + "," + _
                                         FlowerGradeId.ToString + "," + _
                                         FlowerColorId.ToString + "," + _
                                         FlowerVarietyId.ToString + "," + _
                                         FormatSQLString(DueDate) + ")", _
                                         Command)

        If oValue Is DBNull.Value Then Return Nothing
        If oValue Is Nothing Then Return Nothing

        Return Decimal.Parse(oValue)
    End Function

    ''' <summary>
    ''' Same pattern as GetFlowerCostSuggestion, but dbo.GetWeeklyFlowerCost is keyed by an integer
    ''' WeekId instead of a formatted date. A DBNull or Nothing result likewise comes back as an
    ''' empty Nullable.
    ''' </summary>
    Public Function GetWeeklyFlowerCost(ByVal FlowerTypeId As Integer, _
                                        ByVal FlowerGradeId As Integer, _
                                        ByVal FlowerColorId As Integer, _
                                        ByVal FlowerVarietyId As Integer, _
                                        ByVal WeekId As Integer) As Nullable(Of Decimal)

        Dim oValue = Me.GetScalar("SELECT [dbo].[GetWeeklyFlowerCost](" & FlowerTypeId.ToString & "," & _
                                         FlowerGradeId.ToString & "," & _
                                         FlowerColorId.ToString & "," & _
                                         FlowerVarietyId.ToString & "," & _
                                         WeekId.ToString & ")")

        If oValue Is DBNull.Value Then Return Nothing
        If oValue Is Nothing Then Return Nothing

        Return Decimal.Parse(oValue)
    End Function


End Class
