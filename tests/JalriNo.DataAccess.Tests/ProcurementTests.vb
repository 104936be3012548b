' Pure parts of 072's procurement, carrier, printing and JalreRia managers. No test
' here reaches SQL Server: the managers get a connection string to a closed loopback port, and
' only code that runs before any connection opens is called.
Public Class ProcurementTests

    Private Const NoServer As String = "Data Source=127.0.0.1,1;Initial Catalog=None;Connect Timeout=1"

    Private Shared Function ShipmentLines(ParamArray Rows As Object()()) As DataTable
        Dim dt As New DataTable
        For Each Name As String In {"FlowerBoxes", "ProductBoxes", "FlowerFullBoxes", "ProductFullBoxes", "FlowerBoxesReceived", "ProductBoxesReceived",
                                    "FlowerAmount", "ProductAmount", "FlowerStems", "ProductStems", "FlowerBunches", "ProductBunches"}
            dt.Columns.Add(Name, GetType(String))
        Next
        For Each Row As Object() In Rows
            dt.Rows.Add(Row)
        Next
        Return dt
    End Function

    ' RecalculateFlowerPurchaseOrder's job: shipment totals, then each adjustment's amount from them.
    <Fact>
    Public Sub ShipmentTotalsFeedTheAdjustmentAmount()
        Dim db As New DBManagerProcurement(NoServer)
        Dim dt As DataTable = ShipmentLines(New Object() {"3", "2", "0.5", "0", "0", "0", "10.50", "4", "100", "20", "10", "2"},
                                            New Object() {"1", "0", "0.25", "0.25", "0", "0", "5", "0", "50", "0", "5", "0"})
        Dim TotalPOAmount As Decimal = 0, TotalBoxes As Integer = 0, TotalFullBoxes As Decimal = 0
        Dim TotalStems As Integer = 0, TotalBunches As Integer = 0, TotalLines As Integer = 0

        db.CalculateFlowerOrderShipmentTotals(dt, TotalBoxes, TotalFullBoxes, TotalPOAmount, TotalStems, TotalBunches, TotalLines)

        Assert.Equal(6, TotalBoxes)
        Assert.Equal(1D, TotalFullBoxes)
        Assert.Equal(19.5D, TotalPOAmount)
        Assert.Equal(170, TotalStems)
        Assert.Equal(17, TotalBunches)
        Assert.Equal(2, TotalLines)

        Dim Adjustment As New FlowerOrderShipmentMonetaryAdjustment With {.ApplicationMode = ApplicationMode.PerFullEq, .Value = 12.5D}
        Assert.Equal(12.5D, db.CalculateFlowerOrderShipmentTotalAmount(Adjustment, TotalBoxes, TotalFullBoxes, TotalPOAmount, TotalStems, TotalBunches, TotalLines))
    End Sub

    ' One case per application mode branch; totals: 12 boxes, 3 full boxes, 200 amount, 500 stems, 40 bunches, 4 lines.
    <Theory>
    <InlineData(ApplicationMode.PerBox, "2.5", "30")>
    <InlineData(ApplicationMode.PerBunch, "0.5", "20")>
    <InlineData(ApplicationMode.PerStem, "0.1", "50")>
    <InlineData(ApplicationMode.PerLine, "3", "12")>
    <InlineData(ApplicationMode.Percentage, "0.05", "10")>
    <InlineData(ApplicationMode.PerOrder, "7", "7")>
    <InlineData(ApplicationMode.NetValue, "7", "0")>
    Public Sub AdjustmentAmountFollowsTheApplicationMode(Mode As ApplicationMode, Value As String, Expected As String)
        Dim db As New DBManagerProcurement(NoServer)
        Dim Adjustment As New FlowerOrderShipmentMonetaryAdjustment With {.ApplicationMode = Mode, .Value = Decimal.Parse(Value, Globalization.CultureInfo.InvariantCulture)}
        Assert.Equal(Decimal.Parse(Expected, Globalization.CultureInfo.InvariantCulture), db.CalculateFlowerOrderShipmentTotalAmount(Adjustment, 12, 3D, 200D, 500, 40, 4))
    End Sub

    ' SaveFlowerOrderShipmentLines under a comma-decimal culture: 1.5 full boxes stay one value of the INSERT.
    ' The command has no connection, so it fails at ExecuteNonQuery, after its text is built.
    <Fact>
    Public Sub ShipmentLineFullBoxesStayOneValueUnderACommaCulture()
        Dim db As New DBManagerProcurement(NoServer)
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-CO")
        Try
            Assert.ThrowsAny(Of Exception)(Sub() db.SaveFlowerOrderShipmentLines(7, 12, 0, 3, 1.5D, Command))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
        Assert.Contains("VALUES (7,12,0,3,1.5,GETDATE(),", Command.CommandText)
    End Sub

    <Theory>
    <InlineData("12345-6789", "12345")>
    <InlineData("501", "00501")>
    <InlineData("AB-12", Nothing)>
    <InlineData("K1A 0B1", Nothing)>
    Public Sub FormatZIPCodeKeepsTheFiveDigitPart(ZIPCode As String, Expected As String)
        Assert.Equal(Expected, DBManagerCarriers.FormatZIPCode(ZIPCode))
    End Sub

    ' UpdateFarmLine writes the cost into its SQL text; no connection is set, so only the text is checked.
    <Fact>
    Public Sub FarmLineCostIsWrittenWithAPointInACommaCulture()
        Dim Command As New Data.SqlClient.SqlCommand
        Dim Saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.ThrowsAny(Of Exception)(Sub() GetType(DBManagerProcurement).GetMethod("UpdateFarmLine", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New DBManagerProcurement(NoServer), New Object() {7, 2, 10, 12.5F, "HB", Command}))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Saved
        End Try
        Assert.Contains(", Cost = 12.5, ", Command.CommandText)
    End Sub

    <Fact>
    Public Sub PrinterScriptTagsBecomeControlCharacters()
        Assert.Equal(Chr(2) & "L" & Chr(27) & "D11" & Chr(3), DBManagerPrinting.ReplaceSpecialChars("<STX>L<ESC>D11<ETX>"))
    End Sub

End Class
