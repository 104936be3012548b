' Reads and writes shipment lines in tblOrderShipmentLines, their serial-number rows in
' tblOrderShipmentLinesSerialNumbers, and the box totals and export counter on tblOrderShipments.
' The readers open their own connection, map each row through LoadThinOrderShipmentLine and close
' everything in Finally, except the ByOrderShipment reader, which runs on the caller's command.
' The savers either open their own connection and transaction or run on a command the caller
' passes in, so that several saves share one transaction that the caller commits. New lines take a
' LineNumber from GetNextLineNumber before the insert, and the generated identity is copied back
' onto the entity. Every line insert or update is followed by recomputing the parent shipment's
' Boxes and FullBoxes from all of its lines.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports Newtonsoft.Json


Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

#Region "OrderShipment"


    ''' <summary>
    ''' Returns the lines of one shipment, or an empty list when it has none; the integer goes
    ''' straight into the WHERE text.
    ''' </summary>
    Public Function GetThinOrderShipmentLines(ByVal OrderShipmentId As Integer) As List(Of ThinOrderShipmentLine)

        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim dr As SqlDataReader
        Dim orderShipmentLines As New List(Of ThinOrderShipmentLine)
        Dim orderShipmentLine As New ThinOrderShipmentLine


        cnn.Open()

        cmm.Connection = cnn

        cmm.CommandText = _
            "SELECT * FROM tblOrderShipmentLines WHERE OrderShipmentId = " & OrderShipmentId.ToString

        Try

            dr = cmm.ExecuteReader

            ' Each row is mapped while the reader is positioned on it; LoadThinOrderShipmentLine
            ' must only read the current row.
            While dr.Read

                orderShipmentLine = Me.LoadThinOrderShipmentLine(dr)
                orderShipmentLines.Add(orderShipmentLine)
            End While


        Catch ex As Exception

            Throw ex
        Finally

            ' The reader is closed only if it is still open, and the connection is closed
            ' afterwards, so both are released on success and on error.
            If dr IsNot Nothing Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

            cnn.Close()
            cnn.Dispose()
            cmm.Dispose()

        End Try

        Return orderShipmentLines

    End Function

    ''' <summary>
    ''' The parameterless overload returns every line of every shipment, with no filter.
    ''' </summary>
    Public Function GetThinOrderShipmentLines() As List(Of ThinOrderShipmentLine)

        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim dr As SqlDataReader
        Dim orderShipmentLines As New List(Of ThinOrderShipmentLine)


        cnn.Open()

        cmm.Connection = cnn

        cmm.CommandText = _
            "SELECT * FROM tblOrderShipmentLines"

        Try

            dr = cmm.ExecuteReader

            While dr.Read

                orderShipmentLines.Add(Me.LoadThinOrderShipmentLine(dr))
            End While


        Catch ex As Exception

            Throw ex
        Finally

            If dr IsNot Nothing Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

            cnn.Close()
            cnn.Dispose()
            cmm.Dispose()

        End Try

        Return orderShipmentLines

    End Function

    Public Function GetThinOrderShipmentLines(ByVal OrderShipmentId As String) As List(Of ThinOrderShipmentLine)

        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim dr As SqlDataReader
        Dim orderShipmentLines As New List(Of ThinOrderShipmentLine)
        Dim idParameters As New List(Of String)


        cnn.Open()

        cmm.Connection = cnn

        For Each idPart As String In OrderShipmentId.Split(","c)
            If idPart.Trim <> "" Then
                ' The names are numbered by how many ids have been accepted so far, so they stay
                ' consecutive even when blank parts are skipped.
                Dim parameterName As String = "@OrderShipmentId" & idParameters.Count.ToString
                ' The values are sent as trimmed strings, and SQL Server converts them when it
                ' compares them with OrderShipmentId.
                cmm.Parameters.AddWithValue(parameterName, idPart.Trim)
                idParameters.Add(parameterName)
            End If
        Next

        cmm.CommandText = _
            "SELECT * FROM tblOrderShipmentLines where OrderShipmentId in (" & String.Join(",", idParameters) & ")"

        Try

            dr = cmm.ExecuteReader

            While dr.Read

                orderShipmentLines.Add(Me.LoadThinOrderShipmentLine(dr))
            End While


        Catch ex As Exception

            Throw ex
        Finally

            If dr IsNot Nothing Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

            cnn.Close()
            cnn.Dispose()
            cmm.Dispose()

        End Try

        Return orderShipmentLines

    End Function


    ''' <summary>
    ''' Runs on the caller's command, so it uses the caller's connection and any transaction the
    ''' caller set. It overwrites CommandText but never disposes the command or the connection.
    ''' </summary>
    Public Function GetThinOrderShipmentLinesByOrderShipment(ByVal OrderShipmentId As Integer, ByRef Command As SqlCommand) As List(Of ThinOrderShipmentLine)

        Dim dr As SqlDataReader
        Dim orderShipmentLines As New List(Of ThinOrderShipmentLine)

        Command.CommandText = _
            "SELECT * FROM tblOrderShipmentLines WHERE OrderShipmentId = " & OrderShipmentId.ToString

        Try

            dr = Command.ExecuteReader

            While dr.Read

                orderShipmentLines.Add(Me.LoadThinOrderShipmentLine(dr))
            End While


        Catch ex As Exception

            Throw ex
        Finally

            ' Only the reader is closed here, which frees the caller's connection so that its
            ' command can run the next statement.
            If dr IsNot Nothing Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

        End Try

        Return orderShipmentLines

    End Function


    ''' <summary>
    ''' Saves a batch of lines through the single-line upsert and writes each returned id onto its
    ''' entity. Without ContextCommand it owns a connection and a transaction with a 300-second
    ''' timeout, so the whole batch commits or rolls back together. With ContextCommand, commit,
    ''' rollback and disposal are left to the caller. The same list instance is returned.
    ''' </summary>
    Public Function SaveOrderShipmentLines(ByVal OrderShipmentLines As List(Of ThinOrderShipmentLine),
                                           Optional ByVal ContextCommand As SqlCommand = Nothing, Optional ByVal OverwriteExistingLines As Boolean = False) As List(Of ThinOrderShipmentLine)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim Tx As SqlTransaction

        If ContextCommand Is Nothing Then
            cnn = New SqlConnection(ConnString)
            cmm = New SqlCommand
            cnn.Open()
            Tx = cnn.BeginTransaction()
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.Transaction = Tx
            cmm.CommandTimeout = 300
        Else
            cmm = ContextCommand
        End If

        Try

            For Each orderShipmentLine As ThinOrderShipmentLine In OrderShipmentLines
                ' OverwriteExistingLines is passed through to each line: True replaces the stored
                ' box counts and False adds to them.
                orderShipmentLine.Id = SaveOrderShipmentLine(orderShipmentLine, cmm, OverwriteExistingLines)
            Next

            ' The method commits only when it started the transaction itself.
            If ContextCommand Is Nothing Then
                Tx.Commit()
            End If

        Catch ex As Exception
            If ContextCommand Is Nothing Then
                Tx.Rollback()
            End If
            Throw ex
        Finally
            ' Only objects created by this method are disposed, so a caller's command stays usable
            ' afterwards.
            If ContextCommand Is Nothing Then
                cnn.Close()
                cnn.Dispose()
                cmm.Dispose()
            End If

        End Try

        Return OrderShipmentLines

    End Function


    ''' <summary>
    ''' Serializes the whole partialization list to one JSON string with Newtonsoft defaults and
    ''' passes it, with the user name, to the stored procedure SaveShipmentParcialization. It
    ''' follows the same rule as the batch save: it owns the transaction only when no ContextCommand
    ''' is given.
    ''' </summary>
    Public Sub SaveShipmentParcialization(ByVal OrderShipmentLinesPartializations As List(Of ThinOrdershipmentLinePartialization), ByVal user As String, Optional ByVal ContextCommand As SqlCommand = Nothing)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim Tx As SqlTransaction

        If ContextCommand Is Nothing Then
            cnn = New SqlConnection(ConnString)
            cmm = New SqlCommand
            cnn.Open()
            Tx = cnn.BeginTransaction()
            cmm.Connection = cnn
            cmm.CommandType = CommandType.StoredProcedure
            cmm.Transaction = Tx
            cmm.CommandTimeout = 300
        Else
            cmm = ContextCommand
        End If

        Try

            Dim JSONstring = JsonConvert.SerializeObject(OrderShipmentLinesPartializations)

            ' The command type is set again here because a caller's command may arrive as Text.
            ' After return, that command is left with CommandType StoredProcedure and these two
            ' parameters.
            cmm.CommandType = CommandType.StoredProcedure
            cmm.CommandText = "SaveShipmentParcialization"
            cmm.Parameters.AddWithValue("@OrderShipmentLinesPartializations", JSONstring.ToString)
            cmm.Parameters.AddWithValue("@UserName", user)
            cmm.ExecuteNonQuery()


            If ContextCommand Is Nothing Then
                Tx.Commit()
            End If

        Catch ex As Exception
            If ContextCommand Is Nothing Then
                Tx.Rollback()
            End If
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                cnn.Close()
                cnn.Dispose()
                cmm.Dispose()
            End If

        End Try


    End Sub


    ''' <summary>
    ''' Saves every line of a whole shipment. Each line gets the shipment id; a line with Id -1 is
    ''' inserted and its serial numbers are saved, and any other line has its boxes added to the
    ''' stored row. The same shipment object is returned, with the new line ids filled in.
    ''' </summary>
    Public Function SaveOrderShipmentLine(ByVal OrderShipment As ThinOrderShipment,
                                          ByRef Command As SqlCommand) As ThinOrderShipment
        Dim sql As String
        Dim LineNumber As Long

        For Each orderShipmentLine In OrderShipment.Lines

            orderShipmentLine.OrderShipmentId = OrderShipment.Id

            ' -1 marks an unsaved line. Unlike the single-line overload, this overload does not
            ' look up an existing row by OrderLineId.
            If orderShipmentLine.Id = -1 Then
                ' Es un nuevo Renglon
                LineNumber = Me.GetNextLineNumber(OrderShipment.Id, Command)

                If LineNumber = 0 Then
                    LineNumber = LineNumber + 1
                End If

                orderShipmentLine.LineNumber = LineNumber

                Command.CommandText = _
                    "INSERT INTO tblOrderShipmentLines (" & _
                    "OrderShipmentId," & _
                    "OrderLineId," & _
                    "Boxes," & _
                    "FullBoxes," & _
                    "LineNumber" & _
                    ") " & _
                "VALUES (" & _
                    Me.FormatSQLString(OrderShipment.Id) & ", " & _
                    Me.FormatSQLString(orderShipmentLine.OrderLineId) & ", " & _
                    Me.FormatSQLString(orderShipmentLine.Boxes) & ", " & _
                    Me.FormatSQLString(orderShipmentLine.FullBoxes) & ", " & _
                    Me.FormatSQLString(orderShipmentLine.LineNumber) & _
                ") "

                Command.ExecuteNonQuery()

                ' Read right after the insert on the same connection, so that @@IDENTITY yields
                ' the new line's id, which the serial-number save then needs.
                Command.CommandText = " SELECT @@IDENTITY "
                orderShipmentLine.Id = Integer.Parse(Command.ExecuteScalar())


                'Save Serial Numbers 
                orderShipmentLine = Me.SaveOrderShipmenLinesSerialNumbers(orderShipmentLine, Command)
                'Save Serial Numbers End


            Else
                ' Es un renglon Existente
                Command.CommandText = _
                    "UPDATE tblOrderShipmentLines SET " & _
                    "OrderShipmentId = " & Me.FormatSQLString(OrderShipment.Id) & ", " & _
                    "OrderLineId = " & Me.FormatSQLString(orderShipmentLine.OrderLineId) & ", " & _
                    "Boxes = Boxes + " & Me.FormatSQLString(orderShipmentLine.Boxes) & ", " & _
                    "FullBoxes = FullBoxes + " & Me.FormatSQLString(orderShipmentLine.FullBoxes) & _
                    " WHERE OrderShipmentLineId = " & Me.FormatSQLString(orderShipmentLine.Id)
                ' An existing line's counts are increased, not replaced. For example, a stored
                ' Boxes of 4 and an entity Boxes of 2 give 6.
                Command.ExecuteNonQuery()

            End If

            ' The totals are recomputed from all lines of the shipment after every line, so the
            ' shipment's Boxes and FullBoxes always equal the sum of its lines. IsNull gives 0
            ' when no lines remain.
            Command.CommandText = _
                "UPDATE tblOrderShipments SET " & _
                " Boxes = (SELECT IsNull(SUM(Boxes),0) FROM tblOrderShipmentLines WHERE OrderShipmentId = tblOrderShipments.OrderShipmentId), " & _
                " FullBoxes = (SELECT IsNull(SUM(FullBoxes),0) FROM tblOrderShipmentLines WHERE OrderShipmentId = tblOrderShipments.OrderShipmentId) " & _
                " WHERE OrderShipmentId = " & Me.FormatSQLString(OrderShipment.Id)
            Command.ExecuteNonQuery()

        Next

        Return OrderShipment

    End Function

    ''' <summary>
    ''' Inserts each serial number attached to a newly inserted line. It must run after that insert,
    ''' because OrderShipmentLine.Id, which is copied into every serial row, only holds the new
    ''' identity at that point. A Nothing or empty collection inserts nothing.
    ''' </summary>
    Public Function SaveOrderShipmenLinesSerialNumbers(ByVal OrderShipmentLine As ThinOrderShipmentLine, ByRef Command As SqlCommand) As ThinOrderShipmentLine


        Dim Sql As String
        Dim ExecutionOk As Boolean = True

        If OrderShipmentLine.OrderShipmentSerialNumbers IsNot Nothing AndAlso OrderShipmentLine.OrderShipmentSerialNumbers.Count > 0 Then

            For Each currentOSSN As ThinOrderShipmentLinesSerialNumber In OrderShipmentLine.OrderShipmentSerialNumbers

                currentOSSN.OrderShipmentLineId = OrderShipmentLine.Id

                Sql = _
                "INSERT INTO tblOrderShipmentLinesSerialNumbers " & _
                " (OrderShipmentLineId,SerialNumber,Consecutive,LineNumber,ExtraSerialNumber,Boxes,FullBoxes,AWBNumber,AirwaybillArrivalOrder, SerialNumberItem, MasterAWBNumber, HomeAWBNumber) " & _
                " VALUES ( " & _
                "@OrderShipmentLineId,@SerialNumber,@Consecutive,@LineNumber,@ExtraSerialNumber,@Boxes,@FullBoxes,@AWBNumber,@AirwaybillArrivalOrder,@SerialNumberItem,@MasterAWBNumber,@HomeAWBNumber" & _
                " )"

                Try
                    ' Each row gets its own parameterized command on Command's connection,
                    ' transaction and timeout. Command's CommandText is left alone, and it is then
                    ' used for the identity read.
                    Using insertCommand As New SqlCommand(Sql, Command.Connection, Command.Transaction)
                        insertCommand.CommandTimeout = Command.CommandTimeout
                        insertCommand.Parameters.AddWithValue("@OrderShipmentLineId", ParameterValue(currentOSSN.OrderShipmentLineId))
                        insertCommand.Parameters.AddWithValue("@SerialNumber", ParameterValue(currentOSSN.SerialNumber))
                        insertCommand.Parameters.AddWithValue("@Consecutive", ParameterValue(currentOSSN.Consecutive))
                        insertCommand.Parameters.AddWithValue("@LineNumber", ParameterValue(currentOSSN.LineNumber))
                        insertCommand.Parameters.AddWithValue("@ExtraSerialNumber", ParameterValue(currentOSSN.ExtraSerialNumber))
                        insertCommand.Parameters.AddWithValue("@Boxes", ParameterValue(currentOSSN.Boxes))
                        insertCommand.Parameters.AddWithValue("@FullBoxes", ParameterValue(currentOSSN.FullBoxes))
                        insertCommand.Parameters.AddWithValue("@AWBNumber", ParameterValue(currentOSSN.AWBNumber))
                        insertCommand.Parameters.AddWithValue("@AirwaybillArrivalOrder", ParameterValue(currentOSSN.AirwaybillArrivalOrder))

                        ' In Visual Basic, Nothing compares equal to "", so both an empty and a
                        ' missing SerialNumberItem are stored as NULL.
                        If currentOSSN.SerialNumberItem <> "" Then
                            insertCommand.Parameters.AddWithValue("@SerialNumberItem", ParameterValue(currentOSSN.SerialNumberItem))
                        Else
                            insertCommand.Parameters.AddWithValue("@SerialNumberItem", DBNull.Value)
                        End If

                        insertCommand.Parameters.AddWithValue("@MasterAWBNumber", ParameterValue(currentOSSN.MasterAWBNumber))
                        insertCommand.Parameters.AddWithValue("@HomeAWBNumber", ParameterValue(currentOSSN.HomeAWBNumber))

                        insertCommand.ExecuteNonQuery()
                    End Using
                    ' Queried on the same connection straight after the insert, so @@IDENTITY
                    ' returns the serial row's id.
                    Command.CommandText = " SELECT @@IDENTITY "
                    currentOSSN.Id = Integer.Parse(Command.ExecuteScalar())

                Catch ex As Exception
                    ExecutionOk = False
                    ' Rethrowing stops the loop. Rows already inserted stay in the caller's
                    ' transaction, and their fate depends on whether the caller rolls back.
                    Throw ex
                End Try

            Next


        End If

        Return OrderShipmentLine

    End Function

    ''' <summary>
    ''' Turns Nothing into DBNull.Value, because a SqlParameter whose Value is Nothing is treated as
    ''' not supplied instead of as NULL.
    ''' </summary>
    Private Shared Function ParameterValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

    ''' <summary>
    ''' Upserts one line keyed by OrderShipmentId and OrderLineId. Any Id already on the entity is
    ''' ignored and replaced by the looked-up one. A missing row is inserted with the next
    ''' LineNumber, and an existing row is updated. Serial numbers are not saved here. Returns the
    ''' line's id.
    ''' </summary>
    Public Function SaveOrderShipmentLine(ByVal OrderShipmentLine As ThinOrderShipmentLine, ByRef Command As SqlCommand, Optional ByVal OverwriteExistingLines As Boolean = False) As Integer
        Dim sql As String
        Dim LineNumber As Long

        sql = "SELECT OrderShipmentLineId FROM tblOrderShipmentLines WHERE OrderShipmentId = " & OrderShipmentLine.OrderShipmentId.ToString & " AND OrderLineId = " & OrderShipmentLine.OrderLineId.ToString
        Dim TempOSLID As Object = Me.GetScalar(sql, Command)

        ' No row (Nothing) and a NULL value both become -1, the marker that selects the insert
        ' branch below.
        If TempOSLID Is Nothing Or TempOSLID Is DBNull.Value Then
            TempOSLID = -1
        End If

        OrderShipmentLine.Id = TempOSLID

        If OrderShipmentLine.Id = -1 Then

            LineNumber = GetNextLineNumber(OrderShipmentLine.OrderShipmentId, Command)

            If LineNumber = 0 Then
                LineNumber = LineNumber + 1
            End If

            OrderShipmentLine.LineNumber = LineNumber

            Command.CommandText = _
                "INSERT INTO tblOrderShipmentLines (" & _
                "OrderShipmentId," & _
                "OrderLineId," & _
                "Boxes," & _
                "FullBoxes," & _
                "LineNumber" & _
                ") " & _
            "VALUES (" & _
                Me.FormatSQLString(OrderShipmentLine.OrderShipmentId) & ", " & _
                Me.FormatSQLString(OrderShipmentLine.OrderLineId) & ", " & _
                Me.FormatSQLString(OrderShipmentLine.Boxes) & ", " & _
                Me.FormatSQLString(OrderShipmentLine.FullBoxes) & ", " & _
                Me.FormatSQLString(OrderShipmentLine.LineNumber) & _
            ") "

            ' The insert and SCOPE_IDENTITY run as one batch, so ExecuteScalar returns the id
            ' generated by this insert.
            Command.CommandText &= "; SELECT SCOPE_IDENTITY() "
            OrderShipmentLine.Id = Integer.Parse(Command.ExecuteScalar())

        Else
            ' OverwriteExistingLines chooses the SET form. With stored Boxes 4 and entity Boxes 2,
            ' False produces "Boxes = Boxes + 2", giving 6, and True produces "Boxes = 2", giving
            ' 2.
            Command.CommandText = _
                "UPDATE tblOrderShipmentLines SET " & _
                "OrderShipmentId = " & Me.FormatSQLString(OrderShipmentLine.OrderShipmentId) & ", " & _
                "OrderLineId = " & Me.FormatSQLString(OrderShipmentLine.OrderLineId) & ", " & _
                "Boxes = " & IIf(OverwriteExistingLines, "", "Boxes + ") & Me.FormatSQLString(OrderShipmentLine.Boxes) & ", " & _
                "FullBoxes = " & IIf(OverwriteExistingLines, "", "FullBoxes + ") & Me.FormatSQLString(OrderShipmentLine.FullBoxes) & _
                " WHERE OrderShipmentLineId = " & Me.FormatSQLString(OrderShipmentLine.Id)
            Command.ExecuteNonQuery()

        End If

        ' Keeps the shipment totals equal to the sum of its lines after every single-line save.
        Command.CommandText = _
                    "UPDATE tblOrderShipments SET " & _
                    " Boxes = (SELECT IsNull(SUM(Boxes),0) FROM tblOrderShipmentLines WHERE OrderShipmentId = tblOrderShipments.OrderShipmentId), " & _
                    " FullBoxes = (SELECT IsNull(SUM(FullBoxes),0) FROM tblOrderShipmentLines WHERE OrderShipmentId = tblOrderShipments.OrderShipmentId) " & _
                    " WHERE OrderShipmentId = " & Me.FormatSQLString(OrderShipmentLine.OrderShipmentId)
        Command.ExecuteNonQuery()

        Return OrderShipmentLine.Id
    End Function


    ''' <summary>
    ''' Reads companyTypeId and allowPartializationsOnShipments from the first row of the settings
    ''' tables. It calls MRPCreateShipPlanningLine for the line only for a supplier company that
    ''' allows partializations on shipments.
    ''' </summary>
    Private Sub SaveOrdershipmentPlanning(ByVal OrderShipmentLine As ThinOrderShipmentLine, ByRef Command As SqlCommand)
        Dim sql As String

        sql = " SELECT companyTypeId FROM [Settings.General] "
        Dim companyTypeId As Integer = Convert.ToInt32(GetScalar(sql, Command))

        sql = " SELECT allowPartializationsOnShipments FROM [settings.Shipment] "
        Dim allowPartializationsOnShipments = Convert.ToBoolean(GetScalar(sql, Command))

        If companyTypeId = CompanyType.Supplier And allowPartializationsOnShipments Then
            Command.CommandText = "MRPCreateShipPlanningLine"
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.AddWithValue("@OrderShipmentLineId", OrderShipmentLine.Id)
            Command.Parameters.AddWithValue("@LineId", OrderShipmentLine.OrderLineId)
            Command.Parameters.AddWithValue("@Boxes", OrderShipmentLine.Boxes)
            ' The modifying user is preferred, and the creator is used when ModifiedBy is Nothing
            ' or empty.
            If String.IsNullOrEmpty(OrderShipmentLine.ModifiedBy) Then
                Command.Parameters.AddWithValue("@UserName", OrderShipmentLine.CreatedBy)
            Else
                Command.Parameters.AddWithValue("@UserName", OrderShipmentLine.ModifiedBy)
            End If
            Command.ExecuteNonQuery()
            ' The parameters are cleared so that the next text statement on this shared command
            ' does not carry them.
            Command.Parameters.Clear()
        End If

        ' The command type is reset to Text on both paths, because the callers go on to issue text
        ' statements on the same command.
        Command.CommandType = CommandType.Text

    End Sub

    Public Function GetNextLineNumber(OrderShipmentId As Integer, ByRef Command As SqlCommand) As Long

        Dim sql As String = ""
        Dim Returnvalue As Object
        Dim iLineNumber As Long = 0

        sql = "SELECT MAX(LineNumber) + 1 AS MaxId " & _
            "FROM tblOrderShipmentLines " & _
            "WHERE OrderShipmentId = " & OrderShipmentId.ToString

        Command.CommandText = sql
        ' MAX over no rows yields NULL, which arrives as DBNull, and that case returns 0.
        If Command.ExecuteScalar Is Nothing OrElse Command.ExecuteScalar Is DBNull.Value Then
            iLineNumber = 0
        Else
            iLineNumber = Long.Parse(Command.ExecuteScalar())
        End If

        Return iLineNumber
    End Function


    ''' <summary>
    ''' Increments the shipment's Exported counter and stamps LastDateExported with the server's
    ''' GETDATE(). It then reads back the new count on the same connection, without a transaction.
    ''' For example, a counter of 2 returns 3.
    ''' </summary>
    Public Function SetOrderShipmentExportedDate(OrderShipmentId As Integer) As Integer
        Dim cnnSetOrderShipmentExportedDate As New SqlConnection(Me.ConnString)
        Dim cmmSetOrderShipmentExportedDate As New SqlCommand
        Dim timesExported As Integer

        cnnSetOrderShipmentExportedDate.Open()
        cmmSetOrderShipmentExportedDate.Connection = cnnSetOrderShipmentExportedDate


        cmmSetOrderShipmentExportedDate.CommandText = "UPDATE tblOrderShipments SET LastDateExported = GETDATE(), " & _
                                " Exported = Exported + 1 " & _
                                " WHERE OrderShipmentId = " & OrderShipmentId.ToString

        Try
            cmmSetOrderShipmentExportedDate.ExecuteNonQuery()
            ' If no shipment matches, the update changes nothing, ExecuteScalar returns Nothing,
            ' and the result converts to 0.
            timesExported = GetExported(OrderShipmentId, cmmSetOrderShipmentExportedDate)

        Catch ex As Exception
            Throw ex
        Finally
            cnnSetOrderShipmentExportedDate.Close()
            cnnSetOrderShipmentExportedDate.Dispose()
            cmmSetOrderShipmentExportedDate.Dispose()

        End Try

        Return timesExported

    End Function

    ''' <summary>
    ''' Any error during the read is swallowed and returned as -1. For example, a NULL Exported
    ''' stays NULL after the increment, cannot convert to Integer, and so yields -1.
    ''' </summary>
    Public Function GetExported(OrderShipmentId As Integer, Command As SqlCommand) As Integer
        Try

            Command.CommandText = "SELECT Exported FROM tblOrderShipments WHERE OrderShipmentId = " & OrderShipmentId.ToString
            Return Command.ExecuteScalar()

        Catch ex As Exception
            Return -1
        End Try

    End Function

#End Region

End Class
