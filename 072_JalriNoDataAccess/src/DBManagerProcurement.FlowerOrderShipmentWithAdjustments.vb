' Saves a flower-order shipment header and its monetary adjustments to the database in one
' transaction, and links purchase orders to a shipment. SaveFlowerOrderShipment opens one
' connection and transaction and drives one SqlCommand through the header insert or update and the
' adjustment rows. CountShipmentLines and SaveFlowerOrderShipmentsMonetaryAdjustments run on that
' same command, so their work commits or rolls back with the header. IsDefinedAWBNumber opens its
' own connection, so its stored-procedure check runs outside that transaction. Text values go in
' as parameters through AddValueParameter, while ids, dates and amounts are spliced into the SQL
' through FormatSQLString.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient
Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Flower Order Shipment"

    ''' <summary>
    ''' An Id of -1 means a new shipment: it gets the next id, an AWB duplicate check and an INSERT,
    ''' plus every supplied adjustment. Any other Id is an edit: the header is updated only while
    ''' the shipment has no lines, and its adjustments are replaced. The caller must use the
    ''' returned object, because on insert the parameter is reassigned to the DeepClone result
    ''' carrying the new Id.
    ''' </summary>
    Public Function SaveFlowerOrderShipment(ByVal FlowerOrderShipment As JalriNo.BusinessEntities.ThinFlowerOrderShipment, _
                                            ByVal FlowerOrderShipmentMonetaryAdjustments As List(Of FlowerOrderShipmentMonetaryAdjustment), Optional ByVal ReadOnlyBool As Boolean = False) As JalriNo.BusinessEntities.ThinFlowerOrderShipment
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim FlowerOrderShipmentMonetaryAdjustment As New FlowerOrderShipmentMonetaryAdjustment
        Dim flAWBExists As Boolean = False
        Dim numLines As Integer = 0

        ' Open and BeginTransaction sit outside the Try, so a failure here propagates before the
        ' Catch or Finally below can run.
        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction

        Try

            If FlowerOrderShipment.Id = -1 Then
                ' From here on, the new Id and any filled-in AAO land on the object returned by
                ' DeepClone, and that object is what the method returns.
                FlowerOrderShipment = FlowerOrderShipment.DeepClone
                FlowerOrderShipment.Id = GetNextID("tblFlowerOrderShipments", "FlowerOrderShipmentId")

                ' The check runs before any row is written. Any row returned by the stored
                ' procedure counts as a duplicate, and the throw below lands in the Catch, which
                ' rolls back.
                flAWBExists = IsDefinedAWBNumber(FlowerOrderShipment.Id, FlowerOrderShipment.AWBNumber.Trim, FlowerOrderShipment.AWB, FlowerOrderShipment.IsLEAWB, Command)

                If flAWBExists Then
                    Throw New Exception("AWB NUMBER " + FlowerOrderShipment.AWBNumber.ToString + " already exist")
                End If

                ' On insert an empty AAO is filled only for florist companies; for example, Id
                ' 12345 gives "345", and Id 7 gives "7" because Right returns the whole string
                ' when it is shorter than three characters.
                If String.IsNullOrEmpty(FlowerOrderShipment.AAO) Then
                    If FlowerOrderShipment.CompanyType = CompanyType.Florist Then
                        FlowerOrderShipment.AAO = Microsoft.VisualBasic.Right(FlowerOrderShipment.Id.ToString, 3)
                    End If
                End If

                ' The command is reused across statements, so its parameter list is cleared before
                ' each new statement to keep names such as @AWBNumber from being added twice.
                Command.Parameters.Clear()
                Command.CommandText = "INSERT INTO tblFlowerOrderShipments ( " + _
                                      "FlowerOrderShipmentId," + _
                                      "AWBNumber," + _
                                      "AAO," + _
                                      "CargoAgencyId," + _
                                      "CarrierId," + _
                                      "DateCreated," + _
                                      "CreatedBy," + _
                                      "ShipmentDate," + _
                                      "DestinationCompanyId," + _
                                      "AgencyCost," + _
                                      "CarrierCost," + _
                                      "Comments," + _
                                      "ForeignId," + _
                                      "OwnerCompanyId," + _
                                      "DateTransferred," + _
                                      "SentToCompanyId," + _
                                      "IsLEAWB," + _
                                      "SupplyChainRouteId," + _
                                      "AWB," + _
                                      "FacilityCode," + _
                                      "IsEditAAO" + _
                                ") " + _
                                "VALUES (" + _
                                        FormatSQLString(FlowerOrderShipment.Id) + ", " + _
                                        "@AWBNumber, " + _
                                        "@AAO, " + _
                                        FormatSQLString(FlowerOrderShipment.Vendor.Id) + ", " + _
                                        FormatSQLString(FlowerOrderShipment.Carrier.Id) + ", " + _
                                        FormatSQLString(FlowerOrderShipment.DateCreated) + ", " + _
                                        "@CreatedBy, " + _
                                        FormatSQLString(FlowerOrderShipment.ShipmentDate) + ", " + _
                                        FormatSQLString(FlowerOrderShipment.Company.Id) + ", " + _
                                        FormatSQLString(FlowerOrderShipment.AgencyCost) + ", " + _
                                        FormatSQLString(FlowerOrderShipment.CarrierCost) + ", " + _
                                        "@Comments, "

                ' For ForeignId, OwnerId and SenToCompanyId any negative value is written as NULL,
                ' while zero and above are stored as given.
                If FlowerOrderShipment.ForeignId >= 0 Then
                    Command.CommandText += FormatSQLString(FlowerOrderShipment.ForeignId) + ", "
                Else
                    Command.CommandText += "NULL, "
                End If

                If FlowerOrderShipment.OwnerId >= 0 Then
                    Command.CommandText += FormatSQLString(FlowerOrderShipment.OwnerId) + ", "
                Else
                    Command.CommandText += "NULL, "
                End If

                ' A Date left at its default (Nothing) is written as NULL, not as a minimum date.
                If FlowerOrderShipment.DateTransferred <> Nothing Then
                    Command.CommandText += FormatSQLString(FlowerOrderShipment.DateTransferred) + ", "
                Else
                    Command.CommandText += "NULL, "
                End If

                If FlowerOrderShipment.SenToCompanyId >= 0 Then
                    Command.CommandText += FormatSQLString(FlowerOrderShipment.SenToCompanyId) + ", "
                Else
                    Command.CommandText += "NULL, "
                End If

                ' Booleans are written as literal 1 or 0 for the bit column.
                If FlowerOrderShipment.IsLEAWB Then
                    Command.CommandText += "1,"
                ElseIf Not FlowerOrderShipment.IsLEAWB Then
                    Command.CommandText += "0,"
                End If

                ' Only exactly -1 means no route and becomes NULL; another negative value such as
                ' -2 is written through unchanged.
                If FlowerOrderShipment.SupplyChainRouteId <> -1 Then
                    Command.CommandText += FormatSQLString(FlowerOrderShipment.SupplyChainRouteId) + ", "
                Else
                    Command.CommandText += "NULL, "
                End If

                ' An empty or Nothing AWB becomes a NULL literal. The @AWB parameter is still
                ' added below, but no placeholder in the statement refers to it.
                If Not String.IsNullOrEmpty(FlowerOrderShipment.AWB) Then
                    Command.CommandText += "@AWB, "
                Else
                    Command.CommandText += "NULL, "
                End If

                If Not String.IsNullOrEmpty(FlowerOrderShipment.FacilityCode) Then
                    Command.CommandText += "@FacilityCode, "
                Else
                    Command.CommandText += "NULL, "
                End If

                ' This closes the VALUES list. The column and value orders above must stay in
                ' step, because every branch appends exactly one value followed by a comma.
                Command.CommandText += IIf(FlowerOrderShipment.IsEditAAO, "1", "0") + " ) "
                ' AddValueParameter turns a Nothing value into DBNull, but an empty string is
                ' stored as an empty string.
                AddValueParameter(Command, "@AWBNumber", FlowerOrderShipment.AWBNumber)
                AddValueParameter(Command, "@AAO", FlowerOrderShipment.AAO)
                AddValueParameter(Command, "@CreatedBy", FlowerOrderShipment.CreatedBy)
                AddValueParameter(Command, "@Comments", FlowerOrderShipment.Comments)
                AddValueParameter(Command, "@AWB", FlowerOrderShipment.AWB)
                AddValueParameter(Command, "@FacilityCode", FlowerOrderShipment.FacilityCode)
                Command.ExecuteNonQuery()

                ' Each adjustment is stamped with the new shipment id before it is inserted. This
                ' changes the caller's adjustment objects, and on insert it happens whatever the
                ' route.
                If FlowerOrderShipmentMonetaryAdjustments.Count > 0 Then
                    For Each FlowerOrderShipmentMonetaryAdjustment In FlowerOrderShipmentMonetaryAdjustments
                        FlowerOrderShipmentMonetaryAdjustment.FlowerOrderShipmentId = FlowerOrderShipment.Id
                        SaveFlowerOrderShipmentsMonetaryAdjustments(FlowerOrderShipmentMonetaryAdjustment, Command)
                    Next
                End If

            Else
                ' When ReadOnlyBool is True, the line count is skipped and numLines stays 0, so
                ' the header update goes ahead even if lines exist.
                If Not ReadOnlyBool Then
                    ' CountShipmentLines passes a failed count on, so the header update does not
                    ' go ahead.
                    numLines = CountShipmentLines(FlowerOrderShipment.Id, Command)
                End If

                If numLines = 0 Then

                    ' The edit path repeats the AWB duplicate check and passes the existing Id,
                    ' which lets the stored procedure tell this shipment apart from others.
                    flAWBExists = IsDefinedAWBNumber(FlowerOrderShipment.Id, FlowerOrderShipment.AWBNumber.Trim, FlowerOrderShipment.AWB, FlowerOrderShipment.IsLEAWB, Command)
                    If flAWBExists Then
                        Throw New Exception("AWB NUMBER " + FlowerOrderShipment.AWBNumber.ToString + " already exist")
                    End If

                    ' Unlike the insert path, an empty AAO is filled from the last three digits of
                    ' the Id whatever the company type.
                    If String.IsNullOrEmpty(FlowerOrderShipment.AAO) Then
                        FlowerOrderShipment.AAO = Microsoft.VisualBasic.Right(FlowerOrderShipment.Id.ToString, 3)
                    End If

                    Command.Parameters.Clear()
                    ' The update leaves DateCreated, CreatedBy, ForeignId, OwnerCompanyId and
                    ' DateTransferred as they were at insert. SentToCompanyId keeps the rule that
                    ' a negative value means NULL.
                    Command.CommandText = "UPDATE tblFlowerOrderShipments SET " + _
                                            " AWBNumber = @AWBNumber," + _
                                            " AAO = @AAO," + _
                                            " AWB = @AWB," + _
                                            " CargoAgencyId = " + FormatSQLString(FlowerOrderShipment.Vendor.Id) + "," + _
                                            " CarrierId = " + FormatSQLString(FlowerOrderShipment.Carrier.Id) + "," + _
                                            " DestinationCompanyId = " + FormatSQLString(FlowerOrderShipment.Company.Id) + "," + _
                                            " Comments = @Comments," + _
                                            " ShipmentDate = " + FormatSQLString(FlowerOrderShipment.ShipmentDate) + "," + _
                                            " AgencyCost = " + FormatSQLString(FlowerOrderShipment.AgencyCost) + "," + _
                                            " CarrierCost = " + FormatSQLString(FlowerOrderShipment.CarrierCost) + ", " + _
                                            " SentToCompanyId = " + If(FlowerOrderShipment.SenToCompanyId >= 0, FormatSQLString(FlowerOrderShipment.SenToCompanyId), "NULL") + " "

                    ' Each optional clause is appended with a leading comma, so the SET list stays
                    ' well formed whichever branches run.
                    If FlowerOrderShipment.SupplyChainRouteId <> -1 Then
                        Command.CommandText += ",SupplyChainRouteId =" + FormatSQLString(FlowerOrderShipment.SupplyChainRouteId)
                    Else
                        Command.CommandText += ",SupplyChainRouteId = NULL"
                    End If
                    If FlowerOrderShipment.IsLEAWB Then
                        Command.CommandText += ",IsLEAWB = 1"
                    ElseIf Not FlowerOrderShipment.IsLEAWB Then
                        Command.CommandText += ",IsLEAWB = 0"
                    End If

                    If Not String.IsNullOrEmpty(FlowerOrderShipment.FacilityCode) Then
                        Command.CommandText += ",FacilityCode = @FacilityCode"
                    Else
                        Command.CommandText += ",FacilityCode = NULL "
                    End If
                    If FlowerOrderShipment.IsEditAAO Then
                        Command.CommandText += ",IsEditAAO = 1"
                    ElseIf Not FlowerOrderShipment.IsEditAAO Then
                        Command.CommandText += ",IsEditAAO = 0"
                    End If

                    ' The WHERE clause goes last, after all SET clauses, and matches the single
                    ' shipment by its id.
                    Command.CommandText += " WHERE FlowerOrderShipmentId = " + FormatSQLString(FlowerOrderShipment.Id)
                    AddValueParameter(Command, "@AWBNumber", FlowerOrderShipment.AWBNumber)
                    AddValueParameter(Command, "@AAO", FlowerOrderShipment.AAO)
                    AddValueParameter(Command, "@AWB", FlowerOrderShipment.AWB)
                    AddValueParameter(Command, "@Comments", FlowerOrderShipment.Comments)
                    AddValueParameter(Command, "@FacilityCode", FlowerOrderShipment.FacilityCode)
                    Command.ExecuteNonQuery()


                    'We need to delet and add again. is the only way to edit
                    Command.CommandText = "DELETE FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE FlowerOrderShipmentId = " & FlowerOrderShipment.Id.ToString
                    ' The delete runs on the same command and transaction, so if a re-insert below
                    ' fails, the old adjustments come back on rollback. The parameters left over
                    ' from the UPDATE stay attached, but this statement refers to none of them.
                    Command.ExecuteNonQuery()
                    If FlowerOrderShipmentMonetaryAdjustments.Count > 0 Then
                        ' Adjustments are re-added only when a supply-chain route is set. With a
                        ' route of -1, the edit leaves the shipment with no adjustments at all.
                        If FlowerOrderShipment.SupplyChainRouteId <> -1 Then
                            For Each FlowerOrderShipmentMonetaryAdjustment In FlowerOrderShipmentMonetaryAdjustments
                                FlowerOrderShipmentMonetaryAdjustment.FlowerOrderShipmentId = FlowerOrderShipment.Id
                                SaveFlowerOrderShipmentsMonetaryAdjustments(FlowerOrderShipmentMonetaryAdjustment, Command)
                            Next
                        End If
                    End If
                Else
                    ' Thrown inside the Try, so the Catch rolls back and nothing from this call is
                    ' kept.
                    Throw New Exception("This shipment has lines added. Header can not be modified")
                End If
            End If

            ' The commit is reached only when every statement above succeeded.
            Transaction.Commit()

        Catch ex As Exception
            ' Any failure, including the duplicate-AWB and has-lines exceptions, undoes the whole
            ' header and adjustment work before the exception is rethrown.
            Transaction.Rollback()
            Throw ex
        Finally
            ' The Finally runs on success and failure alike, closing the connection and disposing
            ' of the command and transaction.
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
            Transaction.Dispose()
        End Try

        Return FlowerOrderShipment

    End Function

    ''' <summary>
    ''' Runs on the caller's command, so it takes part in the caller's transaction. It replaces
    ''' CommandText but leaves existing parameters in place. A failure is passed to the caller.
    ''' </summary>
    Public Function CountShipmentLines(ByVal FlowerOrderShipmentId As Integer, ByRef Command As SqlCommand) As Integer

        Dim linesCount As Integer = 0
        Dim commandStr As String = ""

        Try

            ' COUNT(*) always returns one row, so ExecuteScalar yields a number, and a shipment
            ' with no lines gives 0.
            commandStr = " SELECT COUNT(*) FROM tblFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString
            Command.CommandText = commandStr
            linesCount = CInt(Command.ExecuteScalar)

        Catch ex As Exception
            Throw
        End Try

        Return linesCount

    End Function

    ''' <summary>
    ''' Calls the ValidateShipmentAWBNumber stored procedure on a fresh connection built from
    ''' connectionString; the Command argument is not used. The result is True when the procedure
    ''' returns any row, and the row contents are not read.
    ''' </summary>
    Public Function IsDefinedAWBNumber(ByVal FlowerOrderShipmentId As Integer, ByVal AWBNumber As String, ByVal AWB As String, ByVal IsFromLE As Boolean, ByRef Command As SqlCommand) As Boolean

        Dim count As Integer = 0
        Dim exists As Boolean = False

        Dim dt As New DataTable

        Try

            ' The Using blocks close and dispose of the connection, command and adapter even when
            ' Fill throws.
            Using oConexion As New SqlClient.SqlConnection(connectionString)

                Using _Command As New SqlClient.SqlCommand("ValidateShipmentAWBNumber", oConexion)
                    oConexion.Open()
                    _Command.CommandType = CommandType.StoredProcedure

                    _Command.Parameters.Add(New SqlParameter("@FlowerOrderShipmentId", FlowerOrderShipmentId))
                    _Command.Parameters.Add(New SqlParameter("@MAWBNumber", AWBNumber))
                    _Command.Parameters.Add(New SqlParameter("@AWB", AWB))
                    _Command.Parameters.Add(New SqlParameter("@IsFromLE", IsFromLE))


                    Using da As New SqlClient.SqlDataAdapter(_Command)
                        da.Fill(dt)
                    End Using


                End Using
            End Using


        Catch ex As Exception
            Throw ex
        End Try

        ' Only the row count decides the result: zero rows means free, and one or more rows means
        ' taken.
        If dt.Rows.Count = 0 Then
            exists = False
        Else
            exists = True
        End If

        Return exists

    End Function

    ''' <summary>
    ''' If(Value, DBNull.Value) sends SQL NULL for a Nothing value, because a parameter whose value
    ''' is Nothing would not send NULL. AddWithValue infers the SQL type from the runtime type of
    ''' the value.
    ''' </summary>
    Private Shared Sub AddValueParameter(ByVal Command As SqlCommand, ByVal Name As String, ByVal Value As Object)
        Command.Parameters.AddWithValue(Name, If(Value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Inserts one adjustment row on the caller's command, so it joins the caller's transaction. It
    ''' clears any earlier parameters first, and the caller must already have set
    ''' FlowerOrderShipmentId on the adjustment.
    ''' </summary>
    Public Sub SaveFlowerOrderShipmentsMonetaryAdjustments(ByVal FlowerOrderShipmentMonetaryAdjustment As FlowerOrderShipmentMonetaryAdjustment, ByRef Command As SqlCommand)
        Command.Parameters.Clear()
        ' Only the adjustment name travels as a parameter; every other value is formatted into the
        ' SQL text by FormatSQLString.
        Command.CommandText = "INSERT INTO tblFlowerOrderShipmentsMonetaryAdjustments ( " + _
                              "FlowerOrderShipmentId," + _
                              "MonetaryAdjustmentTypeId," + _
                              "MonetaryAdjustmentName," + _
                              "ApplicationMode," + _
                              "Value," + _
                              "Amount," + _
                              "SupplyChainRouteId, " + _
                              "VendorId, " + _
                              "BusinessType" + _
                        ") " + _
                        "VALUES (" + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.FlowerOrderShipmentId) + ", " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.MonetaryAdjustmentTypeId) + ", " + _
                                 "@MonetaryAdjustmentName, " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.ApplicationMode) + ", " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.Value) + ", " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.Amount) + ", " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.SupplyChainRouteId) + ", " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.VendorId) + ", " + _
                                 FormatSQLString(FlowerOrderShipmentMonetaryAdjustment.BusinessType) + ")"
        AddValueParameter(Command, "@MonetaryAdjustmentName", FlowerOrderShipmentMonetaryAdjustment.MonetaryAdjustmentName)
        Command.ExecuteNonQuery()

    End Sub

#End Region

#Region "Flower Order Shipment Line"
    ''' <summary>
    ''' Points every order row with the given POId at a shipment, on its own connection and outside
    ''' any transaction. A Nothing FlowerOrderShipmentId stores NULL through AddValueParameter, and
    ''' a POId that matches no row changes nothing without raising an error.
    ''' </summary>
    Public Sub SetFlowerOrderShipment(ByVal POId As Integer, ByVal FlowerOrderShipmentId As String)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandText = "UPDATE tblFlowerOrders SET " + _
                                    " FlowerOrderShipmentId = @FlowerOrderShipmentId " + _
                                    "WHERE POId = " + FormatSQLString(POId)
            AddValueParameter(Command, "@FlowerOrderShipmentId", FlowerOrderShipmentId)

            ' The affected-row count from ExecuteNonQuery is ignored.
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ' Cleanup runs in the Finally on both success and failure, so the connection is always
            ' released.
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub
#End Region


End Class
