' Persists package delivery activities and reconciles order shipment lines against rows from a
' shipment file. It also provides the queries and helper SQL fragments that feed that
' reconciliation. GetRealShipmentFile is the core: it matches each expected line to file rows
' through DataTable.Select and writes the results through UpdateOrderShipmentAWB,
' InsertSerialsNumber and UpdateShipmentLines. All three run on one shared SqlCommand, so they
' take part in the same transaction. ToIdList, QuoteSortColumn and SortDirection rewrite caller
' text before it is concatenated into SQL. GetRealFileSerialsNumbers loads a FoxPro free table
' into a DataTable via FoxproTools.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Tools.Data

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

#Region "ThinPackageDeliveryActivity"


    ''' <summary>
    ''' Saves one activity as an INSERT when Id is -1 and as an UPDATE keyed on Id otherwise. The
    ''' SQL is built inline with FormatSQLString and runs as a single statement on its own
    ''' connection, with no transaction.
    ''' </summary>
    Public Function SaveThinPackageDeliveryActivity(ByVal ThinPackageDeliveryActivity As ThinPackageDeliveryActivity) As ThinPackageDeliveryActivity
        Dim cnn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand

        ' The parameter is replaced by the DeepClone result, so the Id assigned below is set on
        ' the returned object; callers must use the return value to see a newly assigned Id.
        ThinPackageDeliveryActivity = CType(ThinPackageDeliveryActivity.DeepClone, ThinPackageDeliveryActivity)
        cnn.Open()

        cmm.Connection = cnn

        Try
            If ThinPackageDeliveryActivity.Id = -1 Then
                'ID
                ThinPackageDeliveryActivity.Id = GetNextID("tblPackageDeliveryActivities", "PackageDeliveryActivityId")
                cmm.CommandText = "INSERT INTO tblPackageDeliveryActivities" +
                                    " ( PackageDeliveryActivityId," +
                                    "PackageDeliveryId," +
                                    "Status," +
                                    "Location," +
                                    "Date," +
                                    "DateCreated)" +
                                    " VALUES (" +
                                    FormatSQLString(ThinPackageDeliveryActivity.Id) + ", " +
                                    FormatSQLString(ThinPackageDeliveryActivity.PackageDeliveryId) + ", " +
                                    FormatSQLString(ThinPackageDeliveryActivity.Status) + ", " +
                                    FormatSQLString(ThinPackageDeliveryActivity.Location) + ", " +
                                    FormatSQLString(ThinPackageDeliveryActivity.Date) + ", " +
                                    FormatSQLString(ThinPackageDeliveryActivity.DateCreated) + ")"

            Else
                ' An Id that matches no row updates zero rows and raises no error, so the method
                ' still returns the object.
                cmm.CommandText = "UPDATE tblPackageDeliveryActivities SET " +
                                " PackageDeliveryId = " + FormatSQLString(ThinPackageDeliveryActivity.PackageDeliveryId) + ", " +
                                " Status = " + FormatSQLString(ThinPackageDeliveryActivity.Status) + ", " +
                                " Location = " + FormatSQLString(ThinPackageDeliveryActivity.Location) + ", " +
                                " Date = " + FormatSQLString(ThinPackageDeliveryActivity.Date) + ", " +
                                " DateCreated = " + FormatSQLString(ThinPackageDeliveryActivity.DateCreated) +
                                " WHERE PackageDeliveryActivityId = " + FormatSQLString(ThinPackageDeliveryActivity.Id)
            End If

            cmm.ExecuteNonQuery()

        Catch ex As Exception
            ThinPackageDeliveryActivity = Nothing
            Throw ex
        Finally
            ' Finally closes and disposes both objects whether the statement succeeded or threw.
            cnn.Close()
            cmm.Dispose()
            cnn.Dispose()
        End Try

        Return ThinPackageDeliveryActivity
    End Function

#End Region

#Region "Order File"

    ''' <summary>
    ''' Returns the file header rows for several shipments; OrderShipmentIds is comma-separated
    ''' text, and 900 is passed through to GetDataTable.
    ''' </summary>
    Public Function GetOrderShipmentsFileDataTable(OrderShipmentIds As String)

        Dim sql As String
        Dim dt As DataTable

        sql = " SELECT * From qryOrderShipmentFileDateTable"
        ' ToIdList rebuilds the list from parsed integers, so only numeric text reaches the IN
        ' clause; a list with no non-blank entries yields "IN ()", which SQL Server rejects.
        sql &= " WHERE OrderShipmentId IN (" & ToIdList(OrderShipmentIds) & ")"
        dt = GetDataTable(sql, 900)

        Return dt

    End Function

    ''' <summary>
    ''' Same pattern as GetOrderShipmentsFileDataTable, but reads the per-line view.
    ''' </summary>
    Public Function GetOrderShipmentsFileLinesDataTable(OrderShipmentIds As String)
        Dim sql As String
        Dim dt As DataTable

        sql = " SELECT * From qryOrderShipmentFileLineDateTable"
        sql &= " WHERE OrderShipmentId IN (" & ToIdList(OrderShipmentIds) & ")"
        dt = GetDataTable(sql, 900)

        Return dt
    End Function

    ''' <summary>
    ''' Splits on commas, skips blank pieces, parses each with the invariant culture and writes it
    ''' back out. Example: " 12, 003 ,," gives "12,3". A non-integer piece throws FormatException,
    ''' and a value outside the Int32 range throws OverflowException.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each part As String In ids.Split(","c)
            If part.Trim <> "" Then
                parts.Add(Integer.Parse(part.Trim, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Produces a single bracketed identifier. It trims the name, strips one outer [ ] pair,
    ''' doubles any ] left inside and wraps the result in brackets. Example: "[Qty]" stays "[Qty]",
    ''' and "a]b" becomes "[a]]b]". A Nothing column throws at Trim.
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal column As String) As String
        Dim name As String = column.Trim
        If name.StartsWith("[") AndAlso name.EndsWith("]") AndAlso name.Length >= 2 Then
            name = name.Substring(1, name.Length - 2)
        End If
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Only "DESC", compared after trimming and ignoring case, gives DESC; Nothing or any other
    ''' text falls back to ASC, so no caller text reaches the ORDER BY.
    ''' </summary>
    Private Shared Function SortDirection(ByVal mode As String) As String
        If mode IsNot Nothing AndAlso mode.Trim.ToUpperInvariant = "DESC" Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

    ''' <summary>
    ''' Fixed ordering by OrderShipmentLineId. When ContextCommand is given, the query goes through
    ''' that command instead of a new connection.
    ''' </summary>
    Public Function GetOrderShipmentLinesDataTable(ByVal OrderShipmentId As Integer, Optional ByVal ContextCommand As SqlCommand = Nothing) As DataTable
        Dim sql As String

        'SQL
        sql = " SELECT * " &
              " FROM qryOrderShipmentLines " &
              " WHERE OrderShipmentId = " & OrderShipmentId.ToString &
              " ORDER BY OrderShipmentLineId ASC"

        If ContextCommand Is Nothing Then
            Return GetDataTable(sql)
        Else
            Return GetDataTable(sql, ContextCommand)
        End If

    End Function

    ''' <summary>
    ''' sortBy and sortMode are ByRef but never reassigned here; both pass through the quoting
    ''' helpers before reaching ORDER BY.
    ''' </summary>
    Public Function GetOrderShipmentLinesDataTable(ByVal OrderShipmentId As Integer, ByRef sortBy As String,
                                                   ByRef sortMode As String, Optional ByVal ContextCommand As SqlCommand = Nothing) As DataTable
        Dim sql As String

        'SQL
        sql = " SELECT * " &
              " FROM qryOrderShipmentLines " &
              " WHERE OrderShipmentId = " & OrderShipmentId.ToString &
              " ORDER BY " & QuoteSortColumn(sortBy) & " " & SortDirection(sortMode)

        If ContextCommand Is Nothing Then
            Return GetDataTable(sql)
        Else
            Return GetDataTable(sql, ContextCommand)
        End If


    End Function

    ''' <summary>
    ''' The subquery limits results to IDs that still exist in tblOrderShipments, so file rows whose
    ''' shipment record is missing are not returned.
    ''' </summary>
    Public Function GetSecuenseNumberFileDataTable(OrderShipmentId As Integer) As DataTable
        Dim sql As String


        sql = " SELECT *" &
              " FROM tblOrderShipmentFiles" &
              " WHERE OrderShipmentId IN " &
              " (SELECT OrderShipmentId FROM tblOrderShipments WHERE OrderShipmentId=" & OrderShipmentId.ToString & ")"

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Reconciles expected lines (DtShipmentLines) with file rows (DtRealShipmentLines) and mutates
    ''' both tables. Matched file rows are removed, and processed lines are deleted. Without
    ''' ContextCommand it opens its own connection and transaction and commits or rolls back itself.
    ''' With ContextCommand every write goes through the caller's command, and the caller owns
    ''' commit and rollback.
    ''' </summary>
    Public Function GetRealShipmentFile(ByVal DtShipmentLines As DataTable, ByVal DtRealShipmentLines As DataTable, ByVal OrderShipmentId As Integer, Optional ByVal ContextCommand As SqlCommand = Nothing) As String

        Dim sucess As Boolean = True
        Dim drsRealShipmentFiles As DataRow()
        Dim command As New SqlCommand

        Dim TCommand As SqlCommand
        Dim tcon As SqlConnection = New SqlConnection(connectionString)
        Dim transaction As SqlTransaction

        Dim DtRealShipmentSerials As DataTable

        Dim ElementToRemove As DataRow()
        Dim drsRealShipmentFileElements As DataRow
        Dim row As DataRow

        Dim ObservationError As String = ""
        Dim Cacel As String
        Dim Item As String
        Dim dr As Integer
        Dim Flor As String
        Dim CCOD As String
        Dim Variedad As String
        Dim TipoCaja As String
        Dim TamañoCaja As String
        Dim StampsNumber As Decimal
        Dim VendorCode As String
        Dim ShipmentCode As String = ""
        Dim Count As Integer = 0
        Dim BoxCount As Integer = 0
        Dim LineCount As Integer = 0
        Dim OrderShipmentLineId As Integer = 0
        Dim StampsNumber_SQRT As Decimal
        Dim IsShipmentPrint As Boolean
        Dim MasterAWBNumber As String
        Dim HomeAWBNumber As String

        ' Summed from the equ_full column of matched file rows and reset after each line.
        Dim FullBoxes As Decimal = 0

        'comands and transactions

        If ContextCommand Is Nothing Then

            ' The connection and transaction are created only when no caller command is supplied;
            ' the cleanup in Finally is guarded by the same condition.
            tcon.Open()
            transaction = tcon.BeginTransaction

            'command
            command.Connection = tcon
            command.CommandType = CommandType.Text
            command.Transaction = transaction

            'cunstom commandtimeout
            command.CommandTimeout = 300
        Else
            command = ContextCommand
        End If

        'command

        Try

            ' AWB numbers and airline are taken from the first file row; an empty file table
            ' throws here and the own transaction is rolled back.
            UpdateOrderShipmentAWB(DtRealShipmentLines.Rows(0), OrderShipmentId, command)

            For Each drShipmentLines As DataRow In DtShipmentLines.Rows

                ' VendorCode is split by position. Example: "ROFR-12" gives flor "RO" and variedad
                ' "FR". Below, ccod takes everything after the fourth character with hyphens
                ' removed, here "12".
                Flor = Mid(drShipmentLines("VendorCode").ToString.Trim, 1, 2)

                Variedad = Mid(drShipmentLines("VendorCode").ToString.Trim, 3, 2)

                CCOD = drShipmentLines("VendorCode").ToString.Trim

                If CCOD.Length > 4 Then
                    CCOD = CCOD.Substring(4).Replace("-", "").Trim
                Else
                    CCOD = ""
                End If

                TamañoCaja = drShipmentLines("BoxSizeCode").ToString.Trim

                Item = drShipmentLines("ExternalSequenceNumber").ToString.Trim

                If Item <> "" Then
                    ' Pads the sequence number to at least three digits, so "7" becomes "007" and
                    ' "1234" stays "1234". Non-numeric text throws InvalidCastException.
                    Item = Format(CInt(Item), "#000")
                End If

                ' Lines with a FinalCustomerId match on their PONumber. Other lines first try an
                ' empty sopo and fall back to their PONumber only when no file row matches that.
                If drShipmentLines("FinalCustomerId").ToString <> "" Then

                    ShipmentCode = "(sopo = '" & drShipmentLines("PONumber").ToString.Trim & "' AND " &
                                "item='" & Item.ToString & "' AND " &
                                "flor='" & Flor.ToString & "' AND " &
                                "variedad='" & Variedad.ToString & "' AND " &
                                "ccod='" & CCOD.ToString & "' AND " &
                                "tipcaja='" & TamañoCaja.ToString & "' AND " &
                                " vuelo = '" & drShipmentLines("ShipmentName").ToString.Trim & "' AND comercia = '" & drShipmentLines("CustomerCode").ToString.Trim & "')"
                Else
                    'IF Customer BOUQUET - without PO#
                    ShipmentCode = "(sopo = '" & "" & "' AND " &
                                "item='" & Item.ToString & "' AND " &
                                "flor='" & Flor.ToString & "' AND " &
                                "variedad='" & Variedad.ToString & "' AND " &
                                "ccod='" & CCOD.ToString & "' AND " &
                                "tipcaja='" & TamañoCaja.ToString & "' AND " &
                                " vuelo = '" & drShipmentLines("ShipmentName").ToString.Trim & "' AND comercia = '" & drShipmentLines("CustomerCode").ToString.Trim & "')"

                    drsRealShipmentFiles = DtRealShipmentLines.Select(ShipmentCode)


                    If drsRealShipmentFiles.Length = 0 Then
                        ShipmentCode = "(sopo = '" & drShipmentLines("PONumber").ToString.Trim & "' AND " &
                                "item='" & Item.ToString & "' AND " &
                                "flor='" & Flor.ToString & "' AND " &
                                "variedad='" & Variedad.ToString & "' AND " &
                                "ccod='" & CCOD.ToString & "' AND " &
                                "tipcaja='" & TamañoCaja.ToString & "' AND " &
                                " vuelo = '" & drShipmentLines("ShipmentName").ToString.Trim & "' AND comercia = '" & drShipmentLines("CustomerCode").ToString.Trim & "')"
                    End If
                End If


                ' Selected again because the first branch never selected and the fallback branch
                ' may have replaced ShipmentCode.
                drsRealShipmentFiles = DtRealShipmentLines.Select(ShipmentCode)
                OrderShipmentLineId = drShipmentLines("OrderShipmentLineId")

                ' Keeps the match count before rows are consumed, so the check below can tell "no
                ' file rows" apart from "fewer boxes than ordered".
                LineCount = drsRealShipmentFiles.Length

                For dr = 0 To drsRealShipmentFiles.Length - 1

                    ' Rows whose tipcaja text differs from the line's box size are not consumed;
                    ' they are added to ObservationError instead.
                    If TamañoCaja = drsRealShipmentFiles(dr)("tipcaja").ToString Then

                        InsertSerialsNumber(drsRealShipmentFiles(dr), OrderShipmentLineId, command)
                        Count += CInt(drsRealShipmentFiles(dr)("ncajas").ToString)
                        FullBoxes += CDec(drsRealShipmentFiles(dr)("equ_full").ToString)

                        ' Delete followed by AcceptChanges removes the row from the table, so it
                        ' cannot match a later line, and only unconsumed rows are left for the
                        ' leftover report.
                        drsRealShipmentFiles(dr).Delete()
                        drsRealShipmentFiles(dr).AcceptChanges()

                        ' After removing a row, the matches are selected again and dr is set to
                        ' -1, so Next restarts the scan at index 0 of the remaining matches.
                        drsRealShipmentFiles = DtRealShipmentLines.Select(ShipmentCode)
                        dr = -1
                        If drsRealShipmentFiles.Length <= 0 Then
                            Exit For
                        End If
                    Else
                        ObservationError &= drShipmentLines("Customer").ToString.Trim & " PO#: " & drShipmentLines("PONumber").ToString.Trim & " Item: " & Item.Trim _
                            & " Box Order: " & drsRealShipmentFiles(dr)("tipcaja").ToString & " Box Shipment: " & TamañoCaja.Trim & vbCrLf
                    End If
                Next

                ' If there are no matches, or fewer boxes than ordered, Boxes gets the file count
                ' and BoxesSent gets the ordered count. Example: 10 ordered and 6 in the file
                ' writes Boxes=6, BoxesSent=10. An exact match leaves the line untouched.
                If LineCount = 0 Or Count < CInt(drShipmentLines("Boxes").ToString) Then
                    BoxCount = CInt(drShipmentLines("Boxes").ToString)
                    UpdateShipmentLines(OrderShipmentLineId, Count, BoxCount, FullBoxes, command)
                ElseIf Count > CInt(drShipmentLines("Boxes").ToString) Then
                    ObservationError = "Error Loading Serial Numbers:" & vbCrLf & vbCrLf
                    ObservationError &= "Customer '" & drShipmentLines("CustomerCode").ToString.Trim & "' VendorCode '" & drShipmentLines("VendorCode").ToString &
                    "' Item '" & Item.ToString & "'" & vbCrLf
                    If ContextCommand Is Nothing Then
                        transaction.Rollback()
                    End If
                    Return ObservationError
                End If

                Count = 0
                BoxCount = 0
                ' Assigning Nothing to a Decimal resets it to 0 for the next line.
                FullBoxes = Nothing
                LineCount = 0
                ' Each processed line is marked deleted, and AcceptChanges after the loop removes
                ' them from DtShipmentLines.
                drShipmentLines.Delete()

            Next

            DtShipmentLines.AcceptChanges()

            ' File rows still present were consumed by no line. Each is reported with its
            ' customer, PO, vendor code (flor+variedad, plus "-ccod" when ccod is present) and
            ' item.
            If DtRealShipmentLines.Rows.Count > 0 Then
                For Each drRealShipment As DataRow In DtRealShipmentLines.Rows

                    If ObservationError.Trim = "" Then
                        ObservationError = "Error Loading Serial Numbers:" & vbCrLf & vbCrLf
                    End If

                    ObservationError &= "Customer '" & drRealShipment("comercia").ToString.Trim & "' PO#: " & drRealShipment("Sopo").ToString.Trim &
                    " VendorCode '" & drRealShipment("flor").ToString & drRealShipment("variedad").ToString

                    If drRealShipment("ccod") Is DBNull.Value Or (drRealShipment("ccod").ToString = "") Then
                        ObservationError &= "' Item '" & drRealShipment("item").ToString & "'" & vbCrLf
                    Else
                        ObservationError &= "-" & drRealShipment("ccod").ToString & "' Item '" & drRealShipment("item").ToString & "'" & vbCrLf
                    End If

                Next
            End If

            If DtShipmentLines.Rows.Count > 0 Then
                For Each drShipmentLine As DataRow In DtShipmentLines.Rows
                    BoxCount = CInt(drShipmentLine("Boxes").ToString)
                    UpdateShipmentLines(OrderShipmentLineId, 0, BoxCount, FullBoxes, command)
                Next
            End If

            ' Any collected observation, whether a box-size mismatch or a leftover row, becomes an
            ' exception. A normal return is therefore either an empty string or the over-count
            ' message.
            If ObservationError <> "" Then
                Throw New Exception(ObservationError)
            End If

            If ContextCommand Is Nothing Then
                transaction.Commit()
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method opened, then rethrows to the caller.
            If ContextCommand Is Nothing Then
                transaction.Rollback()
            End If

            sucess = False

            Throw ex
        Finally

            'close connection
            If ContextCommand Is Nothing Then

                tcon.Close()
                transaction.Dispose()
                tcon.Dispose()
                command.Dispose()

            End If
        End Try

        'command

        Return ObservationError
    End Function

    ''' <summary>
    ''' Writes master AWB, house AWB and airline from the file columns guiam, guia and airline. It
    ''' runs on the given command, so it joins that command's transaction. It returns True or
    ''' throws; it never returns False.
    ''' </summary>
    Public Function UpdateOrderShipmentAWB(ByVal drsRealShipmentFiles As DataRow, ByVal OrderShipmentId As Integer, ByVal command As SqlCommand) As Boolean
        Dim sucess As Boolean = True
        Dim sql As String

        sql = " UPDATE tblOrderShipments SET " +
              "MasterAWBNumber = " + FormatSQLString(drsRealShipmentFiles("guiam")) + " ,HomeAWBNumber = " + FormatSQLString(drsRealShipmentFiles("guia")) + " ,AirLine = " + FormatSQLString(drsRealShipmentFiles("airline").ToString.Trim) +
            " WHERE OrderShipmentId = " + FormatSQLString(OrderShipmentId)

        Try
            command.CommandText = sql
            command.ExecuteNonQuery()
        Catch ex As Exception
            sucess = False
            Throw ex
        End Try

        Return sucess

    End Function

    ''' <summary>
    ''' Inserts one serial row for the line. Columns map as serialcaj→SerialNumber,
    ''' consecu→Consecutive, linea→LineNumber, item→ExtraSerialNumber, ncajas→Boxes,
    ''' equ_full→FullBoxes, awb→AWBNumber, aao→AirwaybillArrivalOrder, tipo→SerialNumberItem,
    ''' guiam→MasterAWBNumber and guia→HomeAWBNumber.
    ''' </summary>
    Public Function InsertSerialsNumber(ByVal drsRealShipmentFiles As DataRow, ByVal OrderShipmentLineId As Integer, ByVal command As SqlCommand) As Boolean

        Dim sucess As Boolean = True
        Dim sql As String

        sql = "INSERT INTO tblOrderShipmentLinesSerialNumbers " +
            " (OrderShipmentLineId,SerialNumber,Consecutive,LineNumber,ExtraSerialNumber,Boxes,FullBoxes,AWBNumber,AirwaybillArrivalOrder, SerialNumberItem,MasterAWBNumber,HomeAWBNumber) " +
            " VALUES ( " + FormatSQLString(OrderShipmentLineId) + "," + FormatSQLString(drsRealShipmentFiles("serialcaj")) +
            "," + FormatSQLString(drsRealShipmentFiles("consecu")) + "," + FormatSQLString(drsRealShipmentFiles("linea")) + "," + FormatSQLString(drsRealShipmentFiles("item")) +
            "," + FormatSQLString(drsRealShipmentFiles("ncajas")) + "," + FormatSQLString(drsRealShipmentFiles("equ_full")) + "," + FormatSQLString(drsRealShipmentFiles("awb")) +
            "," + FormatSQLString(drsRealShipmentFiles("aao")) + ","

        ' A tipo that is DBNull or blank after trimming is stored as SQL NULL instead of an empty
        ' string.
        If Not drsRealShipmentFiles("tipo") Is DBNull.Value Then
            If (drsRealShipmentFiles("tipo").ToString.Trim <> "") Then
                sql += FormatSQLString(drsRealShipmentFiles("tipo")) + ","
            Else
                sql &= "NULL,"
            End If
        Else
            sql &= "NULL,"
        End If

        sql += FormatSQLString(drsRealShipmentFiles("guiam")) + ","

        sql += FormatSQLString(drsRealShipmentFiles("guia"))

        sql &= ")"

        Try
            command.CommandText = sql
            command.ExecuteNonQuery()
        Catch ex As Exception
            sucess = False
            Throw ex
        End Try

        Return sucess

    End Function

    ''' <summary>
    ''' Boxes receives the count found in the file and BoxesSent receives the ordered count, as
    ''' GetRealShipmentFile passes them. It runs on the caller's command and returns True or throws.
    ''' </summary>
    Public Function UpdateShipmentLines(ByVal OrderShipmentLineId As Integer, ByVal Boxes As Integer, ByVal BoxesSend As Integer, FullBoxes As Decimal, ByVal command As SqlCommand) As Boolean
        Dim sucess As Boolean = True
        Dim sql As String

        sql = " UPDATE tblOrderShipmentLines SET " + _
              " Boxes = " + FormatSQLString(Boxes) + _
              " ,FullBoxes = " + FormatSQLString(FullBoxes) + _
              " ,BoxesSent = " + FormatSQLString(BoxesSend) + _
              " WHERE OrderShipmentLineId = " + FormatSQLString(OrderShipmentLineId)

        Try
            command.CommandText = sql
            command.ExecuteNonQuery()
        Catch ex As Exception
            sucess = False
            Throw ex
        End Try

        Return sucess
    End Function

    Public Function InsertShipmentLines() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Changes only BoxesSent on one line, through the caller's command and its transaction.
    ''' </summary>
    Public Function UpdateShipmentBoxSend(ByVal OrderShipmentLineId As Integer, ByVal BoxesSent As Integer, ByVal command As SqlCommand) As Boolean
        Dim sucess As Boolean = True
        Dim sql As String

        sql = " UPDATE tblOrderShipmentLines SET" +
              " BoxesSent = " + FormatSQLString(BoxesSent) +
              " WHERE OrderShipmentLineId = " + FormatSQLString(OrderShipmentLineId)

        Try
            command.CommandText = sql
            command.ExecuteNonQuery()
        Catch ex As Exception
            sucess = False
            Throw ex
        End Try

        Return sucess

    End Function

    ''' <summary>
    ''' Matches Name against only the last character of the given name: "Flight A" is compared as
    ''' 'A'. The date bounds are built by appending " 00:00" and " 23:59" to the ShipmentDate text,
    ''' with single quotes doubled.
    ''' </summary>
    Public Function ExistFileShipping(ByVal Name As String, ByVal ShipmentDate As String, Optional Command As SqlCommand = Nothing) As Boolean
        Dim Sql As String
        Dim Dt As DataTable

        Sql = " SELECT * FROM tblOrderShipments  " &
              " WHERE Name='" & Microsoft.VisualBasic.Right(Name.Trim, 1).Replace("'", "''") & "' " &
              "  AND ShipmentDate>= '" & ShipmentDate.Trim.Replace("'", "''") & " 00:00'  " &
              " AND ShipmentDate<='" & ShipmentDate.Trim.Replace("'", "''") & " 23:59'"

        If Not Command Is Nothing Then
            Dt = GetDataTable(Sql, Command)
        Else
            Dt = GetDataTable(Sql)
        End If
        ' A Nothing table or zero rows both give False.
        If Not Dt Is Nothing Then
            If Dt.Rows.Count > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads the free table named FileName under Path into a DataTable through FoxproTools; any
    ''' error is rethrown unchanged.
    ''' </summary>
    Public Function GetRealFileSerialsNumbers(Path As String, FileName As String) As DataTable
        Dim rft As New FoxproTools
        Dim dt As DataTable
        Try
            dt = rft.GetFoxproDBFreeTable(Path, FileName)
        Catch ex As Exception
            Throw ex
        End Try

        Return dt
    End Function

#End Region


End Class
