' Reads the data behind shipping pick order labels from SQL Server and looks up box definitions
' for a carrier group. GetShippingPickOrderLabels picks one of three queries by grouping mode. The
' first gives package-delivery lines summed per product and PO. The second gives invoiced lines
' joined to carriers and box weights. The third runs two queries and appends one row per tied
' package after the grower rows. GetShippingPickOrderLabelsBoxesTied returns the tied lines with
' their product detail, HasDeliveryPackages tells whether a pick order has any package-delivery
' line, and GetCarrierGroupBoxInfo opens its own connection and returns a box's weight and pack
' type through ByRef arguments.
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns label rows for one pick order, shaped by the grouping mode. The PO-based branches
    ''' expose PackageDeliveryId, CarrierBoxCode, CarrierGroupId, CustomerId, WorkOrderNumber and
    ''' OrderLineId. The ByProduct branch exposes CarrierId, ShippingPickOrderMode, Carrier,
    ''' BoxWeight and PackType instead, so callers must know which mode they asked for. A mode that
    ''' matches none of the three branches never assigns the return value, so the caller receives
    ''' Nothing.
    ''' </summary>
    Public Function GetShippingPickOrderLabels(ByVal ShippingPickOrderId As Integer, ByVal ShippingProductGroupingMode As JalriNo.Enums.ShippingProductGroupingMode) As DataTable
        Dim sSQL As String

        ' This branch does not filter on GroupingProductMode, so every package-delivery line of
        ' the pick order is included, including lines whose mode is the tied-packages one.
        If ShippingProductGroupingMode = Enums.ShippingProductGroupingMode.ByPO Then

            sSQL = " SELECT dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
            ' Boxes and FullBoxes are the only aggregates. Lines that agree on every other
            ' selected column collapse into one row, so two lines of the same product and PO with
            ' 2 and 3 boxes give one row with Boxes = 5.
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxSize, SUM(dbo.qryPackageDeliveryLines.Boxes) AS Boxes, "
            sSQL = sSQL & " SUM(dbo.qryPackageDeliveryLines.FullBoxes) AS FullBoxes, dbo.qryPackageDeliveryLines.InventoryAtSale, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, ISNULL(dbo.qryPackageDeliveryLines.CharSequence, '') AS CharSequence, "
            sSQL = sSQL & " dbo.qryCustomers.Name AS CustomerName, ISNULL(dbo.qryCustomers.Address, '') AS CustomerAddress, "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, '') AS CustomerCityName, dbo.qryCustomers.StateCode AS CustomerStateCode, "
            sSQL = sSQL & " dbo.qryCustomers.Country AS CustomerCountryName, dbo.qryCustomers.CountryCode AS CustomerCountryCode, "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.qryCustomers.ContactEmail, '') AS CustomerEmail, "
            sSQL = sSQL & " ISNULL(dbo.qryPackageDeliveryLines.PONumber, '') AS PONumber, ISNULL(dbo.qryCustomers.Phone, '') AS CustomerPhone, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.CarrierBoxCode, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.StoreOrderId, dbo.qryPackageDeliveryLines.CarrierGroupId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.GroupingProductMode, dbo.qryPackageDeliveryLines.CustomerId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId "
            sSQL = sSQL & " FROM qryPackageDeliveryLines INNER JOIN qryCustomers "
            sSQL = sSQL & " ON qryPackageDeliveryLines.CustomerId = qryCustomers.CustomerId "
            ' ShippingPickOrderId is an Integer, so ToString yields only an optional minus sign
            ' and digits before it is joined into the SQL text.
            sSQL = sSQL & " WHERE dbo.qryPackageDeliveryLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString
            ' SQL Server requires every non-aggregated SELECT expression to appear in GROUP BY in
            ' the same form, ISNULL wrappers included. A column added to the SELECT list above
            ' must also be added here, or the query is rejected.
            sSQL = sSQL & " GROUP BY dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxSize, dbo.qryPackageDeliveryLines.InventoryAtSale, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, "
            sSQL = sSQL & " ISNULL(dbo.qryPackageDeliveryLines.CharSequence, ''), dbo.qryCustomers.Name, ISNULL(dbo.qryCustomers.Address, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, ''), dbo.qryCustomers.StateCode, "
            sSQL = sSQL & " dbo.qryCustomers.Country, dbo.qryCustomers.CountryCode, ISNULL(dbo.qryCustomers.ZipCode, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.ContactEmail, ''), ISNULL(dbo.qryPackageDeliveryLines.PONumber, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.Phone, ''), dbo.qryPackageDeliveryLines.PackageDeliveryId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierBoxCode, dbo.qryPackageDeliveryLines.StoreOrderId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierGroupId, dbo.qryPackageDeliveryLines.GroupingProductMode, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CustomerId, dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId "
            ' Drops groups whose summed boxes are not positive. For example, lines of 3 and -3
            ' boxes for the same product total 0 and produce no label row.
            sSQL = sSQL & " HAVING SUM(dbo.qryPackageDeliveryLines.Boxes) > 0 "
            ' Rows come out by work order, then by AWB within it, then by rising StartSequence.
            sSQL = sSQL & " ORDER BY dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.AWB, dbo.qryPackageDeliveryLines.StartSequence ASC "

            ' The result is assigned to the function name, and control then falls through to End
            ' Function.
            GetShippingPickOrderLabels = GetDataTable(sSQL, 900)


        ElseIf ShippingProductGroupingMode = Enums.ShippingProductGroupingMode.ByProduct Then


            ' Reads base tables instead of the package-delivery view. Boxes come from the
            ' picked-box records, and DeliveryDate comes from the pick order header rather than
            ' from the line.
            sSQL = "  SELECT dbo.tblShippingPickOrders.DeliveryDate, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName AS Carrier, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL = sSQL & " dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL = sSQL & " SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sSQL = sSQL & " dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence, "
            sSQL = sSQL & " dbo.tblCustomers.Name AS CustomerName, ISNULL(dbo.tblCustomers.Address, '') AS CustomerAddress, ISNULL(dbo.tblCustomers.City, '') AS CustomerCityName, "
            sSQL = sSQL & " dbo.tblStates.Code AS CustomerStateCode, dbo.tblCountries.Name AS CustomerCountryName, dbo.tblCountries.Code AS CustomerCountryCode, "
            sSQL = sSQL & " ISNULL(dbo.tblCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.tblCustomers.ContactEmail, '') AS CustomerEmail, ISNULL(dbo.tblStoreOrders.PONumber, '') AS PONumber, "
            sSQL = sSQL & " ISNULL(dbo.tblCustomers.Phone, '') AS CustomerPhone, dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            sSQL = sSQL & " dbo.tblStoreOrders.StoreOrderId "
            sSQL = sSQL & " FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL = sSQL & " dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL = sSQL & " dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            ' Each picked-box record is tied to its invoiced line by the pair InvoiceId and
            ' LineId. Either key alone could match lines of other invoices or other lines.
            sSQL = sSQL & " dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL = sSQL & " dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId INNER JOIN "
            sSQL = sSQL & " dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
            ' These are inner joins, so a customer without a matching state, or a state without a
            ' matching country, drops out of the result entirely.
            sSQL = sSQL & " dbo.tblStates ON dbo.tblCustomers.StateId = dbo.tblStates.StateId INNER JOIN "
            sSQL = sSQL & " dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN "
            sSQL = sSQL & " dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            sSQL = sSQL & " dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId AND "
            sSQL = sSQL & " dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            sSQL = sSQL & " dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId INNER JOIN "
            sSQL = sSQL & " dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId INNER JOIN "
            ' Box weight and pack type come from the pick order's carrier group, matched on the
            ' box code with trailing spaces removed on both sides. An invoiced line whose box size
            ' has no definition in that carrier group is left out, because the join is inner.
            sSQL = sSQL & " dbo.tblCarrierGroupsAndBoxWeights ON dbo.tblShippingPickOrders.CarrierGroupId = dbo.tblCarrierGroupsAndBoxWeights.CarrierGroupId AND RTRIM(dbo.tblInvoicedPOLines.BoxSize) = RTRIM(dbo.tblCarrierGroupsAndBoxWeights.BoxCode) INNER JOIN "
            ' No column of tblOrders is selected, but as an inner join it still removes rows whose
            ' order line has no matching order.
            sSQL = sSQL & " dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId "
            sSQL = sSQL & " WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            ' Unlike the two package-delivery branches, this query has no HAVING clause, so a
            ' group whose picked boxes sum to zero or less is still returned.
            sSQL = sSQL & " GROUP BY dbo.tblShippingPickOrders.DeliveryDate, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL = sSQL & " dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL = sSQL & " dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, ''), dbo.tblCustomers.Name, "
            sSQL = sSQL & " ISNULL(dbo.tblCustomers.Address, ''), ISNULL(dbo.tblCustomers.City, ''), dbo.tblStates.Code, dbo.tblCountries.Name, dbo.tblCountries.Code, "
            sSQL = sSQL & " ISNULL(dbo.tblCustomers.ZipCode, ''), ISNULL(dbo.tblCustomers.ContactEmail, ''), ISNULL(dbo.tblStoreOrders.PONumber, ''), ISNULL(dbo.tblCustomers.Phone, ''), dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            sSQL = sSQL & " dbo.tblStoreOrders.StoreOrderId "
            ' Carrier is the select alias for the carrier short name, which SQL Server accepts in
            ' ORDER BY. Rows are sorted by carrier, then pick order mode, then AWB and
            ' StartSequence.
            sSQL = sSQL & " ORDER BY Carrier, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence ASC "


            GetShippingPickOrderLabels = GetDataTable(sSQL, 900)

        ElseIf ShippingProductGroupingMode = Enums.ShippingProductGroupingMode.ByGroweWithPackages Then

            ' The SELECT list matches the ByPO branch column for column, because the tie rows
            ' below are copied into this table by column name.
            sSQL = " SELECT dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxSize, SUM(dbo.qryPackageDeliveryLines.Boxes) AS Boxes, "
            sSQL = sSQL & " SUM(dbo.qryPackageDeliveryLines.FullBoxes) AS FullBoxes, dbo.qryPackageDeliveryLines.InventoryAtSale, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, ISNULL(dbo.qryPackageDeliveryLines.CharSequence, '') AS CharSequence, "
            sSQL = sSQL & " dbo.qryCustomers.Name AS CustomerName, ISNULL(dbo.qryCustomers.Address, '') AS CustomerAddress, "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, '') AS CustomerCityName, dbo.qryCustomers.StateCode AS CustomerStateCode, "
            sSQL = sSQL & " dbo.qryCustomers.Country AS CustomerCountryName, dbo.qryCustomers.CountryCode AS CustomerCountryCode, "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.qryCustomers.ContactEmail, '') AS CustomerEmail, "
            sSQL = sSQL & " ISNULL(dbo.qryPackageDeliveryLines.PONumber, '') AS PONumber, ISNULL(dbo.qryCustomers.Phone, '') AS CustomerPhone, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.CarrierBoxCode, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.StoreOrderId, dbo.qryPackageDeliveryLines.CarrierGroupId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.GroupingProductMode, dbo.qryPackageDeliveryLines.CustomerId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId "
            sSQL = sSQL & " FROM qryPackageDeliveryLines INNER JOIN qryCustomers "
            sSQL = sSQL & " ON qryPackageDeliveryLines.CustomerId = qryCustomers.CustomerId "
            ' Only lines grouped per PO go into the grower part. Lines in the tied-packages mode
            ' are left to the second query, so no box is counted in both parts.
            sSQL = sSQL & " WHERE dbo.qryPackageDeliveryLines.GroupingProductMode = " & FormatSQLString(Enums.ShippingProductGroupingMode.ByPO)
            sSQL = sSQL & " AND dbo.qryPackageDeliveryLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString
            sSQL = sSQL & " GROUP BY dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxSize, dbo.qryPackageDeliveryLines.InventoryAtSale, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, "
            sSQL = sSQL & " ISNULL(dbo.qryPackageDeliveryLines.CharSequence, ''), dbo.qryCustomers.Name, ISNULL(dbo.qryCustomers.Address, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, ''), dbo.qryCustomers.StateCode, "
            sSQL = sSQL & " dbo.qryCustomers.Country, dbo.qryCustomers.CountryCode, ISNULL(dbo.qryCustomers.ZipCode, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.ContactEmail, ''), ISNULL(dbo.qryPackageDeliveryLines.PONumber, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.Phone, ''), dbo.qryPackageDeliveryLines.PackageDeliveryId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierBoxCode, dbo.qryPackageDeliveryLines.StoreOrderId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierGroupId, dbo.qryPackageDeliveryLines.GroupingProductMode, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CustomerId, dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId "
            sSQL = sSQL & " HAVING SUM(dbo.qryPackageDeliveryLines.Boxes) > 0 "
            sSQL = sSQL & " ORDER BY dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.AWB, dbo.qryPackageDeliveryLines.StartSequence ASC "

            ' GrowerTable fixes the columns and their types for the combined result, and the tie
            ' rows are later fitted into them.
            Dim GrowerTable As DataTable = GetDataTable(sSQL, 900)


            ''Last group is boxes tied and shipped in same box

            sSQL = "  SELECT dbo.qryPackageDeliveryLines.DeliveryDate, NULL AS InvoiceId, NULL AS AWB, "
            ' Product-level columns are returned as NULL under the same aliases, because a tied
            ' package can hold several products and only its totals and address go on the label.
            sSQL = sSQL & " NULL AS Grower, NULL AS Flower, NULL AS Color, NULL AS BoxSize, SUM(dbo.qryPackageDeliveryLines.Boxes) AS Boxes, "
            sSQL = sSQL & " SUM(dbo.qryPackageDeliveryLines.FullBoxes) AS FullBoxes, NULL AS InventoryAtSale, "
            sSQL = sSQL & " NULL AS SlotName, NULL AS UnitsPerBox, NULL AS UnitPrice, NULL AS StartSequence, NULL AS EndSequence, "
            sSQL = sSQL & " NULL AS CharSequence, dbo.qryCustomers.Name AS CustomerName, ISNULL(dbo.qryCustomers.Address, '') AS CustomerAddress, "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, '') AS CustomerCityName, dbo.qryCustomers.StateCode AS CustomerStateCode, "
            sSQL = sSQL & " dbo.qryCustomers.Country AS CustomerCountryName, dbo.qryCustomers.CountryCode AS CustomerCountryCode, "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.qryCustomers.ContactEmail, '') AS CustomerEmail, "
            sSQL = sSQL & " NULL AS PONumber, ISNULL(dbo.qryCustomers.Phone, '') AS CustomerPhone, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.CarrierBoxCode, "
            sSQL = sSQL & " NULL AS StoreOrderId, dbo.qryPackageDeliveryLines.CarrierGroupId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.GroupingProductMode, dbo.qryPackageDeliveryLines.CustomerId, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.WorkOrderNumber, NULL AS OrderLineId "
            sSQL = sSQL & " FROM qryPackageDeliveryLines INNER JOIN qryCustomers "
            sSQL = sSQL & " ON qryPackageDeliveryLines.CustomerId = qryCustomers.CustomerId "
            ' Selects only the lines grouped in the tied-packages mode, the complement of the ByPO
            ' filter used in the first query.
            sSQL = sSQL & " WHERE dbo.qryPackageDeliveryLines.GroupingProductMode = " & FormatSQLString(Enums.ShippingProductGroupingMode.ByGroweWithPackages)
            sSQL = sSQL & " AND dbo.qryPackageDeliveryLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString
            ' The grouping omits every product column, so all lines of one package collapse into
            ' one row. For example, a package holding 1, 2 and 1 boxes from three growers becomes
            ' a single row with Boxes = 4.
            sSQL = sSQL & " GROUP BY dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryCustomers.Name, ISNULL(dbo.qryCustomers.Address, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, ''), dbo.qryCustomers.StateCode, dbo.qryCustomers.Country, "
            sSQL = sSQL & " dbo.qryCustomers.CountryCode, ISNULL(dbo.qryCustomers.ZipCode, ''), "
            sSQL = sSQL & " ISNULL(dbo.qryCustomers.ContactEmail, ''), ISNULL(dbo.qryCustomers.Phone, ''), "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.CarrierBoxCode, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierGroupId, dbo.qryPackageDeliveryLines.GroupingProductMode, "
            sSQL = sSQL & " dbo.qryPackageDeliveryLines.CustomerId, dbo.qryPackageDeliveryLines.WorkOrderNumber "
            sSQL = sSQL & " HAVING SUM(dbo.qryPackageDeliveryLines.Boxes) > 0 "
            ' Packages come out in PackageDeliveryId order, with work order as the tie-breaker.
            sSQL = sSQL & " ORDER BY dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.WorkOrderNumber ASC "


            ' An empty TiesTable leaves the loop below without work, and GrowerTable is returned
            ' with only its grower rows.
            Dim TiesTable As DataTable = GetDataTable(sSQL, 900)
            ' Each tie row is imported into GrowerTable by column name and appended after the
            ' grower rows, and that is what places the tied packages last. The tie query uses
            ' the same column names as the first query, so every column finds its match.
            For Each TieRow As DataRow In TiesTable.Rows
                GrowerTable.ImportRow(TieRow)
            Next
            ' The NULL product fields of imported tie rows are stored as DBNull, so readers of
            ' InvoiceId, AWB, StartSequence and similar columns must test for DBNull before
            ' converting.
            Return GrowerTable

        End If


    End Function

    ''' <summary>
    ''' Looks up the box definition of a carrier group by box code and writes its weight and pack
    ''' type into the ByRef arguments. When no definition exists it throws, and the arguments keep
    ''' the values they came in with.
    ''' </summary>
    Public Sub GetCarrierGroupBoxInfo(ByVal CarrierGroupId As Integer, ByVal BoxCode As String, ByRef BoxWeight As Double, ByRef PackType As String)


        ' The stored code is right-trimmed in SQL and the argument is trimmed before binding. A
        ' box code passed as "QB " therefore matches a stored "QB" padded with trailing spaces.
        Dim sSQL As String = " SELECT * FROM tblCarrierGroupsAndBoxWeights  WHERE CarrierGroupId = " & CarrierGroupId.ToString & " AND RTRIM(BoxCode) = @BoxCode"
        Dim TmpCommand As New SqlClient.SqlCommand
        ' Unlike the other methods, this one manages its own connection and reader, and the
        ' Finally block below releases both.
        TmpCommand.Connection = New SqlClient.SqlConnection(CONNECTION_STRING)
        TmpCommand.Connection.Open()
        TmpCommand.CommandText = sSQL
        TmpCommand.Parameters.AddWithValue("@BoxCode", BoxCode.Trim)
        Dim tmpReader As SqlClient.SqlDataReader = Nothing
        Try
            tmpReader = TmpCommand.ExecuteReader()

            ' Only the first matching row is read. If a carrier group holds the same box code
            ' twice, the one the server returns first is used.
            If tmpReader.Read() Then
                BoxWeight = Double.Parse(tmpReader("BoxWeight"))
                PackType = tmpReader("PackType").ToString.Trim
                ' The reader is closed as soon as its values are taken. The IsClosed test in
                ' Finally then skips a second close.
                tmpReader.Close()

            Else

                ' Raised inside the Try, so it passes through the Catch and Finally blocks before
                ' reaching the caller.
                Throw New Exception("Exception. There is not defined a box '" & BoxCode.Trim & "' for Carrier group.")

            End If


        Catch ex As Exception
            ' Any failure, including the missing-box exception, goes back to the caller after the
            ' Finally block has released the reader and connection.
            Throw ex
        Finally
            ' tmpReader is still Nothing when ExecuteReader failed, so the check keeps cleanup
            ' from failing on a reader that was never created.
            If Not (tmpReader Is Nothing) Then
                If Not tmpReader.IsClosed Then
                    tmpReader.Close()
                End If
            End If
            ' The connection is closed only if still open, and it and the command are disposed
            ' whether the lookup succeeded or threw.
            If TmpCommand.Connection.State = ConnectionState.Open Then
                TmpCommand.Connection.Close()
            End If
            TmpCommand.Connection.Dispose()
            TmpCommand.Dispose()
            tmpReader = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Answers whether the pick order has at least one package-delivery line.
    ''' GetShippingPickOrderLabels and GetShippingPickOrderLabelsBoxesTied read that same view.
    ''' </summary>
    Public Function HasDeliveryPackages(ByVal ShippingPickOrderId As Integer) As Boolean
        Dim sSQL As String = " IF EXISTS (SELECT PackageDeliveryId FROM qryPackageDeliveryLines WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString & ") " & _
                             " BEGIN    SELECT 'true'  END  ELSE  BEGIN    SELECT 'false'  END "

        ' The batch always selects either 'true' or 'false', and Boolean.Parse accepts both
        ' regardless of case.
        Return Boolean.Parse(GetScalar(sSQL))

    End Function


    ''' <summary>
    ''' Returns the tied-package lines of one pick order at product level, without collapsing them
    ''' into one row per package.
    ''' </summary>
    Public Function GetShippingPickOrderLabelsBoxesTied(ByVal ShippingPickOrderId As Integer) As DataTable
        Dim sSQL As String

        'TIES
        sSQL = "  SELECT dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxSize, SUM(dbo.qryPackageDeliveryLines.Boxes) AS Boxes, "
        sSQL = sSQL & " SUM(dbo.qryPackageDeliveryLines.FullBoxes) AS FullBoxes, dbo.qryPackageDeliveryLines.InventoryAtSale, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, ISNULL(dbo.qryPackageDeliveryLines.CharSequence, '') AS CharSequence, "
        sSQL = sSQL & " dbo.qryCustomers.Name AS CustomerName, ISNULL(dbo.qryCustomers.Address, '') AS CustomerAddress, "
        sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, '') AS CustomerCityName, dbo.qryCustomers.StateCode AS CustomerStateCode, "
        sSQL = sSQL & " dbo.qryCustomers.Country AS CustomerCountryName, dbo.qryCustomers.CountryCode AS CustomerCountryCode, "
        sSQL = sSQL & " ISNULL(dbo.qryCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.qryCustomers.ContactEmail, '') AS CustomerEmail, "
        sSQL = sSQL & " ISNULL(dbo.qryPackageDeliveryLines.PONumber, '') AS PONumber, ISNULL(dbo.qryCustomers.Phone, '') AS CustomerPhone, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.CarrierBoxCode, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.StoreOrderId, dbo.qryPackageDeliveryLines.CarrierGroupId, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.GroupingProductMode, dbo.qryPackageDeliveryLines.CustomerId, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId, "
        ' BoxesInPackage is added to both the SELECT list and GROUP BY. Lines that differ only in
        ' this value stay as separate rows.
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxesInPackage "
        sSQL = sSQL & " FROM qryPackageDeliveryLines INNER JOIN qryCustomers "
        sSQL = sSQL & " ON qryPackageDeliveryLines.CustomerId = qryCustomers.CustomerId "
        sSQL = sSQL & " WHERE dbo.qryPackageDeliveryLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString
        ' Restricts the rows to the tied-packages mode, the same filter the tie query in
        ' GetShippingPickOrderLabels uses.
        sSQL = sSQL & " AND dbo.qryPackageDeliveryLines.GroupingProductMode = " & FormatSQLString(Enums.ShippingProductGroupingMode.ByGroweWithPackages)
        sSQL = sSQL & " GROUP BY dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxSize, dbo.qryPackageDeliveryLines.InventoryAtSale, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, "
        sSQL = sSQL & " ISNULL(dbo.qryPackageDeliveryLines.CharSequence, ''), dbo.qryCustomers.Name, ISNULL(dbo.qryCustomers.Address, ''), "
        sSQL = sSQL & " ISNULL(dbo.qryCustomers.City, ''), dbo.qryCustomers.StateCode, "
        sSQL = sSQL & " dbo.qryCustomers.Country, dbo.qryCustomers.CountryCode, ISNULL(dbo.qryCustomers.ZipCode, ''), "
        sSQL = sSQL & " ISNULL(dbo.qryCustomers.ContactEmail, ''), ISNULL(dbo.qryPackageDeliveryLines.PONumber, ''), "
        sSQL = sSQL & " ISNULL(dbo.qryCustomers.Phone, ''), dbo.qryPackageDeliveryLines.PackageDeliveryId, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierBoxCode, dbo.qryPackageDeliveryLines.StoreOrderId, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.CarrierGroupId, dbo.qryPackageDeliveryLines.GroupingProductMode, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.CustomerId, dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId, "
        sSQL = sSQL & " dbo.qryPackageDeliveryLines.BoxesInPackage "
        sSQL = sSQL & " HAVING SUM(dbo.qryPackageDeliveryLines.Boxes) > 0 "
        ' Sorting by PackageDeliveryId first keeps all lines of one package together, then by work
        ' order, AWB and rising StartSequence.
        sSQL = sSQL & " ORDER BY dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.AWB, dbo.qryPackageDeliveryLines.StartSequence ASC "

        ' As in the other queries, groups whose boxes sum to zero or less have already been
        ' removed by the HAVING clause.
        Return GetDataTable(sSQL, 900)


    End Function

End Class
