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

    ' Flower order lookups refuse a sort mode other than ASC/DESC, a date column that is not one name and an id list that is not numbers, before any connection.
    <Fact>
    Public Sub FlowerOrderLookupsRejectABadSortModeOrDateColumn()
        Dim manager As New DataManagerProcurement(ConnectionString & ";Connect Timeout=1")
        Assert.Throws(Of ArgumentException)(Function() manager.GetFlowerOrders(1, "POId", "DESC x"))
        Assert.Throws(Of ArgumentException)(Function() manager.GetFlowerOrdersSpecifyingDateColumn(0, -1, -1, "[DueDate][x]", "01/01/2024", "", JalriNo.Enums.POTypes.Request, "-1", "POId", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() manager.GetFlowerOrdersSpecifyingDateColumn(0, -1, -1, "DueDate", "01/01/2024", "", JalriNo.Enums.POTypes.Request, "1,a", "POId", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() manager.GetFlowerNeeds(0, "1,a", "01/01/2024", "01/31/2024", "Flower", "ASC"))
    End Sub

    ' GetNeeds checks its date column, id lists and sort before any connection.
    <Fact>
    Public Sub GetNeedsRejectsABadDateColumnIdListOrSortMode()
        Dim manager As New DataManagerProcurement(ConnectionString & ";Connect Timeout=1")
        Assert.Throws(Of ArgumentException)(Function() manager.GetNeeds("-1", "-1", "-1", "-1", "Due Date", "01/01/2024", "01/31/2024", False, False, "Name", "ASC"))
        Assert.Throws(Of FormatException)(Function() manager.GetNeeds("1) OR (1=1", "-1", "-1", "-1", "DueDate", "01/01/2024", "01/31/2024", False, False, "Name", "ASC"))
        Assert.Throws(Of FormatException)(Function() manager.GetNeeds("-1", "-1", "-1", "1) OR (1=1", "DueDate", "01/01/2024", "01/31/2024", False, False, "Name", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() manager.GetNeeds("-1", "-1", "-1", "-1", "DueDate", "01/01/2024", "01/31/2024", False, False, "Name", "ASC x"))
    End Sub

    ' The filter-values lookup with an alias takes only column names.
    <Fact>
    Public Sub InvoicedPOLinesFilterValuesRejectABadAlias()
        Assert.Throws(Of ArgumentException)(Function() New DataManagerProcurement(ConnectionString & ";Connect Timeout=1").GetZALRINOInvoicedPOLinesFilterValues("Vendor", "Vendor x"))
    End Sub
End Class
