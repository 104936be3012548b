' Reads and writes the lines that attach purchase-order lines to flower order shipments, and the
' inventory items created from them. A shipment line is keyed by shipment, POLineId and POTypeId,
' because flower lines (tblFlowerOrderLines) and product lines (tblProductOrderLines) share
' tblFlowerOrderShipmentLines. Methods that take a SqlCommand run on the caller's connection and
' any transaction on it, overwrite its CommandText, and leave closing to the caller. The other
' methods open their own connection and close it in Finally. A shipment line is inserted with NULL
' sequence numbers, and UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumber fills them later.
' SaveInventoryItem assigns the ids that SavePurchaseOrderIventoryItem then links.
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region " Boxes do LineId na Order " 'Representa a reserva na farm order

    ''' <summary>
    ''' Reads the precomputed BoxesInPO column of the qryFarmOrderLines view for one farm LineId. It
    ''' opens and disposes its own connection, so it never joins a caller's transaction.
    ''' </summary>
    Public Function GetBoxesAssignInFarmOrder(ByVal LineId As Integer) As Integer?

        '1) Create and open sql conection
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        conn.Open()
        cmd.Connection = conn

        Try
            Dim SQLQuery As String = ""

            ' LineId is an Integer, so its ToString can only put digits and an optional minus sign
            ' into the query text.
            SQLQuery = " SELECT BoxesInPO FROM qryFarmOrderLines WHERE LineId = " + LineId.ToString
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLQuery
            ' A missing row or a NULL BoxesInPO returns 0. So this never returns Nothing
            ' despite the nullable return type. The
            ' connection is opened before the Try, so a failure to open still throws to the
            ' caller.
            Dim BoxesInPO As Object = cmd.ExecuteScalar
            If BoxesInPO Is Nothing OrElse BoxesInPO Is DBNull.Value Then Return 0
            ' Integer.Parse gets the scalar converted to text by late binding, so a value with a
            ' fraction, such as "2.5", throws instead of being rounded.
            Return Integer.Parse(BoxesInPO)
        Catch ex As Exception
            ' Any failure from the query or the parse is passed to the caller, and Finally still
            ' disposes the connection and command.
            Throw ex
        Finally
            '5) Close and Release objects
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

#End Region

#Region " Boxes do LineId na PO " 'Representa a reserva na purchase order

    ''' <summary>
    ''' Adds up the Boxes of every product order line whose farm sub-line belongs to the given farm
    ''' LineId. Its own connection is opened and disposed here.
    ''' </summary>
    Public Function GetBoxesAssignInPO(ByVal LineId As Integer) As Integer?

        '1) Create and open sql conection
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        conn.Open()
        cmd.Connection = conn

        Try
            Dim SQLQuery As String = ""

            SQLQuery = " SELECT SUM(tblProductOrderLines.Boxes) AS BoxesInPO"
            SQLQuery += " FROM tblFlowerOrders INNER JOIN"
            SQLQuery += " tblProductOrderLines ON tblFlowerOrders.FlowerOrderId = tblProductOrderLines.FlowerOrderId INNER JOIN"
            ' The inner join to tblFarmLines through FarmSubLineId is what ties product order
            ' lines to the farm LineId used in the WHERE clause. Product lines with no farm
            ' sub-line never count.
            SQLQuery += " tblFarmLines ON tblProductOrderLines.FarmSubLineId = tblFarmLines.SubLineId LEFT OUTER JOIN"
            SQLQuery += " tblFlowerPurchaseStandingOrders ON "
            SQLQuery += " tblFlowerOrders.FlowerPurchaseStandingOrderId = tblFlowerPurchaseStandingOrders.FlowerPurchaseStandingOrderId LEFT OUTER JOIN"
            SQLQuery += " tblFlowerOrderShipmentLines ON tblProductOrderLines.POLineId = tblFlowerOrderShipmentLines.POLineId "

            ' The filter is on the farm line, not on a flower order, so lines from every flower
            ' order that use this farm line are summed together.
            SQLQuery += " WHERE tblFarmLines.LineId = " + LineId.ToString
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLQuery
            ' SUM over no matching rows gives NULL, which comes back as 0.
            Dim BoxesInPO As Object = cmd.ExecuteScalar
            If BoxesInPO Is Nothing OrElse BoxesInPO Is DBNull.Value Then Return 0
            Return Integer.Parse(BoxesInPO)
        Catch ex As Exception
            Throw ex
        Finally
            '5) Close and Release objects
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

