' Reads and updates box-level inventory rows for purchase-order lines across the flower, product,
' hardgoods and final-product tables and views, using the connection string and
' GetDataTable/GetDataTableReader helpers inherited from DataManagerCommon. Most readers build a
' SQL string from their integer arguments and hand it to GetDataTable, while the counters and the
' writer open their own SqlConnection. MoveHardgoodBoxesInLine is the one writer: for each box it
' zeroes the hardgoods pack and logs a units-tracking row, all in one transaction, so the whole
' list is committed together or not at all. The box-id readers return the highest BoxIds first, so
' a caller asking for N boxes gets the newest N.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools

Imports JalriNo.Enums
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "Hardgoods Inventory"
    ''' <summary>
    ''' Returns the flower inventory rows of the PO line with the given box type that have no
    ''' dumping reason and StatusId 2. Any exception is swallowed and the caller gets Nothing, so
    ''' callers must test for Nothing as well as for an empty table.
    ''' </summary>
    Public Function GetFlowerBoxesInLine(ByVal POLineId As Integer, ByVal BoxTypeId As Integer) As DataTable
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCmd As New SqlCommand
        Dim strSQL As String

        objConn.Open()
        objCmd.Connection = objConn
        objCmd.CommandTimeout = 900

        Try
            strSQL = "SELECT * FROM [dbo].[tblFlowersInventory] "
            strSQL &= "WHERE POLineId = " & POLineId.ToString
            strSQL &= " AND BoxType = " & BoxTypeId.ToString
            strSQL &= " AND DumpingReasonId IS NULL "
            strSQL &= " AND StatusId = 2 "
            Return GetDataTable(strSQL)
        Catch ex As Exception
            Return Nothing
        Finally
            objConn.Close()
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' BoxIds and PackList are parallel lists: PackList(x) is the unit count logged for BoxIds(x),
    ''' so PackList needs at least as many entries as BoxIds or the indexer throws and nothing is
    ''' committed. For example BoxIds {501, 502} with PackList {12, 6} sets Pack = 0 on both boxes
    ''' and logs 12 units for 501 and 6 for 502.
    ''' </summary>
    Public Sub MoveHardgoodBoxesInLine(ByVal BoxIds As List(Of Integer),
                                       ByVal PackList As List(Of Integer),
                                       ByVal CompanyId As Integer,
                                       ByVal DateOut As Date,
                                       ByVal DumpingReasonId As Integer,
                                       ByVal CustomerGroupId As Integer)
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCmd As New SqlCommand
        Dim strSQL As String
        Dim objTran As SqlTransaction
        Dim x As Integer = 0
        Dim lngGrossUnits As Integer

        Try

            objConn.Open()
            objTran = objConn.BeginTransaction
            objCmd.Connection = objConn
            objCmd.CommandType = CommandType.Text
            objCmd.Transaction = objTran
            ' A Date compared with Nothing is compared with its default value (1 Jan 0001,
            ' midnight), so @DateOut is bound only for a real date; the single parameter is added
            ' once and reused by every insert in the loop.
            If DateOut <> Nothing Then objCmd.Parameters.AddWithValue("@DateOut", DateOut)

            For Each BoxId As Integer In BoxIds
                ' x advances in step with the For Each, which keeps each box paired with its own
                ' PackList entry.
                lngGrossUnits = PackList(x)
                'Delete inventory empty box
                strSQL = String.Format("UPDATE tblHardgoodsInventory Set Pack = 0 WHERE BoxId = {0}", BoxId.ToString)
                objCmd.CommandText = strSQL
                objCmd.ExecuteNonQuery()
                'Update Hardgood Units tracking
                strSQL = "INSERT INTO tblHardgoodUnitsTracking "
                ' The value list appended below must follow this column order: CompanyId, BoxId,
                ' DateOut, DumpingReasonId, Units, CustomerGroupId, then
                ' ProductionPlanningOrderBatchId, which is always written as NULL.
                strSQL &= "(CompanyId, BoxId, DateOut, DumpingReasonId, Units, CustomerGroupId,ProductionPlanningOrderBatchId) VALUES ("
                strSQL &= CompanyId.ToString & ","
                strSQL &= BoxId.ToString & ","
                ' Without a real DateOut the server clock is used, so every box in one call gets
                ' the time its own insert runs.
                If DateOut <> Nothing Then
                    strSQL &= "@DateOut,"
                Else
                    strSQL &= "GETDATE(),"
                End If
                strSQL &= DumpingReasonId.ToString & ","
                strSQL &= lngGrossUnits.ToString & ","
                ' -1 means no customer group and is stored as NULL; any other value, including 0,
                ' is written as given.
                If CustomerGroupId <> -1 Then
                    strSQL &= CustomerGroupId.ToString & ","
                Else
                    strSQL &= " NULL,"
                End If
                strSQL &= "NULL"
                strSQL &= ")"
                objCmd.CommandText = strSQL
                objCmd.ExecuteNonQuery()

                x += 1
            Next

            ' Commit runs only after every box is processed; an exception before this point skips
            ' it, and closing the connection in Finally discards the uncommitted updates and
            ' inserts.
            objTran.Commit()

        Catch ex As Exception
            Throw ex
        Finally
            objConn.Close()
            If objTran IsNot Nothing Then objTran.Dispose()
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Sub
#End Region

#Region "Flower, Product, Hardgoods inventory"
    ''' <summary>
    ''' Counts flower inventory rows of the PO line and box type that have no dumping reason,
    ''' whatever their StatusId or InPhysicalInventory flag. COUNT(*) always yields one row, so a PO
    ''' line with no matching boxes returns 0.
    ''' </summary>
    Public Function GetBoxesInInventory(ByVal POLineId As Integer, BoxType As Integer) As Integer
        Dim objConn As SqlConnection
        Dim strSQL As String
        Dim objCmd As SqlCommand
        Dim lngBoxes As Integer

        objConn = New SqlConnection(ConnectionString)

        '** Get the SQL
        strSQL = " SELECT COUNT(*)"
        strSQL &= " FROM tblFlowersInventory"
        strSQL &= " WHERE tblFlowersInventory.DumpingReasonId Is NULL"
        strSQL &= " And tblFlowersInventory.POLineId = " & POLineId.ToString
        strSQL &= " and tblFlowersInventory.boxtype =" & BoxType.ToString

        '** Open the DB connection
        objConn.Open()

        Try
            objCmd = New SqlCommand(strSQL, objConn)
            If objCmd.ExecuteScalar IsNot DBNull.Value Then
                lngBoxes = objCmd.ExecuteScalar
            End If
        Catch ex As Exception
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objCmd.Dispose()
        End Try

        Return lngBoxes
    End Function

    ''' <summary>
    ''' Same not-dumped count, but read from qryFlowersInventory and taken over every box type of
    ''' the PO line.
    ''' </summary>
    Public Function GetBoxesInInventory(ByVal POLineId As Integer) As Integer
        Dim objConn As SqlConnection
        Dim strSQL As String
        Dim objCmd As SqlCommand
        Dim lngBoxes As Integer

        objConn = New SqlConnection(ConnectionString)

        '** Get the SQL
        strSQL = " SELECT COUNT(*)"
        strSQL &= " FROM qryFlowersInventory"
        strSQL &= " WHERE qryFlowersInventory.DumpingReasonId Is NULL"
        strSQL &= " And qryFlowersInventory.POLineId = " & POLineId.ToString

        '** Open the DB connection
        objConn.Open()

        Try
            objCmd = New SqlCommand(strSQL, objConn)
            If objCmd.ExecuteScalar IsNot DBNull.Value Then
                lngBoxes = objCmd.ExecuteScalar
            End If
        Catch ex As Exception
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objCmd.Dispose()
        End Try

        Return lngBoxes
    End Function

    ''' <summary>
    ''' Returns up to Boxes BoxIds of the PO line still flagged InPhysicalInventory = 1, highest
    ''' first. For example with boxes 10 to 14 in inventory and Boxes = 3 the table holds 14, 13 and
    ''' 12; Boxes = 0 gives an empty table.
    ''' </summary>
    Public Function GetInInventoryHardgoodBoxIds(ByVal POLineId As Integer, ByVal Boxes As Integer) As DataTable
        Dim strSQL As String

        strSQL = "SELECT TOP " & Boxes.ToString & " BoxId FROM tblHardgoodsInventory WHERE POLineId = " & POLineId.ToString
        strSQL &= " AND InPhysicalInventory = 1 "
        strSQL &= " ORDER BY BoxId DESC"

        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' The last Boxes boxes of the PO line in hardgoods inventory, highest BoxId first, with the
    ''' BoxId and DateCreated their labels print, whether or not they are still in physical
    ''' inventory (as GetFlowerBoxIds reads the flower boxes for their labels).
    ''' </summary>
    Public Function GetHardgoodBoxIds(ByVal POLineId As Integer, ByVal Boxes As Integer) As DataTable
        ' TOP takes the row count as a parameter here, which T-SQL accepts only inside the
        ' parentheses of TOP (@Boxes).
        Return GetDataTableReader("SELECT TOP (@Boxes) BoxId, DateCreated FROM tblHardgoodsInventory WHERE POLineId = @POLineId ORDER BY BoxId DESC",
                                  New List(Of SqlParameter) From {New SqlParameter("@Boxes", Boxes), New SqlParameter("@POLineId", POLineId)})
    End Function

    ''' <summary>
    ''' Fills a DataTable from the InventoryHardgoodBoxIds stored procedure for the PO line, inside
    ''' a transaction that is committed after the fill, with a 500-second command timeout.
    ''' </summary>
    Public Function GetInventoryHardgoodBoxIds(ByVal POLineId As Integer,
                                               ByVal DateFull As String) As DataTable

        Dim objConn As SqlConnection
        Dim objCmd As SqlCommand
        Dim objTran As SqlTransaction
        Dim data As DataTable

        objConn = New SqlConnection(ConnectionString)
        objCmd = New SqlCommand

        objConn.Open()
        objCmd.Connection = objConn
        objTran = objConn.BeginTransaction
        objCmd.Transaction = objTran
        objCmd.CommandTimeout = 500

        Try

            objCmd.CommandType = CommandType.StoredProcedure
            objCmd.CommandText = "InventoryHardgoodBoxIds"

            objCmd.Parameters.AddWithValue("@POLineId", POLineId)
            ' AddWithValue binds DateFull as a string parameter, so the procedure receives the
            ' text exactly as the caller formatted it.
            objCmd.Parameters.AddWithValue("@DateOut", DateFull)

            Using objDA = New SqlDataAdapter(objCmd)
                data = New DataTable
                objDA.Fill(data)
            End Using
            objTran.Commit()

        Catch ex As Exception
            ' Rolling back before rethrowing undoes anything done inside the transaction before
            ' the exception reaches the caller.
            objTran.Rollback()
            Throw ex
        Finally
            objConn.Close()
            objCmd.Dispose()
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Flower counterpart of GetInInventoryHardgoodBoxIds, also limited to one box type; the enum
    ''' is written into the SQL as its integer value.
    ''' </summary>
    Public Function GetInInventoryFlowerBoxIds(ByVal POLineId As Integer,
                                               ByVal Boxes As Integer,
                                               ByVal BoxType As FlowerBoxTypes) As DataTable
        Dim strSQL As String

        strSQL = "SELECT TOP " & Boxes.ToString & " BoxId FROM tblFlowersInventory WHERE POLineId = " & POLineId.ToString
        strSQL &= " AND BoxType = " & CInt(BoxType).ToString
        strSQL &= " AND InPhysicalInventory = 1 "
        strSQL &= " ORDER BY BoxId DESC"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Same selection and order as GetInInventoryFlowerBoxIds but returns the Identifier of each
    ''' box's inventory item; the inner join drops any box whose InventoryItemId has no row in
    ''' tblInventoryItems.
    ''' </summary>
    Public Function GetInInventoryFlowerIdentifiers(ByVal POLineId As Integer,
                                                    ByVal Boxes As Integer,
                                                    ByVal BoxType As FlowerBoxTypes) As DataTable
        Dim strSQL As New Text.StringBuilder

        strSQL.AppendFormat("SELECT TOP {0} tblInventoryItems.Identifier ", Boxes.ToString)
        strSQL.Append("FROM tblFlowersInventory INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId ")
        strSQL.AppendFormat("WHERE POLineId = {0}", POLineId.ToString)
        strSQL.AppendFormat(" AND BoxType = {0}", CInt(BoxType).ToString)
        strSQL.Append(" AND InPhysicalInventory = 1 ")
        strSQL.Append("ORDER BY BoxId DESC")

        Return GetDataTable(strSQL.ToString)
    End Function

    ''' <summary>
    ''' Narrows GetInInventoryFlowerIdentifiers to inventory items whose Pack equals the given value
    ''' exactly, so boxes of other packs are not counted toward Boxes.
    ''' </summary>
    Public Function GetInInventoryFlowerIdentifiersByPack(ByVal POLineId As Integer,
                                                          ByVal Boxes As Integer,
                                                          ByVal BoxType As FlowerBoxTypes,
                                                          ByVal Pack As Integer) As DataTable
        Dim strSQL As New Text.StringBuilder

        strSQL.AppendFormat("SELECT TOP {0} tblInventoryItems.Identifier ", Boxes.ToString)
        strSQL.Append("FROM tblFlowersInventory INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId ")
        strSQL.AppendFormat("WHERE POLineId = {0}", POLineId.ToString)
        strSQL.AppendFormat(" AND BoxType = {0}", CInt(BoxType).ToString)
        strSQL.AppendFormat(" AND tblInventoryItems.Pack = {0}", Pack.ToString)
        strSQL.Append(" AND InPhysicalInventory = 1 ")
        strSQL.Append("ORDER BY BoxId DESC")

        Return GetDataTable(strSQL.ToString)
    End Function
    ''' <summary>
    ''' Picks the inventory view by PO type and returns its first row for the PO line. For example
    ''' POTypes.Products with 77 queries qryProductsInventory WHERE POLineId = 77; any other PO type
    ''' returns Nothing without touching the database.
    ''' </summary>
    Public Function GetPOLine(ByVal POLineId As Integer, ByVal POType As POTypes) As DataRow
        Dim strSQL As String = ""
        Dim data As DataTable

        Select Case POType
            Case POTypes.Flowers
                strSQL = "SELECT * FROM qryFlowersInventory WHERE POLineId = " & POLineId.ToString
            Case POTypes.Products
                strSQL = "SELECT * FROM qryProductsInventory WHERE POLineId = " & POLineId.ToString
            Case POTypes.Hardgoods
                strSQL = "SELECT * FROM qryHardgoodsInventory WHERE POLineId = " & POLineId.ToString
            Case Else
                Return Nothing
        End Select

        data = GetDataTable(strSQL)
        ' A PO line with no rows gives Nothing; with several rows only the first, in the order the
        ' view returns them, is kept.
        Return If(data.Rows.Count > 0, data.Rows(0), Nothing)
    End Function

    ''' <summary>
    ''' Returns every qryHardgoodsInventory row of the PO line, where GetPOLine with
    ''' POTypes.Hardgoods keeps only the first.
    ''' </summary>
    Public Function GetHardgoodsInventoryByPOLine(ByVal POLineId As Integer) As DataTable
        Dim strSQL As String = ""

        strSQL = "SELECT * FROM qryHardgoodsInventory WHERE POLineId = " & POLineId.ToString
        Return GetDataTable(strSQL)
    End Function
