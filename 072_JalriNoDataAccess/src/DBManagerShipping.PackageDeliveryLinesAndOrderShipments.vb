' Reads and writes shipping records with hand-built SQL against tblPackageDeliveryLines,
' tblPackageDeliveries, tblCoolerWorkOrderLines and tblOrderShipments. SavePackageDeliveryLine
' inserts new delivery lines and adds their box counts to the parent delivery. It runs inside the
' caller's command and transaction when one is passed, otherwise inside its own. The shipment
' readers open a data reader, and for each row call LoadThinOrderShipment or LoadOrderShipment to
' build a ThinOrderShipment. Those row mappers fetch the carrier and transport service through
' DBManagerCarriers, and LoadOrderShipment also fetches the shipment lines.
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums.Bookings
Imports JalriNo.Enums
Imports System.Runtime.CompilerServices
Imports JalriNo.Tools
Imports JalriNo.BusinessEntities.Tracking
Imports JalriNo.Enums.Tracking

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Inserts each line as a new row and adds its Boxes and FullBoxes to the parent
    ''' tblPackageDeliveries row. It returns the same list it was given; the Id and
    ''' PackageDeliveryId set in the loop go only to the clones. An empty list inserts nothing, and
    ''' a local transaction still commits.
    ''' </summary>
    Public Function SavePackageDeliveryLine(PackageDeliveryLines As List(Of ThinPackageDeliveryLine), ShippingPickOrderId As Integer, Optional Command As SqlClient.SqlCommand = Nothing) As List(Of ThinPackageDeliveryLine)

        ' True only when this call opened the connection and transaction, so only then does it
        ' commit, roll back and dispose them. A command passed in is left for its owner to finish.
        Dim LocalTransaction As Boolean
        Dim NextId As Integer

        If Command Is Nothing Then
            LocalTransaction = True
            Command = New SqlClient.SqlCommand
            Command.Connection = New SqlClient.SqlConnection(Me.ConnString)
            Command.Connection.Open()
            Command.Transaction = Command.Connection.BeginTransaction
        Else
            LocalTransaction = False
        End If

        Try

            ' Read once before the loop and then raised by one per inserted line. If it returns 10
            ' and three lines are saved, they get Ids 10, 11 and 12.
            NextId = GetNextID("tblPackageDeliveryLines", "PackageDeliveryLineId", Command)

            For Each Line As ThinPackageDeliveryLine In PackageDeliveryLines

                'Make a copy
                Line = Line.DeepClone

                ' -1 marks a number that was not filled in and 0 is not accepted. Either case
                ' throws, which rolls back a local transaction, so no line from the list is kept.
                If Line.PackageDeliveryNumber = -1 Then
                    Throw New Exception("'PackageDeliveryNumber' was not specified.")
                ElseIf Line.PackageDeliveryNumber = 0 Then
                    Throw New Exception("'PackageDeliveryNumber' cannot be zero.")
                End If

                'New package delivery line
                If Line.Id = -1 Then

                    Line.Id = NextId
                    ' Resolves the parent delivery from the pick order and this line's delivery
                    ' number. The UPDATE below must target the same Id, so this has to run before
                    ' both statements.
                    Line.PackageDeliveryId = GetPackageDeliveryId(ShippingPickOrderId, Line.PackageDeliveryNumber, Command)

                    Command.CommandText = " INSERT INTO tblPackageDeliveryLines (" + _
                                        "   PackageDeliveryLineId," + _
                                        "   PackageDeliveryId," + _
                                        "   PackageDeliveryNumber," + _
                                        "   CoolerWorkOrderLineId," + _
                                        "   Boxes," + _
                                        "   FullBoxes " + _
                                        " ) VALUES ( " + _
                                        FormatSQLString(Line.Id) + "," + _
                                        FormatSQLString(Line.PackageDeliveryId) + "," + _
                                        FormatSQLString(Line.PackageDeliveryNumber) + "," + _
                                        FormatSQLString(Line.CoolerWorkOrderLineId) + "," + _
                                        FormatSQLString(Line.Boxes) + "," + _
                                        FormatSQLString(Line.FullBoxes) + " ) "
                    Command.ExecuteNonQuery()

                    'Update Package delivery total boxes and full boxes
                    Command.CommandText = " UPDATE tblPackageDeliveries SET" + _
                                          "   Boxes = Boxes + " + Line.Boxes.ToString + "," + _
                                          "   FullBoxes = FullBoxes + " + Line.FullBoxes.ToString + "," + _
                                          "   LastDateUpdated = GetDate() " + _
                                          " WHERE PackageDeliveryId = " + FormatSQLString(Line.PackageDeliveryId)
                    Command.ExecuteNonQuery()

                    NextId += 1

                Else
                    ' Only lines with Id -1 are saved. Any other Id stops the whole batch, because
                    ' updating existing lines is not supported here.
                    Throw New Exception("Package delivery line cannot be update.")
                End If

            Next

            If LocalTransaction Then
                Command.Transaction.Commit()
            End If
        Catch ex As Exception
            If LocalTransaction Then
                Command.Transaction.Rollback()
            End If
            ' With a caller's command, nothing is rolled back here; the exception passes up so the
            ' caller can decide about its own transaction.
            Throw ex

        Finally
            If LocalTransaction Then
                If Command.Connection.State <> ConnectionState.Closed Then
                    Command.Connection.Close()
                End If
                ' The transaction object is disposed even after a commit or rollback. Its
                ' connection is already closed at this point.
                Command.Transaction.Dispose()
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try

        Return PackageDeliveryLines

    End Function

    ''' <summary>
    ''' Returns True when at least one cooler work order line references the pick order. The SQL
    ''' selects the text 'true' or 'false', which Boolean.Parse turns into the result.
    ''' </summary>
    Public Function HasCoolerWorkOrderLines(ShippingPickOrderId As Integer) As Boolean
        Dim Sql As String
        Sql = " IF EXISTS (SELECT WorkOrderNumber" & _
                     " FROM tblCoolerWorkOrderLines" & _
                     " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString & ") " & _
                     " BEGIN " & _
                     "   SELECT 'true' " & _
                     " END " & _
                     " ELSE " & _
                     " BEGIN " & _
                     "   SELECT 'false' " & _
                     " END "

        Return Boolean.Parse(Me.GetScalar(Sql))

    End Function

    ''' <summary>
    ''' Sums BoxesScanned over all cooler work order lines of the pick order. Lines with 5 and 7
    ''' boxes scanned give 12.
    ''' </summary>
    Public Function GetShippingPickOrderBoxesScanned(ShippingPickOrderId As Integer) As Integer
        Dim Sql As String
        Dim Result As Object

        ' IsNull turns the NULL that SUM yields over zero rows into 0. The pick order then reads
        ' as 0 boxes scanned rather than failing.
        Sql = " SELECT IsNull(SUM(BoxesScanned),0) FROM tblCoolerWorkOrderLines WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString

        Result = Me.GetScalar(Sql)
        ' Guards the parse against a missing or NULL scalar, so the method returns 0 in that case
        ' too.
        If Result Is Nothing OrElse Result Is DBNull.Value Then
            Return 0
        Else
            Return Integer.Parse(Result)
        End If

    End Function

    ''' <summary>
    ''' Maps the current reader row into a ThinOrderShipment without its lines. The row must carry
    ''' every column read below by name, such as the SELECT * on tblOrderShipments supplies.
    ''' </summary>
    Protected Function LoadThinOrderShipment(DataReader As IDataReader) As ThinOrderShipment

        ' Created for each mapped row. Each row therefore costs two more lookups, one for the
        ' carrier and one for the transport service.
        Dim TheDBManagerCarriers As New DBManagerCarriers(ConnString)

        Dim ThinOrderShipment As New ThinOrderShipment

        ThinOrderShipment.Id = DBManagerCommon.Cast(DataReader.Item("OrderShipmentId"), TypeCode.Int32, False)
        ThinOrderShipment.Name = DBManagerCommon.Cast(DataReader.Item("Name"), TypeCode.String, False)
        ThinOrderShipment.ShipmentDate = DBManagerCommon.Cast(DataReader.Item("ShipmentDate"), TypeCode.DateTime, False)
        ThinOrderShipment.Carrier = TheDBManagerCarriers.GetThinCarrier(DBManagerCommon.Cast(DataReader.Item("CarrierId"), TypeCode.Int32, False))
        ThinOrderShipment.TransportService = TheDBManagerCarriers.GetThinTransportService(DBManagerCommon.Cast(DataReader.Item("TransportServiceId"), TypeCode.Int32, False))
        ThinOrderShipment.Boxes = DBManagerCommon.Cast(DataReader.Item("Boxes"), TypeCode.Int32, False)
        ThinOrderShipment.FullBoxes = DBManagerCommon.Cast(DataReader.Item("FullBoxes"), TypeCode.Double, False)
        ThinOrderShipment.Exported = DBManagerCommon.Cast(DataReader.Item("Exported"), TypeCode.Int32, False)
        ThinOrderShipment.LastDateExported = DBManagerCommon.Cast(DataReader.Item("LastDateExported"), TypeCode.DateTime, False)

        ' Nullable columns are copied only when they hold a value; otherwise the property keeps
        ' its default. ClosedBy is read only together with DateClosed, and PartialClosedBy only
        ' together with PartialDateClosed.
        If DataReader.Item("DateClosed") IsNot DBNull.Value Then
            ThinOrderShipment.DateClosed = DBManagerCommon.Cast(DataReader.Item("DateClosed"), TypeCode.DateTime, False)
            ThinOrderShipment.ClosedBy = DBManagerCommon.Cast(DataReader.Item("ClosedBy"), TypeCode.String, False)
        End If
        If DataReader.Item("PartialDateClosed") IsNot DBNull.Value Then
            ThinOrderShipment.PartialDateClosed = DBManagerCommon.Cast(DataReader.Item("PartialDateClosed"), TypeCode.DateTime, False)
            ThinOrderShipment.PartialClosedBy = DBManagerCommon.Cast(DataReader.Item("PartialClosedBy"), TypeCode.String, False)
        End If

        If DataReader.Item("MasterAWBNumber") IsNot DBNull.Value Then
            ThinOrderShipment.MasterAWBNumber = DBManagerCommon.Cast(DataReader.Item("MasterAWBNumber"), TypeCode.String, False)
        End If

        ' These three optional columns are mapped here but not in LoadOrderShipment, so shipments
        ' read through that method leave them at their defaults.
        If DataReader.Item("FixPriceLastCreationDate") IsNot DBNull.Value Then
            ThinOrderShipment.FixPriceLastCreationDate = DBManagerCommon.Cast(DataReader.Item("FixPriceLastCreationDate"), TypeCode.DateTime, False)
        End If

        If DataReader.Item("TrailerNumber") IsNot DBNull.Value Then
            ThinOrderShipment.TrailerNumber = DBManagerCommon.Cast(DataReader.Item("TrailerNumber"), TypeCode.String, False)
        End If
        If DataReader.Item("LoadNumber") IsNot DBNull.Value Then
            ThinOrderShipment.LoadNumber = DBManagerCommon.Cast(DataReader.Item("LoadNumber"), TypeCode.String, False)
        End If

        Return ThinOrderShipment

    End Function

    ''' <summary>
    ''' Maps a row the same way as LoadThinOrderShipment, except that it skips
    ''' FixPriceLastCreationDate, TrailerNumber and LoadNumber. It also loads the shipment's lines.
    ''' </summary>
    Protected Function LoadOrderShipment(DataReader As IDataReader) As ThinOrderShipment

        Dim TheDBManagerCarriers As New DBManagerCarriers(ConnString)

        Dim ThinOrderShipment As New ThinOrderShipment

        ThinOrderShipment.Id = DBManagerCommon.Cast(DataReader.Item("OrderShipmentId"), TypeCode.Int32, False)
        ThinOrderShipment.Name = DBManagerCommon.Cast(DataReader.Item("Name"), TypeCode.String, False)
        ThinOrderShipment.ShipmentDate = DBManagerCommon.Cast(DataReader.Item("ShipmentDate"), TypeCode.DateTime, False)
        ThinOrderShipment.Carrier = TheDBManagerCarriers.GetThinCarrier(DBManagerCommon.Cast(DataReader.Item("CarrierId"), TypeCode.Int32, False))
        ThinOrderShipment.TransportService = TheDBManagerCarriers.GetThinTransportService(DBManagerCommon.Cast(DataReader.Item("TransportServiceId"), TypeCode.Int32, False))
        ThinOrderShipment.Boxes = DBManagerCommon.Cast(DataReader.Item("Boxes"), TypeCode.Int32, False)
        ThinOrderShipment.FullBoxes = DBManagerCommon.Cast(DataReader.Item("FullBoxes"), TypeCode.Double, False)
        ThinOrderShipment.Exported = DBManagerCommon.Cast(DataReader.Item("Exported"), TypeCode.Int32, False)
        ThinOrderShipment.LastDateExported = DBManagerCommon.Cast(DataReader.Item("LastDateExported"), TypeCode.DateTime, False)

        If DataReader.Item("DateClosed") IsNot DBNull.Value Then
            ThinOrderShipment.DateClosed = DBManagerCommon.Cast(DataReader.Item("DateClosed"), TypeCode.DateTime, False)
            ThinOrderShipment.ClosedBy = DBManagerCommon.Cast(DataReader.Item("ClosedBy"), TypeCode.String, False)
        End If
        If DataReader.Item("PartialDateClosed") IsNot DBNull.Value Then
            ThinOrderShipment.PartialDateClosed = DBManagerCommon.Cast(DataReader.Item("PartialDateClosed"), TypeCode.DateTime, False)
            ThinOrderShipment.PartialClosedBy = DBManagerCommon.Cast(DataReader.Item("PartialClosedBy"), TypeCode.String, False)
        End If

        If DataReader.Item("MasterAWBNumber") IsNot DBNull.Value Then
            ThinOrderShipment.MasterAWBNumber = DBManagerCommon.Cast(DataReader.Item("MasterAWBNumber"), TypeCode.String, False)
        End If

        ' Runs one more lookup per row, keyed by the Id just read, while the outer reader is still
        ' open.
        ThinOrderShipment.Lines = GetThinOrderShipmentLines(ThinOrderShipment.Id)


        Return ThinOrderShipment

    End Function

    ''' <summary>
    ''' Returns the single shipment with this Id, or Nothing when no row matches. The result carries
    ''' no lines.
    ''' </summary>
    Public Function GetThinOrderShipment(OrderShipmentId As Integer, Optional ContextCommand As SqlClient.SqlCommand = Nothing) As ThinOrderShipment

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader = Nothing
        Dim ThinOrderShipment As ThinOrderShipment

        ThinOrderShipment = Nothing

        ' With no ContextCommand, the method opens its own connection with a 300 second timeout
        ' and disposes it in Finally. A ContextCommand is reused as it is: its CommandText is
        ' overwritten and its connection stays open for the caller.
        If ContextCommand Is Nothing Then
            Connection = New SqlClient.SqlConnection(Me.ConnString)
            Command = New SqlClient.SqlCommand
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandTimeout = 300
        Else
            Command = ContextCommand
        End If

        Command.CommandText = "  SELECT * FROM tblOrderShipments "

        Command.CommandText += " WHERE OrderShipmentId = " + FormatSQLString(OrderShipmentId)

        Try
            DataReader = Command.ExecuteReader()
            If DataReader.Read Then
                ThinOrderShipment = LoadThinOrderShipment(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            If ContextCommand Is Nothing Then
                Connection.Close()
                Connection.Dispose()
                Command.Dispose()
            End If
        End Try

        Return ThinOrderShipment

    End Function

    ''' <summary>
    ''' Returns shipments without lines, joined to tblCarriers so the carrier name can be searched.
    ''' The WHERE always ends with either the search text clause or the date range. That is why the
    ''' Name clause can close with a trailing AND.
    ''' </summary>
    Public Function GetThinOrderShipments(SearchParam As SearchOrderShipmentParam) As List(Of ThinOrderShipment)

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader = Nothing
        Dim Shipments As New List(Of ThinOrderShipment)

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = " SELECT  tblOrderShipments.*, tblCarriers.ShortName, tblCarriers.Name AS Carrier" & _
                              " FROM tblOrderShipments LEFT OUTER JOIN tblCarriers ON tblOrderShipments.CarrierId = tblCarriers.CarrierId" & _
                              " WHERE "

        ' The name is trimmed and must match exactly. It is sent as a parameter rather than
        ' spliced into the SQL.
        If SearchParam.Name <> "" Then
            Command.CommandText &= " tblOrderShipments.Name = @Name AND "
            Command.Parameters.AddWithValue("@Name", SearchParam.Name.ToString.Trim)
        End If

        ' A search text replaces the date and carrier filters. It matches part of the Id as text,
        ' the shipment name, the carrier name, or any PO number in the shipment's lines.
        If SearchParam.SearchText <> "" Then
            Command.CommandText &= " (CONVERT(nvarchar(20), OrderShipmentId) LIKE '%' + @SearchText + '%' OR" & _
                                  " tblOrderShipments.Name LIKE '%' + @SearchText + '%' OR tblCarriers.Name LIKE '%' + @SearchText + '%' " & _
                                  " OR tblOrderShipments.OrderShipmentId  IN (SELECT DISTINCT OrderShipmentId" & _
                                  " FROM qryOrderShipmentLines" & _
                                  " WHERE PONumber LIKE '%' + @SearchText + '%')" & _
                                  ")"
            Command.Parameters.AddWithValue("@SearchText", SearchParam.SearchText)
        Else

            ' Covers whole days. DateFrom 1 and DateTo 3 span midnight of the 1st up to, not
            ' including, midnight of the 4th.
            Command.CommandText &= " (ShipmentDate >= '" & SearchParam.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00' " & _
                                    " AND ShipmentDate < '" & SearchParam.DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00')"
            ' -1 means any carrier. This filter applies only when there is no search text.
            If SearchParam.CarrierId <> -1 Then
                Command.CommandText &= " AND tblOrderShipments.CarrierId = " & Int32.Parse(SearchParam.CarrierId).ToString
            End If
        End If

        ' An ORDER BY, built from SortBy and SortMode, is appended when a sort column is given.
        If Not String.IsNullOrWhiteSpace(SearchParam.SortBy) Then
            Command.CommandText &= " ORDER BY " & BuildOrderByClause(SearchParam.SortBy, SearchParam.SortMode)
        End If

        Try
            DataReader = Command.ExecuteReader()
            While DataReader.Read
                Shipments.Add(LoadThinOrderShipment(DataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Shipments

    End Function

    ''' <summary>
    ''' Like GetThinOrderShipments, but every filter that is set is combined with the others, and
    ''' each row is loaded with its lines through LoadOrderShipment.
    ''' </summary>
    Public Function GetOrderShipments(SearchParam As SearchOrderShipmentParam) As List(Of ThinOrderShipment)

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader = Nothing
        Dim Shipments As New List(Of ThinOrderShipment)

        Connection.Open()
        Command.Connection = Connection

        ' WHERE 1=1 lets each optional filter below begin with AND, whichever of them are present.
        Command.CommandText = " SELECT  tblOrderShipments.*, tblCarriers.ShortName, tblCarriers.Name AS Carrier" & _
                              " FROM tblOrderShipments LEFT OUTER JOIN tblCarriers ON tblOrderShipments.CarrierId = tblCarriers.CarrierId" & _
                              " WHERE 1=1 "

        ' -1 means no Id filter. Any other value restricts the result to that one shipment.
        If SearchParam.ShipmentId <> -1 Then
            Command.CommandText &= " AND tblOrderShipments.OrderShipmentId = " & SearchParam.ShipmentId.ToString.Trim & " "
        End If

        If SearchParam.Name <> "" Then
            Command.CommandText &= " AND tblOrderShipments.Name = @Name "
            Command.Parameters.AddWithValue("@Name", SearchParam.Name.ToString.Trim)
        End If

        ' Unlike GetThinOrderShipments, the search text here is combined with the date, carrier
        ' and type filters instead of replacing them.
        If SearchParam.SearchText <> "" Then
            Command.CommandText &= " AND (CONVERT(nvarchar(20), OrderShipmentId) LIKE '%' + @SearchText + '%' OR" & _
                                  " tblOrderShipments.Name LIKE '%' + @SearchText + '%' OR tblCarriers.Name LIKE '%' + @SearchText + '%' " & _
                                  " OR tblOrderShipments.OrderShipmentId  IN (SELECT DISTINCT OrderShipmentId" & _
                                  " FROM qryOrderShipmentLines" & _
                                  " WHERE PONumber LIKE '%' + @SearchText + '%')" & _
                                  ")"
            Command.Parameters.AddWithValue("@SearchText", SearchParam.SearchText)
        End If

        If SearchParam.DateFrom.ToString <> "" Then
            ' BETWEEN includes both ends. DateFrom 1 and DateTo 3 cover the 1st at 00:00 up to the
            ' 3rd at 23:59.
            Command.CommandText &= " AND (ShipmentDate BETWEEN '" & SearchParam.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" & _
                                    " AND '" & SearchParam.DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
        End If

        If SearchParam.CarrierId <> -1 Then
            Command.CommandText &= " AND tblOrderShipments.CarrierId = " & Int32.Parse(SearchParam.CarrierId).ToString
        End If

        ' -1 means shipments of any type.
        If SearchParam.ShipmentType <> -1 Then
            Command.CommandText &= " AND tblOrderShipments.ShipmentType = " & SearchParam.ShipmentType.ToString.Trim
        ElseIf SearchParam.ShipmentType = Nothing Then
            Command.CommandText &= " AND tblOrderShipments.ShipmentType = NULL"
        End If

        If Not String.IsNullOrWhiteSpace(SearchParam.SortBy) Then
            Command.CommandText &= " ORDER BY " & BuildOrderByClause(SearchParam.SortBy, SearchParam.SortMode)
        End If

        Try
            DataReader = Command.ExecuteReader()
            While DataReader.Read
                ' Each row triggers the carrier, transport service and line lookups, so the cost
                ' grows with the number of shipments returned.
                Shipments.Add(LoadOrderShipment(DataReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Shipments

    End Function

End Class
