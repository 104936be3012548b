' The inventory manager when the database cannot be reached: the receive and save calls that
' promise False on any error keep that promise.
Public Class InventoryReceivingTests

    <Fact>
    Public Sub ReceiveAndSaveReturnFalseWhenTheConnectionCannotOpen()
        Dim inventory As New DataManagerInventory(ConnectionString & ";Connect Timeout=1")
        Assert.False(inventory.ReceiveHardgoodOrder(1, "clerk"))
        Assert.False(inventory.ReceiveFlowerOrder(1, "clerk"))
        Assert.False(inventory.InsertHardgoodsCriticalLevels(1, "A", 2, 3, 4, "clerk"))
    End Sub

End Class