#End Region

#Region "NOT Used Anywhere.."

    ''' <summary>
    ''' Counts final-product boxes not assigned to the given sale order line that match that line's
    ''' recipe, pack, pack unit, box code and label fields, read from the line's row through
    ''' DataManagerSales.GetOrderLines.
    ''' </summary>
    Public Function GetUnassignedFinalProductBoxesCount(ByVal SaleOrderLineId As Integer) As Integer
        Dim cm As New DataManagerSales(ConnectionString)
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCmd As SqlCommand
        Dim dr As DataRow
        Dim lngCount As Integer
        Dim strSQL As String = ""

        ' Rows(0) runs before the Try, so a sale order line with no rows throws to the caller
        ' instead of producing the -1 result.
        dr = cm.GetOrderLines(SaleOrderLineId.ToString).Rows(0)

        strSQL &= " SELECT COUNT(BoxId) AS Boxes FROM qryFinalProductInventory WHERE "
        strSQL &= " AssignedLineId <> " & SaleOrderLineId.ToString & " AND "
        strSQL &= " RecipeId = " & dr("RecipeId").ToString & " AND "
        strSQL &= " Pack = " & dr("Pack").ToString & " AND "
        strSQL &= " PackUnit = " & dr("PackUnit").ToString & " AND "
        strSQL &= " BoxCode = " & DataManagerGeneral.FormatSQLString(dr("BoxCode").ToString)
        ' A DBNull field switches the comparison to IS, because = never matches NULL in SQL.
        strSQL &= " AND Name " & IIf(dr("Name") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("Name")) & " AND "
        strSQL &= " UPC " & IIf(dr("UPC") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("UPC")) & " AND "
        strSQL &= " RetailPrice  " & IIf(dr("RetailPrice") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("RetailPrice")) & " AND "
        strSQL &= " Slot " & IIf(dr("Slot") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("Slot")) & " AND "
        strSQL &= " PullDate " & IIf(dr("PullDate") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("PullDate"))

        ' Combo lines must also match the box-level label fields UPCName, UPCBox, RetailPriceBox
        ' and PullDateBox.
        If dr("IsCombo") Then
            strSQL &= " AND UPCName " & IIf(dr("UPCName") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("UPCName")) & " AND "
            strSQL &= " UPCBox " & IIf(dr("UPCBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("UPCBox")) & " AND "
            strSQL &= " RetailPriceBox " & IIf(dr("RetailPriceBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("RetailPriceBox")) & " AND "
            strSQL &= " PullDateBox " & IIf(dr("PullDateBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("PullDateBox"))
        End If

        objConn.Open()
        objCmd = New SqlCommand(strSQL, objConn)
        Try
            If objCmd.ExecuteScalar IsNot DBNull.Value Then
                lngCount = objCmd.ExecuteScalar
            End If
        Catch ex As Exception
            ' A failed query returns -1, which callers can tell apart from a real count of 0.
            lngCount = -1
        Finally
            objConn.Close()
            objConn.Dispose()
            objCmd.Dispose()
        End Try

        Return lngCount

    End Function

    ''' <summary>
    ''' Returns the matching rows rather than their count, using the same order-line filter as
    ''' GetUnassignedFinalProductBoxesCount; errors are not caught here.
    ''' </summary>
    Public Function GetUnassignedFinalProductBoxes(ByVal SaleOrderLineId As Integer) As DataTable
        Dim cm As New DataManagerSales(ConnectionString)
        Dim dr As DataRow
        Dim strSQL As String = ""

        dr = cm.GetOrderLines(SaleOrderLineId.ToString).Rows(0)

        strSQL &= " SELECT * FROM qryFinalProductInventory WHERE "
        strSQL &= " AssignedLineId <> " & SaleOrderLineId.ToString & " AND "
        strSQL &= " RecipeId = " & dr("RecipeId").ToString & " AND "
        strSQL &= " Pack = " & dr("Pack").ToString & " AND "
        strSQL &= " PackUnit = " & dr("PackUnit").ToString & " AND "
        strSQL &= " BoxCode = " & DataManagerGeneral.FormatSQLString(dr("BoxCode").ToString)
        strSQL &= " AND Name " & IIf(dr("Name") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("Name")) & " AND "
        strSQL &= " UPC " & IIf(dr("UPC") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("UPC")) & " AND "
        strSQL &= " RetailPrice  " & IIf(dr("RetailPrice") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("RetailPrice")) & " AND "
        strSQL &= " Slot " & IIf(dr("Slot") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("Slot")) & " AND "
        strSQL &= " PullDate " & IIf(dr("PullDate") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("PullDate"))

        If dr("IsCombo") Then
            strSQL &= " AND UPCName " & IIf(dr("UPCName") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("UPCName")) & " AND "
            strSQL &= " UPCBox " & IIf(dr("UPCBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("UPCBox")) & " AND "
            strSQL &= " RetailPriceBox " & IIf(dr("RetailPriceBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("RetailPriceBox")) & " AND "
            strSQL &= " PullDateBox " & IIf(dr("PullDateBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(dr("PullDateBox"))
        End If

        Return GetDataTable(strSQL)

    End Function


#End Region

End Class
