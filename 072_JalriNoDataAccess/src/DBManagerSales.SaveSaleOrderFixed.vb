' Saves a sale order and then runs its follow-up work. The order header, its invoice and an
' open-market PO number are written inside one SQL transaction, which is rolled back and logged if
' any of those steps fails. After the commit, the order snapshot, line approval statuses and
' planning orders are each tried on their own, and their errors are gathered so the saved order is
' still returned with the failures listed in its Tags. The file also reloads line products, and
' pushes an order to a "CylaFen" Service Bus queue on a foreground thread that retries up to three
' times.
Imports GalviNor.Core.Win.DataAccess
Imports GalviNor.Core

Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports Newtonsoft.Json
Imports JalriNo.Flowers.BusinessEntities
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Security
Imports JalriNo.Tools
Imports System.Data.SqlClient
Imports JalriNo.Enums

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region "SaleOrderFixed"
    ''' <summary>
    ''' Returns the order as saved, possibly a different instance from the one passed in, with Id
    ''' and PONumber filled. It throws only when the transactional part fails; later failures are
    ''' reported through Tags instead of being thrown.
    ''' </summary>
    Public Function SaveSaleOrderFixed(ByVal SaleOrder As SaleOrder) As SaleOrder
        Dim dbSettings As New DBManagerSettings(connectionString)
        Dim dbCust As New DBManagerCustomers(connectionString)
        Dim dbUsers As New DBManagerUsers(connectionString, "")
        Dim dbVendors As New DBManagerVendors(connectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim transcn As SqlClient.SqlTransaction
        Dim saved As Boolean = False
        Dim saleOrderToPlanning As Boolean
        Dim ArraylIst As List(Of Integer)
        Dim AggregateException As New List(Of Exception)
        Dim generalSettings As DataRow
        Dim SnapshotIsActive As Integer = 0

        ' General settings are read before the connection opens, so this query runs outside the
        ' order transaction.
        generalSettings = dbSettings.GetGeneralSettings

        ' The CompanyTypeId value gates every snapshot and approval step below; those steps run
        ' only when it converts to 1.
        SnapshotIsActive = System.Convert.ToInt32(generalSettings.Item("CompanyTypeId"))

        ' Normalising a null CreatedBy to empty lets the Trim calls below and in the approval
        ' loops run without a null check.
        If (String.IsNullOrEmpty(SaleOrder.CreatedBy)) Then
            SaleOrder.CreatedBy = String.Empty
        End If
        Dim User As User = New User()
        User = dbUsers.GetUserByName(SaleOrder.CreatedBy.Trim())

        ' All later changes are made to the DeepClone result rather than to the caller's instance,
        ' and that result is what gets returned.
        SaleOrder = SaleOrder.DeepClone


        cmd.Connection = conn
        Dim customerApprovalRequired As Boolean

        Try
            conn.Open()
            transcn = conn.BeginTransaction
            cmd.Transaction = transcn

            ' These reads are passed the command, so they run on the open connection inside the
            ' transaction.
            Dim accountingSettings As DataRow = dbSettings.GetAccountingSettings(cmd)
            customerApprovalRequired = dbCust.GetCustomerApprovalRequired(SaleOrder.Customer.Id, cmd)
            ' The Boolean setting is stored on the order as 1 or 0 before the insert or update
            ' writes it.
            Dim saleOrderRelationshipMode As Boolean = accountingSettings.Item("SaleOrderRelationShipMode")

            If saleOrderRelationshipMode = True Then
                SaleOrder.SaleOrderRelationShipMode = 1
            Else
                SaleOrder.SaleOrderRelationShipMode = 0
            End If

            ' Captures the product ids of new lines, marked by Id -1, before the insert or update
            ' runs. SaveOrderSnapshot later receives this list for those lines.
            ArraylIst = SaleOrder.Lines.Where(Function(x) x.Id = -1).Select(Function(obj) obj.Product.Id).ToList()

            ' An Id of -1 marks an unsaved order, so the insert path is taken and a new Id comes
            ' back on the returned order.
            If SaleOrder.Id = -1 Then
                SaleOrder = InsertSaleOrderFixed(SaleOrder, cmd)
                If SaleOrder.SalesProgram = SalesProgram.Programed Then
                    ' Runs only after the insert, because it needs the order Id that the insert
                    ' has just produced.
                    UpdateOrderReference(SaleOrder.OrderReference, SaleOrder.Id, cmd)
                End If
                SaleOrder.DateCreated = DateTime.Now
            Else
                ' Updates also receive the snapshot flag, unlike the insert path.
                SaleOrder = UpdateSaleOrderFixed(SaleOrder, cmd, SnapshotIsActive)
            End If

            UpdateInvoice(SaleOrder, cmd)

            ' Open-market orders with no PO number get one built from the new Id; for example, Id
            ' 1523 gives "OM1523". Because this runs after the insert, the Id is already known.
            If SalesProgram.OpenMarket.GetHashCode() = SaleOrder.SalesProgram AndAlso String.IsNullOrEmpty(SaleOrder.PONumber) Then
                SaleOrder.PONumber = "OM" & SaleOrder.Id.ToString()
                cmd.CommandText = "UPDATE tblOrders SET PONumber = @PONumber WHERE OrderId = @OrderId"
                cmd.CommandType = CommandType.Text
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PONumber", SaleOrder.PONumber.Trim())
                cmd.Parameters.AddWithValue("@OrderId", SaleOrder.Id)
                cmd.ExecuteNonQuery()
            End If

            ' Commit the transaction
            cmd.Transaction.Commit()
            ' Set only after the commit succeeds. At the end of the method it separates a
            ' committed order with follow-up errors from a failure that must be thrown.
            saved = True

        Catch ex As Exception
            ' Undoes the insert or update, the invoice update and the PO number together, so a
            ' partial order is not left behind.
            If cmd.Transaction IsNot Nothing Then
                cmd.Transaction.Rollback()
            End If

            ' The error is logged through a separate manager on its own connection string, so the
            ' log entry is not lost in the rollback.
            Dim dbm As New Common.DataAccess.DBManagerCommon(ConnString)
            Dim eli As New Common.BusinessEntities.EventLogItem
            Dim user1 = "SalesOrder"
            eli.EventType = Common.BusinessEntities.EventLogType.Error
            eli.LogDateTime = Now()
            eli.User = "Sales Order"
            eli.Category = "Sales"
            eli.Source = "Sales Order"
            eli.Message = $"Error {ex.Message}"
            eli.Entity = "Order Line"
            eli.Value = $"Order Id: {SaleOrder.Id} - PONumber {SaleOrder.PONumber}"
            dbm.SaveEventLogItem(user1, eli)

            ' Rethrowing skips all the follow-up steps below, and the Finally block still closes
            ' the connection.
            Throw ex
        Finally
            ' The connection is closed here in every case, before the follow-up steps run; those
            ' steps get no shared transaction.
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try

        ' Each follow-up step from here on has its own Try. A failure is added to
        ' AggregateException, and the remaining steps still run against the already committed
        ' order.
        Try
            If (SnapshotIsActive = 1) Then
                SaveOrderSnapshot(SaleOrder.Id, ArraylIst, SaleOrder.CreatedBy, SaleOrder.SalesProgram, 1)
            End If
        Catch ex As Exception
            AggregateException.Add(ex)
        End Try

        ' Line approval statuses for regular orders apply only when the order is not a master,
        ' snapshots are active and the order is released.
        If SaleOrder.SalesProgram = SalesProgram.Regular AndAlso Not SaleOrder.IsMaster Then

            Try
                If SnapshotIsActive = 1 Then

                    Dim isthirdParty As Boolean = False

                    If SaleOrder.Released Then
                        ' When the customer needs no approval, every line gets a new status record
                        ' with ApprovalStatusId 0.
                        If Not customerApprovalRequired Then
                            Dim orderLinesApprovalStatus As New List(Of OrderLineApprovalStatus)

                            For Each item In SaleOrder.Lines
                                ' A line with no default vendor counts as third party. Otherwise
                                ' VendorIsPartner decides, and each line is looked up separately.
                                If item.DefaultVendorId.HasValue = False Then
                                    isthirdParty = True
                                Else

                                    isthirdParty = dbVendors.VendorIsPartner(item.DefaultVendorId.Value)
                                End If

                                Dim OrderLineApprovalStatus As New OrderLineApprovalStatus
                                OrderLineApprovalStatus.OrderLineId = item.Id
                                OrderLineApprovalStatus.StatusDateApplied = Now()
                                OrderLineApprovalStatus.Boxes = item.Boxes
                                OrderLineApprovalStatus.ApprovalStatusId = 0
                                ' The stored flag is 0 when isthirdParty is True and 1 otherwise.
                                OrderLineApprovalStatus.IsthirdPartyVendor = If(isthirdParty, 0, 1)
                                ' The user found by CreatedBy supplies the name and Id; if none
                                ' was found, the trimmed CreatedBy is used with UserId 0.
                                If (Not User Is Nothing) Then
                                    OrderLineApprovalStatus.UserName = User.UserName.ToString()
                                    OrderLineApprovalStatus.UserId = User.Id
                                Else
                                    OrderLineApprovalStatus.UserName = SaleOrder.CreatedBy.Trim()
                                    OrderLineApprovalStatus.UserId = If(IsNothing(User), 0, User.Id)
                                End If

                                OrderLineApprovalStatus.Price = item.Price
                                orderLinesApprovalStatus.Add(OrderLineApprovalStatus)
                            Next

                            If (orderLinesApprovalStatus.Count > 0) Then
                                ' The save is skipped when the order has no lines, so an empty
                                ' list is never sent.
                                SaveOrderLinesApprovalStatus(orderLinesApprovalStatus, "OrderEntry")
                            End If
                        Else
                            ' When customer approval is required, a status record is added only
                            ' for lines that already have at least one approval status row. New
                            ' lines with no history are left out.
                            Dim OrderLinesApprovalStatus = New List(Of OrderLineApprovalStatus)

                            For Each line In SaleOrder.Lines
                                ' This runs one count query per line, outside any transaction.
                                Dim orderLineCount = CountOrderLineApprovalStatus(line.Id)

                                If orderLineCount > 0 Then
                                    If line.DefaultVendorId.HasValue = False Then
                                        isThirdParty = True
                                    Else
                                        isThirdParty = dbVendors.VendorIsPartner(line.DefaultVendorId.Value)
                                    End If

                                    Dim OrderLineApprovalStatus As New OrderLineApprovalStatus
                                    OrderLineApprovalStatus.OrderLineId = line.Id
                                    OrderLineApprovalStatus.StatusDateApplied = Now()
                                    OrderLineApprovalStatus.Boxes = line.Boxes
                                    OrderLineApprovalStatus.ApprovalStatusId = 0
                                    OrderLineApprovalStatus.UserName = If(IsNothing(User), SaleOrder.CreatedBy.Trim(), User.UserName.ToString())
                                    OrderLineApprovalStatus.Price = line.Price
                                    OrderLineApprovalStatus.UserId = If(IsNothing(User), 0, User.Id)
                                    OrderLineApprovalStatus.IsthirdPartyVendor = If(isthirdParty, 0, 1)
                                    OrderLinesApprovalStatus.Add(OrderLineApprovalStatus)
                                End If
                            Next

                            If (OrderLinesApprovalStatus.Count > 0) Then
                                SaveOrderLinesApprovalStatus(OrderLinesApprovalStatus, "OrderEntry")
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                AggregateException.Add(ex)
            End Try

        End If

        ' Programmed orders follow the same two approval paths, but they use the customer's
        ' standing-approval flag and do not set IsthirdPartyVendor.
        If SaleOrder.SalesProgram = SalesProgram.Programed Then
            Try
                If SnapshotIsActive = 1 Then

                    Dim customerStandingApprovalRequired = dbCust.GetCustomerStandingApprovalRequired(SaleOrder.Customer.Id)
                    If SaleOrder.Released Then
                        ' When no standing approval is needed, every line gets a status record
                        ' with ApprovalStatusId 0.
                        If Not customerStandingApprovalRequired Then
                            Dim orderLinesApprovalStatus = New List(Of OrderLineApprovalStatus)

                            For Each line In SaleOrder.Lines
                                Dim OrderLineApprovalStatus As New OrderLineApprovalStatus
                                OrderLineApprovalStatus.OrderLineId = line.Id
                                OrderLineApprovalStatus.StatusDateApplied = Now()
                                OrderLineApprovalStatus.Boxes = line.Boxes
                                OrderLineApprovalStatus.ApprovalStatusId = 0
                                If (Not User Is Nothing) Then
                                    OrderLineApprovalStatus.UserName = User.UserName.ToString()
                                    OrderLineApprovalStatus.UserId = User.Id
                                Else

                                    OrderLineApprovalStatus.UserName = SaleOrder.CreatedBy.Trim()
                                    OrderLineApprovalStatus.UserId = If(IsNothing(User), 0, User.Id)
                                End If
                                OrderLineApprovalStatus.Price = line.Price

                                orderLinesApprovalStatus.Add(OrderLineApprovalStatus)
                            Next

                            If (orderLinesApprovalStatus.Count > 0) Then
                                SaveOrderLinesApprovalStatus(orderLinesApprovalStatus, "OrderEntry")
                            End If
                        Else
                            ' When standing approval is required, only lines that already have
                            ' approval status rows get a new record.
                            Dim OrderLinesApprovalStatus = New List(Of OrderLineApprovalStatus)

                            For Each line In SaleOrder.Lines
                                Dim orderLineCount = CountOrderLineApprovalStatus(line.Id)

                                If orderLineCount > 0 Then
                                    Dim OrderLineApprovalStatus As New OrderLineApprovalStatus
                                    OrderLineApprovalStatus.OrderLineId = line.Id
                                    OrderLineApprovalStatus.StatusDateApplied = Now()
                                    OrderLineApprovalStatus.Boxes = line.Boxes
                                    OrderLineApprovalStatus.ApprovalStatusId = 0
                                    OrderLineApprovalStatus.UserName = If(IsNothing(User), SaleOrder.CreatedBy.Trim(), User.UserName.ToString())
                                    OrderLineApprovalStatus.Price = line.Price
                                    OrderLineApprovalStatus.UserId = If(IsNothing(User), 0, User.Id)
                                    OrderLinesApprovalStatus.Add(OrderLineApprovalStatus)
                                End If

                            Next

                            If (OrderLinesApprovalStatus.Count > 0) Then
                                SaveOrderLinesApprovalStatus(OrderLinesApprovalStatus, "OrderEntry")
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                AggregateException.Add(ex)
            End Try
        End If

        Try
            If Not IsNothing(SaleOrder) Then
                ' The MRP planning save runs for every saved order. The production settings then
                ' decide whether the further planning steps run.
                SavePlanningOrdersMRP(SaleOrder.Id, SaleOrder.CreatedBy)

                Dim productionSettings As DataRow = dbSettings.GetProductionSettings()
                saleOrderToPlanning = System.Convert.ToBoolean(productionSettings.Item("SaleOrderToPlanning"))
                Dim allowAutomaticPlannedDates As Boolean = System.Convert.ToBoolean(productionSettings.Item("AllowAutomaticPlannedDates"))

                ' Production planning runs only when SaleOrderToPlanning is set. Automatic planned
                ' dates and open-market planning are extra steps inside that gate.
                If saleOrderToPlanning Then
                    SaveProductionPlanningOrders(SaleOrder.Lines, SaleOrder.CreatedBy)
                    If allowAutomaticPlannedDates Then
                        SavePlanningOrders(SaleOrder.Id, SaleOrder.CreatedBy)
                    End If
                    If SaleOrder.SalesProgram = SalesProgram.OpenMarket Then
                        SaveProductionPlanningOrdersForOM(SaleOrder.Lines, SaleOrder.CreatedBy)
                    End If
                End If
            End If
        Catch ex As Exception
            AggregateException.Add(ex)
        End Try

        ' When any follow-up step failed but the order was committed, the order is returned with a
        ' Tags summary instead of an exception.
        If AggregateException IsNot Nothing AndAlso AggregateException.Count > 0 Then
            If (saved) Then
                Dim Id As String = SaleOrder.Id.ToString()
                Dim OrderReference As String = SaleOrder.OrderReference
                Dim exceptios As String = Environment.NewLine
                ' Each collected error contributes its inner exception message when one is
                ' present, otherwise its own message, one per line.
                exceptios = String.Join(Environment.NewLine, AggregateException.Where(Function(ex) ex IsNot Nothing).[Select](Function(ex) If(Not String.IsNullOrEmpty(ex.InnerException?.Message), ex.InnerException.Message, ex.Message)))

                ' Tags takes the form "true, Id, OrderReference, messages". For example, order 10
                ' with reference R1 and two errors gives "true, 10, R1, " followed by both
                ' messages on separate lines.
                Dim tags As String = String.Format("true, {0}, {1}, {2}", Id, OrderReference, exceptios)

                SaleOrder.Tags = tags

                Return SaleOrder
            Else
                ' Rethrows the first collected error.
                Throw AggregateException.FirstOrDefault()
            End If
        Else
            Return SaleOrder
        End If
    End Function

#End Region

    ''' <summary>
    ''' Replaces each line's product with the instance that GetProductInstances returns for that
    ''' product's Id, taking the first item of the result. Lines are handled one at a time, with one
    ''' query per line.
    ''' </summary>
    Public Function SaveMultiStoreNewProductModel(ByVal SaleOrder As SaleOrder) As SaleOrder
        Dim dbProducts As New Products.DataAccess.DBManagerProducts(Me.connectionString)
        For i As Integer = 0 To SaleOrder.Lines.Count - 1
            Dim line As SaleOrderLine = SaleOrder.Lines(i)
            Dim product As Object = New Products.BusinessEntities.Product()
            Dim IdsList As List(Of Integer) = New List(Of Integer)
            Dim id As Integer = SaleOrder.Lines(i).Product.Id
            IdsList.Add(id)
            ' CreatedBy is passed as the second argument to the lookup; it would fail if CreatedBy
            ' were null.
            product = dbProducts.GetProductInstances(IdsList, SaleOrder.CreatedBy.ToString())
            SaleOrder.Lines(i).Product = product(0)
            SaleOrder.Lines(i) = line
        Next

        Return SaleOrder
    End Function

    ''' <summary>
    ''' The setting is read on the calling thread; when it is on, the queueing runs on a separate
    ''' thread and this method returns at once.
    ''' </summary>
    Private Sub SendSaleOrderToCylaFenIntegrationQueue(ByVal SaleOrder As SaleOrder)
        Dim cylaFenEnabled As Boolean = System.Convert.ToBoolean(ExecuteScalar("SELECT CylaFenContinuousIntegrationEnabled FROM [Settings.Sales]"))

        If cylaFenEnabled Then
            Dim ts As New ParameterizedThreadStart(AddressOf QueueSaleOrder)
            Dim t As Thread = New Thread(ts)
            ' A foreground thread keeps the process alive until queueing finishes, so the send is
            ' not cut off at shutdown.
            t.IsBackground = False
            t.Start(SaleOrder)
        End If
    End Sub

    ''' <summary>
    ''' Sends the order to the "CylaFen" queue, creating the queue if needed. On success it records
    ''' the last queued time and clears the queueing fault of each line.
    ''' </summary>
    Public Sub QueueSaleOrder(ByVal SaleOrder As BusinessEntities.SaleOrder)
        Dim qm As Infra.ServiceBus.QueueManager = Nothing
        Dim companyCode As String = Nothing
        Dim iteration As Integer = 0
        Dim queued As Boolean = False
        Dim sent As Boolean = False
        Try
            qm = New Infra.ServiceBus.QueueManager("CylaFen")

            If qm.QueueExists = False Then
                qm.CreateQueue()
            End If

            ' The CompanyCode message property comes from the order's facility when one is set.
            ' Otherwise it comes from the Code query on tblCompanies.
            If SaleOrder.Facility IsNot Nothing Then
                companyCode = ExecuteScalar($"SELECT dbo.GetCompanyOrFacilityCode({SaleOrder.Facility.Id})").ToString()
            Else

                companyCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()
            End If

            ' The order object is the message body; ContentType and the Type property name its
            ' type for the receiver.
            Dim msg = New Microsoft.ServiceBus.Messaging.BrokeredMessage(SaleOrder)
            msg.ContentType = "JalriNo.BusinessEntities.SaleOrder, JalriNo.BusinessEntities"
            msg.Properties.Add("Type", SaleOrder.GetType().ToString())
            msg.Properties.Add("CompanyCode", companyCode)
            msg.MessageId = Guid.NewGuid.ToString

            qm.QueueMessage(msg)
            ' Set as soon as the send succeeds, so a retry after a later failure, such as in the
            ' timestamp update, does not queue the order twice.
            sent = True
            Me.UpdateLastUtcDateQueued(SaleOrder)
            For Each line In SaleOrder.Lines
                Me.UnregisterEntityQueueingFault("SaleOrderLine", line.Id.ToString)
            Next
            queued = True
        Catch ex As Exception
            ' Retries are possible only when the queue manager and company code were obtained;
            ' otherwise the failure is recorded straight away.
            If SaleOrder IsNot Nothing AndAlso qm IsNot Nothing AndAlso companyCode IsNot Nothing Then
                ' There are at most three retry attempts. Each builds a fresh message with a new
                ' MessageId and resends only if the earlier send did not go through.
                Do While Not queued AndAlso iteration < 3
                    iteration += 1

                    Dim msg = New Microsoft.ServiceBus.Messaging.BrokeredMessage(SaleOrder)
                    msg.ContentType = "JalriNo.BusinessEntities.SaleOrder, JalriNo.BusinessEntities"
                    msg.Properties.Add("Type", SaleOrder.GetType().ToString())
                    msg.Properties.Add("CompanyCode", companyCode)
                    msg.MessageId = Guid.NewGuid.ToString

                    Try
                        If Not sent Then
                            qm.QueueMessage(msg)
                            sent = True
                        End If
                        Me.UpdateLastUtcDateQueued(SaleOrder)
                        For Each line In SaleOrder.Lines
                            Me.UnregisterEntityQueueingFault("SaleOrderLine", line.Id.ToString)
                        Next
                        queued = True
                    Catch exr As Exception
                        queued = False

                        ' After each of the first two failures it waits 2000 ms. The third failure
                        ' records the original error on the order and the retry error on each
                        ' line.
                        If iteration < 3 Then
                            System.Threading.Thread.Sleep(2000)
                        Else
                            Me.RegisterQueuedError(SaleOrder, ex.Message)
                            For Each line In SaleOrder.Lines
                                Me.RegisterEntityQueueingFault("SaleOrderLine", line.Id.ToString, exr.Message)
                            Next
                        End If
                    End Try
                Loop
            Else
                ' The error is recorded on the order and on every line without any retry.
                Me.RegisterQueuedError(SaleOrder, ex.Message)
                For Each line In SaleOrder.Lines
                    Me.RegisterEntityQueueingFault("SaleOrderLine", line.Id.ToString, ex.Message)
                Next
            End If
        End Try
    End Sub

End Class
