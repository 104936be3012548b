Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient

Partial Public Class DBManagerShipping
    Inherits Common.DataAccess.DBManagerCommon

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''' Thin Package Delivery Methods '''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function LoadThinPackageDelivery(ByVal DataReader As IDataReader) As ThinPackageDelivery

        ' Maps the reader's current row into a new ThinPackageDelivery, so the caller must already
        ' have called Read and got True. Each column is read by name, so the query must return
        ' every one of these columns; the three package-delivery queries below use SELECT * for
        ' that reason.
        Dim PackageDelivery As ThinPackageDelivery = New ThinPackageDelivery()

        PackageDelivery.Id = Cast(DataReader("PackageDeliveryId"), TypeCode.Int32, False)
        PackageDelivery.TrackingNumber = Cast(DataReader("TrackingNumber"), TypeCode.String, False)
        PackageDelivery.Boxes = Cast(DataReader("Boxes"), TypeCode.Int32, False)
        PackageDelivery.FullBoxes = Cast(DataReader("FullBoxes"), TypeCode.Single, False)
        PackageDelivery.CarrierBoxCode = Cast(DataReader("CarrierBoxCode"), TypeCode.String, False)
        PackageDelivery.ServiceCode = Cast(DataReader("ServiceCode"), TypeCode.String, False)
        PackageDelivery.ServiceDescription = Cast(DataReader("ServiceDescription"), TypeCode.String, False)
        PackageDelivery.DeliveryTo = Cast(DataReader("DeliveryTo"), TypeCode.String, False)
        PackageDelivery.DeliveryDescription = Cast(DataReader("DeliveryDescription"), TypeCode.String, False)
        PackageDelivery.SignedByName = Cast(DataReader("SignedByName"), TypeCode.String, False)
        PackageDelivery.Status = Cast(DataReader("Status"), TypeCode.String, False)
        PackageDelivery.DateCreated = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        PackageDelivery.LastDateUpdated = Cast(DataReader("LastDateUpdated"), TypeCode.DateTime, False)
        PackageDelivery.DeliveryDate = Cast(DataReader("DeliveryDate"), TypeCode.DateTime, False)
        PackageDelivery.PickupDate = Cast(DataReader("PickupDate"), TypeCode.DateTime, False)
        PackageDelivery.StatusDate = Cast(DataReader("StatusDate"), TypeCode.DateTime, False)
        PackageDelivery.DeliveryToXML = Cast(DataReader("DeliveryToXML"), TypeCode.String, False)
        PackageDelivery.TrackingStatus = Cast(DataReader("TrackingStatus"), TypeCode.String, False)

        Return PackageDelivery

    End Function
    ''' <summary>
    ''' Returns the deliveries that still have no DeliveryDate and whose TrackingCounter is at most
    ''' 20, oldest id first. Both update methods below add 1 to TrackingCounter, so a delivery that
    ''' never gets a DeliveryDate stops being returned once its counter reaches 21.
    ''' </summary>
    Public Function GetPackageDeliveriesToTrack() As List(Of ThinPackageDelivery)
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim DataReader As SqlDataReader
        Dim PackageDeliveries As List(Of ThinPackageDelivery) = New List(Of ThinPackageDelivery)

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = " SELECT * FROM tblPackageDeliveries " &
                              " WHERE DeliveryDate Is Null And TrackingCounter <= 20 " &
                              " ORDER BY PackageDeliveryId ASC"
        Try
            DataReader = Command.ExecuteReader()

            While DataReader.Read()
                PackageDeliveries.Add(LoadThinPackageDelivery(DataReader))
            End While
        Catch exception As Exception
            Throw exception
        Finally
            ' The reader is closed before its connection. The check skips the close when
            ' ExecuteReader threw before a reader existed.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        ' With no matching rows, the result is an empty list, not Nothing.
        Return PackageDeliveries

    End Function
    ''' <summary>
    ''' Takes a comma-separated list of ids and returns those deliveries, ordered by id. Unlike the
    ''' overload above, it does not filter on DeliveryDate or TrackingCounter.
    ''' </summary>
    Public Function GetPackageDeliveriesToTrack(ByVal PackageDeliverIds As String) As List(Of ThinPackageDelivery)
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim DataReader As SqlDataReader
        Dim PackageDeliveries As List(Of ThinPackageDelivery) = New List(Of ThinPackageDelivery)
        Dim SafeIds As New List(Of String)

        ' Each entry is trimmed and parsed, so only integer text reaches the SQL. For example, "
        ' 12, 007" becomes "12" and "7", and the query ends with "IN (12,7)". An empty or
        ' non-numeric entry, including an empty input string, makes Parse throw FormatException
        ' before the connection opens.
        For Each IdText As String In PackageDeliverIds.Split(","c)
            SafeIds.Add(Integer.Parse(IdText.Trim()).ToString())
        Next

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = " SELECT * FROM tblPackageDeliveries " &
                              " WHERE PackageDeliveryId IN (" & String.Join(",", SafeIds) & ")" &
                              " ORDER BY PackageDeliveryId ASC"
        Try
            DataReader = Command.ExecuteReader()

            While DataReader.Read()
                PackageDeliveries.Add(LoadThinPackageDelivery(DataReader))
            End While
        Catch exception As Exception
            Throw exception
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return PackageDeliveries

    End Function
    ''' <summary>
    ''' Only the first row is read. When no delivery has the id, the result is Nothing.
    ''' </summary>
    Public Function GetThinPackageDelivery(ByVal PackageDeliveryId As Integer) As ThinPackageDelivery
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim PackageDelivery As ThinPackageDelivery = Nothing

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblPackageDeliveries " & _
                              "WHERE PackageDeliveryId = " & FormatSQLString(PackageDeliveryId)

        Try
            DataReader = Command.ExecuteReader()
            If DataReader.Read Then
                PackageDelivery = LoadThinPackageDelivery(DataReader)
            End If
        Catch exception As Exception
            Throw exception
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return PackageDelivery

    End Function
    ''' <summary>
    ''' Writes the delivery's descriptive, status and date fields, plus TrackingStatus, back to its
    ''' row. Boxes, FullBoxes, CarrierBoxCode and DateCreated are not written.
    ''' </summary>
    Public Function UpdatePackageDelivery(ByVal PackageDelivery As ThinPackageDelivery) As ThinPackageDelivery
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand()

        ' The rest of the method reads the clone, and the clone is what gets returned, so the
        ' caller receives a different instance from the one it passed in.
        PackageDelivery = DirectCast(PackageDelivery.DeepClone, ThinPackageDelivery)

        Connection.Open()
        Command.Connection = Connection

        Try
            ' Only -1 is rejected here. Any other id that matches no row makes the UPDATE affect
            ' zero rows, and that count is ignored.
            If PackageDelivery.Id = -1 Then
                Throw New Exception("You must specify a valid Package Delivery ID.")
            End If

            ' LastDateUpdated is set by the server's GetDate(), so the returned object still holds
            ' its earlier LastDateUpdated value. TrackingCounter goes up by one on every call,
            ' which feeds the limit of 20 in GetPackageDeliveriesToTrack.
            Command.CommandText = " UPDATE tblPackageDeliveries SET  " & _
                                  " TrackingNumber = " & FormatSQLString(PackageDelivery.TrackingNumber) & ", " & _
                                  "  ServiceCode = " & FormatSQLString(PackageDelivery.ServiceCode) & ", " & _
                                  "  ServiceDescription = " & FormatSQLString(PackageDelivery.ServiceDescription) & ", " & _
                                  "  DeliveryTo = " & FormatSQLString(PackageDelivery.DeliveryTo) & ", " & _
                                  "  DeliveryToXML = " & FormatSQLString(PackageDelivery.DeliveryToXML) & ", " & _
                                  "  DeliveryDescription = " & FormatSQLString(PackageDelivery.DeliveryDescription) & ", " & _
                                  "  SignedByName = " & FormatSQLString(PackageDelivery.SignedByName) & ", " & _
                                  "  Status = " & FormatSQLString(PackageDelivery.Status) & ", " & _
                                  "  LastDateUpdated = GetDate(), " & _
                                  "  DeliveryDate  = " & FormatSQLString(PackageDelivery.DeliveryDate) & ", " & _
                                  "  PickupDate = " & FormatSQLString(PackageDelivery.PickupDate) & ", " & _
                                  "  StatusDate = " & FormatSQLString(PackageDelivery.StatusDate) & ", " & _
                                  "  TrackingStatus = " & FormatSQLString(PackageDelivery.TrackingStatus) & ", " & _
                                  "  TrackingCounter = TrackingCounter + 1 " & _
                                  " WHERE PackageDeliveryId = " & FormatSQLString(PackageDelivery.Id)

            Command.ExecuteNonQuery()
        Catch exception As Exception
            Throw exception
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return PackageDelivery

    End Function
    ''' <summary>
    ''' Records a tracking pass without touching the delivery data: only TrackingStatus,
    ''' LastDateUpdated and TrackingCounter change. Each call therefore brings the delivery one step
    ''' closer to leaving the tracking list.
    ''' </summary>
    Public Sub UpdatePackageDeliveryTrackingStatus(ByVal PackageDelivery As ThinPackageDelivery)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand()

        PackageDelivery = DirectCast(PackageDelivery.DeepClone, ThinPackageDelivery)

        Connection.Open()
        Command.Connection = Connection

        Try
            If PackageDelivery.Id = -1 Then
                Throw New Exception("You must specify a valid Package Delivery ID.")
            End If

            Command.CommandText = " UPDATE tblPackageDeliveries SET  " &
                                  " LastDateUpdated = GetDate(),  " &
                                  " TrackingStatus = " & FormatSQLString(PackageDelivery.TrackingStatus) & ", " &
                                  "  TrackingCounter = TrackingCounter + 1 " &
                                  " WHERE PackageDeliveryId = " & FormatSQLString(PackageDelivery.Id)

            Command.ExecuteNonQuery()
        Catch exception As Exception
            Throw exception
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''' Thin Order Shipment Line Methods ''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub DeleteOrderShipmentLine(ByVal OrderShipmentLineId As Integer)
        ' Deletes one shipment line, recomputes its shipment's Boxes and FullBoxes, and renumbers
        ' the remaining lines. All four steps share one transaction, so a failure in any of them
        ' rolls all of them back.
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim Transaction As SqlTransaction

        Connection.Open()
        Transaction = Connection.BeginTransaction()
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try
            Dim OrderShipmentId As Integer

            ' The parent shipment id must be read before the DELETE, because the line row is gone
            ' afterwards.
            Command.CommandText = "SELECT OrderShipmentId FROM tblOrderShipmentLines " & _
                             "WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString

            ' If no line has this id, ExecuteScalar yields Nothing and the parse throws. That
            ' sends control to the rollback, so nothing is deleted.
            OrderShipmentId = Integer.Parse(CStr(Command.ExecuteScalar))

            Command.CommandText = "DELETE FROM tblOrderShipmentLines " & _
                                  "WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString

            Command.ExecuteNonQuery()

            ' The totals are recomputed from the lines that remain. IsNull turns the SUM of no
            ' rows into 0, so deleting a shipment's last line leaves it at 0 boxes rather than
            ' NULL. For example, lines with 3 and 5 boxes, after deleting the 5, give Boxes = 3.
            Command.CommandText =
                "UPDATE tblOrderShipments " & _
                "SET  Boxes = (SELECT IsNull(SUM(Boxes),0) FROM tblOrderShipmentLines WHERE OrderShipmentId = tblOrderShipments.OrderShipmentId),  " & _
                "FullBoxes = (SELECT IsNull(SUM(FullBoxes),0) FROM tblOrderShipmentLines WHERE OrderShipmentId = tblOrderShipments.OrderShipmentId)  " & _
                "WHERE OrderShipmentId = " & OrderShipmentId.ToString

            Command.ExecuteNonQuery()

            ' This step reuses the same command, and with it the open transaction, so the line
            ' query runs inside the transaction and sees the deletion above.
            UpdateOrderShipmentLineNumber(OrderShipmentId, Command)

            Transaction.Commit()
        Catch exception As Exception
            ' This rollback undoes the delete and the total update if either one, or the
            ' renumbering, failed.
            Transaction.Rollback()
            Throw exception
        Finally
            Connection.Close()
            Connection.Dispose()
            Transaction.Dispose()
            Command.Dispose()
        End Try
    End Sub
    Public Sub UpdateOrderShipmentLineNumber(ByVal OrderShipmentId As Integer, ByRef Command As SqlCommand)
        Dim Lines As List(Of ThinOrderShipmentLine) = New List(Of ThinOrderShipmentLine)
        Dim Query As String = ""
        Dim LineNumber As Integer = 1

        Lines = GetThinOrderShipmentLinesByOrderShipment(OrderShipmentId, Command)

        For Each Line As ThinOrderShipmentLine In Lines
            ' Only the UPDATE below stores the number. The in-memory Line objects are discarded
            ' when the method returns.
            Line.LineNumber = LineNumber
            Query = " UPDATE tblOrderShipmentLines SET "
            Query += " LineNumber = " & Line.LineNumber.ToString()
            Query += " WHERE OrderShipmentLineId = " & Line.Id.ToString()
            Command.CommandText = Query
            Command.ExecuteNonQuery()
            ' For example, after one of four lines is deleted, the three that remain get 1, 2 and
            ' 3.
            LineNumber += 1
        Next
    End Sub

