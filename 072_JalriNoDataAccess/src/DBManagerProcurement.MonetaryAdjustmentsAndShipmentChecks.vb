' Builds purchase order lines from standing order lines, reads and deletes flower order shipment
' monetary adjustments, checks whether purchase orders or their lines already appear in flower
' order shipments, and recalculates adjustment amounts. Every query is SQL text with the arguments
' concatenated into it. Some methods open and close their own connection from ConnString. Others
' take a caller's SqlCommand, overwrite its CommandType and CommandText, and run on its connection
' and transaction while the caller keeps ownership. RecalculateFlowerPurchaseOrder chains the
' pieces in order: shipment id, shipment lines table, totals, stored adjustments, a new Amount for
' each, and an UPDATE for each, all committed together.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports LZStringCSharp
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Returns one unsaved product purchase order line for each requested standing order line, with
    ''' boxes taken from the schedule for the given weekday; returns Nothing if the query or row
    ''' loading fails.
    ''' </summary>
    Public Function GetProductPOLinesFromPOStandingOrderLines(CurrentProductPurchaseOrderId As Integer,
                                                             StandingOrderLineIds As List(Of Integer),
                                                              DayOfWeek As Integer) As List(Of ProductPurchaseOrderLine)

        Dim DBConnection As New SqlConnection(ConnString)
        Dim DBCommand As New SqlClient.SqlCommand
        Dim Rows As SqlDataReader
        Dim SQL As String
        Dim Result As New List(Of ProductPurchaseOrderLine)
        ' The ids are joined into a comma list for the IN clause, so [4, 9, 15] becomes "4,9,15".
        Dim fsoli As String = ""

        For Each sol As Integer In StandingOrderLineIds
            fsoli = fsoli & sol.ToString & ","
        Next

        ' Drops the trailing comma. An empty id list leaves the string empty, so the IN clause is
        ' empty, the query fails inside the Try, and the method returns Nothing.
        If fsoli.Length > 0 Then fsoli = fsoli.Substring(0, fsoli.Length - 1)

        ' Selects every column LoadProductPOLine reads, with NULL or 0 for fields a new line has
        ' no value for yet. Name comes from tblCombos or tblRecipes according to IsCombo. Boxes
        ' sums only the day rows matching DayOfWeek, so a line with no rows that day gets NULL. An
        ' order id of -1 becomes NULL, and Reference is "SO" followed by the standing order id.
        SQL = " SELECT  PurchaseStandingOrderLineId AS ProductPurchaseStandingOrderLineId, NULL AS FarmSubLineId, RecipeId, " &
              " Name = (CASE WHEN IsCombo = 1 THEN (SELECT Name FROM tblCombos WHERE tblCombos.ComboId = tblProductPurchaseStandingOrderLines.RecipeId) " &
              " ELSE (SELECT Name FROM tblRecipes WHERE tblRecipes.RecipeId = tblProductPurchaseStandingOrderLines.RecipeId) END), " &
              " NULL AS POLineId, " &
              IIf(CurrentProductPurchaseOrderId = -1, "NULL", CurrentProductPurchaseOrderId.ToString) & " AS FlowerOrderId, IsCombo, BoxCode, " &
              " (SELECT SUM(Boxes) FROM tblProductPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = tblProductPurchaseStandingOrderLines.PurchaseStandingOrderLineId AND [DayOfWeek] = " & DayOfWeek.ToString & ") AS Boxes," &
              " Pack, CostUnit, CostPerUnit, Cost, Stems, 0 AS LabelsPrinted, NULL AS DateLabelsPrinted, " &
              " CustomerId, NULL AS OrderId, NULL AS ForeignOrderId, 0 AS BoxesReceived, NULL AS BoxesInspected, NULL AS BoxesToInspect, NULL AS BoxesTemperature, " &
              " NULL AS InspectedBy, NULL AS DateInspected, NULL AS RelatedLineId, NULL AS UPCNumber, NULL AS SlotNumber, NULL AS RetailPrice, NULL AS PullDate, " &
              "('SO' +  CONVERT (varchar,FlowerPurchaseStandingOrderId))  AS Reference, " &
              " CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerId = tblProductPurchaseStandingOrderLines.CustomerId), NULL AS Comments " &
              " FROM  tblProductPurchaseStandingOrderLines " &
              " WHERE PurchaseStandingOrderLineId IN(" & fsoli & ") "

        ' Opening happens before the Try, so a connection failure reaches the caller, while query
        ' and load failures become a Nothing result.
        DBConnection.Open()
        DBCommand.Connection = DBConnection
        DBCommand.CommandType = CommandType.Text

        DBCommand.CommandText = SQL

        Try
            Rows = DBCommand.ExecuteReader()

            Do While Rows.Read()
                Result.Add(LoadProductPOLine(Rows))
            Loop
        Catch ex As Exception
            ' Any failure discards the lines read so far, so callers get either the full list or
            ' Nothing.
            Result = Nothing
        Finally
            ' Rows is still Nothing when ExecuteReader itself threw, hence the check before
            ' closing.
            If Not Rows Is Nothing AndAlso Not Rows.IsClosed Then
                Rows.Close()
                Rows.Dispose()
            End If
            DBConnection.Close()
            DBConnection.Dispose()
            DBCommand.Dispose()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Flower counterpart of the product method above, with the same id list, weekday and -1
    ''' handling. The flower is identified by type, variety, grade and color instead of a recipe,
    ''' and Reference is always NULL.
    ''' </summary>
    Public Function GetFlowerPOLinesFromPOStandingOrderLines(CurrentFlowerPurchaseOrderId As Integer,
                                                             StandingOrderLineIds As List(Of Integer),
                                                             DayOfWeek As Integer) As List(Of FlowerPurchaseOrderLine)

        ' A separate data manager on the same connection string, used once per row to resolve the
        ' flower from its four ids.
        Dim FlowersData As New Flowers.DataAccess.DBManagerFlowers(ConnString)
        Dim DBConnection As New SqlConnection(ConnString)
        Dim DBCommand As New SqlClient.SqlCommand
        Dim Rows As SqlDataReader
        Dim SQL As String
        Dim Result As New List(Of FlowerPurchaseOrderLine)
        Dim OrderLine As FlowerPurchaseOrderLine
        Dim LineBase As PurchaseOrderLine
        Dim fsoli As String = ""
        For Each sol As Integer In StandingOrderLineIds
            fsoli = fsoli & sol.ToString & ","
        Next

        If fsoli.Length > 0 Then fsoli = fsoli.Substring(0, fsoli.Length - 1)

        SQL = " SELECT  PurchaseStandingOrderLineId AS FlowerPurchaseStandingOrderLineId, NULL AS FarmSubLineId, TypeId, GradeId, VarietyId, ColorId, " &
              " NULL AS POLineId, " &
              IIf(CurrentFlowerPurchaseOrderId = -1, "NULL", CurrentFlowerPurchaseOrderId.ToString) & " AS PurchaseOrderId, BoxCode, " &
              " (SELECT SUM(Boxes) FROM tblFlowerPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = tblFlowerPurchaseStandingOrderLines.PurchaseStandingOrderLineId AND [DayOfWeek] = " & DayOfWeek.ToString & ") AS Boxes," &
              " Pack, CostUnit, CostPerUnit, Cost, Stems, 0 AS LabelsPrinted, NULL AS DateLabelsPrinted, " &
              " CustomerId, NULL AS OrderId, NULL AS ForeignOrderId, 0 AS BoxesReceived, NULL AS BoxesInspected, NULL AS BoxesToInspect, NULL AS BoxesTemperature, " &
              " NULL AS InspectedBy, NULL AS DateInspected, NULL AS RelatedLineId, NULL AS UPCNumber, NULL AS SlotNumber, NULL AS RetailPrice, NULL AS PullDate, NULL AS Reference, " &
              " CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerId = tblFlowerPurchaseStandingOrderLines.CustomerId) " &
              " FROM  tblFlowerPurchaseStandingOrderLines " &
              " WHERE PurchaseStandingOrderLineId IN(" & fsoli & ") "

        DBConnection.Open()
        DBCommand.Connection = DBConnection
        DBCommand.CommandType = CommandType.Text

        DBCommand.CommandText = SQL

        Try
            Rows = DBCommand.ExecuteReader()

            Do While Rows.Read()
                ' The shared purchase line fields are read first and then copied onto a new flower
                ' line by FillFromThinObject. Stems and Flower are set afterwards from columns
                ' specific to this query.
                LineBase = LoadPurchaseOrderLine(Rows)
                OrderLine = New FlowerPurchaseOrderLine
                FillFromThinObject(LineBase, OrderLine)
                OrderLine.Stems = Rows("Stems")
                OrderLine.Flower = FlowersData.GetFlower(Rows("TypeId"), Rows("VarietyId"), Rows("GradeId"), Rows("ColorId"))

                Result.Add(OrderLine)
            Loop
        Catch ex As Exception
            ' As in the product version, a failure on any row turns the whole result into Nothing.
            Result = Nothing
        Finally
            If Not Rows Is Nothing AndAlso Not Rows.IsClosed Then
                Rows.Close()
                Rows.Dispose()
            End If
            DBConnection.Close()
            DBConnection.Dispose()
            DBCommand.Dispose()
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Reads every adjustment row of one flower order shipment. A supplied ContextCommand is reused
    ''' as-is, so the query runs on its connection and any transaction on it. Without one, the
    ''' method opens and closes its own connection.
    ''' </summary>
    Public Function GetFlowerOrderShipmentMonetaryAdjustments(Id As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As List(Of FlowerOrderShipmentMonetaryAdjustment)

        Dim DBConnection As SqlConnection
        Dim DBCommand As SqlCommand

        Dim SQL As String
        Dim Result As New List(Of FlowerOrderShipmentMonetaryAdjustment)
        Dim Rows As SqlDataReader

        If Not ContextCommand Is Nothing Then
            ' The caller's CommandType is left unchanged here, unlike on the branch that creates
            ' the command.
            DBCommand = ContextCommand
        Else
            DBConnection = New SqlClient.SqlConnection(ConnString)
            DBCommand = New SqlClient.SqlCommand
            DBConnection.Open()
            DBCommand.Connection = DBConnection
            DBCommand.CommandType = CommandType.Text
        End If

        Try
            SQL = " SELECT * FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE FlowerOrderShipmentId = " & Id.ToString
            DBCommand.CommandText = SQL

            Rows = DBCommand.ExecuteReader()

            Do While Rows.Read()
                Result.Add(LoadFlowerOrderShipmentMonetaryAdjustment(Rows))
            Loop
        Catch ex As Exception
            ' A failure returns Nothing instead of an empty list, so callers that loop over the
            ' result must expect Nothing.
            Result = Nothing
        Finally
            ' Only a connection this method opened is closed. A caller's command and connection
            ' stay open for its later statements.
            If ContextCommand Is Nothing Then
                DBConnection.Close()
                DBCommand.Dispose()
                DBConnection.Dispose()
            End If

            ' The reader is closed in both cases, which frees the caller's connection for its next
            ' command.
            If Not Rows Is Nothing AndAlso Not Rows.IsClosed Then
                Rows.Close()
                Rows.Dispose()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Maps one row of the adjustments table by column name, so the query feeding it must return
    ''' all ten columns. The last argument to Cast is True only for VendorId and BusinessType.
    ''' </summary>
    Function LoadFlowerOrderShipmentMonetaryAdjustment(ByVal DataReader As IDataReader) As FlowerOrderShipmentMonetaryAdjustment

        Dim FlowerOrderShipmentMonetaryAdjustment As New FlowerOrderShipmentMonetaryAdjustment
        FlowerOrderShipmentMonetaryAdjustment.Id = DBManagerCommon.Cast(DataReader.Item("FlowerOrderShipmentMonetaryAdjustmentId"), TypeCode.Int32, False)
        FlowerOrderShipmentMonetaryAdjustment.FlowerOrderShipmentId = DBManagerCommon.Cast(DataReader.Item("FlowerOrderShipmentId"), TypeCode.Int32, False)
        FlowerOrderShipmentMonetaryAdjustment.MonetaryAdjustmentTypeId = DBManagerCommon.Cast(DataReader.Item("MonetaryAdjustmentTypeId"), TypeCode.Int32, False)
        FlowerOrderShipmentMonetaryAdjustment.MonetaryAdjustmentName = DBManagerCommon.Cast(DataReader.Item("MonetaryAdjustmentName"), TypeCode.String, False)
        FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = DBManagerCommon.Cast(DataReader.Item("ApplicationMode"), TypeCode.Int32, False)
        FlowerOrderShipmentMonetaryAdjustment.Value = DBManagerCommon.Cast(DataReader.Item("Value"), TypeCode.Decimal, False)
        FlowerOrderShipmentMonetaryAdjustment.Amount = DBManagerCommon.Cast(DataReader.Item("Amount"), TypeCode.Decimal, False)
        FlowerOrderShipmentMonetaryAdjustment.SupplyChainRouteId = DBManagerCommon.Cast(DataReader.Item("SupplyChainRouteId"), TypeCode.Int32, False)
        FlowerOrderShipmentMonetaryAdjustment.VendorId = DBManagerCommon.Cast(DataReader.Item("VendorId"), TypeCode.Int32, True)
        FlowerOrderShipmentMonetaryAdjustment.BusinessType = DBManagerCommon.Cast(DataReader.Item("BusinessType"), TypeCode.String, True)

        Return FlowerOrderShipmentMonetaryAdjustment

    End Function
    ''' <summary>
    ''' Deletes a single adjustment by id on its own connection. Unlike the readers in this class,
    ''' it passes errors on to the caller.
    ''' </summary>
    Public Sub DeleteFlowerOrderShipmentsMonetaryAdjustment(ByVal FlowerOrderShipmentMonetaryAdjustmentId As Integer)

        Dim DBConnection As New SqlConnection(ConnString)
        Dim DBCommand As New SqlClient.SqlCommand
        Dim SQL As String

        DBConnection.Open()
        DBCommand.Connection = DBConnection

        Try
            SQL = " DELETE FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE FlowerOrderShipmentMonetaryAdjustmentId = " & FlowerOrderShipmentMonetaryAdjustmentId.ToString

            DBCommand.CommandType = CommandType.Text
            DBCommand.CommandText = SQL
            DBCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Errors are thrown again after the Finally has closed and disposed the connection and
            ' command.
            Throw ex
        Finally
            DBConnection.Close()
            DBConnection.Dispose()
            DBCommand.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Returns True when the first qryFlowerOrders row for this flower order has a shipment id.
    ''' </summary>
    Public Function PurchasedOrderIsDefinedInFlowerOrderShimpent(ByVal Id As Integer) As Boolean

        Dim DBConnection As New SqlConnection(ConnString)
        Dim DBCommand As New SqlClient.SqlCommand
        Dim SQL As String
        Dim FlowerOrderShipmentId As Integer?

        DBConnection.Open()
        DBCommand.Connection = DBConnection

        Try
            SQL = " SELECT FlowerOrderShipmentId FROM qryFlowerOrders WHERE FlowerOrderId = " & Id.ToString

            DBCommand.CommandType = CommandType.Text
            DBCommand.CommandText = SQL
            ' ExecuteScalar reads only the first row. No row, or a null or non-numeric value,
            ' makes the parse throw; the exception is caught and the result becomes False.
            FlowerOrderShipmentId = Integer.Parse(DBCommand.ExecuteScalar())
        Catch ex As Exception
            FlowerOrderShipmentId = Nothing
        Finally
            DBConnection.Close()
            DBConnection.Dispose()
            DBCommand.Dispose()
        End Try

        If FlowerOrderShipmentId.HasValue Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads the current box count of a product order line through the caller's command, so it sees
    ''' uncommitted changes made earlier in the caller's transaction.
    ''' </summary>
    Public Function GetCurrentBoxesInPOLine(ByVal POLineId As Integer, ByRef Command As SqlCommand) As Integer

        Dim SQL As String
        Dim Boxes As Integer = 0

        Try
            SQL = " SELECT Boxes FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL
            Boxes = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            ' Assigning Nothing to an Integer gives 0, so a missing line or a failed query looks
            ' the same as a line with zero boxes.
            Boxes = Nothing
        End Try

        Return Boxes

    End Function

    ''' <summary>
    ''' Same lookup as GetCurrentBoxesInPOLine for the box code, with surrounding spaces trimmed.
    ''' </summary>
    Public Function GetCurrentBoxCode(ByVal POLineId As Integer, ByRef Command As SqlCommand) As String

        Dim SQL As String
        Dim BoxCode As String

        Try
            SQL = " SELECT BoxCode FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL
            ' A missing row makes the call on the null scalar throw, which yields "". A NULL
            ' column also converts to "".
            BoxCode = Command.ExecuteScalar().ToString().Trim()
        Catch ex As Exception
            BoxCode = ""
        End Try

        Return BoxCode

    End Function
    ''' <summary>
    ''' True when at least one flower order shipment line refers to this PO line. A query failure
    ''' also returns False.
    ''' </summary>
    Public Function POLineIsDefinedInFlowerOrderShipment(ByVal POLineId As Integer, ByRef Command As SqlCommand) As Boolean

        Dim SQL As String
        Dim Count As Integer = 0

        Try
            SQL = " SELECT COUNT (*) FROM tblFlowerOrderShipmentLines WHERE POLineId = " & POLineId.ToString

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL
            Count = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Count = 0
        End Try

        If Count = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Counts shipment lines for the purchase order id with any PO type, on the caller's command.
    ''' Compare CurrentPurchaseOrderIsDefinedInFlowerOrderShimpent, which also filters by POTypeId
    ''' and opens its own connection.
    ''' </summary>
    Public Function ProductPurchaseOrderIsDefinedInFlowerOrderShimpent(ByVal PurchaseOrderId As Integer, ByRef Command As SqlCommand) As Boolean

        Dim SQL As String
        Dim Count As Integer = 0

        Try
            SQL = " SELECT COUNT (*) FROM qryFlowerOrderShipmentLines WHERE PurchaseOrderId = " & PurchaseOrderId.ToString

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL
            Count = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Count = 0
        End Try

        If Count = 0 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Because the count also matches on POTypeId, a product order and a flower order with the same
    ''' numeric id are told apart. Failures count as 0 and give False.
    ''' </summary>
    Public Function CurrentPurchaseOrderIsDefinedInFlowerOrderShimpent(ByVal PurchaseOrderId As Integer, ByVal POTypeId As Integer) As Boolean

        Dim DBConnection As New SqlConnection(ConnString)
        Dim DBCommand As New SqlClient.SqlCommand
        Dim SQL As String
        Dim Count As Integer = 0

        DBConnection.Open()
        DBCommand.Connection = DBConnection

        Try
            SQL = " SELECT COUNT (*) FROM qryFlowerOrderShipmentLines WHERE PurchaseOrderId = " & PurchaseOrderId.ToString & " AND POTypeId = " & POTypeId.ToString

            DBCommand.CommandType = CommandType.Text
            DBCommand.CommandText = SQL
            Count = Integer.Parse(DBCommand.ExecuteScalar())
        Catch ex As Exception
            Count = 0
        Finally
            DBConnection.Close()
            DBConnection.Dispose()
            DBCommand.Dispose()
        End Try

        If Count = 0 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Returns True after committing. On a failure inside the Try it rolls back and throws the
    ''' exception again, so callers do not get a False return from that path.
    ''' </summary>
    Function RecalculateFlowerPurchaseOrder(ByVal FlowerPurchaseOrderId As Integer) As Boolean
        'Here we just recalculate the total of the FlowerPurchaseOrder, and also the MonetaryAdjustments in the Shipments.
        Dim DBConnection As New SqlConnection(ConnString)
        Dim DBCommand As New SqlClient.SqlCommand
        Dim SQLTransaction As SqlTransaction

        DBConnection.Open()
        ' Lookups made through DBCommand must run after the transaction is attached to it.
        SQLTransaction = DBConnection.BeginTransaction
        DBCommand.Connection = DBConnection
        DBCommand.CommandType = CommandType.Text
        DBCommand.Transaction = SQLTransaction

        ' The shipment id and its lines are read through the transactional command. The totals are
        ' then computed from the lines table and used as the basis of every adjustment's Amount.
        Dim FlowerOrderShipmentId As Integer = GetFlowerOrderShipmentId(FlowerPurchaseOrderId, DBCommand)
        Dim FlowersDatatable As DataTable = GetFlowerOrderShipmentLinesDataTable(FlowerOrderShipmentId, DBCommand)
        Dim TotalPOAmount As Decimal = 0
        Dim TotalBoxes As Integer = 0
        Dim TotalFullBoxes As Decimal = 0
        Dim TotalStems As Integer = 0
        Dim TotalBunches As Integer = 0
        Dim TotalLines As Integer = 0

        CalculateFlowerOrderShipmentTotals(FlowersDatatable, TotalBoxes, TotalFullBoxes, TotalPOAmount, TotalStems, TotalBunches, TotalLines)
        ' Called without DBCommand, so the adjustments are read over a separate connection outside
        ' this transaction. If that read fails it returns Nothing, the For Each below throws, and
        ' the transaction is rolled back.
        Dim FlowerOrderShipmentMonetaryAdjustments As List(Of FlowerOrderShipmentMonetaryAdjustment) = GetFlowerOrderShipmentMonetaryAdjustments(FlowerOrderShipmentId)

        Try
            'Recalculating the FlowerOrderShipmentMonetaryAdjustment details. ---
            For Each MA As FlowerOrderShipmentMonetaryAdjustment In FlowerOrderShipmentMonetaryAdjustments
                Dim Amount As Decimal = 0
                Dim MAValue As Decimal = MA.Value
                ' A percentage is turned into a fraction: a Value of 5 becomes 0.05. The text
                ' replace strips any % sign before the conversion back to Decimal.
                If MA.ApplicationMode = Enums.ApplicationMode.Percentage Then
                    MAValue = MA.Value.ToString.Replace("%", "")
                    MAValue = MAValue / 100
                Else
                    ' For other modes the value goes through text and back, so its number is
                    ' unchanged, with any $ sign removed.
                    MAValue = MA.Value.ToString.Replace("$", "")
                End If

                ' The converted value replaces MA.Value and is written back by the update below,
                ' so a stored percentage of 5 is saved as 0.05.
                MA.Value = MAValue
                Amount = CalculateFlowerOrderShipmentTotalAmount(MA, TotalBoxes, TotalFullBoxes, TotalPOAmount, TotalStems, TotalBunches, TotalLines)
                MA.Amount = Amount
                ' Runs on the transactional command, so all adjustment updates commit or roll back
                ' together.
                UpdateFlowerOrderShipmentMonetaryAdjustmentTotals(MA, DBCommand)
            Next

            ' Nothing is committed until every adjustment has been updated.
            SQLTransaction.Commit()
            Return True
        Catch ex As Exception
            SQLTransaction.Rollback()
            RecalculateFlowerPurchaseOrder = False
            Throw ex
        Finally
            DBConnection.Close()
            DBConnection.Dispose()
            DBCommand.Dispose()
            SQLTransaction.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Writes only Amount and Value for one adjustment id through the caller's command, so it joins
    ''' whatever transaction that command carries. It does not open, close or commit anything.
    ''' </summary>
    Public Sub UpdateFlowerOrderShipmentMonetaryAdjustmentTotals(ByVal FlowerOrderShipmentMonetaryAdjustment As FlowerOrderShipmentMonetaryAdjustment,
                                                              ByVal Command As SqlClient.SqlCommand)

        ' Each value goes through FormatSQLString before it is placed in the statement text.
        Command.CommandText = " UPDATE tblFlowerOrderShipmentsMonetaryAdjustments SET Amount = " + FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.Amount) + "," +
                                                                                   " Value = " + FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.Value) +
                                                                                   " WHERE FlowerOrderShipmentMonetaryAdjustmentId = " + FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.Id)


        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Amount is a total times Value according to the application mode. For example, PerBox with 12
    ''' boxes and a value of 2.50 gives 30. PerOrder ignores the totals, and a mode not listed
    ''' here returns 0.
    ''' </summary>
    Public Function CalculateFlowerOrderShipmentTotalAmount(ByVal FlowerOrderShipmentMonetaryAdjustment As FlowerOrderShipmentMonetaryAdjustment, ByVal TotalBoxes As Integer,
                                                            ByVal TotalFullBoxes As Decimal,
                                                            ByVal TotalPOAmount As Decimal,
                                                            ByVal TotalStems As Integer, ByVal TotalBunches As Integer, ByVal TotalLines As Integer) As Decimal

        ' Starts at 0, which is what an application mode matching none of the branches returns.
        Dim FlowerOrderShipmentMonetaryAdjustmentAmount As Decimal

        If FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.PerBox Then
            FlowerOrderShipmentMonetaryAdjustmentAmount = TotalBoxes * FlowerOrderShipmentMonetaryAdjustment.Value
        ElseIf FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.PerFullEq Then
            ' Full-box equivalents can be fractional, so 7.5 full boxes at a value of 2 gives 15.
            FlowerOrderShipmentMonetaryAdjustmentAmount = TotalFullBoxes * FlowerOrderShipmentMonetaryAdjustment.Value
        ElseIf FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.PerBunch Then
            FlowerOrderShipmentMonetaryAdjustmentAmount = TotalBunches * FlowerOrderShipmentMonetaryAdjustment.Value
        ElseIf FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.PerStem Then
            FlowerOrderShipmentMonetaryAdjustmentAmount = TotalStems * FlowerOrderShipmentMonetaryAdjustment.Value
        ElseIf FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.PerLine Then
            FlowerOrderShipmentMonetaryAdjustmentAmount = TotalLines * FlowerOrderShipmentMonetaryAdjustment.Value
        ElseIf FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.Percentage Then
            ' Value is already a fraction here, so a TotalPOAmount of 1200 with a value of 0.05
            ' gives 60.
            FlowerOrderShipmentMonetaryAdjustmentAmount = TotalPOAmount * FlowerOrderShipmentMonetaryAdjustment.Value
        ElseIf FlowerOrderShipmentMonetaryAdjustment.ApplicationMode = Enums.ApplicationMode.PerOrder Then
            FlowerOrderShipmentMonetaryAdjustmentAmount = FlowerOrderShipmentMonetaryAdjustment.Value
        End If

        Return FlowerOrderShipmentMonetaryAdjustmentAmount

    End Function

End Class
