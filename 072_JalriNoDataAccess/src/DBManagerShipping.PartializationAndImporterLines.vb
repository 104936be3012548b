' Adds SQL Server routines to DBManagerShipping for shipment lines. These routines link imported
' shipment-status rows to order lines, read shipment lines with their cost and with their split
' across MRP planning rows, move or clear those split ship dates, and read importer shipment
' lines. Each method opens its own SqlConnection from ConnString and closes and disposes it in a
' Finally block, so calls share no open connection or transaction. Split entries arrive as
' "lineId_planningLineId_shipDate" strings and become one or two UPDATE statements each.
' GetImporterShipmentLineByGlobalId builds its result row by row through LoadImporterShipmentLine.
Imports GalviNor.Core
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Enums

Imports JalriNo.Flowers.BusinessEntities

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Links each unlinked status row to an order line in two lookups. The PO number gives an
    ''' OrderId, further limited for OrderType "P" to orders due on the day of DueUc. That OrderId
    ''' plus ExternalSequenceNumber equal to Item then gives a LineId, which is written back. A row
    ''' whose lookup finds nothing stays unlinked and is picked up again on the next call.
    ''' </summary>
    Protected Sub SavePendingOrderLinesShipmentStatuses()
        Dim deliverChanges As New List(Of ShipmentChange)
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim dtOrdersWithoutStatuses As New DataTable
        Dim sql As String = ""

        ' `OrderType <> 'O'` is not true for a NULL OrderType, so rows with no type are left out
        ' along with type 'O'.
        sql = " Select * FROM tblOrderLineShipmentStatuses WHERE OrderLineId IS NULL AND OrderType <> 'O'"
        ' The candidates are read in full into a DataTable before the loop, so the loop changes
        ' rows of the same table while it works through a fixed list.
        dtOrdersWithoutStatuses = GetDataTable(sql)

        cn.Open()
        cmd.Connection = cn

        Try
            If dtOrdersWithoutStatuses.Rows.Count > 0 Then
                For Each r As DataRow In dtOrdersWithoutStatuses.Rows
                    Dim fecha As String

                    ' fecha is DueUc as M/d/yyyy text. The bounds below append 00:00 and 23:59 to
                    ' it, so SQL Server must be able to read that text as a date.
                    fecha = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:M/d/yyyy}", r!DueUc)

                    ' One command object is reused for every statement, so its parameters are
                    ' cleared first. Otherwise @PONumber would be added a second time on the next
                    ' row.
                    cmd.Parameters.Clear()
                    cmd.CommandText = " SELECT OrderId FROM tblOrders WHERE PONumber = @PONumber"
                    cmd.Parameters.AddWithValue("@PONumber", r!OrderNumber.ToString)
                    ' Only type "P" is narrowed by date. Other types take the first order with
                    ' that PO number, whatever its due date.
                    If r!OrderType.ToString = "P" Then
                        cmd.CommandText += " AND Duedate >= @DueDateFrom "
                        cmd.Parameters.AddWithValue("@DueDateFrom", fecha & " 00:00")
                        cmd.CommandText += " AND Duedate <= @DueDateTo "
                        cmd.Parameters.AddWithValue("@DueDateTo", fecha & " 23:59")
                    End If

                    Dim orderId As Integer?
                    ' ExecuteScalar gives Nothing when no order matches and DBNull when OrderId is
                    ' null. Integer.Parse throws on either, and the catch turns that into "no
                    ' order". When several orders match, the first row's OrderId is used.
                    Try
                        orderId = Integer.Parse(cmd.ExecuteScalar)
                    Catch ex As Exception
                        orderId = Nothing
                    End Try

                    If orderId.HasValue Then
                        Dim lineId As Integer?

                        cmd.Parameters.Clear()
                        cmd.CommandText = " SELECT LineId FROM tblOrderLines "
                        ' orderId is an Integer, so concatenating it adds only digits to the SQL
                        ' text.
                        cmd.CommandText += " WHERE OrderId = " & orderId.ToString
                        cmd.CommandText += " AND ExternalSequenceNumber = @ExternalSequenceNumber"
                        cmd.Parameters.AddWithValue("@ExternalSequenceNumber", r!Item.ToString)
                        Try
                            ' Same pattern as the order lookup: no matching line, or a null
                            ' LineId, gives Nothing and the row is skipped.
                            lineId = Integer.Parse(cmd.ExecuteScalar)
                        Catch ex As Exception
                            lineId = Nothing
                        End Try

                        If lineId.HasValue Then
                            cmd.Parameters.Clear()
                            ' Both ids come from integers, so the UPDATE text holds only numbers.
                            ' ExecuteScalar's result is not used.
                            cmd.CommandText = " UPDATE tblOrderLineShipmentStatuses SET OrderLineId = " & lineId.ToString
                            cmd.CommandText += " WHERE OrderLineShipmentStatusId = " & r!OrderLineShipmentStatusId.ToString
                            cmd.ExecuteScalar()
                        End If

                    End If


                Next
            End If
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is the original's full
            ' ToString text, including its type and stack trace.
            Throw New Exception(ex.ToString)
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the GetShipmentLinesAndCost procedure inside a transaction and fills a table with
    ''' whatever columns it returns. It commits after the fill, and on error rolls back before
    ''' rethrowing, so any writes the procedure makes are kept only on success.
    ''' </summary>
    Public Function GetShipmentLinesAndCost(ByVal OrderShipmentId As Integer) As DataTable
        Dim dtResult As New DataTable
        Dim cmd As New SqlClient.SqlCommand
        Dim tr As SqlClient.SqlTransaction
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(ConnString)

        cn.Open()
        tr = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = tr

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetShipmentLinesAndCost"

            cmd.Parameters.AddWithValue("@OrderShipmentId", OrderShipmentId)

            da.SelectCommand = cmd
            da.Fill(dtResult)

            tr.Commit()
        Catch ex As Exception
            tr.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return dtResult
    End Function

    ''' <summary>
    ''' Looks up the tblOrderShipmentLines id for a shipment and order line pair. The prepared
    ''' command and its text are passed to GetScalar, and the result is converted to Integer. No
    ''' return type is declared, so callers receive it as Object.
    ''' </summary>
    Public Function GetshipmentLineId(ByVal OrderShipmentId As Integer, ByVal OrderLineId As Integer)
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        cn = New SqlClient.SqlConnection(ConnString)
        cmd = New SqlClient.SqlCommand

        Dim tr As SqlClient.SqlTransaction

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tr
            cmd.CommandTimeout = 300 'Se aumenta el tiempo para evitar time out 

            Dim sql As String
            sql = "SELECT OrderShipmentLineId FROM tblOrderShipmentLines WHERE OrderShipmentId = @OrderShipmentId AND OrderLineId = @OrderLineId "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@OrderShipmentId", OrderShipmentId)
            cmd.Parameters.AddWithValue("@OrderLineId", OrderLineId)

            Dim Audit As Integer = GetScalar(sql, cmd)

            Return Audit

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the split of one shipment line across MRP planning rows. Each row gives the planning
    ''' id, the boxes and ship date assigned to this line, and the ShipDates column from
    ''' GetShipDatesShipmentPlanningOrders.
    ''' </summary>
    Public Function GetShipmenLinePartialization(ByVal OrderShipmentLineId As Integer) As DataTable
        Dim dtResult As New DataTable
        Dim cmd As New SqlClient.SqlCommand
        Dim tr As SqlClient.SqlTransaction
        Dim da As New SqlClient.SqlDataAdapter

        Dim cn As New SqlClient.SqlConnection(ConnString)

        cn.Open()
        cmd.Connection = cn

        Try
            Dim sql As String = "SELECT  "
            sql += " [tblShipmentPlanningOrders].OrderShipmentLineId "
            sql += " ,tblOrdershipmentLines.OrderShipmentId "
            sql += " ,tblOrderShipmentLines.Boxes "
            sql += " ,tblMRPPlanning.[PlanningId] ProductionPlanningOrderLineId   "
            sql += " ,[tblShipmentPlanningOrders].Partialization "
            ' Two selected columns are named Boxes: the shipment line total and the per-planning
            ' share. DataAdapter.Fill keeps both by giving the second a numbered name.
            sql += " ,[tblShipmentPlanningOrders].Boxes "
            sql += " ,[tblShipmentPlanningOrders].LineId "
            sql += " ,[tblShipmentPlanningOrders].ShipDate "
            sql += " ,GetShipDatesShipmentPlanningOrders.ShipDates  "
            sql += " FROM tblMRPPlanning "
            sql += " LEFT JOIN tblOrdershipmentLines ON tblOrdershipmentLines.OrderLineId = tblMRPPlanning.OrderLineId  "
            sql += " LEFT JOIN [tblShipmentPlanningOrders] ON tblMRPPlanning.PlanningId = [tblShipmentPlanningOrders].ProductionPlanningOrderLineId "
            sql += vbTab & "    AND tblShipmentPlanningOrders.OrderShipmentLineId = tblOrderShipmentLines.OrderShipmentLineId "
            ' CROSS APPLY drops a planning row for which the function returns nothing, and repeats
            ' the row once for each row it returns.
            sql += " CROSS APPLY GetShipDatesShipmentPlanningOrders(tblMRPPlanning.PlanningId) "
            ' The IS NOT NULL test drops planning rows with no tblShipmentPlanningOrders entry for
            ' this line, so the second LEFT JOIN behaves like an inner join.
            sql += " WHERE tblOrdershipmentLines.OrderShipmentLineId = @OrderShipmentLineId AND tblShipmentPlanningOrders.OrderShipmentLineId IS NOT NULL"


            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql

            cmd.Parameters.AddWithValue("@OrderShipmentLineId", OrderShipmentLineId)

            da.SelectCommand = cmd
            da.Fill(dtResult)

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return dtResult
    End Function

    ''' <summary>
    ''' Applies split entries to a shipment. With IncludePartializationInShipment, each entry's
    ''' planning order gets the shipment's date. Otherwise, an entry whose old ship date differs
    ''' from the shipment date has its shipment line's box counts set to zero and its planning order
    ''' emptied. Each statement runs on its own with no transaction, so a failure partway leaves
    ''' earlier entries already updated.
    ''' </summary>
    Public Sub UpdateShipmentPartialization(ByVal OrderShipment As ThinOrderShipment, ByVal IncludePartializationInShipment As Boolean, ByVal Partializations As String(), ByVal User As String)
        Dim ShipmentDate As Date = OrderShipment.ShipmentDate
        Dim ProductionPlanningOrderLineId As String
        Dim OrderShipmentLineId As String
        Dim sql As String

        Dim cmd As New SqlClient.SqlCommand

        Dim cn As New SqlClient.SqlConnection(ConnString)
        cmd = New SqlClient.SqlCommand

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 300 'Se aumenta el tiempo para evitar time out 

            If Partializations.Length > 0 Then
                For i As Integer = 0 To Partializations.Length - 1
                    ' Empty entries are skipped. Every other entry needs at least three
                    ' underscore-separated parts, the first two numeric, or the conversion or
                    ' indexing throws and stops the loop.
                    If Partializations(i) <> "" Then
                        Dim lineid As Integer = Partializations(i).ToString.Split("_")(0)
                        Dim PlaninningOrderLineid As Integer = Partializations(i).ToString.Split("_")(1)
                        Dim Shipdate As String = Partializations(i).ToString.Split("_")(2)

                        Dim lDateDefault As Date = DateTime.Now().AddDays(1)
                        Dim lDateOld As Date


                        ' Text that will not parse falls back to tomorrow at the current time.
                        ' That value almost never equals ShipmentDate, so such an entry takes the
                        ' reset branch below.
                        If Not Date.TryParse(Shipdate, lDateOld) Then
                            lDateOld = lDateDefault
                        Else
                            lDateOld = System.Convert.ToDateTime(Shipdate)
                        End If
                        If IncludePartializationInShipment Then
                            ProductionPlanningOrderLineId = PlaninningOrderLineid.ToString
                            OrderShipmentLineId = lineid.ToString
                            cmd.Parameters.Clear()
                            ' IN with a single parameter compares against one value, so each
                            ' UPDATE touches only the one planning line id from the entry.
                            sql = " UPDATE tblShipmentPlanningOrders SET ShipDate = @ShipDate, ModifiedBy = @UserName WHERE ProductionPlanningOrderLineId IN (@ProductionPlanningOrderLineId) AND OrdershipmentLineId = @OrdershipmentLineId "
                            cmd.CommandText = sql
                            ' Every entry gets the same date, the shipment's own ShipmentDate
                            ' captured at the start.
                            cmd.Parameters.AddWithValue("@ShipDate", ShipmentDate)
                            cmd.Parameters.AddWithValue("@ProductionPlanningOrderLineId", ProductionPlanningOrderLineId)
                            cmd.Parameters.AddWithValue("@OrdershipmentLineId", lineid)
                            cmd.Parameters.AddWithValue("@UserName", User)
                            cmd.ExecuteNonQuery()
                            cmd.Parameters.Clear()
                        Else
                            ProductionPlanningOrderLineId = PlaninningOrderLineid.ToString
                            OrderShipmentLineId = lineid.ToString


                            ' The comparison includes the time of day. A stored date at midnight
                            ' differs from a shipment date with a time, even on the same day.
                            If ShipmentDate <> lDateOld Then

                                ' Both Boxes and FullBoxes of the shipment line go to zero before
                                ' its planning share is emptied.
                                sql = "UPDATE tblOrderShipmentLines SET Boxes = @Boxes, FullBoxes = @FullBoxes WHERE OrderShipmentLineId IN(@OrderShipmentLineId)"

                                cmd.CommandText = sql
                                cmd.Parameters.AddWithValue("@Boxes", 0)
                                cmd.Parameters.AddWithValue("@FullBoxes", 0)
                                cmd.Parameters.AddWithValue("@OrderShipmentLineId", OrderShipmentLineId)
                                cmd.ExecuteNonQuery()
                                ' The parameters are cleared after each statement, so the next
                                ' UPDATE can add @Boxes and @OrderShipmentLineId again under the
                                ' same names.
                                cmd.Parameters.Clear()


                                ' Sets the planning order's boxes to zero and its ShipDate to
                                ' NULL, for this shipment line only.
                                sql = "UPDATE [tblShipmentPlanningOrders] SET Boxes = @Boxes, ShipDate = NULL, ModifiedBy = @UserName WHERE OrderShipmentLineId = @OrderShipmentLineId and ProductionPlanningOrderLineId IN (@ProductionPlanningOrderLineId) "

                                cmd.CommandText = sql
                                cmd.Parameters.AddWithValue("@Boxes", 0)
                                cmd.Parameters.AddWithValue("@OrderShipmentLineId", OrderShipmentLineId)
                                cmd.Parameters.AddWithValue("@ProductionPlanningOrderLineId", ProductionPlanningOrderLineId)
                                cmd.Parameters.AddWithValue("@UserName", User)
                                cmd.ExecuteNonQuery()
                                cmd.Parameters.Clear()
                            End If

                        End If
                    End If

                Next
            End If

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Finds the order line for an imported item through the GetOrderLineForOM procedure, matching
    ''' due date, account number (comercia) and item. It reads OrderLineId from the first returned
    ''' row and sets Id to -1 and TVShipmentLineId to the given Id. With no rows, the line comes
    ''' back with its properties unset.
    ''' </summary>
    Public Function GetImporterShipmentLineFromOrders(ByVal Duedate As String, ByVal Item As String, ByVal Id As String, ByVal comercia As String) As JalriNo.BusinessEntities.ImporterShipmentLine
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = cn
        Dim da As New SqlClient.SqlDataAdapter
        Dim dtShipment As DataTable = New DataTable
        Dim line As JalriNo.BusinessEntities.ImporterShipmentLine = New JalriNo.BusinessEntities.ImporterShipmentLine()

        ' The date is parsed with the current culture and sent as yyyy-MM-dd text. This parse runs
        ' before the Try block, so an unreadable Duedate throws before any connection is opened.
        Dim lorderDueDate As DateTime = DateTime.Parse(Duedate)
        Dim lorderDueDateString = lorderDueDate.ToString("yyyy-MM-dd")

        Try
            If cmd.Connection.State <> ConnectionState.Open Then
                cn.Open()
            End If

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetOrderLineForOM"

            cmd.Parameters.AddWithValue("@DueDate", lorderDueDateString)
            cmd.Parameters.AddWithValue("@AccountNumber", comercia)
            cmd.Parameters.AddWithValue("@Item", Item)

            da.SelectCommand = cmd
            da.Fill(dtShipment)

            If dtShipment.Rows.Count > 0 Then
                line.OrderLineId = dtShipment.Rows(0)("OrderLineId")
                line.Id = -1
                line.TVShipmentLineId = Id
            End If


        Catch ex As Exception
            ' A bare Throw keeps the original exception and its stack trace.
            Throw
        Finally
            If cmd.Connection.State <> ConnectionState.Closed Then
                cn.Close()
            End If
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return line
    End Function

    ''' <summary>
    ''' Reads every tblImporterShipmentLines row with this TVShipmentLineId, and each row read
    ''' replaces the previous result, so the last row wins. With no row, a new empty
    ''' ImporterShipmentLine is returned. A Nothing id is sent as DBNull, and `= NULL` matches no
    ''' rows under SQL Server's default null handling.
    ''' </summary>
    Public Function GetImporterShipmentLineByGlobalId(ByVal TVShipmentLineId As String) As JalriNo.BusinessEntities.ImporterShipmentLine
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim objImporterShipmentLine As New JalriNo.BusinessEntities.ImporterShipmentLine

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = " SELECT * FROM tblImporterShipmentLines WHERE TVShipmentLineId = @TVShipmentLineId"
        cmd.Parameters.AddWithValue("@TVShipmentLineId", If(CObj(TVShipmentLineId), DBNull.Value))

        Try
            dr = cmd.ExecuteReader
            While dr.Read
                objImporterShipmentLine = LoadImporterShipmentLine(dr)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' If ExecuteReader threw, dr was never assigned, so it is tested for Nothing before
            ' being closed.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return objImporterShipmentLine
    End Function
    ''' <summary>
    ''' Maps the reader's current row, so the caller must already have called Read. TVShipmentLineId
    ''' is turned into text first, so a DBNull there becomes an empty string.
    ''' </summary>
    Protected Function LoadImporterShipmentLine(ByVal DataReader As IDataReader) As JalriNo.BusinessEntities.ImporterShipmentLine
        Dim dbManagerCarrier As New DBManagerCarriers(ConnString)
        Dim line As New JalriNo.BusinessEntities.ImporterShipmentLine()
        line.Id = Cast(DataReader("ImporterShipmentLineId"), TypeCode.Int32, False)
        line.TVShipmentLineId = Cast(DataReader("TVShipmentLineId").ToString(), TypeCode.String, False)
        line.OrderLineId = Cast(DataReader("OrderLineId"), TypeCode.Int32, False)
        Return line
    End Function

    ''' <summary>
    ''' Its fields follow the Win32 DOC_INFO_1 print-spooler layout: document name, output file and
    ''' data type.
    ''' </summary>
    Private Structure DOC_INFO_1
        Public pDocName As String
        Public pOutputFile As String
        Public pDatatype As String
    End Structure

    ''' <summary>
    ''' Serializable search criteria for order shipments, on top of the SearchParam base. ShipmentId
    ''' and ShipmentType start at -1, so ShipmentType holds a value unless it is set to Nothing.
    ''' </summary>
    <Serializable()> _
    Public Class SearchOrderShipmentParam
        Inherits SearchParam

        Public SearchText As String
        Public CarrierId As Integer
        Public DateFrom As Date
        Public DateTo As Date
        Public PONumber As String
        Public Name As String

        Public ShipmentId As Integer = -1
        Public ShipmentType As Integer? = -1


    End Class

End Class
