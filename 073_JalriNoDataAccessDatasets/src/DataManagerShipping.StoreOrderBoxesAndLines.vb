Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Imports JalriNo.Tools

Imports JalriNo.BusinessEntities


Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Builds one printable HTML pallet label. It first counts the boxes on the pallet, grouped by
    ''' box code, pack, product, employee, slot and line. The first row supplies the store, order,
    ''' invoice and picker for the header. It then loads the store order header and renders three
    ''' tables: box lines, order info and pallet summary. These sit in an absolutely positioned div
    ''' placed PageTopMargin inches from the top.
    ''' </summary>
    Public Function AutomaticPrintMultiStorePalletSummary(CompanyId As Integer, PalletId As Integer, PageTopMargin As Single) As String

        Dim dm As New JalriNo.DataAccess.Datasets.DataManagerCompanies(ConnectionString)
        Dim dmSales As New JalriNo.DataAccess.Datasets.DataManagerSales(ConnectionString)
        Dim cmd As SqlCommand
        Dim connection As SqlConnection
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim dr As DataRow
        ' Rows(0) is read without a check, so an unknown CompanyId throws. The trimmed Logo text
        ' becomes the image file name under ../Images/Logos/.
        Dim CompanyLogo As String = dm.GetCompanyInfo(CompanyId).Rows(0)("Logo").ToString.Trim()
        Dim tmpTopMargin As Single
        Dim Sql As String
        Dim PONumber As String = ""
        Dim InvoiceId As Integer
        Dim OrderId As Integer
        Dim CustomerId As Integer
        Dim Customer As String
        Dim CustomerAccount As String
        Dim DueDate As DateTime
        Dim StoreOrderId As Integer
        Dim Picker As String
        Dim Carrier As String
        Dim Carriers As String = ""
        Dim TotalBoxes As Integer
        Dim strOutput As String
        Dim strLabelInfo As String
        Dim strLines As String
        Dim strBoxesInfo As String
        Dim AddressInfo As String
        Dim PalletSummary As String
        Dim TotalPallets As Integer


        ' COUNT(BoxId) with this GROUP BY gives one row per distinct box code, pack, product,
        ' employee, slot, line and store on the pallet. Boxes is the number of box records in that
        ' group.
        Sql = "SELECT COUNT(qryBoxesTracking.BoxId) AS Boxes, qryBoxesTracking.BoxCode, qryBoxesTracking.Pack, "
        Sql += " qryBoxesTracking.ProductName, qryBoxesTracking.Employee, qryBoxesTracking.Slot, tblOrderLines.LineId, "
        Sql += " tblOrderLines.OrderId, tblOrders.InvoiceId, qryBoxesTracking.StoreId "
        Sql += " FROM qryBoxesTracking INNER JOIN "
        Sql += " tblOrderLines ON qryBoxesTracking.LineId = tblOrderLines.LineId INNER JOIN "
        Sql += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId "
        Sql += " WHERE (qryBoxesTracking.PalletId = " & PalletId.ToString & ") "
        Sql += " GROUP BY qryBoxesTracking.BoxCode, qryBoxesTracking.Pack, qryBoxesTracking.ProductName, qryBoxesTracking.Employee, "
        Sql += " qryBoxesTracking.Slot, tblOrderLines.LineId, tblOrderLines.OrderId, tblOrders.InvoiceId, qryBoxesTracking.StoreId "
        Sql += " ORDER BY qryBoxesTracking.BoxCode "

        dt = Me.GetDataTable(Sql)
        ' A pallet with no tracked boxes produces an empty string instead of a label. Callers must
        ' treat "" as nothing to print.
        If dt.Rows.Count = 0 Then
            Return ""
        End If

        ' The header values come from the first row only. Rows for any other store or order still
        ' appear in the line table, but the header, store order and pallet numbering describe the
        ' first row's store, order and invoice.
        CustomerId = CType(dt.Rows(0)("StoreId"), Integer)
        OrderId = CType(dt.Rows(0)("OrderId"), Integer)
        InvoiceId = CType(dt.Rows(0)("InvoiceId"), Integer)

        Picker = CType(dt.Rows(0)("Employee"), String).Trim

        ' Every join here is INNER. If the order has no matching store order, customer or carrier
        ' row, dt1 is empty and the Rows(0) reads below throw.
        Sql = "SELECT tblStoreOrders.StoreOrderId, tblStoreOrders.StoreId, tblOrders.PONumber, tblOrders.DueDate, tblOrders.CarrierId, tblCarriers.ShortName AS Carrier, "
        Sql += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer "
        Sql += " FROM tblStoreOrders INNER JOIN "
        Sql += " tblOrders ON tblStoreOrders.OrderId = tblOrders.OrderId INNER JOIN "
        Sql += " qryCustomers ON tblStoreOrders.StoreId = qryCustomers.CustomerId INNER JOIN "
        Sql += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId "
        Sql += " WHERE tblStoreOrders.OrderId = " & OrderId.ToString
        Sql += " AND tblStoreOrders.StoreId = " & CustomerId.ToString

        dt1 = Me.GetDataTable(Sql)

        Customer = CType(dt1.Rows(0)("Customer"), String).Trim()
        PONumber = CType(dt1.Rows(0)("PONumber"), String).Trim()
        DueDate = CType(dt1.Rows(0)("DueDate"), DateTime)
        StoreOrderId = CType(dt1.Rows(0)("StoreOrderId"), Integer)
        ' A NULL carrier short name makes the String cast throw. It is caught so the label shows
        ' an empty carrier instead of failing.
        Try
            Carrier = CType(dt1.Rows(0)("Carrier"), String).Trim()
        Catch
            Carrier = ""
        End Try


        ' Header row of the line table, with four columns in the same order as the cells written
        ' per row below.
        strLines = "<table border='1' cellspacing='1' width='100%' style='font-size:25px;'>"
        strLines += "<tr align='center' style='background-color:gray;'>"
        strLines += "<td style='width:180px;text-align:center;padding:0px'>"
        strLines += "Slot"
        strLines += "</td>"
        strLines += "<td style='text-align:center;padding:0px'> "
        strLines += "Product"
        strLines += "</td>"
        strLines += "<td style='width:95px;text-align:center;padding:0px'> "
        strLines += "BoxCode"
        strLines += "</td>"
        strLines += "<td style='width:80px;text-align:center;padding:0px'> "
        strLines += "Boxes"
        strLines += "</td>"
        strLines += "</tr>"
        TotalBoxes = 0
        ' One table row per grouped query row. A NULL slot or product name shows "-". The box
        ' column joins code and pack with "x", so BoxCode "QB" with Pack 25 shows "QBx25".
        ' TotalBoxes adds up the grouped counts, so groups of 3 and 5 boxes total 8.
        For Each dr In dt.Rows
            strLines += "<tr align='center' style='background-color:white;'>"
            If dr("Slot") IsNot DBNull.Value Then
                strLines += "<td align='center' style='font-size:22px;'><b>" & CType(dr("Slot"), String).Trim & "</b></td>"
            Else
                strLines += "<td align='center'>-</td>"
            End If
            If dr("ProductName") IsNot DBNull.Value Then
                strLines += "<td align='center' style='font-size:18px;'>" & CType(dr("ProductName"), String).Trim & "</td>"
            Else
                strLines += "<td align='center'>-</td>"
            End If
            strLines += "<td align='center' style='font-size:18px;'>" & CType(dr("BoxCode"), String).Trim & "x" & CType(dr("Pack"), String) & "</td>"
            strLines += "<td align='center' style='font-size:18px;'>" & CType(dr("Boxes"), String) & "</td>"
            strLines += "</tr>"
            TotalBoxes += CType(dr("Boxes"), Integer)
        Next
        strLines += "</table>"

        ' Order info block. The store order id is zero-padded to seven digits, so 42 prints as
        ' "0000042". The due date prints as MM/dd/yyyy, and the first row's employee is shown as
        ' creator.
        strBoxesInfo = "<table cellspacing='1' border='1' width='100%' style='font-size:17px;'>"
        strBoxesInfo += "<tr>"
        strBoxesInfo += "<td>P.O. #</td><td>" + PONumber.Trim + "</td>"
        strBoxesInfo += "</tr>"
        strBoxesInfo += "<tr>"
        strBoxesInfo += "<td>Store Order:</td><td>" + Format(StoreOrderId, "#0000000") + "</td>"
        strBoxesInfo += "</tr>"
        strBoxesInfo += "<tr>"
        strBoxesInfo += "<td>Carrier:</td><td>" + Carrier.Trim + "</td>"
        strBoxesInfo += "</tr>"
        strBoxesInfo += "<tr>"
        strBoxesInfo += "<td>DueDate:</td><td>" + Format(DueDate, "MM/dd/yyyy") + "</td>"
        strBoxesInfo += "</tr>"
        strBoxesInfo += "<tr>"
        strBoxesInfo += "<td>Created By:</td><td>" + Picker.Trim + "</td>"
        strBoxesInfo += "</tr>"
        strBoxesInfo += "</table>"

        ' The pallet's position and the pallet count both come from helpers keyed on the first
        ' row's invoice. They fill the "Pallet No. n Of m" heading below.
        TotalPallets = Me.GetTotalPallets(InvoiceId)

        PalletSummary = "<table cellspacing='1' border='1' width='100%' style='font-size:17px;'>"
        PalletSummary += "<tr style='background-color:white;'>"
        PalletSummary += "<td colspan='2' style='font-size:28px;' width='240'><b>Pallet No." & CType(Me.GetPalletNumber(InvoiceId, PalletId), String) & " Of " + TotalPallets.ToString & "</b></td>"
        PalletSummary += "<td style='font-size:28px;'><b>Boxes: " & TotalBoxes.ToString & "<b></td>"
        PalletSummary += "</tr>"
        PalletSummary += "<tr style='background-color:white;'>"
        ' The pallet id is zero-padded to ten digits, so 1234 prints as "0000001234".
        PalletSummary += "<td colspan='3' font-family:Verdana style='font-size:22px;'><b>ID#: " & Format(PalletId, "#0000000000") & "</b></td>"
        PalletSummary += "</tr>"
        PalletSummary += "<tr style='background-color:white;'>"
        PalletSummary += "<td colspan='3' style='font-size:22px;'><b>Store: " & Customer.Trim & "<b></td>"
        PalletSummary += "</tr>"
        PalletSummary += "</table>"

        tmpTopMargin = PageTopMargin
        ' InvariantCulture keeps a dot as the decimal separator in the CSS offset, so 0.5 becomes
        ' "top:0.5in" even on a server whose culture would write "0,5".
        strOutput = "<div style='position:absolute;width:9in;height:8in;top:" + tmpTopMargin.ToString(System.Globalization.CultureInfo.InvariantCulture) + "in;left:0.3in'>"
        strOutput += "<table border='0' cellspacing='0' width='98%' style='font-size:22pt;'>"
        strOutput += "<tr vAlign='top'>"
        ' The logo path is relative, so it resolves against the URL of the page that embeds this
        ' HTML.
        strOutput += "<td width='110'><img src='../Images/Logos/" + CompanyLogo + "' style='width:88px;height:110px;'></td>"
        strOutput += "<td>" + strBoxesInfo + "</td>"
        strOutput += "<td>" + PalletSummary + "</td>"
        strOutput += "</tr>"
        strOutput += "<tr><td colspan='3'>&nbsp;</td></tr>"
        strOutput += "<tr>"
        strOutput += "<td colspan='3'>" + strLines + "</td>"
        strOutput += "</tr>"
        strOutput += "</table>"
        strOutput += "</div>"

        Return strOutput

    End Function

    ''' <summary>
    ''' Returns the Boxes column of one store order. A missing StoreOrderId leaves the table empty,
    ''' so Rows(0) throws; a NULL Boxes value fails the Integer cast.
    ''' </summary>
    Public Function GetStoreOrderBoxes(ByVal StoreOrderId As Integer) As Integer

        Dim SqlQuery As String
        Dim dt As DataTable
        Dim Boxes As Integer

        SqlQuery = " SELECT Boxes FROM tblStoreOrders WHERE StoreOrderId = " + StoreOrderId.ToString

        dt = Me.GetDataTable(SqlQuery)
        Boxes = CType(dt.Rows(0)("Boxes"), Integer)

        Return Boxes

    End Function


    ''' <summary>
    ''' Runs two updates on one connection. The first always writes the box count. The second stamps
    ''' the assignment date, assigner and assigned employee only while the store order has no
    ''' employee assigned yet. The return value reflects only the first update.
    ''' </summary>
    Public Function SetStoreOrderBoxes(ByVal StoreOrderId As Integer, ByVal AssignedBy As String, ByVal EmployeeIdAssigned As Integer, ByVal EmployeeAssigned As String, ByVal Boxes As Integer) As Boolean

        Dim connection As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim SqlUpdate As String
        Dim RowsAffected As Integer = 0
        SetStoreOrderBoxes = False

        'only if is empty the male assignation
        If EmployeeAssigned.Trim() = "" Then
            EmployeeAssigned = "NULL"
            EmployeeIdAssigned = -1
        End If

        ' Any exception propagates to the caller. The Finally block still closes and disposes the
        ' connection and command.
        Try
            connection.Open()
            cmd.Connection = connection

            ' RowsAffected is captured from this statement alone. It is 0 when StoreOrderId
            ' matches no row, which makes the method return False.
            SqlUpdate = " UPDATE tblStoreOrders SET Boxes = " + Boxes.ToString

            SqlUpdate += " WHERE StoreOrderId = " + StoreOrderId.ToString()
            cmd.CommandText = SqlUpdate
            RowsAffected = cmd.ExecuteNonQuery()

            ' The command object is reused. The @EmployeeAssigned parameter is added only when the
            ' SQL text references it; otherwise a literal NULL is written. A Nothing AssignedBy is
            ' stored as an empty string.
            SqlUpdate = " UPDATE tblStoreOrders SET "
            SqlUpdate += " DateAssigned = GETDATE(),"
            SqlUpdate += " AssignedBy = @AssignedBy, "
            cmd.Parameters.AddWithValue("@AssignedBy", If(AssignedBy, ""))
            SqlUpdate += " EmployeeIdAssigned= " + IIf(EmployeeIdAssigned <> -1, EmployeeIdAssigned.ToString, "NULL") + ", "
            SqlUpdate += " EmployeeAssigned = " + IIf(EmployeeAssigned <> "NULL", "@EmployeeAssigned", "NULL")
            If EmployeeAssigned <> "NULL" Then
                cmd.Parameters.AddWithValue("@EmployeeAssigned", EmployeeAssigned)
            End If
            SqlUpdate += " WHERE StoreOrderId = " + StoreOrderId.ToString()
            ' Both assignment columns must still be NULL. A store order that already has an
            ' employee keeps its original assignment and DateAssigned, and this statement then
            ' affects zero rows without raising an error.
            SqlUpdate += " AND EmployeeIdAssigned IS NULL AND EmployeeAssigned IS NULL "
            cmd.CommandText = SqlUpdate
            cmd.ExecuteNonQuery()

            ' True means the box count row existed. It says nothing about whether the assignment
            ' update changed anything.
            If RowsAffected > 0 Then
                SetStoreOrderBoxes = True
            Else
                SetStoreOrderBoxes = False
            End If

        Catch ex As Exception

            Throw ex

        Finally

            connection.Close()
            cmd.Dispose()
            connection.Dispose()

        End Try

    End Function

    'UpdateBillOfLadingIntercom
    Public Function UpdateBillOfLadingIntercom(ByVal OrderId As Integer, ByVal BillOfLading As String, ByVal Freight As Double, ByVal PalletsShipped As Integer, ByVal PalletExchange As Boolean, ByVal Comments As String) As Boolean
        ' Writes the bill of lading, pallets shipped, comments, freight and pallet exchange flag
        ' onto a single order. Any exception is swallowed and reported as False. True is returned
        ' even when no order matches OrderId.
        Dim SQLQuery As String
        Dim connection As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand

        Me.FormatToSQL(Comments)

        Try
            connection.Open()
            cmd.Connection = connection
            cmd.CommandType = CommandType.Text

            SQLQuery = "UPDATE tblOrders SET BillOfLading = @BillOfLading"
            cmd.Parameters.AddWithValue("@BillOfLading", BillOfLading)
            SQLQuery &= ", PalletsShipped = " & PalletsShipped.ToString
            ' Comments is inserted into the SQL text as it stands, not as a parameter. Its value
            ' must already be a complete SQL expression, such as a quoted string or NULL.
            SQLQuery &= ", ShippingComments = " & Comments
            ' Invariant formatting keeps the decimal dot, so 12.5 is written as 12.5. A
            ' culture-specific "12,5" would split the SET list at the comma.
            SQLQuery &= ", Freight = " & Freight.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The Boolean is written as the bit literal 1 or 0.
            If PalletExchange Then
                SQLQuery &= ", PalletExchange = 1"
            Else
                SQLQuery &= ", PalletExchange = 0"
            End If

            SQLQuery &= " WHERE OrderId = " & OrderId.ToString

            cmd.CommandText = SQLQuery
            cmd.ExecuteNonQuery()

            UpdateBillOfLadingIntercom = True

        Catch ex As Exception
            UpdateBillOfLadingIntercom = False
        Finally
            connection.Close()
            cmd.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per order line and store customer that still has boxes ordered, within the
    ''' given due date range and optional filters. BoxesPicked, FullBoxesPicked and FullBoxesPicking
    ''' are returned as zero placeholders. FullBoxes converts boxes to full-box equivalents in
    ''' float, so 4 boxes with FullEquivalent 2 gives 2.0. FOBPrice takes the per-customer price
    ''' less the box's fuel charge spread over the pack.
    ''' </summary>
    Public Function GetShippingStoreOrderLines(CarrierGroups As String, SalesPrograms As String, VendorCode As String, CustomerAccount As String, Status As String, DueDateFrom As String, DueDateTo As String, SortBy As String, SortMode As String) As DataTable

        Dim Sql As String

        Sql = "SELECT dbo.tblOrders.OrderId, ISNULL(dbo.tblStoreOrders.PONumber, '-') AS PONumber, dbo.tblOrders.DueDate, tblCarrierGroups.CarrierGroupId, dbo.tblOrderLinesAndCustomers.CustomerId, "
        Sql &= "dbo.tblOrderLines.LineId, dbo.tblOrderLinesAndCustomers.Boxes, dbo.tblOrderLines.ProductId, ISNULL(dbo.tblOrderLines.VendorCode, '-') AS ProductVendorCode, "
        Sql &= "dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.ProductKitComponentId, dbo.tblOrderLines.Name AS ProductName, dbo.tblOrderLines.BoxCode, dbo.tblOrderLines.Slot, dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1) AS CustomerPackUnit, "
        Sql &= "dbo.tblCustomers.Alias AS Customer, tblCustomers_1.AccountNumber AS CustomerAccount, tblCustomers.AccountNumber AS StoreAccount, tblCustomers.AccountNumber AS StoreAccountNumber, dbo.tblCarriers.CarrierId, ISNULL(dbo.tblCarriers.ShortName, '-') AS Carrier, 0 AS BoxesPicked, CONVERT(float, dbo.tblOrderLinesAndCustomers.Boxes) "
        Sql &= "/ CONVERT(float, dbo.tblBoxes.FullEquivalent) AS FullBoxes, 0.0 AS FullBoxesPicked, 0.0 FullBoxesPicking, dbo.tblOrderLines.Price, "
        Sql &= "FOBPrice = (dbo.tblOrderLinesAndCustomers.Price - (SELECT IsNull(FuelCharge,0) FROM tblBoxes WHERE BoxCode = dbo.tblOrderLines.BoxCode)/dbo.tblOrderLines.Pack), tblOrderLines.ParentKitId "
        Sql &= "FROM dbo.tblOrderLinesAndCustomers INNER JOIN "
        Sql &= "dbo.tblOrderLines ON dbo.tblOrderLinesAndCustomers.LineId = dbo.tblOrderLines.LineId INNER JOIN "
        Sql &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId INNER JOIN "
        Sql &= "dbo.tblCustomers ON dbo.tblOrderLinesAndCustomers.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
        Sql &= "dbo.tblCustomers AS tblCustomers_1 ON dbo.tblOrders.CustomerId = tblCustomers_1.CustomerId LEFT OUTER JOIN "
        Sql &= "dbo.tblBoxes ON dbo.tblOrderLines.BoxCode = dbo.tblBoxes.BoxCode LEFT OUTER JOIN "
        ' The carriers, carrier groups and store orders are inner-joined to each other first. That
        ' whole group is then left-joined on store and order. A line without a matching store
        ' order is still returned, with PONumber and Carrier shown as "-".
        Sql &= "dbo.tblCarriers INNER JOIN "
        Sql &= "dbo.tblCarrierGroups ON dbo.tblCarriers.CarrierGroupId = dbo.tblCarrierGroups.CarrierGroupId INNER JOIN "
        Sql &= "dbo.tblStoreOrders ON dbo.tblCarriers.CarrierId = dbo.tblStoreOrders.CarrierId ON dbo.tblOrderLinesAndCustomers.CustomerId = dbo.tblStoreOrders.StoreId AND "
        Sql &= "dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId "
        Sql &= "WHERE (dbo.tblOrderLinesAndCustomers.Boxes > 0 "  ' Pickable stuff
        ' The RIGHT OUTER JOIN onto the line itself guarantees the subquery sees at least one row,
        ' so the SUM is 0 rather than NULL when nothing has been picked. The check then only drops
        ' lines whose picked-box total is negative.
        Sql &= "AND 0.0 <= (SELECT SUM(ISNULL(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes, 0)) "
        Sql &= "            FROM dbo.tblShippingPickOrderLinesBoxesPicked INNER JOIN dbo.tblShippingPickOrderLines ON "
        Sql &= "            dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId = dbo.tblShippingPickOrderLines.ShippingPickOrderLineId RIGHT OUTER JOIN "
        Sql &= "            dbo.tblOrderLinesAndCustomers a ON dbo.tblShippingPickOrderLines.OrderLineId = a.LineId AND "
        Sql &= "            dbo.tblShippingPickOrderLines.CustomerId = a.CustomerId "
        Sql &= "            WHERE a.LineId = dbo.tblOrderLinesAndCustomers.LineId AND a.CustomerId = dbo.tblOrderLinesAndCustomers.CustomerId)) "


        ' DueDateFrom is always applied and gets " 00:00" appended, so a value D becomes DueDate
        ' >= 'D 00:00'. DueDateTo is optional and gets " 23:59". Single quotes in either value are
        ' doubled.
        Sql &= "AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00' "
        If DueDateTo <> "" Then
            Sql &= "AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59' "
        End If

        ' The value "-1" means no filter. Any other value is treated as a comma-separated list and
        ' rebuilt by ToSqlInList.
        If CarrierGroups <> "-1" Then
            Sql &= "AND dbo.tblCarriers.CarrierGroupId IN (" + ToSqlInList(CarrierGroups.ToString()) + ") "
        End If

        If SalesPrograms <> "-1" Then
            Sql &= "AND dbo.tblOrders.SalesProgram IN (" + ToSqlInList(SalesPrograms.ToString()) + ") "
        End If

        ' Vendor code and customer account are substring matches. Any % or _ typed by the user
        ' acts as a LIKE wildcard.
        If VendorCode.Trim <> "" Then
            Sql &= "AND dbo.tblOrderLines.VendorCode LIKE '%" + Replace(VendorCode, "'", "''") + "%' "
        End If

        If CustomerAccount.Trim <> "" Then
            Sql &= "AND tblCustomers_1.AccountNumber LIKE '%" + Replace(CustomerAccount, "'", "''") + "%' "
        End If

        ' Status "0" keeps lines whose ordered full boxes exceed the full boxes picked, so 3.0
        ' ordered with 2.5 picked stays pending. Status "1" keeps lines where picks cover the
        ' order. Any other status adds no filter. A box code with no tblBoxes row gives a NULL
        ' ratio, so that line fails both comparisons.
        If Status = "0" Then ' Status = Pending
            Sql &= "AND CONVERT(float, dbo.tblOrderLinesAndCustomers.Boxes) / CONVERT(float, dbo.tblBoxes.FullEquivalent) > "
            Sql &= "    (SELECT SUM(ISNULL(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes, 0)) AS FullBoxesPicked "
            Sql &= "     FROM dbo.tblShippingPickOrderLinesBoxesPicked INNER JOIN dbo.tblShippingPickOrderLines ON "
            Sql &= "     dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId = dbo.tblShippingPickOrderLines.ShippingPickOrderLineId RIGHT OUTER JOIN "
            Sql &= "     dbo.tblOrderLinesAndCustomers a ON dbo.tblShippingPickOrderLines.OrderLineId = a.LineId AND "
            Sql &= "     dbo.tblShippingPickOrderLines.CustomerId = a.CustomerId "
            Sql &= "     WHERE a.LineId = dbo.tblOrderLinesAndCustomers.LineId AND a.CustomerId = dbo.tblOrderLinesAndCustomers.CustomerId)"

        ElseIf Status = "1" Then ' Status = Picked
            Sql &= "AND CONVERT(float, dbo.tblOrderLinesAndCustomers.Boxes) / CONVERT(float, dbo.tblBoxes.FullEquivalent) <= "
            Sql &= "    (SELECT SUM(ISNULL(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes, 0)) AS FullBoxesPicked "
            Sql &= "     FROM dbo.tblShippingPickOrderLinesBoxesPicked INNER JOIN dbo.tblShippingPickOrderLines ON "
            Sql &= "     dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId = dbo.tblShippingPickOrderLines.ShippingPickOrderLineId RIGHT OUTER JOIN "
            Sql &= "     dbo.tblOrderLinesAndCustomers a ON dbo.tblShippingPickOrderLines.OrderLineId = a.LineId AND "
            Sql &= "     dbo.tblShippingPickOrderLines.CustomerId = a.CustomerId "
            Sql &= "     WHERE a.LineId = dbo.tblOrderLinesAndCustomers.LineId AND a.CustomerId = dbo.tblOrderLinesAndCustomers.CustomerId)"
        End If

        ' ToSqlOrderBy throws ArgumentException on an invalid sort column or mode before the query
        ' runs.
        Sql &= " ORDER BY " + ToSqlOrderBy(SortBy, SortMode)

        Return Me.GetDataTable(Sql)

    End Function


    ''' <summary>
    ''' Aggregates the qryStoreOrderLinesAndShippingPickOrderBoxesPicked view into one row per order
    ''' account, vendor code, box code, pack, stems, customer pack unit and FOB price, summing
    ''' ordered and picked boxes. DeliveryDateTo, VendorCode and CustomerAccount are trimmed before
    ''' the emptiness check, so a Nothing value throws.
    ''' </summary>
    Public Function GetShippingStoreOrderLinesSummary(SearchParam As SearchPickingOrderLinesSummaryParam) As DataTable

        Dim Sql As String

        Sql = " SELECT AccountNumberOrder, VendorCode, BoxCode, Pack, Stems, CustomerPackUnit, FOBPrice, "
        Sql &= "        SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, SUM(BoxesPicked) AS BoxesPicked, SUM(FullBoxesPicked) AS FullBoxesPicked " _
            & " FROM qryStoreOrderLinesAndShippingPickOrderBoxesPicked " _
            & " WHERE DueDate >= '" & Replace(SearchParam.DeliveryDateFrom, "'", "''") & " 00:00' "
        If String.IsNullOrEmpty(SearchParam.DeliveryDateTo.Trim) = False Then
            Sql &= " AND DueDate <= '" & Replace(SearchParam.DeliveryDateTo, "'", "''") + " 23:59' "
        End If
        If SearchParam.CarrierGroups <> "-1" Then
            Sql &= " AND CarrierGroupId IN (" & ToSqlInList(SearchParam.CarrierGroups.ToString) & ") "
        End If
        If SearchParam.SalesPrograms <> "-1" Then
            Sql &= " AND SalesProgram IN (" & ToSqlInList(SearchParam.SalesPrograms.ToString) & ") "
        End If
        If String.IsNullOrEmpty(SearchParam.VendorCode.Trim) = False Then
            Sql &= " AND VendorCode LIKE '%" & Replace(SearchParam.VendorCode, "'", "''") & "%' "
        End If
        If String.IsNullOrEmpty(SearchParam.CustomerAccount.Trim) = False Then
            Sql &= " AND AccountNumberOrder LIKE '%" & Replace(SearchParam.CustomerAccount, "'", "''") & "%' "
        End If
        ' Status is concatenated raw, but only after it has matched "0" or "1". No other text
        ' reaches the SQL, and any other value leaves Status unfiltered.
        If SearchParam.Status = "0" Then
            Sql &= " AND Status = " & SearchParam.Status
        ElseIf SearchParam.Status = "1" Then
            Sql &= " AND Status =  " & SearchParam.Status
        End If

        Sql &= " GROUP BY AccountNumberOrder, VendorCode, BoxCode, Pack, Stems, CustomerPackUnit, FOBPrice "

        Sql &= " ORDER BY " + ToSqlOrderBy(SearchParam.SortBy, SearchParam.SortMode)
        Return Me.GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated list as SQL IN items. Integers are reprinted, so " 07" becomes 7.
    ''' Other items lose one pair of wrapping quotes, have their doubled quotes undone, and are
    ''' re-emitted as escaped N'...' literals. "3, 'AB', O'K" becomes 3,N'AB',N'O''K'. An empty
    ''' input yields a single N'' item.
    ''' </summary>
    Private Shared Function ToSqlInList(Values As String) As String
        Dim items As New List(Of String)
        For Each item As String In Values.Split(","c)
            Dim value As String = item.Trim()
            Dim number As Long
            If Long.TryParse(value, number) Then
                items.Add(number.ToString())
            Else
                If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                    value = value.Substring(1, value.Length - 2).Replace("''", "'")
                End If
                items.Add("N'" & value.Replace("'", "''") & "'")
            End If
        Next
        Return String.Join(",", items)
    End Function

    ''' <summary>
    ''' SortBy must be one or more comma-separated names made of word characters, dots and brackets,
    ''' each optionally followed by ASC or DESC, matched case-insensitively. "Customer, DueDate
    ''' DESC" passes; "Customer;" throws. SortMode may be Nothing, blank, ASC or DESC, and is
    ''' appended after a space.
    ''' </summary>
    Private Shared Function ToSqlOrderBy(SortBy As String, SortMode As String) As String
        Const column As String = "[\w\.\[\]]+(\s+(ASC|DESC))?"
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^\s*" & column & "\s*(,\s*" & column & "\s*)*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort column.", "SortBy")
        End If
        If SortMode IsNot Nothing AndAlso Not Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return SortBy + " " + SortMode
    End Function


    ''' <summary>
    ''' Single line and store version of the list query, without the kit, price and pick-filter
    ''' parts. Because the WHERE clause tests tblStoreOrders.StoreId, only lines that have a
    ''' matching store order row are returned.
    ''' </summary>
    Public Function GetShippingStoreOrderLine(OrderLineId As Integer, CustomerId As Integer) As DataTable

        Dim Sql As String

        Sql = "SELECT dbo.tblOrders.OrderId, ISNULL(dbo.tblStoreOrders.PONumber, '-') AS PONumber, dbo.tblOrders.DueDate, tblCarrierGroups.CarrierGroupId, dbo.tblOrderLinesAndCustomers.CustomerId, "
        Sql &= "dbo.tblOrderLines.LineId, dbo.tblOrderLinesAndCustomers.Boxes, dbo.tblOrderLines.ProductId, ISNULL(dbo.tblOrderLines.VendorCode, '-') AS ProductVendorCode, "
        Sql &= "dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.Name AS ProductName, dbo.tblOrderLines.BoxCode, dbo.tblOrderLines.Slot, dbo.tblOrderLines.Pack, dbo.tblOrderLines.Stems, ISNULL(dbo.tblOrderLines.CustomerPackUnit, -1) AS CustomerPackUnit, "
        Sql &= "dbo.tblCustomers.Alias AS Customer, tblCustomers_1.AccountNumber AS CustomerAccount, tblCustomers.AccountNumber AS StoreAccount, dbo.tblCarriers.CarrierId, ISNULL(dbo.tblCarriers.ShortName, '-') AS Carrier, 0 AS BoxesPicked, CONVERT(float, dbo.tblOrderLinesAndCustomers.Boxes) "
        Sql &= "/ CONVERT(float, dbo.tblBoxes.FullEquivalent) AS FullBoxes, 0.0 AS FullBoxesPicked, 0.0 FullBoxesPicking "
        Sql &= "FROM dbo.tblOrderLinesAndCustomers INNER JOIN "
        Sql &= "dbo.tblOrderLines ON dbo.tblOrderLinesAndCustomers.LineId = dbo.tblOrderLines.LineId INNER JOIN "
        Sql &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId INNER JOIN "
        Sql &= "dbo.tblCustomers ON dbo.tblOrderLinesAndCustomers.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
        Sql &= "dbo.tblCustomers AS tblCustomers_1 ON dbo.tblOrders.CustomerId = tblCustomers_1.CustomerId LEFT OUTER JOIN "
        Sql &= "dbo.tblBoxes ON dbo.tblOrderLines.BoxCode = dbo.tblBoxes.BoxCode LEFT OUTER JOIN "
        Sql &= "dbo.tblCarriers INNER JOIN "
        Sql &= "dbo.tblCarrierGroups ON dbo.tblCarriers.CarrierGroupId = dbo.tblCarrierGroups.CarrierGroupId INNER JOIN "
        Sql &= "dbo.tblStoreOrders ON dbo.tblCarriers.CarrierId = dbo.tblStoreOrders.CarrierId ON dbo.tblOrderLinesAndCustomers.CustomerId = dbo.tblStoreOrders.StoreId AND "
        Sql &= "dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId "
        Sql &= "WHERE dbo.tblOrderLines.LineId = " + OrderLineId.ToString() + " "
        Sql &= "AND dbo.tblStoreOrders.StoreId = " + CustomerId.ToString()

        Return Me.GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Returns the pick records for one order line and customer, each joined to the invoiced
    ''' purchase line it drew from by invoice and line id. Grouping by the pick record id gives one
    ''' row per pick record. TotalInvAmount shares the invoiced line's total in proportion to the
    ''' boxes picked over the invoiced boxes in that group. Results are ordered by invoice, then
    ''' AWB.
    ''' </summary>
    Public Function GetShippingPickOrderLineBoxesPicked(OrderLineId As Integer, CustomerId As Integer) As DataTable

        Dim Sql As String

        Sql = "SELECT dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.CustomerAccount, "
        Sql &= "dbo.tblInvoicedPOLines.LineId, dbo.tblInvoicedPOLines.FlowerColorCCOD, dbo.tblInvoicedPOLines.Grower, "
        Sql &= "dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.BoxSize, "
        Sql &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblShippingPickOrderLinesBoxesPicked.Boxes / SUM(dbo.tblInvoicedPOLines.Boxes) * dbo.tblInvoicedPOLines.TotalInvAmount AS TotalInvAmount, "
        Sql &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
        Sql &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes "
        Sql &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
        Sql &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
        Sql &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
        Sql &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
        Sql &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId "
        Sql &= "WHERE dbo.tblShippingPickOrderLines.OrderLineId = " + OrderLineId.ToString() + " "
        Sql &= "AND dbo.tblShippingPickOrderLines.CustomerId = " + CustomerId.ToString() + " "
        Sql &= "GROUP BY dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.CustomerAccount, "
        Sql &= "dbo.tblInvoicedPOLines.LineId, dbo.tblInvoicedPOLines.FlowerColorCCOD, dbo.tblInvoicedPOLines.Grower, "
        Sql &= "dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.BoxSize, "
        Sql &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblShippingPickOrderLinesBoxesPicked.Boxes, dbo.tblInvoicedPOLines.TotalInvAmount "
        Sql &= "ORDER BY dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB"

        Return Me.GetDataTable(Sql)

    End Function


End Class
