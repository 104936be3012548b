' Reads and updates flower-box inventory data in SQL Server: report datasets, box moves between
' zones and dumping reasons, leftover boxes, and product availability by order, customer or
' recipe. Most methods open their own SqlConnection from ConnectionString for a single call. Some
' reads go through inherited helpers such as GetDataTable and GetDataTableInStoredProcedure.
' Multi-step writes run on one command inside one transaction, so a box move and the recalculation
' of its production batch commit or roll back together. Box lists arrive as comma-separated
' strings. They are either handed whole to a stored procedure or expanded by AddBoxIdParameters
' into numbered parameters and read through FillDataTable.
Imports System.Data.SqlClient
Imports GS1.Controller
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Parameters
Imports JalriNo.Enums
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.BusinessEntities.Utilities
Imports JalriNo.SupplyChain.DataAccess

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "REPORT: Boxes Over In Inventory"
    ''' <summary>
    ''' Builds the report result by running the summary query and then the detail query with the
    ''' same filters, and returns both as named tables in one DataSet. FlowerTypeId defaults to -1
    ''' here, and that value is forwarded unchanged to both queries.
    ''' </summary>
    Public Function GetBoxesOverInFlowersInventory(CompanyId As Short, ZoneId As Integer, SortParameterString As String, Optional FlowerTypeId As Integer = -1) As DataSet
        Dim dsBoxesOver As New DataSet

        Dim dtBoxesOverSummary As New DataTable
        dtBoxesOverSummary = GetBoxesOverInFlowersInventorySummary(CompanyId, ZoneId, SortParameterString, FlowerTypeId)
        ' The name is set before Add because table names must be unique within a DataSet; adding a
        ' second table with an existing name would throw.
        dtBoxesOverSummary.TableName = "dtBoxesOverSummary"
        dsBoxesOver.Tables.Add(dtBoxesOverSummary)
        dtBoxesOverSummary.Dispose()

        Dim dtBoxesOverDetail As New DataTable
        dtBoxesOverDetail = GetBoxesOverInFlowersInventoryDetail(CompanyId, ZoneId, SortParameterString, FlowerTypeId)
        dtBoxesOverDetail.TableName = "dtBoxesOverDetail"
        dsBoxesOver.Tables.Add(dtBoxesOverDetail)
        dtBoxesOverDetail.Dispose()

        Return dsBoxesOver
    End Function

    ''' <summary>
    ''' When called from GetBoxesOverInFlowersInventory, the -1 default arrives as a nullable that
    ''' has a value, not as Nothing. Opening the connection before Fill makes the adapter leave it
    ''' open, and the Using block closes it.
    ''' </summary>
    Protected Function GetBoxesOverInFlowersInventorySummary(CompanyId As Short, ZoneId As Integer, SortParameterString As String, Optional FlowerTypeId As Integer? = Nothing) As DataTable
        Dim dtBoxesOverSummary As New DataTable

        Using cnx As New SqlConnection(ConnectionString)
            Using cmd As New SqlCommand("[dbo].[GetBoxesOverInFlowersInventorySummary]", cnx)
                cmd.CommandType = Data.CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ZoneId", ZoneId)
                cmd.Parameters.AddWithValue("@FlowerTypeId", FlowerTypeId)
                ' The sort string is sent as a plain parameter value, so the ordering is decided
                ' inside the procedure.
                cmd.Parameters.AddWithValue("@SortParameter", SortParameterString)

                cmd.Connection.Open()

                Using da As New SqlDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(dtBoxesOverSummary)
                End Using
            End Using
        End Using

        Return dtBoxesOverSummary
    End Function

    Protected Function GetBoxesOverInFlowersInventoryDetail(CompanyId As Short, ZoneId As Integer, SortParameterString As String, Optional FlowerTypeId As Integer = -1) As DataTable
        Dim dtBoxesOverDetail As New DataTable

        Using cnx As New SqlConnection(ConnectionString)
            Using cmd As New SqlCommand("[dbo].[GetBoxesOverInFlowersInventoryDetail]", cnx)
                cmd.CommandType = Data.CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CompanyId", CompanyId)
                cmd.Parameters.AddWithValue("@ZoneId", ZoneId)
                cmd.Parameters.AddWithValue("@FlowerTypeId", FlowerTypeId)
                cmd.Parameters.AddWithValue("@SortParameter", SortParameterString)

                cmd.Connection.Open()

                Using da As New SqlDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(dtBoxesOverDetail)
                End Using
            End Using
        End Using

        Return dtBoxesOverDetail
    End Function

