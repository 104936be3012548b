Imports Microsoft.VisualBasic
Imports System
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports System.Data
Imports JalriNo.BusinessEntities
Imports Newtonsoft.Json
Imports LZStringCSharp
Imports Microsoft.ServiceBus.Messaging
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports JalriNo.Enums
Imports JalriNo.Integration.Core.Model
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports GalviNorAzure.CrossCutting.ServiceBus

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Builds a SELECT over tblOrderShipments, left-joined to tblCarriers for the carrier names.
    ''' Each search field adds a filter only when it is not at its unset value, which is an empty
    ''' string or -1. It returns the shipment loaded from the last row read, or Nothing when no row
    ''' matches.
    ''' </summary>
    Public Function GetThinOrderShipment(SearchParam As SearchOrderShipmentParam) As ThinOrderShipment

        Dim cn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim ThinOrderShipment As ThinOrderShipment = Nothing

        cn.Open()

        cmd.Connection = cn
        ' The "WHERE 1=1" base lets every optional filter below start with " AND" without tracking
        ' whether it is the first condition.
        cmd.CommandText = " SELECT  tblOrderShipments.*, tblCarriers.ShortName, " _
                & "tblCarriers.Name AS Carrier FROM tblOrderShipments LEFT OUTER JOIN " _
                & "tblCarriers ON tblOrderShipments.CarrierId = tblCarriers.CarrierId " _
                & "WHERE 1=1 "

        ' The name filter is an exact match on the trimmed value. A partial match goes through
        ' SearchText instead.
        If SearchParam.Name <> "" Then
            cmd.CommandText &= " AND tblOrderShipments.Name = @Name"
            cmd.Parameters.AddWithValue("@Name", SearchParam.Name.ToString.Trim())
        End If

        ' ShipmentType can be Nothing. The filter is skipped both for Nothing and for -1.
        If (SearchParam.ShipmentType IsNot Nothing AndAlso SearchParam.ShipmentType <> -1) Then
            cmd.CommandText &= " AND tblOrderShipments.ShipmentType = " & SearchParam.ShipmentType.ToString.Trim()
        End If

        If SearchParam.ShipmentId <> -1 Then
            cmd.CommandText &= " AND tblOrderShipments.OrderShipmentId = " & SearchParam.ShipmentId.ToString.Trim()
        End If

        ' The search text is wrapped in % on both sides, so it matches a substring of any of
        ' these: the shipment id as text, the shipment name, the carrier name, or a PONumber on
        ' any of the shipment's lines. Example: "12" matches id 1234 and PO "A123".
        If SearchParam.SearchText <> "" Then
            cmd.CommandText &= " AND (CONVERT(nvarchar(20), OrderShipmentId) LIKE @SearchText OR " _
                     & "tblOrderShipments.Name LIKE @SearchText OR " _
                     & "tblCarriers.Name LIKE @SearchText " _
                     & " OR tblOrderShipments.OrderShipmentId  IN (SELECT DISTINCT OrderShipmentId FROM qryOrderShipmentLines " _
                     & "WHERE PONumber LIKE @SearchText)) "
            cmd.Parameters.AddWithValue("@SearchText", "%" & SearchParam.SearchText & "%")
        End If

        ' Sets a half-open range from midnight of DateFrom up to, but not including, midnight of
        ' the day after DateTo, so all of DateTo is included. A DateTo on the 5th gives an upper
        ' bound of midnight on the 6th. The yyyyMMdd form with the invariant culture does not
        ' depend on the server's date format.
        If SearchParam.DateFrom.ToShortDateString() <> "" Then
            cmd.CommandText &= " AND (ShipmentDate >= '" & SearchParam.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) &
                " 00:00:00'  AND ShipmentDate < '" & SearchParam.DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00') "
        End If

        ' The carrier id is passed through Int32.Parse before it is appended, so a non-numeric
        ' value raises an exception instead of reaching the SQL text.
        If SearchParam.CarrierId <> -1 Then
            cmd.CommandText &= " AND tblOrderShipments.CarrierId = " & Int32.Parse(SearchParam.CarrierId).ToString()
        End If

        ' Sorting is added only when SortBy has non-blank text. The column names are quoted by
        ' BuildOrderByClause.
        If Not String.IsNullOrWhiteSpace(SearchParam.SortBy) Then
            cmd.CommandText &= " ORDER BY " & BuildOrderByClause(SearchParam.SortBy, SearchParam.SortMode)
        End If

        Try

            dr = cmd.ExecuteReader()
            ' Every row read replaces the previous result, so with several matches only the last
            ' row read is returned.
            While dr.Read()
                ThinOrderShipment = New ThinOrderShipment()
                ThinOrderShipment = Me.LoadOrderShipment(dr)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed only if it was opened. The connection and command are disposed
            ' whether the query succeeded or threw.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()

        End Try

        Return ThinOrderShipment

    End Function

    ''' <summary>
    ''' Turns a comma-separated SortBy list into a quoted ORDER BY list. Each item may end in its
    ''' own ASC or DESC, and dotted names are quoted part by part with
    ''' SqlCommandBuilder.QuoteIdentifier. Example: SortBy "o.Name desc, Carrier" with SortMode
    ''' "asc" gives "[o].[Name] DESC, [Carrier] ASC". SortMode is appended once at the end, so it
    ''' applies only to the last column.
    ''' </summary>
    Private Shared Function BuildOrderByClause(SortBy As String, SortMode As String) As String

        Using builder As New SqlCommandBuilder()
            Dim columns As String() = If(SortBy, "").Split(","c)
            For i As Integer = 0 To columns.Length - 1
                Dim item As String = columns(i).Trim()
                Dim itemDirection As String = ""
                Dim lastSpace As Integer = item.LastIndexOf(" "c)
                ' A value above 0 means there is a space inside the trimmed item. A single word
                ' gives -1, so it keeps no direction of its own.
                If lastSpace > 0 Then
                    Dim tail As String = item.Substring(lastSpace + 1).Trim().ToUpperInvariant()
                    If tail = "ASC" OrElse tail = "DESC" Then
                        itemDirection = " " & tail
                        item = item.Substring(0, lastSpace).Trim()
                    End If
                End If
                Dim parts As String() = item.Split("."c)
                For j As Integer = 0 To parts.Length - 1
                    ' Existing brackets are stripped before quoting, so "[Name]" and "Name" both
                    ' become "[Name]" rather than being quoted twice.
                    parts(j) = builder.QuoteIdentifier(parts(j).Trim().TrimStart("["c).TrimEnd("]"c))
                Next
                columns(i) = String.Join(".", parts) & itemDirection
            Next

            ' SortMode may only be empty, ASC or DESC, in any case. Anything else throws
            ' ArgumentException before any SQL is built.
            Dim direction As String = If(SortMode, "").Trim().ToUpperInvariant()
            If direction <> "" AndAlso direction <> "ASC" AndAlso direction <> "DESC" Then
                Throw New ArgumentException("Invalid sort mode.")
            End If

            Return String.Join(", ", columns) & " " & direction
        End Using

    End Function

    ''' <summary>
    ''' Inserts the shipment when its Id is -1 and updates it otherwise, then saves its lines
    ''' through SaveOrderShipmentLine on the same command. With no ContextCommand it opens its own
    ''' connection and transaction and commits, rolls back and disposes them itself. With a
    ''' ContextCommand it uses that command as given and leaves commit, rollback and disposal to the
    ''' caller.
    ''' </summary>
    Public Function SaveOrderShipment(OrderShipment As ThinOrderShipment, Optional ContextCommand As SqlCommand = Nothing) As ThinOrderShipment

        Dim cn As New SqlClient.SqlConnection(Me.ConnString)
        Dim DBManagerSettings As New DBManagerSettings(Me.ConnString)

        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlTransaction = Nothing
        Dim shipmentSetting As DataRow
        Dim UseTVWFForShipmentsTool As Boolean

        If ContextCommand Is Nothing Then
            cn = New SqlConnection(Me.ConnString)
            cmd = New SqlCommand()
            cn.Open()
            tx = cn.BeginTransaction()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tx
            ' Allows up to 300 seconds per statement, which covers the shipment statement and the
            ' line saves that share this command.
            cmd.CommandTimeout = 300
        Else
            cmd = ContextCommand
        End If

        ' The shipment settings are read through a separate DBManagerSettings, before the Try
        ' block and apart from this command.
        shipmentSetting = DBManagerSettings.GetShipmentSettings(Nothing)

        ' The setting's text is compared against the Boolean False, so VB converts it first. Any
        ' value that converts to True writes ShipmentType as 1 on both insert and update, and any
        ' other value writes NULL.
        If shipmentSetting("SyncTVWFForShipmentsTool").ToString() <> False Then
            UseTVWFForShipmentsTool = True
        Else
            UseTVWFForShipmentsTool = False
        End If

        Try
            ' An Id of -1 marks a shipment that has not been stored yet.
            If OrderShipment.Id = -1 Then

                ' The insert works on the result of DeepClone. That object, with its new Id, is
                ' what the method returns, not the object passed in.
                OrderShipment = OrderShipment.DeepClone

                If ContextCommand Is Nothing Then
                    ' The next id is taken from tblOrderShipments.OrderShipmentId. The command is
                    ' passed along only when a caller's command is in use.
                    OrderShipment.Id() = MyBase.GetNextID("tblOrderShipments", "OrderShipmentId")
                Else
                    OrderShipment.Id() = MyBase.GetNextID("tblOrderShipments", "OrderShipmentId", cmd)
                End If

                ' The values appended below must follow this column list exactly. Each branch
                ' therefore adds the same number of values and the commas that separate them.
                cmd.CommandText = "INSERT INTO tblOrderShipments ( OrderShipmentId,Name,ShipmentDate,CarrierId,TransportServiceId,DateClosed,ClosedBy,PartialDateClosed,PartialClosedBy,ShipmentType,TrailerNumber,LoadNumber) " _
                                    & "VALUES (" & DBManagerCommon.FormatSQLString(OrderShipment.Id) & ", " _
                                    & DBManagerCommon.FormatSQLString(OrderShipment.Name) & ", " _
                                    & DBManagerCommon.FormatSQLString(OrderShipment.ShipmentDate) & ", "

                ' CarrierId is written only when a transport service is also present. With no
                ' transport service, both columns are NULL even if Carrier is set. With a
                ' transport service but no Carrier, only CarrierId is NULL.
                If OrderShipment.TransportService Is Nothing Then
                    cmd.CommandText &= "NULL,"
                    cmd.CommandText &= "NULL "
                ElseIf OrderShipment.Carrier Is Nothing Then
                    cmd.CommandText &= "NULL,"
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.TransportService.Id)
                Else
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.Carrier.Id) & ","
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.TransportService.Id)
                End If

                ' DateClosed and ClosedBy are written as a pair. ClosedBy is dropped to NULL
                ' whenever DateClosed is Nothing.
                If OrderShipment.DateClosed IsNot Nothing Then
                    cmd.CommandText &= "," & DBManagerCommon.FormatSQLString(OrderShipment.DateClosed) & ","
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.ClosedBy) & ""

                Else
                    cmd.CommandText &= ", NULL,"
                    cmd.CommandText &= "NULL"
                End If

                ' The partial close follows the same pairing. Its trailing comma comes before the
                ' ShipmentType value that follows.
                If OrderShipment.PartialDateClosed IsNot Nothing Then
                    cmd.CommandText &= "," & DBManagerCommon.FormatSQLString(OrderShipment.PartialDateClosed) & ","
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.PartialClosedBy) & ","

                Else
                    cmd.CommandText &= ", NULL,"
                    cmd.CommandText &= "NULL,"
                End If

                If UseTVWFForShipmentsTool Then
                    cmd.CommandText &= "1,"
                Else
                    cmd.CommandText &= "NULL,"
                End If

                ' TrailerNumber and LoadNumber are stored only when both are non-empty. If either
                ' one is missing, both columns become NULL.
                If Not String.IsNullOrEmpty(OrderShipment.TrailerNumber) And Not String.IsNullOrEmpty(OrderShipment.LoadNumber) Then
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.TrailerNumber) & ","
                    cmd.CommandText &= DBManagerCommon.FormatSQLString(OrderShipment.LoadNumber) & ""

                Else
                    cmd.CommandText &= "NULL,"
                    cmd.CommandText &= "NULL"

                End If

                ' Closes the VALUES list after the twelfth value.
                cmd.CommandText &= ")"

                cmd.ExecuteNonQuery()

            Else

                ' The update sets every column that the insert writes except the id. It follows
                ' the same null rules, so an insert and an update of the same object leave the
                ' same column values.
                cmd.CommandText = "UPDATE tblOrderShipments SET  Name = " & DBManagerCommon.FormatSQLString(OrderShipment.Name) & ", " &
                     " ShipmentDate = " & DBManagerCommon.FormatSQLString(OrderShipment.ShipmentDate) & ", "

                If OrderShipment.TransportService Is Nothing Then
                    cmd.CommandText &= "CarrierId = NULL,"
                    cmd.CommandText &= "TransportServiceId = NULL "
                ElseIf OrderShipment.Carrier Is Nothing Then
                    cmd.CommandText &= "CarrierId = NULL,"
                    cmd.CommandText &= "TransportServiceId = " & DBManagerCommon.FormatSQLString(OrderShipment.TransportService.Id)
                Else
                    cmd.CommandText &= "CarrierId = " & DBManagerCommon.FormatSQLString(OrderShipment.Carrier.Id) & ","
                    cmd.CommandText &= "TransportServiceId = " & DBManagerCommon.FormatSQLString(OrderShipment.TransportService.Id)
                End If

                If OrderShipment.DateClosed IsNot Nothing Then
                    cmd.CommandText &= ", DateClosed = " & DBManagerCommon.FormatSQLString(OrderShipment.DateClosed) & ","
                    cmd.CommandText &= "ClosedBy = " & DBManagerCommon.FormatSQLString(OrderShipment.ClosedBy) & ""
                Else
                    cmd.CommandText &= ", DateClosed = NULL,"
                    cmd.CommandText &= "ClosedBy = NULL"
                End If

                If OrderShipment.PartialDateClosed IsNot Nothing Then
                    cmd.CommandText &= ", PartialDateClosed = " & DBManagerCommon.FormatSQLString(OrderShipment.PartialDateClosed) & ","
                    cmd.CommandText &= "PartialClosedBy = " & DBManagerCommon.FormatSQLString(OrderShipment.PartialClosedBy) & ""
                Else
                    cmd.CommandText &= ", PartialDateClosed = NULL,"
                    cmd.CommandText &= "PartialClosedBy = NULL"
                End If

                If UseTVWFForShipmentsTool Then
                    cmd.CommandText &= ", ShipmentType = 1"
                Else
                    cmd.CommandText &= ", ShipmentType = NULL"
                End If

                If Not String.IsNullOrEmpty(OrderShipment.TrailerNumber) And Not String.IsNullOrEmpty(OrderShipment.LoadNumber) Then
                    cmd.CommandText &= ", TrailerNumber = " & DBManagerCommon.FormatSQLString(OrderShipment.TrailerNumber) & ""
                    cmd.CommandText &= ", LoadNumber = " & DBManagerCommon.FormatSQLString(OrderShipment.LoadNumber) & ""
                Else
                    cmd.CommandText &= ", TrailerNumber = NULL"
                    cmd.CommandText &= ", LoadNumber = NULL"
                End If

                ' If no row has this Id, nothing is updated and no error is raised.
                cmd.CommandText &= " WHERE OrderShipmentId = " & DBManagerCommon.FormatSQLString(OrderShipment.Id)

                cmd.ExecuteNonQuery()
            End If

            ' Lines are saved only when there is at least one. Existing lines are not touched here
            ' when the list is empty or Nothing.
            If OrderShipment.Lines IsNot Nothing AndAlso OrderShipment.Lines.Count > 0 Then
                SaveOrderShipmentLine(OrderShipment, cmd)
            End If

            ' The commit happens only when this method opened the transaction, after both the
            ' shipment and its lines succeed.
            If ContextCommand Is Nothing Then
                tx.Commit()
            End If

        Catch ex As Exception
            ' When a caller's command is in use, the exception is rethrown without a rollback, so
            ' the caller decides what happens to its transaction.
            If ContextCommand Is Nothing Then
                tx.Rollback()
            End If

            Throw ex
        Finally
            ' Only the connection and command created here are disposed. The caller's command
            ' stays usable.
            If ContextCommand Is Nothing Then
                cn.Close()
                cn.Dispose()
                cmd.Dispose()
            End If
        End Try

        ' After an insert this returns the cloned object carrying the new Id. After an update it
        ' returns the object that was passed in.
        Return OrderShipment

    End Function

    ''' <summary>
    ''' Inserts one tblOrderShipmentAirWaybills row per DataTable row on the supplied Command, which
    ''' must be non-Nothing and ready to execute. The customer comes from the row's "comercia"
    ''' value, and DateCreated is the server's GETDATE(). An empty table inserts nothing and returns
    ''' True. Any failure is rethrown, and no transaction is begun or committed here.
    ''' </summary>
    Public Function SaveOrderShipmentAirWaybills(dtShipmentLinesSerialNumbers As DataTable, OrderShipmentId As Integer, Optional Command As SqlCommand = Nothing) As Boolean

        Dim DBManagerCustomers As New DBManagerCustomers(ConnString)

        Try
            For Each row As DataRow In dtShipmentLinesSerialNumbers.Rows
                Dim customer As New ThinCustomer()
                customer = DBManagerCustomers.GetThinCustomer(row("comercia"))

                ' Column mapping: awb goes to AWBNumber, guiam to MasterAWBNumber, guia to
                ' HomeAWBNumber, and aao to AirWaybillArrivalNumber.
                Command.CommandText = "INSERT INTO tblOrderShipmentAirWaybills (OrderShipmentId,CustomerId,AWBNumber,MasterAWBNumber,HomeAWBNumber,AirWaybillArrivalNumber,DateCreated) " _
                                          & "VALUES (" & DBManagerCommon.FormatSQLString(OrderShipmentId) & ", " _
                                          & DBManagerCommon.FormatSQLString(customer.Id) & ", " _
                                          & DBManagerCommon.FormatSQLString(row("awb")) & ", " _
                                          & DBManagerCommon.FormatSQLString(row("guiam")) & ", " _
                                          & DBManagerCommon.FormatSQLString(row("guia")) & ", " _
                                          & DBManagerCommon.FormatSQLString(row("aao")) & ", " _
                                          & "GETDATE())"
                Command.ExecuteNonQuery()
            Next

        Catch ex As Exception
            Throw ex
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Maps the reader's current row to a line, so the caller must already have called Read.
    ''' FullBoxes is read as a Double while Boxes is an Int32.
    ''' </summary>
    Protected Function LoadThinOrderShipmentLine(DataReader As IDataReader) As ThinOrderShipmentLine

        Dim orderShipmentLine As New ThinOrderShipmentLine()

        orderShipmentLine.Id = DBManagerCommon.Cast(DataReader("OrderShipmentLineId"), TypeCode.Int32, False)
        orderShipmentLine.OrderShipmentId = DBManagerCommon.Cast(DataReader("OrderShipmentId"), TypeCode.Int32, False)
        orderShipmentLine.OrderLineId = DBManagerCommon.Cast(DataReader("OrderLineId"), TypeCode.Int32, False)
        orderShipmentLine.Boxes = DBManagerCommon.Cast(DataReader("Boxes"), TypeCode.Int32, False)
        orderShipmentLine.FullBoxes = DBManagerCommon.Cast(DataReader("FullBoxes"), TypeCode.Double, False)
        orderShipmentLine.LineNumber = DBManagerCommon.Cast(DataReader("LineNumber"), TypeCode.Int32, False)

        Return orderShipmentLine

    End Function

    ''' <summary>
    ''' Fetches a single shipment line by its id and returns Nothing when no row has that id.
    ''' </summary>
    Public Function GetThinOrderShipmentLine(OrderShipmentLineId As Integer) As ThinOrderShipmentLine

        Dim cn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim orderShipmentLine As ThinOrderShipmentLine = Nothing

        cn.Open()

        cmd.Connection = cn
        ' The id is an Integer, so only digits and an optional sign reach the SQL text.
        cmd.CommandText = "SELECT * FROM tblOrderShipmentLines WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString()

        Try

            dr = cmd.ExecuteReader()

            ' Only the first row is read, since OrderShipmentLineId identifies one line.
            If dr.Read() Then
                orderShipmentLine = LoadThinOrderShipmentLine(dr)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return orderShipmentLine

    End Function

End Class
