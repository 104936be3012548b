' The pure parts of the production, HR, shipping and printing managers: the GTIN-14 check
' digit, the weeks of a year, the pick-list HTML, the built-in UPC label scripts, and a service
' result whose Data holds several tables. No database is reached.
Public Class ProductionShippingReportsTests

    <Fact>
    Public Sub CalculateChecksumDigitGTIN13GivesTheGtin14CheckDigitOfThirteenDigits()
        Dim production As New DataManagerProduction(ConnectionString)
        Assert.Equal(2, production.CalculateChecksumDigitGTIN13("1001234567890"))
        Assert.Equal(7, production.CalculateChecksumDigitGTIN13("0000000000001"))
        Assert.Equal(-1, production.CalculateChecksumDigitGTIN13("100123456789"))
    End Sub

    <Fact>
    Public Sub CreateWeeksOfYearListsSevenDayWeeksUntilTheYearEnds()
        Dim weeks As DataTable = New DataManagerHumanResources(ConnectionString).CreateWeeksOfYear(2024, New Date(2024, 1, 7))

        Assert.Equal(52, weeks.Rows.Count)
        Assert.Equal(New Date(2024, 1, 13), weeks.Rows(0)("DateTo"))
        Assert.Equal(52L, weeks.Rows(51)("Week"))
        Assert.Equal(New Date(2024, 12, 29), weeks.Rows(51)("DateFrom"))
        Assert.Equal(New Date(2025, 1, 4), weeks.Rows(51)("DateTo"))
    End Sub

    <Fact>
    Public Sub GetStrHTMLForItemsEncodesTheItemsAndAddsUpTheBoxes()
        Dim items As New DataTable
        items.Columns.Add("Slot", GetType(String))
        items.Columns.Add("ProductName", GetType(String))
        items.Columns.Add("BoxCode", GetType(String))
        items.Columns.Add("Pack", GetType(Integer))
        items.Columns.Add("Boxes", GetType(Integer))
        items.Rows.Add("A12 ", "Roses <Red> & White", "QB", 10, 4)
        items.Rows.Add(DBNull.Value, DBNull.Value, "HB", 25, 7)
        Dim shipping As New DataManagerShipping(ConnectionString)

        Dim byBoxCode As DataRow = shipping.getStrHTMLForItems(items, 3).Rows(0)
        Dim html As String = CStr(byBoxCode("HTML"))
        Assert.Equal(11, byBoxCode("TotalBoxes"))
        Assert.Contains("<td><b>A12</b></td><td>Roses &lt;Red&gt; &amp; White</td><td>QBx10</td><td><b>4<b></td>", html)
        Assert.Contains("<td>-</td><td>-</td><td>HBx25</td>", html)
        Assert.Equal(1, html.Split({"class='header'>Product<"}, StringSplitOptions.None).Length - 1)
        Assert.EndsWith("</tr></table>", html)

        Dim byProduct As DataRow = shipping.getStrHTMLForItems(items, 2).Rows(0)
        Assert.Equal(11, byProduct("TotalBoxes"))
        Assert.Equal(2, CStr(byProduct("HTML")).Split({"<b>Product</b>"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub GetUPCTextBuildsTheBuiltInLayoutsWithHalfTheQuantityForTwinLabels()
        Dim printing As New DataManagerPrinting(ConnectionString)
        Dim model As New JalriNo.BusinessEntities.PrinterModel

        Dim generic As String = printing.GetUPCText(model, 1, "Roses;Dozen", "012345678905", "$9.99", "PD 01/05", "A1", "Colombia", 5, "")
        Assert.StartsWith(Chr(2) & "Kf0040" & Chr(2) & "LD11" & vbCr & "1B2205500310015" & "01234567890" & vbCr, generic)
        Assert.Contains("1911S000100001500250023Roses" & vbCr, generic)
        Assert.DoesNotContain("Dozen", generic)
        Assert.EndsWith("Q0003" & vbCr & "E", generic)

        Dim purchaseOrder As String = printing.GetUPCText(model, 3, "Tulips", "012345678905", "$5", "Display Until01/05", "A1", "Holland", 4, "")
        Assert.Contains("<[Dsʺ04ʺʺDISPLAY UNTIL 01/05ʺ]>", purchaseOrder)
        Assert.Contains("<[Piʺ0002ʺʺ000ʺʺ2:C:6:2:0ʺʺ0ʺ]>", purchaseOrder)
        Assert.DoesNotContain("'", purchaseOrder)
    End Sub

    <Fact>
    Public Sub GetShippingLabelPrinterScriptPrintsTheLabelsQuantityPerBox()
        Dim info As New DataManagerProduction.BoxLabeInfo With {.Employee = ""}
        Dim script As String = New DataManagerPrinting(ConnectionString).GetShippingLabelPrinterScript(9, info, {7}, vbCr, 3)
        Assert.Equal(3, script.Split({Chr(2) & "L"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub TransformServiceResultReadsTheFirstTableWhenDataHoldsSeveral()
        Dim general As New DataManagerGeneral(ConnectionString)
        Dim result As New ServiceResult With {
            .Value = "{""Data"":[{""Columns"":["" Slot"",""Boxes""],""Rows"":[[""A1"",3]]},{""Columns"":[""Other""],""Rows"":[]}]}"}

        Dim transformed = CType(CallPrivate(general, GetType(DataManagerGeneral), "TransformServiceResult", result, "GetBoxes"), ServiceResult)
        Dim table As DataTable = CType(transformed.Value, DataTable)
        Assert.Equal("GetBoxes", table.TableName)
        Assert.Equal({"Slot", "Boxes"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("A1", table.Rows.Cast(Of DataRow).Single()("Slot"))

        Assert.Null(CallPrivate(general, GetType(DataManagerGeneral), "TransformServiceResult", New ServiceResult With {.Value = "{}"}, "GetBoxes"))
    End Sub

    ' A short column such as "Slot " does not make the flowers-shipped report throw.
    <Fact>
    Public Sub CreateTempTableFromFlowersShippedReportTakesColumnsShorterThanNineCharacters()
        Dim reports As New DataManagerShippingReports(ConnectionString)
        Assert.Equal("CREATE TABLE #temp (Slot  char(30),Customer varchar(150))",
                     CallPrivate(reports, GetType(DataManagerShippingReports), "CreateTempTableFromFlowersShippedReport", "Slot ,Customer AS Customer"))
    End Sub

    ' The shipping reports check their sort terms and id lists before any connection is opened;
    ' ordinary report input passes the check and only fails on the unreachable server.
    <Fact>
    Public Sub ShippingReportsRejectABadSortTermOrIdListBeforeConnecting()
        Dim reports As New DataManagerShippingReports(ConnectionString & ";Connect Timeout=1")
        Assert.Throws(Of ArgumentException)(Function() reports.GetShippingOrdersReport("Customer,", "-1", "-1", "-1", "-1", 0, "2024-01-01", "2024-01-31", "Name; x", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetFlowersShippedReport(1, "Customer AS Customer", "Customer", "-1", "1) OR (1=1", "-1", "-1", "-1", "-1", "-1", "2024-01-01", "2024-01-31", "Customer", "ASC"))
        Assert.IsNotType(Of ArgumentException)(Record.Exception(Function() reports.GetFlowersShippedReport(1, "Customer AS Customer,SUM(StemsShipped) AS StemsShipped", "Customer", "-1", "3,7", "-1", "-1", "-1", "-1", "-1", "2024-01-01", "2024-01-31", "Customer", "DESC")))
    End Sub

    ' A server that cannot be reached makes the production saves give False, as their summaries
    ' promise, rather than a NullReferenceException from the cleanup of an unset transaction or command.
    <Fact>
    Public Sub ProductionSavesGiveFalseWhenTheDatabaseCannotBeOpened()
        Dim production As New DataManagerProduction(ConnectionString & ";Connect Timeout=1")
        Assert.False(production.InsertChopAndDropLabor(1, DataManagerProducts.ProductTypes.Bouquet, 12, 1.5F))
        Assert.False(production.InsertWorkGroup(1, "Packing"))
        Assert.False(production.DeleteProductionWork(1, "7"))
        Assert.False(production.UpdateEmployeesStartTime(1, {7}, {"SupportWork"}, {"2024-03-05 08:00"}))
        Assert.False(production.PWOUpdateEmployeesFinishTime(1, {7}, {"SupportWork"}, {"2024-03-05 17:00"}))
        Assert.False(production.DeleteEmployeesFromWorkGroup(3))
        Assert.False(production.UpdateProductionWorkGroup(New DataTable))
        Assert.False(production.UpdateProductionWork(1, 1, "01/05/2024 08:00", "01/05/2024 09:00", 1.5F, "SupportWork"))
        Assert.False(production.DeleteWorkOrderBoxes(1, 1, 1, "1,2"))
    End Sub

    ' The box pack saves promise False on any failure, also when the server cannot be reached.
    <Fact>
    Public Sub BoxPackSavesGiveFalseWhenTheDatabaseCannotBeOpened()
        Dim products As New DataManagerProducts(ConnectionString & ";Connect Timeout=1")
        Assert.False(products.SetBouquetPack(1, 1, 12, "QB", 2.5F))
        Assert.False(products.SetBulkPack(1, 3, 2, "QB", 2.5F))
        Assert.False(products.SetConsumerPack(1, 3, 2, "QB", 2.5F))
    End Sub

    ' The pallet, shipment-file, box-attach and auto bill of lading saves give their failure
    ' result when the server cannot be reached, not a NullReferenceException from the rollback
    ' of a transaction never begun.
    <Fact>
    Public Sub ShippingSavesGiveTheirFailureResultWhenTheDatabaseCannotBeOpened()
        Dim shipping As New DataManagerShipping(ConnectionString & ";Connect Timeout=1")
        Assert.False(shipping.UpdatePallet(1, "7", 1, 1))
        Assert.False(shipping.AddBoxToPallet(1, 7, 1))
        Assert.False(shipping.RemoveBoxFromPallet(1, 7, 1))
        Assert.False(shipping.StoreBox(1, 0, 7, -1, -1, Nothing))
        Assert.False(shipping.UpdateBoxesPerFile(1, 1, 2, 0.5D, "", "user"))
        Assert.Equal(-1, shipping.SaveShipmentFile(New DataTable, "user", "file.txt"))
        Assert.False(shipping.StoreBoxesByPalletId(1, 2, 7, 3, 4, 5))
        Assert.False(shipping.AttachBoxToShipment(1, 1))
        Assert.False(shipping.AutoBillOfLading(1, "user"))
    End Sub

    ' The production reports throw ArgumentException for a column, sort or date column that is not
    ' a column name and for an id that is not an integer, before the SQL goes to the server; a
    ' good column list passes unchanged.
    <Fact>
    Public Sub ProductionReportsTakeOnlyColumnNamesAndIntegerIds()
        Dim reports As New DataManagerProductionReports(ConnectionString & ";Connect Timeout=1")
        Assert.Throws(Of ArgumentException)(Function() reports.GetOrders(1, "Customer; x", "-1", "-1", "-1", "-1", "20240101", "20240131", False, "Customer", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetOrders(1, "Customer", "1) OR (1=1", "-1", "-1", "-1", "20240101", "20240131", False, "Customer", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetOrders(1, "Customer", "-1", "-1", "-1", "-1", "20240101", "20240131", False, "Customer; x", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetProductionOrderLinesReport("-1", "-1", "DueDate; x", Date.Today, Date.Today))
        Assert.Equal("tblOrders.DueDate, [Final Customer] DESC,", CallPrivate(Nothing, GetType(DataManagerCommon), "CheckedList", "tblOrders.DueDate, [Final Customer] DESC,", Type.Missing, Type.Missing))
    End Sub

    ' The quality credit reports throw ArgumentException for a column or sort that is not a
    ' column name and for a vendor or flower id that is not an integer, before the SQL goes to the server.
    <Fact>
    Public Sub QualityReportsTakeOnlyColumnNamesAndIntegerIds()
        Dim reports As New DataManagerQualityReports(ConnectionString & ";Connect Timeout=1")
        Assert.Throws(Of ArgumentException)(Function() reports.GetFlowerQualityCredits("Vendor; x", JalriNo.Enums.POTypes.All, "-1", "-1", "-1", -1, "-1", Date.Today, Date.Today, "Vendor", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetFlowerQualityCredits("Vendor", JalriNo.Enums.POTypes.All, "1) OR (1=1", "-1", "-1", -1, "-1", Date.Today, Date.Today, "Vendor", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetFlowerQualityCreditIssues("-1", "-1", "DueDate", Date.Today, Date.Today, "Vendor; x", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetFlowerQualityCreditIssues("1,a", "-1", "DueDate", Date.Today, Date.Today, "Vendor", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetFlowerQualityCreditIssues("-1", "1,a", "DueDate", Date.Today, Date.Today, "Vendor", "ASC"))
    End Sub

End Class