#Region "* Thin Package Delivery Activity Methods"
    ''' <summary>
    ''' Maps five columns of the current row. The activity's own PackageDeliveryActivityId is not
    ''' read, so a loaded activity does not carry its own id.
    ''' </summary>
    Public Function LoadThinPackageDeliveryActivity(ByVal DataReader As IDataReader) As ThinPackageDeliveryActivity

        Dim Activity As ThinPackageDeliveryActivity = New ThinPackageDeliveryActivity

        Activity.PackageDeliveryId = Cast(DataReader("PackageDeliveryId"), TypeCode.Int32, False)
        Activity.Status = Cast(DataReader("Status"), TypeCode.String, False)
        Activity.Location = Cast(DataReader("Location"), TypeCode.String, False)
        Activity.Date = Cast(DataReader("Date"), TypeCode.DateTime, False)
        Activity.DateCreated = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)

        Return Activity
    End Function
    Public Function GetThinPackageDeliveryActivities() As List(Of ThinPackageDeliveryActivity)
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim DataReader As SqlDataReader
        Dim Activities As List(Of ThinPackageDeliveryActivity) = New List(Of ThinPackageDeliveryActivity)

        Connection.Open()
        Command.Connection = Connection
        ' Returns every activity in the table, with no filter and no ORDER BY, so the row order is
        ' whatever SQL Server returns.
        Command.CommandText = "SELECT * FROM tblPackageDeliveryActivities"
        Try
            DataReader = Command.ExecuteReader()
            While DataReader.Read()
                Activities.Add(LoadThinPackageDeliveryActivity(DataReader))
            End While
        Catch exception As Exception
            Throw exception
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return Activities
    End Function
    ''' <summary>
    ''' Looks up one activity by its id and returns Nothing when none matches. Only the first row is
    ''' read.
    ''' </summary>
    Public Function GetThinPackageDeliveryActivity(ByVal PackageDeliveryActivityId As Integer) As ThinPackageDeliveryActivity
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim Activity As ThinPackageDeliveryActivity = Nothing

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblPackageDeliveryActivities " & _
                              "WHERE PackageDeliveryActivityId = " & FormatSQLString(PackageDeliveryActivityId)

        Try
            DataReader = Command.ExecuteReader()
            If DataReader.Read Then
                Activity = LoadThinPackageDeliveryActivity(DataReader)
            End If
        Catch exception As Exception
            Throw exception
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Activity
    End Function
#End Region

End Class
