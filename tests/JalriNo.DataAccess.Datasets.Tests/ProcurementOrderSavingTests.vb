' DataManagerProcurement when no database can be reached: the reopen of an order gives False
' instead of a null reference from the transaction it never began.
Public Class ProcurementOrderSavingTests

    <Fact>
    Public Sub OpenHardgoodOrderGivesFalseWhenTheConnectionCannotOpen()
        Assert.False(New DataManagerProcurement(ConnectionString & ";Connect Timeout=1").OpenHardgoodOrder(1, 7, "buyer"))
    End Sub
End Class
