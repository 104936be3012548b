' Links flower orders to shipments and turns order lines into one box row per box, reads flower
' and product order lines by order ids, and saves flower purchase standing orders with their
' lines, per-line day quantities and week days. SetFlowerOrderShipment opens one transaction and
' passes its command to the box helpers, so the order update and the box rows commit or roll back
' together. The line queries take an optional command, so callers inside a transaction can read on
' that command. ToIdList checks comma-separated id strings before they go into IN clauses.
' Standing order saves are routed by Id: -1 inserts, any other value updates.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.DataAccess

Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities

Imports JalriNo.Enums.Procurement

Imports System.Data.SqlClient


Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Purchase Orders"
    ''' <summary>
    ''' Action must be "Add" or "Remove". With any other value the SET clause is left empty,
    ''' execution throws, and the transaction is rolled back. The order row is chosen by POId, while
    ''' the box helpers select lines by FlowerOrderId, so the caller supplies both ids for the same
    ''' order.
    ''' </summary>
    Public Sub SetFlowerOrderShipment(ByVal POId As Integer, ByVal FlowerOrderId As Integer, ByVal FlowerOrderShipmentId As Integer, ByVal Action As String, ByVal CreatedBy As String, ByVal POType As Integer)
        Dim _conn As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim _comm As New System.Data.SqlClient.SqlCommand
        _conn.Open()
        ' The transaction starts before any statement runs, so a failure in the box step also
        ' undoes the shipment change on tblFlowerOrders.
        Dim _trans As SqlTransaction = _conn.BeginTransaction()
        _comm.Connection = _conn
        _comm.CommandType = CommandType.Text
        _comm.Transaction = _trans

        Try
            _comm.CommandText = "UPDATE tblFlowerOrders SET "
            If Action = "Remove" Then
                _comm.CommandText += " FlowerOrderShipmentId = NULL "
            ElseIf Action = "Add" Then
                _comm.CommandText += " FlowerOrderShipmentId = " + FormatSQLString(FlowerOrderShipmentId)
            End If
            _comm.CommandText += "WHERE POId = " + FormatSQLString(POId)
            _comm.ExecuteNonQuery()

            'boxes
            If Action = "Remove" Then
                ' The command passed here is bound to the transaction, so each box delete or
                ' insert runs inside it.
                RemovePurchaseOrderBoxes(FlowerOrderId, FlowerOrderShipmentId, POType, _comm)
            ElseIf Action = "Add" Then
                InsertPurchaseOrderBoxes(FlowerOrderId, FlowerOrderShipmentId, CreatedBy, POType, _comm)
            End If

            _trans.Commit()
        Catch ex As Exception
            ' Rollback undoes the order update and any box rows already written before the
            ' exception is raised again.
            _trans.Rollback()
            Throw ex
        Finally
            ' The Finally block closes and disposes the connection, command and transaction on
            ' both success and failure.
            _conn.Close()
            _conn.Dispose()
            _comm.Dispose()
            _trans.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Deletes, for every line of the order, the box rows tied to the given shipment. Box rows of
    ''' the same line on other shipments are kept. The line read does not pass Command, so it goes
    ''' through the base GetDataTable overload that has no command.
    ''' </summary>
    Public Sub RemovePurchaseOrderBoxes(ByVal FlowerOrderId As Integer, ByVal FlowerOrderShipmentId As Integer, ByVal POType As Integer, ByRef Command As Data.SqlClient.SqlCommand)
        Dim dtLines As New DataTable
        ' Flower orders read from the flower line view; every other POType reads from the product
        ' line view.
        If POType = POTypes.Flowers Then
            dtLines = GetFlowerOrderLinesDateTable(FlowerOrderId)
        Else
            dtLines = GetProductOrderLinesDataTable(FlowerOrderId)
        End If
        Dim POLineId As Integer
        Try
            For Each dr As DataRow In dtLines.Rows
                ' POLineId must not be DBNull here, because the conversion to Integer would throw
                ' and the caller would roll back.
                POLineId = dr("POLineId")
                Command.CommandText = " DELETE FROM tblPurchaseOrderBoxes WHERE POLineId = " + POLineId.ToString + " AND FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
                Command.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Writes one tblPurchaseOrderBoxes row per box on each line. For example, a line with Boxes =
    ''' 3 gets three rows that share its BoxCode, POLineId and shipment, each with its own id.
    ''' </summary>
    Public Sub InsertPurchaseOrderBoxes(ByVal FlowerOrderId As Integer, ByVal FlowerOrderShipmentId As Integer, ByVal CreatedBy As String, ByVal POType As Integer, ByRef Command As SqlClient.SqlCommand)
        Dim PurchaseOrderBoxId As Long
        Dim Boxes As Integer
        Dim dtLines As New DataTable
        Dim i As Integer = 1
        Dim POLineId As Integer
        Dim BoxCode As String
        Try
            If POType = POTypes.Flowers Then
                dtLines = GetFlowerOrderLinesDateTable(FlowerOrderId)
            Else
                dtLines = GetProductOrderLinesDataTable(FlowerOrderId)
            End If
            For Each dr As DataRow In dtLines.Rows
                ' When Boxes is DBNull, the variable keeps the previous line's value. The guard
                ' below still skips such lines, so they get no rows.
                If Not dr("Boxes") Is DBNull.Value Then Boxes = dr("Boxes")
                POLineId = dr("POLineId")
                BoxCode = dr("BoxCode").ToString
                i = 1
                If Not dr("Boxes") Is DBNull.Value Then
                    ' A Boxes value of zero or less makes this loop run zero times, so the line
                    ' gets no box rows.
                    For i = 1 To Boxes
                        ' A new id is taken for each box through the transaction's command before
                        ' its INSERT runs.
                        PurchaseOrderBoxId = MyBase.GetNextID("tblPurchaseOrderBoxes", "PurchaseOrderBoxId", Command)
                        ' DateCreated uses GETDATE(), so the time comes from the database server,
                        ' not from the client.
                        Command.CommandText = "INSERT INTO tblPurchaseOrderBoxes ( PurchaseOrderBoxId,BoxCode,FlowerOrderShipmentId,POLineId,DateCreated,CreatedBy) VALUES (" + FormatSQLString(PurchaseOrderBoxId) + ", " + FormatSQLString(BoxCode) + ", " + FormatSQLString(FlowerOrderShipmentId) + ", " + FormatSQLString(POLineId) + ", " + "GETDATE(), " + FormatSQLString(CreatedBy) + ")"
                        Command.ExecuteNonQuery()
                    Next
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' PONumbers is a comma-separated list matched against POId. ToIdList checks and normalises it
    ''' before it goes into the IN clause.
    ''' </summary>
    Public Function GetMultipleFlowerOrderLinesDateTable(ByVal PONumbers As String, Optional ByRef ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable
        Dim sql As String = "SELECT * FROM qryFlowerOrderLines WHERE POId IN (" + ToIdList(PONumbers) + ")"
        ' Without a context command, the base overload with no command is used. With one, the read
        ' runs on the caller's command and transaction.
        If ContextCommand Is Nothing Then
            Return MyBase.GetDataTable(sql)
        Else
            Return MyBase.GetDataTable(sql, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' Product-line counterpart of the query above, with the same id list handling and the same
    ''' command choice.
    ''' </summary>
    Public Function GetMultipleProductOrderLinesDateTable(ByVal PONumbers As String, Optional ByRef ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable
        Dim sql As String = "SELECT * FROM qryProductOrderLines WHERE POId IN (" + ToIdList(PONumbers) + ")"
        If ContextCommand Is Nothing Then
            Return MyBase.GetDataTable(sql)
        Else
            Return MyBase.GetDataTable(sql, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' The integer id goes straight into the statement through ToString, so no quoting is needed.
    ''' </summary>
    Public Function GetFlowerOrderLinesDateTable(ByVal FlowerOrderId As Integer, Optional ByRef ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable
        Dim sql As String = "SELECT * FROM qryFlowerOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString
        If ContextCommand Is Nothing Then
            Return MyBase.GetDataTable(sql)
        Else
            Return MyBase.GetDataTable(sql, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' Product lines are filtered by FlowerOrderId as well, so flower and product orders share one
    ''' id space here.
    ''' </summary>
    Public Function GetProductOrderLinesDataTable(ByVal FlowerOrderId As Integer, Optional ByRef ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable
        Dim sql As String = "SELECT * FROM qryProductOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString
        If ContextCommand Is Nothing Then
            Return MyBase.GetDataTable(sql)
        Else
            Return MyBase.GetDataTable(sql, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' FullBoxes is Boxes divided by FullEquivalent, rounded to decimal(28,3). For example, 5 boxes
    ''' with FullEquivalent 2 gives 2.500. When FullEquivalent is 0, or the left join finds no box,
    ''' the result is NULL.
    ''' </summary>
    Public Function GetProductOrderLinesByFlowerOrderIds(ByVal FlowerOrderIds As String, ByRef Command As SqlClient.SqlCommand) As DataTable
        Dim sql As String = " SELECT tblProductOrderLines.POLineId, tblProductOrderLines.FlowerOrderId, tblProductOrderLines.BoxCode, dbo.tblProductOrderLines.Boxes, "
        sql += " tblBoxes.FullEquivalent, CONVERT(decimal(28, 3), CASE WHEN tblBoxes.FullEquivalent > 0 THEN CONVERT(float, "
        sql += " tblProductOrderLines.Boxes) / CONVERT(float, tblBoxes.FullEquivalent) ELSE NULL END) AS FullBoxes "
        sql += " FROM tblProductOrderLines LEFT OUTER JOIN tblBoxes ON tblProductOrderLines.BoxCode = tblBoxes.BoxCode"
        sql = sql + " WHERE FlowerOrderId IN (" + ToIdList(FlowerOrderIds) + ")"
        sql += " ORDER BY FlowerOrderId ASC "
        Return MyBase.GetDataTable(sql, Command)
    End Function
    ''' <summary>
    ''' Returns the same columns and ordering as the product version, so callers can handle both
    ''' tables the same way.
    ''' </summary>
    Public Function GetFlowerOrderLinesByFlowerOrderIds(ByVal FlowerOrderIds As String, ByRef Command As SqlClient.SqlCommand) As DataTable
        Dim sql As String = " SELECT tblFlowerOrderLines.POLineId, tblFlowerOrderLines.FlowerOrderId, tblFlowerOrderLines.BoxCode, dbo.tblFlowerOrderLines.Boxes, "
        sql += " tblBoxes.FullEquivalent, CONVERT(decimal(28, 3), CASE WHEN tblBoxes.FullEquivalent > 0 THEN CONVERT(float, "
        sql += " tblFlowerOrderLines.Boxes) / CONVERT(float, tblBoxes.FullEquivalent) ELSE NULL END) AS FullBoxes "
        sql += " FROM tblFlowerOrderLines LEFT OUTER JOIN tblBoxes ON tblFlowerOrderLines.BoxCode = tblBoxes.BoxCode"
        sql = sql + " WHERE FlowerOrderId IN (" + ToIdList(FlowerOrderIds) + ")"
        sql += " ORDER BY FlowerOrderId ASC "
        Return MyBase.GetDataTable(sql, Command)
    End Function
    ''' <summary>
    ''' Reads flower and product lines together from one view, with the same column names as the two
    ''' single-table queries.
    ''' </summary>
    Public Function GetProductAndFlowerOrderLinesByFlowerOrderIds(ByVal FlowerOrderIds As String, ByRef Command As SqlClient.SqlCommand) As DataTable
        Dim sql As String = "SELECT  POLineId, FlowerOrderId, BoxCode, Boxes, FullEquivalent, FullBoxes"
        sql += " FROM qryFlowerOrderProductAndFlowerOrderLines"
        sql = sql + " WHERE FlowerOrderId IN (" + ToIdList(FlowerOrderIds) + ")"
        sql += " ORDER BY FlowerOrderId"
        Return MyBase.GetDataTable(sql, Command)
    End Function
    ''' <summary>
    ''' Splits on commas, trims each part, parses it as a Long with the invariant culture and joins
    ''' the parsed values again. For example, " 12, 7" becomes "12,7" and "+5" becomes "5". An empty
    ''' string, an empty part such as a trailing comma, or any non-numeric part throws
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function ToIdList(ByVal Ids As String) As String
        Dim values As New List(Of String)
        For Each part As String In Ids.Split(","c)
            Dim value As Long
            If Not Long.TryParse(part.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, value) Then
                Throw New ArgumentException("Invalid id list.")
            End If
            values.Add(value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", values)
    End Function
    ''' <summary>
    ''' Deletes only the shipment row, outside any transaction. Clearing the orders that point to it
    ''' is a separate call, DeleteFlowerOrderShipmentInFlowerOrders, on its own connection.
    ''' </summary>
    Public Sub DeleteFlowerOrderShipment(ByVal FlowerOrderShipmentId As Integer)
        Dim _conn As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim _comm As New System.Data.SqlClient.SqlCommand
        _conn.Open()
        _comm.Connection = _conn
        Try
            _comm.CommandText = "DELETE tblFlowerOrderShipments WHERE FlowerOrderShipmentId = " + FormatSQLString(FlowerOrderShipmentId)
            _comm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            _conn.Close()
            _conn.Dispose()
            _comm.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Clears the shipment reference on every order that holds this shipment id. Box rows in
    ''' tblPurchaseOrderBoxes are not touched.
    ''' </summary>
    Public Sub DeleteFlowerOrderShipmentInFlowerOrders(ByVal FlowerOrderShipmentId As Integer)
        Dim _conn As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim _comm As New System.Data.SqlClient.SqlCommand
        _conn.Open()
        _comm.Connection = _conn
        Try
            _comm.CommandText = "UPDATE tblFlowerOrders SET FlowerOrderShipmentId = NULL WHERE FlowerOrderShipmentId = " + FormatSQLString(FlowerOrderShipmentId)
            _comm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            _conn.Close()
            _conn.Dispose()
            _comm.Dispose()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Id -1 marks a new standing order. The insert path returns Nothing on failure instead of
    ''' throwing.
    ''' </summary>
    Public Function SaveFlowerPurchaseStandingOrder(ByVal FlowerPurchaseStandingOrder As FlowerPurchaseStandingOrder) As FlowerPurchaseStandingOrder
        Dim result As FlowerPurchaseStandingOrder
        If Not FlowerPurchaseStandingOrder.Id = -1 Then
            result = UpdateFlowerPurchaseStandingOrder(FlowerPurchaseStandingOrder)
        Else
            result = InsertFlowerPurchaseStandingOrder(FlowerPurchaseStandingOrder)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Replaces the week days by deleting all existing rows and then inserting one per entry, so an
    ''' empty list leaves the order with no week days. It runs on the caller's command, so it joins
    ''' that command's transaction.
    ''' </summary>
    Private Sub SaveFlowerPurchaseStandingOrdersAndWeekDays(ByVal FlowerPurchaseStandingOrderId As Integer, ByVal Days As List(Of Integer), ByVal Command As SqlClient.SqlCommand)
        Command.CommandText = "DELETE FROM tblFlowerPurchaseStandingOrdersAndWeekDays WHERE FlowerPurchaseStandingOrderId = " + FlowerPurchaseStandingOrderId.ToString
        Command.ExecuteNonQuery()
        For Each WeekDayValue As DayOfWeek In Days
            Command.CommandText = "INSERT INTO tblFlowerPurchaseStandingOrdersAndWeekDays (FlowerPurchaseStandingOrderId, WeekDay)  VALUES (" + FlowerPurchaseStandingOrderId.ToString + "," + FormatSQLString(WeekDayValue) + ")"
            Command.ExecuteNonQuery()
        Next
    End Sub
    ''' <summary>
    ''' Works on the DeepClone result: the new id and line ids are set on the clone, and after
    ''' commit the clone is replaced by a fresh read. Any exception is swallowed, and the result is
    ''' Nothing.
    ''' </summary>
    Private Function InsertFlowerPurchaseStandingOrder(ByVal FlowerPurchaseStandingOrder As FlowerPurchaseStandingOrder) As FlowerPurchaseStandingOrder
        Dim _settings As New DBManagerSettings(Me.ConnString)
        Dim drSettings As DataRow
        Dim _conn As New System.Data.SqlClient.SqlConnection(Me.ConnString)
        Dim _comm As New System.Data.SqlClient.SqlCommand
        Dim _trans As SqlTransaction = Nothing
        Dim t As New FlowerPurchaseStandingOrder
        t = CType(FlowerPurchaseStandingOrder.DeepClone(), FlowerPurchaseStandingOrder)
        ' The header id is taken before the connection and transaction open, through the overload
        ' that takes no command.
        Dim NewId As Integer = MyBase.GetNextID("tblFlowerPurchaseStandingOrders", "FlowerPurchaseStandingOrderId")
        t.Id = NewId
        drSettings = _settings.GetProcurementSettings()
        Dim sql As String
        Dim dr As FlowerPurchaseStandingOrderLine

        Try
            _conn.Open()
            _trans = _conn.BeginTransaction()
            _comm.Connection = _conn
            _comm.CommandType = CommandType.Text
            _comm.Transaction = _trans

            sql = "INSERT INTO tblFlowerPurchaseStandingOrders (FlowerPurchaseStandingOrderId, VendorId"
            sql += ", Reference, POType, StartDate, EndDate, IsActive, Comments, DateCreated,  CreatedBy"
            sql += ") VALUES ("
            sql = sql + t.Id.ToString + ","
            sql += FormatSQLString(t.VendorId) + ","
            sql += FormatSQLString(t.Reference) + ","
            sql += FormatSQLString(t.POType) + ","
            ' Dates are written as yyyyMMdd with midnight in the invariant culture, so the time of
            ' day is dropped and the server reads the date the same way whatever the client
            ' culture.
            sql += FormatSQLString(t.StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00") + ","
            ' An EndDate on the same calendar day as GetDateNullValue is stored as NULL. Only the
            ' date parts are compared.
            If t.EndDate.ToString("MM/dd/yyyy") <> GetDateNullValue().ToString("MM/dd/yyyy") Then
                sql += FormatSQLString(t.EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00") + ","
            Else
                sql += "NULL,"
            End If
            ' New standing orders are always inserted with IsActive set to 1.
            sql += "1,"
            sql += FormatSQLString(t.Comments) + ","
            sql += "GETDATE(),"
            sql += FormatSQLString(t.CreatedBy)
            sql += ")"
            _comm.CommandText = sql
            _comm.ExecuteNonQuery()

            For Each dr In t.Lines
                sql = "INSERT INTO tblFlowerPurchaseStandingOrderLines "
                sql += "(FlowerPurchaseStandingOrderId, TypeId, GradeId, ColorId, VarietyId"
                sql += ", BoxCode, Pack, CostUnit, CostPerUnit, Stems, Boxes, SaleStandingOrderId, CustomerId) VALUES ("
                sql += t.Id.ToString
                sql += "," + FormatSQLString(dr.Flower.Type.Id)
                sql += "," + FormatSQLString(dr.Flower.Grade.Id)
                sql += "," + FormatSQLString(dr.Flower.Color.Id)
                sql += "," + FormatSQLString(dr.Flower.Variety.Id)
                sql += "," + FormatSQLString(dr.BoxCode)
                sql += "," + FormatSQLString(dr.Pack)
                sql += "," + FormatSQLString(dr.CostUnit)
                sql += "," + FormatSQLString(dr.CostPerUnit)
                sql += "," + FormatSQLString(dr.Stems)
                ' Boxes starts at 0 and is replaced after the per-day rows are written.
                sql += ",0"
                ' A value of -1 for SaleStandingOrderId or CustomerId means no link and is stored
                ' as NULL.
                If Not dr.SaleStandingOrderId = -1 Then
                    sql += "," + FormatSQLString(dr.SaleStandingOrderId)
                Else
                    sql += ",NULL"
                End If
                If Not dr.CustomerId = -1 Then
                    sql += "," + FormatSQLString(dr.CustomerId)
                Else
                    sql += ",NULL"
                End If
                sql += ")"
                _comm.CommandText = sql
                _comm.ExecuteNonQuery()
                ' Line ids come from the table's identity: @@IDENTITY is read right after the
                ' insert on the same connection, unlike the header, whose id comes from GetNextID.
                _comm.CommandText = "SELECT  @@IDENTITY"
                dr.Id = _comm.ExecuteScalar()

                For Each lineDay As PurchaseStandingOrderLineDay In dr.Days
                    ' Writes one row per day with its own box count, keyed by the line id just
                    ' read.
                    sql = "INSERT INTO tblFlowerPurchaseStandingOrderLinesAndDays (PurchaseStandingOrderLineId, [DayOfWeek], Boxes) VALUES(" + dr.Id.ToString + "," + lineDay.DayOfWeek.ToString + "," + lineDay.Boxes.ToString + ")"
                    _comm.CommandText = sql
                    _comm.ExecuteNonQuery()
                Next

                ' Sets the line total to the sum of its day rows. For example, days with 2 and 3
                ' boxes give Boxes = 5. A line with no day rows gets NULL from SUM.
                sql = "UPDATE tblFlowerPurchaseStandingOrderLines SET Boxes =  (SELECT SUM(Boxes) FROM tblFlowerPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " + dr.Id.ToString + ") WHERE PurchaseStandingOrderLineId = " + dr.Id.ToString
                _comm.CommandText = sql
                _comm.ExecuteNonQuery()
            Next dr
            ' Week days are saved on the same command, so they commit or roll back with the header
            ' and the lines.
            SaveFlowerPurchaseStandingOrdersAndWeekDays(t.Id, t.Days, _comm)

            _trans.Commit()

            ' Re-reads the saved order after commit, so the result holds the stored values,
            ' including the computed Boxes totals.
            t = GetFlowerPurchaseStandingOrder(t.Id)
        Catch ex As Exception
            t = Nothing
            ' _trans is still Nothing when Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If _trans IsNot Nothing Then _trans.Rollback()
        Finally
            _conn.Close()
            If _trans IsNot Nothing Then _trans.Dispose()
            _comm.Dispose()
            _conn.Dispose()
        End Try

        Return t
    End Function
End Class
