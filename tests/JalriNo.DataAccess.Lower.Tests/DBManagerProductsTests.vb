''' <summary>
''' Checks two DBManagerProducts calls that cannot reach their back ends. Sending a product
''' definition hands the work to a separate thread, which, with no ServiceBus connection string in
''' AppSettings, writes its failure to Trace and does not throw to the caller. A delete against a
''' closed port returns False.
''' </summary>
Public Class DBManagerProductsTests

    <Fact>
    Public Sub SendProductDefinitionToAllocationProcessTracesAFailedSendAndTheProcessGoesOn()
        ' This test run has no "Microsoft.ServiceBus.ConnectionString", so the queue's thread fails.
        Dim Log As New IO.StringWriter()
        Dim Listener As New Diagnostics.TextWriterTraceListener(Log)
        ' The added listener copies all Trace output into the StringWriter so the message can be
        ' searched.
        Diagnostics.Trace.Listeners.Add(Listener)
        Try
            Dim Manager As New JalriNo.Products.DataAccess.DBManagerProducts("Data Source=127.0.0.1;Initial Catalog=JalriNo")
            Manager.SendProductDefinitionToAllocationProcess(New JalriNo.Products.BusinessEntities.Product With {.Id = 5})
            ' The message comes from another thread, so the log is polled every 50 ms for up to
            ' ten seconds.
            Dim Deadline As Date = Date.Now.AddSeconds(10)
            While Not Log.ToString().Contains("not found in AppSettings") AndAlso Date.Now < Deadline
                Threading.Thread.Sleep(50)
            End While
            Assert.Contains("Microsoft.ServiceBus.ConnectionString not found in AppSettings section", Log.ToString())
        Finally
            ' Removing the listener keeps later tests from writing into this log.
            Diagnostics.Trace.Listeners.Remove(Listener)
        End Try
    End Sub

    <Fact>
    Public Sub DeleteProductFlowerGradeAssortmentReturnsFalseWhenNoServerAnswers()
        ' Port 1 on loopback has nothing listening, and Connect Timeout=1 keeps the failure short.
        Dim Manager As New JalriNo.Products.DataAccess.DBManagerProducts("Data Source=127.0.0.1,1;Initial Catalog=JalriNo;Connect Timeout=1")
        Assert.False(Manager.DeleteProductFlowerGradeAssortment(1))
    End Sub

End Class
