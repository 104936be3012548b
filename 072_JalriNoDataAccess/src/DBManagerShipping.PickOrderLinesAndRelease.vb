' Reads and writes the shipping pick order workflow in SQL Server: loading pick order lines with
' their summed picked boxes, scanning boxes and marking them as shipped, and releasing or
' unreleasing a pick order. Each method opens its own connection from ConnString and disposes it
' before returning, except GetPackageDeliveryId. That method runs on a command handed in by the
' caller, so it joins the caller's transaction. SaveCoolerWorkOrderLines inserts cooler work order
' lines, saves their package delivery lines and sets the order's Release flag in one transaction.
' UnreleaseShippingPickOrder undoes that work in one transaction as long as no boxes have been
' scanned. The list and box lookups return Nothing when their query fails, while release,
' unrelease and the cooler save rethrow the error.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports GalviNor.Core
Imports JalriNo.Enums

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Returns one entry per pick order line of the given pick order, with Boxes and FullBoxes
    ''' summed over its picked-box rows. Every table is joined with INNER JOIN, so a line is left
    ''' out if it has no picked-box rows or if its customer, order, store order or carrier has no
    ''' matching row. Returns Nothing, not an empty list, when the query fails, so callers must
    ''' check for both.
    ''' </summary>
    Public Function GetThinShippingPickOrderLines(ByVal ShippingPickOrderId As Integer) As List(Of ThinShippingPickOrderLine)
        Dim ShippingPickOrderLines As New List(Of ThinShippingPickOrderLine)
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        Dim strSQL As String
        Dim dr As SqlDataReader

        ' Slot and CustomerPackUnit are replaced by '-' and -1 when null, and the same ISNULL
        ' expressions appear in the GROUP BY so that the selected columns match the grouping keys.
        strSQL = "SELECT dbo.tblShippingPickOrderLines.ShippingPickOrderId, dbo.tblShippingPickOrderLines.ShippingPickOrderLineId, dbo.tblShippingPickOrderLines.OrderLineId, "
        strSQL &= "dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, dbo.tblCustomers.AccountNumber AS Customer, dbo.tblShippingPickOrderLines.CustomerId, dbo.tblOrderLines.ProductId, "
        strSQL &= "dbo.tblOrderLines.VendorCode AS ProductVendorCode, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name AS ProductName, dbo.tblOrderLines.BoxCode, ISNULL(dbo.tblOrderLines.Slot, '-') AS Slot, "
        ' Example: a line picked in two rows of 3 and 2 boxes comes back once with Boxes = 5.
        strSQL &= "dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1) AS CustomerPackUnit, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, "
        strSQL &= "dbo.tblShippingPickOrderLines.CarrierId "
        strSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
        strSQL &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
        strSQL &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
        strSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
        strSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
        strSQL &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId INNER JOIN "
        ' The store order is matched on both order and store, with the pick order line's
        ' CustomerId used as the StoreId, so each line joins only its own store's order row.
        strSQL &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND "
        strSQL &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
        strSQL &= "dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId "
        strSQL &= "GROUP BY dbo.tblShippingPickOrderLines.ShippingPickOrderId, dbo.tblShippingPickOrderLines.ShippingPickOrderLineId, dbo.tblShippingPickOrderLines.OrderLineId, dbo.tblShippingPickOrderLines.CustomerId, "
        strSQL &= "dbo.tblOrderLines.ProductId, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name, dbo.tblOrderLines.BoxCode, ISNULL(dbo.tblOrderLines.Slot, '-'), "
        strSQL &= "dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1), dbo.tblOrderLines.VendorCode, dbo.tblCustomers.AccountNumber, dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, "
        strSQL &= "dbo.tblShippingPickOrderLines.CarrierId "
        ' The filter sits in HAVING, after grouping; since ShippingPickOrderId is a grouping key,
        ' it keeps exactly the groups of that pick order.
        strSQL &= "HAVING dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString() & " "
        ' Customer, ProductVendorCode and ProductName here are the column aliases defined in the
        ' SELECT list.
        strSQL &= "ORDER BY dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, Customer, ProductVendorCode, ProductName"

        cn.Open()

        cm.Connection = cn
        cm.CommandText = strSQL

        Try
            dr = cm.ExecuteReader()

            While dr.Read()
                ShippingPickOrderLines.Add(LoadThinShippingPickOrderLine(dr))
            End While
        Catch ex As Exception
            ' Any read or mapping error discards the rows already added.
            ShippingPickOrderLines = Nothing
        Finally
            ' The reader is only assigned when ExecuteReader succeeds, so it is checked for
            ' Nothing before closing.
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return ShippingPickOrderLines
    End Function

    ''' <summary>
    ''' Runs the same query as GetThinShippingPickOrderLines but keeps only the first row in its
    ''' ORDER BY order, so the parameter is a pick order id, not a line id. Returns Nothing when the
    ''' pick order has no qualifying lines or the query fails.
    ''' </summary>
    Public Function GetThinShippingPickOrderLine(ByVal ShippingPickOrderId As Integer) As ThinShippingPickOrderLine
        Dim ShippingPickOrderLine As ThinShippingPickOrderLine = Nothing
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        Dim strSQL As String
        Dim dr As SqlDataReader

        strSQL = "SELECT dbo.tblShippingPickOrderLines.ShippingPickOrderId, dbo.tblShippingPickOrderLines.ShippingPickOrderLineId, dbo.tblShippingPickOrderLines.OrderLineId, "
        strSQL &= "dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, dbo.tblCustomers.AccountNumber AS Customer, dbo.tblShippingPickOrderLines.CustomerId, dbo.tblOrderLines.ProductId, "
        strSQL &= "dbo.tblOrderLines.VendorCode AS ProductVendorCode, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name AS ProductName, dbo.tblOrderLines.BoxCode, ISNULL(dbo.tblOrderLines.Slot, '-') AS Slot, "
        strSQL &= "dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1) AS CustomerPackUnit, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, "
        strSQL &= "dbo.tblShippingPickOrderLines.CarrierId "
        strSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
        strSQL &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
        strSQL &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
        strSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
        strSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
        strSQL &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId INNER JOIN "
        strSQL &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND "
        strSQL &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
        strSQL &= "dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId "
        strSQL &= "GROUP BY dbo.tblShippingPickOrderLines.ShippingPickOrderId, dbo.tblShippingPickOrderLines.ShippingPickOrderLineId, dbo.tblShippingPickOrderLines.OrderLineId, dbo.tblShippingPickOrderLines.CustomerId, "
        strSQL &= "dbo.tblOrderLines.ProductId, dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name, dbo.tblOrderLines.BoxCode, ISNULL(dbo.tblOrderLines.Slot, '-'), "
        strSQL &= "dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1), dbo.tblOrderLines.VendorCode, dbo.tblCustomers.AccountNumber, dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, "
        strSQL &= "dbo.tblShippingPickOrderLines.CarrierId "
        strSQL &= "HAVING dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString() & " "
        strSQL &= "ORDER BY dbo.tblOrders.OrderId, dbo.tblStoreOrders.PONumber, Customer, ProductVendorCode, ProductName"

        cn.Open()

        cm.Connection = cn
        cm.CommandText = strSQL

        Try
            dr = cm.ExecuteReader()

            If dr.Read() Then
                ShippingPickOrderLine = LoadThinShippingPickOrderLine(dr)
            End If
        Catch ex As Exception
            ShippingPickOrderLine = Nothing
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return ShippingPickOrderLine
    End Function

    ''' <summary>
    ''' Combines the header loaded through GetThinShippingPickOrder with the lines from
    ''' GetThinShippingPickOrderLines; Lines is Nothing if that line query failed.
    ''' </summary>
    Public Function GetShippingPickOrder(ByVal ShippingPickOrderId As Integer) As ShippingPickOrder
        Dim ShippingPickOrder As New ShippingPickOrder
        FillFromThinObject(GetThinShippingPickOrder(ShippingPickOrderId), ShippingPickOrder)
        ShippingPickOrder.Lines = GetThinShippingPickOrderLines(ShippingPickOrderId)
        Return ShippingPickOrder
    End Function

    ''' <summary>
    ''' Lists every row of qryShippingPickOrderLinesAndCSFIBoxes for the pick order, mapped through
    ''' LoadThinCSFIBox, or returns Nothing when the query fails.
    ''' </summary>
    Public Function GetThinCSFIBoxesFromShippingPickOrder(ByVal ShippingPickOrderId As Integer) As List(Of ThinCSFIBox)
        Dim Boxes As New List(Of ThinCSFIBox)
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT * FROM qryShippingPickOrderLinesAndCSFIBoxes "
        strSQL &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()
        cn.Open()
        cm.Connection = cn
        cm.CommandText = strSQL

        Try
            dr = cm.ExecuteReader()
            While dr.Read()
                Boxes.Add(LoadThinCSFIBox(dr))
            End While
        Catch ex As Exception
            Boxes = Nothing
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return Boxes
    End Function

    ''' <summary>
    ''' Marks one box as shipped and recomputes the shipped count on its picked-box row, all in one
    ''' transaction. Returns True on commit, and False after any error and rollback.
    ''' </summary>
    Public Function UpdateCSFIBoxDateShipped(ByVal ThinCSFIBox As ThinCSFIBox) As Boolean
        Dim Result As Boolean
        Dim Sql As String
        Dim RowsAffected As Integer

        Result = False
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim Tran As SqlTransaction

        Try
            cn.Open()

            Tran = cn.BeginTransaction()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = Tran

            ' The box is identified by all eight key fields together. The link value is taken from
            ' the passed box and written as a literal, while the key fields are sent as text
            ' parameters.
            Sql = "UPDATE tblInvoicedPOLineBoxes SET"
            Sql = Sql & " DateShipped = GETDATE(), "                 'DateShipped
            Sql = Sql & " ShippingPickOrderLineBoxesPickedId = " & ThinCSFIBox.ShippingPickOrderLineBoxesPickedId.ToString()
            Sql = Sql & " WHERE AWB = @AWB"
            Sql = Sql & " AND AWBYear = @AWBYear"
            Sql = Sql & " AND AWBMonth = @AWBMonth"
            Sql = Sql & " AND AWBDay = @AWBDay"
            Sql = Sql & " AND StartSequence = @StartSequence"
            Sql = Sql & " AND EndSequence = @EndSequence"
            Sql = Sql & " AND CharSequence = @CharSequence"
            Sql = Sql & " AND PieceId = @PieceId"

            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("@AWB", ThinCSFIBox.AWB.ToString())
            cmd.Parameters.AddWithValue("@AWBYear", ThinCSFIBox.AWBYear.ToString())
            cmd.Parameters.AddWithValue("@AWBMonth", ThinCSFIBox.AWBMonth.ToString())
            cmd.Parameters.AddWithValue("@AWBDay", ThinCSFIBox.AWBDay.ToString())
            cmd.Parameters.AddWithValue("@StartSequence", ThinCSFIBox.StartSequence.ToString())
            cmd.Parameters.AddWithValue("@EndSequence", ThinCSFIBox.EndSequence.ToString())
            cmd.Parameters.AddWithValue("@CharSequence", ThinCSFIBox.CharSequence.ToString())
            cmd.Parameters.AddWithValue("@PieceId", ThinCSFIBox.PieceId.ToString())

            RowsAffected = cmd.ExecuteNonQuery()
            ' More than one matching row means the key fields matched several boxes. The exception
            ' is caught below, the update is rolled back and the method returns False. Zero
            ' matching rows does not stop the method.
            If RowsAffected > 1 Then
                Throw New Exception("There are more than 1 box to be scanned.")
            End If

            'Find the id of the picked boxes line
            Sql = "SELECT ShippingPickOrderLineBoxesPickedId FROM tblInvoicedPOLineBoxes "
            Sql = Sql & " WHERE AWB = @AWB"
            Sql = Sql & " AND AWBYear = @AWBYear"
            Sql = Sql & " AND AWBMonth = @AWBMonth"
            Sql = Sql & " AND AWBDay = @AWBDay"
            Sql = Sql & " AND StartSequence = @StartSequence"
            Sql = Sql & " AND EndSequence = @EndSequence"
            Sql = Sql & " AND CharSequence = @CharSequence"
            Sql = Sql & " AND PieceId = @PieceId"
            ' The command still holds the eight parameters added above, so this SELECT reuses
            ' them. It reads, inside the same transaction, the link value stored on the matched
            ' box and writes it back onto the box object.
            cmd.CommandText = Sql
            ThinCSFIBox.ShippingPickOrderLineBoxesPickedId = cmd.ExecuteScalar()

            'Update the BoxesShipped
            Sql = " UPDATE tblShippingPickOrderLinesBoxesPicked SET "
            ' BoxesShipped is recounted from all boxes linked to the picked-box row rather than
            ' incremented, so scanning the same box again leaves it unchanged; for example, three
            ' linked boxes give BoxesShipped = 3.
            Sql = Sql & " BoxesShipped = (SELECT COUNT(*) FROM tblInvoicedPOLineBoxes "
            Sql = Sql & "                 WHERE ShippingPickOrderLineBoxesPickedId = tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId) "
            Sql = Sql & " WHERE ShippingPickOrderLineBoxesPickedId = " & ThinCSFIBox.ShippingPickOrderLineBoxesPickedId.ToString()
            cmd.CommandText = Sql
            cmd.ExecuteNonQuery()

            Tran.Commit()

            Result = True

        Catch ex As Exception
            ' Tran is Nothing when opening the connection or starting the transaction failed, and
            ' then there is nothing to roll back.
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            Result = False
        Finally
            cn.Close()
            If Tran IsNot Nothing Then
                Tran.Dispose()
            End If
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Looks up one box of the pick order by its trimmed PieceId, with three possible outcomes. It
    ''' returns the first matching row, an empty ThinCSFIBox when nothing matches, or Nothing when
    ''' the query fails, so callers must tell the empty box apart from a found one.
    ''' </summary>
    Public Function ScanShippingPickOrderCSFIBox(ByVal ShippingPickOrderId As Integer, ByVal PieceId As String) As ThinCSFIBox
        Dim Box As New ThinCSFIBox
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT * FROM qryShippingPickOrderLinesAndCSFIBoxes "
        strSQL &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()
        ' LIKE with no wildcard characters in the value behaves like an equality test. Any % or _
        ' the caller passes widens the match, and only the first row read is used.
        strSQL &= " AND PieceId LIKE @PieceId"
        cn.Open()
        cm.Connection = cn
        cm.CommandText = strSQL
        cm.Parameters.AddWithValue("@PieceId", PieceId.Trim())

        Try
            dr = cm.ExecuteReader()
            If dr.Read() Then
                Box = LoadThinCSFIBox(dr)
            End If
        Catch ex As Exception
            Box = Nothing
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return Box
    End Function

    ''' <summary>
    ''' Sets the Release flag on the pick order without a transaction; errors are passed back to the
    ''' caller.
    ''' </summary>
    Public Sub ReleaseShippingPickOrder(ByVal ShippingPickOrderId As Integer)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim Sql As String

        Sql = "UPDATE tblShippingPickOrders"
        Sql = Sql & " SET Release = 1"
        Sql = Sql & " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()

        cn.Open()

        cmd.Connection = cn
        cmd.CommandText = Sql

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Release flag through GetScalar and parses its text with Boolean.Parse, which
    ''' throws unless the text is True or False.
    ''' </summary>
    Public Function GetReleaseShippingPickOrder(ByVal ShippingPickOrderId As Integer) As Boolean
        Return Boolean.Parse(GetScalar("SELECT Release FROM tblShippingPickOrders WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()))
    End Function

    ''' <summary>
    ''' Clears the Release flag and, in one transaction, deletes the pick order's cooler work order
    ''' lines, their package delivery lines and the package deliveries those lines used. Once any
    ''' box of those cooler work order lines has been scanned, it refuses: it rolls everything back
    ''' and throws.
    ''' </summary>
    Public Sub UnreleaseShippingPickOrder(ByVal ShippingPickOrderId As Integer)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim Sql1 As String

        cn.Open()

        tran = cn.BeginTransaction()

        cmd.Connection = cn
        cmd.Transaction = tran

        Try
            ' The flag is cleared first; if the scanned check below fails, the rollback restores
            ' it.
            Sql1 = "UPDATE tblShippingPickOrders SET Release = 0 WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()

            cmd.CommandText = Sql1
            cmd.ExecuteNonQuery()

            '1. Verify if boxes has been scanned
            cmd.CommandText = " SELECT SUM(BoxesScanned) FROM tblCoolerWorkOrderLines WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()

            Dim BoxesScanned As Integer
            ' SUM returns NULL when the pick order has no cooler work order lines, and that case
            ' is mapped to -1 so it still passes the check below. A total of 0 also passes.
            If cmd.ExecuteScalar() IsNot DBNull.Value Then
                BoxesScanned = cmd.ExecuteScalar()
            Else
                BoxesScanned = -1
            End If

            If BoxesScanned <= 0 Then

                '2. Delete all carrier work order lines associated to this shippingpickorderid

                'Keeps the ids of the packages to be deleted
                cmd.CommandText = "  CREATE TABLE #tempIDs (Id int NOT NULL) "
                cmd.CommandText += " INSERT INTO #tempIDs "
                cmd.CommandText += " SELECT DISTINCT PackageDeliveryId FROM tblPackageDeliveryLines WHERE CoolerWorkOrderLineId IN "
                cmd.CommandText += " (SELECT CoolerWorkOrderLineId FROM tblCoolerWorkOrderLines WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString() & ") "

                ' The package delivery ids are stored in a temp table before their lines are
                ' deleted, because afterwards nothing links them to this pick order. The temp
                ' table belongs to this connection's session, so the later commands on the same
                ' connection can still see it.
                cmd.ExecuteNonQuery()

                ' Delivery lines are deleted first, then the deliveries collected above, and the
                ' cooler work order lines last, because the first delete selects its rows through
                ' them.
                cmd.CommandText = "  DELETE FROM tblPackageDeliveryLines WHERE CoolerWorkOrderLineId IN "
                cmd.CommandText += " (SELECT CoolerWorkOrderLineId FROM tblCoolerWorkOrderLines WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString() & ") "

                cmd.ExecuteNonQuery()

                cmd.CommandText = "  DELETE FROM tblPackageDeliveries WHERE PackageDeliveryId IN "
                cmd.CommandText += " (SELECT Id FROM #tempIDs) "

                cmd.ExecuteNonQuery()

                cmd.CommandText = "  DELETE FROM tblCoolerWorkOrderLines WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString()
                cmd.ExecuteNonQuery()

                cmd.CommandText = "  DROP TABLE #tempIDs "

                cmd.ExecuteNonQuery()

                tran.Commit()
            Else
                Throw New Exception("There are boxes already scanned for this picking. You cannot release anymore!")
            End If
        Catch ex As Exception
            tran.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts each new cooler work order line with consecutive ids and saves its package delivery
    ''' lines on the same command and transaction. It then marks the pick order as released with the
    ''' given grouping mode. It returns the deep clones made by DeepClone, carrying the new ids,
    ''' rather than the passed objects. Any failure, including a line whose Id is not -1, rolls back
    ''' every insert.
    ''' </summary>
    Public Function SaveCoolerWorkOrderLines(ByVal CoolerWorkOrderLines As List(Of CoolerWorkOrderLine), ByVal ShippingProductGroupingMode As ShippingProductGroupingMode) As List(Of CoolerWorkOrderLine)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim Tran As SqlTransaction
        Dim CoolerWorkOrderLine As CoolerWorkOrderLine
        Dim SavedLines As New List(Of CoolerWorkOrderLine)

        cn.Open()
        Tran = cn.BeginTransaction()
        cmd.Connection = cn
        cmd.Transaction = Tran

        Try
            Dim Id As Integer
            ' Ids start at the value returned by GetNextID and go up by one per inserted line; for
            ' example, 40 gives three new lines the ids 40, 41 and 42.
            Id = GetNextID("tblCoolerWorkOrderLines", "CoolerWorkOrderLineId")
            For Each CoolerWorkOrderLine In CoolerWorkOrderLines
                CoolerWorkOrderLine = CoolerWorkOrderLine.DeepClone
                ' Only new lines, marked by Id -1, are accepted; any other Id throws and rolls
                ' back the whole batch.
                If CoolerWorkOrderLine.Id = -1 Then
                    CoolerWorkOrderLine.Id = Id
                    cmd.CommandText = " INSERT INTO tblCoolerWorkOrderLines " +
                                      "(" +
                                      "   CoolerWorkOrderLineId," +
                                      "   WorkOrderNumber," +
                                      "   ShippingPickOrderId," +
                                      "   ShippingPickOrderLineBoxesPickedId," +
                                      "   Boxes," +
                                      "   FullBoxes," +
                                      "   GroupingProductMode " +
                                      " ) VALUES ( " +
                                      FormatSQLString(CoolerWorkOrderLine.Id) + "," +
                                      FormatSQLString(CoolerWorkOrderLine.WorkOrderNumber) + "," +
                                      FormatSQLString(CoolerWorkOrderLine.ShippingPickOrderId) + "," +
                                      FormatSQLString(CoolerWorkOrderLine.ShippingPickOrderLineBoxesPickedId) + "," +
                                      FormatSQLString(CoolerWorkOrderLine.Boxes) + "," +
                                      FormatSQLString(CoolerWorkOrderLine.FullBoxes) + "," +
                                      FormatSQLString(CoolerWorkOrderLine.GroupingProductMode) + " ) "
                    cmd.ExecuteNonQuery()
                    Id = Id + 1
                Else
                    Throw New Exception("Cooler work order line cannot be updated.")
                End If

                'Saving package delivery
                If CoolerWorkOrderLine.PackageDeliveryLines IsNot Nothing AndAlso CoolerWorkOrderLine.PackageDeliveryLines.Count > 0 Then
                    ' The new id is handed to the line before its package delivery lines are
                    ' saved. The lines returned by SavePackageDeliveryLine then replace the
                    ' original list.
                    CoolerWorkOrderLine.SetCoolerWorkOrderLineId(CoolerWorkOrderLine.Id)
                    CoolerWorkOrderLine.PackageDeliveryLines = SavePackageDeliveryLine(CoolerWorkOrderLine.PackageDeliveryLines, CoolerWorkOrderLine.ShippingPickOrderId, cmd)
                End If

                SavedLines.Add(CoolerWorkOrderLine)
            Next

            ' The pick order is taken from the first line, so all lines are expected to share one
            ' ShippingPickOrderId. An empty list makes CoolerWorkOrderLines(0) throw, and the
            ' transaction rolls back.
            cmd.CommandText = "  UPDATE tblShippingPickOrders SET Release = 1, "
            cmd.CommandText += "       CarrierGroupingProductMode = " + FormatSQLString(ShippingProductGroupingMode)
            cmd.CommandText += " WHERE ShippingPickOrderId = " & CoolerWorkOrderLines(0).ShippingPickOrderId.ToString()
            cmd.ExecuteNonQuery()

            Tran.Commit()
        Catch ex As Exception
            Tran.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return SavedLines
    End Function

    ''' <summary>
    ''' Finds the package delivery that already has a line with the given number among this pick
    ''' order's cooler work order lines; if there is none, it creates a new empty delivery and
    ''' returns its id. It runs on the caller's command and overwrites its CommandText, so it shares
    ''' that command's connection and transaction.
    ''' </summary>
    Public Function GetPackageDeliveryId(ByVal ShippingPickOrderId As Integer, ByVal PackageDeliveryNumber As Integer, ByVal Command As SqlCommand) As Integer
        'The package delivery depends on the shippingpickorderid with a carrier
        Command.CommandText = " SELECT TOP 1 PackageDeliveryId FROM tblPackageDeliveryLines " &
                              " WHERE PackageDeliveryNumber = " & PackageDeliveryNumber.ToString() &
                              " AND CoolerWorkOrderLineId IN " &
                              "     (SELECT CoolerWorkOrderLineId FROM tblCoolerWorkOrderLines " &
                              "      WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString() & ")"

        ' A delivery is only found through its lines. A delivery created here stays invisible to
        ' later lookups until a line with this number, tied to one of this pick order's cooler
        ' work order lines, has been inserted for it.
        If Command.ExecuteScalar() IsNot Nothing AndAlso Command.ExecuteScalar() IsNot DBNull.Value Then
            Return Integer.Parse(Command.ExecuteScalar())
        Else
            Dim PackageDeliveryId As Object

            ' The new id is one above the highest existing id, or 1 when the table is empty; for
            ' example, a highest id of 17 gives 18.
            Command.CommandText = "SELECT IsNull(Max(PackageDeliveryId),0) + 1 FROM tblPackageDeliveries "
            PackageDeliveryId = Integer.Parse(Command.ExecuteScalar())

            ' The new delivery starts with zero Boxes and FullBoxes and the current server time.
            Command.CommandText = " INSERT INTO tblPackageDeliveries " +
                                  "(" +
                                  "   PackageDeliveryId," +
                                  "   Boxes," +
                                  "   FullBoxes," +
                                  "   LastDateUpdated " +
                                  " ) VALUES ( " +
                                  FormatSQLString(PackageDeliveryId) + ", " +
                                  "0, " +
                                  "0.000, " +
                                  "GetDate() " +
                                  " ) "
            Command.ExecuteNonQuery()

            Return Integer.Parse(PackageDeliveryId)
        End If
    End Function

End Class
