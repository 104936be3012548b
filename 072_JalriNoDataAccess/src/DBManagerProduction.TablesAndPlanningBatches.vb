' Reads and writes production tables and production planning order batches in SQL Server. It
' covers saving and deleting production tables, loading batches into entity objects, saving a
' planning order with its batches and lines in one transaction, summing boxes and units, and
' closing or reopening batches. Each method opens its own connection and releases it in a Finally
' block or a Using block, so no connection is shared between calls. When saving a planning order,
' the order is written first, then its batches, then its lines, because each later step needs Ids
' produced by the earlier one.
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports JalriNo.Common
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Common.BusinessEntities


Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

#Region "Production Tables"
    ''' <summary>
    ''' An Id of -1 marks a new row, which is inserted and then given its identity value; any other
    ''' Id updates the existing row. The caller must use the returned object, because the Id is
    ''' written onto the clone.
    ''' </summary>
    Public Function SaveProductionTable(ByVal productionTable As ProductionTable) As ProductionTable
        Dim cmd As New SqlCommand
        ' Cloning first means the insert branch assigns the new Id to the copy and never to the
        ' caller's instance.
        productionTable = productionTable.DeepClone
        cmd.Connection = New SqlConnection(ConnString)
        cmd.Connection.Open()
        Try
            If productionTable.Id = -1 Then
                cmd.CommandText = " INSERT INTO tblProductionTables ( " + " Code, Name, DateCreated, CreatedBy " + " ) VALUES ( " + _
                FormatSQLString(productionTable.Code) + "," + FormatSQLString(productionTable.Name) + "," + FormatSQLString(productionTable.CreationDate) + _
                "," + FormatSQLString(productionTable.CreatedBy) + ")"

                cmd.ExecuteNonQuery()
                ' This runs on the same open connection straight after the insert, so @@IDENTITY
                ' belongs to the session that just inserted the row.
                cmd.CommandText = "SELECT @@IDENTITY"
                productionTable.Id = cmd.ExecuteScalar.ToString
            Else
                ' Only Code and Name change on update, so DateCreated and CreatedBy keep their
                ' original values.
                cmd.CommandText = " UPDATE tblProductionTables SET " + " Code = " + FormatSQLString(productionTable.Code) + "," + " Name = " + _
                FormatSQLString(productionTable.Name) + " WHERE ProductionTableId = " + FormatSQLString(productionTable.Id)
                cmd.ExecuteNonQuery()
            End If
        Catch e As Exception
            Throw e
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return productionTable
    End Function

    ''' <summary>
    ''' If no row has this id, the delete affects zero rows and no error is raised.
    ''' </summary>
    Public Sub DeleteProductTable(ByVal ProductionTableId As Integer)
        Dim cmd As New SqlCommand
        Dim productionTable As New ProductionTable
        cmd.Connection = New SqlConnection(ConnString)
        cmd.Connection.Open()
        Try
            cmd.CommandText = " Delete FROM tblProductionTables WHERE ProductionTableId = " & ProductionTableId.ToString
            cmd.ExecuteNonQuery()
        Catch e As Exception
            Throw e
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' All columns are returned, sorted by Name, for display lists.
    ''' </summary>
    Public Function GetProductionTableDt() As DataTable
        Dim sql As String = "SELECT * FROM tblProductionTables "
        sql &= " ORDER BY Name"
        Return GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Returns True when a row other than the given id has the same trimmed name. Pass the row's
    ''' own Id when editing so that the row does not match itself.
    ''' </summary>
    Public Function ExistsProductionTableName(ByVal id As Integer, ByVal name As String) As Boolean
        Dim retVal As Boolean = False
        Dim myObj As Object = Nothing
        Dim cmd As New SqlCommand

        cmd.Connection = New System.Data.SqlClient.SqlConnection(ConnString)
        cmd.Connection.Open()
        Try
            cmd.CommandText = "SELECT ProductionTableId,Name FROM tblProductionTables WHERE Name = @Name "
            cmd.CommandText &= " AND tblProductionTables.ProductionTableId <> " & id.ToString
            ' Only the input is trimmed; the stored Name is compared as it is.
            cmd.Parameters.AddWithValue("@Name", name.Trim)
            ' ExecuteScalar returns the ProductionTableId of the first match, or Nothing when no
            ' row matches, and both Nothing and 0 count as no match.
            myObj = cmd.ExecuteScalar()
            If myObj = Nothing OrElse myObj = 0 Then
                retVal = False
            Else
                retVal = True
            End If

        Catch ex As Exception

            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Returns whether any row has exactly this name, with no trimming and no id exclusion.
    ''' Apostrophes are doubled, so Rose's becomes 'Rose''s' and matches literally.
    ''' </summary>
    Public Function GetProductionTableName(ByVal name As String) As Boolean
        Dim dt As New DataTable
        Dim existsName As Boolean = False
        Dim sql As String = "SELECT * FROM tblProductionTables WHERE Name = '" & name.Replace("'", "''") & "'"
        sql &= " ORDER BY Name"
        dt = GetDataTable(sql)
        If dt.Rows.Count <> 0 Then
            existsName = True
        End If
        Return existsName
    End Function
#End Region


#Region "Production Planning Orders Batchs"
    ''' <summary>
    ''' The filter is on ProductionPlanningOrderId, so this returns every batch belonging to the
    ''' planning order whose id is passed in.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchs(ByVal ProductionPlanningOrderBatchId As Integer) As List(Of ProductionPlanningOrdersBatch)
        Dim sqlQuery As String = ""
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim Stores As String = ""
        Dim CallSheets As New List(Of ProductionPlanningOrdersBatch)

        sqlQuery = "SELECT * FROM tblProductionPlanningOrdersBatch "
        sqlQuery &= " WHERE ProductionPlanningOrderId = " & ProductionPlanningOrderBatchId.ToString

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlQuery
            ' Each row is mapped through LoadProductionPlanningOrdersBatch. The reader ends when
            ' the connection is closed in Finally.
            reader = cmd.ExecuteReader
            While reader.Read
                CallSheets.Add(LoadProductionPlanningOrdersBatch(reader))
            End While

        Catch e As Exception
            Throw e
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return CallSheets
    End Function
    ''' <summary>
    ''' Takes a comma-separated id string: "4, 9" is turned into IN ( 4,9 ). A non-integer piece
    ''' makes ToSafeIdList throw ArgumentException before the connection is opened.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchsByBatchId(ByVal ProductionPlanningOrderBatchIds As String) As List(Of ProductionPlanningOrdersBatch)
        Dim sqlQuery As String = ""
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim Stores As String = ""
        Dim CallSheets As New List(Of ProductionPlanningOrdersBatch)

        sqlQuery = "SELECT * FROM tblProductionPlanningOrdersBatch "
        sqlQuery &= " WHERE ProductionPlanningOrderBatchId IN ( " & ToSafeIdList(ProductionPlanningOrderBatchIds.ToString) & ")"

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlQuery
            reader = cmd.ExecuteReader
            While reader.Read
                CallSheets.Add(LoadProductionPlanningOrdersBatch(reader))
            End While

        Catch e As Exception
            Throw e
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return CallSheets
    End Function
    ''' <summary>
    ''' Maps only Id, Code, CustomerId and Boxes from the current reader row; the other properties
    ''' keep their defaults. The reader must already be positioned on a row.
    ''' </summary>
    Public Function LoadProductionPlanningOrdersBatch(ByVal reader As IDataReader) As ProductionPlanningOrdersBatch
        Dim CallSheet As New ProductionPlanningOrdersBatch
        With reader
            CallSheet.Id = Cast(.Item("ProductionPlanningOrderBatchId"), TypeCode.Int32)
            CallSheet.Code = Cast(.Item("Code"), TypeCode.String)
            CallSheet.CustomerId = Cast(.Item("CustomerId"), TypeCode.Int32)
            CallSheet.Boxes = Cast(.Item("Boxes"), TypeCode.Int32)
        End With
        Return CallSheet
    End Function
    ''' <summary>
    ''' Saves the order, its batches and its lines inside one transaction with a 300 second timeout,
    ''' so any failure undoes all of them. Batches are saved before lines so that line-to-batch
    ''' matching can use the batch Ids.
    ''' </summary>
    Public Function SaveProductionPlanningOrders(ByVal ProductionPlanningOrder As ProductionPlanningOrder) As ProductionPlanningOrder

        Dim conn As New SqlConnection(ConnString)
        Dim trans As SqlTransaction
        Dim cmd As New SqlCommand
        ' This index runs alongside each For Each loop so the code can write Ids through the list
        ' itself rather than through the loop variable; it is reset to 0 before the lines loop.
        Dim SuscriptorLinesArray As Integer = 0
        Dim productionPlanningOrdersBatch As New ProductionPlanningOrdersBatch
        Dim lineCode As String

        conn.Open()
        trans = conn.BeginTransaction
        cmd.Connection = conn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = trans
        cmd.CommandTimeout = 300
        Try
            ProductionPlanningOrder = SaveEntity(ProductionPlanningOrder, cmd.Transaction)
            'Save Batch Data
            For Each batch In ProductionPlanningOrder.ProductionPlanningOrdersBatchs
                ' Both dates are set to now on every save, including for batches that already
                ' exist.
                batch.CreationDate = DateTime.Now
                batch.DateModified = DateTime.Now
                ' Empty user names are stored as a single space, so an empty string is never
                ' written.
                If batch.CreatedBy = "" Then batch.CreatedBy = " "
                If batch.ModifiedBy = "" Then batch.ModifiedBy = " "

                ' Each batch is tied to the order's Id, which was assigned by the SaveEntity call
                ' above.
                batch.ProductionPlanningOrderId = ProductionPlanningOrder.Id
                batch = SaveEntity(batch, cmd.Transaction)
                ' If the list entry still has Id -1 after saving, its identity is read on the same
                ' transaction and written back into the list.
                If ProductionPlanningOrder.ProductionPlanningOrdersBatchs(SuscriptorLinesArray).Id = -1 Then
                    ' CommandType must be reset to Text because the previous iteration left it as
                    ' StoredProcedure.
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT @@IDENTITY"
                    ProductionPlanningOrder.ProductionPlanningOrdersBatchs(SuscriptorLinesArray).Id = cmd.ExecuteScalar.ToString
                End If
                ' After each batch is saved, this stored procedure recalculates that batch's
                ' derived columns. Parameters.Clear removes the parameter left by the previous
                ' iteration before the new one is added.
                cmd.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ProductionPlanningOrderBatchId", ProductionPlanningOrder.ProductionPlanningOrdersBatchs(SuscriptorLinesArray).Id)
                cmd.ExecuteNonQuery()

                SuscriptorLinesArray = SuscriptorLinesArray + 1
            Next
            SuscriptorLinesArray = 0
            For Each line In ProductionPlanningOrder.ProductionPlanningOrderLines
                ' Every line takes the order's Id before it is matched and saved.
                line.ProductionPlanningOrderId = ProductionPlanningOrder.Id

                For Each batch In ProductionPlanningOrder.ProductionPlanningOrdersBatchs
                    ' A batch with a customer matches a line when the customer ids are equal and
                    ' the batch Code equals the sale line's VendorCode, ignoring case and
                    ' surrounding spaces; " rose40 " matches "ROSE40". A batch without a customer
                    ' matches on the sale line's ProductName instead.
                    If Not batch.CustomerId Is Nothing Then
                        ' The check that the line's batch id is Nothing keeps the first matching
                        ' batch, so later batches never overwrite it.
                        If batch.CustomerId = line.CustomerId And batch.Code.ToUpper.Trim = line.SaleOrderLine.VendorCode.ToUpper.Trim And line.ProductionPlanningOrderBatchId Is Nothing Then
                            line.ProductionPlanningOrderBatchId = batch.Id
                        End If
                    Else
                        lineCode = line.SaleOrderLine.ProductName
                        If batch.Code.ToUpper.Trim = lineCode.ToUpper.Trim And line.ProductionPlanningOrderBatchId Is Nothing Then
                            line.ProductionPlanningOrderBatchId = batch.Id
                        End If
                    End If
                Next

                ' The line is saved only after its batch is chosen. Its identity is then recovered
                ' through the list index in the same way as for batches.
                line = SaveEntity(line, cmd.Transaction)
                If ProductionPlanningOrder.ProductionPlanningOrderLines(SuscriptorLinesArray).Id = -1 Then
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT @@IDENTITY"
                    ProductionPlanningOrder.ProductionPlanningOrderLines(SuscriptorLinesArray).Id = cmd.ExecuteScalar.ToString
                End If
                SuscriptorLinesArray = SuscriptorLinesArray + 1
            Next
            ' The commit happens only after every batch and line has been written.
            trans.Commit()
        Catch ex As Exception
            ' The rollback discards the order, batches and lines written so far, and the rethrow
            ' lets the caller see the failure.
            trans.Rollback()
            Throw ex
        Finally
            cmd.Connection.Close()
            trans.Dispose()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try

        ' The order is returned with the Ids assigned during the save.
        Return ProductionPlanningOrder
    End Function
    ''' <summary>
    ''' Sums Boxes over all planning order lines for one order line. ISNULL turns the empty-set NULL
    ''' into 0, so CInt always receives a number.
    ''' </summary>
    Public Function TotalBoxesPlanningOrdersByOrderLineId(ByVal OrderLineId As Integer) As Integer
        Dim sqlQuery As String = ""
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim TotalBoxes As Integer

        sqlQuery = "SELECT ISNULL(SUM(Boxes),0) FROM tblProductionPlanningOrderLines "
        sqlQuery &= " WHERE OrderLineId = " & OrderLineId.ToString.Trim

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlQuery
            TotalBoxes = CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            TotalBoxes = -1
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return TotalBoxes
    End Function

    ''' <summary>
    ''' Counts only lines whose Origin is 'BOM', or that have no Origin but are attached to a batch.
    ''' For rows (BOM,5), (NULL with batch,3), (NULL without batch,2) and (other origin,4), the
    ''' result is 8.
    ''' </summary>
    Public Function TotalBoxesPlanningOrdersInBom(ByVal OrderLineId As Integer) As Integer
        Dim sqlQuery As String = ""
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim TotalBoxes As Integer

        sqlQuery = "SELECT ISNULL(SUM(Boxes),0) FROM tblProductionPlanningOrderLines "
        sqlQuery &= " WHERE (Origin = 'BOM' OR (Origin IS NULL AND ProductionPlanningOrderBatchId IS NOT NULL)) AND OrderLineId = " & OrderLineId.ToString.Trim

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlQuery
            TotalBoxes = CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            TotalBoxes = -1
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return TotalBoxes
    End Function
    ''' <summary>
    ''' Computes Boxes times Bunches, summed over the store's customer order lines on orders due
    ''' that day. It returns Nothing when no rows match, because SUM then gives NULL.
    ''' </summary>
    Public Function GetStoreOrdersUnits(ByVal StoreId As Integer, ByVal DueDate As Date) As Decimal?
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim TotalUnits As Decimal? = Nothing


        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandText = " SELECT SUM(tblOrderLinesAndCustomers.Boxes * tblOrderLines.Bunches) AS Units " & _
                " FROM tblOrderLinesAndCustomers INNER JOIN " & _
                " tblOrderLines ON tblOrderLinesAndCustomers.LineId = tblOrderLines.LineId INNER JOIN " & _
                " tblStoreOrders ON tblOrderLines.OrderId = tblStoreOrders.OrderId AND tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId INNER JOIN " & _
                " tblOrders ON tblOrders.OrderId = tblStoreOrders.OrderId " & _
                " WHERE tblOrders.DueDate ='" & DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND " & _
                " tblStoreOrders.StoreId = " & StoreId.ToString

            ' The result is checked against DBNull before it is assigned, so an empty result
            ' leaves TotalUnits as Nothing.
            If cmd.ExecuteScalar() IsNot DBNull.Value Then
                TotalUnits = cmd.ExecuteScalar()
            End If

        Catch ex As Exception

            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return TotalUnits
    End Function

    ''' <summary>
    ''' Passes the JSON payload, week id, blob file URL and user name to the SaveCuttingLaborData
    ''' stored procedure, which does all the work. The Using blocks dispose the command and
    ''' connection even when the call throws.
    ''' </summary>
    Public Function SaveFlowerCutLaborData(JsonCutLabor As String, CalendarWeekId As String, BlobUrlFile As String, UserName As String)

        Using conn As SqlConnection = New SqlConnection(connectionString)

            Using cmd As SqlCommand = New SqlCommand("[dbo].[SaveCuttingLaborData]", conn)
                conn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@JsonCutLabor", JsonCutLabor))
                cmd.Parameters.Add(New SqlParameter("@CalendarWeekId", CalendarWeekId))
                cmd.Parameters.Add(New SqlParameter("@BlobUrlFile", BlobUrlFile))
                cmd.Parameters.Add(New SqlParameter("@UserName", UserName))
                cmd.ExecuteNonQuery()

            End Using
        End Using

    End Function
    ''' <summary>
    ''' Reads the single batch row with this id from qryProductionPlanningOrdersBatchs.
    ''' </summary>
    Public Function GetProductionPlanningOrderBatchDataTable(ByVal ProductionPlanningOrderBatchId As Integer) As DataTable
        Dim sqlQuery As String = "SELECT * FROM qryProductionPlanningOrdersBatchs WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString
        Return GetDataTable(sqlQuery)
    End Function
    ''' <summary>
    ''' CustomerId is compared with ImporterId. The range from the planned date's midnight up to,
    ''' but not including, the next midnight selects the whole day whatever time part DatePlanned
    ''' carries.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchDataTable(ByVal DatePlanned As Date, ByVal CustomerId As Integer, ByVal Material As POTypes, _
                                                              Optional ByVal OnlyPendingToClose As Boolean = False) As DataTable
        Dim sqlQuery As String = "SELECT * FROM qryProductionPlanningOrdersBatchs WHERE DatePlanned >= '" & DatePlanned.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND DatePlanned < '" & _
            DatePlanned.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'  AND ImporterId = " & CustomerId.ToString

        ' Material is only checked when OnlyPendingToClose is True. Flowers and Hardgoods both add
        ' the open-batch filter, and any other value throws.
        If OnlyPendingToClose Then
            If Material = POTypes.Flowers Then
                sqlQuery &= " AND (DateClosed IS  NULL) "
            ElseIf Material = POTypes.Hardgoods Then
                sqlQuery &= " AND (DateClosed IS  NULL) "
            Else
                Throw New Exception("Invalid Material Type. Only Flowers Or Hardgoods allowed.")
            End If
        End If
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Sets DateClosed to the server's current time and records ClosedBy for every id in the
    ''' comma-separated list. The ids are validated by ToSafeIdList after the connection is opened,
    ''' and Finally still closes it.
    ''' </summary>
    Public Function CloseBatchs(BatchIds As String, ClosedBy As String)

        Dim cmd As New SqlCommand
        Dim sqlQuery As String

        cmd.Connection = New SqlConnection(connectionString)


        Try
            cmd.Connection.Open()
            sqlQuery = "  UPDATE tblProductionPlanningOrdersBatch "
            sqlQuery += " SET DateClosed= GETDATE(), ClosedBy =" + FormatSQLString(ClosedBy)
            sqlQuery &= "  WHERE ProductionPlanningOrderBatchId IN (" & ToSafeIdList(BatchIds) & ")"
            cmd.CommandText = sqlQuery
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reopens the listed batches by clearing DateClosed. ClosedBy is overwritten with the user who
    ''' reopened them.
    ''' </summary>
    Public Function OpenBatch(BatchIds As String, OpenBy As String)

        Dim cmd As New SqlCommand
        Dim sqlQuery As String

        cmd.Connection = New SqlConnection(connectionString)

        Try
            cmd.Connection.Open()
            sqlQuery = "  UPDATE tblProductionPlanningOrdersBatch "
            sqlQuery += " SET DateClosed= NULL, ClosedBy =" + FormatSQLString(OpenBy)
            sqlQuery &= "  WHERE ProductionPlanningOrderBatchId IN (" & ToSafeIdList(BatchIds) & ")"
            cmd.CommandText = sqlQuery

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns all lines of one batch from qryProductionPlanningOrdersBatchLines.
    ''' </summary>
    Public Function GetProductionPlanningOrdersBatchLinesDataTable(ByVal ProductionPlanningOrderBatchId As Integer) As DataTable
        Dim sqlQuery As String = "SELECT * FROM qryProductionPlanningOrdersBatchLines WHERE ProductionPlanningOrderBatchId = " & ProductionPlanningOrderBatchId.ToString
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Splits the input on commas, parses each trimmed piece as an integer, and joins the results
    ''' again, so " 3, 7,12" becomes "3,7,12". Any piece that does not parse, including an empty one
    ''' from "3,,7", throws ArgumentException. Null or empty input returns "".
    ''' </summary>
    Private Shared Function ToSafeIdList(ByVal ids As String) As String
        If String.IsNullOrEmpty(ids) Then Return ""
        Dim parts As New List(Of String)
        For Each part As String In ids.Split(","c)
            Dim value As Integer
            If Not Integer.TryParse(part.Trim, value) Then
                Throw New ArgumentException("Invalid id list.", "ids")
            End If
            parts.Add(value.ToString)
        Next
        Return String.Join(",", parts)
    End Function

#End Region


End Class
