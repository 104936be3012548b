' Saves standing order requests and the boxes and hardgoods attached to sale order lines.
' SaveStandingOrderRequest writes the request header with one MERGE, logs either its creation or
' its modification report items, then hands the lines to InsertOrUpdateRequestLines and takes an
' order snapshot. The box methods share the caller's open SqlCommand: a box is inserted or
' updated, then each of its hardgoods is saved with the box id. A hardgood whose catalogue item
' has Id -1 is first resolved against, or added to, the hardgood catalogue. Option Strict Off lets
' the untyped Object results of ExecuteScalar and of the untyped helpers be assigned to typed
' variables.
Option Strict Off

Imports JalriNo.Common.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports System.Transactions
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports Newtonsoft.Json
Imports JalriNo.Integration.Core

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Returns the same request object after updating its Id, dates, Version and Reference from the
    ''' MERGE output. An Id of -1 means a new request: it matches no target row, so it is inserted.
    ''' </summary>
    Public Function SaveStandingOrderRequest(SORequest As BusinessEntities.StandingOrderRequest) As BusinessEntities.StandingOrderRequest

        Dim dbManagerUsers As New DBManagerUsers(connectionString, "")
        Dim command As New SqlCommand()
        Dim conn As New SqlConnection(ConnString)
        Dim soRCItems As List(Of ModificationReportItem)
        Dim user As New BusinessEntities.User

        ' A null CreatedBy becomes an empty string so the Trim before the user lookup does not
        ' throw on Nothing.
        If String.IsNullOrEmpty(SORequest.CreatedBy) Then
            SORequest.CreatedBy = ""
        End If

        ' The looked-up user's CompleteName, not the raw CreatedBy text, is what gets stored as
        ' creator and modifier.
        user = dbManagerUsers.GetUserByName(SORequest.CreatedBy.Trim())

        ' For an existing request, the modification report items are computed here, before the
        ' MERGE writes the new values. On the UPDATE path they are saved under the new version.
        If SORequest.Id <> -1 Then
            SORequest.ModifiedBy = user.CompleteName
            soRCItems = GetSORequestModificationReportItems(SORequest)
        End If

        Try

            conn.Open()
            command.Connection = conn

            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter
            Dim orderLinesPostMerge As List(Of Integer)
            Dim commandText As String = String.Empty

            ' Builds a one-row source as a SELECT of parameters, which feeds the CTE that the
            ' MERGE uses as its Source.
            commandText &= "SELECT @StandingOrderRequestId AS StandingOrderRequestId, @CreatedBy AS CreatedBy, @CompanyId AS CompanyId, @CustomerId AS CustomerId, @RequestTypeId AS RequestTypeId, @PONumber AS PONumber, @Reference AS Reference, @Version AS [Version], @ShippingDay AS ShippingDay,
                                  @DueDay AS DueDay, @ModifiedBy AS ModifiedBy, @Comments AS Comments, @Tags AS Tags UNION ALL "

            ' TrimEnd removes any trailing characters found in "UNION ALL", not the exact
            ' substring. Here it strips " UNION ALL " and stops at the lowercase "s" of "Tags",
            ' because that letter is not in the set.
            commandText = commandText.TrimEnd("UNION ALL".ToCharArray())

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@StandingOrderRequestId", SORequest.Id)
            command.Parameters.AddWithValue("@CreatedBy", If(user.CompleteName, String.Empty))
            command.Parameters.AddWithValue("@CompanyId", SORequest.CompanyId)
            command.Parameters.AddWithValue("@CustomerId", SORequest.Customer.Id)
            command.Parameters.AddWithValue("@RequestTypeId", SORequest.RequestTypeId)
            command.Parameters.AddWithValue("@PONumber", If(SORequest.PONumber IsNot Nothing, CObj(SORequest.PONumber), DBNull.Value))
            command.Parameters.AddWithValue("@Reference", If(SORequest.Reference IsNot Nothing, CObj(SORequest.Reference), DBNull.Value))
            ' A proposal edit keeps the current version. Any other save bumps it by one, so
            ' Version 3 is written as 4.
            command.Parameters.AddWithValue("@Version", If(SORequest.IsProposalEdited, SORequest.Version, SORequest.Version + 1))
            command.Parameters.AddWithValue("@ShippingDay", If(SORequest.ShippingDay IsNot Nothing, CObj(SORequest.ShippingDay), DBNull.Value))
            command.Parameters.AddWithValue("@DueDay", If(SORequest.DueDay IsNot Nothing, CObj(SORequest.DueDay), DBNull.Value))
            command.Parameters.AddWithValue("@ModifiedBy", If(SORequest.ModifiedBy IsNot Nothing, CObj(SORequest.ModifiedBy), DBNull.Value))
            command.Parameters.AddWithValue("@Comments", If(SORequest.Comments IsNot Nothing, CObj(SORequest.Comments), DBNull.Value))
            command.Parameters.AddWithValue("@Tags", If(SORequest.Tags IsNot Nothing, CObj(SORequest.Tags), DBNull.Value))
            ' MERGE on StandingOrderRequestId. A match updates the editable columns and stamps
            ' ModificationUtcDateTime, leaving CreatedBy, CompanyId and Reference untouched. No
            ' match inserts with a null modification time. OUTPUT returns the action taken plus
            ' the inserted values, which da.Fill reads into dt.
            command.CommandText =
                String.Format(";WITH T AS({0})
                                        MERGE tblStandingOrderRequest AS Target
                                        USING(
	                                        SELECT StandingOrderRequestId, CreatedBy, CompanyId, CustomerId, RequestTypeId, PONumber, Reference, [Version], ShippingDay, DueDay, ModifiedBy, Comments,
	                                        Tags FROM T) AS Source ON (Target.StandingOrderRequestId = Source.StandingOrderRequestId)
                                        WHEN MATCHED THEN
	                                        UPDATE SET [Version] = Source.Version, CustomerId = Source.CustomerId, RequestTypeId = Source.RequestTypeId, ShippingDay = Source.ShippingDay, DueDay = Source.DueDay, ModificationUtcDateTime = GetUTCDate(), ModifiedBy = Source.ModifiedBy,
                                                        PONumber = Source.PONumber, Comments = Source.Comments, Tags = Source.Tags
                                        WHEN NOT MATCHED  BY TARGET THEN
	                                        INSERT(CreationUtcDateTime, CreatedBy, CompanyId, CustomerId, RequestTypeId, PONumber, Reference, [Version], ShippingDay, DueDay, ModificationUtcDateTime, ModifiedBy, Comments, Tags)
	                                        VALUES(GetUTCDate(), Source.CreatedBy, Source.CompanyId, Source.CustomerId, Source.RequestTypeId, Source.PONumber, Source.Reference, Source.Version, Source.ShippingDay, Source.DueDay,
                                                    NULL, Source.ModifiedBy, Source.Comments, Source.Tags)
                                        WHEN NOT MATCHED BY SOURCE AND Target.StandingOrderRequestId = {1} THEN
	                                        DELETE
                                        OUTPUT $action, inserted.StandingOrderRequestId, inserted.CreationUtcDateTime, inserted.ModificationUtcDateTime, inserted.ModifiedBy, inserted.Version;", commandText, SORequest.Id)
            da.SelectCommand = command
            da.Fill(dt)
            command.Parameters.Clear()

            ' Only a single output row is processed. With any other count, the header fields and
            ' lines are left as passed and orderLinesPostMerge stays Nothing.
            If dt.Rows.Count = 1 Then
                For Each row As DataRow In dt.Rows
                    Select Case row("$action").ToString()
                        Case "INSERT"
                            SORequest.Id = Convert.ToInt32(row("StandingOrderRequestId"))
                            SORequest.CreationUtcDateTime = row("CreationUtcDateTime").ToString()
                            SORequest.Version = Convert.ToInt32(row("Version"))
                            ' Logs the creation using the same command. Reference is then replaced
                            ' by the value UpdateRequestReference returns for the new Id.
                            Me.InsertSORequestChange(SORequest.Id, -1, SORequest.CreatedBy, "RequestCreated", "-", "-", "NULL", SORequest.Version, command)
                            SORequest.Reference = UpdateRequestReference(SORequest.Id)
                        Case "UPDATE"
                            SORequest.ModificationUtcDateTime = row("ModificationUtcDateTime").ToString()
                            SORequest.ModifiedBy = row("ModifiedBy").ToString()
                            SORequest.Version = Convert.ToInt32(row("Version"))
                            ' soRCItems was only filled when the incoming Id was not -1, which is
                            ' the case in which the MERGE can match and report UPDATE.
                            Me.SaveSORequestModificationReportItems(soRCItems, SORequest.Version, command)
                    End Select

                    ' The product ids of lines arriving with Id -1 are captured before
                    ' InsertOrUpdateRequestLines runs, so the list reflects the lines that were
                    ' new in the request as passed.
                    orderLinesPostMerge = SORequest.Lines.Where(Function(x) x.Id = -1).Select(Function(obj) obj.Product.Id).ToList()
                    Me.InsertOrUpdateRequestLines(SORequest.Id, SORequest.Lines, command, user, SORequest.Version)
                Next
            End If

            ' Runs after the Try body whether or not a MERGE row was processed, using the request
            ' Id and the new-line product ids collected above.
            SaveOrderSnapshot(SORequest.Id, orderLinesPostMerge, SORequest.CreatedBy, 1, 2)

        Catch ex As Exception
            Throw ex
        Finally
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            conn.Dispose()
            command.Dispose()
        End Try

        Return SORequest

    End Function

    ''' <summary>
    ''' Loads the request by id and reference. For GroupId 2, it throws unless the request's
    ''' customer is among the customers returned for that salesperson. Other groups get no check,
    ''' and a missing request returns Nothing.
    ''' </summary>
    Public Function GetStandingOrderRequestWithUserValidation(RequestId As Integer, Reference As String, CompanyId As Integer, UserId As Integer, GroupId As Integer) As BusinessEntities.StandingOrderRequest
        Dim soRequest As BusinessEntities.StandingOrderRequest = GetStandingOrderRequest(RequestId, Reference)

        If (soRequest IsNot Nothing) Then
            If (GroupId = 2) Then ' If Salesperson
                Dim dtSalesPerson As DataTable = GetSalePersonCustomersBasicInfo(CompanyId, UserId)
                ' DataTable.Select filters the salesperson's customer rows by the request's
                ' numeric customer id. Zero matches means no access.
                Dim dr As DataRow() = dtSalesPerson.Select("CustomerId = " & soRequest.Customer.Id.ToString())
                If (dr.Length = 0) Then
                    Throw New Exception("You don't have access to this Customer")
                End If
            End If
        End If

        Return soRequest
    End Function

    ''' <summary>
    ''' Works on the DeepClone result, so the ids assigned during the save are set on the returned
    ''' box rather than on the argument. An Id of -1 inserts the box; any other Id updates it.
    ''' </summary>
    Private Function SaveSaleOrderLineBox(SaleOrderLineId As Integer, SaleOrderLineBox As SaleOrderLineBox, Command As SqlCommand) As BusinessEntities.SaleOrderLineBox
        SaleOrderLineBox = CType(SaleOrderLineBox.DeepClone(), BusinessEntities.SaleOrderLineBox)
        If (SaleOrderLineBox.Id = -1) Then
            SaleOrderLineBox = InsertSaleOrderLineBox(SaleOrderLineId, SaleOrderLineBox, Command)
        Else
            SaleOrderLineBox = UpdateSaleOrderLineBox(SaleOrderLineId, SaleOrderLineBox, Command)
            ' Runs after UpdateSaleOrderLineBox has already saved this box's hardgoods, and
            ' receives the updated clone.
            DeleteOrderLineBoxHardgoods(SaleOrderLineBox, Command)
        End If
        Return SaleOrderLineBox
    End Function

    ''' <summary>
    ''' Inserts the box row under the given line, reads its new identity, and then saves each
    ''' hardgood under that box id.
    ''' </summary>
    Private Function InsertSaleOrderLineBox(SaleOrderLineId As Integer, SaleOrderLineBox As SaleOrderLineBox, Command As SqlCommand) As BusinessEntities.SaleOrderLineBox
        Dim commandText As String = " INSERT INTO tblOrderLinesBoxes "

        commandText += "(LineId, BoxCode, BoxSizeCode)"

        commandText += " VALUES "
        commandText += "(@LineId, @BoxCode, @BoxSizeCode)"

        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@LineId", SaleOrderLineId)
        Command.Parameters.AddWithValue("@BoxCode", SaleOrderLineBox.BoxCode.ToString())
        Command.Parameters.AddWithValue("@BoxSizeCode", If(SaleOrderLineBox.BoxSizeCode IsNot Nothing, CObj(SaleOrderLineBox.BoxSizeCode.ToString()), DBNull.Value))

        Command.CommandText = commandText
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()

        ' @@IDENTITY on the same open connection returns the last identity value generated in the
        ' session, which here is the box row just inserted. A trigger that inserts elsewhere would
        ' change it.
        Command.CommandText = "Select @@IDENTITY"

        Dim id As Integer = Command.ExecuteScalar()

        SaleOrderLineBox.Id = id
        ' SaveOrderLineBoxHardgood saves a clone, so the generated id is copied back onto the
        ' hardgood in this box's list.
        If (SaleOrderLineBox.SaleOrderLineBoxHardgoods IsNot Nothing) Then
            For Each objField As SaleOrderLineBoxHardgood In SaleOrderLineBox.SaleOrderLineBoxHardgoods
                Dim so As New BusinessEntities.SaleOrderLineBoxHardgood
                so = CType(SaveOrderLineBoxHardgood(SaleOrderLineBox.Id, objField, Command), SaleOrderLineBoxHardgood)
                objField.Id = so.Id
            Next
        End If
        Return SaleOrderLineBox
    End Function

    ''' <summary>
    ''' Updates the box codes for an existing OrderLineBoxId, then saves its hardgoods the same way
    ''' as an insert. Hardgoods with Id -1 are inserted; the others are updated.
    ''' </summary>
    Private Function UpdateSaleOrderLineBox(SaleOrderLineId As Integer, SaleOrderLineBox As SaleOrderLineBox, Command As SqlCommand) As BusinessEntities.SaleOrderLineBox
        Dim commandText As String = " UPDATE tblOrderLinesBoxes "

        commandText += " SET BoxCode = @BoxCode"
        commandText += " , BoxSizeCode = @BoxSizeCode"

        commandText += " WHERE OrderLineBoxId = @OrderLineBoxId"

        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@BoxCode", SaleOrderLineBox.BoxCode.ToString())
        ' Unlike the insert, BoxSizeCode is passed as the object itself, not its string form.
        Command.Parameters.AddWithValue("@BoxSizeCode", If(SaleOrderLineBox.BoxSizeCode IsNot Nothing, CObj(SaleOrderLineBox.BoxSizeCode), DBNull.Value))
        Command.Parameters.AddWithValue("@OrderLineBoxId", SaleOrderLineBox.Id)

        Command.CommandText = commandText
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
        Dim id As Integer

        If (SaleOrderLineBox.SaleOrderLineBoxHardgoods IsNot Nothing) Then
            For Each objField As SaleOrderLineBoxHardgood In SaleOrderLineBox.SaleOrderLineBoxHardgoods
                Dim so As New BusinessEntities.SaleOrderLineBoxHardgood
                so = CType(SaveOrderLineBoxHardgood(SaleOrderLineBox.Id, objField, Command), SaleOrderLineBoxHardgood)
                objField.Id = so.Id
            Next
        End If
        Return SaleOrderLineBox
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object, which callers CType back to
    ''' SaleOrderLineBoxHardgood. It saves a clone: an Id of -1 inserts, anything else updates.
    ''' </summary>
    Private Function SaveOrderLineBoxHardgood(SaleOrderLineBoxId As Integer, SaleOrderLineBoxHardgood As SaleOrderLineBoxHardgood, Command As SqlCommand)
        SaleOrderLineBoxHardgood = CType(SaleOrderLineBoxHardgood.DeepClone(), BusinessEntities.SaleOrderLineBoxHardgood)
        If (SaleOrderLineBoxHardgood.Id = -1) Then
            SaleOrderLineBoxHardgood = InsertSaleOrderLineBoxHardgood(SaleOrderLineBoxId, SaleOrderLineBoxHardgood, Command)
        Else
            ' Resolves to the UpdateSaleOrderLineBox overload that takes a
            ' SaleOrderLineBoxHardgood, which updates the hardgood row rather than the box.
            SaleOrderLineBoxHardgood = UpdateSaleOrderLineBox(SaleOrderLineBoxId, SaleOrderLineBoxHardgood, Command)
        End If
        Return SaleOrderLineBoxHardgood
    End Function

    ''' <summary>
    ''' With no Hardgood set, nothing is written and the hardgood is returned with its Id unchanged.
    ''' </summary>
    Private Function InsertSaleOrderLineBoxHardgood(SaleOrderLineBoxId As Integer, SaleOrderLineBoxHardgood As SaleOrderLineBoxHardgood, Command As SqlCommand) As BusinessEntities.SaleOrderLineBoxHardgood
        If (SaleOrderLineBoxHardgood.Hardgood IsNot Nothing) Then
            If SaleOrderLineBoxHardgood.Hardgood.Id = -1 Then
                ' Passing the Hardgood property to a ByRef parameter makes VB write the callee's
                ' replacement object back into the property. A matched catalogue item therefore
                ' replaces this hardgood, and a newly inserted one gets its Id.
                SaveOrderLineBoxHardgood(SaleOrderLineBoxHardgood.Hardgood, Command)
            End If

            Dim commandText As String = " INSERT INTO tblOrderLinesBoxHardgoods "
            commandText += "(OrderLineBoxId, HardgoodId, HardgoodType,Quantity,AdditionalText)"

            commandText += " VALUES "
            commandText += "(@OrderLineBoxId, @HardgoodId, @HardgoodType, @Quantity, @AdditionalText)"

            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@OrderLineBoxId", SaleOrderLineBoxId)
            Command.Parameters.AddWithValue("@HardgoodId", SaleOrderLineBoxHardgood.Hardgood.Id)
            Command.Parameters.AddWithValue("@HardgoodType", SaleOrderLineBoxHardgood.Hardgood.HardgoodType.Name.ToString())
            Command.Parameters.AddWithValue("@Quantity", SaleOrderLineBoxHardgood.Quantity)
            Command.Parameters.AddWithValue("@AdditionalText", If(SaleOrderLineBoxHardgood.AdditionalText IsNot Nothing, CObj(SaleOrderLineBoxHardgood.AdditionalText.ToString()), DBNull.Value))
            Command.CommandText = commandText
            Command.ExecuteNonQuery()
            Command.Parameters.Clear()

            Command.CommandText = "Select @@IDENTITY"
            ' The new row's identity becomes this clone's Id, which the caller then copies onto
            ' the original.
            SaleOrderLineBoxHardgood.Id = Command.ExecuteScalar()
        End If

        Return SaleOrderLineBoxHardgood
    End Function

    ''' <summary>
    ''' This overload updates an existing box-hardgood row by its Id. It first resolves a catalogue
    ''' item with Id -1 in the same way as the insert.
    ''' </summary>
    Private Function UpdateSaleOrderLineBox(SaleOrderLineBoxId As Integer, SaleOrderLineBoxHardgood As SaleOrderLineBoxHardgood, Command As SqlCommand) As BusinessEntities.SaleOrderLineBoxHardgood
        If (SaleOrderLineBoxHardgood.Hardgood IsNot Nothing) Then
            If SaleOrderLineBoxHardgood.Hardgood.Id = -1 Then
                SaveOrderLineBoxHardgood(SaleOrderLineBoxHardgood.Hardgood, Command)
            End If

            Dim commandText As String = " UPDATE tblOrderLinesBoxHardgoods SET "

            commandText += " HardgoodId = @HardgoodId"
            commandText += " ,HardgoodType = @HardgoodType"
            commandText += " ,Quantity = @Quantity"
            commandText += " ,AdditionalText = @AdditionalText"

            commandText += " WHERE OrderLineBoxhardgoodId = @OrderLineBoxHardgoodId"

            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@HardgoodId", SaleOrderLineBoxHardgood.Hardgood.Id)
            Command.Parameters.AddWithValue("@HardgoodType", SaleOrderLineBoxHardgood.Hardgood.HardgoodType.Name.ToString())
            Command.Parameters.AddWithValue("@Quantity", SaleOrderLineBoxHardgood.Quantity)
            Command.Parameters.AddWithValue("@AdditionalText", If(SaleOrderLineBoxHardgood.AdditionalText IsNot Nothing, CObj(SaleOrderLineBoxHardgood.AdditionalText.ToString()), DBNull.Value))
            Command.Parameters.AddWithValue("@OrderLineBoxHardgoodId", SaleOrderLineBoxHardgood.Id)
            Command.CommandText = commandText
            Command.ExecuteNonQuery()
            Command.Parameters.Clear()
        End If
        Return SaleOrderLineBoxHardgood
    End Function

    ''' <summary>
    ''' Finds a catalogue item by vendor code and type name and, if found, swaps the caller's
    ''' reference for it. If none is found, the item is inserted as a Cardboard, or as a plain
    ''' hardgood for types "Hardgood" and "Other"; for any other type name nothing is inserted and
    ''' the Id stays -1. It returns nothing, so callers ignore its result.
    ''' </summary>
    Private Function SaveOrderLineBoxHardgood(ByRef Hardgood As Hardgoods.BusinessEntities.ThinHardgood, Command As SqlCommand)

        Dim objDBMHardgood As JalriNo.Hardgoods.DataAccess.DBManagerHardgoods = New Hardgoods.DataAccess.DBManagerHardgoods(ConnString)
        ' DBManagerHardgoods is created with the connection string and does its lookups and
        ' inserts apart from the shared command.
        Dim qHardgood As Hardgoods.BusinessEntities.ThinHardgood = objDBMHardgood.GetThinHardgoodFromVendorCodeAndType(Hardgood.VendorCode, Hardgood.HardgoodType.Name)

        If qHardgood Is Nothing Then
            Command.Parameters.Clear()
            ' Call the DBMHardgood to insert computed hardgood
            If Hardgood.HardgoodType.Name.ToString() = "Cardboard" Then
                ' A new cardboard takes the VendorId from a TOP 1 query with no ORDER BY. That
                ' VendorId also overwrites the one on the caller's hardgood.
                Command.CommandText = "SELECT TOP 1 VendorId FROM tblVendors"
                Hardgood.VendorId = Command.ExecuteScalar()

                Dim InCardboardCategory As New Hardgoods.BusinessEntities.CardboardCategory
                ' The category likewise comes from a TOP 1 query on tblCardboardCategories with no
                ' ordering. ForeignId and OwnerId are then set to 0.
                Command.CommandText = "SELECT TOP 1 CategoryId FROM tblCardboardCategories"
                InCardboardCategory.Id = Command.ExecuteScalar()
                Dim inCardboard As New Hardgoods.BusinessEntities.Cardboard
                inCardboard.Category = InCardboardCategory
                inCardboard.Name = Hardgood.Name
                inCardboard.VendorId = Hardgood.VendorId
                inCardboard.VendorCode = Hardgood.VendorCode
                inCardboard.IntegrationCode = Hardgood.IntegrationCode
                inCardboard.Cost = Hardgood.Cost
                inCardboard.Description = Hardgood.Description
                inCardboard.ForeignId = 0
                inCardboard.OwnerId = 0

                inCardboard = objDBMHardgood.InsertCardboard(inCardboard)
                Hardgood.Id = inCardboard.Id

            ElseIf Hardgood.HardgoodType.Name.ToString() = "Hardgood" Or Hardgood.HardgoodType.Name.ToString() = "Other" Then
                Hardgood.Id = objDBMHardgood.InsertHardgood(Hardgood)
            End If

            ' If it exists then lets simply update it to the ThinHardgood object
        Else
            ' Keeps the caller's integration code when it is not blank, and otherwise uses the
            ' stored one. For example, blank incoming text with "X" stored keeps "X".
            Dim IntegrationCodeToCheck As String = IIf(String.IsNullOrWhiteSpace(Hardgood.IntegrationCode), qHardgood.IntegrationCode, Hardgood.IntegrationCode)
            Hardgood = qHardgood
            Hardgood.IntegrationCode = IntegrationCodeToCheck
        End If

    End Function

    ''' <summary>
    ''' Returns only the first box row found for the line, or Nothing when no box exists. Any
    ''' error is passed on to the caller.
    ''' </summary>
    Public Function GetSaleOrderLineBox(LineId As Integer) As BusinessEntities.SaleOrderLineBox

        Dim connVendor As New SqlConnection(ConnString)
        Dim command As New SqlCommand()
        Dim readerVendorproduct As SqlDataReader
        Dim sqlQuery As String = "SELECT * FROM tblOrderLinesBoxes "

        ' LineId is an integer and is concatenated inside quotes, leaving SQL Server to compare it
        ' against the quoted text.
        sqlQuery += " WHERE LineId = '" + LineId.ToString() + "'"

        ' The connection is opened before the Try, so a failed Open skips the Finally cleanup.
        connVendor.Open()
        command.Connection = connVendor
        command.CommandText = sqlQuery
        Try
            readerVendorproduct = command.ExecuteReader()

            If readerVendorproduct.Read() Then
                ' LoadSaleOrderLineBox reads the current row while the reader is still open. The
                ' Finally block closes the reader only after this returns.
                Return LoadSaleOrderLineBox(readerVendorproduct)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            ' The reader is still Nothing if ExecuteReader threw. It is closed and disposed only
            ' when it is still open.
            If (readerVendorproduct IsNot Nothing) Then
                If Not readerVendorproduct.IsClosed Then
                    readerVendorproduct.Close()
                    readerVendorproduct.Dispose()
                End If
            End If
            connVendor.Close()
            connVendor.Dispose()
            command.Dispose()
        End Try

    End Function

End Class
