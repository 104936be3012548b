' Saves flower purchase orders and publishes them to a service bus topic. Saving inserts or
' updates by Id, then generates marketplace labels for marketplace orders. Publishing tags each
' message with the company code and retries failed sends. When the retries run out, it writes one
' error event log entry per order line inside a database transaction.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Tools
Imports LZStringCSharp
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json


Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Constructors"
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Inserts or updates a PurchaseOrder
    ''' </summary>
    ''' <param name="FlowerPurchaseOrder">PurchaseOrder to insert or update</param>
    ''' <returns>Saved FlowerPurchaseOrder</returns>
    Public Function SaveFlowerPurchaseOrder(ByVal FlowerPurchaseOrder As FlowerPurchaseOrder) As FlowerPurchaseOrder
        Dim SavedFlowerPurchaseOrder As FlowerPurchaseOrder
        ' An Id of -1 marks an order that has not been stored yet, so it is inserted; any other Id
        ' updates the existing row.
        If FlowerPurchaseOrder.Id <> -1 Then
            SavedFlowerPurchaseOrder = UpdateFlowerPurchaseOrder(FlowerPurchaseOrder)
        Else
            SavedFlowerPurchaseOrder = InsertFlowerPurchaseOrder(FlowerPurchaseOrder)
        End If

        If FlowerPurchaseOrder.IsMarketPlace Then
            ' Labels are built from the order that insert or update returned, not from the order
            ' passed in.
            GenerateLabelsPlattform(Nothing, SavedFlowerPurchaseOrder)
        End If

        Return SavedFlowerPurchaseOrder
    End Function

#End Region


    Private Sub SendTopicFlowerPurchaseOrder(SavedFlowerPurchaseOrder As FlowerPurchaseOrder)
        Dim i As Object = 0
        Dim attempts As Object = 1
        Dim companyCode As String = String.Empty
        Dim numberOfAttempts As Integer = 0
        Dim success As Boolean = False
        ' The company's Code is read once and attached to every send attempt below as the
        ' CompanyCode message property.
        companyCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString
        Try
            Dim topicManager As New JalriNo.Infra.ServiceBus.TopicManager("AzureFabricTopic")
            Dim msg As New Microsoft.ServiceBus.Messaging.BrokeredMessage(SavedFlowerPurchaseOrder)
            ' The content type holds the assembly-qualified name of the entity type sent in the
            ' message body.
            msg.ContentType = "JalriNo.BusinessEntities.FlowerPurchaseOrder, JalriNo.BusinessEntities"
            msg.Properties.Add("CompanyCode", companyCode)
            topicManager.TopicMessage(msg, String.Empty)
            i = i + 1
        Catch be As Exception
            ' The first failure is kept because its message, not that of a later retry, is what
            ' gets logged.
            Dim backgroundEx As Exception = be
            i = attempts
            ' Trace: retry 1 fails and sleeps 2 s, retry 2 fails and sleeps 2 s, retry 3 fails and
            ' logs. Counting the first send, that is at most four sends and about 4 s of waiting.
            ' A success ends the loop early.
            While success = False AndAlso numberOfAttempts < 3
                numberOfAttempts += 1
                ' Each retry builds a fresh topic manager and a fresh message instead of reusing
                ' the ones from the failed send.
                Dim topicManager As New JalriNo.Infra.ServiceBus.TopicManager("AzureFabricTopic")
                Dim msg As New Microsoft.ServiceBus.Messaging.BrokeredMessage(SavedFlowerPurchaseOrder)
                msg.ContentType = "JalriNo.BusinessEntities.FlowerPurchaseOrder, JalriNo.BusinessEntities"
                msg.Properties.Add("CompanyCode", companyCode)
                Try
                    topicManager.TopicMessage(msg, String.Empty)
                    success = True
                Catch fe As Exception
                    success = False
                    If (numberOfAttempts < 3) Then
                        System.Threading.Thread.Sleep(2000)
                    Else
                        RegisterQueuedError(SavedFlowerPurchaseOrder, backgroundEx.Message)
                    End If
                End Try
            End While
        End Try
        While i < attempts
            i = i + 1
            Dim topicManager As New JalriNo.Infra.ServiceBus.TopicManager("AzureFabricTopic")
            Dim msg As New Microsoft.ServiceBus.Messaging.BrokeredMessage(SavedFlowerPurchaseOrder)
            msg.ContentType = "JalriNo.BusinessEntities.FlowerPurchaseOrder, JalriNo.BusinessEntities"
            msg.Properties.Add("CompanyCode", companyCode)
            topicManager.TopicMessage(msg, String.Empty)
        End While
    End Sub

    Protected Sub RegisterQueuedError(SavedFlowerPurchaseOrder As FlowerPurchaseOrder, Message As String)
        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction = Nothing
        Dim DBM As New DBManagerCommon(ConnString)
        Try
            cnn.Open()
            tran = cnn.BeginTransaction

            cmd.Connection = cnn
            cmd.CommandType = System.Data.CommandType.Text
            cmd.Transaction = tran
            ' The company code starts each line reference, the same value that is sent on the
            ' topic.
            Dim companyCode As String = ExecuteScalar("SELECT Code FROM tblCompanies").ToString
            For Each Line As FlowerPurchaseOrderLine In SavedFlowerPurchaseOrder.Lines
                ' For example, company code "AB" and line reference "R7" give "AB-R7-". With no
                ' line reference the result is "AB-".
                Dim Reference = companyCode & "-"
                If Not String.IsNullOrEmpty(Line.Reference) Then
                    Reference += Line.Reference.ToString() & "-"
                End If
                ' In Visual Basic, comparing a string to Nothing with = also matches "". A missing
                ' VendorCode therefore becomes "", which keeps the ToString call in the message
                ' below from failing.
                If (Line.VendorCode = Nothing) Then
                    Line.VendorCode = ""
                End If
                Dim Event_log As New EventLogItem
                Dim Log_Name As String = "CylaFenIntegration"
                Event_log.EventType = EventLogType.Error
                Event_log.LogDateTime = Now
                Event_log.User = "QueueManager"
                Event_log.Category = "FlowerPurchaseOrders"
                Event_log.Source = "Purchase Order Entry [Flowers]"
                Event_log.Message = "Error Queueing Order Line: " & Reference & " - Product: " & Line.VendorCode.ToString & " - " & Message
                Event_log.Entity = "Order Line"
                ' The line Id is stored as the entry's value, so each log entry points back to its
                ' own order line.
                Event_log.Value = Line.Id.ToString

                DBM.SaveEventLogItem(Log_Name, Event_log)
            Next
            tran.Commit()

        Catch ex As Exception
            ' tran is Nothing if Open or BeginTransaction threw, so there is nothing to roll back
            ' in that case.
            If tran IsNot Nothing Then tran.Rollback()
            Throw ex
        Finally
            ' The connection and command are closed and disposed whether the commit succeeded or
            ' the exception was rethrown.
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Sub

End Class
