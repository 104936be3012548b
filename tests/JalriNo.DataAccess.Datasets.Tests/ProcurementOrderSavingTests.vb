' DataManagerProcurement when no database can be reached: the reopen of an order gives False
' instead of a null reference from the transaction it never began.
Public Class ProcurementOrderSavingTests

    <Fact>
    Public Sub OpenHardgoodOrderGivesFalseWhenTheConnectionCannotOpen()
        Assert.False(New DataManagerProcurement(ConnectionString & ";Connect Timeout=1").OpenHardgoodOrder(1, 7, "buyer"))
    End Sub

    <Fact>
    Public Sub AdjustmentTypeDeleteAndDefaultVendorCodeSaveGiveFalseWhenTheConnectionCannotOpen()
        Dim manager As New DataManagerProcurement(ConnectionString & ";Connect Timeout=1")
        Assert.False(manager.DeleteAdjustmentType(1))
        Assert.False(manager.InsertDefaultVendorProductCode(1, 2, "P1", "S1", "S2", "buyer"))
        Assert.False(manager.InsertDefaultVendorProductCode(1, 2, "P1", "S1", "S2", "buyer", "L", "F"))
    End Sub
End Class
