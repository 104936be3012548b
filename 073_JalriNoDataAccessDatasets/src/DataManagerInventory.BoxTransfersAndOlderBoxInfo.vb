' Reads and updates inventory box records. It resets physical-inventory flags, builds change-log
' rows for deleted boxes, moves boxes between zones, finds an older box of the same kind as a
' given one, marks boxes as dumped, and builds label text for purchase-order boxes. Most methods
' open their own SqlConnection from _sConnString, run SQL assembled from strings, and return
' results through GetDataTable or GetDataTableFromCommand. AddIdListParameters is the shared
' helper that turns a comma list into named parameters. Methods that loop over input rows run
' every statement in one SqlTransaction, so a failure on any row undoes the earlier ones. Label
' printing calls LoadBoxesPurchaseOrderInventoryItems before GetPurchaseOrderInventoryItems and
' raises the printed event before building any text.
Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports System.Text
Imports JalriNo.BusinessEntities.Flowers
Imports System.Text.RegularExpressions
Imports System.Web
Imports GenCode128
Imports JalriNo.General.DataAccess
Imports Newtonsoft.Json
Imports GalviNor.Azure.EventGridV4

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "Methods"

    ''' <summary>
    ''' Runs two table-wide updates over tblFlowersInventory. The first drops the physical flag from
    ''' boxes that have a dumping reason. The second flags every undumped, unflagged box as physical
    ''' and clears its customer group, product and picking-order assignment. The two WHERE clauses
    ''' select disjoint rows because they test DumpingReasonId for opposite nullness. No transaction
    ''' wraps the pair, so if the second statement fails, the first stays applied.
    ''' </summary>
    Public Sub RollbackPhysicalFlowersInventory()
        Dim conn As New SqlConnection(_sConnString)
        Dim cmd As New SqlCommand

        conn.Open()
        Try
            cmd.Connection = conn
            ' The timeout is 18000 seconds, which is five hours, because both statements scan the
            ' whole inventory table.
            cmd.CommandTimeout = 18000

            cmd.CommandText = " UPDATE tblFlowersInventory SET InPhysicalInventory = NULL " & vbCrLf & _
                                " WHERE InPhysicalInventory Is Not NULL AND DumpingReasonId Is Not NULL "

            cmd.ExecuteNonQuery()

            cmd.CommandText = " UPDATE tblFlowersInventory SET InPhysicalInventory = 1 " & vbCrLf & _
                                " , CustomerGroupId = NULL, ProductId = NULL " & vbCrLf & _
                                " , InventoryPickingOrderLineBoxesPickedId = NULL, DateAssignedToPickingOrder = NULL " & vbCrLf & _
                                " WHERE InPhysicalInventory Is NULL AND DumpingReasonId Is NULL "

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds change-log rows in the GetDataTableChanges layout, with one row per order line
    ''' fetched for the ids in POLineId. The i-th fetched row is paired by position with
    ''' ArrayBoxesSelected(i) and ArrayProducts(i). Both arrays therefore need at least as many
    ''' entries as the query returns rows, or the indexing throws. An entry that is not numeric
    ''' makes Convert.ToInt32 throw.
    ''' </summary>
    Public Function FillFlowerOrderChanges(POLineId As String, UserName As String, BoxType As FlowerBoxTypes,
                                           ArrayBoxesSelected As String(), ArrayProducts As String(),
                                           FieldName As String, OrderId As Integer)
        Dim sql As String
        Dim dt As DataTable = GetDataTableChanges()
        Dim r As DataRow
        Dim dtOrderLines As DataTable
        Dim drOrderline As DataRow
        Dim i As Integer
        Dim sTable As String
        Dim cmdOrderLines As New SqlCommand
        ' For POLineId "12, 15" this adds @POLineId0 = "12" and @POLineId1 = "15" and returns
        ' "@POLineId0,@POLineId1" for the IN list.
        Dim sPOLineIds As String = AddIdListParameters(cmdOrderLines, POLineId, "POLineId")

        ' "Deleting Boxes" reads flower or product order lines depending on BoxType. Any other
        ' FieldName reads hardgood order lines. Every row written below is still tagged "Deleting
        ' Boxes".
        If FieldName = "Deleting Boxes" Then
            sTable = If(BoxType = FlowerBoxTypes.Flowers, "tblFlowerOrderLines", "tblProductOrderLines")
            sql = String.Format(" SELECT * FROM {0} WHERE POLineId IN (", sTable) & sPOLineIds & ")"
        Else
            sql = " SELECT * FROM tblHardgoodOrderLines WHERE POLineId IN (" & sPOLineIds & ")"
        End If
        cmdOrderLines.CommandText = sql
        dtOrderLines = GetDataTableFromCommand(cmdOrderLines)
        i = 0
        If FieldName = "Deleting Boxes" Then
            ' Flower rows take OrderId from each line's FlowerOrderId column. Product rows use the
            ' OrderId argument instead. Any other BoxType adds no rows, so the table comes back
            ' empty.
            If BoxType = FlowerBoxTypes.Flowers Then
                For Each drOrderline In dtOrderLines.Rows
                    r = dt.NewRow()
                    r("OrderId") = drOrderline("FlowerOrderId")
                    r("ChangeBy") = UserName.ToString()
                    r("OldValue") = Convert.ToInt32(ArrayBoxesSelected(i).ToString())
                    r("Product") = ArrayProducts(i).ToString()
                    r("FieldName") = "Deleting Boxes"
                    dt.Rows.Add(r)
                    i += 1
                Next
            ElseIf BoxType = FlowerBoxTypes.Products Then
                For Each drOrderline In dtOrderLines.Rows
                    r = dt.NewRow()
                    ' The string is converted back to Int32 by the OrderId column when it is
                    ' stored.
                    r("OrderId") = OrderId.ToString()
                    r("ChangeBy") = UserName.ToString()
                    r("OldValue") = Convert.ToInt32(ArrayBoxesSelected(i).ToString())
                    r("Product") = ArrayProducts(i).ToString()
                    r("FieldName") = "Deleting Boxes"
                    dt.Rows.Add(r)
                    i += 1
                Next
            End If
        Else
            ' Hardgood rows take OrderId from each line's HardgoodOrderId column.
            For Each drOrderline In dtOrderLines.Rows
                r = dt.NewRow()
                r("OrderId") = drOrderline("HardgoodOrderId")
                r("ChangeBy") = UserName.ToString()
                r("OldValue") = Convert.ToInt32(ArrayBoxesSelected(i).ToString())
                r("Product") = ArrayProducts(i).ToString()
                r("FieldName") = "Deleting Boxes"
                dt.Rows.Add(r)
                i += 1
            Next
        End If
        Return dt
    End Function
    Private Function AddIdListParameters(cmd As SqlCommand, Ids As String, Prefix As String) As String
        Dim names As New List(Of String)
        For Each sId As String In Ids.Split(","c)
            Dim sName As String = "@" & Prefix & names.Count.ToString()
            cmd.Parameters.AddWithValue(sName, sId.Trim())
            names.Add(sName)
        Next
        Return String.Join(",", names)
    End Function
    ''' <summary>
    ''' Binds cmd to a fresh connection and fills a new table. SqlDataAdapter.Fill opens the closed
    ''' connection and closes it again itself. The Using blocks dispose the adapter and the
    ''' connection but leave cmd for the caller.
    ''' </summary>
    Private Function GetDataTableFromCommand(cmd As SqlCommand) As DataTable
        Using conn As New SqlConnection(_sConnString)
            cmd.Connection = conn
            Using da As New SqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Defines the change-log schema filled by FillFlowerOrderChanges. OrderId and OldValue must be
    ''' set per row. NewValue defaults to 0 and Product may be null.
    ''' </summary>
    Protected Function GetDataTableChanges() As DataTable
        Dim dt As New DataTable
        Dim dc As DataColumn

        dc = New DataColumn
        dc.ColumnName = "OrderId"
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        ' Create ChangeBy column
        dc = New DataColumn
        dc.ColumnName = "ChangeBy"
        dc.DataType = Type.GetType("System.String")
        dt.Columns.Add(dc)

        ' Create LogDate column
        dc = New DataColumn
        dc.ColumnName = "LogDate"
        dc.DataType = Type.GetType("System.DateTime")
        ' The default is evaluated once, when the table is built, so every row added later gets
        ' that same time, truncated to the minute.
        dc.DefaultValue = Now.ToString("MM/dd/yyyy HH:mm")
        dt.Columns.Add(dc)

        ' Create FieldName column
        dc = New DataColumn
        dc.ColumnName = "FieldName"
        dc.DataType = Type.GetType("System.String")
        dt.Columns.Add(dc)

        ' Create OldValue column
        dc = New DataColumn
        dc.ColumnName = "OldValue"
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        ' Create NewValue column
        dc = New DataColumn
        dc.ColumnName = "NewValue"
        dc.DataType = Type.GetType("System.Int32")
        dc.DefaultValue = 0
        dt.Columns.Add(dc)

        'Create Product Column
        dc = New DataColumn
        dc.ColumnName = "Product"
        dc.DataType = Type.GetType("System.String")
        dc.AllowDBNull = True
        dt.Columns.Add(dc)


        Return dt
    End Function
    ''' <summary>
    ''' Counts boxes per zone, flower type and color. Only boxes that are physically in inventory,
    ''' have no dumping reason and have POType 0 are counted. The type and color filters are added
    ''' only when their arguments have a value.
    ''' </summary>
    Public Function GetInventoryFlowerOrderLinesBoxes(ZoneId As Integer, FlowerTypeId As Integer?, FlowerColorId As Integer?) As DataTable
        '---------------------------------------------------------------------------
        'Description: Get Inventory Flower Order Lines Boxes
        '---------------------------------------------------------------------------
        Dim sql As String

        sql = "  SELECT Zone, TypeId, ColorId, Flower, Color, COUNT(BoxId) AS Boxes "
        sql += " FROM qryFlowersInventory "
        sql += " WHERE ZoneId = " & ZoneId.ToString & " AND DumpingReasonId IS NULL "
        sql += " AND InPhysicalInventory = 1 AND POType = 0 "
        If FlowerTypeId.HasValue Then
            sql += " AND TypeId = " & Integer.Parse(FlowerTypeId.Value).ToString
        End If
        If FlowerColorId.HasValue Then
            sql += " AND ColorId = " & Integer.Parse(FlowerColorId.Value).ToString
        End If
        sql += " GROUP BY Zone, TypeId, ColorId, Flower, Color "
        sql += " ORDER BY Flower ASC, Color ASC "

        Return GetDataTable(sql)

    End Function
    ''' <summary>
    ''' For each input row, moves boxes from SourceZoneId to DestinationZoneId. The moved boxes must
    ''' be physically present, undumped and of BoxType 0, and must belong to a flower order line
    ''' with the row's TypeId and ColorId. The input table must supply those four columns. All rows
    ''' share one transaction, so an error on any row rolls back the moves of every row before it.
    ''' </summary>
    Public Sub TransferFlowerBoxes(dtFlowerOrderLines As DataTable)
        Dim Conn As New SqlConnection(_sConnString)
        Dim cmd As New SqlCommand
        Dim drFlowerOrderLine As DataRow
        Dim sTransaction As SqlTransaction

        Conn.Open()
        sTransaction = Conn.BeginTransaction()
        Try
            cmd.Connection = Conn
            cmd.Transaction = sTransaction

            For Each drFlowerOrderLine In dtFlowerOrderLines.Rows
                cmd.CommandText = " UPDATE tblFlowersInventory SET ZoneId = " + drFlowerOrderLine("DestinationZoneId").ToString() + _
                                            " WHERE ZoneId = " + drFlowerOrderLine("SourceZoneId").ToString() + _
                                            " AND DumpingReasonId IS NULL" + _
                                            " AND InPhysicalInventory = 1 AND BoxType = 0 " + _
                                            " AND POLineId IN (" + _
                                            "     SELECT POLineId FROM tblFlowerOrderLines " + _
                                            "     WHERE TypeId = " + drFlowerOrderLine("TypeId").ToString() + _
                                            "     AND ColorId = " + drFlowerOrderLine("ColorId").ToString() + _
                                            "                  )"
                cmd.ExecuteNonQuery()
            Next

            sTransaction.Commit()
        Catch ex As Exception
            sTransaction.Rollback()
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Moves every physical, undumped box of the row's POLineId and BoxType to DestinationZoneId,
    ''' whatever zone it is in now. The input table must supply those three columns. One transaction
    ''' covers all rows, as in TransferFlowerBoxes.
    ''' </summary>
    Public Sub TransferPOBoxes(dtFlowerOrderlines As DataTable)
        Dim Conn As New SqlConnection(_sConnString)
        Dim cmd As New SqlCommand
        Dim drFlowerOrderLine As DataRow
        Dim sTransaction As SqlTransaction
        Dim sb As New StringBuilder

        Conn.Open()
        sTransaction = Conn.BeginTransaction()
        Try
            cmd.Connection = Conn
            cmd.Transaction = sTransaction

            For Each drFlowerOrderLine In dtFlowerOrderlines.Rows
                ' The builder is reused for every row, so it is cleared first to drop the previous
                ' statement.
                sb.Clear()
                sb.AppendFormat(" UPDATE tblFlowersInventory SET ZoneId = {0}", drFlowerOrderLine("DestinationZoneId").ToString())
                sb.Append(" WHERE ")
                sb.Append(" DumpingReasonId IS NULL AND InPhysicalInventory = 1 ")
                sb.AppendFormat(" AND POLineId = {0}", drFlowerOrderLine("POLineId").ToString())
                sb.AppendFormat(" AND BoxType = {0}", drFlowerOrderLine("BoxType").ToString())
                cmd.CommandText = sb.ToString()
                cmd.ExecuteNonQuery()
            Next

            sTransaction.Commit()
        Catch ex As Exception
            sTransaction.Rollback()
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the POID and DateCreated of the earliest physical box that matches the given box's
    ''' type and color, and its grade and variety unless those are -1. The match must also have been
    ''' created more than 16 hours before the given box and must not be in BoxIdsToExclude. Returns
    ''' Nothing when no box qualifies. If GetFlowerInventoryBox finds no row, drBox stays Nothing
    ''' and reading its fields below throws.
    ''' </summary>
    Public Function GetOlderFlowerInventoryBoxInfo(BoxID As String, BoxIdsToExclude As List(Of String)) As DataRow
        Dim sSQL As String

        Dim dtBox As DataTable = GetFlowerInventoryBox(BoxID)
        Dim drBox As DataRow = Nothing

        If dtBox.Rows.Count > 0 Then
            drBox = dtBox.Rows(0)
        End If

        Dim oDt As DataTable

        Dim boxesToExclude As String = ""
        ' Keeps only non-empty numeric ids. For example, {"12", "", "abc", "15"} becomes "12," and
        ' then "15,", and the trailing comma is cut below to give "12,15".
        For Each i As String In BoxIdsToExclude
            If i.ToString() <> "" AndAlso IsNumeric(i) Then
                boxesToExclude &= i.ToString() & ","c
            End If
        Next
        If boxesToExclude.Length > 0 Then
            boxesToExclude = boxesToExclude.Remove(boxesToExclude.Length - 1, 1)
        End If

        sSQL = " SELECT TOP 1 POID, DateCreated FROM " & _
        " qryFlowersInventory " & _
        " WHERE " & _
        " TypeID = " & drBox("TypeId").ToString
        ' A stored -1 leaves grade unconstrained, so boxes of any grade can match. The same
        ' applies to VarietyId below.
        If drBox("GradeId") <> -1 Then
            sSQL += " AND GradeId=" + drBox("GradeId").ToString()
        End If
        If drBox("VarietyId") <> -1 Then
            sSQL += " AND VarietyId =" + drBox("VarietyId").ToString()
        End If
        sSQL += " AND ColorId = " & drBox("ColorId").ToString & _
        " AND InPhysicalInventory= 1 " & _
        If(boxesToExclude.Length > 0, " AND BoxID NOT IN(" & boxesToExclude & ")", "") & _
        " AND DateCreated  < DATEADD(HOUR,-16, CAST('" + Format(drBox("DateCreated"), "MM/dd/yy HH:mm") + "' AS DateTime))" +
        " ORDER BY DateCreated ASC"

        oDt = GetDataTable(sSQL)

        If oDt.Rows.Count > 0 Then
            Return oDt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Product counterpart of GetOlderFlowerInventoryBoxInfo. It returns every column of the
    ''' earliest physical product box that has the same RecipeId, was created more than 16 hours
    ''' before the given box and is not excluded. It returns Nothing when the identifier cannot be
    ''' resolved or no box qualifies.
    ''' </summary>
    Public Function GetOlderProductInventoryBoxInfo(BoxID As String, BoxIdsToExclude As List(Of String)) As DataRow
        Dim sSQL As String
        Dim boxesToExclude As String = ""
        Dim oDt As DataTable
        Dim iBoxId As Integer?

        Dim oDBManagerSupplyChain As New SupplyChain.DataAccess.DBManagerSupplyChain(_sConnString)
        For Each i As String In BoxIdsToExclude
            If i.ToString() <> "" AndAlso IsNumeric(i) Then
                boxesToExclude &= i.ToString() & ","c
            End If
        Next
        If boxesToExclude.Length > 0 Then
            boxesToExclude = boxesToExclude.Remove(boxesToExclude.Length - 1, 1)
        End If
        ' The resolved id decides whether to search at all, and the query filters on it.
        iBoxId = oDBManagerSupplyChain.GetBoxIdFromIdentifier(BoxID.ToString())


        Try

            If iBoxId.HasValue Then
                ' Both subqueries read the reference box through @BoxID. If that box is missing
                ' from qryProductsInventory, the subqueries yield NULL, the comparisons fail and
                ' no row comes back.
                sSQL = "SELECT TOP 1 *  FROM qryProductsInventory " + _
                           " WHERE InPhysicalInventory = 1" +
                           IIf(boxesToExclude.Length > 0, " AND  BoxID NOT IN(" + boxesToExclude + ")", "") +
                           " AND  DateCreated  < (SELECT DATEADD(HOUR,-16,DateCreated) FROM qryProductsInventory WHERE BoxID = @BoxID) " +
                           " AND  RecipeId =  " +
                           " (SELECT  RecipeId FROM qryProductsInventory WHERE BoxID = @BoxID)" +
                           " ORDER By DateCreated ASC"
            Else
                Return Nothing
            End If
            ' The single @BoxID parameter serves both places it appears in the SQL.
            Dim cmdOlder As New SqlCommand(sSQL)
            cmdOlder.Parameters.AddWithValue("@BoxID", iBoxId.Value)
            oDt = GetDataTableFromCommand(cmdOlder)

            If oDt.Rows.Count > 0 Then
                Return oDt.Rows(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Post-harvest counterpart. The reference box comes from GetFlowerInventoryBox, but its
    ''' TypeId, FlowerVarietyId, PrimaryColorId and ReceptionDate are matched against
    ''' qryPostHarvestInventory, so that row must carry those columns. The 16-hour cutoff is taken
    ''' from ReceptionDate, while the earliest match is chosen by DateCreated. Only ReceptionDate is
    ''' returned, or Nothing when no box qualifies.
    ''' </summary>
    Public Function GetOlderPostHarvestInventoryBoxInfo(BoxID As String, BoxIdsToExclude As List(Of String)) As DataRow
        Dim sSQL As String
        Dim dtBox As DataTable = GetFlowerInventoryBox(BoxID)
        Dim drBox As DataRow = Nothing
        If dtBox.Rows.Count > 0 Then
            drBox = dtBox.Rows(0)
        End If

        Dim oDt As DataTable

        Dim boxesToExclude As String = ""
        For Each i As String In BoxIdsToExclude
            If i.ToString() <> "" AndAlso IsNumeric(i) Then
                boxesToExclude &= i.ToString() & ","c
            End If
        Next
        If boxesToExclude.Length > 0 Then
            boxesToExclude = boxesToExclude.Remove(boxesToExclude.Length - 1, 1)
        End If

        sSQL = " SELECT TOP 1 ReceptionDate FROM " & _
        " qryPostHarvestInventory " & _
        " WHERE " & _
        " TypeID = " & drBox("TypeId").ToString
        ' A FlowerVarietyId of -1 leaves variety unconstrained.
        If drBox("FlowerVarietyId") <> -1 Then
            sSQL += " AND FlowerVarietyId =" + drBox("FlowerVarietyId").ToString()
        End If
        sSQL += " AND PrimaryColorId = " & drBox("PrimaryColorId").ToString & _
        " AND InPhysicalInventory= 1 " & _
        If(boxesToExclude.Length > 0, " AND BoxID NOT IN(" & boxesToExclude & ")", "") & _
        " AND ReceptionDate  < DATEADD(HOUR,-16, CAST('" + Format(drBox("ReceptionDate"), "MM/dd/yy HH:mm") + "' AS DateTime))" +
        " ORDER BY DateCreated ASC"

        oDt = GetDataTable(sSQL)

        If oDt.Rows.Count > 0 Then
            Return oDt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the first qryFlowersInventory row for BoxId. When there is no row, the exception
    ''' from Rows(0) is caught and Nothing is returned instead.
    ''' </summary>
    Public Function GetBoxInventoryStatusInfoDataTable(BoxId As Integer) As DataRow
        Dim sSQL As String
        Dim dt As DataTable
        Dim dr As DataRow

        sSQL = " SELECT * FROM qryFlowersInventory WHERE BoxId = " & BoxId.ToString()
        dt = GetDataTable(sSQL)
        Try
            dr = dt.Rows(0)
        Catch ex As Exception
            dr = Nothing
        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Returns True when at least one row in tblFlowersInventory carries the given production
    ''' planning batch id.
    ''' </summary>
    Public Function IsUsedBatchIdInventory(ProductionPlanningOrderBatchId As Integer) As Boolean
        Dim trans As SqlTransaction
        Dim cmd As New SqlCommand
        Dim con As New SqlConnection(_sConnString)
        Dim ret As Boolean

        con.Open()

        Try


            cmd.Connection = con
            cmd.Transaction = trans

            Dim sSQL As String = " SELECT COUNT(*) from tblFlowersInventory WHERE ProductionPlanningOrderbatchId = " + ProductionPlanningOrderBatchId.ToString()

            cmd.CommandText = sSQL
            Dim i As Integer

            ' ExecuteScalar returns the COUNT(*) value, which is converted implicitly to Integer
            ' for the comparison.
            i = cmd.ExecuteScalar()
            If i > 0 Then
                ret = True
            Else
                ret = False
            End If

        Catch ex As Exception
            ' Any error is passed on to the caller, so False means no inventory box uses the
            ' batch.
            Throw
        Finally
            con.Close()
            con.Dispose()
            cmd.Dispose()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Sets DumpingReasonId for each comma-separated box identifier under CompanyId, inside one
    ''' transaction. Each identifier is first resolved to a BoxId on the same command, so the lookup
    ''' also runs in that transaction. A box not found in tblFlowersInventory is updated in
    ''' tblFlowersInventoryLeftOver instead. An unresolvable identifier throws, which rolls back
    ''' every update already made. Spaces around the commas are not trimmed before lookup.
    ''' </summary>
    Public Function ChangeDumpingReasonIdByIdentifiers(CompanyId As Integer, DumpingReasonId As Integer, BoxIds As String) As Boolean
        Dim sSQL As String
        Dim cmd As New SqlCommand
        Dim conn As New SqlConnection(_sConnString)
        Dim trans As SqlTransaction
        Dim boxes() As String
        Dim boxId As String
        Dim inventoryitemId As Integer?
        Dim oDBManagerSupplyChain As New SupplyChain.DataAccess.DBManagerSupplyChain(_sConnString)

        Dim ret As Boolean

        conn.Open()
        trans = conn.BeginTransaction()

        Try
            cmd.Connection = conn
            cmd.Transaction = trans
            boxes = BoxIds.Split(",")

            For Each boxId In boxes
                inventoryitemId = oDBManagerSupplyChain.GetBoxIdFromIdentifier(boxId, cmd)

                If inventoryitemId.HasValue Then
                    sSQL = "UPDATE tblFlowersInventory SET DumpingReasonId = " + DumpingReasonId.ToString()
                    sSQL += " WHERE CompanyId = " + CompanyId.ToString()
                    sSQL += " AND BoxId = " + inventoryitemId.ToString()
                    cmd.CommandText = sSQL
                    ' Zero affected rows means the box is not in the main table under this
                    ' company, so the same change is tried on the leftover table.
                    If cmd.ExecuteNonQuery() = 0 Then
                        'Search in left over
                        sSQL = "UPDATE tblFlowersInventoryLeftOver SET DumpingReasonId = " + DumpingReasonId.ToString()
                        sSQL += " WHERE CompanyId = " + CompanyId.ToString()
                        ' The command is shared with GetBoxIdFromIdentifier, so its parameters are
                        ' cleared before adding @BoxId0. They are cleared again afterwards, so the
                        ' next identifier's lookup gets a command without them.
                        cmd.Parameters.Clear()
                        ' A single resolved id such as 57 produces "@BoxId0" with the value "57".
                        sSQL += " AND BoxId IN (" + AddIdListParameters(cmd, inventoryitemId.Value.ToString(), "BoxId") + ")"
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    End If
                Else
                    Throw New Exception("Error: Box" + boxId.ToString() + " not exist")
                End If

            Next
            trans.Commit()
            ret = True
        Catch ex As Exception
            ' ret is set before rethrowing, but the Throw means callers see the exception, not a
            ' False result.
            ret = False
            trans.Rollback()
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try
        Return ret

    End Function
    ''' <summary>
    ''' Builds label text for a purchase-order line, with one template copy per inventory item. On a
    ''' reprint it fetches the line's existing items, limited to the row's BoxesInTransit count.
    ''' Otherwise it first loads BoxesToReceive boxes and then fetches that many. The printed event
    ''' is raised before any text is built. An empty template skips all replacement and returns "".
    ''' </summary>
    Public Function PrintInventoryItemLabels(BoxesToReceive As Integer, POId As Integer, drOrderLine As DataRow, bReprint As Boolean, POType As Integer) As String


        'Se movio a datamanagerinventory

        Dim drInventoryItems As DataTable
        Dim drInventoryItem As DataRow
        Dim sLabel As String
        Dim FlorVerdeCertification As String = ""
        Dim Quantity As Integer = 0

        If bReprint = True Then
            If POType = 0 Then
                drInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), FlowerBoxTypes.Flowers)
            Else
                drInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), FlowerBoxTypes.Products)
            End If
        Else
            Dim BoxesInTransit As Integer = BoxesToReceive

            'Se movio a LoadBoxesPurchaseOrderInventoryItems()

            If POType = 0 Then
                LoadBoxesPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesInTransit, FlowerBoxTypes.Flowers, drOrderLine("Pack"), drOrderLine("BoxCode"))
                drInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesInTransit, FlowerBoxTypes.Flowers)
            Else
                LoadBoxesPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesInTransit, FlowerBoxTypes.Products, drOrderLine("Pack"), drOrderLine("BoxCode"))
                drInventoryItems = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesInTransit, FlowerBoxTypes.Products)
            End If
        End If


        SendThirdBoxPrintedEvent(drInventoryItems, drOrderLine, -1, POType, bReprint, POId)


        sLabel = ""

        Dim dtc As New DataManagerCompanies(_sConnString)
        Dim CompanyId As Integer

        Dim oDataManagerPrinting As New DataManagerPrinting(_sConnString)
        Dim sPackage As String = ""
        Dim sTemplate As String = ""

        sTemplate = oDataManagerPrinting.GetInventoryLabelTemplate(CompanyId, 0)

        If sTemplate <> "" Then
            sLabel = ""

            sPackage = CStr(drOrderLine("Name")).Trim
            ' POId is zero-padded to six digits, so 4521 becomes "004521".
            sTemplate = sTemplate.Replace("<PONumber>", Format(POId, "#000000"))
            sTemplate = sTemplate.Replace("<DatePrinted>", Format(Date.Today, "MM/dd/yy"))
            sTemplate = sTemplate.Replace("<Product>", sPackage)
            sTemplate = sTemplate.Replace("<BoxCode>", CStr(drOrderLine("BoxCode")).Trim)
            sTemplate = sTemplate.Replace("<Pack>", drOrderLine("Pack"))

            ' These placeholders have no source on a purchase-order label and are blanked so the
            ' tag text does not print.
            sTemplate = sTemplate.Replace("<FirstSegmentAWBShipment>", "")
            sTemplate = sTemplate.Replace("<FirstSegmentHomeAWB>", "")
            sTemplate = sTemplate.Replace("<LastSegmentAWBShipment>", "")
            sTemplate = sTemplate.Replace("<LastSegmentAWBHome>", "")
            sTemplate = sTemplate.Replace("<CustomerAccountNumber>", "")
            sTemplate = sTemplate.Replace("<MIdCode>", "")
            sTemplate = sTemplate.Replace("<IntegrationCode>", "")
            sTemplate = sTemplate.Replace("<Slot>", "")

            ' Optional columns such as PullDate are checked with Columns.Contains first, because
            ' drOrderLine may come from queries with different column sets. A missing column and a
            ' null value both print as blank.
            If drOrderLine.Table.Columns.Contains("PullDate") Then
                If drOrderLine("PullDate") Is DBNull.Value Then
                    sTemplate = sTemplate.Replace("<PullDate>", "")
                Else
                    sTemplate = sTemplate.Replace("<PullDate>", CStr(drOrderLine("PullDate")).Trim)
                End If
            Else
                sTemplate = sTemplate.Replace("<PullDate>", "")
            End If

            ' POType 0 labels get no vendor code. Other types print the trimmed ProductCode, or
            ' blank when it is null.
            If POType = 0 Then
                sTemplate = sTemplate.Replace("<VendorCode>", "")
            Else
                sTemplate = sTemplate.Replace("<VendorCode>", IIf(drOrderLine("ProductCode") Is DBNull.Value, "", CStr(drOrderLine("ProductCode")).Trim))
            End If

            sTemplate = sTemplate.Replace("<Vendor>", CStr(drOrderLine("Vendor")).Trim)
            sTemplate = sTemplate.Replace("<FlorVerdeCertification>", FlorVerdeCertification)


            If drOrderLine.Table.Columns.Contains("Stems") Then
                If Not drOrderLine("Stems") Is DBNull.Value Then
                    Integer.TryParse(CStr(drOrderLine("Stems")), Quantity)
                End If
            End If

            ' Quantity stays 0 when Stems is absent, null or not an integer, which prints "0
            ' Stems". A negative Stems value prints "(Combo)" with no unit.
            If Quantity < 0 Then
                sTemplate = sTemplate.Replace("<Quantity>", "(Combo)")
                sTemplate = sTemplate.Replace("<UoM>", "")
            Else
                sTemplate = sTemplate.Replace("<Quantity>", Quantity)
                sTemplate = sTemplate.Replace("<UoM>", "Stems")
            End If

            If Not drOrderLine("Reference") Is DBNull.Value Then
                sTemplate = sTemplate.Replace("<Reference>", CStr(drOrderLine("Reference")).Trim)
            Else
                sTemplate = sTemplate.Replace("<Reference>", "")
            End If

            ' With an InvoiceId, the label shows "Order# " plus the id padded to six digits and
            ' the upper-cased customer. With only a customer, the order is blank. With neither,
            ' the customer reads "OPEN INVENTORY".
            If Not drOrderLine("InvoiceId") Is DBNull.Value Then
                sTemplate = sTemplate.Replace("<Order>", "Order# " + Format(drOrderLine("InvoiceId"), "#000000"))
                sTemplate = sTemplate.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper())
            ElseIf Not drOrderLine("Customer") Is DBNull.Value Then
                sTemplate = sTemplate.Replace("<Order>", "")
                sTemplate = sTemplate.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper())
            Else
                sTemplate = sTemplate.Replace("<Order>", "")
                sTemplate = sTemplate.Replace("<Customer>", "OPEN INVENTORY")
            End If

            If drOrderLine.Table.Columns.Contains("DueDate") Then
                If drOrderLine("DueDate") Is DBNull.Value Then
                    sTemplate = sTemplate.Replace("<DueDate>", "")
                Else
                    sTemplate = sTemplate.Replace("<DueDate>", CType(drOrderLine("DueDate"), Date).ToString("MM/dd/yyyy"))
                End If
            Else
                sTemplate = sTemplate.Replace("<DueDate>", "")
            End If

            ' When the StemsPerBox column is absent, the <StemsPerBox> placeholder is left in the
            ' template untouched.
            If drOrderLine.Table.Columns.Contains("StemsPerBox") Then
                If Not drOrderLine("StemsPerBox") Is DBNull.Value Then
                    sTemplate = sTemplate.Replace("<StemsPerBox>", CStr(drOrderLine("StemsPerBox")).Trim)
                Else
                    sTemplate = sTemplate.Replace("<StemsPerBox>", "")
                End If
            End If

            ' Takes the last four characters of POLineId and pads them to four digits. For
            ' example, 1234567 gives "4567" and 42 gives "0042".
            sTemplate = sTemplate.Replace("<Line>", Format(CInt(Right(CStr(drOrderLine("POLineId")), 4)), "#0000"))
            Dim oDBManagerGeneral As New DBManagerGeneral(_sConnString)
            Dim wiscanHexakey As String
            wiscanHexakey = oDBManagerGeneral.GetWiscanHexaKey()
            ' Each item appends one copy of the template with <BoxId> set to its Identifier.
            ' ReplaceDataRFID then runs over the whole accumulated text with that item's
            ' identifier and the key read above.
            For Each drInventoryItem In drInventoryItems.Rows
                Dim sIdentifier As String = CStr(drInventoryItem("Identifier")).Trim
                sLabel = sLabel + sTemplate.Replace("<BoxId>", drInventoryItem("Identifier"))
                sLabel = ReplaceDataRFID(sLabel, wiscanHexakey, sIdentifier)
            Next
        End If
        Return sLabel
    End Function
    ''' <summary>
    ''' Returns up to Boxes inventory items for the line and type, highest
    ''' PurchaseOrderInventoryItemId first, each with its Identifier joined from tblInventoryItems.
    ''' A Boxes value of 0 yields TOP 0 and an empty table. The enum is sent as its integer value in
    ''' POTypeId.
    ''' </summary>
    Public Function GetPurchaseOrderInventoryItems(POLineId As Integer, Boxes As Integer, POType As FlowerBoxTypes) As DataTable
        Dim sql As String

        sql = " SELECT  TOP " & Boxes.ToString() & "  tblPurchaseOrderInventoryItems.*, tblInventoryItems.Identifier"
        sql += " FROM  tblPurchaseOrderInventoryItems INNER JOIN"
        sql += " tblInventoryItems ON tblPurchaseOrderInventoryItems.InventoryItemId = tblInventoryItems.InventoryItemId "
        sql += " WHERE POLineId = " & POLineId.ToString()
        sql += " AND POTypeId = " & CInt(POType).ToString()
        sql += " ORDER BY PurchaseOrderInventoryItemId DESC"

        Return GetDataTable(sql)

    End Function
#End Region
End Class
