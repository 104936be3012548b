Imports System.Data.SqlClient

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "RETURNS"

    ''' <summary>
    ''' Returns one row per order and store from the multi-store sales lines. Each row carries the
    ''' boxes ordered, the boxes assigned and the dollar amount, plus a correlated count of that
    ''' store's inventory boxes with Status -2, reported as BoxesShipped. ReturnStatus filters on
    ''' whether returns were saved: -1 means no filter, 0 not saved, 1 saved. Status filters on
    ''' group totals: -1 none, 0 assigned fewer than ordered, 1 shipped fewer than ordered, 2
    ''' shipped equal to ordered. Any other value of either adds no filter. The result is the
    ''' DataTable from GetDataTable.
    ''' </summary>
    Public Function GetMultiStoreShippingOrders(ByVal DateFrom As String, ByVal DateTo As String, ByVal CustomerIds As String, _
                                                       ByVal Status As Integer, ByVal ReturnStatus As Integer, _
                                                       ByVal SortBy As String, ByVal SortMode As String)
        Dim CommandText As String = ""
        CommandText += " SELECT qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.CustomerId, qryMultiStoreSalesLines.Invoice, qryMultiStoreSalesLines.PONumber,"
        CommandText += " qryMultiStoreSalesLines.CutOffTime, tblStoreOrders.StoreOrderid AS StoreOrderid, tblStoreOrders.BOLAcceptedDate, tblStoreOrders.DateReturnsSaved, "
        ' Each line's boxes, pack and price are multiplied before summing; for example 3 boxes of
        ' pack 12 at 0.50 add 18.00 to Amount.
        CommandText += " SUM(CAST(StoreBoxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount, "
        CommandText += " qryMultiStoreSalesLines.Invoice AS Invoice, qryMultiStoreSalesLines.Customer, SUM(qryMultiStoreSalesLines.StoreBoxes) AS StoreBoxes, "
        CommandText += " SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) AS BoxesAssigned, qryMultiStoreSalesLines.DueDate, "
        ' BoxesShipped is correlated to the group's StoreId and OrderId, so it counts only boxes
        ' for this store on lines of this order.
        CommandText += " (SELECT COUNT(*) FROM tblFinalProductInventory "
        CommandText += " WHERE Status = -2 AND CustomerId = tblStoreOrders.StoreId AND LineId IN ("
        CommandText += " SELECT LineId FROM tblOrderLines WHERE OrderId = qryMultiStoreSalesLines.OrderId)) AS BoxesShipped, "
        CommandText += " tblStoreOrders.StoreId "
        ' The LEFT OUTER JOIN keeps sales lines that have no matching store order; their
        ' tblStoreOrders columns come back NULL, so ReturnStatus 0 also matches them and
        ' ReturnStatus 1 drops them.
        CommandText += " FROM qryMultiStoreSalesLines LEFT OUTER JOIN "
        CommandText += " tblStoreOrders ON qryMultiStoreSalesLines.OrderId = tblStoreOrders.OrderId AND "
        CommandText += " qryMultiStoreSalesLines.CustomerId = tblStoreOrders.StoreId "
        ' ReturnStatus tests a single store-order column, so it goes in WHERE before grouping.
        Select Case ReturnStatus
            Case -1
            Case 0
                CommandText += " WHERE tblStoreOrders.DateReturnsSaved IS NULL "
            Case 1
                CommandText += " WHERE tblStoreOrders.DateReturnsSaved IS NOT NULL "
        End Select
        ' Every non-aggregated column in the SELECT must appear here; a column added to the SELECT
        ' list needs a matching entry in this list.
        CommandText += " GROUP BY tblStoreOrders.StoreOrderid, tblStoreOrders.DateReturnsSaved, qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.CustomerId, tblStoreOrders.StoreId, qryMultiStoreSalesLines.Invoice, "
        CommandText += " qryMultiStoreSalesLines.CutOffTime, qryMultiStoreSalesLines.Customer, qryMultiStoreSalesLines.DueDate, tblStoreOrders.BOLAcceptedDate,qryMultiStoreSalesLines.PONumber "
        ' The from day starts at 00:00 and the to day ends at 23:59, so both end days are
        ' included. Single quotes are doubled so each value stays inside its literal.
        CommandText += " HAVING qryMultiStoreSalesLines.DueDate >='" & DateFrom.Replace("'", "''") & " 00:00' AND qryMultiStoreSalesLines.DueDate <='" & DateTo.Replace("'", "''") & " 23:59' "
        ' "-1" means all customers; otherwise the list goes through FormatIdList before it is
        ' placed in IN.
        If CustomerIds <> "-1" Then CommandText += " AND qryMultiStoreSalesLines.CustomerId IN (" & FormatIdList(CustomerIds) & ") "
        ' Status compares aggregate totals, so it goes in HAVING. The BoxesShipped subquery is
        ' written out again because the alias cannot be referenced there.
        Select Case Status
            Case -1
            Case 0
                CommandText += " AND (SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) < SUM(StoreBoxes)) "
            Case 1
                CommandText += " AND (SELECT COUNT(*) FROM tblFinalProductInventory "
                CommandText += " WHERE Status = -2 AND CustomerId = tblStoreOrders.StoreId AND LineId IN ("
                CommandText += " SELECT LineId FROM tblOrderLines WHERE OrderId = qryMultiStoreSalesLines.OrderId)) <  SUM(StoreBoxes) "
            Case 2
                CommandText += " AND (SELECT COUNT(*) FROM tblFinalProductInventory "
                CommandText += " WHERE Status = -2 AND CustomerId = tblStoreOrders.StoreId AND LineId IN ("
                CommandText += " SELECT LineId FROM tblOrderLines WHERE OrderId = qryMultiStoreSalesLines.OrderId)) = SUM(StoreBoxes) "
        End Select
        ' The column goes through QuoteSortColumn and the direction through FormatSortMode, so
        ' ORDER BY receives a bracketed identifier and either ASC or DESC.
        CommandText += " ORDER BY " & QuoteSortColumn(SortBy) & " " & FormatSortMode(SortMode)
        Dim dt As DataTable
        dt = GetDataTable(CommandText)
        Return dt
    End Function

    ''' <summary>
    ''' Splits a possibly qualified name on dots, trims each part and strips its brackets, then
    ''' quotes it with SqlCommandBuilder.QuoteIdentifier. For example "
    ''' qryMultiStoreSalesLines.[DueDate] " becomes "[qryMultiStoreSalesLines].[DueDate]". A Nothing
    ''' SortBy throws on Trim.
    ''' </summary>
    Private Function QuoteSortColumn(ByVal SortBy As String) As String
        Using Builder As New SqlCommandBuilder
            Dim Parts As String() = SortBy.Trim.Split("."c)
            For i As Integer = 0 To Parts.Length - 1
                Parts(i) = Builder.QuoteIdentifier(Parts(i).Trim.TrimStart("["c).TrimEnd("]"c))
            Next
            Return String.Join(".", Parts)
        End Using
    End Function

    ''' <summary>
    ''' Only "DESC", in any case and with surrounding spaces allowed, gives DESC; Nothing, empty or
    ''' any other text gives ASC.
    ''' </summary>
    Private Function FormatSortMode(ByVal SortMode As String) As String
        If SortMode IsNot Nothing AndAlso SortMode.Trim.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then Return "DESC"
        Return "ASC"
    End Function

    ''' <summary>
    ''' Writes pallet and rack counts, exchange flags and comments for one store order. VB's CInt
    ''' gives -1 for True and 0 for False, so those digits are written for the flags. Comments are
    ''' bound as a parameter. The method returns True whenever the statement runs, even if no row
    ''' matched. Any exception returns False, including a Nothing ShippingComments, whose ToString
    ''' throws inside the Try.
    ''' </summary>
    Public Function UpdateMultiStoreBillOfLading(ByVal StoreOrderId As Integer, ByVal PalletsShipped As Integer, ByVal PalletsExchange As Boolean, ByVal RacksShipped As Integer, ByVal RacksExchange As Boolean, ByVal ShippingComments As String) As Boolean
        Dim Conn As New SqlConnection(ConnectionString)
        Dim Comm As New SqlCommand
        Dim CommandText As String
        Try
            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            CommandText = "UPDATE tblStoreOrders SET "
            CommandText += " PalletsShipped = " & PalletsShipped.ToString
            CommandText += " ,PalletsExchange = " & CInt(PalletsExchange)
            CommandText += " ,RacksShipped = " & RacksShipped.ToString
            CommandText += " ,RacksExchange = " & CInt(RacksExchange)
            CommandText += " ,ShippingComments = @ShippingComments"
            Comm.Parameters.AddWithValue("@ShippingComments", ShippingComments.ToString)
            CommandText += " WHERE StoreOrderid = " & StoreOrderId.ToString
            Comm.CommandText = CommandText
            Comm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stamps a store order's bill of lading as accepted. Once every store on the parent order has
    ''' an accepted BOL, it totals racks and pallets across those stores onto tblOrders and sets
    ''' BillOfLading. It also moves EDIStatus from 0 to 1 when the customer's EDI trading partner
    ''' requires an ASN. All statements on Comm share one transaction that is committed only at the
    ''' end. On an exception the method returns False before Commit, and the uncommitted work is
    ''' rolled back when the connection closes.
    ''' </summary>
    Public Function AcceptMultiStoreBillOfLading(ByVal CompanyId As Integer, ByVal StoreOrderId As Integer) As Boolean
        Dim Conn As New SqlConnection(ConnectionString)
        Dim Comm As New SqlCommand
        Dim CommandText As String
        Dim Trans As SqlTransaction

        Dim MngSales As New DataManagerSales(MyBase.ConnectionString)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim drCopy As DataRow
        Dim drCustomerGroup As DataRow
        Dim isEDIPartnerRequiresASN As Boolean = False
        Dim TotalCustomers As Integer
        Dim TotalBOLsAccepted As Integer
        Dim TotalRacksShipped As Integer
        Dim TotalPalletsShipped As Integer
        Dim OrderId As Integer
        Try

            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            Trans = Comm.Connection.BeginTransaction
            Comm.Transaction = Trans

            'update BOLAcceptedDate in tblStoreOrders
            dr = GetStoreOrder(StoreOrderId)
            ' OrderId comes from the store order row and drives every later order-level query.
            OrderId = dr("OrderId")
            ' drCustomerGroup is Nothing when the order's customer has no matching group row.
            drCustomerGroup = GetCustomerGroupByOrderId(OrderId)

            CommandText = "UPDATE tblStoreOrders SET "
            CommandText += " BOLAcceptedDate = GETDATE() "

            ' A BOLAcceptanceMode of 0, a null mode or no group stamps only this store order. Any
            ' other mode stamps every store order on the same order that is still unaccepted, so
            ' one acceptance covers all stores and keeps the earlier timestamps.
            If Not drCustomerGroup Is Nothing AndAlso Not drCustomerGroup("BOLAcceptanceMode") Is DBNull.Value Then
                If CInt(drCustomerGroup("BOLAcceptanceMode")) = 0 Then
                    CommandText += " WHERE StoreOrderId = " & StoreOrderId.ToString
                Else
                    CommandText += " WHERE OrderId = " & OrderId.ToString & " AND BOLAcceptedDate IS NULL "
                End If
            Else
                CommandText += " WHERE StoreOrderId = " & StoreOrderId.ToString
            End If


            Comm.CommandText = CommandText
            Comm.ExecuteNonQuery()
            ' AsnRequired is read inside the transaction and converted through its string form. If
            ' the partner has no row, ExecuteScalar returns Nothing and ToString throws, so the
            ' method returns False without committing.
            If Not drCustomerGroup Is Nothing Then
                If Not drCustomerGroup("EDITradingPartnerId") Is DBNull.Value Then
                    CommandText = " SELECT AsnRequired FROM tblEDITradingPartners WHERE EDITradingPartnerId = " & drCustomerGroup("EDITradingPartnerId").ToString.Trim
                    Comm.CommandText = CommandText
                    isEDIPartnerRequiresASN = CBool(Comm.ExecuteScalar().ToString.Trim)
                End If
            End If


            ' Counts the distinct stores that have sales lines on the order; this is the target
            ' that the accepted count must reach.
            CommandText = " SELECT DISTINCT COUNT(DISTINCT CustomerId)  FROM qryMultiStoreSalesLines WHERE "
            CommandText += " OrderId = " & OrderId.ToString

            Comm.CommandText = CommandText
            TotalCustomers = CInt(Comm.ExecuteScalar)

            ' The count includes the rows stamped above, because this query runs on the same
            ' transaction.
            CommandText = " SELECT COUNT(*)  FROM tblStoreOrders WHERE "
            CommandText += " BOLAcceptedDate IS NOT NULL AND "
            CommandText += " OrderId = " & OrderId.ToString

            Comm.CommandText = CommandText
            TotalBOLsAccepted = CInt(Comm.ExecuteScalar)

            TotalPalletsShipped = 0
            TotalRacksShipped = 0
            ' The order-level update runs only when the counts match. For example, with 3 stores
            ' and 2 accepted it is skipped, and the third acceptance makes 3 = 3. A store order
            ' with no sales lines, or a store with no store order, keeps the counts apart.
            If TotalBOLsAccepted = TotalCustomers Then
                CommandText = " SELECT DISTINCT CustomerId FROM qryMultiStoreSalesLines WHERE (OrderId = " & OrderId.ToString & ")"
                dt = GetDataTable(CommandText, Comm)
                ' Each store's order row is fetched through Comm, so the reads share the
                ' transaction. dr is reused, and dr("OrderId") stays the same because every
                ' fetched row belongs to this order. A null RacksShipped or PalletsShipped cannot
                ' be added to an Integer, so it throws and the method returns False.
                For Each drCopy In dt.Rows
                    StoreOrderId = GetStoreOrderId(dr("OrderId"), drCopy("CustomerId"), Comm)
                    dr = GetStoreOrder(StoreOrderId, Comm)

                    TotalRacksShipped += dr("RacksShipped")
                    TotalPalletsShipped += dr("PalletsShipped")
                Next

                'Update Bill Of Lading
                CommandText = " UPDATE tblOrders SET "
                CommandText += " BillOfLading = 1 "
                CommandText += " ,RacksShipped = " & TotalRacksShipped.ToString
                CommandText += " ,PalletsShipped = " & TotalPalletsShipped.ToString
                CommandText += " WHERE OrderId = " & OrderId.ToString

                Comm.CommandText = CommandText
                Comm.ExecuteNonQuery()

                ' The AND EDIStatus = 0 condition moves only orders still at 0, so a status
                ' already past 0 is left as it is.
                If isEDIPartnerRequiresASN Then
                    CommandText = " UPDATE tblOrders SET EDIStatus = 1 "
                    CommandText += " WHERE OrderId = " & OrderId.ToString & " AND EDIStatus = 0"

                    Comm.CommandText = CommandText
                    Comm.ExecuteNonQuery()
                End If
            End If

            ' Commit happens only after every step has succeeded; nothing above is saved until
            ' this line.
            Comm.Transaction.Commit()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Walks from order to customer to customer group through nested scalar subqueries and returns
    ''' the first group row. It returns Nothing when GetDataTable gives Nothing or no rows.
    ''' </summary>
    Private Function GetCustomerGroupByOrderId(ByVal OrderId As Integer) As DataRow
        Dim dt As DataTable
        Dim CommandText As String = ""
        CommandText = "  SELECT * FROM tblCustomerGroups WHERE GroupId = ( "
        CommandText += " SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId=( "
        CommandText += " SELECT CustomerId FROM tblOrders WHERE OrderId = " & OrderId.ToString.Trim & "))"
        dt = GetDataTable(CommandText)
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the next id from GetNextID and writes it to the ByRef parameter before inserting, so
    ''' the caller sees that id even when the insert fails and False is returned. No quotes are
    ''' added here, so the statement relies on FormatToSQL having turned Name and Comments into
    ''' complete SQL values.
    ''' </summary>
    Public Function InsertStoreInventoryZone(ByRef StoreInventoryZoneId As Integer, ByVal Name As String, ByVal Capacity As Single, ByVal IsReceivingZone As Boolean, ByVal Comments As String) As Boolean
        Dim Conn As New SqlConnection(ConnectionString)
        Dim Comm As New SqlCommand
        Dim CommandText As String

        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            ' The id comes from this call rather than from the database on insert, so it is fixed
            ' before the INSERT runs.
            StoreInventoryZoneId = GetNextID("tblStoreInventoryZones", "StoreInventoryZoneId")
            CommandText = "INSERT INTO tblStoreInventoryZones (StoreInventoryZoneId,  Name, Capacity, IsReceivingZone, Comments) VALUES "
            CommandText += "(" & StoreInventoryZoneId.ToString & "," & Name & "," & Capacity.ToString & ","
            CommandText += CInt(IsReceivingZone).ToString & "," & Comments & ")"
            Comm.CommandText = CommandText
            Comm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same FormatToSQL handling as the insert. StoreInventoryZoneId is ByRef but is only
    ''' read. The method returns True even when no zone has that id.
    ''' </summary>
    Public Function UpdateStoreInventoryZone(ByRef StoreInventoryZoneId As Integer, ByVal Name As String, ByVal Capacity As Single, ByVal IsReceivingZone As Boolean, ByVal Comments As String) As Boolean
        Dim Conn As New SqlConnection(ConnectionString)
        Dim Comm As New SqlCommand
        Dim CommandText As String

        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            CommandText = "UPDATE tblStoreInventoryZones SET "
            CommandText += " Name = " & Name
            CommandText += ", Capacity = " & Capacity.ToString
            CommandText += ", IsReceivingZone = " & CInt(IsReceivingZone).ToString
            CommandText += ", Comments = " & Comments
            CommandText += " WHERE  StoreInventoryZoneId = " & StoreInventoryZoneId.ToString
            Comm.CommandText = CommandText
            Comm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The sort column and direction pass through QuoteSortColumn and FormatSortMode, as in
    ''' GetMultiStoreShippingOrders.
    ''' </summary>
    Public Function GetStoreInventoryZones(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim CommandText As String = "SELECT * FROM tblStoreInventoryZones "
        CommandText += " ORDER BY " & QuoteSortColumn(SortBy) & " " & FormatSortMode(SortMode)
        Return GetDataTable(CommandText)
    End Function

    ''' <summary>
    ''' An id of -1 drops the WHERE clause and returns every zone.
    ''' </summary>
    Public Function GetStoreInventoryZone(ByVal StoreInventoryZoneId As Integer) As DataTable
        Dim CommandText As String = "SELECT * FROM tblStoreInventoryZones "
        If StoreInventoryZoneId <> -1 Then CommandText += " WHERE StoreInventoryZoneId = " & StoreInventoryZoneId.ToString
        Return GetDataTable(CommandText)
    End Function

    ''' <summary>
    ''' Returns True whenever the DELETE runs, even if no zone had that id; any exception returns
    ''' False.
    ''' </summary>
    Public Function DeleteStoreInventoryZone(ByVal StoreInventoryZoneId As Integer) As Boolean
        Dim CommandText As String
        Dim Conn As New SqlClient.SqlConnection(ConnectionString)
        Dim Comm As New SqlClient.SqlCommand
        Try
            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            CommandText = "DELETE FROM tblStoreInventoryZones "
            CommandText += " WHERE StoreInventoryZoneId = " & StoreInventoryZoneId.ToString
            Comm.CommandText = CommandText
            Comm.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one box by company and box id and fills four ByRef outputs. Each output is read in
    ''' its own Try, so a missing row, a null value or a Nothing table gives Exist False and -1 for
    ''' the others instead of an exception. StoreOrderId is the store order whose OrderId matches
    ''' the box's line and whose StoreId equals the box's CustomerId. BoxZoneId is taken from the
    ''' Status column.
    ''' </summary>
    Public Sub GetBoxStatus(ByVal CompanyId As Integer, ByVal BoxId As Integer, ByRef Exist As Boolean, ByRef BoxStoreOrderId As Integer, ByRef BoxZoneId As Integer, ByRef BoxPalletId As Integer)
        Dim CommandText As String
        Dim dt As DataTable
        CommandText = "SELECT BoxId, Status, PalletId, StoreOrderId = (SELECT StoreOrderId FROM tblStoreOrders WHERE "
        CommandText += " (tblStoreOrders.OrderId = (SELECT OrderId FROM tblOrderLines WHERE LineId = tblFinalProductInventory.LineId) AND "
        CommandText += " (tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId))) "
        CommandText += " FROM tblFinalProductInventory "
        CommandText += " WHERE CompanyId = " & CompanyId.ToString & " AND BoxId = " & BoxId.ToString
        dt = GetDataTable(CommandText)
        Try
            If Not dt.Rows(0)("BoxId") Is DBNull.Value Then
                Exist = True
            Else
                Exist = False
            End If
        Catch ex As Exception
            Exist = False
        End Try

        Try
            BoxStoreOrderId = CInt(dt.Rows(0)("StoreOrderId"))
        Catch ex As Exception
            BoxStoreOrderId = -1
        End Try

        Try
            BoxZoneId = CInt(dt.Rows(0)("Status"))
        Catch ex As Exception
            BoxZoneId = -1
        End Try

        Try
            BoxPalletId = CInt(dt.Rows(0)("PalletId"))
        Catch ex As Exception
            BoxPalletId = -1
        End Try
    End Sub

    ''' <summary>
    ''' Filters by BoxId only when no pallet session id is given, and by pallet only when BoxId is
    ''' -1. When both or neither are given, every box for the company is returned. In VB a Nothing
    ''' string equals "", so Nothing behaves as no pallet. A non-numeric pallet id makes Long.Parse
    ''' throw to the caller.
    ''' </summary>
    Public Function GetPalletBoxStatus(ByVal CompanyId As Integer, ByVal BoxId As Integer, ByVal sessionPalletId As String) As DataTable
        Dim CommandText As String
        CommandText = "SELECT BoxId, Status, PalletId, StoreOrderId = (SELECT StoreOrderId FROM tblStoreOrders WHERE "
        CommandText += " (tblStoreOrders.OrderId = (SELECT OrderId FROM tblOrderLines WHERE LineId = tblFinalProductInventory.LineId) AND "
        CommandText += " (tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId))) "
        CommandText += " FROM tblFinalProductInventory "
        CommandText += " WHERE CompanyId = " & CompanyId.ToString

        If BoxId <> -1 And sessionPalletId = "" Then
            CommandText += " AND BoxId = " & BoxId.ToString
        ElseIf sessionPalletId <> "" And BoxId = -1 Then
            CommandText += " AND PalletId = " & Long.Parse(sessionPalletId.Trim).ToString
        End If
        Return GetDataTable(CommandText)
    End Function

#Region "Packing Summary"
    ''' <summary>
    ''' Builds the HTML label for one pallet from four parts: a table of box lines grouped by code,
    ''' an order header for the store of the first line, and a pallet block showing "number of
    ''' total" and the ID. The PackingList setting chooses the ID form: 0 gives a text ID and a
    ''' company logo, 1 gives a Code128 barcode. Everything sits in an absolutely positioned div at
    ''' PageTopMargin inches. Returns "" when the pallet has no boxes or no matching store order.
    ''' </summary>
    Public Function PrintMultiStorePalletSummary(ByVal CompanyId As Integer, ByVal PalletId As Integer, ByVal PageTopMargin As Single) As String
        Dim CommandText As String
        Dim dtLines As DataTable
        Dim dtOrder As DataTable
        Dim drLines As DataRow
        Dim TopValue As Single
        Dim MngSettings As New DBManagerSettings(ConnectionString)
        Dim PalletIdFormat As Integer
        Dim html As String
        Dim htmlOrder As String
        Dim htmlPallet As String
        Dim htmlToReturn As String
        Dim PalletSales As Integer
        Dim OrderInvoiceId As Integer
        Dim dtCompany As DataTable
        Dim CompanyLogo As String
        Dim TotalPallets As Integer
        Dim FirstStoreId As Integer

        Dim MngCompanies As New DataManagerCompanies(MyBase.ConnectionString)
        dtCompany = MngCompanies.GetCompanyInfo(CompanyId)
        CompanyLogo = dtCompany.Rows(0)("Logo").ToString.Trim

        Dim MngSales As New DataManagerSales(MyBase.ConnectionString)

        ' PalletIdFormat decides below whether the text ID and logo or the barcode is drawn.
        PalletIdFormat = MngSettings.GetProductionSettings()("PackingList")


        'Data SQL Statement
        CommandText = "SELECT COUNT(qryBoxesTracking.BoxId) AS Boxes, qryBoxesTracking.BoxCode, qryBoxesTracking.Pack, "
        CommandText += " qryBoxesTracking.ProductName, qryBoxesTracking.Employee, qryBoxesTracking.Slot, tblOrderLines.LineId, "
        CommandText += " tblOrderLines.OrderId, tblOrders.InvoiceId, qryBoxesTracking.StoreId "
        CommandText += " FROM qryBoxesTracking INNER JOIN "
        CommandText += " tblOrderLines ON qryBoxesTracking.LineId = tblOrderLines.LineId INNER JOIN "
        CommandText += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId "
        ' Boxes are counted per box code, line, order and store on the pallet and ordered by box
        ' code.
        CommandText += " WHERE (qryBoxesTracking.PalletId = " & PalletId.ToString & ") "
        CommandText += " GROUP BY qryBoxesTracking.BoxCode, qryBoxesTracking.Pack, qryBoxesTracking.ProductName, qryBoxesTracking.Employee, "
        CommandText += " qryBoxesTracking.Slot, tblOrderLines.LineId, tblOrderLines.OrderId, tblOrders.InvoiceId, qryBoxesTracking.StoreId "
        CommandText += " ORDER BY qryBoxesTracking.BoxCode "

        dtLines = GetDataTable(CommandText)
        If dtLines.Rows.Count = 0 Then
            Return ""
        End If
        ' Only the first line's store and order feed the header, so a pallet mixing stores is
        ' labeled with the first store.
        If dtLines.Rows(0)("StoreId") Is DBNull.Value Then
            FirstStoreId = -1
        Else
            FirstStoreId = CInt(dtLines.Rows(0)("StoreId"))
        End If

        PalletSales = dtLines.Rows(0)("OrderId")
        ' The invoice id, not the order id, keys the pallet numbering through GetTotalPallets and
        ' GetPalletNumber.
        OrderInvoiceId = dtLines.Rows(0)("InvoiceId")
        Dim EmployeeBox As String = CStr(dtLines.Rows(0)("Employee")).Trim


        CommandText = "SELECT tblStoreOrders.StoreOrderId, tblStoreOrders.StoreId, tblOrders.PONumber, tblOrders.DueDate, tblOrders.CarrierId, tblCarriers.ShortName AS Carrier, "
        CommandText += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer "
        CommandText += " FROM tblStoreOrders INNER JOIN "
        CommandText += " tblOrders ON tblStoreOrders.OrderId = tblOrders.OrderId INNER JOIN "
        CommandText += " qryCustomers ON tblStoreOrders.StoreId = qryCustomers.CustomerId INNER JOIN "
        CommandText += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId "
        CommandText += " WHERE tblStoreOrders.OrderId = " & PalletSales.ToString
        ' When the first line has no store, FirstStoreId is -1, the query returns no rows and the
        ' method returns "".
        CommandText += " AND tblStoreOrders.StoreId = " & FirstStoreId.ToString
        dtOrder = GetDataTable(CommandText)
        Dim Customer As String
        Dim PONumber As String
        Dim DueDate As Date
        Dim StorOrderId As Integer
        Dim Carrier As String
        Dim TotalBoxes As Integer
        If dtOrder.Rows.Count = 0 Then
            Return ""
        Else
            Customer = CStr(dtOrder.Rows(0)("Customer")).Trim
            PONumber = CStr(dtOrder.Rows(0)("PONumber")).Trim
            DueDate = dtOrder.Rows(0)("DueDate")
            StorOrderId = dtOrder.Rows(0)("StoreOrderId")
            ' A null carrier becomes an empty string. A null customer, PO number or due date is
            ' not caught and throws to the caller.
            Try
                Carrier = CStr(dtOrder.Rows(0)("Carrier")).Trim
            Catch
                Carrier = ""
            End Try

        End If

        'Building the HTML of the Boxes
        html = ""
        html = html & "<table cellspacing='1' width='100%' style='font-size:25px;'>" '--> abre la tabla de los productos

        html = html & "<tr align='center' style='background-color:gray;'>"
        html = html & "<td width='220' class='header'>Slot</td>"
        html = html & "<td class='header'>Product</td>"
        html = html & "<td width='90' class='header'>BoxCode</td>"
        html = html & "<td width='70' class='header'>Boxes</td>"
        html = html & "</tr>"

        TotalBoxes = 0
        For Each drLines In dtLines.Rows
            html = html & "<tr align='center' style='background-color:white;'>"

            If Not drLines("Slot") Is DBNull.Value Then
                html = html & "<td><b>" & CStr(drLines("Slot")).Trim & "</b></td>"
            Else
                html = html & "<td>-</td>"
            End If
            If Not drLines("ProductName") Is DBNull.Value Then
                html = html & "<td>" & CStr(drLines("ProductName")).Trim & "</td>"
            Else
                html = html & "<td>-</td>"
            End If
            ' The BoxCode cell joins code and pack, so code A12 with pack 24 shows "A12x24".
            html = html & "<td>" & CStr(drLines("BoxCode")).Trim & "x" & CStr(drLines("Pack")) & "</td>"
            html = html & "<td>" & CStr(drLines("Boxes")) & "</td>"

            html = html & "</tr>"
            ' TotalBoxes sums the grouped counts for the "Boxes:" figure in the pallet block.
            TotalBoxes += CInt(drLines("Boxes"))
        Next
        html = html & "</table>"

        'Building the HTML of the Order 

        htmlOrder = "<table cellspacing='1' width='100%' style='font-size:17px;'>"
        htmlOrder = htmlOrder & "<tr>"
        htmlOrder = htmlOrder & "<td style='font-weight: bold;'>P.O. #</td><td>" & PONumber.Trim & "</td>"
        htmlOrder = htmlOrder & "</tr>"
        htmlOrder = htmlOrder & "<tr>"
        ' "#0000000" pads the store order id to seven digits, so 1234 prints as 0001234.
        htmlOrder = htmlOrder & "<td style='font-weight: bold;'>Store Order:</td><td>" & Format(StorOrderId, "#0000000") & "</td>"
        htmlOrder = htmlOrder & "</tr>"
        htmlOrder = htmlOrder & "<tr>"
        htmlOrder = htmlOrder & "<td style='font-weight: bold;'>Carrier:</td><td>" & Carrier.Trim & "</td>"
        htmlOrder = htmlOrder & "</tr>"
        htmlOrder = htmlOrder & "<tr>"
        htmlOrder = htmlOrder & "<td style='font-weight: bold;'>DueDate:</td><td>" & Format(DueDate, "MM/dd/yyyy") & "</td>"
        htmlOrder = htmlOrder & "</tr>"
        htmlOrder = htmlOrder & "<tr>"
        htmlOrder = htmlOrder & "<td style='font-weight: bold;'>Created By:</td><td>" & EmployeeBox.Trim & "</td>"
        htmlOrder = htmlOrder & "</tr>"
        htmlOrder = htmlOrder & "</table>"

        TotalPallets = GetTotalPallets(OrderInvoiceId)

        htmlPallet = "<table cellspacing='1' width='100%' style='font-size:17px;'>"
        htmlPallet = htmlPallet & "<tr style='background-color:white;'>"
        ' The pallet position and the total both come from the invoice, so a label reads, for
        ' example, "Pallet No.2 Of 5".
        htmlPallet = htmlPallet & "<td colspan='2' style='font-size:28px;' width='240'><b>Pallet No." & GetPalletNumber(OrderInvoiceId, PalletId) & " Of " & TotalPallets.ToString & "</b></td>"
        htmlPallet = htmlPallet & "<td style='font-size:28px;'><b>Boxes: " & TotalBoxes.ToString & "<b></td>"
        htmlPallet = htmlPallet & "</tr>"
        htmlPallet = htmlPallet & "<tr style='background-color:white;'>"
        If PalletIdFormat = 0 Then
            ' In format 0 the pallet id prints padded to ten digits.
            htmlPallet = htmlPallet & "<td colspan='3' font-family:Verdana style='font-size:22px;'><b>ID#: " & Format(PalletId, "#0000000000") & "</b></td>"
        End If

        htmlPallet = htmlPallet & "</tr>"

        htmlPallet = htmlPallet & "<tr style='background-color:white;'>"
        htmlPallet = htmlPallet & "<td colspan='3' style='font-size:22px;'><b>Store: " & Customer.Trim & "<b></td>"

        htmlPallet = htmlPallet & "</tr>"
        If 1 = PalletIdFormat Then
            htmlPallet = htmlPallet & " <tr>"
            htmlPallet = htmlPallet & "<td colspan='2'></td>"
            ' The barcode and its caption encode "P" plus the id padded to six digits, so pallet
            ' 42 gives P000042.
            htmlPallet = htmlPallet & "<td style='text-align: center'>Pallet ID:<br /><img src='" & GenCode128.Code128Rendering.MakeBarcodeImageBase64("P" & PalletId.ToString("#000000")) & "' height='80px' width='144px' style='margin-left: -11px;' /><br><span style='font-size:16;FONT-FAMILY:Verdana'>P" & PalletId.ToString("#000000") & "</span></td>"
            htmlPallet = htmlPallet & "</tr>"

        End If
        htmlPallet = htmlPallet & "</table>"


        TopValue = PageTopMargin
        ' The invariant culture keeps a period as the decimal mark in the CSS, so 0.5 always
        ' renders as 0.5in whatever the server locale.
        htmlToReturn = "<div style='position:absolute;width:10in;height:8in;top:" & TopValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & "in;'>"

        htmlToReturn = htmlToReturn & "<table border='0' cellspacing='0' width='100%' style='font-size:22pt;'>" '--> aqui empieza la tabla principal donde se construye el PDF
        htmlToReturn = htmlToReturn & "<tr vAlign='top'>"
        If PalletIdFormat = 0 Then
            ' The logo cell exists only in format 0, so format 1 starts the row with the order
            ' header.
            htmlToReturn = htmlToReturn & "<td width='110'><img src='../Images/Logos/" & CompanyLogo & "' style='width:88px;height:110px;'></td>"
        End If
        htmlToReturn = htmlToReturn & "<td>" & htmlOrder & "</td>"
        htmlToReturn = htmlToReturn & "<td>" & htmlPallet & "</td>"
        htmlToReturn = htmlToReturn & "</tr>"

        htmlToReturn = htmlToReturn & "<tr><td colspan='3'>&nbsp;</td></tr>"

        htmlToReturn = htmlToReturn & "<tr>"
        ' The box table spans all three columns below the header row and the blank spacer row.
        htmlToReturn = htmlToReturn & "<td colspan='3'>" & html & "</td>"
        htmlToReturn = htmlToReturn & "</tr>"


        htmlToReturn = htmlToReturn & "</table>"

        htmlToReturn = htmlToReturn & "</div>"

        Return htmlToReturn
    End Function

#End Region
#End Region
End Class
