' Builds SQL Server query text for one shipping pick order and returns the rows as a DataTable
' through the inherited GetDataTable. Both functions share one core join: pick order lines to
' their picked-box records, then to invoiced purchase-order lines matched on both InvoiceId and
' LineId, filtered on the pick order id. The grouping mode argument selects one of three
' statements, which differ in the extra key columns they add (carrier or customer) and in sort
' order. The picking-list query keeps each picked-box record as its own row. The label query adds
' customer, order and box-weight details and merges picked boxes that share every label field.
' Neither function keeps state between calls; each builds its text in a local string and passes it
' to GetDataTable once.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns the product rows to pick for one pick order, with Boxes and FullBoxes summed per
    ''' group. The mode argument only adds a leading key column (carrier or customer) and changes
    ''' the sort order; the product columns and the core join are the same in all three branches.
    ''' </summary>
    Public Function GetShippingPickOrderPickingList(ShippingPickOrderId As Integer, ShippingProductGroupingMode As JalriNo.Enums.ShippingProductGroupingMode) As DataTable
        Dim sSQL As String
        ' Each branch assigns sSQL from scratch with "=" and then appends with "&=". The pieces
        ' are concatenated with no separators added, so each fragment must keep its own leading or
        ' trailing space or comma.
        If ShippingProductGroupingMode = JalriNo.Enums.ShippingProductGroupingMode.None Then
            sSQL = "SELECT dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            ' CharSequence is wrapped in ISNULL here and also in the GROUP BY. The two expressions
            ' must stay identical, because a non-aggregated SELECT expression has to appear in the
            ' GROUP BY. As a result, a NULL CharSequence and an empty one fall into the same group
            ' and both come back as ''.
            sSQL &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence "
            ' Returning the picked-box id lets the caller tie each row back to its record in
            ' tblShippingPickOrderLinesBoxesPicked.
            sSQL &= ", dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
            sSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            ' The invoiced line is matched on both InvoiceId and LineId, so a picked-box record
            ' with no invoiced line having that exact pair is dropped by the inner join and never
            ' shows on the list.
            sSQL &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId "
            ' The Integer id is formatted straight into the WHERE clause. For example, id 1234
            ' produces "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = 1234 ".
            sSQL &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            ' The grouping keys repeat every non-aggregated SELECT column. Adding a column to the
            ' SELECT without adding it here makes SQL Server reject the statement.
            sSQL &= "GROUP BY dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL &= "dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') "
            ' The picked-box id is a group key, so two picked-box records for the same product
            ' never merge into one row. Picks of 2 and 3 boxes of one invoiced line stay as two
            ' rows, with Boxes 2 and 3, not one row with 5.
            sSQL &= ", dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
            ' Rows come sorted by AWB, then by StartSequence within each AWB. The picked-box id
            ' breaks ties, so the order is repeatable between runs.
            sSQL &= "ORDER BY dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence, dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
        ElseIf ShippingProductGroupingMode = JalriNo.Enums.ShippingProductGroupingMode.ByCarrier Then
            ' The carrier columns lead the SELECT; ShortName is aliased to Carrier, and the ORDER
            ' BY below refers to that alias.
            sSQL = "SELECT dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName AS Carrier, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence "
            sSQL &= ", dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
            sSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            sSQL &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId  INNER JOIN "
            ' These joins to tblOrderLines and tblStoreOrders appear only in this branch of the
            ' picking-list query. Because they are inner joins, a pick line whose order line or
            ' store order (matched on both OrderId and the pick line's CustomerId as StoreId) is
            ' missing drops out of the carrier view but still appears in the ungrouped view.
            sSQL &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            sSQL &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            ' The carrier comes from the pick line's own CarrierId. Lines whose CarrierId has no
            ' row in tblCarriers are excluded by the inner join.
            sSQL &= "dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId "
            sSQL &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            ' CarrierId, ShippingPickOrderMode and ShortName are added as group keys, so identical
            ' products picked for two carriers stay in separate rows.
            sSQL &= "GROUP BY dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShortName, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL &= "dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') "
            sSQL &= ", dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
            ' Sorting puts ShippingPickOrderMode before the carrier name. Carriers are therefore
            ' clustered by that mode first and then alphabetically by the Carrier alias. This is
            ' the reverse of the label query's carrier branch.
            sSQL &= "ORDER BY dbo.tblCarriers.ShippingPickOrderMode, Carrier, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence, dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
        ElseIf ShippingProductGroupingMode = JalriNo.Enums.ShippingProductGroupingMode.Customer Then
            ' The customer view takes CustomerId straight from the pick line and joins no customer
            ' table, so only the id is returned and no pick line is lost for lack of customer
            ' data.
            sSQL = "SELECT dbo.tblShippingPickOrderLines.CustomerId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence "
            sSQL &= ", dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
            sSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            sSQL &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId "
            sSQL &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            ' CustomerId is a leading group key, so the same product picked for two customers
            ' yields one row per customer.
            sSQL &= "GROUP BY dbo.tblShippingPickOrderLines.CustomerId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL &= "dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') "
            sSQL &= ", dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
            ' Rows are ordered by customer id first, so each customer's picks come out as a
            ' contiguous block sorted by AWB and sequence.
            sSQL &= "ORDER BY dbo.tblShippingPickOrderLines.CustomerId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence, dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineBoxesPickedId "
        End If
        ' The picking list passes 900 as the second argument to the inherited GetDataTable; the
        ' label query below calls it with the SQL text only.
        Return GetDataTable(sSQL, 900)
    End Function

    ''' <summary>
    ''' Returns label data for one pick order. It covers the same picked products as the picking
    ''' list, plus due date, invoice, unit price, customer address, store order PO number, and box
    ''' weight and pack type for the pick order's carrier group. Picked-box records are not kept
    ''' apart, so boxes merge whenever every label field matches.
    ''' </summary>
    Public Function GetShippingPickOrderLabels_Old(ShippingPickOrderId As Integer, ShippingProductGroupingMode As JalriNo.Enums.ShippingProductGroupingMode) As DataTable
        Dim sSQL As String
        ' All three label branches share the same customer, state, country, order and box-weight
        ' joins. Only the carrier columns and the sort and group keys differ, so a change to a
        ' label field usually has to be made in all three.
        If ShippingProductGroupingMode = JalriNo.Enums.ShippingProductGroupingMode.None Then
            sSQL = "SELECT dbo.tblOrders.DueDate, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence, "
            ' ISNULL turns missing address, city, zip, email, phone and PO number into ''. State
            ' code, country name and country code are returned as stored, because inner joins
            ' already require matching rows.
            sSQL &= "dbo.tblCustomers.Name AS CustomerName, ISNULL(dbo.tblCustomers.Address, '') AS CustomerAddress, ISNULL(dbo.tblCustomers.City, '') AS CustomerCityName, "
            sSQL &= "dbo.tblStates.Code AS CustomerStateCode, dbo.tblCountries.Name AS CustomerCountryName, dbo.tblCountries.Code AS CustomerCountryCode, "
            sSQL &= "ISNULL(dbo.tblCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.tblCustomers.ContactEmail, '') AS CustomerEmail, ISNULL(dbo.tblStoreOrders.PONumber, '') AS PONumber, "
            sSQL &= "ISNULL(dbo.tblCustomers.Phone, '') AS CustomerPhone, dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            ' The picked-box id is not selected or grouped here. For example, two picked-box
            ' records of 2 and 3 boxes that share every label field collapse into one row with
            ' Boxes 5.
            sSQL &= "dbo.tblStoreOrders.StoreOrderId "
            sSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            sSQL &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId INNER JOIN "
            ' Customer, state and country are inner joins, so a customer whose StateId matches no
            ' state, or whose state has no matching country, produces no labels at all.
            sSQL &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
            sSQL &= "dbo.tblStates ON dbo.tblCustomers.StateId = dbo.tblStates.StateId INNER JOIN "
            sSQL &= "dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN "
            ' The order line links the pick line to both the store order (for PONumber and
            ' StoreOrderId) and tblOrders (for DueDate). A pick line without a matching order line
            ' yields no label.
            sSQL &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            sSQL &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND "
            sSQL &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId INNER JOIN "
            ' Box weight and pack type are looked up by the pick order's CarrierGroupId and the
            ' box size. RTRIM on both sides means trailing blanks do not block a match, so 'QB  '
            ' matches 'QB'. A box size with no entry for that carrier group removes those boxes
            ' from the labels, because this is an inner join.
            sSQL &= "dbo.tblCarrierGroupsAndBoxWeights ON dbo.tblShippingPickOrders.CarrierGroupId = dbo.tblCarrierGroupsAndBoxWeights.CarrierGroupId AND RTRIM(dbo.tblInvoicedPOLines.BoxSize) = RTRIM(dbo.tblCarrierGroupsAndBoxWeights.BoxCode) INNER JOIN "
            sSQL &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId "
            sSQL &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            ' DueDate and InvoiceId are group keys, so the same product shipped under two invoices
            ' or due dates yields separate label rows.
            sSQL &= "GROUP BY dbo.tblOrders.DueDate, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, ''), dbo.tblCustomers.Name, "
            sSQL &= "ISNULL(dbo.tblCustomers.Address, ''), ISNULL(dbo.tblCustomers.City, ''), dbo.tblStates.Code, dbo.tblCountries.Name, dbo.tblCountries.Code, "
            sSQL &= "ISNULL(dbo.tblCustomers.ZipCode, ''), ISNULL(dbo.tblCustomers.ContactEmail, ''), ISNULL(dbo.tblStoreOrders.PONumber, ''), ISNULL(dbo.tblCustomers.Phone, ''), dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            sSQL &= "dbo.tblStoreOrders.StoreOrderId "
            ' Sorts only by AWB and StartSequence. Rows that tie on both, for example the same
            ' product for two customers, have no guaranteed order between them.
            sSQL &= "ORDER BY dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence"
        ElseIf ShippingProductGroupingMode = JalriNo.Enums.ShippingProductGroupingMode.ByCarrier Then
            ' The carrier branch adds CarrierId, ShippingPickOrderMode and the Carrier alias to
            ' the label columns. These come from the pick line's CarrierId, while the box weight
            ' still comes from the pick order's CarrierGroupId.
            sSQL = "SELECT dbo.tblOrders.DueDate, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName AS Carrier, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence, "
            sSQL &= "dbo.tblCustomers.Name AS CustomerName, ISNULL(dbo.tblCustomers.Address, '') AS CustomerAddress, ISNULL(dbo.tblCustomers.City, '') AS CustomerCityName, "
            sSQL &= "dbo.tblStates.Code AS CustomerStateCode, dbo.tblCountries.Name AS CustomerCountryName, dbo.tblCountries.Code AS CustomerCountryCode, "
            sSQL &= "ISNULL(dbo.tblCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.tblCustomers.ContactEmail, '') AS CustomerEmail, ISNULL(dbo.tblStoreOrders.PONumber, '') AS PONumber, "
            sSQL &= "ISNULL(dbo.tblCustomers.Phone, '') AS CustomerPhone, dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            sSQL &= "dbo.tblStoreOrders.StoreOrderId "
            sSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            sSQL &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId INNER JOIN "
            sSQL &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
            sSQL &= "dbo.tblStates ON dbo.tblCustomers.StateId = dbo.tblStates.StateId INNER JOIN "
            sSQL &= "dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN "
            sSQL &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            ' The store order must match on OrderId and on the pick line's CustomerId as StoreId,
            ' which ties the PO number to the customer being labelled.
            sSQL &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId AND "
            sSQL &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId INNER JOIN "
            ' Lines whose CarrierId has no tblCarriers row drop out of this branch only; the other
            ' two branches do not join tblCarriers.
            sSQL &= "dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId INNER JOIN "
            sSQL &= "dbo.tblCarrierGroupsAndBoxWeights ON dbo.tblShippingPickOrders.CarrierGroupId = dbo.tblCarrierGroupsAndBoxWeights.CarrierGroupId AND RTRIM(dbo.tblInvoicedPOLines.BoxSize) = RTRIM(dbo.tblCarrierGroupsAndBoxWeights.BoxCode) INNER JOIN "
            sSQL &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId "
            sSQL &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            sSQL &= "GROUP BY dbo.tblOrders.DueDate, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, ''), dbo.tblCustomers.Name, "
            sSQL &= "ISNULL(dbo.tblCustomers.Address, ''), ISNULL(dbo.tblCustomers.City, ''), dbo.tblStates.Code, dbo.tblCountries.Name, dbo.tblCountries.Code, "
            sSQL &= "ISNULL(dbo.tblCustomers.ZipCode, ''), ISNULL(dbo.tblCustomers.ContactEmail, ''), ISNULL(dbo.tblStoreOrders.PONumber, ''), ISNULL(dbo.tblCustomers.Phone, ''), dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            sSQL &= "dbo.tblStoreOrders.StoreOrderId "
            ' Sorts by the Carrier alias first and ShippingPickOrderMode second, the opposite of
            ' the picking list's carrier branch. Labels are therefore grouped alphabetically by
            ' carrier even when carriers share a mode.
            sSQL &= "ORDER BY Carrier, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence"
        ElseIf ShippingProductGroupingMode = JalriNo.Enums.ShippingProductGroupingMode.Customer Then
            ' The customer branch selects the same columns as the ungrouped branch. CustomerId
            ' appears only in the GROUP BY and ORDER BY, not in the result.
            sSQL = "SELECT dbo.tblOrders.DueDate, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sSQL &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence, "
            sSQL &= "dbo.tblCustomers.Name AS CustomerName, ISNULL(dbo.tblCustomers.Address, '') AS CustomerAddress, ISNULL(dbo.tblCustomers.City, '') AS CustomerCityName, "
            sSQL &= "dbo.tblStates.Code AS CustomerStateCode, dbo.tblCountries.Name AS CustomerCountryName, dbo.tblCountries.Code AS CustomerCountryCode, "
            sSQL &= "ISNULL(dbo.tblCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.tblCustomers.ContactEmail, '') AS CustomerEmail, ISNULL(dbo.tblStoreOrders.PONumber, '') AS PONumber, "
            sSQL &= "ISNULL(dbo.tblCustomers.Phone, '') AS CustomerPhone, dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            sSQL &= "dbo.tblStoreOrders.StoreOrderId "
            sSQL &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sSQL &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            sSQL &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sSQL &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId INNER JOIN "
            sSQL &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
            sSQL &= "dbo.tblStates ON dbo.tblCustomers.StateId = dbo.tblStates.StateId INNER JOIN "
            sSQL &= "dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN "
            sSQL &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            sSQL &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND "
            sSQL &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            sSQL &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId INNER JOIN "
            sSQL &= "dbo.tblCarrierGroupsAndBoxWeights ON dbo.tblShippingPickOrders.CarrierGroupId = dbo.tblCarrierGroupsAndBoxWeights.CarrierGroupId AND RTRIM(dbo.tblInvoicedPOLines.BoxSize) = RTRIM(dbo.tblCarrierGroupsAndBoxWeights.BoxCode) INNER JOIN "
            sSQL &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId "
            sSQL &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            sSQL &= "GROUP BY dbo.tblOrders.DueDate, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sSQL &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sSQL &= "dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, ''), dbo.tblCustomers.Name, "
            sSQL &= "ISNULL(dbo.tblCustomers.Address, ''), ISNULL(dbo.tblCustomers.City, ''), dbo.tblStates.Code, dbo.tblCountries.Name, dbo.tblCountries.Code, "
            sSQL &= "ISNULL(dbo.tblCustomers.ZipCode, ''), ISNULL(dbo.tblCustomers.ContactEmail, ''), ISNULL(dbo.tblStoreOrders.PONumber, ''), ISNULL(dbo.tblCustomers.Phone, ''), dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType, "
            ' CustomerId is added to the group keys so that the ORDER BY below may use it. Without
            ' it here, SQL Server would reject the sort on a column that is neither grouped nor
            ' aggregated. It also keeps apart two customers whose name and address fields happen
            ' to match.
            sSQL &= "dbo.tblStoreOrders.StoreOrderId, dbo.tblShippingPickOrderLines.CustomerId "
            ' Customer id leads the sort, so each customer's labels are contiguous even though the
            ' id itself is not among the returned columns.
            sSQL &= "ORDER BY dbo.tblShippingPickOrderLines.CustomerId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence"
        End If
        ' Passes only the SQL text to GetDataTable, unlike the picking list, which also passes
        ' 900.
        Return GetDataTable(sSQL)
    End Function


End Class