#End Region


    ''' <summary>
    ''' Mirrors the boxes-over report for missed boxes. Here FlowerTypeId defaults to Nothing, so a
    ''' call without it passes an empty nullable to both queries.
    ''' </summary>
    Public Function GetBoxesMissedInFlowersInventory(CompanyId As Short, ZoneId As Integer, SortParameterString As String, Optional FlowerTypeId As Integer? = Nothing) As DataSet
        Dim dsBoxesMissed As New DataSet

        Dim dtBoxesMissedSummary As New DataTable
        dtBoxesMissedSummary = GetBoxesMissedInFlowersInventorySummary(CompanyId, ZoneId, SortParameterString, FlowerTypeId)
        dtBoxesMissedSummary.TableName = "dtBoxesMissedSummary"
        dsBoxesMissed.Tables.Add(dtBoxesMissedSummary)
        dtBoxesMissedSummary.Dispose()

        Dim dtBoxesMissedDetail As New DataTable
        dtBoxesMissedDetail = GetBoxesMissedInFlowersInventoryDetail(CompanyId, ZoneId, SortParameterString, FlowerTypeId)
        dtBoxesMissedDetail.TableName = "dtBoxesMissedDetail"
        dsBoxesMissed.Tables.Add(dtBoxesMissedDetail)
        dtBoxesMissedDetail.Dispose()

        Return dsBoxesMissed
    End Function

    Protected Function GetBoxesMissedInFlowersInventorySummary(CompanyId As Short, ZoneId As Integer, SortParameterString As String, Optional FlowerTypeId As Integer? = Nothing) As DataTable
        Dim dtBoxesMissedSummary As New DataTable

        Using cnx As New SqlConnection(ConnectionString)
            Using cmd As New SqlCommand("[dbo].[GetBoxesMissedInFlowersInventorySummary]", cnx)
                cmd.CommandType = Data.CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ZoneId", ZoneId)
                ' When FlowerTypeId is Nothing, AddWithValue stores a null Value, and SqlClient
                ' does not send such a parameter. The procedure's own handling of a missing
                ' @FlowerTypeId then applies.
                cmd.Parameters.AddWithValue("@FlowerTypeId", FlowerTypeId)
                cmd.Parameters.AddWithValue("@SortParameter", SortParameterString)

                cmd.Connection.Open()

                Using da As New SqlDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(dtBoxesMissedSummary)
                End Using
            End Using
        End Using


        Return dtBoxesMissedSummary
    End Function

    Protected Function GetBoxesMissedInFlowersInventoryDetail(CompanyId As Short, ZoneId As Integer, SortParameterString As String, Optional FlowerTypeId As Integer? = Nothing) As DataTable
        Dim dtBoxesMissedDetail As New DataTable

        Using cnx As New SqlConnection(ConnectionString)
            Using cmd As New SqlCommand("[dbo].[GetBoxesMissedInFlowersInventoryDetail]", cnx)
                cmd.CommandType = Data.CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CompanyId", CompanyId)
                cmd.Parameters.AddWithValue("@ZoneId", ZoneId)
                cmd.Parameters.AddWithValue("@FlowerTypeId", FlowerTypeId)
                cmd.Parameters.AddWithValue("@SortParameter", SortParameterString)

                cmd.Connection.Open()

                Using da As New SqlDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(dtBoxesMissedDetail)
                End Using
            End Using
        End Using

        Return dtBoxesMissedDetail
    End Function

    ''' <summary>
    ''' Passes the whole comma-separated BoxIds string to the procedure in one call, and the
    ''' procedure does the splitting. The 900-second timeout leaves room for long lists. Any
    ''' exception, including a failed open, is swallowed and reported only as False.
    ''' </summary>
    Public Function PullBoxesFromFlowersInventory(BoxIds As String, ZoneId As Integer) As Boolean
        Dim cnx As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim bRet As Boolean = False
        Try
            cnx.Open()
            cmd.Connection = cnx
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 900
            ' The StoredProcedure type set here replaces the Text type set two lines above, so
            ' CommandText is treated as a procedure name.
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "PullBoxesFromFlowersInventory"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ZoneId", ZoneId)
            cmd.Parameters.Add("@BoxIds", BoxIds)
            cmd.ExecuteNonQuery()
            bRet = True
        Catch
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Same shape as PullBoxesFromFlowersInventory, and it also records EmployeeName. True only
    ''' means the procedure ran without raising an error, not that any row changed.
    ''' </summary>
    Public Function LoadBoxesInFlowersInventory(BoxIds As String, ZoneId As Integer, EmployeeName As String) As Boolean
        Dim cnx As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim bRet As Boolean = False
        Try
            cnx.Open()
            cmd.Connection = cnx
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 900
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "LoadBoxesInFlowersInventory"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ZoneId", ZoneId)
            cmd.Parameters.Add("@BoxIds", BoxIds)
            cmd.Parameters.Add("@EmployeeName", EmployeeName)
            cmd.ExecuteNonQuery()
            bRet = True
        Catch
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Sends BoxIds, ReasonId and EmployeeName to LooseFlowerBoxes, with the same True/False
    ''' contract as the two methods above.
    ''' </summary>
    Public Function LooseFlowerBoxes(BoxIds As String, ReasonId As Integer, EmployeeName As String) As Boolean
        Dim cnx As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim bRet As Boolean = False
        Try
            cnx.Open()
            cmd.Connection = cnx
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 900
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "LooseFlowerBoxes"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ReasonId", ReasonId)
            cmd.Parameters.Add("@BoxIds", BoxIds)
            cmd.Parameters.Add("@EmployeeName", EmployeeName)
            cmd.ExecuteNonQuery()
            bRet = True
        Catch
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Forwards the caller's parameters unchanged to the inherited stored-procedure helper.
    ''' </summary>
    Public Function GetFlowersInventoryBoxesInBatch(ParamArray ArrayParameters() As SqlParameter) As DataTable
        Return GetDataTableInStoredProcedure("GetFlowersInventoryBoxes", ArrayParameters)
    End Function

    ''' <summary>
    ''' Attaches each caller-supplied parameter to the command; a Nothing array runs the procedure
    ''' without parameters. The catch rethrows the original exception unchanged, so callers see the
    ''' real error.
    ''' </summary>
    Public Function GetWorkOrderByIdentifier(ParamArray ArrayParameters() As SqlParameter) As DataTable
        Dim dt As New DataTable
        Try
            Using cn As New SqlConnection(ConnectionString)
                Using cm As New SqlCommand("GetWorkOrderByIdentifier", cn)
                    If Not ArrayParameters Is Nothing Then
                        For Each sp As SqlParameter In ArrayParameters
                            cm.Parameters.Add(sp)
                        Next
                    End If
                    cm.CommandType = CommandType.StoredProcedure
                    cn.Open()
                    Using dr As New SqlDataAdapter(cm)
                        dr.Fill(dt)
                    End Using
                End Using
            End Using
        Catch NoTaken As Exception
            Throw
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs a procedure named by the caller and, for a real batch id, refreshes that batch's
    ''' calculated columns, all inside one transaction. Fill keeps every result set the procedure
    ''' returns as a separate table in the DataSet.
    ''' </summary>
    Public Function MoveFlowersInventoryBoxesInBatch(ScanOrder As Integer?, ListParametros As List(Of SqlParameter), StoreProcedure As String) As DataSet
        Dim cn As New SqlConnection(ConnectionString)
        Dim myTrans As SqlTransaction
        Dim cm As New SqlCommand
        Dim ds As DataSet
        Try
            cn.Open()
            myTrans = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = myTrans
            cm.CommandTimeout = 900
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = StoreProcedure
            cm.Parameters.Clear()
            If Not ListParametros Is Nothing Then
                For Each sp As SqlParameter In ListParametros
                    cm.Parameters.Add(sp)
                Next
            End If
            Using dr As New SqlDataAdapter(cm)
                ds = New DataSet()
                dr.Fill(ds)
            End Using
            ' A Nothing ScanOrder makes this lifted comparison yield Nothing, which If treats as
            ' False. So ScanOrder 57 triggers the recalculation, while -1 or Nothing skip it.
            If ScanOrder <> -1 Then
                ' Reusing the same command keeps the recalculation on the open transaction.
                ' Clearing the parameters removes the ones added for the move procedure.
                cm.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.Clear()
                cm.Parameters.Add("@ProductionPlanningOrderBatchId", ScanOrder)
                cm.ExecuteNonQuery()
            End If
            myTrans.Commit()
        Catch NoTaken As Exception
            ' On any failure the work is rolled back and a new DataSet with no tables is returned,
            ' so a table-less result is how a failed call shows up.
            myTrans.Rollback()
            ds = New DataSet()
        Finally
            cn.Close()
            myTrans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Forwards the caller's parameters unchanged to the inherited stored-procedure helper, using
    ''' the post-harvest procedure.
    ''' </summary>
    Public Function GetPostHarvestFlowersInventoryBoxesInBatch(ParamArray ArrayParameters() As SqlParameter) As DataTable
        Return GetDataTableInStoredProcedure("GetPostHarvestFlowersInventoryBoxes", ArrayParameters)
    End Function

    ''' <summary>
    ''' Follows the same transaction flow as MoveFlowersInventoryBoxesInBatch, but calls a fixed
    ''' procedure and keeps only the first result set. Failure returns a new DataTable with no
    ''' columns.
    ''' </summary>
    Public Function MovePostHarvestFlowersInventoryBoxesInBatch(ScanOrder As Integer?, ParamArray ArrayParameters() As SqlParameter) As DataTable
        Dim cn As New SqlConnection(ConnectionString)
        Dim myTrans As SqlTransaction
        Dim cm As New SqlCommand
        Dim dt As DataTable
        Try
            cn.Open()
            myTrans = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = myTrans
            cm.CommandTimeout = 900
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "MovePostHarvestFlowersInventoryBoxes"
            cm.Parameters.Clear()
            If Not ArrayParameters Is Nothing Then
                For Each sp As SqlParameter In ArrayParameters
                    cm.Parameters.Add(sp)
                Next
            End If
            Using dr As New SqlDataAdapter(cm)
                dt = New DataTable()
                dr.Fill(dt)
            End Using
            If ScanOrder <> -1 Then
                cm.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.Clear()
                cm.Parameters.Add("@ProductionPlanningOrderBatchId", ScanOrder)
                cm.ExecuteNonQuery()
            End If
            myTrans.Commit()
        Catch NoTaken As Exception
            myTrans.Rollback()
            dt = New DataTable()
        Finally
            cn.Close()
            myTrans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Moves one box, given by its identifier, back into inventory or out to a dumping reason. It
    ''' optionally refreshes the production batch in the same transaction and returns whether the
    ''' update matched a row.
    ''' </summary>
    Public Function MoveFlowerBox(CompanyId As Short, BoxId As String, ReasonId As Integer, ZoneId As Integer, CustomerGroupId As Integer, ScanOrder As Integer?, EmployeeName As String) As Boolean
        Dim sQuery As String
        Dim bRtn As Boolean
        Dim cnx As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim myTrans As SqlClient.SqlTransaction

        Dim oDBManagerSupplyChain As New DBManagerSupplyChain(ConnectionString)
        Dim BoxIdFromIdentifier As Integer?
        Try
            cnx.Open()
            myTrans = cnx.BeginTransaction
            cmd.Connection = cnx
            cmd.CommandType = CommandType.Text
            cmd.Transaction = myTrans
            cmd.CommandTimeout = 900

            ' The lookup receives the transactional command, so it runs inside the open
            ' transaction. It turns the box identifier string into the numeric BoxId used in each
            ' WHERE clause below.
            BoxIdFromIdentifier = oDBManagerSupplyChain.GetBoxIdFromIdentifier(BoxId.ToString, cmd)

            ' ReasonId -1 returns the box to physical inventory in ZoneId and clears its dumping
            ' reason, customer group and out date.
            If ReasonId = -1 Then
                sQuery = "UPDATE tblFlowersInventory SET"
                sQuery = sQuery & " InPhysicalInventory = 1"
                sQuery = sQuery & ", DumpingReasonId = NULL"
                sQuery = sQuery & ", CustomerGroupId = NULL"
                sQuery = sQuery & ", DateOut = NULL"
                sQuery = sQuery & ", ZoneId = " & ZoneId.ToString
                sQuery = sQuery & " WHERE BoxId = " & BoxIdFromIdentifier.ToString
                sQuery = sQuery & " AND CompanyId = " & CompanyId.ToString
            ElseIf ReasonId = -2 Then

                ' ReasonId -2 does the same, and also stamps DateReturned with the server time and
                ' detaches the box from its picking order, production batch and recorded mover.
                sQuery = "UPDATE tblFlowersInventory SET"
                sQuery = sQuery & " InPhysicalInventory = 1"
                sQuery = sQuery & ", DumpingReasonId = NULL"
                sQuery = sQuery & ", CustomerGroupId = NULL"
                sQuery = sQuery & ", DateOut = NULL"
                sQuery = sQuery & ", DateReturned = GetDate() "
                sQuery = sQuery & ", InventoryPickingOrderLineBoxesPickedId = NULL"
                sQuery = sQuery & ", DateAssignedToPickingOrder = NULL"
                sQuery = sQuery & ", ProductionPlanningOrderBatchId = NULL"
                sQuery = sQuery & ", ZoneId = " & ZoneId.ToString
                sQuery = sQuery & ", MoveBoxesBy = NULL"
                sQuery = sQuery & " WHERE BoxId = " & BoxIdFromIdentifier.ToString
                sQuery = sQuery & " AND CompanyId = " & CompanyId.ToString
            Else
                ' Any other ReasonId takes the box out of physical inventory under that dumping
                ' reason and records the mover's name.
                sQuery = "UPDATE tblFlowersInventory SET"
                sQuery = sQuery & " InPhysicalInventory = NULL"
                sQuery = sQuery & ", DumpingReasonId = " & ReasonId.ToString
                If CustomerGroupId <> "-1" Then sQuery = sQuery & ", CustomerGroupId = " & CustomerGroupId.ToString
                ' The out date uses invariant-culture formatting with the seconds fixed at zero,
                ' so a move at 14:37:52 stores 14:37:00.
                sQuery = sQuery & ", DateOut = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
                ' With no ScanOrder, the batch link is written as SQL Null; with ScanOrder 57, it
                ' becomes 57.
                sQuery += ", ProductionPlanningOrderBatchId = " + IIf(Not ScanOrder.HasValue, "Null", ScanOrder.ToString) + ""
                sQuery = sQuery & ", MoveBoxesBy = " & FormatSQLString(EmployeeName)
                sQuery = sQuery & " WHERE BoxId = " & BoxIdFromIdentifier.ToString
                sQuery = sQuery & " AND CompanyId = " & CompanyId.ToString
                sQuery = sQuery & " AND StatusId = 2 " 'Boxes que no estan recibidos o bunched no pueden ser enviados a una Dumping Reason
            End If
            cmd.CommandText = sQuery
            ' A zero row count means no box matched the WHERE clause, for example because of the
            ' StatusId condition. The method then returns False, but the transaction still commits
            ' and the batch step below still runs.
            If cmd.ExecuteNonQuery() = 0 Then
                bRtn = False
            Else
                bRtn = True
            End If
            ' This branch tests HasValue, so any supplied value, including -1, runs the
            ' recalculation, unlike the -1 check in the batch methods.
            If ScanOrder.HasValue Then
                cmd.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ProductionPlanningOrderBatchId", ScanOrder)
                cmd.ExecuteNonQuery()
            End If

            myTrans.Commit()
        Catch NoTaken As Exception
            ' Any error rolls back and returns False. This includes a lookup that yields no BoxId:
            ' the WHERE clause is then left without a number and the statement fails.
            myTrans.Rollback()
            bRtn = False
        Finally
            cnx.Close()
            myTrans.Dispose()
            cmd.Dispose()
            cnx.Dispose()
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Sets a new dumping reason on a list of one company's boxes. It tries tblFlowersInventory
    ''' first, and tblFlowersInventoryLeftOver only when nothing there was reported as changed.
    ''' </summary>
    Public Function ChangeDumpingReasonId(CompanyId As Integer, DumpingReasonId As Integer, BoxIds As String) As Boolean
        Dim cnx As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim bRet As Boolean
        Dim sSql As String
        Try
            cnx.Open()
            cmd.Connection = cnx
            cmd.CommandType = CommandType.Text
            ' The box ids become @BoxId0, @BoxId1 and so on. These parameters stay on the command,
            ' so the second update can reuse the same sBoxIdList.
            Dim sBoxIdList As String = AddBoxIdParameters(BoxIds, cmd.Parameters)
            sSql = ""
            ' The 'OverrideDateTimeColumns' marker is passed to SetContextInfo before the update
            ' and replaced with an empty value right after it, so the marker is present on this
            ' session only around that update.
            sSql += " DECLARE @ContextInfo varbinary(128); "
            sSql += " SET @ContextInfo = CONVERT(varbinary(128),'OverrideDateTimeColumns') "
            sSql += " exec SetContextInfo @ContextInfo; "
            sSql += "UPDATE tblFlowersInventory SET DumpingReasonId = " + DumpingReasonId.ToString
            sSql += " WHERE CompanyId = " & CompanyId.ToString
            sSql += " AND BoxId IN (" & sBoxIdList & ")"
            sSql += " SET @ContextInfo = CONVERT(varbinary(128),'')"
            sSql += " exec SetContextInfo @ContextInfo;"
            cmd.CommandText = sSql
            ' The check reads the row count ExecuteNonQuery reports for the whole batch; only a
            ' count of zero runs the leftover-table update.
            If cmd.ExecuteNonQuery = 0 Then
                sSql = "UPDATE tblFlowersInventoryLeftOver SET DumpingReasonId = " + DumpingReasonId.ToString
                sSql += " WHERE CompanyId = " & CompanyId.ToString
                sSql += " AND BoxId IN (" & sBoxIdList & ")"
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            End If
            bRet = True
        Catch ex As Exception
            bRet = False
            Throw New Exception(ex.Message)
        Finally
            cnx.Close()
            cmd.Dispose()
            cnx.Dispose()
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Counts the inventory boxes of a sales order and recipe per production line and pack, then
    ''' reduces each count by that line's outstanding reservation.
    ''' </summary>
    Public Function SearchProductByOrder(SalesOrderId As Integer, RecipeId As Integer) As DataTable
        Dim sSql As String
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim dr As DataRow

        sSql = "SELECT POLineId, Pack, COUNT(*) AS BoxesAvailable FROM qryProductsInventory"
        sSql += " WHERE OrderId = " + SalesOrderId.ToString
        sSql += " AND RecipeId = " + RecipeId.ToString
        sSql += " GROUP BY POLineId, Pack"
        sSql += " ORDER BY POLineId, Pack"

        dt = GetDataTable(sSql)

        For Each dr In dt.Rows
            ' A line's outstanding reservation is the sum of BoxesReserved minus BoxesUsed. For
            ' example, 10 counted boxes with 6 reserved and 2 used leave 10 - 4 = 6 available.
            sSql = "SELECT SUM(BoxesReserved - BoxesUsed) AS BoxesReserved"
            sSql += " FROM tblFlowerProductionOrderLines"
            sSql += " WHERE POLineId = " + CStr(dr("POLineId"))
            dt1 = GetDataTable(sSql)
            ' If the subtraction fails, the empty Catch keeps the raw count. Changes are made to
            ' the returned table only and are never written back.
            Try
                With dr
                    .Item("BoxesAvailable") = .Item("BoxesAvailable") - dt1.Rows(0).Item("BoxesReserved")
                End With
            Catch
            End Try
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Same availability computation as SearchProductByOrder, filtered by company, customer and
    ''' recipe instead of the order.
    ''' </summary>
    Public Function SearchProductByCustomer(CompanyId As Integer, CustomerId As Integer, RecipeId As Integer) As DataTable
        Dim sSql As String
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim dr As DataRow

        sSql = "SELECT POLineId, Pack, COUNT(*) AS BoxesAvailable FROM qryProductsInventory"
        sSql += " WHERE CompanyId = " + CompanyId.ToString
        sSql += " AND CustomerId = " + CustomerId.ToString
        sSql += " AND RecipeId = " + RecipeId.ToString
        sSql += " GROUP BY POLineId, Pack"
        sSql += " ORDER BY POLineId, Pack"

        dt = GetDataTable(sSql)

        For Each dr In dt.Rows
            sSql = "SELECT SUM(BoxesReserved - BoxesUsed) AS BoxesReserved"
            sSql += " FROM tblFlowerProductionOrderLines"
            sSql += " WHERE POLineId = " + CStr(dr("POLineId"))
            dt1 = GetDataTable(sSql)
            Try
                With dr
                    .Item("BoxesAvailable") = .Item("BoxesAvailable") - dt1.Rows(0).Item("BoxesReserved")
                End With
            Catch
            End Try
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Same availability computation, filtered only by company and recipe.
    ''' </summary>
    Public Function SearchProductByRecipe(CompanyId As Integer, RecipeId As Integer) As DataTable
        Dim sSql As String
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim dr As DataRow

        sSql = "SELECT POLineId, Pack, COUNT(*) AS BoxesAvailable FROM qryProductsInventory"
        sSql += " WHERE CompanyId = " + CompanyId.ToString
        sSql += " AND RecipeId = " + RecipeId.ToString
        sSql += " GROUP BY POLineId, Pack"
        sSql += " ORDER BY POLineId, Pack"

        dt = GetDataTable(sSql)

        For Each dr In dt.Rows
            sSql = "SELECT SUM(BoxesReserved - BoxesUsed) AS BoxesReserved"
            sSql += " FROM tblFlowerProductionOrderLines"
            sSql += " WHERE POLineId = " + CStr(dr("POLineId"))
            dt1 = GetDataTable(sSql)
            Try
                With dr
                    .Item("BoxesAvailable") = .Item("BoxesAvailable") - dt1.Rows(0).Item("BoxesReserved")
                End With
            Catch
            End Try
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Inserts one box into the leftover table with the given attributes, the zone, a label date of
    ''' the server's current time and InPhysicalInventory set to 1. It returns False on any failure.
    ''' </summary>
    Public Function LoadBoxInFlowersLeftover(CompanyId As Integer, FlowerId As Integer, GradeId As Integer, ColorId As Integer, VarietyId As Integer,
                                             BoxCode As String, Pack As Integer, Stems As Integer, Cost As Single, ZoneId As Integer) As Boolean
        Dim sQuery As String
        Dim bRet As Boolean
        Dim cnx As SqlConnection
        Dim cmd As SqlCommand
        Dim BoxId As Integer
        Dim BoxId1 As Integer

        Try
            ' Takes the larger of the two values GetNextID returns for the main and leftover
            ' tables of this company. For example, 120 and 135 give BoxId 135, so the new id is
            ' not below either table's value.
            BoxId = GetNextID("tblFlowersInventory", "BoxId", "CompanyId", CStr(CompanyId))
            BoxId1 = GetNextID("tblFlowersInventoryLeftOver", "BoxId", "CompanyId", CStr(CompanyId))
            If BoxId < BoxId1 Then BoxId = BoxId1
            cnx = New SqlConnection(ConnectionString)
            cnx.Open()
            cmd = New SqlCommand
            cmd.Connection = cnx
            cmd.CommandType = CommandType.Text
            sQuery = "INSERT INTO tblFlowersInventoryLeftover (CompanyId, BoxId, TypeId, GradeId, ColorId, VarietyId, BoxCode, Pack, Stems, Cost, DateLabelsPrinted, InPhysicalInventory, ZoneId) VALUES ("
            sQuery = sQuery & CompanyId.ToString & ","
            sQuery = sQuery & BoxId.ToString & ","
            sQuery = sQuery & FlowerId.ToString & ","
            sQuery = sQuery & GradeId.ToString & ","
            sQuery = sQuery & ColorId.ToString & ","
            sQuery = sQuery & VarietyId.ToString & ","
            ' The box code is bound as @BoxCode, and a Nothing code is stored as an empty string.
            sQuery = sQuery & "@BoxCode,"
            sQuery = sQuery & Pack.ToString & ","
            sQuery = sQuery & Stems.ToString & ","
            sQuery = sQuery & Cost.ToString & ","
            sQuery = sQuery & "GETDATE(),"
            sQuery = sQuery & "1,"
            sQuery = sQuery & ZoneId.ToString
            sQuery = sQuery & ")"
            cmd.CommandText = sQuery
            cmd.Parameters.AddWithValue("@BoxCode", If(BoxCode, String.Empty))
            cmd.ExecuteNonQuery()
            bRet = True
        Catch
            bRet = False
        Finally
            cnx.Close()
            cmd.Dispose()
            cnx.Dispose()
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads general-inventory rows with status 'Leftover' whose DateLabelsPrinted falls within the
    ''' given days, ordered by BoxId.
    ''' </summary>
    Public Function GetBoxesInFlowersLeftover(CompanyId As Short, DateFrom As String, DateTo As String) As DataTable
        Dim sQuery As String
        Dim dt As DataTable

        sQuery = "SELECT * FROM qryFlowersInventory"
        sQuery = sQuery & " WHERE CompanyId = " & CompanyId.ToString
        sQuery = sQuery & " AND DateLabelsPrinted >= @DateFrom"
        sQuery = sQuery & " AND DateLabelsPrinted <= @DateTo"
        sQuery = sQuery & " AND Status = 'Leftover'"
        sQuery = sQuery & " ORDER BY BoxId"

        Using cmd As New SqlCommand(sQuery)
            ' Appending " 00:00" and " 23:59" widens the two date strings to span from the start
            ' of DateFrom to the last minute of DateTo.
            cmd.Parameters.AddWithValue("@DateFrom", DateFrom & " 00:00")
            cmd.Parameters.AddWithValue("@DateTo", DateTo & " 23:59")
            dt = FillDataTable(cmd)
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' This overload selects the given box ids from the leftover query instead of filtering by
    ''' date.
    ''' </summary>
    Public Function GetBoxesInFlowersLeftover(CompanyId As Short, BoxIds As String) As DataTable
        Dim sQuery As String
        Dim dt As DataTable

        Using cmd As New SqlCommand()
            sQuery = "SELECT * FROM qryFlowersInventoryLeftOver"
            sQuery = sQuery & " WHERE CompanyId = " & CompanyId.ToString
            sQuery = sQuery & " AND BoxId IN (" & AddBoxIdParameters(BoxIds, cmd.Parameters) & ")"
            sQuery = sQuery & " ORDER BY BoxId"

            cmd.CommandText = sQuery
            dt = FillDataTable(cmd)
        End Using

        Return dt
    End Function

    Private Function AddBoxIdParameters(BoxIds As String, Parameters As SqlParameterCollection) As String
        Dim names As New List(Of String)
        For Each sBoxId As String In If(BoxIds, String.Empty).Split(","c)
            If String.IsNullOrWhiteSpace(sBoxId) Then Continue For
            ' The name comes from names.Count, so skipped blanks leave no gaps in the numbering.
            Dim name As String = "@BoxId" & names.Count.ToString()
            Parameters.AddWithValue(name, sBoxId.Trim())
            names.Add(name)
        Next
        Return String.Join(",", names)
    End Function

    ''' <summary>
    ''' Runs a command the caller has already built as a text query. The connection is created,
    ''' opened and disposed here, but the command itself stays owned by the caller.
    ''' </summary>
    Private Function FillDataTable(cmd As SqlCommand) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(ConnectionString)
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cn.Open()
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Class
