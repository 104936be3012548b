' Reads and writes production planning batch data: the lines of a batch, flowers needed against
' flowers dumped, over-costs applied per line, the employee assigned to a batch, the base and
' weekly production cost settings, and produced unit counts. Each method builds its SQL by
' concatenating the values it is given and opens its own connection, either directly or through
' the inherited CreateCommand and GetDataTable helpers. The methods that change several rows run
' every statement on one SqlTransaction, so either all of them are committed or none are. No
' method depends on another method of this class having been called first.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Infra.ServiceBus
Partial Public Class DBManagerProduction
    Inherits DBManagerCommon
    ''' <summary>
    ''' Returns one ProductionPlanningOrderLine for each row of
    ''' qryProductionPlanningOrdersBatchLines that belongs to the batch, in the order the reader
    ''' yields them; a batch with no rows gives an empty list rather than Nothing.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchLines(ByVal ProductionPlanningOrderBatchId As Integer) As List(Of ProductionPlanningOrderLine)

        Dim strSQL As String
        Dim dr As SqlDataReader
        Dim oCmd As New SqlClient.SqlCommand
        Dim lstProductionPlanningOrder As New List(Of ProductionPlanningOrderLine)

        oCmd.Connection = New SqlConnection(Me.connectionString)
        oCmd.CommandText = strSQL
        strSQL = "SELECT * FROM qryProductionPlanningOrdersBatchLines WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString
        Try
            oCmd.Connection.Open()

            oCmd.CommandText = strSQL
            dr = oCmd.ExecuteReader()
            While dr.Read
                Dim oProductionPlanningOrderLine As New ProductionPlanningOrderLine
                ' The batch id here and the line id below are copied without a DBNull check, so
                ' the view must never return NULL in those two columns or the conversion throws
                ' inside the Try.
                oProductionPlanningOrderLine.ProductionPlanningOrderBatchId = dr("ProductionPlanningOrderBatchId")
                ' Nullable columns are copied only when they hold a value, so a NULL leaves that
                ' property at whatever the new object's default is.
                If dr("Customer") IsNot DBNull.Value Then oProductionPlanningOrderLine.Customer = dr("Customer")
                If dr("PONumber") IsNot DBNull.Value Then oProductionPlanningOrderLine.PONumber = dr("PONumber")
                If dr("Item") IsNot DBNull.Value Then oProductionPlanningOrderLine.Item = dr("Item")
                If dr("ProductName") IsNot DBNull.Value Then oProductionPlanningOrderLine.ProductName = dr("ProductName")
                If dr("Boxes") IsNot DBNull.Value Then oProductionPlanningOrderLine.Boxes = dr("Boxes")
                If dr("Bunches") IsNot DBNull.Value Then oProductionPlanningOrderLine.Bunches = dr("Bunches")
                If dr("Stems") IsNot DBNull.Value Then oProductionPlanningOrderLine.Stems = dr("Stems")

                If dr("HardGoods") IsNot DBNull.Value Then oProductionPlanningOrderLine.Hardgoods = dr("HardGoods")
                If dr("FlowersBoxFinalCost") IsNot DBNull.Value Then oProductionPlanningOrderLine.FlowersBoxFinalCost = dr("FlowersBoxFinalCost")

                oProductionPlanningOrderLine.Id = dr("ProductionPlanningOrderLineId")
                lstProductionPlanningOrder.Add(oProductionPlanningOrderLine)
            End While
        Catch ex As Exception
            ' An exception during the read closes the connection and is rethrown, so no partial
            ' list is returned.
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            Throw ex
        Finally
            ' On success the connection is still open here and gets closed; after the catch path
            ' it has already been closed and disposed, so this test is false and nothing more is
            ' done.
            If oCmd.Connection.State = ConnectionState.Open Then
                oCmd.Connection.Close()
            End If
        End Try
        GetProductionPlanningOrdersBatchLines = lstProductionPlanningOrder
    End Function
    ''' <summary>
    ''' Compares, for one batch, the stems each flower was expected to need with the stems actually
    ''' dumped and what they cost, keyed by TypeId, GradeId, ColorId and VarietyId. The SQL runs as
    ''' one batch of three statements: two that fill session temp tables and a final SELECT whose
    ''' rows become the DataTable, followed by drops of both temp tables.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchFlowersDetail(ByVal ProductionPlanningOrderBatchId As Integer) As DataTable

        ' First table, #FlowersDumped: one row per flower key with StemsUsed = SUM(Pack * Stems)
        ' and RealCost = SUM(Pack * Stems * StemCost). For example, Pack 10, Stems 25 and StemCost
        ' 0.30 give 250 stems and 75.0000. The casts to Decimal(28,4) keep the fractional stem
        ' cost instead of letting the product follow the column types.
        Dim strSQL As String = " SELECT qryFlowersDumped.TypeId, qryFlowersDumped.GradeId, qryFlowersDumped.ColorId, qryFlowersDumped.VarietyId, " _
                            & "ProductionPlanningOrderBatchId, Name AS FlowerName, SUM(Pack * Stems) AS StemsUsed, SUM(CAST(Pack AS Decimal(28,4)) * CAST(Stems AS Decimal(28,4)) * CAST(StemCost AS Decimal(28,4))) AS RealCost, " _
                            & "  tblJalreRiaFlowersDictionary.Code AS FlowerCode " _
                            & " INTO #FlowersDumped " _
                            & " FROM qryFlowersDumped LEFT OUTER JOIN tblJalreRiaFlowersDictionary ON  qryFlowersDumped.TypeId = tblJalreRiaFlowersDictionary.TypeId AND   " _
                            & " qryFlowersDumped.GradeId = tblJalreRiaFlowersDictionary.GradeId AND " _
                            & " qryFlowersDumped.ColorId = tblJalreRiaFlowersDictionary.ColorId AND   " _
                            & " qryFlowersDumped.VarietyId = tblJalreRiaFlowersDictionary.VarietyId  " _
                            & " WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString _
                            & " GROUP BY qryFlowersDumped.TypeId, qryFlowersDumped.GradeId, qryFlowersDumped.ColorId, qryFlowersDumped.VarietyId, ProductionPlanningOrderBatchId, Name, tblJalreRiaFlowersDictionary.Code " _
                            & " SELECT qryProductionPlanningOrdersBatchLinesFlowerNeeds.TypeId, qryProductionPlanningOrdersBatchLinesFlowerNeeds.GradeId, " _
                            & " qryProductionPlanningOrdersBatchLinesFlowerNeeds.ColorId, qryProductionPlanningOrdersBatchLinesFlowerNeeds.VarietyId, SUM(FlowerTotalStems) AS ExpectedStems, ProductionPlanningOrderBatchId, FlowerName, tblJalreRiaFlowersDictionary.Code AS FlowerCode, MAX(DueDate) AS DueDate " _
                            & " INTO #BatchLinesFlowerNeeds " _
                            & " FROM qryProductionPlanningOrdersBatchLinesFlowerNeeds LEFT OUTER JOIN tblJalreRiaFlowersDictionary ON  qryProductionPlanningOrdersBatchLinesFlowerNeeds.TypeId = tblJalreRiaFlowersDictionary.TypeId AND   " _
                            & " qryProductionPlanningOrdersBatchLinesFlowerNeeds.GradeId = tblJalreRiaFlowersDictionary.GradeId AND " _
                            & " qryProductionPlanningOrdersBatchLinesFlowerNeeds.ColorId = tblJalreRiaFlowersDictionary.ColorId AND   " _
                            & " qryProductionPlanningOrdersBatchLinesFlowerNeeds.VarietyId = tblJalreRiaFlowersDictionary.VarietyId  " _
                            & " WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString _
                            & " GROUP BY qryProductionPlanningOrdersBatchLinesFlowerNeeds.TypeId, qryProductionPlanningOrdersBatchLinesFlowerNeeds.GradeId,  " _
                            & " qryProductionPlanningOrdersBatchLinesFlowerNeeds.ColorId, qryProductionPlanningOrdersBatchLinesFlowerNeeds.VarietyId, ProductionPlanningOrderBatchId, FlowerName,  tblJalreRiaFlowersDictionary.Code " _
                            & " SELECT ISNULL(#BatchLinesFlowerNeeds.TypeId,#FlowersDumped.TypeId) AS TypeId ,  " _
                            & " ISNULL(#BatchLinesFlowerNeeds.GradeId, #FlowersDumped.GradeId) AS GradeId,   " _
                            & " ISNULL(#BatchLinesFlowerNeeds.ColorId,#FlowersDumped.ColorId) AS ColorId,  " _
                            & " ISNULL(#BatchLinesFlowerNeeds.Varietyid, #FlowersDumped.VarietyId) AS VarietyId,   " _
                            & " ISNULL(#BatchLinesFlowerNeeds.FlowerName,#FlowersDumped.FlowerName) AS FlowerName,  " _
                            & " SUM(#BatchLinesFlowerNeeds.ExpectedStems) AS ExpectedStems,     SUM(#FlowersDumped.StemsUsed) AS StemsUsed, " _
                            & " SUM(#FlowersDumped.RealCost) AS RealCost, " _
                            & " ISNULL(#BatchLinesFlowerNeeds.FlowerCode, #FlowersDumped.FlowerCode) AS FlowerCode,   " _
                            & " ISNULL(([dbo].[GetFlowerCost](#BatchLinesFlowerNeeds.TypeId,#BatchLinesFlowerNeeds.GradeId, " _
                            & " #BatchLinesFlowerNeeds.ColorId, " _
                            & "#BatchLinesFlowerNeeds.VarietyId,  " _
                            & " MAX(#BatchLinesFlowerNeeds.DUeDate))) " _
                            & "   , ([dbo].[GetFlowerCost](#FlowersDumped.TypeId, #FlowersDumped.GradeId, #FlowersDumped.ColorId, #FlowersDumped.VarietyId , " _
                            & " MAX(#BatchLinesFlowerNeeds.DUeDate)))) AS ExpectedCost   " _
                            & " FROM #BatchLinesFlowerNeeds FULL OUTER JOIN " _
                            & " #FlowersDumped ON   " _
                            & " #BatchLinesFlowerNeeds.ProductionPlanningOrderBatchId = #FlowersDumped.ProductionPlanningOrderBatchId AND  " _
                            & " #FlowersDumped.TypeId = #BatchLinesFlowerNeeds.TypeId AND " _
                            & " #FlowersDumped.GradeId = #BatchLinesFlowerNeeds.GradeId AND   " _
                            & " #FlowersDumped.ColorId = #BatchLinesFlowerNeeds.ColorId AND   " _
                            & " #FlowersDumped.VarietyId = #BatchLinesFlowerNeeds.VarietyId   " _
                            & " GROUP BY #BatchLinesFlowerNeeds.TypeId,#FlowersDumped.TypeId,#BatchLinesFlowerNeeds.GradeId, " _
                            & " #FlowersDumped.GradeId, " _
                            & " #BatchLinesFlowerNeeds.ColorId,#FlowersDumped.ColorId,  " _
                            & " #BatchLinesFlowerNeeds.Varietyid, #FlowersDumped.VarietyId,   " _
                            & " #BatchLinesFlowerNeeds.FlowerName,#FlowersDumped.FlowerName, " _
                            & " #BatchLinesFlowerNeeds.FlowerCode, #FlowersDumped.FlowerCode " _
                            & " drop table #FlowersDumped " _
                            & " drop table #BatchLinesFlowerNeeds "
        ' The final SELECT uses a FULL OUTER JOIN, so it returns flowers that were only planned,
        ' flowers that were only dumped, and flowers that were both. Each ISNULL takes the planned
        ' side first and the dumped side when no plan exists. ExpectedCost calls dbo.GetFlowerCost
        ' with the planned key and the latest DueDate. For a flower that was only dumped, it falls
        ' back to the dumped key, but the date argument is still taken from the planned side and
        ' is therefore NULL. ExpectedStems is NULL for dumped-only flowers, and StemsUsed and
        ' RealCost are NULL for planned-only flowers.
        Return Me.GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' Returns dumped flowers for one batch broken down further than the detail query above. There
    ''' is one row per flower key and purchase order line, carrying the POId, PODueDate, Vendor and
    ''' StemCost. StemsUsed and RealCost are computed the same way, but per PO line.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchPOFlowersDetail(ByVal ProductionPlanningOrderBatchId As Integer) As DataTable

        Dim strSQL As String = " SELECT qryFlowersDumped.TypeId, qryFlowersDumped.GradeId, qryFlowersDumped.ColorId, qryFlowersDumped.VarietyId, " _
                            & "ProductionPlanningOrderBatchId, Name AS FlowerName, SUM(Pack * Stems) AS StemsUsed, SUM(CAST(Pack AS Decimal(28,4)) * CAST(Stems AS Decimal(28,4)) * CAST(StemCost AS Decimal(28,4))) AS RealCost, " _
                            & "  tblJalreRiaFlowersDictionary.Code AS FlowerCode, qryFlowersDumped.POId, qryFlowersDumped.PODueDate, qryFlowersDumped.Vendor, qryFlowersDumped.StemCost,qryFlowersDumped.POLineId " _
                            & " FROM qryFlowersDumped LEFT OUTER JOIN tblJalreRiaFlowersDictionary ON  qryFlowersDumped.TypeId = tblJalreRiaFlowersDictionary.TypeId AND   " _
                            & " qryFlowersDumped.GradeId = tblJalreRiaFlowersDictionary.GradeId AND " _
                            & " qryFlowersDumped.ColorId = tblJalreRiaFlowersDictionary.ColorId AND   " _
                            & " qryFlowersDumped.VarietyId = tblJalreRiaFlowersDictionary.VarietyId  " _
                            & " WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString _
                            & " GROUP BY qryFlowersDumped.TypeId, qryFlowersDumped.GradeId, qryFlowersDumped.ColorId, qryFlowersDumped.VarietyId, ProductionPlanningOrderBatchId, Name, tblJalreRiaFlowersDictionary.Code, " _
                            & " qryFlowersDumped.POId, qryFlowersDumped.PODueDate, qryFlowersDumped.Vendor, qryFlowersDumped.StemCost , qryFlowersDumped.POLineId "
        ' No temp tables are involved, so this is a single SELECT whose rows map directly to the
        ' returned DataTable.
        Return Me.GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Writes FlowersBoxFinalCost for each listed order line in one transaction and returns True
    ''' only after the commit. Any error, including a failed update, is caught, the transaction is
    ''' rolled back and the method returns False instead of throwing. Opening the connection happens
    ''' outside the Try, so a connection failure does propagate as an exception.
    ''' </summary>
    Public Function ApplyProductionPlanningOrderBatchLinesFlowersOverCost(ByVal ProductionPlanningOrderLineIds As List(Of Integer), ByVal Costs As List(Of Decimal)) As Boolean
        Dim oCn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim t As SqlTransaction
        Dim ManufacturingIds As String
        Dim Rollback As Boolean = False
        oCn.Open()
        t = oCn.BeginTransaction
        cmd.Connection = oCn
        cmd.Transaction = t

        Try
            ' Costs are paired with ids by position through IndexOf. With duplicate ids, every
            ' occurrence takes the cost at the first occurrence's position. A Costs list shorter
            ' than the ids makes Item throw, which ends in a rollback and False.
            For Each OrderLineId In ProductionPlanningOrderLineIds
                cmd.CommandText = "UPDATE tblProductionPlanningOrderLines SET  " + _
                "FlowersBoxFinalCost = " + FormatSQLString(Costs.Item(ProductionPlanningOrderLineIds.IndexOf(OrderLineId))) + _
                " WHERE ProductionPlanningOrderLineId = " + OrderLineId.ToString
                cmd.ExecuteNonQuery()
                ManufacturingIds = ManufacturingIds & OrderLineId.ToString & ","
            Next

            ' With an empty id list, ManufacturingIds is still Nothing at this point, so the call
            ' fails. The catch then rolls back, and the method returns False even though nothing
            ' was updated.
            ManufacturingIds = ManufacturingIds.Remove(ManufacturingIds.Length - 1, 1)

            t.Commit()
            Rollback = True

        Catch ex As Exception
            t.Rollback()
            Rollback = False
        Finally
            oCn.Close()
            cmd.Dispose()
            oCn.Dispose()
        End Try
        Return Rollback

    End Function
    ''' <summary>
    ''' Works like the flowers method but writes HardgoodsOverCostApplied on each line, then rolls
    ''' the per-line values up into the owning batches. Everything happens in the same transaction
    ''' and ends with the same True-on-commit, False-on-rollback result.
    ''' </summary>
    Public Function ApplyProductionPlanningOrderBatchLinesHardgoodsOverCost(ByVal ProductionPlanningOrderLineIds As List(Of Integer), ByVal Costs As List(Of Decimal)) As Boolean
        Dim oCn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim t As SqlTransaction
        Dim ManufacturingIds As String
        Dim Rollback As Boolean = False
        oCn.Open()
        t = oCn.BeginTransaction
        cmd.Connection = oCn
        cmd.Transaction = t

        Try
            For Each OrderLineId In ProductionPlanningOrderLineIds
                cmd.CommandText = "UPDATE tblProductionPlanningOrderLines SET  " + _
                "HardgoodsOverCostApplied = " + FormatSQLString(Costs.Item(ProductionPlanningOrderLineIds.IndexOf(OrderLineId))) + _
                " WHERE ProductionPlanningOrderLineId = " + OrderLineId.ToString
                cmd.ExecuteNonQuery()
                ' Collects a comma-separated id list for the batch rollup below. For example, ids
                ' 5 and 9 give "5,9,", and the trailing comma is removed before use.
                ManufacturingIds = ManufacturingIds & OrderLineId.ToString & ","
            Next

            ManufacturingIds = ManufacturingIds.Remove(ManufacturingIds.Length - 1, 1)

            ' Recomputes the batch total as the SUM of HardgoodsOverCostApplied over all of the
            ' batch's lines, not only the ones just changed. It must run after the line updates so
            ' that the SUM reads the new values inside the open transaction. Only batches that own
            ' at least one listed line are touched. A batch whose lines are all NULL gets NULL.
            cmd.CommandText = " UPDATE tblProductionPlanningOrdersBatch SET  " & _
                " HardgoodsOverCostApplied = (SELECT SUM(qryProductionPlanningOrdersBatchLines.HardgoodsOverCostApplied) FROM  " & _
                " qryProductionPlanningOrdersBatchLines WHERE qryProductionPlanningOrdersBatchLines.ProductionPlanningOrderBatchId = tblProductionPlanningOrdersBatch.ProductionPlanningOrderBatchId) " & _
                " WHERE tblProductionPlanningOrdersBatch.ProductionPlanningOrderBatchId IN( " & _
                " SELECT ProductionPlanningOrderBatchId FROM qryProductionPlanningOrdersBatchLines WHERE ProductionPlanningOrderLineId IN(" & ManufacturingIds & ")) "

            cmd.ExecuteNonQuery()

            t.Commit()
            Rollback = True

        Catch ex As Exception
            t.Rollback()
            Rollback = False
        Finally
            oCn.Close()
            cmd.Dispose()
            oCn.Dispose()
        End Try
        Return Rollback

    End Function
    ''' <summary>
    ''' Sets the EmployeeId of one batch row. If no batch has that id, the update affects zero rows
    ''' and the method still returns normally. Errors are rethrown after the connection and command
    ''' are released in Finally.
    ''' </summary>
    Public Sub AssignEmployeeInProductionPlanningOrderBatch(ByVal EmployeeId As Integer, ByVal ProductionPlanningOrderBatchId As Integer)

        Dim strSQL As String
        Dim oCmd As New SqlClient.SqlCommand

        oCmd.Connection = New SqlConnection(Me.connectionString)

        Try
            oCmd.Connection.Open()

            strSQL = "  UPDATE tblProductionPlanningOrdersBatch "
            strSQL = strSQL & " SET EmployeeId = " & EmployeeId.ToString
            strSQL = strSQL & "  WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the production cost settings in one transaction and returns True when it commits.
    ''' On any error it rolls back and rethrows, so a caller never actually receives False. The Id
    ''' properties of the objects passed in are set before the commit and are not reset by a
    ''' rollback.
    ''' </summary>
    Public Function SaveProductionCosts(ByVal BaseProductionCost As BaseProductionCost, ByVal WeeklyProductionCosts As List(Of WeeklyProductionCost)) As Boolean
        Dim oCn As New SqlConnection(Me.ConnString)
        Dim t As SqlTransaction
        Dim oCmd As New SqlCommand
        Dim strSQL As String = ""
        Dim oRetval As Boolean = False
        Try
            oCn.Open()
            t = oCn.BeginTransaction
            oCmd.Connection = oCn
            oCmd.CommandType = CommandType.Text
            oCmd.Transaction = t
            Dim BaseProductionCostId As Integer
            ' Every existing base cost row is deleted, so after a commit tblBaseProductionCost
            ' holds exactly the one row inserted below.
            strSQL = "DELETE FROM tblBaseProductionCost"
            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()
            ''save base production costs
            BaseProductionCostId = GetNextID("tblBaseProductionCost", "BaseProductionCostId", oCmd)
            BaseProductionCost.Id = BaseProductionCostId
            strSQL = "INSERT INTO [dbo].[tblBaseProductionCost](" + _
                "[BaseProductionCostId]," + _
                "[FlowersShrinkPercentage]," + _
                "[HardgoodsShrinkPercentage]," + _
                "[LaborCost]," + _
                "[LaborPercentage]," + _
                "[OverheadCost]," + _
                "[OverheadPercentage]," + _
                "[NetMarginPercentage] " + _
                ",[BoxShrinkPercentage])" + _
                                       "VALUES (" + FormatSQLString(BaseProductionCost.Id) + "," + _
                                       FormatSQLString(BaseProductionCost.FlowersShrinkPercentage) + "," + _
                                       FormatSQLString(BaseProductionCost.HardgoodsShrinkPercentage) + "," + _
                                       FormatSQLString(BaseProductionCost.LaborCost) + "," + _
                                       FormatSQLString(BaseProductionCost.LaborPercentage) + "," + _
                                       FormatSQLString(BaseProductionCost.OverheadCost) + "," + _
                                       FormatSQLString(BaseProductionCost.OverheadPercentage) + "," + _
                                       FormatSQLString(BaseProductionCost.NetMarginPercentage) + "," + _
                                       FormatSQLString(BaseProductionCost.BoxShrinkPercentage) + ")"
            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()
            ' Only weeks present in the list are replaced, and rows for other weeks stay as they
            ' are. If the same WeekId appears twice, the second pass deletes the first pass's
            ' insert, so the later item wins. The weekly rows carry no flower or hardgoods shrink
            ' columns, so those settings live only in the base row.
            For Each oWeeklyProductionCost In WeeklyProductionCosts
                strSQL = " DELETE FROM tblWeeklyProductionCosts WHERE WeekId = " & oWeeklyProductionCost.WeekId.ToString
                oCmd.CommandText = strSQL
                oCmd.ExecuteNonQuery()
                Dim WeeklyProductionCostId As Integer
                WeeklyProductionCostId = GetNextID("tblWeeklyProductionCosts", "WeeklyProductionCostId", oCmd)
                oWeeklyProductionCost.Id = WeeklyProductionCostId
                strSQL = "INSERT INTO [dbo].[tblWeeklyProductionCosts](" + _
                    "[WeeklyProductionCostId]," + _
                    "[WeekId]," + _
                    "[LaborCost]," + _
                    "[LaborPercentage]," + _
                    "[OverheadCost]," + _
                    "[OverheadPercentage]," + _
                    "[NetMarginPercentage]," + _
                    "[BoxShrinkPercentage])" + _
                                           "VALUES (" + FormatSQLString(oWeeklyProductionCost.Id) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.WeekId) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.LaborCost) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.LaborPercentage) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.OverheadCost) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.OverheadPercentage) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.NetMarginPercentage) + "," + _
                                           FormatSQLString(oWeeklyProductionCost.BoxShrinkPercentage) + ")"
                oCmd.CommandText = strSQL
                oCmd.ExecuteNonQuery()
            Next
            t.Commit()
            oRetval = True
        Catch ex As Exception
            oRetval = False
            ' t is still Nothing if Open or BeginTransaction failed, so the rollback and dispose
            ' are guarded for that case.
            If t IsNot Nothing Then t.Rollback()
            Throw ex
        Finally
            oCn.Close()
            If t IsNot Nothing Then t.Dispose()
            oCmd.Dispose()
            oCn.Dispose()
        End Try
        Return oRetval
    End Function

    ''' <summary>
    ''' Totals the tracked Units across all planning order lines whose ReferenceLineId converts to
    ''' the given id. The outer ISNULL turns an empty match into 0, so the result is 0 rather than
    ''' Nothing when nothing was tracked. A NULL Units value counts as 0 in the sum.
    ''' </summary>
    Public Function GetProductionPlannningOrderLineProducedUnits(ByVal ManufacturingId As Integer) As Integer?
        Dim SQL As String
        Dim cmd As SqlCommand
        Dim Units As Integer? = Nothing
        Try
            SQL = " SELECT ISNULL(SUM(ISNULL(tblProductionUnitsTracking.Units, 0)),0) AS Units " & _
                   " FROM tblProductionUnitsTracking INNER JOIN tblProductionPlanningOrderLines ON tblProductionUnitsTracking.ProductionPlanningOrderLineId = tblProductionPlanningOrderLines.ProductionPlanningOrderLineId " & _
                   " WHERE CONVERT(int, tblProductionPlanningOrderLines.ReferenceLineId) = " & ManufacturingId.ToString.Trim()

            cmd = CreateCommand(SQL)

            ' The command comes from CreateCommand without an open connection, so it is opened
            ' here; CloseCommand in Finally releases it on both the success and error paths.
            cmd.Connection.Open()

            Units = cmd.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            CloseCommand(cmd)
        End Try
        Return Units
    End Function
    ''' <summary>
    ''' Returns one row per ReferenceLineId with its summed tracked Units, limited to planning
    ''' orders whose DatePlanned falls on the calendar day of ManufacturingDate. The time of day in
    ''' the argument is ignored. Lines with no tracking rows do not appear because of the inner
    ''' join.
    ''' </summary>
    Public Function GetProductionPlannningOrderLineProducedUnitsDataTable(ByVal ManufacturingDate As DateTime) As DataTable
        Dim SQL As String
        Dim Units As Integer? = Nothing
        Try
            ' The day is expressed as a half-open range, from midnight of the date up to but not
            ' including midnight of the next day, so every time on that day is included. The
            ' yyyyMMdd format with the invariant culture is a form SQL Server reads the same way
            ' under any language setting.
            SQL = " SELECT tblProductionPlanningOrderLines.ReferenceLineId, ISNULL(SUM(ISNULL(tblProductionUnitsTracking.Units, 0)),0) AS Units " & _
                   " FROM tblProductionUnitsTracking INNER JOIN tblProductionPlanningOrderLines ON tblProductionUnitsTracking.ProductionPlanningOrderLineId = tblProductionPlanningOrderLines.ProductionPlanningOrderLineId " & _
                   " INNER JOIN tblProductionPlanningOrders ON tblProductionPlanningOrders.ProductionPlanningOrderId = tblProductionPlanningOrderLines.ProductionPlanningOrderId " & _
                   " WHERE tblProductionPlanningOrders.DatePlanned >= '" & ManufacturingDate.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND tblProductionPlanningOrders.DatePlanned < '" & ManufacturingDate.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' GROUP BY tblProductionPlanningOrderLines.ReferenceLineId"
            Return GetDataTable(SQL)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
