' The pure parts of the sales, customers and printing managers: producibility, the ALDI/COSTCO
' text files, the CSFI prebook record, the id lists and sort clauses put into SQL, raw TCP
' printing, and a delete and saves with no server to reach. No database is opened.
Public Class SalesCustomersPrintingTests

    <Fact>
    Public Sub IsStillProducableCountsCalendarDaysFromToday()
        ' Only the date counts, not the hours: two days and one hour ahead meets a two-day lead,
        ' but one day and twenty-three hours, almost as long, does not.
        Assert.True(DataManagerSales.IsStillProducable(Date.Today.AddDays(2).AddHours(1), 2))
        Assert.False(DataManagerSales.IsStillProducable(Date.Today.AddDays(1).AddHours(23), 2))
        ' With a lead of zero, today still qualifies and yesterday does not.
        Assert.True(DataManagerSales.IsStillProducable(Date.Today, 0))
        Assert.False(DataManagerSales.IsStillProducable(Date.Today.AddDays(-1), 0))
    End Sub

    <Fact>
    Public Sub GenerateTxtFileWritesOnlyTheSectionsOfTheChosenCustomer()
        ' A fresh GUID name in the temp folder keeps each run's layout file separate.
        Dim layout As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' The layout has two sections, and the customer number passed to GenerateTxtFile picks
        ' one: 1 writes "ALDI Lines" and 2 writes "COTSCO Lines". Rows come from the data set's
        ' Lines table, whose column names the bound columns use as their Value.
        File.WriteAllText(layout,
            "<TextFile Type=""FixedWidth"" Delimiter="""" FileExtension=""txt""><Sections>" &
            "<Section Name=""ALDI Lines""><Columns>" &
            "<Column Binding=""true"" Value=""Slot"" Length=""6"" WithSpaces=""true"" />" &
            "<Column Binding=""true"" Value=""Boxes"" Length=""3"" />" &
            "</Columns></Section>" &
            "<Section Name=""COTSCO Lines""><Columns><Column Value=""COSTCO"" /></Columns></Section>" &
            "</Sections></TextFile>")
        ' Finally deletes the temp layout even when an assertion fails.
        Try
            Dim data As New DataSet
            Dim lines As DataTable = data.Tables.Add("Lines")
            lines.Columns.Add("Slot", GetType(String))
            lines.Columns.Add("Boxes", GetType(Integer))
            lines.Rows.Add("A12", 4)
            lines.Rows.Add("B7", 10)
            Dim manager As New DataManagerSales(ConnectionString)

            ' Single() also asserts that exactly one file comes back.
            Dim aldi As List(Of Byte()) = manager.GenerateTxtFile("invoices", layout, data, 1)
            ' Slot is padded with spaces to its length of 6, so "A12" gets three spaces and "B7"
            ' four. Boxes, without WithSpaces, is written as is ("4", "10") although its length is
            ' 3. Each row ends in CRLF, and one more CRLF closes the file.
            Assert.Equal("A12   4" & vbCrLf & "B7    10" & vbCrLf & vbCrLf, Encoding.ASCII.GetString(aldi.Single()))

            ' The unbound column writes its literal "COSTCO" once per row of Lines, so the two
            ' rows give two lines.
            Dim costco As String = Encoding.ASCII.GetString(manager.GenerateTxtFile("invoices", layout, data, 2).Single())
            Assert.Equal("COSTCO" & vbCrLf & "COSTCO" & vbCrLf & vbCrLf, costco)
        Finally
            File.Delete(layout)
        End Try
    End Sub

    <Fact>
    Public Sub GenerateTxtFileLeavesTheLayoutFileClosed()
        ' The layout has no sections, so only the reading and closing of the file are exercised.
        Dim layout As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(layout, "<TextFile Type=""FixedWidth"" Delimiter="""" FileExtension=""txt""><Sections /></TextFile>")
        Try
            Dim manager As New DataManagerSales(ConnectionString)
            manager.GenerateTxtFile("invoices", layout, New DataSet, 0)
            ' FileShare.None fails with an IOException while any other handle on the file is still
            ' open. Opening it here proves GenerateTxtFile released the layout.
            Using exclusive As New FileStream(layout, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Assert.True(exclusive.Length > 0)
            End Using
        Finally
            File.Delete(layout)
        End Try
    End Sub

    <Fact>
    Public Sub GetCSFIPrebookOrderScriptLaysTheFieldsOutAtFixedWidths()
        ' The values are chosen so each field can be found in the record. Both flower and colour
        ' codes are "ROSE10", the CCOD has nine distinct letters, and the PO number shows up at
        ' two different widths.
        Dim prebook As New DataManagerSales.CSFIPrebookOrder With {
            .CompanyCode = "JN  ", .FileType = DataManagerSales.FileType.P, .DateFile = New DateTime(2024, 1, 5, 9, 30, 0),
            .Number = Space(6), .LineNo = 2, .CreationDate = New Date(2024, 1, 4), .ModificationDate = New Date(2024, 1, 5),
            .DueDate = New Date(2024, 1, 9), .DueDay = " ", .CustomerCode = "C0042", .PONumber = 12345, .Salesperson = "SP",
            .ShipTo = Space(5), .BoxSubType = Space(2), .CodeGrower = Space(2), .CodeFlower = "ROSE10", .CodeColor = "ROSE10",
            .CCOD = "ABCDEFGHI", .BoxType = DataManagerSales.BoxType.F, .UnitsperBox = 25, .Boxes = 3, .Comments = Space(36),
            .LabelType = Space(2), .ProductName = "Red Rose".PadRight(20), .LabelInfo1 = Space(12), .LabelInfo2 = Space(12),
            .LabelInfo3 = Space(20), .SleeveType = Space(3), .Food = Space(2), .UPC = Space(14), .CodeMiscellaneous = Space(2),
            .SlotNumber = Space(10), .Bouquetinformation = True, .ModificationsOnly = " ", .DateModificationAfter = New Date(2024, 1, 5),
            .SpecifyFOB = True, .FOB = 1.5, .TypeRecord = DataManagerSales.TypeRecord.PREB, .Status = DataManagerSales.Status.NORMAL,
            .CSFIOperator = 434, .DeliveryDate = Space(6), .OrderType = Space(2), .ColorName = "Red".PadRight(30)}

        Dim record As String = New DataManagerSales(ConnectionString).GetCSFIPrebookOrderScript(prebook)

        ' The company code "JN  " appears as just "JN", followed by the file type letter and the
        ' file date as year, month, day, hour and minute. Next come the six-space number, LineNo
        ' padded to "002", three dates as yyyyMMdd, the due day, the customer, and the PO number
        ' zero-padded to ten digits.
        Assert.StartsWith("JNP202401050930" & Space(6) & "002" & "20240104" & "20240105" & "20240109" & " " & "C0042" & "0000012345" & "SP", record)
        ' Only pieces of some fields are written: "RO" from the flower code, "SE" from the colour
        ' code and "FGH" from the CCOD. Units per box is padded to four digits ("0025") and boxes
        ' to three ("003").
        Assert.Contains("RO" & "SE" & "FGH" & "F" & "0025" & "003" & "000", record)
        Assert.Contains("Red Rose", record)
        ' Record type, status and operator sit side by side with no separators.
        Assert.Contains("PREBNORMAL434", record)
        ' The record closes with the CCOD's first four letters, the colour name padded to 30, the
        ' PO number again at eight digits ("00012345") and 18 spaces.
        Assert.EndsWith("ABCD" & "  " & "Red".PadRight(30) & "00012345" & Space(18), record)
    End Sub

    ' The id lists and sort clauses that the sales and customer managers paste into their SQL (the
    ' most used copies of these guards): numbers and column names pass, anything else is refused.
    <Fact>
    Public Sub IdListsAndSortClausesLetOnlyNumbersAndColumnNamesIntoSql()
        ' Each id is trimmed, leading zeros are dropped ("07" becomes "7") and "null" in any case
        ' becomes NULL. The last value passes although it is larger than an Int32.
        Assert.Equal("3,7,NULL,12345678901", CallPrivate(Nothing, GetType(DataManagerSales), "ToIdList", " 3, 07,null,12345678901"))
        ' An empty list gives an empty string rather than an exception.
        Assert.Equal("", CallPrivate(Nothing, GetType(DataManagerSales), "ToIdList", ""))
        ' Nothing is passed as the target because ToIdList is Shared; CallPrivate rethrows the
        ' inner exception, so the ArgumentException is seen directly.
        Assert.Throws(Of ArgumentException)(Function() CallPrivate(Nothing, GetType(DataManagerSales), "ToIdList", "1) OR (1=1"))

        ' A column with no direction of its own gets the default mode ("[Customer] ASC"), and an
        ' explicit DESC is kept.
        Assert.Equal(" ORDER BY tblOrders.DueDate DESC, [Customer] ASC",
                     CallPrivate(Nothing, GetType(DataManagerSales), "OrderByClause", "tblOrders.DueDate DESC, [Customer]", "ASC"))
        ' A single column that carries its own direction gets no default and keeps a trailing
        ' space.
        Assert.Equal(" ORDER BY DueDate DESC ", CallPrivate(Nothing, GetType(DataManagerSales), "OrderByClause", "DueDate DESC", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() CallPrivate(Nothing, GetType(DataManagerSales), "OrderByClause", "Name; DROP TABLE tblOrders", "ASC"))
        Assert.Throws(Of ArgumentException)(Function() CallPrivate(Nothing, GetType(DataManagerSales), "BuildOrderBy", "DueDate", "DESC; --"))
        ' Each dotted part is bracketed, and a part already bracketed with an escaped "]]" is kept
        ' as it stands.
        Assert.Equal("[tblOrders].[Due]]Date]", CallPrivate(Nothing, GetType(DataManagerSales), "SqlColumnName", "tblOrders.[Due]]Date]"))

        Dim customers As New DataManagerCustomers(ConnectionString)
        ' FormatOrderBy is an instance method, so a manager is passed as the target.
        Assert.Equal(" ORDER BY Name DESC", CallPrivate(customers, GetType(DataManagerCustomers), "FormatOrderBy", "Name", "DESC"))
        Assert.Throws(Of ArgumentException)(Function() CallPrivate(customers, GetType(DataManagerCustomers), "FormatOrderBy", "Name' --", "DESC"))
    End Sub

    ' A server that cannot be reached makes the delete report False, as documented, rather than
    ' fail on the transaction it never began.
    <Fact>
    Public Sub DeleteOrganizationReturnsFalseWhenTheServerCannotBeReached()
        ' Connect Timeout=1 keeps the failing connection attempt to about a second.
        Assert.False(New DataManagerCustomers(ConnectionString & ";Connect Timeout=1").DeleteOrganization(1))
    End Sub

    <Fact>
    Public Sub CreditTypeAndOrderPermissionSavesReturnFalseWhenTheServerCannotBeReached()
        Dim manager As New DataManagerSales(ConnectionString & ";Connect Timeout=1")
        Assert.False(manager.UpdateCreditType(1, "Damaged"))
        Assert.False(manager.UpdateOrderPermission(1, True, "7"))
    End Sub

    ' With no server, the district, store order return and user group saves give False and the
    ' invoice credits report raises the connection error, not a NullReferenceException from the
    ' cleanup of a transaction or command never begun.
    <Fact>
    Public Sub VendorAndUserSavesGiveFalseWhenTheServerCannotBeReached()
        Dim unreachable As String = ConnectionString & ";Connect Timeout=1"
        Dim manager As New DataManagerVendorManagement(unreachable)
        ' A district id of 0 is used for the insert and 1 for the update.
        Assert.False(manager.InsertDistrict(0, 1, "North", "N1", -1, "", manager.GetDistrictsAndStoresDataTable()))
        Assert.False(manager.UpdateDistrict(1, 1, "North", "N1", -1, "", manager.GetDistrictsAndStoresDataTable()))
        Assert.False(manager.SaveStoreOrderReturns(New DataTable, "user"))
        Assert.False(New DataManagerUsers(unreachable).UpdateUserGroup(1, 1, "Sales", Nothing, Nothing))
        ' The Call keyword lets a method be invoked on a New expression as a statement inside the
        ' lambda.
        Assert.Throws(Of SqlClient.SqlException)(Sub() Call New DataManagerSalesReports(unreachable).GetInvoiceCredits(1, "-1", "-1", "-1", "-1", "20240101", "20240131", 0))
    End Sub

    ' The sales reports throw ArgumentException for an id that is not an integer and a sort mode
    ' that is not ASC or DESC before any connection is opened; ordinary report input, quoted box
    ' codes included, passes the check and only fails on the unreachable server.
    <Fact>
    Public Sub SalesReportsRejectABadIdListOrSortModeBeforeConnecting()
        ' None of the calls below can reach a server, so any ArgumentException must come from
        ' input checks.
        Dim reports As New DataManagerSalesReports(ConnectionString & ";Connect Timeout=1")
        Assert.Throws(Of ArgumentException)(Sub() reports.GetInvoiceCredits(1, "-1", "1,a", "-1", "-1", "20240101", "20240131", 0))
        Assert.Throws(Of ArgumentException)(Function() reports.GetCustomers("3,x", "20240101", "20240131"))
        Assert.Throws(Of ArgumentException)(Function() reports.GetOrders(1, -1, "-1", -1, "20240101", "20240131", "DueDate", "DESC x"))
        ' Record.Exception captures whatever is thrown, possibly nothing. IsNotType only requires
        ' it not to be an ArgumentException, since the connection failure itself is expected.
        Assert.IsNotType(Of ArgumentException)(Record.Exception(Function() reports.GetProductsSold(1, 7, -1, -1, "'QB', 'HB'", "3, 7", "20240101", "20240131", "Customer,Price")))
    End Sub

    <Fact>
    Public Sub UpdateWeeklySaleOrdersWithNoPeriodsUpdatesNothing()
        ' The command has no connection, so executing any statement would throw; the test passes
        ' only if an empty period list runs nothing.
        Call New DataManagerSales(ConnectionString).UpdateWeeklySaleOrders(1, New List(Of Integer), 0, New SqlClient.SqlCommand())
    End Sub

    <Fact>
    Public Sub ConvertStringToHexGivesEachPairOfDigitsAsOneByteInOrder()
        ' "0A1B" gives 0x0A and then 0x1B: two hex digits per byte, in their written order.
        Assert.Equal(New Byte() {&HA, &H1B}, New DataManagerPrinting(ConnectionString).ConvertStringToHex("0A1B"))
    End Sub

    <Fact>
    Public Sub PrintOverTcpSendsTheScriptBytesToThePrinter()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            ' Accepting on a background task lets Print connect while the test thread waits.
            Dim received = Threading.Tasks.Task.Run(
                Function()
                    Using client As TcpClient = listener.AcceptTcpClient(), buffer As New MemoryStream()
                        ' CopyTo reads until the client closes the connection, so the result holds
                        ' everything Print sent.
                        client.GetStream().CopyTo(buffer)
                        Return buffer.ToArray()
                    End Using
                End Function)

            ' The script "00C0FFEE" should arrive as the four bytes 00, C0, FF, EE.
            Call New DataManagerPrinting(ConnectionString).Print("127.0.0.1", port, 16, "00C0FFEE")

            Assert.Equal(New Byte() {0, &HC0, &HFF, &HEE}, received.Result)
        Finally
            ' Stop in Finally frees the port even when Print or the assertion fails.
            listener.Stop()
        End Try
    End Sub

End Class
