' Estimates inventory costs from dumped flower and product history, and records the receiving of
' hardgood purchase orders, as part of the inventory data manager. Cost flows upward through three
' methods. GetFlowerCost groups work orders by recipe, day and task and asks GetProductAverageCost
' for a per-unit cost. GetProductAverageCost either averages dumped product costs or rebuilds the
' cost from flower recipes through GetFlowerAverageCost, and a cost of -1 travels back up this
' chain to mean that no cost was found. The receiving overloads stamp order dates and write a
' change-log row inside one transaction, and the fullest overload also creates or updates an
' account payable on that same transaction.
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Tools
Imports JalriNo.Enums

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon


    Public Function DeleteBoxesFromFlowersLeftOver(ByVal CompanyId As Short, ByVal BoxIds As String) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean = False
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim command As New SqlClient.SqlCommand
        ' The connection is opened before the Try, so a failed open raises to the caller rather
        ' than returning False.
        connection.Open()
        command.Connection = connection
        command.CommandType = CommandType.Text
        Try
            sSQL = "DELETE FROM tblFlowersInventoryLeftOver"
            Dim boxIdParameters As New List(Of String)
            For Each boxId As String In BoxIds.Split(","c)
                ' Each parameter is numbered by how many names are already in the list, so the
                ' names stay unique and match the IN list joined below.
                boxIdParameters.Add("@BoxId" & boxIdParameters.Count.ToString())
                command.Parameters.AddWithValue(boxIdParameters(boxIdParameters.Count - 1), boxId.Trim())
            Next
            sSQL = sSQL & " WHERE BoxId IN (" & String.Join(",", boxIdParameters) & ")"
            sSQL = sSQL & " AND CompanyId = " & CompanyId.ToString
            command.CommandText = sSQL
            command.ExecuteNonQuery()
            ' True means the statement ran, not that any row matched.
            bResult = True
        Catch
            bResult = False
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the average per-stem cost of fresh boxes dumped for one flower in a date range,
    ''' searching from the most specific match to the least. It tries type, grade and color
    ''' together, then type and grade, then type and color, then type alone, and stops at the first
    ''' query whose average is nonzero. A box with Cost 12 and 25 stems counts as 12 / 25 = 0.48 per
    ''' stem, while a single-stem row uses its cost as it is. If no level finds a row, the result is
    ''' 0.
    ''' </summary>
    Public Function GetFlowerAverageCost(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal DateOutFrom As String, ByVal DateOutTo As String) As Single
        Dim sSQL As String
        Dim fAvgCost As Single
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim command As New SqlClient.SqlCommand
        connection.Open()
        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            ' The date parameters are added once and reused by every fallback query on this
            ' command; a Nothing date becomes an empty string.
            command.Parameters.AddWithValue("@DateOutFrom", If(DateOutFrom, String.Empty))
            command.Parameters.AddWithValue("@DateOutTo", If(DateOutTo, String.Empty))
            ' ISNULL turns the average of no matching rows into 0, and that 0 is what triggers the
            ' next fallback level.
            sSQL = "SELECT ISNULL(AVG(CASE WHEN Stems = 1 THEN Cost ELSE Cost / Stems END), 0) AS AvgCost FROM qryFlowersDumped"
            sSQL = sSQL & " WHERE CompanyId = " & CompanyId.ToString
            ' Appending ' 00:00' and ' 23:59' to the passed date strings covers whole days, so
            ' passing the same day as both bounds selects that day only.
            sSQL = sSQL & " AND DateOut >= @DateOutFrom + ' 00:00'"
            sSQL = sSQL & " AND DateOut <= @DateOutTo + ' 23:59'"
            sSQL = sSQL & " AND TypeId = " & FlowerId.ToString
            sSQL = sSQL & " AND GradeId = " & GradeId.ToString
            sSQL = sSQL & " AND ColorId = " & ColorId.ToString
            sSQL = sSQL & " AND Cost > 0"
            sSQL = sSQL & " AND Stems > 0"
            sSQL = sSQL & " AND Status = 'Fresh Box'"
            command.CommandText = sSQL
            reader = command.ExecuteReader()
            If reader.Read() Then
                fAvgCost = reader("AvgCost")
            Else
                fAvgCost = 0
            End If
            ' Each reader is closed before the next ExecuteReader because the command's connection
            ' can hold only one open reader at a time.
            reader.Close()
            ' The second level drops the color filter.
            If fAvgCost = 0 Then
                sSQL = "SELECT ISNULL(AVG(CASE WHEN Stems = 1 THEN Cost ELSE Cost / Stems END), 0) AS AvgCost FROM qryFlowersDumped"
                sSQL = sSQL & " WHERE CompanyId = " & CompanyId.ToString
                sSQL = sSQL & " AND DateOut >= @DateOutFrom + ' 00:00'"
                sSQL = sSQL & " AND DateOut <= @DateOutTo + ' 23:59'"
                sSQL = sSQL & " AND TypeId = " & FlowerId.ToString
                sSQL = sSQL & " AND GradeId = " & GradeId.ToString
                sSQL = sSQL & " AND Cost > 0"
                sSQL = sSQL & " AND Stems > 0"
                sSQL = sSQL & " AND Status = 'Fresh Box'"
                command.CommandText = sSQL
                reader = command.ExecuteReader()
                If reader.Read() Then
                    fAvgCost = reader("AvgCost")
                Else
                    fAvgCost = 0
                End If
                reader.Close()
            End If
            ' The third level drops the grade but keeps the color.
            If fAvgCost = 0 Then
                sSQL = "SELECT ISNULL(AVG(CASE WHEN Stems = 1 THEN Cost ELSE Cost / Stems END), 0) AS AvgCost FROM qryFlowersDumped"
                sSQL = sSQL & " WHERE CompanyId = " & CompanyId.ToString
                sSQL = sSQL & " AND DateOut >= @DateOutFrom + ' 00:00'"
                sSQL = sSQL & " AND DateOut <= @DateOutTo + ' 23:59'"
                sSQL = sSQL & " AND TypeId = " & FlowerId.ToString
                sSQL = sSQL & " AND ColorId = " & ColorId.ToString
                sSQL = sSQL & " AND Cost > 0"
                sSQL = sSQL & " AND Stems > 0"
                sSQL = sSQL & " AND Status = 'Fresh Box'"
                command.CommandText = sSQL
                reader = command.ExecuteReader()
                If reader.Read() Then
                    fAvgCost = reader("AvgCost")
                Else
                    fAvgCost = 0
                End If
                reader.Close()
            End If
            ' The last level matches the flower type alone; its reader is closed by the Finally
            ' block.
            If fAvgCost = 0 Then
                sSQL = "SELECT ISNULL(AVG(CASE WHEN Stems = 1 THEN Cost ELSE Cost / Stems END), 0) AS AvgCost FROM qryFlowersDumped"
                sSQL = sSQL & " WHERE CompanyId = " & CompanyId.ToString
                sSQL = sSQL & " AND DateOut >= @DateOutFrom + ' 00:00'"
                sSQL = sSQL & " AND DateOut <= @DateOutTo + ' 23:59'"
                sSQL = sSQL & " AND TypeId = " & FlowerId.ToString
                sSQL = sSQL & " AND Cost > 0"
                sSQL = sSQL & " AND Stems > 0"
                sSQL = sSQL & " AND Status = 'Fresh Box'"
                command.CommandText = sSQL
                reader = command.ExecuteReader()
                If reader.Read() Then
                    fAvgCost = reader("AvgCost")
                Else
                    fAvgCost = 0
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If (Not reader Is Nothing) Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
        Return fAvgCost
    End Function

    ''' <summary>
    ''' Returns the per-unit cost of a recipe, or -1 when none can be found. TaskId 0 averages the
    ''' costs of dumped products for the recipe, and TaskId 1 rebuilds the cost from the recipe's
    ''' flower stems priced by GetFlowerAverageCost. Any other TaskId returns -1. Combos (IsCombo =
    ''' 1) are priced from their component recipes in tblComboRecipes, weighted by each component's
    ''' Quantity.
    ''' </summary>
    Public Function GetProductAverageCost(ByVal CompanyId As Integer, ByVal RecipeId As Integer, ByVal IsCombo As Integer, ByVal TaskId As Integer, ByVal DateOutFrom As String, ByVal DateOutTo As String) As Single
        Dim sSQL As String
        Dim fProductCost As Single
        Dim fTotalQuantity As Integer
        Dim nRecipeId As Integer
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim reader As SqlClient.SqlDataReader
        Dim command As New SqlClient.SqlCommand
        Dim dtComboRecipes As New DataTable
        connection.Open()
        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Parameters.AddWithValue("@DateOutFrom", If(DateOutFrom, String.Empty))
            command.Parameters.AddWithValue("@DateOutTo", If(DateOutTo, String.Empty))
            ' -1 is the "no cost" result, returned unless a branch below sets another value.
            fProductCost = -1
            Select Case TaskId
                Case 0
                    sSQL = "SELECT ISNULL(AVG(Cost), 0) AS AvgCost FROM qryProductsDumped"
                    sSQL = sSQL & " WHERE CompanyId = " & CompanyId.ToString
                    sSQL = sSQL & " AND RecipeId = " & RecipeId.ToString
                    sSQL = sSQL & " AND DateOut >= @DateOutFrom + ' 00:00'"
                    sSQL = sSQL & " AND DateOut <= @DateOutTo + ' 23:59'"
                    sSQL = sSQL & " AND Cost > 0"
                    command.CommandText = sSQL
                    reader = command.ExecuteReader()
                    ' An aggregate query always returns a row, so Read succeeds here; the
                    ' product's own history is used only when its average is above 0.
                    If reader.Read() And reader("AvgCost") > 0 Then
                        fProductCost = reader("AvgCost")
                        reader.Close()
                    Else
                        ' A combo with no history of its own falls back to the weighted average of
                        ' its components. For example, a component costing 5 with quantity 2 and
                        ' one costing 8 with quantity 1 give (10 + 8) / 3 = 6.
                        If IsCombo = 1 Then
                            reader.Close()
                            sSQL = "SELECT RecipeId, Quantity FROM tblComboRecipes"
                            sSQL = sSQL & " WHERE ComboId = " & RecipeId.ToString
                            ' The adapter runs on the connection that is already open, after the
                            ' reader above has been closed, and leaves that connection open for
                            ' the queries that follow.
                            Dim da As New SqlClient.SqlDataAdapter(sSQL, connection)
                            da.Fill(dtComboRecipes)
                            fTotalQuantity = 0
                            fProductCost = 0
                            For Each row As DataRow In dtComboRecipes.Rows
                                nRecipeId = row("RecipeId")
                                sSQL = "SELECT ISNULL(AVG(Cost), 0) AS AvgCost FROM qryProductsDumped"
                                sSQL = sSQL & " WHERE CompanyId = " & CompanyId.ToString
                                sSQL = sSQL & " AND RecipeId = " & nRecipeId.ToString
                                sSQL = sSQL & " AND DateOut >= @DateOutFrom + ' 00:00'"
                                sSQL = sSQL & " AND DateOut <= @DateOutTo + ' 23:59'"
                                sSQL = sSQL & " AND Cost > 0"
                                command.CommandText = sSQL
                                reader = command.ExecuteReader()
                                If reader.Read() Then
                                    ' Because of ISNULL, a component without history reads as 0:
                                    ' it adds nothing to the cost, but its quantity still counts
                                    ' in the divisor. A DBNull would instead mark the whole combo
                                    ' as unknown.
                                    If reader("AvgCost") IsNot DBNull.Value Then
                                        fProductCost += reader("AvgCost") * row("Quantity")
                                        fTotalQuantity += row("Quantity")
                                    Else
                                        reader.Close()
                                        fTotalQuantity = 0
                                        Exit For
                                    End If
                                End If
                                reader.Close()
                            Next
                            ' If there are no components, or a component returned DBNull, the
                            ' total quantity is 0 and the result is -1.
                            If fTotalQuantity > 0 Then
                                fProductCost /= fTotalQuantity
                            Else
                                fProductCost = -1
                            End If
                        Else
                            ' A non-combo recipe without dumped history keeps the -1 result.
                            reader.Close()
                        End If
                    End If
                Case 1
                    ' A single recipe costs the sum of Stems times the flower's average stem cost
                    ' over its flower-recipe lines; a recipe with no lines costs 0, not -1.
                    If IsCombo = 0 Then
                        sSQL = "SELECT * FROM tblFlowerRecipes WHERE FlowerRecipeId = "
                        sSQL = sSQL & "(SELECT FlowerRecipeId FROM tblRecipes WHERE RecipeId = " & RecipeId.ToString & ")"
                        command.CommandText = sSQL
                        reader = command.ExecuteReader()
                        fProductCost = 0
                        While reader.Read()
                            ' GetFlowerAverageCost opens its own connection, so calling it while
                            ' this reader is still open does not clash with the reader.
                            fProductCost += reader("Stems") * GetFlowerAverageCost(CompanyId, reader("TypeId"), reader("GradeId"), reader("ColorId"), DateOutFrom, DateOutTo)
                        End While
                        reader.Close()
                    Else
                        sSQL = "SELECT RecipeId, Quantity FROM tblComboRecipes"
                        sSQL = sSQL & " WHERE ComboId = " & RecipeId.ToString
                        Dim da As New SqlClient.SqlDataAdapter(sSQL, connection)
                        da.Fill(dtComboRecipes)
                        fTotalQuantity = 0
                        fProductCost = 0
                        For Each row As DataRow In dtComboRecipes.Rows
                            nRecipeId = row("RecipeId")
                            sSQL = "SELECT * FROM tblFlowerRecipes WHERE FlowerRecipeId = "
                            sSQL = sSQL & "(SELECT FlowerRecipeId FROM tblRecipes WHERE RecipeId = " & nRecipeId.ToString & ")"
                            command.CommandText = sSQL
                            reader = command.ExecuteReader()
                            While reader.Read()
                                ' Each component adds Quantity x Stems x stem cost. Dividing by
                                ' the summed quantities below gives a quantity-weighted average of
                                ' component costs, the same weighting as the TaskId 0 combo path.
                                fProductCost += row("Quantity") * reader("Stems") * GetFlowerAverageCost(CompanyId, reader("TypeId"), reader("GradeId"), reader("ColorId"), DateOutFrom, DateOutTo)
                            End While
                            reader.Close()
                            fTotalQuantity += row("Quantity")
                        Next
                        If fTotalQuantity > 0 Then
                            fProductCost /= fTotalQuantity
                        Else
                            fProductCost = -1
                        End If
                    End If
            End Select
        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
        Return fProductCost
    End Function

    ''' <summary>
    ''' Returns the total cost of the work orders for a comma-separated list of order lines, or -1
    ''' as soon as any group has no cost. Work orders are grouped by recipe, pack, combo flag, task
    ''' and the day they were assigned. Each group's Boxes x Pack units are priced at that day's
    ''' average from GetProductAverageCost; for example, 4 boxes with pack 10 at an average of 0.5
    ''' add 20 to the total. Groups whose TaskId is neither 0 nor 1 add nothing.
    ''' </summary>
    Public Function GetFlowerCost(ByVal CompanyId As Integer, ByVal LineIds As String) As Single
        Dim sSQL As String
        Dim reader As SqlDataReader = Nothing
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim command As New SqlClient.SqlCommand
        Dim Year As String
        Dim Boxes As Integer
        Dim Pack As Integer
        Dim RecipeId As Integer
        Dim IsCombo As Integer
        Dim Cost As Single
        Dim TotalCost As Single

        connection.Open()
        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            sSQL = "SELECT tblOrderLines.RecipeId, tblOrderLines.Pack, tblOrderLines.IsCombo, YEAR(tblWorkOrders.DateAssigned) AS [Year], MONTH(tblWorkOrders.DateAssigned) AS [Month],"
            sSQL = sSQL & " DAY(tblWorkOrders.DateAssigned) AS [Day], tblWorkOrders.TaskId, SUM(tblWorkOrders.Boxes) AS Boxes"
            sSQL = sSQL & " FROM tblWorkOrders INNER JOIN"
            sSQL = sSQL & " tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId"
            Dim lineIdParameters As New List(Of String)
            ' Each line id becomes a numbered parameter, in the same pattern as
            ' DeleteBoxesFromFlowersLeftOver.
            For Each lineId As String In LineIds.Split(","c)
                lineIdParameters.Add("@LineId" & lineIdParameters.Count.ToString())
                command.Parameters.AddWithValue(lineIdParameters(lineIdParameters.Count - 1), lineId.Trim())
            Next
            sSQL = sSQL & " WHERE (tblWorkOrders.LineId IN (" & String.Join(",", lineIdParameters) & "))"
            sSQL = sSQL & " GROUP BY dbo.tblOrderLines.RecipeId, tblOrderLines.Pack, tblOrderLines.IsCombo, YEAR(dbo.tblWorkOrders.DateAssigned), MONTH(dbo.tblWorkOrders.DateAssigned), "
            sSQL = sSQL & " DAY(tblWorkOrders.DateAssigned), tblWorkOrders.TaskId"
            command.CommandText = sSQL
            reader = command.ExecuteReader()
            TotalCost = 0
            While reader.Read()
                RecipeId = reader("RecipeId")
                IsCombo = reader("IsCombo")
                ' Year holds the whole assigned day as month/day/year and is passed as both
                ' bounds, so only dumped history from that single day is averaged.
                Year = reader("Month") & "/" & reader("Day") & "/" & reader("Year")
                Boxes = reader("Boxes")
                Pack = reader("Pack")
                Select Case reader("TaskId")
                    Case 0
                        Cost = (Boxes * Pack) * GetProductAverageCost(CompanyId, RecipeId, IsCombo, 0, Year, Year)
                        ' A -1 average makes Cost negative whenever Boxes x Pack is positive; the
                        ' total is then reported as -1 and the remaining groups are skipped. A
                        ' group with zero units yields 0 and is not flagged.
                        If Cost < 0 Then
                            TotalCost = -1
                            Exit While
                        Else
                            TotalCost += Cost
                        End If
                    Case 1
                        Cost = (Boxes * Pack) * (GetProductAverageCost(CompanyId, RecipeId, IsCombo, 1, Year, Year))
                        If Cost < 0 Then
                            TotalCost = -1
                            Exit While
                        Else
                            TotalCost += Cost
                        End If
                End Select
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If (Not reader Is Nothing) Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
        Return TotalCost
    End Function


    ''' <summary>
    ''' Appends one change record to an array the caller owns, growing it by one element on each
    ''' call. A Nothing array becomes a one-element array. ReDim Preserve keeps the earlier entries,
    ''' and index intArraySize is the new last slot.
    ''' </summary>
    Private Sub AddOrderChange(ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal Product As String, _
                               ByRef arrOrderChanges As POChanges())
        Dim intArraySize As Integer = 0
        If Not arrOrderChanges Is Nothing Then
            intArraySize = arrOrderChanges.Length
        End If
        ReDim Preserve arrOrderChanges(intArraySize)
        arrOrderChanges(intArraySize).FieldName = FieldName
        arrOrderChanges(intArraySize).OldValue = OldValue
        arrOrderChanges(intArraySize).NewValue = NewValue
        arrOrderChanges(intArraySize).Product = Product
    End Sub


    ''' <summary>
    ''' Returns the last closed date of a hardgood order, mapping DBNull to DateTime(1, 1, 1) so
    ''' callers always get a DateTime. The adapter opens and closes the connection itself during
    ''' Fill. An OrderId with no row leaves the table empty, so Rows(0) raises an exception.
    ''' </summary>
    Public Function GetLastDateClosed(ByVal OrderId As Integer) As DateTime
        Dim sSQL As String
        Dim dtOrder As New DataTable
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim LastDateClosed As DateTime = Nothing
        sSQL = "SELECT  LastDateClosed FROM tblHardgoodOrders WHERE HardgoodOrderId = " + OrderId.ToString()
        Dim da As New SqlClient.SqlDataAdapter(sSQL, connection)
        da.Fill(dtOrder)
        If dtOrder.Rows(0)("LastDateClosed") Is DBNull.Value Then
            LastDateClosed = New DateTime(1, 1, 1)
        Else
            LastDateClosed = dtOrder.Rows(0)("LastDateClosed")
        End If
        dtOrder.Dispose()
        Return LastDateClosed
    End Function

    ''' <summary>
    ''' Marks a hardgood order as received and closed and logs the change, all in one transaction.
    ''' Any error rolls the transaction back and is reported as False rather than raised.
    ''' </summary>
    Public Function ReceiveHardgoodOrder(ByVal OrderId As Integer, ByVal UserName As String) As Boolean
        Dim sBuilder As New Text.StringBuilder()
        Dim bResult As Boolean
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim command As New SqlClient.SqlCommand
        Dim transaction As SqlClient.SqlTransaction = Nothing
        Dim week As Integer = DataManagerCompanies.GetWeekOfYear(DayOfWeek.Sunday, Today)

        Try
            connection.Open()
            transaction = connection.BeginTransaction()
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction
            sBuilder.Append("UPDATE tblHardgoodOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            ' DateReceived is set only while it is still NULL, so receiving the order again keeps
            ' the first date.
            sBuilder.AppendFormat(" WHERE HardgoodOrderId = {0}  AND DateReceived IS NULL", OrderId.ToString())
            command.CommandText = sBuilder.ToString()
            command.ExecuteNonQuery()
            'Closed is the same as Received for Hardgoods
            sBuilder.Clear()
            ' DateClosed is set on every call, even when the order was already received.
            sBuilder.Append("UPDATE tblHardgoodOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            sBuilder.AppendFormat(" WHERE HardgoodOrderId = {0}", OrderId.ToString())
            command.CommandText = sBuilder.ToString()
            command.ExecuteNonQuery()
            sBuilder.Clear()
            sBuilder.Append("INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES")
            ' Only the user name is a parameter; the other values are SQL literals. The log date
            ' comes from the same time-zone-adjusted clock as the order dates.
            sBuilder.AppendFormat("({0},{1},{2},{3},{4},{5},{6})", OrderId.ToString(), "@UserName", "'Order Received'", "'Opened'", "'Received'", "NULL", "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())")
            command.Parameters.AddWithValue("@UserName", UserName.ToString())
            command.CommandText = sBuilder.ToString()
            command.ExecuteNonQuery()

            transaction.Commit()
            bResult = True
        Catch
            If transaction IsNot Nothing Then transaction.Rollback()
            bResult = False
        Finally
            connection.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Sets only DateReceived, overwriting any earlier value, and writes no DateClosed or log row.
    ''' Errors roll back and are raised again to the caller. The return value is set by assigning to
    ''' the function's own name.
    ''' </summary>
    Public Function ReceiveHardgoodOrder(ByVal OrderId As Integer) As Boolean
        Dim sSQL As String
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim command As New SqlClient.SqlCommand
        connection.Open()
        Dim transaction As SqlClient.SqlTransaction
        transaction = connection.BeginTransaction()
        command.Connection = connection
        command.CommandType = CommandType.Text
        command.Transaction = transaction
        Try
            sSQL = "UPDATE tblHardgoodOrders"
            sSQL &= " SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())"
            sSQL &= " WHERE HardgoodOrderId = @HardgoodOrderId"
            command.Parameters.Add("@HardgoodOrderId", SqlDbType.Int).Value = OrderId.ToString()
            command.CommandText = sSQL
            command.ExecuteNonQuery()
            transaction.Commit()
            ReceiveHardgoodOrder = True
        Catch ex As Exception
            transaction.Rollback()
            ReceiveHardgoodOrder = False
            Throw ex
        Finally
            connection.Close()
            transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Receives a purchase order like the two-argument overload and, when the accounting settings
    ''' call for it, creates or updates its account payable in the same transaction. Order lines are
    ''' loaded first, through the procurement manager and outside this transaction, and are handed
    ''' to the accounting methods. Any error, including an existing payable found by the count
    ''' check, rolls back every step and is raised again.
    ''' </summary>
    Public Function ReceiveHardgoodOrder(ByVal OrderId As Integer, ByVal UserName As String, ByVal POType As POTypes) As Boolean
        Dim sBuilder As New Text.StringBuilder()
        Dim bResult As Boolean
        Dim bARReceipt As Boolean
        Dim connection As New SqlClient.SqlConnection(CONNECTION_STRING)
        Dim command As New SqlClient.SqlCommand
        Dim transaction As SqlClient.SqlTransaction = Nothing
        Dim week As Integer = DataManagerCompanies.GetWeekOfYear(DayOfWeek.Sunday, Today)
        Dim dmManagerQuality As New DataManagerQuality(CONNECTION_STRING)
        Dim dmManagerSettings As New DataManagerSettings(CONNECTION_STRING)
        Dim dmManagerAccounting As New DataManagerAccounting(CONNECTION_STRING)
        Dim SettingAccounting As DataRow
        Dim AccountPayableID As Integer
        Dim dtOrderLines As New DataTable
        Dim dmProcurement As New DataManagerProcurement(CONNECTION_STRING)

        ' A POType outside these three cases leaves dtOrderLines as the empty table created above.
        Select Case POType
            Case POTypes.Flowers
                dtOrderLines = dmProcurement.GetFlowerOrderLines(OrderId)
            Case POTypes.Products
                dtOrderLines = dmProcurement.GetProductOrderLines(OrderId)
            Case POTypes.Hardgoods
                dtOrderLines = dmProcurement.GetHardgoodOrderLines(OrderId)
        End Select

        Try
            connection.Open()
            transaction = connection.BeginTransaction()
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction
            'Receive PO
            sBuilder.Append("UPDATE tblHardgoodOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            sBuilder.AppendFormat(" WHERE HardgoodOrderId = {0}  AND DateReceived IS NULL", OrderId.ToString())
            command.CommandText = sBuilder.ToString()
            command.ExecuteNonQuery()
            'Closed is the same as Received for Hardgoods
            sBuilder.Clear()
            sBuilder.Append("UPDATE tblHardgoodOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            sBuilder.AppendFormat(" WHERE HardgoodOrderId = {0}", OrderId.ToString())
            command.CommandText = sBuilder.ToString()
            command.ExecuteNonQuery()
            sBuilder.Clear()
            sBuilder.Append("INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES")
            sBuilder.AppendFormat("({0},{1},{2},{3},{4},{5},{6})", OrderId.ToString(), "@UserName", "'Order Received'", "'Opened'", "'Received'", "NULL", "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())")
            command.Parameters.AddWithValue("@UserName", UserName.ToString())
            command.CommandText = sBuilder.ToString()
            command.ExecuteNonQuery()
            ' Clearing the parameters removes @UserName from the shared command before the
            ' accounting methods and the count query reuse it.
            command.Parameters.Clear()

            'Create Account Payable
            SettingAccounting = DataManagerSettings.GetAccountingSettings()
            If Not SettingAccounting Is Nothing Then
                ' Payables are handled only when PurchaseOrdersInvoiceMode is 0; otherwise
                ' receiving ends with the change log.
                If SettingAccounting("PurchaseOrdersInvoiceMode") = 0 Then
                    'get account payable id
                    AccountPayableID = dmManagerAccounting.GetAccountPayableId(OrderId, POType)
                    ' GetAccountPayableId returns -1 when it finds no payable for this PO and
                    ' type.
                    If AccountPayableID <> -1 Then
                        'update account payable
                        bARReceipt = dmManagerAccounting.UpdateAccountPayableFromPO(AccountPayableID, OrderId, POType, UserName, dtOrderLines, command)
                    Else
                        sBuilder.Clear()
                        sBuilder.AppendFormat("SELECT COUNT(*) from tblAccountsPayables WHERE POId = {0} AND POType = {1}", OrderId.ToString(), CInt(POType).ToString())
                        command.CommandText = sBuilder.ToString()
                        ' The count runs inside the transaction as a second check before
                        ' inserting. A nonzero count aborts the whole receiving with an exception.
                        If command.ExecuteScalar() = 0 Then
                            'insert a new account payable.
                            bARReceipt = dmManagerAccounting.InsertAccountPayableFromPO(AccountPayableID, OrderId, POType, UserName, dtOrderLines, command)
                        Else
                            'Error in the Account payable.
                            Throw New Exception("Error: There is a Account Payable related to this PO." + OrderId.ToString())
                        End If
                    End If
                End If
            End If


            transaction.Commit()
            bResult = True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            bResult = False
            Throw ex
        Finally
            connection.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Sets or clears the carrier on a hardgood order through the
    ''' UpdateHardgoodPurchaseOrderCarrier stored procedure, recording the user. A CarrierId of -1
    ''' is passed as Nothing instead of an id. The Using blocks dispose the command and connection
    ''' even when the call fails.
    ''' </summary>
    Public Sub UpdateHardgoodPurchaseOrderCarrier(ByVal HardgoodOrderId As Integer, ByVal CarrierId As Integer, ByVal UserName As String)
        Using connection As New SqlClient.SqlConnection(CONNECTION_STRING)
            Using command As New SqlClient.SqlCommand("UpdateHardgoodPurchaseOrderCarrier", connection)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@HardgoodOrderId", HardgoodOrderId)
                command.Parameters.AddWithValue("@CarrierId", IIf(CarrierId = -1, Nothing, CarrierId))
                command.Parameters.AddWithValue("@UserName", UserName)
                command.Connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the boxes received for a purchase-order line, read from the first matching inventory
    ''' row. If there is no row, or the value cannot be converted by CInt, the Catch returns 0.
    ''' </summary>
    Public Function GetTotalBoxesInHardgoodsInventory(ByVal POLineId As Integer) As Integer
        Dim sSQL As String = "SELECT BoxesReceived FROM tblHardgoodsInventory WHERE POLineId = " + POLineId.ToString
        Dim dtRows As DataTable = GetDataTable(sSQL)
        Dim result As Integer

        Try
            result = CInt(dtRows.Rows(0)("BoxesReceived"))
        Catch
            result = 0
        End Try

        dtRows.Dispose()

        Return result

    End Function
End Class
