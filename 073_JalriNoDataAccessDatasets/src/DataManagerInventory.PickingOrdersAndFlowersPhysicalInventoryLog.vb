Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.General.BusinessEntities

Imports System.Data.SqlClient
Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "Inventory Picking Orders"
    ''' <summary>
    ''' For each row of dtOrderLinesAndBoxesToMove, which must carry LineId and BoxesToMove, it
    ''' loads that sales order line through DataManagerSales and re-points up to BoxesToMove
    ''' matching boxes in tblFinalProductInventory to the line. Every update runs on one connection
    ''' inside one transaction, so an error on any row rolls back the moves of all rows and the
    ''' function returns False. True comes back only after a successful commit.
    ''' </summary>
    Public Function AssignFinalProductBoxes(ByVal dtOrderLinesAndBoxesToMove As DataTable) As Boolean
        Dim DMSales As New DataManagerSales(gConnStr)
        Dim SQLConn As New SqlConnection(gConnStr)
        Dim SQLCmd As SqlCommand
        Dim SQLTran As SqlTransaction
        Dim SQL As String = ""
        Dim OK As Boolean = False
        Dim drOrderLine As DataRow

        ' The connection is opened and the transaction begun before the Try, so an error here
        ' reaches the caller as an exception instead of a False result.
        SQLConn.Open()
        SQLTran = SQLConn.BeginTransaction()
        SQLCmd = New SqlCommand
        SQLCmd.Transaction = SQLTran
        SQLCmd.Connection = SQLConn

        Try
            For Each drSelected As DataRow In dtOrderLinesAndBoxesToMove.Rows
                ' Only the first row of GetOrderLines is used, and the line must exist: an empty
                ' result makes Rows(0) throw, which rolls back the whole batch.
                drOrderLine = DMSales.GetOrderLines(drSelected("LineId").ToString).Rows(0)

                SQL = " UPDATE tblFinalProductInventory SET "
                SQL = SQL & " LineId = " & drSelected("LineId").ToString

                SQL = SQL & " WHERE BoxId IN( "
                ' BoxesToMove caps how many boxes move. For example, BoxesToMove 3 gives TOP 3,
                ' and 0 gives TOP 0, which selects nothing and leaves the row without effect.
                SQL = SQL & " SELECT TOP " & drSelected("BoxesToMove").ToString & " BoxId FROM qryFinalProductInventory WHERE "

                ' Boxes already assigned to this line are excluded, so calling again for the same
                ' line moves further boxes instead of picking the same ones.
                SQL = SQL & " AssignedLineId <> " & drSelected("LineId").ToString & " AND "
                ' A box qualifies only when recipe, pack, pack unit and box code all equal those
                ' of the order line read above.
                SQL = SQL & " RecipeId = " & drOrderLine("RecipeId").ToString & " AND "
                SQL = SQL & " Pack = " & drOrderLine("Pack").ToString & " AND "
                SQL = SQL & " PackUnit = " & drOrderLine("PackUnit").ToString & " AND "
                SQL = SQL & " BoxCode = " & DataManagerGeneral.FormatSQLString(drOrderLine("BoxCode").ToString)
                ' For each nullable attribute the operator follows the order line's value: DBNull
                ' gives an IS test, since an equality with NULL matches no row in SQL Server. The
                ' formatted value must then read as NULL for the clause to be valid.
                SQL = SQL & " AND Name " & CObj(IIf(drOrderLine("Name") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("Name")) & " AND "
                SQL = SQL & " UPC " & CObj(IIf(drOrderLine("UPC") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("UPC")) & " AND "
                SQL = SQL & " RetailPrice  " & CObj(IIf(drOrderLine("RetailPrice") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("RetailPrice")) & " AND "
                SQL = SQL & " Slot " & CObj(IIf(drOrderLine("Slot") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("Slot")) & " AND "
                SQL = SQL & " PullDate " & CObj(IIf(drOrderLine("PullDate") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("PullDate"))

                ' Combo lines must also match the four box-level label fields. For other lines
                ' these fields are not compared, so boxes that differ only there still qualify.
                If CBool(drOrderLine("IsCombo")) = True Then
                    SQL = SQL & " AND UPCName " & CObj(IIf(drOrderLine("UPCName") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("UPCName")) & " AND "
                    SQL = SQL & " UPCBox " & CObj(IIf(drOrderLine("UPCBox") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("UPCBox")) & " AND "
                    SQL = SQL & " RetailPriceBox " & CObj(IIf(drOrderLine("RetailPriceBox") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("RetailPriceBox")) & " AND "
                    SQL = SQL & " PullDateBox " & CObj(IIf(drOrderLine("PullDateBox") Is DBNull.Value, " IS ", " = ")) & DataManagerGeneral.FormatSQLString(drOrderLine("PullDateBox"))
                End If

                ' Ordering the subquery by BoxId makes TOP pick the lowest BoxIds first, so the
                ' same inventory always yields the same boxes.
                SQL = SQL & " ORDER BY BoxId ASC "
                SQL = SQL & ")"

                ' One command object is reused for every row; it stays bound to the same
                ' transaction set up above.
                SQLCmd.CommandText = SQL
                SQLCmd.ExecuteNonQuery()
            Next

            ' OK is set before Commit, so a failing commit falls into the Catch, which resets it
            ' to False after attempting the rollback.
            OK = True
            SQLTran.Commit()
        Catch ex As Exception
            SQLTran.Rollback()
            OK = False
        Finally
            ' The connection and command are released only after the transaction has been
            ' committed or rolled back.
            SQLConn.Close()
            SQLConn.Dispose()
            SQLCmd.Dispose()
            SQLTran.Dispose()
        End Try

        Return OK
    End Function

    ''' <summary>
    ''' It builds a filter over qryPickingSaleOrderLines. -1 (or "-1" for the ID lists) turns a
    ''' filter off. A given OrderNumber takes precedence: when it is set, the due-date, customer and
    ''' carrier filters are ignored.
    ''' </summary>
    Public Function GetPickingSaleOrderLines(ByVal DueDateFrom As Date, ByVal DueDateTo As Date, ByVal OrderNumber As Integer, ByVal CustomerIDs As String, ByVal CarrierIDs As String, ByVal RecipeID As Integer, ByVal ProductName As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String = ""

        ' The product-name filter is always present. Quotes are doubled, and an empty ProductName
        ' gives '%%', which matches every non-null name.
        SQL = " SELECT * " & _
              " FROM dbo.qryPickingSaleOrderLines " & _
              " WHERE ProductName LIKE '%" & Replace(ProductName, "'", "''") & "%' "

        If RecipeID <> -1 Then SQL = SQL & " AND RecipeId = " & RecipeID.ToString

        If OrderNumber <> -1 Then
            SQL = SQL & " AND InvoiceId = " & OrderNumber.ToString
        Else
            ' A Date left at Nothing is DateTime.MinValue and skips that bound. Dates are written
            ' as yyyyMMdd with the invariant culture so the server reads them the same under any
            ' client culture. A one-day range becomes that day from 00:00 to 23:59.
            If DueDateFrom <> Nothing Then SQL = SQL & " AND DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "
            If DueDateTo <> Nothing Then SQL = SQL & " AND DueDate <= '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
            ' "-1" means all customers or all carriers. Any other value is turned into the IN list
            ' by ToIdList.
            If CustomerIDs <> "-1" Then SQL = SQL & " AND CustomerId IN (" & ToIdList(CustomerIDs) & ") "
            If CarrierIDs <> "-1" Then SQL = SQL & " AND CarrierId IN (" & ToIdList(CarrierIDs) & ") "
        End If

        ' No ORDER BY is added when SortBy is empty. Otherwise the column goes through
        ' QuoteSortColumn and the direction through SortDirection.
        If Not String.IsNullOrEmpty(SortBy) Then SQL = SQL & " ORDER BY " & QuoteSortColumn(SortBy) & " " & SortDirection(SortMode)

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Inventory chooses the source: "Bulk" reads flower order lines, whose pick records use
    ''' POTypeId 0, and "Product" reads product order lines, which use POTypeId 1. Each line gets
    ''' the totals of boxes picked and scanned so far, and only lines with boxes still in inventory
    ''' are returned.
    ''' </summary>
    Public Function GetFlowerInventoryLinesAvailableBoxes(ByVal Inventory As String, ByVal SearchText As String, _
                                                          ByVal AgeFilter As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String = ""

        If Inventory = "Bulk" Then
            ' Correlated subqueries sum the pick records of each PO line. IsNull turns a line with
            ' no pick records into 0 instead of NULL.
            SQL = " SELECT *, " & _
                  " BoxesPicked = (SELECT IsNull(SUM(Boxes),0) FROM tblInventoryPickingOrderLineBoxesPicked " & _
                  "                WHERE POTypeId = 0 AND POLineId = qryFlowerOrderLines.POLineId)," & _
                  " BoxesScanned = (SELECT IsNull(SUM(BoxesScanned),0) FROM tblInventoryPickingOrderLineBoxesPicked " & _
                  "                WHERE POTypeId = 0 AND POLineId = qryFlowerOrderLines.POLineId)" & _
                  " FROM qryFlowerOrderLines "
        ElseIf Inventory = "Product" Then
            SQL = " SELECT *, " & _
              " BoxesPicked = (SELECT IsNull(SUM(Boxes),0) FROM tblInventoryPickingOrderLineBoxesPicked " & _
              "                WHERE POTypeId = 1 AND POLineId = qryProductOrderLines.POLineId)," & _
              " BoxesScanned = (SELECT IsNull(SUM(BoxesScanned),0) FROM tblInventoryPickingOrderLineBoxesPicked " & _
              "                WHERE POTypeId = 1 AND POLineId = qryProductOrderLines.POLineId)" & _
              " FROM qryProductOrderLines "
        End If

        ' This predicate keeps only lines that still have boxes in inventory and opens the WHERE
        ' clause that the optional filters extend with AND.
        SQL = SQL & " WHERE (BoxesInInventory > 0) "

        If Not String.IsNullOrEmpty(SearchText) Then
            ' Quotes are doubled before the text goes into the LIKE patterns. The numeric ids are
            ' converted to nvarchar(10) so they can be matched as substrings along with the text
            ' columns.
            SearchText = SearchText.Replace("'", "''")
            SQL = SQL & " AND ( CONVERT(nvarchar(10), POId) LIKE '%" & SearchText & "%' OR " & _
                                " CONVERT(nvarchar(10), InvoiceId) LIKE '%" & SearchText & "%' OR " & _
                                " Reference LIKE '%" & SearchText & "%' OR " & _
                                " Vendor LIKE '%" & SearchText & "%' OR " & _
                                " Name LIKE '%" & SearchText & "%' OR " & _
                                " Code LIKE '%" & SearchText & "%' OR " & _
                                " BoxCode LIKE '%" & SearchText & "%' OR " & _
                                " Customer LIKE '%" & SearchText & "%' OR " & _
                                " CONVERT(nvarchar(10), InvoiceId) = '%" & SearchText & "%') "
        End If

        ' AgeFilter is appended as written, so the caller must pass a complete predicate that uses
        ' this view's columns.
        If Not String.IsNullOrEmpty(AgeFilter) Then
            SQL = SQL & " AND " & AgeFilter & " "
        End If

        ' SortMode is trimmed and then accepted only as ASC or DESC in any case, or as blank. "
        ' desc " becomes "desc" and passes; "UP" raises ArgumentException.
        If Not String.IsNullOrEmpty(SortMode) Then
            SortMode = SortMode.Trim()
            If Not (String.Equals(SortMode, "ASC", StringComparison.OrdinalIgnoreCase) OrElse _
                    String.Equals(SortMode, "DESC", StringComparison.OrdinalIgnoreCase) OrElse _
                    SortMode.Length = 0) Then
                Throw New ArgumentException("Invalid sort mode.", "SortMode")
            End If
        End If

        ' Unlike GetPickingSaleOrderLines, the ORDER BY here is appended unconditionally, built
        ' from the quoted SortBy and the checked SortMode.
        SQL = SQL & " ORDER BY " & QuoteSortColumn(SortBy) & " " & SortMode

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' The pick records of one picking order are collapsed to one row per PO line and its
    ''' descriptive columns, with Boxes, BoxesScanned and BoxesPending summed across the grouped
    ''' records.
    ''' </summary>
    Public Function GetInventoryPickingOrderLineBoxesPickedLists(ByVal InventoryPickingOrderId As Integer) As DataTable
        Dim SQL As String = " SELECT POType, POTypeId, POId, Vendor, Customer," _
            & " InvoiceId, POLineId, ProductName, BoxCode, Pack, " _
            & " Boxes = SUM(Boxes), BoxesScanned = SUM(BoxesScanned), BoxesPending = SUM(BoxesPending) " _
            & " FROM qryInventoryPickingOrderLineBoxesPicked " _
            & " WHERE InventoryPickingOrderId = " & InventoryPickingOrderId.ToString _
            & " GROUP BY POType, POTypeId, POId, Vendor, Customer,InvoiceId, POLineId, ProductName, BoxCode, Pack " _
            & " ORDER BY POType, POTypeId, POId, Vendor, Customer,InvoiceId, ProductName, BoxCode, Pack ASC"


        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' It returns the pick records for one sales order line. An InventoryPickingOrderId of -1 drops
    ''' that filter and returns the records of every picking order, grouped by picking order in the
    ''' sort.
    ''' </summary>
    Public Function GetInventoryPickingOrderLineBoxesPicked(ByVal InventoryPickingOrderId As Integer, ByVal OrderLineId As Integer) As DataTable
        Dim SQL As String = " SELECT *  " & _
            "FROM qryInventoryPickingOrderLineBoxesPicked  " & _
            "WHERE OrderLineId = " & OrderLineId.ToString
        If InventoryPickingOrderId <> -1 Then SQL = SQL & " AND InventoryPickingOrderId = " & InventoryPickingOrderId.ToString

        SQL = SQL & " ORDER BY InventoryPickingOrderId, InventoryPickingOrderLineBoxesPickedId ASC "
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' The lines of one picking order are returned in InventoryPickingOrderLineId order.
    ''' </summary>
    Public Function GetInventoryPickingOrderLines(ByVal InventoryPickingOrderId As Integer) As DataTable
        Dim SQL As String

        SQL = " SELECT * " & _
              " FROM qryInventoryPickingOrderLines " & _
              " WHERE InventoryPickingOrderId = " & InventoryPickingOrderId.ToString & _
              " ORDER BY InventoryPickingOrderLineId ASC "

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' It returns the flower inventory boxes that could serve this picking order: those whose
    ''' BoxType and POLineId match some pick record of the order. The added InventoryPickingOrderId
    ''' column names the picking order a box is already scanned to, and is NULL for a box not yet
    ''' linked.
    ''' </summary>
    Public Function GetInventoryPickingOrderAvailableBoxes(ByVal InventoryPickingOrderId As Integer) As DataTable
        Dim SQL As String

        ' BoxType is compared with POTypeId, so boxes are matched on the same type codes that the
        ' pick records use.
        SQL = " SELECT tblFlowersInventory.*, " & _
            " InventoryPickingOrderId = (SELECT InventoryPickingOrderId FROM qryInventoryPickingOrderLineBoxesPicked" & _
                " WHERE qryInventoryPickingOrderLineBoxesPicked.InventoryPickingOrderLineBoxesPickedId = tblFlowersInventory.InventoryPickingOrderLineBoxesPickedId) " & _
            " FROM tblFlowersInventory " & _
            " WHERE EXISTS ( " & _
                " SELECT InventoryPickingOrderLineBoxesPickedId FROM qryInventoryPickingOrderLineBoxesPicked " & _
                " WHERE tblFlowersInventory.BoxType = qryInventoryPickingOrderLineBoxesPicked.POTypeId AND " & _
                " tblFlowersInventory.POLineId = qryInventoryPickingOrderLineBoxesPicked.POLineId " & _
                " AND qryInventoryPickingOrderLineBoxesPicked.InventoryPickingOrderId = " & InventoryPickingOrderId.ToString & " ) "
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' For each pick record of the order it returns how many boxes are still pending, sorted by
    ''' POLineId.
    ''' </summary>
    Public Function GetInventoryPickingOrderBoxesNeed(ByVal InventoryPickingOrderId As Integer) As DataTable
        Dim SQL As String = " SELECT InventoryPickingOrderId, POLineId, POTypeId, InventoryPickingOrderLineBoxesPickedid, BoxesPending " & _
            " FROM qryInventoryPickingOrderLineBoxesPicked " & _
            " WHERE InventoryPickingOrderId = " & InventoryPickingOrderId.ToString & _
            " ORDER BY POLineId ASC "

        Return GetDataTable(SQL)
    End Function


    ''' <summary>
    ''' It links one box to a pick record and, in the same statement, stamps the assignment and out
    ''' dates with the server time, sets DumpingReasonId to 0 and clears InPhysicalInventory. The IS
    ''' NULL condition makes the first scan win: a second scan of the same box changes no row and
    ''' throws.
    ''' </summary>
    Public Sub ScanInventoryPickingOrderBox(ByVal BoxId As Integer, ByVal InventoryPickingOrderLineBoxesPickedId As Integer)
        Dim SQLConn As New SqlConnection(gConnStr)

        SQLConn.Open()
        Dim SQLCmd As New SqlCommand
        SQLCmd.Connection = SQLConn

        Try
            SQLCmd.CommandText = " UPDATE tblFlowersInventory SET " & _
                " InventoryPickingOrderLineBoxesPickedId = " & InventoryPickingOrderLineBoxesPickedId.ToString & "," & _
                " DateAssignedToPickingOrder = GETDATE(), " & _
                " DumpingReasonId = 0, " & _
                " DateOut = GETDATE(), " & _
                " InPhysicalInventory = NULL " & _
                " WHERE BoxId = " & BoxId.ToString & " AND " & _
                " InventoryPickingOrderLineBoxesPickedId IS NULL "

            ' Zero rows affected happens both when the box is already linked and when BoxId does
            ' not exist; both cases raise the same message.
            Dim RowsAffected As Integer = SQLCmd.ExecuteNonQuery
            If RowsAffected = 0 Then Throw New Exception("Box is already scanned for other Picking Order Line.")

        Catch ex As Exception
            Throw ex
        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
            SQLConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' For one sales order line it lists the flower pick records of its picking lines, joined to
    ''' the flower PO line, with PickedStems as Boxes × Pack × Stems. For example, 2 boxes with Pack
    ''' 10 and Stems 25 give 500. Only POTypeId 0 records are included.
    ''' </summary>
    Public Function GetInventoryPickingOrderLinesFlowerBoxesPickedStems(ByVal OrderLineId As Integer) As DataTable
        Dim SQL As String = " SELECT tblInventoryPickingOrderLineBoxesPicked.*, TypeId, GradeId, ColorId, VarietyId, Pack, Stems," & _
            " (tblInventoryPickingOrderLineBoxesPicked.Boxes * Pack * Stems) AS PickedStems " & _
            " FROM tblInventoryPickingOrderLineBoxesPicked INNER JOIN tblFlowerOrderLines ON tblInventoryPickingOrderLineBoxesPicked.POLineId = tblFlowerOrderLines.POLineId " & _
            " WHERE InventoryPickingOrderLineId IN( " & _
             " SELECT InventoryPickingOrderLineId FROM tblInventoryPickingOrderLines WHERE OrderLineId = " & OrderLineId.ToString & ") AND " & _
            " tblInventoryPickingOrderLineBoxesPicked.POTypeId = 0 "
        Return GetDataTable(SQL)
    End Function

#End Region

#Region "Physical Inventory"

    ''' <summary>
    ''' It first counts lost and over boxes for the zone and reserves the next PhysicalInventoryId,
    ''' then refuses to start when the zone has any open inventory, and finally inserts the new
    ''' record. An open inventory raises an exception, while a failed insert returns False.
    ''' </summary>
    Public Function LogFlowersPhysicalInventoryStart(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal StartedBy As String) As Boolean
        Dim SQLConn As New SqlConnection(gConnStr)
        Dim SQLCmd As New SqlCommand
        ' These counts are a snapshot taken at the start. Lost means boxes in stock not marked
        ' InPhysicalInventory; over means dumped boxes that are marked 1.
        Dim BoxesLost As Integer = CountBoxesMissedInFlowersInventory(CompanyId, ZoneId)
        Dim BoxesOver As Integer = CountBoxesOverInFlowersInventory(CompanyId, ZoneId)
        ' The id is reserved before the open-inventory check, so a refused start still costs the
        ' GetNextID call.
        Dim PhysicalInventoryId As Integer = CInt(GetNextID("tblFlowersPhysicalInventories", "PhysicalInventoryId"))
        Dim OK As Boolean = False
        SQLConn.Open()
        Try
            SQLCmd.Connection = SQLConn
            ' The check ignores FlowerTypeId, so an open inventory limited to one flower type also
            ' blocks a new start in that zone.
            SQLCmd.CommandText = "SELECT PhysicalInventoryId FROM tblFlowersPhysicalInventories WHERE ZoneId = " & ZoneId.ToString & " AND FinishedDate IS NULL "
            Dim obj As Object = SQLCmd.ExecuteScalar

            ' ExecuteScalar returns Nothing only when no row matches, so any row means an open
            ' inventory exists. The zone name for the message is read through
            ' GetFlowerStorageZone.
            If ( Not obj Is Nothing) Then
                Throw New Exception("The zone '" + GetFlowerStorageZone(ZoneId).Rows(0).Item("Name") + "' has already a active physical inventory")
            End If
        Catch ex As Exception
            ' Before rethrowing, the connection is closed and the command disposed. Throw keeps
            ' the original stack trace.
            SQLConn.Close()
            SQLCmd.Dispose()
            Throw
        End Try

        ' The same command and open connection are reused. The start date comes from
        ' dbo.GetDateApplyingOffsetTimeZone applied to GETUTCDATE.
        SQLCmd.CommandText = " INSERT INTO tblFlowersPhysicalInventories (PhysicalInventoryId, ZoneId, StartDate, StartedBy, BoxesOver, BoxesLost) " & _
            " VALUES( " & _
            PhysicalInventoryId.ToString & "," & _
            ZoneId.ToString & "," & _
            "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & _
            FormatSQLString(StartedBy) & "," & _
            BoxesOver.ToString & "," & _
            BoxesLost.ToString & _
            ")"
        Try
            SQLCmd.ExecuteNonQuery()
            OK = True
        Catch ex As Exception
            OK = False
        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
        End Try
        Return OK
    End Function

    ' Returns if exist or not an open physical inventory for a Zone for a Flower Type ID
    Public Function HasOpenedFlowersPhysicalInventory(ByVal ZoneId As Integer, Optional ByVal FlowerTypeId As Integer = -1) As Boolean
        Dim SQLConn As New SqlConnection(gConnStr)
        Dim SQLCmd As New SqlCommand
        Dim SQL As String
        Dim returnValue As Boolean = False


        ' Only open inventories, those with FinishedDate NULL, count. A FlowerTypeId of -1 accepts
        ' any type; any other value narrows the search to that type.
        SQL = "SELECT PhysicalInventoryId FROM tblFlowersPhysicalInventories WHERE "
        SQL = SQL & " ZoneId = " & ZoneId.ToString & " AND "
        SQL = SQL & " FinishedDate IS NULL "

        If FlowerTypeId <> -1 Then
            SQL = SQL & " AND FlowerTypeId =" & FlowerTypeId.ToString

        End If

        SQLConn.Open()

        Try
            With SQLCmd
                .Connection = SQLConn
                .CommandText = SQL

                Dim obj As Object = SQLCmd.ExecuteScalar

                ' A row means an open inventory exists; no row gives Nothing and False.
                If (obj Is Nothing) Then
                    returnValue = False
                Else
                    returnValue = True
                End If

            End With
        Catch ex As Exception
            Throw ex
        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
            SQLConn.Dispose()
        End Try
        Return returnValue
    End Function

    ' Return List of Flower Type ID
    Public Function HasFlowerType(ByVal ZoneId As Integer) As String
        Dim SQLConn As New SqlConnection(gConnStr)
        Dim SQLCmd As New SqlCommand
        Dim SQL As String
        Dim FlowerTypeList As String = String.Empty

        Dim oReader As SqlDataReader

        ' It returns the FlowerTypeIds of the zone's open, type-specific inventories as a
        ' comma-separated string. For example, rows 3 and 7 build ",3,7", which becomes "3,7".
        ' With no rows the result is an empty string, and a type that appears in several open rows
        ' is repeated.
        SQL = "SELECT FlowerTypeId FROM tblFlowersPhysicalInventories WHERE "
        SQL = SQL & " ZoneId = " & ZoneId.ToString & " AND "

        ' Only Records that has flower type
        SQL = SQL & " FlowerTypeId IS NOT NULL "

        ' Only Open Recived
        SQL = SQL & " AND FinishedDate IS NULL "

        SQLConn.Open()

        Try
            SQLCmd.Connection = SQLConn
            SQLCmd.CommandText = SQL

            oReader = SQLCmd.ExecuteReader

            While oReader.Read()

                FlowerTypeList = FlowerTypeList + "," + oReader.Item("FlowerTypeId").ToString

            End While

            If ( Not String.IsNullOrEmpty(FlowerTypeList)) Then
                ' Every id was added with a leading comma, so only the first character has to be
                ' removed.
                FlowerTypeList = FlowerTypeList.Remove(0, 1)
            End If
            oReader.Close()
            Return FlowerTypeList
        Catch ex As Exception
            Throw ex
        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
            SQLConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' It stamps FinishedDate on the zone's open inventories. -1 closes all of them whatever their
    ''' type; any other value closes only that type. The update succeeds, and returns True, even
    ''' when no row matches. The finish notification is sent only after a successful update.
    ''' </summary>
    Public Function LogFlowersPhysicalInventoryFinish(ByVal CompanyId As Integer, ByVal ZoneId As Integer, Optional FlowerTypeId As Integer = -1) As Boolean
        Dim SQLConn As New SqlConnection(gConnStr)
        Dim SQLCmd As New SqlCommand
        Dim OK As Boolean = False

        SQLConn.Open()
        SQLCmd.Connection = SQLConn
        If FlowerTypeId = -1 Then
            SQLCmd.CommandText = " UPDATE tblFlowersPhysicalInventories SET" & _
               " FinishedDate = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())" & _
               " WHERE ZoneId = " & ZoneId.ToString & " AND" & _
               " FinishedDate IS NULL "

        Else
            SQLCmd.CommandText = " UPDATE tblFlowersPhysicalInventories SET" & _
                           " FinishedDate = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())" & _
                           " WHERE ZoneId = " & ZoneId.ToString & " AND" & _
                           " FinishedDate IS NULL AND FlowerTypeId = " & FlowerTypeId.ToString

        End If
        Try
            SQLCmd.ExecuteNonQuery()
            OK = True
        Catch ex As Exception
            OK = False
        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
        End Try

        ' Only errors from publishing are swallowed inside the notifier. The settings reads and
        ' client setup run outside its Try, so an error there reaches this caller after the update
        ' has already been saved.
        If OK Then
            NotifyFlowersPhysicalInventoryFinish(ZoneId)
        End If

        Return OK
    End Function

    ''' <summary>
    ''' It publishes one Event Grid event of type "JalriNo.Inventory.Finished" to the endpoint and
    ''' SAS key read from AppSettings. The payload carries the zone, the inventory type and the
    ''' company code, with a new GUID id and the UTC time.
    ''' </summary>
    Private Sub NotifyFlowersPhysicalInventoryFinish(ByVal zoneId As Integer)
        Dim EventGridTopicEndpoint = System.Configuration.ConfigurationManager.AppSettings("EventGridTopicEndpoint").ToString
        Dim EventGridTopicSASKey = System.Configuration.ConfigurationManager.AppSettings("EventGridTopicSASKey").ToString

        Dim EventGridClient = New GalviNor.Azure.EventGridV4.EventGridClient(New GalviNor.Azure.EventGridV4.Models.EventGridCredentials() With {.SasKey = EventGridTopicSASKey, .ServiceURL = EventGridTopicEndpoint})

        ' The company code is read from the database, not from the caller, so every event carries
        ' the code stored there.
        Dim CompanyCode = GetCompanyCodeFromDB()

        Dim Events As New List(Of GalviNor.Azure.EventGridV4.Models.EventGridEvent)

        Dim EventData = New With {
                                    .ZoneId = zoneId,
                                    .InventoryType = "FlowersPhysicalInventory",
                                    .CompanyCode = CompanyCode
                         }

        Events.Add(New GalviNor.Azure.EventGridV4.Models.EventGridEvent() With
                            {
                              .Id = Guid.NewGuid.ToString,
                              .EventType = "JalriNo.Inventory.Finished",
                              .DataVersion = "1.0",
                              .Subject = "The physical inventory of flowers has been completed",
                              .EventTime = DateTime.UtcNow,
                              .Data = EventData
                            })

        Try

            ' Events always holds the one event added above, so the list is always published; any
            ' failure while publishing is ignored.
            If (Events.Any()) Then
                EventGridClient.PublishEvents(Events)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' It records the batch-load time and user on every open inventory of the zone, whatever its
    ''' flower type. The result is True even when no open inventory exists, since matching no rows
    ''' is not an error.
    ''' </summary>
    Public Function LogFlowersPhysicalInventoryBatchFileLoad(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal BatchFileLoadedBy As String) As Boolean
        Dim SQLConn As New SqlConnection(gConnStr)
        Dim SQLCmd As New SqlCommand
        Dim OK As Boolean = False

        SQLConn.Open()
        SQLCmd.Connection = SQLConn
        SQLCmd.CommandText = " UPDATE tblFlowersPhysicalInventories SET " & _
           " BatchFileLoadedDate = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & _
           " BatchFileLoadedBy = " & FormatSQLString(BatchFileLoadedBy) & _
           " WHERE ZoneId = " & ZoneId.ToString & " AND" & _
           " FinishedDate IS NULL "
        Try
            SQLCmd.ExecuteNonQuery()
            OK = True
        Catch ex As Exception
            OK = False
        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
        End Try
        Return OK
    End Function

    ''' <summary>
    ''' It counts, for the company and zone, the flower boxes and product boxes not marked
    ''' InPhysicalInventory, using two COUNT rows joined by UNION ALL. The two rows are added with
    ''' DataTable.Compute; for example, 12 flower and 5 product boxes give 17.
    ''' </summary>
    Public Function CountBoxesMissedInFlowersInventory(ByVal CompanyId As Integer, ByVal ZoneId As Integer) As Integer
        Dim SQL As String
        Dim dt As DataTable
        Dim Boxes As Integer

        SQL = "  SELECT COUNT(*) AS Boxes FROM qryFlowersInventory"
        SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
        SQL = SQL & " AND InPhysicalInventory IS NULL AND ZoneId = " & ZoneId.ToString
        SQL = SQL & " UNION ALL "

        SQL = SQL & " SELECT COUNT(*) AS Boxes FROM qryProductsInventory"
        SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
        SQL = SQL & " AND InPhysicalInventory IS NULL AND ZoneId = " & ZoneId.ToString

        dt = GetDataTable(SQL, 900)

        Try
            ' Any error while summing or converting the result is turned into 0 instead of being
            ' thrown.
            Boxes = CInt(dt.Compute("SUM(Boxes)", ""))

        Catch ex As Exception
            Boxes = 0
        End Try
        Return Boxes
    End Function

    ''' <summary>
    ''' It mirrors CountBoxesMissedInFlowersInventory but counts dumped flower and product boxes
    ''' marked InPhysicalInventory = 1, which are boxes written off yet found during the count.
    ''' CompanyId is a Short here, so the Integer passed by LogFlowersPhysicalInventoryStart is
    ''' narrowed.
    ''' </summary>
    Public Function CountBoxesOverInFlowersInventory(ByVal CompanyId As Short, ByVal ZoneId As Integer) As Integer
        Dim SQL As String
        Dim dt As DataTable
        Dim Boxes As Integer

        SQL = "  SELECT COUNT(*) AS Boxes FROM qryFlowersDumped"
        SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
        SQL = SQL & " AND InPhysicalInventory = 1 AND ZoneId = " & ZoneId.ToString
        SQL = SQL & " UNION ALL "

        SQL = SQL & " SELECT COUNT(*) AS Boxes FROM qryProductsDumped"
        SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
        SQL = SQL & " AND InPhysicalInventory = 1 AND ZoneId = " & ZoneId.ToString

        dt = GetDataTable(SQL, 900)

        Try
            ' Both COUNT rows are summed; an error in the sum or conversion yields 0.
            Boxes = CInt(dt.Compute("SUM(Boxes)", ""))

        Catch ex As Exception
            Boxes = 0
        End Try
        Return Boxes
    End Function
#End Region


End Class
