' The pure parts of the shipping manager and the CSFI due date: box serials in base 36 and CSFI
' due dates, and generic flower colours of no ids. No connection is ever opened.
' (Procurement totals, ZIP codes: ProcurementTests.)
Public Class ManagersTests

    Private Const ConnectionString As String = SalesTests.ConnectionString

    <Fact>
    Public Sub BoxSerialsConvertBetweenBase10AndBase36()
        Dim Shipping As New DBManagerShipping(ConnectionString)
        Assert.Equal("0", Shipping.ConvertBase10ToBase36(0))
        Assert.Equal("2s", Shipping.ConvertBase10ToBase36(100))
        Assert.Equal(100.0, Shipping.ConvertBase36ToBase10("2S"))
        Assert.Equal(46655.0, Shipping.ConvertBase36ToBase10(Shipping.ConvertBase10ToBase36(46655)))
    End Sub

    <Fact>
    Public Sub ToNumBaseKeepsEveryDigitOfLargeNumbers()
        Assert.Equal("9007199254740993", DBManagerShipping.ToNumBase("9007199254740993", 10, False, False))
        Assert.Equal("FFFFFFFFFFFFFFFF", DBManagerShipping.ToNumBase("18446744073709551615", 16, False, False))
    End Sub

    <Fact>
    Public Sub GetCSFIDueDateWritesTheMonthAsALetter()
        Dim Procurement As New DBManagerProcurement(ConnectionString)
        Assert.Equal("A24", Procurement.GetCSFIDueDate("1/24"))
        Assert.Equal("G2024", Procurement.GetCSFIDueDate("7/ 2024 "))
        Assert.Equal("L24", Procurement.GetCSFIDueDate("12/24"))
        Assert.Equal("24", Procurement.GetCSFIDueDate("13/24"))
    End Sub

    <Fact>
    Public Sub GenericFlowerColorsOfNoIdsAreNone()
        Dim Flowers As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnectionString)
        Assert.Empty(Flowers.GetThinGenericFlowerColorsByIds(New List(Of Integer)))
    End Sub

End Class