#End Region

#Region " Flower Order Shipment Lines"

#Region " Methods "

    ''' <summary>
    ''' Inserts one shipment line for a PO line. When ContextCommand is given, the insert runs on
    ''' that command's connection and transaction. The caller then owns it, and its CommandType is
    ''' left as the caller set it.
    ''' </summary>
    Public Sub SaveFlowerOrderShipmentLines(ByVal FlowerOrderShipmentId As Integer, ByVal POLineId As Integer, ByVal POType As Integer, ByVal Boxes As Integer, ByVal FullBoxes As Decimal, Optional ContextCommand As SqlClient.SqlCommand = Nothing)

        Dim _Conn As SqlConnection = Nothing
        Dim _Comm As SqlCommand

        ' The choice made here decides who disposes. Finally below closes and disposes only the
        ' objects created in the Else branch.
        If ContextCommand IsNot Nothing Then
            _Comm = ContextCommand
        Else
            '1) Create and open sql conection
            _Conn = New SqlConnection(ConnString)
            _Comm = New SqlCommand
            _Conn.Open()
            _Comm.Connection = _Conn
            _Comm.CommandType = CommandType.Text
        End If

        Try
            '2) Create the sql command
            Dim SQLQuery As String = ""

            SQLQuery = "INSERT INTO tblFlowerOrderShipmentLines (FlowerOrderShipmentId, POLineId, POTypeId, Boxes, FullBoxes, DateCreated, StartSequenceNumber"
            SQLQuery += ", EndSequenceNumber, Reference "
            SQLQuery += ") VALUES ("
            SQLQuery += DBManagerProcurement.FormatSQLString(FlowerOrderShipmentId) + ","
            SQLQuery += DBManagerProcurement.FormatSQLString(POLineId) + ","
            SQLQuery += DBManagerProcurement.FormatSQLString(POType) + ","
            SQLQuery += DBManagerProcurement.FormatSQLString(Boxes) + ","
            ' FullBoxes is written with the invariant culture so the decimal separator is always a
            ' period. For example, 2.5 becomes "2.5", not "2,5", which the server would read as
            ' two values and so miscount the columns.
            SQLQuery += FullBoxes.ToString(System.Globalization.CultureInfo.InvariantCulture) + ","
            ' DateCreated comes from the database server clock, not the application machine.
            SQLQuery += "GETDATE()" + ","
            ' Start and end sequence numbers begin as NULL and are set later by
            ' UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumber. The Reference column also
            ' starts as NULL.
            SQLQuery += "NULL" + ","
            SQLQuery += "NULL" + ","
            SQLQuery += "NULL" + ")"

            '3) Set the sql command
            _Comm.CommandText = SQLQuery
            '4) Execute the query
            _Comm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                '5) Close and Release objects
                _Conn.Close()
                _Comm.Dispose()
                _Conn.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Returns the highest EndSequenceNumber recorded on the shipment's lines, or Nothing. It runs
    ''' both queries on the caller's command, so it sees uncommitted rows from the caller's
    ''' transaction.
    ''' </summary>
    Public Function GetMaxEndSequenceNumberByShipment(ByVal FlowerOrderShipmentId As Integer, ByRef Command As SqlClient.SqlCommand) As Integer?

        'objecto de retorno
        Dim iEndSequenceNumber As Integer?

        Dim SQLQuery As String = ""
        Dim count As Integer = 0

        ' The count query runs outside the Try. Its result reaches the Integer count through
        ' late-bound conversion.
        SQLQuery = " SELECT COUNT(*) AS CountFlowerOrderShipments FROM tblFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
        Command.CommandText = SQLQuery
        count = Command.ExecuteScalar

        Try

            ' When the shipment has no lines, the MAX query is skipped and the result is left as
            ' Nothing.
            If count > 0 Then
                SQLQuery = " SELECT MAX(EndSequenceNumber) AS MaxEndSequenceNumber FROM tblFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
                Command.CommandText = SQLQuery
                ' If every line still has a NULL EndSequenceNumber, MAX returns NULL and the
                ' result stays Nothing, the same as when there are no lines at all.
                Dim MaxEndSequenceNumber As Object = Command.ExecuteScalar
                If MaxEndSequenceNumber IsNot Nothing AndAlso MaxEndSequenceNumber IsNot DBNull.Value Then
                    iEndSequenceNumber = CInt(MaxEndSequenceNumber)
                End If
            End If

            Return iEndSequenceNumber

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lists each shipment that holds at least one line of the given order and PO type. For
    ''' example, lines of order 10 in shipments 3, 3 and 7 give {3, 7}. There is no ORDER BY, so the
    ''' list order is whatever the server returns.
    ''' </summary>
    Public Function GetFlowerOrderShipmentIdsByFlowerOrder(ByVal FlowerOrderId As Integer, ByVal POType As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As List(Of Integer)

        'objecto de retorno
        Dim Result As New List(Of Integer)
        Dim SQLQuery As String
        Dim DT As New DataTable

        ' POType decides which order-line table supplies the POLineIds. POTypeId in the outer
        ' filter keeps flower and product lines with the same number apart.
        If POType = POTypes.Flowers Then
            SQLQuery = " SELECT DISTINCT(FlowerOrderShipmentId) AS FlowerOrderShipmentId FROM tblFlowerOrderShipmentLines WHERE POTypeId = " + POType.ToString + " AND POLineId IN (SELECT POLINEID FROM tblFlowerOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString + ")"
        Else
            SQLQuery = " SELECT DISTINCT(FlowerOrderShipmentId) AS FlowerOrderShipmentId FROM tblFlowerOrderShipmentLines WHERE POTypeId = " + POType.ToString + " AND POLineId IN (SELECT POLINEID FROM tblProductOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString + ")"
        End If

        If ContextCommand IsNot Nothing Then
            ' With a context command the read joins the caller's connection and transaction.
            ' Otherwise the base class runs it on its own.
            DT = MyBase.GetDataTable(SQLQuery, ContextCommand)
        Else
            DT = MyBase.GetDataTable(SQLQuery)
        End If

        ' With no rows the loop is skipped and an empty list is returned, never Nothing.
        If DT.Rows.Count > 0 Then
            For Each R As DataRow In DT.Rows
                ' The cell is converted to Integer by late binding when added, so a NULL
                ' FlowerOrderShipmentId would throw here.
                Result.Add(R("FlowerOrderShipmentId"))
            Next
        End If

        Return Result

    End Function
    ''' <summary>
    ''' Deletes the shipment lines that link one order's PO lines of the given type to one shipment.
    ''' Lines of the same order in other shipments are kept. It uses its own connection, so it can't
    ''' join a caller's transaction.
    ''' </summary>
    Public Sub RemovePOFromFlowerOrderShipment(ByVal FlowerOrderId As Integer, ByVal FlowerOrderShipmentId As Integer, ByVal POType As Integer)
        Dim _Conn As New SqlConnection(ConnString)
        Dim _Comm As New SqlCommand

        '1) Create and open sql conection
        _Conn.Open()
        _Comm.Connection = _Conn
        Try
            '2) Create the sql command
            Dim SQLQuery As String = ""
            ' As in GetFlowerOrderShipmentIdsByFlowerOrder, POType only picks the order-line table
            ' that the POLineIds come from.
            If POType = POTypes.Flowers Then
                SQLQuery = " DELETE FROM tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblFlowerOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString + ")"
                SQLQuery += " AND FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
            Else
                SQLQuery = " DELETE FROM tblFlowerOrderShipmentLines WHERE POLineId IN (SELECT POLineId FROM tblProductOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString + ")"
                SQLQuery += " AND FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
            End If


            '3) Set the sql command
            _Comm.CommandType = CommandType.Text
            _Comm.CommandText = SQLQuery


            '4) Execute the query
            _Comm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            '5) Close and Release objects
            _Conn.Close()
            _Conn.Dispose()
            _Comm.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the caller's command and transaction and leaves its CommandType as the caller set
    ''' it. For a new SqlCommand that is Text.
    ''' </summary>
    Public Function GetFlowerOrderShipmentIdByPOLineId(ByVal POLineId As Integer, ByVal POType As Integer, ByRef Command As SqlClient.SqlCommand) As Integer?

        'objecto de retorno
        Dim iFlowerOrderShipmentId As Integer?

        Dim SQLQuery As String = ""

        ' PO line and type together identify the shipment line. The shipment id is the only column
        ' read.
        SQLQuery = " SELECT FlowerOrderShipmentId FROM tblFlowerOrderShipmentLines WHERE POLineId = " + POLineId.ToString
        SQLQuery += " AND POTypeId = " + POType.ToString
        Command.CommandText = SQLQuery

        Try
            ' CInt(Nothing) is 0 in VB, so a PO line with no shipment returns 0, not Nothing.
            ' A failed query or a NULL FlowerOrderShipmentId throws to the caller.
            ' If several rows match, the first one the server returns wins.
            iFlowerOrderShipmentId = CInt(Command.ExecuteScalar)
            Return iFlowerOrderShipmentId
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as the overload above, but on its own connection. The return type is a plain
    ''' Integer, so "no shipment" and shipment 0 cannot be told apart.
    ''' </summary>
    Public Function GetFlowerOrderShipmentIdByPOLineId(ByVal POLineId As Integer, ByVal POType As Integer) As Integer

        Dim _Conn As New SqlConnection(ConnString)
        Dim _Comm As New SqlCommand

        '1) Create and open sql conection
        _Conn.Open()
        ' CommandType is not set here; a new SqlCommand defaults to Text, which this query needs.
        _Comm.Connection = _Conn
        Try
            '2) Create the sql command
            Dim SQLQuery As String = ""

            SQLQuery = " SELECT FlowerOrderShipmentId FROM tblFlowerOrderShipmentLines WHERE POLineId = " + POLineId.ToString
            SQLQuery += " AND POTypeId = " + POType.ToString

            '3) Set the sql command
            _Comm.CommandText = SQLQuery

            ' The object is converted implicitly to Integer, so a missing row gives 0.
            Return _Comm.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            '5) Close and Release objects
            _Conn.Close()
            _Conn.Dispose()
            _Comm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the box counts of the single shipment line identified by shipment, PO line and PO
    ''' type. If no row matches, nothing changes and no error is raised.
    ''' </summary>
    Public Sub UpdateFlowerOrderShipmentLinesBoxes(ByVal FlowerOrderShipmentId As Integer, ByVal POLineId As Integer, ByVal POTypeId As Integer, ByVal Boxes As Integer, ByVal FullBoxes As Decimal, ByRef Command As SqlClient.SqlCommand)

        '2) Create the sql command
        Dim SQLQuery As String = " UPDATE tblFlowerOrderShipmentLines SET "
        SQLQuery += " Boxes = " + Boxes.ToString
        ' FullBoxes is formatted by FormatSQLString here, while SaveFlowerOrderShipmentLines
        ' formats it with the invariant culture.
        SQLQuery += ", FullBoxes = " + DBManagerProcurement.FormatSQLString(FullBoxes)
        SQLQuery += " WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND POLineId = " + POLineId.ToString + " AND POTypeId = " + POTypeId.ToString
        '3) Set the sql command
        Command.CommandText = SQLQuery

        Try
            '4) Execute the query
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Reads the shipment's purchase orders from the qryFlowerOrderShipmentPurchaseOrders view,
    ''' sorted by Vendor. There is no context-command overload, so the read never sees uncommitted
    ''' changes made on a caller's transaction.
    ''' </summary>
    Public Function GetFlowerOrderShipmentPurchaseOrdersDataTable(ByVal FlowerOrderShipmentId As Integer) As DataTable

        '2) Create the sql command
        Dim SQLQuery As String = " SELECT *  FROM qryFlowerOrderShipmentPurchaseOrders " +
                                 " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString & " ORDER BY Vendor, FlowerOrderShipmentId ASC "

        '3) Execute the query and return the datatable
        Return MyBase.GetDataTable(SQLQuery)
    End Function
    ''' <summary>
    ''' Returns every column of the qryFlowerOrderShipmentLines view for one shipment. All rows
    ''' share the filtered FlowerOrderShipmentId, so the ORDER BY does not fix the order of rows
    ''' within the shipment.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable

        '2) Create the sql command
        Dim SQLQuery As String = " SELECT *  FROM qryFlowerOrderShipmentLines " +
                                 " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString & " ORDER BY FlowerOrderShipmentId ASC "

        ' A context command makes the read part of the caller's transaction. Without one, the base
        ' class runs it on its own.
        If ContextCommand Is Nothing Then
            '3) Execute the query and return the datatable
            Return MyBase.GetDataTable(SQLQuery)
        Else
            Return MyBase.GetDataTable(SQLQuery, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' Same filter as GetFlowerOrderShipmentLinesDataTable, but returns only the named view
    ''' columns. Callers get a fixed column set even if the view gains columns.
    ''' </summary>
    Public Function GetSpecificFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable
        '2) Create the sql command
        Dim SQLQuery As String = " SELECT Vendor, FlowerOrderShipmentId, Boxes, FullBoxes, Amount, TotalStems, TotalBunches, POTypeiD, CityId, PoType, PurchaseOrderId, AWBNumber, PoTypeId, VendorId, POId, POReference, PODueDate, ClosedBy, DateLabelsPrinted " +
                                 "  FROM qryFlowerOrderShipmentLines " +
                                 " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString & " ORDER BY FlowerOrderShipmentId ASC "

        If ContextCommand Is Nothing Then
            '3) Execute the query and return the datatable
            Return MyBase.GetDataTable(SQLQuery)
        Else
            Return MyBase.GetDataTable(SQLQuery, ContextCommand)
        End If

    End Function
    ''' <summary>
    ''' Reads the base table instead of the view, so the joined columns such as Vendor are absent.
    ''' Lines whose Boxes is 0 or below are left out, for example after
    ''' UpdateFlowerOrderShipmentLinesBoxes sets them to 0.
    ''' </summary>
    Public Function GetThinFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable

        '2) Create the sql command
        Dim SQLQuery As String = " SELECT *  FROM tblFlowerOrderShipmentLines " +
                                 " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString & " AND Boxes > 0 " +
                                 " ORDER BY FlowerOrderShipmentId ASC "

        If ContextCommand Is Nothing Then
            '3) Execute the query and return the datatable
            Return MyBase.GetDataTable(SQLQuery)
        Else
            Return MyBase.GetDataTable(SQLQuery, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' Narrows to one PO line within a shipment. There is no POTypeId filter, so a flower line and
    ''' a product line with the same POLineId would both be returned.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentId As Integer, ByVal POLineId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable

        '2) Create the sql command
        Dim SQLQuery As String = " SELECT *  FROM qryFlowerOrderShipmentLines " +
                                 " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString & " AND POLineId = " & POLineId.ToString

        If ContextCommand Is Nothing Then
            '3) Execute the query and return the datatable
            Return MyBase.GetDataTable(SQLQuery)
        Else
            Return MyBase.GetDataTable(SQLQuery, ContextCommand)
        End If
    End Function
    ''' <summary>
    ''' Inserts the record that links an inventory item to a PO line and, when known, a shipment
    ''' line. The id comes from GetNextID on the same command, so it is taken inside the caller's
    ''' transaction.
    ''' </summary>
    Public Sub SavePurchaseOrderIventoryItem(ByVal PurchaseOrderInventoryItem As PurchaseOrderInventoryItem, ByRef Command As SqlClient.SqlCommand)
        Dim SQLQuery As String
        '1) Create the SQL insert statement
        Dim PurchaseOrderInventoryItemId As Integer = GetNextID("tblPurchaseOrderInventoryItems", "PurchaseOrderInventoryItemId", Command)

        SQLQuery = "INSERT INTO tblPurchaseOrderInventoryItems (PurchaseOrderInventoryItemId, InventoryItemId, POTypeId, POLineId, FlowerOrderShipmentLineId "
        SQLQuery += ", Rack, DateCreated "
        SQLQuery += ") VALUES ("
        SQLQuery += FormatSQLString(PurchaseOrderInventoryItemId) + ","
        SQLQuery += FormatSQLString(PurchaseOrderInventoryItem.InventoryItemId) + ","
        SQLQuery += FormatSQLString(PurchaseOrderInventoryItem.POTypeId) + ","
        SQLQuery += FormatSQLString(PurchaseOrderInventoryItem.POLineId) + ","
        ' The value -1 for FlowerOrderShipmentLineId means there is no shipment line, and NULL is
        ' stored.
        If PurchaseOrderInventoryItem.FlowerOrderShipmentLineId <> -1 Then
            SQLQuery += FormatSQLString(PurchaseOrderInventoryItem.FlowerOrderShipmentLineId) + ","
        Else
            SQLQuery += "NULL" + ","
        End If
        ' Rack is always stored as NULL by this method.
        SQLQuery += "NULL" + ","
        '2) Create the sql command
        SQLQuery += "GETDATE())"
        '3) Set the sql command
        Command.CommandText = SQLQuery

        Try
            '4) Execute the query
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Does the same insert as SavePurchaseOrderIventoryItem but with parameters, and also stores
    ''' VendorId. DateCreated here comes from the application clock through DateTime.Now, not from
    ''' the server's GETDATE.
    ''' </summary>
    Public Sub SavePurchaseOrderIventoryItemPlattform(ByVal PurchaseOrderInventoryItem As PurchaseOrderInventoryItem, ByVal VendorId As Integer, ByRef Command As SqlClient.SqlCommand)
        Dim SQLQuery As String
        '1) Create the SQL insert statement
        Dim PurchaseOrderInventoryItemId As Integer = GetNextID("tblPurchaseOrderInventoryItems", "PurchaseOrderInventoryItemId", Command)

        SQLQuery = " INSERT INTO tblPurchaseOrderInventoryItems ( PurchaseOrderInventoryItemId, InventoryItemId, POTypeId, POLineId, FlowerOrderShipmentLineId, Rack, DateCreated,VendorId ) "
        SQLQuery += " VALUES ( @PurchaseOrderInventoryItemId, @InventoryItemId, @POTypeId, @POLineId, @FlowerOrderShipmentLineId , @Rack, @DateCreated,@VendorId)"
        ' The command is shared with earlier calls, so its parameters are cleared first. Otherwise
        ' a leftover parameter with the same name makes the insert fail.
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@PurchaseOrderInventoryItemId", PurchaseOrderInventoryItemId)
        Command.Parameters.AddWithValue("@InventoryItemId", PurchaseOrderInventoryItem.InventoryItemId)
        Command.Parameters.AddWithValue("@POTypeId", PurchaseOrderInventoryItem.POTypeId)
        Command.Parameters.AddWithValue("@POLineId", PurchaseOrderInventoryItem.POLineId)
        ' The value -1 means no shipment line. DBNull.Value is needed because AddWithValue does
        ' not turn Nothing into a database NULL.
        If PurchaseOrderInventoryItem.FlowerOrderShipmentLineId <> -1 Then
            Command.Parameters.AddWithValue("@FlowerOrderShipmentLineId", PurchaseOrderInventoryItem.FlowerOrderShipmentLineId)
        Else
            Command.Parameters.AddWithValue("@FlowerOrderShipmentLineId", DBNull.Value)
        End If

        Command.Parameters.AddWithValue("@Rack", DBNull.Value)
        '2) Create the sql command
        Command.Parameters.AddWithValue("@DateCreated", DateTime.Now)
        Command.Parameters.AddWithValue("@VendorId", VendorId)
        '3) Set the sql command
        Command.CommandText = SQLQuery

        Try
            '4) Execute the query
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    'The return object of this function will be used on the creation of a related PurchaseOrderInventoryItem record
    Public Function SaveInventoryItem(ByVal InventoryItem As InventoryItem, ByRef Command As SqlClient.SqlCommand) As InventoryItem
        ' The new InventoryItemId is a GUID string from the server, and SequenceNumber is the next
        ' value from GetNextID. Both are read on the caller's command and written back to the
        ' entity before the insert.
        Dim InventoryItemId As String = GetNewID(Command)
        InventoryItem.InventoryItemId = InventoryItemId
        ' The sequence number is kept as a Long on the entity. It is written into the SQL as plain
        ' digits, not through FormatSQLString.
        Dim SequenceNumber As Long = GetNextID("tblInventoryItems", "SequenceNumber", Command)
        InventoryItem.SequenceNumber = SequenceNumber
        Dim SQLQuery As String

        SQLQuery = "INSERT INTO tblInventoryItems (InventoryItemId, SequenceNumber, Identifier, Pack "
        SQLQuery += ", DateCreated, ContainerCode "
        SQLQuery += ") VALUES ("
        SQLQuery += FormatSQLString(InventoryItem.InventoryItemId) + ","
        SQLQuery += SequenceNumber.ToString + ","
        SQLQuery += FormatSQLString(InventoryItem.Identifier) + ","
        SQLQuery += FormatSQLString(InventoryItem.Pack) + ","
        SQLQuery += "GETDATE(),"
        SQLQuery += FormatSQLString(InventoryItem.ContainerCode) + ")"

        Try
            Command.CommandText = SQLQuery
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try

        ' The same instance passed in is returned, now carrying its new ids. If the insert throws,
        ' the entity has still been changed.
        Return InventoryItem
    End Function
    ''' <summary>
    ''' Asks the server for a new uniqueidentifier on the caller's command and returns it as text
    ''' for use as an InventoryItemId. It replaces whatever CommandText the command held.
    ''' </summary>
    Protected Function GetNewID(ByVal Command As SqlClient.SqlCommand) As String

        Command.CommandText = "SELECT NEWID()"

        If Command.ExecuteScalar() Is Nothing OrElse Command.ExecuteScalar() Is DBNull.Value Then
            Return ""
        Else
            Return Command.ExecuteScalar().ToString()
        End If

    End Function

    ''' <summary>
    ''' Fills the sequence range of one shipment line that SaveFlowerOrderShipmentLines inserted
    ''' with NULLs. GetMaxEndSequenceNumberByShipment reads the EndSequenceNumber values written
    ''' here.
    ''' </summary>
    Public Sub UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumber(ByVal FlowerOrderShipmentId As Integer, ByVal POLineId As Integer, ByVal POTypeId As Integer, ByVal StartSequenceNumber As Integer, ByVal EndSequenceNumber As Integer, ByRef Command As SqlClient.SqlCommand)

        '2) Create the sql command
        Dim SQLQuery As String = " UPDATE tblFlowerOrderShipmentLines SET "
        SQLQuery += " StartSequenceNumber = " + StartSequenceNumber.ToString + ","
        SQLQuery += " EndSequenceNumber = " + EndSequenceNumber.ToString
        ' The row is matched on all three keys. If no row matches, the update changes nothing and
        ' raises no error.
        SQLQuery += " WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND POLineId = " + POLineId.ToString + " AND POTypeId = " + POTypeId.ToString
        '3) Set the sql command
        Command.CommandText = SQLQuery

        Try
            '4) Execute the query
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' A shipment counts as closed exactly when its ClosedBy column holds a non-empty value. This
    ''' overload opens and disposes its own connection.
    ''' </summary>
    Public Function FlowerOrderShipmentIsClosed(ByVal FlowerOrderShipmentId As Integer) As Boolean

        '1) Create and open sql conection
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        ' StatusTypeId holds the ClosedBy text, not a status id.
        Dim StatusTypeId As String = ""

        conn.Open()
        cmd.Connection = conn
        Try
            Dim SQLQuery As String = " SELECT ClosedBy FROM tblFlowerOrderShipments WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLQuery
            ' A NULL ClosedBy turns into "" through Convert.ToString, so the shipment counts as
            ' open. For a missing shipment, ExecuteScalar returns Nothing, which Convert.ToString
            ' also turns into "", so it is reported as open too. Only a non-empty ClosedBy
            ' means closed.
            StatusTypeId = System.Convert.ToString(cmd.ExecuteScalar)
            If StatusTypeId <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            '5) Close and Release objects
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's command, so it sees a close recorded earlier in the same transaction. It
    ''' sets the command's CommandType to Text, which stays in effect for the caller's later uses.
    ''' </summary>
    Public Function FlowerOrderShipmentIsClosed(ByVal FlowerOrderShipmentId As Integer, ByRef Command As SqlClient.SqlCommand) As Boolean

        Dim StatusTypeId As String = ""

        Try
            Dim SQLQuery As String = " SELECT ClosedBy FROM tblFlowerOrderShipments WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLQuery
            ' Same rules as the overload above: a NULL ClosedBy or a missing shipment
            ' reads as open.
            StatusTypeId = System.Convert.ToString(Command.ExecuteScalar)
            If StatusTypeId <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#End Region

End Class
