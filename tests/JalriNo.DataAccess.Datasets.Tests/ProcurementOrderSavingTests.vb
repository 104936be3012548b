' DataManagerProcurement and DataManagerQuality when no database can be reached: saves give False
' instead of a null reference from the transaction they never began.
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

    <Fact>
    Public Sub QualityCreditChangesGiveFalseWhenTheConnectionCannotOpen()
        Dim manager As New DataManagerQuality(ConnectionString & ";Connect Timeout=1")
        Assert.False(manager.DeleteFlowerQualityCredit(1))
        Assert.False(manager.ValueQualityCredit(1, 1.5, 0, 0, "inspector"))
    End Sub

    ' Unlinking users from one vendor leaves their links to other vendors alone.
    <Fact>
    Public Sub DeleteVendorsUsersUnlinksTheUsersFromThatVendorOnly()
        Dim command As New SqlClient.SqlCommand
        Assert.ThrowsAny(Of InvalidOperationException)(Function() New DataManagerVendors(ConnectionString).DeleteVendorsUsers(7, {"3"}, command))
        Assert.Contains("WHERE VendorId = 7 AND UserId IN", command.CommandText)
    End Sub
End Class
