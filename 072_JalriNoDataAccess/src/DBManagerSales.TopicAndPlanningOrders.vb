' Publishes sale orders to a service-bus topic, records the result per order line, and runs the
' production-planning stored procedures for single lines or whole orders. TopicSaleOrder publishes
' one message tagged with the company code. It then calls UpdateLastUtcDateQueued to stamp and log
' each line, and clears each line's queueing fault. If that fails, it retries, and after the last
' failure it calls RegisterQueuedError and records a fault for each line. Both logging helpers
' build the same line label from the company code, the optional order reference and the
' zero-padded line number. The planning methods each open their own connection and run one
' procedure call per line or per order, with no shared transaction.
Imports GalviNor.Utils
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ServiceBus
Imports Microsoft.ServiceBus.Messaging
Imports GalviNor.Core
Imports JalriNo.Tools.Mail
Imports JalriNo.Tools
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Infra.ServiceBus
Imports GalviNor.Integration.Core
Imports LZStringCSharp
Imports GalviNorAzure.CrossCutting
Imports Newtonsoft.Json
Imports GalviNor.Core.SmsNotification

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Publishes the order to the CylaFen topic, retrying on failure. The publish error itself
    ''' is never rethrown to the caller; only errors raised while logging can reach it.
    ''' </summary>
    Public Sub TopicSaleOrder(SaleOrder As SaleOrder)

        ' tm and companyCode stay Nothing until they are assigned, and the Catch block tests them
        ' to tell whether publishing was ever possible.
        Dim tm As JalriNo.Infra.ServiceBus.TopicManager
        Dim companyCode As String

        ' iteration counts retries, salesQueued marks the whole sequence as done, and published
        ' keeps the order from being sent twice.
        Dim iteration As Integer = 0
        Dim salesQueued As Boolean = False
        Dim published As Boolean = False

        ' Any failure after the publish also enters the retry path, including the timestamp
        ' update and the fault cleanup, but the order is not published again.
        Try
            tm = New JalriNo.Infra.ServiceBus.TopicManager("CylaFen")

            ' The topic is created on first use, so publishing does not need it to exist
            ' beforehand.
            If Not tm.TopicExists() Then
                tm.CreateTopic()
            End If

            ' ToString throws if the query returns Nothing, so a missing company row fails before
            ' any message is built.
            companyCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

            ' The order is the message body, and ContentType and the Type property name the entity
            ' type so a receiver can read it back.
            Dim msg = New BrokeredMessage(SaleOrder)
            msg.ContentType = "JalriNo.BusinessEntities.SaleOrder, JalriNo.BusinessEntities"
            msg.Properties.Add("Type", SaleOrder.GetType().ToString())
            msg.Properties.Add("CompanyCode", companyCode)
            msg.MessageId = Guid.NewGuid().ToString()

            tm.TopicMessage(msg, "SalesOrders")
            ' published is set immediately after the send, so a later failure in the timestamp
            ' update or fault cleanup does not send the order again.
            published = True
            UpdateLastUtcDateQueued(SaleOrder)

            For Each Line As SaleOrderLine In SaleOrder.Lines
                UnregisterEntityQueueingFault("SaleOrderLine", Line.Id.ToString())
            Next

            salesQueued = True

        Catch ex As Exception
            ' When the topic manager or the company code was never obtained, the retry loop is
            ' skipped and the order goes straight to the error branch below.
            If Not SaleOrder Is Nothing AndAlso Not tm Is Nothing AndAlso Not companyCode Is Nothing Then
                ' At most three retries follow the first attempt; once a publish succeeds,
                ' later attempts only repeat the timestamp update and fault cleanup.
                While Not salesQueued AndAlso iteration < 3
                    iteration = iteration + 1
                    ' Each attempt builds a new message with a fresh MessageId, since a sent
                    ' BrokeredMessage cannot be sent again.
                    Dim msg = New BrokeredMessage(SaleOrder)
                    msg.ContentType = "JalriNo.BusinessEntities.SaleOrder, JalriNo.BusinessEntities"
                    msg.Properties.Add("Type", SaleOrder.GetType().ToString())
                    msg.Properties.Add("CompanyCode", companyCode)
                    msg.MessageId = Guid.NewGuid().ToString()


                    Try
                        ' If the original attempt already published, a retry only repeats the
                        ' database updates.
                        If Not published Then
                            tm.TopicMessage(msg, "SalesOrders")
                            published = True
                        End If
                        UpdateLastUtcDateQueued(SaleOrder)

                        For Each Line As SaleOrderLine In SaleOrder.Lines
                            UnregisterEntityQueueingFault("SaleOrderLine", Line.Id.ToString())
                        Next

                        salesQueued = True
                    Catch ex2 As Exception
                        salesQueued = False

                        ' For example, the first attempt fails and then iterations 1 and 2 fail,
                        ' each followed by a 2-second wait. When iteration 3 also fails, the
                        ' errors are recorded and the loop ends, after four attempts in all.
                        If iteration >= 3 Then
                            RegisterQueuedError(SaleOrder, ex.Message)
                            For Each Line As SaleOrderLine In SaleOrder.Lines
                                RegisterEntityQueueingFault("SaleOrderLine", Line.Id.ToString(), ex2.Message)
                            Next
                        Else
                            System.Threading.Thread.Sleep(2000)
                        End If
                    End Try
                End While
            Else
                ' Setup failed before any publish was possible, so the error is logged for the
                ' order and a fault is recorded for each line, with no retry.
                RegisterQueuedError(SaleOrder, ex.Message)
                For Each Line As SaleOrderLine In SaleOrder.Lines
                    RegisterEntityQueueingFault("SaleOrderLine", Line.Id.ToString(), ex.Message)
                Next
            End If


        End Try
    End Sub

    ''' <summary>
    ''' Writes one Error event per order line, labelled with the line's external sequence number and
    ''' vendor code, and rethrows any failure to the caller.
    ''' </summary>
    Protected Sub RegisterQueuedError(SaleOrder As SaleOrder, Message As String)
        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim trans As SqlClient.SqlTransaction
        Dim cmn As New JalriNo.Common.DataAccess.DBManagerCommon(ConnString)
        Dim ProductionPlantCode As String

        Try
            cnn.Open()
            trans = cnn.BeginTransaction
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            ' The company code serves as the prefix of the label shown in each log message.
            ProductionPlantCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

            For Each Line As SaleOrderLine In SaleOrder.Lines

                Dim ExternalSequenceNumber As String
                ' For example, company "P1", reference "R9" and line number 7 produce "P1-R9-007".
                ' With an empty reference the result is "P1-007".
                ExternalSequenceNumber = ProductionPlantCode & "-"
                If Not String.IsNullOrEmpty(SaleOrder.OrderReference) Then
                    ExternalSequenceNumber = ExternalSequenceNumber & SaleOrder.OrderReference.ToString() & "-"
                End If

                ' The "#000" format pads to at least three digits, so 7 becomes "007" while 1234
                ' stays "1234".
                ExternalSequenceNumber = ExternalSequenceNumber & Line.ExternalSequenceNumber.ToString("#000")

                Dim Item As New JalriNo.Common.BusinessEntities.EventLogItem
                Dim logCode As String

                logCode = "CylaFenIntegration"

                Item.EventType = JalriNo.Common.BusinessEntities.EventLogType.[Error]
                Item.LogDateTime = Now
                Item.User = "QueueManager"
                Item.Category = "Sales"
                Item.Source = "Orders Approval"
                Item.Message = "Error Queueing Order Line: " + ExternalSequenceNumber + " - Product: " + Line.VendorCode.ToString + " - " + Message
                Item.Entity = "Order Line"
                Item.Value = Line.Id.ToString()

                ' The event log code "CylaFenIntegration" groups these entries together with the
                ' success entries written by UpdateLastUtcDateQueued.
                cmn.SaveEventLogItem(logCode, Item)
            Next

            trans.Commit()

        Catch ex As Exception
            ' On any failure the transaction is rolled back and the exception is rethrown, so
            ' TopicSaleOrder's retry loop sees it.
            If trans IsNot Nothing Then trans.Rollback()
            Throw ex
        Finally
            cnn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Stamps each line's LastUtcDateQueued with the server's UTC time inside one transaction, then
    ''' logs an Information event per line. It rethrows on failure so the caller can retry.
    ''' </summary>
    Protected Sub UpdateLastUtcDateQueued(SaleOrder As SaleOrder)
        Dim query As String
        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim trans As SqlClient.SqlTransaction
        Dim cmn As New JalriNo.Common.DataAccess.DBManagerCommon(ConnString)
        Dim ProductionPlantCode As String

        Try
            cnn.Open()
            trans = cnn.BeginTransaction
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            ProductionPlantCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

            For Each Line As SaleOrderLine In SaleOrder.Lines

                Dim ExternalSequenceNumber As String
                ExternalSequenceNumber = ProductionPlantCode & "-"
                If Not String.IsNullOrEmpty(SaleOrder.OrderReference) Then
                    ExternalSequenceNumber = ExternalSequenceNumber & SaleOrder.OrderReference.ToString() & "-"
                End If

                ExternalSequenceNumber = ExternalSequenceNumber & Line.ExternalSequenceNumber.ToString("#000")

                ' Each UPDATE runs on cmd within the transaction, so if one line fails, the stamps
                ' already written for earlier lines are rolled back.
                query = "UPDATE tblFarmLines SET LastUtcDateQueued = GETUTCDATE() "
                query = query & " WHERE LineId = " & Line.Id.ToString()
                cmd.CommandText = query
                cmd.ExecuteNonQuery()

                Dim Item As New JalriNo.Common.BusinessEntities.EventLogItem
                Dim logCode As String

                logCode = "CylaFenIntegration"

                Item.EventType = JalriNo.Common.BusinessEntities.EventLogType.Information
                Item.LogDateTime = Now
                Item.User = "QueueManager"
                Item.Category = "QueueManager"
                Item.Source = "Orders Approval"
                ' The success message uses the same label format as RegisterQueuedError, so the
                ' success and error entries for a line carry matching labels.
                Item.Message = "Order Line: " + ExternalSequenceNumber + " - Product: " + Line.VendorCode.ToString + " has been Queued Successfully."
                Item.Entity = "Order Line"
                Item.Value = Line.Id.ToString()

                cmn.SaveEventLogItem(logCode, Item)
            Next

            trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw ex
        Finally
            cnn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Calls the line-level planning procedure once per sale order line, on one connection that is
    ''' opened before the Try and closed in Finally.
    ''' </summary>
    Public Sub SaveProductionPlanningOrders(ByVal SaleOrderLines As List(Of SaleOrderLine), ByVal userName As String)

        Dim query As String
        Dim SaleOrderLineId As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)

        connection.Open()
        command.Connection = connection

        Try

            ' Each line is executed separately with no transaction, so a failure stops the loop
            ' and leaves earlier lines already processed.
            For i As Integer = 0 To SaleOrderLines.Count - 1
                ' Convert.ToInt32 throws if the Id cannot be represented as an Int32.
                SaleOrderLineId = System.Convert.ToInt32(SaleOrderLines(i).Id)

                query = " EXEC [dbo].[Production_GenerateProductionPlanningOrderLine] " + SaleOrderLineId.ToString() + ", @UserName"
                command.CommandText = query
                ' Clearing the parameters keeps the reused command down to a single @UserName
                ' parameter on every pass.
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@UserName", userName.ToString())
                command.ExecuteNonQuery()
            Next

        Catch ex As Exception
            Throw ex
        Finally
            command.Connection.Close()
            command.Connection.Dispose()
            command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Works like SaveProductionPlanningOrders but calls the ForOM variant of the procedure. The
    ''' per-line loop, the missing transaction and the cleanup are the same.
    ''' </summary>
    Public Sub SaveProductionPlanningOrdersForOM(ByVal SaleOrderLines As List(Of SaleOrderLine), ByVal userName As String)

        Dim query As String
        Dim SaleOrderLineId As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)

        connection.Open()
        command.Connection = connection

        Try

            For i As Integer = 0 To SaleOrderLines.Count - 1
                SaleOrderLineId = System.Convert.ToInt32(SaleOrderLines(i).Id)

                query = " EXEC [dbo].[Production_GenerateProductionPlanningOrderLineForOM] " + SaleOrderLineId.ToString() + ", @UserName"
                command.CommandText = query
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@UserName", userName.ToString())
                command.ExecuteNonQuery()
            Next

        Catch ex As Exception
            Throw ex
        Finally
            command.Connection.Close()
            command.Connection.Dispose()
            command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless the settings report MRP as active. Otherwise it runs the MRP planning
    ''' procedure for the whole order and then applies the production-center rules.
    ''' </summary>
    Public Sub SavePlanningOrdersMRP(ByVal orderId As Integer, ByVal userName As String)

        Dim settings = New DBManagerSettings(ConnString)
        Dim IsMRPActive As Boolean = settings.IsMRPActive()
        If IsMRPActive Then

            Using MRPPlanningCnn As New SqlConnection(ConnString)
                Using MRPPlanningCmd As New SqlCommand("[Planning].[SavePlanningOrdersMRP]", MRPPlanningCnn)
                    MRPPlanningCmd.CommandType = CommandType.StoredProcedure
                    MRPPlanningCmd.Parameters.AddWithValue("@OrderId", orderId)
                    MRPPlanningCmd.Parameters.AddWithValue("@UserName", userName)
                    Try
                        MRPPlanningCnn.Open()
                        MRPPlanningCmd.ExecuteNonQuery()
                    Catch
                        ' The bare Throw keeps the original stack trace, and because it leaves the
                        ' method, ApplyProductionCenterRules is skipped when the procedure fails.
                        Throw

                    End Try
                End Using
            End Using
            ' This runs after the MRP connection has been disposed, so it does not share that
            ' connection.
            ApplyProductionCenterRules(orderId)
        End If
    End Sub

    ''' <summary>
    ''' Generates planning lines for a whole order in one procedure call, with the integer order id
    ''' embedded in the text and the user name passed as a parameter.
    ''' </summary>
    Public Sub SavePlanningOrders(ByVal OrderId As Integer, ByVal userName As String)

        Dim query As String

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)

        connection.Open()
        command.Connection = connection

        Try

            query = $" EXEC [dbo].[Planning_GenerateProductionPlanningOrderLine] {OrderId}, @UserName"
            command.CommandText = query
            ' userName must not be Nothing, because calling ToString on it throws before the
            ' command runs.
            command.Parameters.AddWithValue("@UserName", userName.ToString())
            command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            command.Connection.Close()
            command.Connection.Dispose()
            command.Dispose()
        End Try
    End Sub

End Class
