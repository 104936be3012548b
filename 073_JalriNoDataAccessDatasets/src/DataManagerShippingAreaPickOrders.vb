' Builds SQL text for shipping pick-order labels and cooler box scanning, runs it through the
' inherited GetDataTable, and returns the rows as DataTables. Every value in these queries is
' joined into the SQL text instead of being sent as a parameter: integers through ToString, and
' strings through FormatSQLString or doubled quotes. Where a ShippingProductGroupingMode is
' passed, it picks between a box-size/SKU shape and a by-carrier shape of the same query.
' GetNextShippingLabelSequenceNumber and SaveShippingLabelSequenceNumber both work on
' tblCarrierGroups.ShippingLabelSequenceNumber for one CarrierGroupId, and the save runs its
' UPDATE in its own connection and transaction.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports JalriNo.General
Imports JalriNo.General.DataAccess
Imports JalriNo.General.Notifications
Imports JalriNo.Tools.Utilities

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Shipping Pick Order Labels Tied Boxes"
    ''' <summary>
    ''' Returns one row per distinct label content for a single box run, meaning one package
    ''' delivery plus the inventory, AWB, start and end sequence and char sequence that identify it.
    ''' Box counts are summed over the rows that share every other selected column. Each string
    ''' filter compares against RTRIM of the column, so trailing spaces stored in the view do not
    ''' stop a match. The caller's values are not right-trimmed, though, so a value with trailing
    ''' spaces finds nothing.
    ''' </summary>
    Public Function GetShippingPickOrderLabelsBoxesTied(ByVal PackageDeliveryId As Integer, InventoryAtSale As String, AWB As String, StartSequence As String, EndSequence As String, CharSequence As String) As DataTable
        Dim sqlQuery As String

        sqlQuery = "  SELECT dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.BoxSize, SUM(dbo.qryPackageDeliveryLines.Boxes) AS Boxes, "
        sqlQuery &= " SUM(dbo.qryPackageDeliveryLines.FullBoxes) AS FullBoxes, dbo.qryPackageDeliveryLines.InventoryAtSale, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, ISNULL(dbo.qryPackageDeliveryLines.CharSequence, '') AS CharSequence, "
        sqlQuery &= " dbo.qryCustomers.Name AS CustomerName, ISNULL(dbo.qryCustomers.Address, '') AS CustomerAddress, "
        sqlQuery &= " ISNULL(dbo.qryCustomers.City, '') AS CustomerCityName, dbo.qryCustomers.StateCode AS CustomerStateCode, "
        sqlQuery &= " dbo.qryCustomers.Country AS CustomerCountryName, dbo.qryCustomers.CountryCode AS CustomerCountryCode, "
        sqlQuery &= " ISNULL(dbo.qryCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.qryCustomers.ContactEmail, '') AS CustomerEmail, "
        sqlQuery &= " ISNULL(dbo.qryPackageDeliveryLines.PONumber, '') AS PONumber, ISNULL(dbo.qryCustomers.Phone, '') AS CustomerPhone, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.CarrierBoxCode, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.StoreOrderId, dbo.qryPackageDeliveryLines.CarrierGroupId, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.GroupingProductMode, dbo.qryPackageDeliveryLines.CustomerId, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.BoxesInPackage "
        sqlQuery &= " FROM qryPackageDeliveryLines INNER JOIN qryCustomers "
        sqlQuery &= " ON qryPackageDeliveryLines.CustomerId = qryCustomers.CustomerId "
        ' PackageDeliveryId is an Integer, so ToString can only add digits and a sign to the SQL
        ' text.
        sqlQuery &= " WHERE dbo.qryPackageDeliveryLines.PackageDeliveryId = " & PackageDeliveryId.ToString
        sqlQuery &= " AND RTRIM(dbo.qryPackageDeliveryLines.InventoryAtSale) = " & FormatSQLString(InventoryAtSale)
        sqlQuery &= " AND RTRIM(dbo.qryPackageDeliveryLines.AWB) = " & FormatSQLString(AWB)
        sqlQuery &= " AND RTRIM(dbo.qryPackageDeliveryLines.StartSequence) = " & FormatSQLString(StartSequence)
        sqlQuery &= " AND RTRIM(dbo.qryPackageDeliveryLines.EndSequence) = " & FormatSQLString(EndSequence)
        ' CharSequence must not be Nothing, or Trim throws. A blank value matches rows
        ' whose CharSequence is NULL or blank. Quotes are doubled so the value stays one SQL
        ' literal.
        sqlQuery &= " AND RTRIM(ISNULL(dbo.qryPackageDeliveryLines.CharSequence,'')) = '" & CharSequence.Trim.Replace("'", "''") & "'"
        ' GROUP BY repeats each ISNULL expression exactly as the SELECT list writes it. The
        ' grouping keys have to be these expressions and not their aliases. If a column is added
        ' to the SELECT here, it must also be added to this list, or the query fails.
        sqlQuery &= " GROUP BY dbo.qryPackageDeliveryLines.DeliveryDate, dbo.qryPackageDeliveryLines.InvoiceId, dbo.qryPackageDeliveryLines.AWB, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.Grower, dbo.qryPackageDeliveryLines.Flower, dbo.qryPackageDeliveryLines.Color, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.BoxSize, dbo.qryPackageDeliveryLines.InventoryAtSale, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.SlotName, dbo.qryPackageDeliveryLines.UnitsPerBox, dbo.qryPackageDeliveryLines.UnitPrice, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.StartSequence, dbo.qryPackageDeliveryLines.EndSequence, "
        sqlQuery &= " ISNULL(dbo.qryPackageDeliveryLines.CharSequence, ''), dbo.qryCustomers.Name, ISNULL(dbo.qryCustomers.Address, ''), "
        sqlQuery &= " ISNULL(dbo.qryCustomers.City, ''), dbo.qryCustomers.StateCode, "
        sqlQuery &= " dbo.qryCustomers.Country, dbo.qryCustomers.CountryCode, ISNULL(dbo.qryCustomers.ZipCode, ''), "
        sqlQuery &= " ISNULL(dbo.qryCustomers.ContactEmail, ''), ISNULL(dbo.qryPackageDeliveryLines.PONumber, ''), "
        sqlQuery &= " ISNULL(dbo.qryCustomers.Phone, ''), dbo.qryPackageDeliveryLines.PackageDeliveryId, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.CarrierBoxCode, dbo.qryPackageDeliveryLines.StoreOrderId, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.CarrierGroupId, dbo.qryPackageDeliveryLines.GroupingProductMode, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.CustomerId, dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.OrderLineId, "
        sqlQuery &= " dbo.qryPackageDeliveryLines.BoxesInPackage "
        ' A group whose Boxes add up to zero or less is left out. For example, lines of +2 and -2
        ' boxes for the same content net to 0, so no label row comes back for them.
        sqlQuery &= " HAVING SUM(dbo.qryPackageDeliveryLines.Boxes) > 0 "
        ' The rows come back in work-order, AWB, start-sequence order. Labels built from this
        ' table keep that order.
        sqlQuery &= " ORDER BY dbo.qryPackageDeliveryLines.PackageDeliveryId, dbo.qryPackageDeliveryLines.WorkOrderNumber, dbo.qryPackageDeliveryLines.AWB, dbo.qryPackageDeliveryLines.StartSequence ASC "
        Return GetDataTable(sqlQuery, 900)
    End Function
    ''' <summary>
    ''' Builds label rows for a whole pick order from the boxes actually picked, in
    ''' tblShippingPickOrderLinesBoxesPicked, and sums Boxes and FullBoxes per invoiced line
    ''' description. Every join is INNER. A picked line is therefore dropped when its customer has
    ''' no state or country row, when its order line has no store order for the same customer, or
    ''' when its carrier group has no box-weight row whose BoxCode matches the line's BoxSize.
    ''' </summary>
    Public Function GetShippingPickOrderIxrovelLabels(ByVal ShippingPickOrderId As Integer, ByVal ShippingProductGroupingMode As ShippingProductGroupingMode) As DataTable
        Dim sqlQuery As String
        ' BoxSize and SkuProduct share one query and one ordering. Only ByCarrier adds carrier
        ' columns and sorts by carrier first.
        If (ShippingProductGroupingMode = ShippingProductGroupingMode.BoxSize Or ShippingProductGroupingMode = ShippingProductGroupingMode.SkuProduct) Then
            sqlQuery = "SELECT dbo.tblOrders.OrderId, dbo.tblOrders.DueDate, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sqlQuery &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sqlQuery &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sqlQuery &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence, "
            sqlQuery &= "dbo.tblCustomers.Name AS CustomerName, ISNULL(dbo.tblCustomers.Address, '') AS CustomerAddress, ISNULL(dbo.tblCustomers.City, '') AS CustomerCityName, "
            sqlQuery &= "dbo.tblStates.Code AS CustomerStateCode, dbo.tblCountries.Name AS CustomerCountryName, dbo.tblCountries.Code AS CustomerCountryCode, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.tblCustomers.ContactEmail, '') AS CustomerEmail, ISNULL(dbo.tblStoreOrders.PONumber, '') AS PONumber, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.Phone, '') AS CustomerPhone, dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType "
            sqlQuery &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sqlQuery &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sqlQuery &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            ' Picked boxes link to invoiced lines by the pair InvoiceId and LineId. InvoiceId
            ' alone would pair each picked row with every line of the invoice and inflate the
            ' sums.
            sqlQuery &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sqlQuery &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId INNER JOIN "
            sqlQuery &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
            sqlQuery &= "dbo.tblStates ON dbo.tblCustomers.StateId = dbo.tblStates.StateId INNER JOIN "
            sqlQuery &= "dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN "
            sqlQuery &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            sqlQuery &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND "
            sqlQuery &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            sqlQuery &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId INNER JOIN "
            ' BoxWeight and PackType come from the carrier group of the pick-order header, matched
            ' on the trimmed box size. A box size of "QB " therefore matches a BoxCode of "QB".
            sqlQuery &= "dbo.tblCarrierGroupsAndBoxWeights ON dbo.tblShippingPickOrders.CarrierGroupId = dbo.tblCarrierGroupsAndBoxWeights.CarrierGroupId AND RTRIM(dbo.tblInvoicedPOLines.BoxSize) = RTRIM(dbo.tblCarrierGroupsAndBoxWeights.BoxCode) INNER JOIN "
            sqlQuery &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId "
            ' This is the only filter. The label set covers every line of the pick order, not one
            ' work order.
            sqlQuery &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            sqlQuery &= "GROUP BY dbo.tblOrders.OrderId, dbo.tblOrders.DueDate, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sqlQuery &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sqlQuery &= "dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, ''), dbo.tblCustomers.Name, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.Address, ''), ISNULL(dbo.tblCustomers.City, ''), dbo.tblStates.Code, dbo.tblCountries.Name, dbo.tblCountries.Code, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.ZipCode, ''), ISNULL(dbo.tblCustomers.ContactEmail, ''), ISNULL(dbo.tblStoreOrders.PONumber, ''), ISNULL(dbo.tblCustomers.Phone, ''), dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType "
            ' The AWB and StartSequence columns are returned and sorted as the database stores
            ' them. Ties between rows with equal values keep no defined order.
            sqlQuery &= "ORDER BY dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence"
        ElseIf (ShippingProductGroupingMode = ShippingProductGroupingMode.ByCarrier) Then
            ' This has the same columns as the box-size shape, with the order's carrier added:
            ' CarrierId, its ShippingPickOrderMode, and ShortName returned as Carrier. These
            ' columns are also added to GROUP BY, so the same product shipped by two carriers
            ' gives two rows.
            sqlQuery = "SELECT dbo.tblOrders.OrderId, dbo.tblOrders.DueDate, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName AS Carrier, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sqlQuery &= "dbo.tblInvoicedPOLines.BoxSize, SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes) AS Boxes, "
            sqlQuery &= "SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes) AS FullBoxes, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, "
            sqlQuery &= "dbo.tblInvoicedPOLines.UnitsPerBox, dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, '') AS CharSequence, "
            sqlQuery &= "dbo.tblCustomers.Name AS CustomerName, ISNULL(dbo.tblCustomers.Address, '') AS CustomerAddress, ISNULL(dbo.tblCustomers.City, '') AS CustomerCityName, "
            sqlQuery &= "dbo.tblStates.Code AS CustomerStateCode, dbo.tblCountries.Name AS CustomerCountryName, dbo.tblCountries.Code AS CustomerCountryCode, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.ZipCode, '') AS CustomerZipCode, ISNULL(dbo.tblCustomers.ContactEmail, '') AS CustomerEmail, ISNULL(dbo.tblStoreOrders.PONumber, '') AS PONumber, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.Phone, '') AS CustomerPhone, dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType "
            sqlQuery &= "FROM dbo.tblShippingPickOrderLines INNER JOIN "
            sqlQuery &= "dbo.tblShippingPickOrderLinesBoxesPicked ON "
            sqlQuery &= "dbo.tblShippingPickOrderLines.ShippingPickOrderLineId = dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId INNER JOIN "
            sqlQuery &= "dbo.tblInvoicedPOLines ON dbo.tblShippingPickOrderLinesBoxesPicked.InvoiceId = dbo.tblInvoicedPOLines.InvoiceId AND "
            sqlQuery &= "dbo.tblShippingPickOrderLinesBoxesPicked.LineId = dbo.tblInvoicedPOLines.LineId INNER JOIN "
            sqlQuery &= "dbo.tblCustomers ON dbo.tblShippingPickOrderLines.CustomerId = dbo.tblCustomers.CustomerId INNER JOIN "
            sqlQuery &= "dbo.tblStates ON dbo.tblCustomers.StateId = dbo.tblStates.StateId INNER JOIN "
            sqlQuery &= "dbo.tblCountries ON dbo.tblStates.CountryId = dbo.tblCountries.CountryId INNER JOIN "
            sqlQuery &= "dbo.tblOrderLines ON dbo.tblShippingPickOrderLines.OrderLineId = dbo.tblOrderLines.LineId INNER JOIN "
            sqlQuery &= "dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId AND dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId AND "
            sqlQuery &= "dbo.tblShippingPickOrderLines.CustomerId = dbo.tblStoreOrders.StoreId INNER JOIN "
            sqlQuery &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId INNER JOIN "
            ' The carrier is taken from the pick-order line, not the header. Different lines of
            ' one pick order can therefore fall under different carriers.
            sqlQuery &= "dbo.tblCarriers ON dbo.tblShippingPickOrderLines.CarrierId = dbo.tblCarriers.CarrierId INNER JOIN "
            sqlQuery &= "dbo.tblCarrierGroupsAndBoxWeights ON dbo.tblShippingPickOrders.CarrierGroupId = dbo.tblCarrierGroupsAndBoxWeights.CarrierGroupId AND RTRIM(dbo.tblInvoicedPOLines.BoxSize) = RTRIM(dbo.tblCarrierGroupsAndBoxWeights.BoxCode) INNER JOIN "
            sqlQuery &= "dbo.tblOrders ON dbo.tblOrderLines.OrderId = dbo.tblOrders.OrderId "
            sqlQuery &= "WHERE dbo.tblShippingPickOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString & " "
            sqlQuery &= "GROUP BY dbo.tblOrders.OrderId, dbo.tblOrders.DueDate, dbo.tblCarriers.CarrierId, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblCarriers.ShortName, dbo.tblInvoicedPOLines.InvoiceId, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.Grower, dbo.tblInvoicedPOLines.Flower, dbo.tblInvoicedPOLines.Color, "
            sqlQuery &= "dbo.tblInvoicedPOLines.BoxSize, dbo.tblInvoicedPOLines.InventoryAtSale, dbo.tblInvoicedPOLines.SlotName, dbo.tblInvoicedPOLines.UnitsPerBox, "
            sqlQuery &= "dbo.tblInvoicedPOLines.UnitPrice, dbo.tblInvoicedPOLines.StartSequence, dbo.tblInvoicedPOLines.EndSequence, ISNULL(dbo.tblInvoicedPOLines.CharSequence, ''), dbo.tblCustomers.Name, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.Address, ''), ISNULL(dbo.tblCustomers.City, ''), dbo.tblStates.Code, dbo.tblCountries.Name, dbo.tblCountries.Code, "
            sqlQuery &= "ISNULL(dbo.tblCustomers.ZipCode, ''), ISNULL(dbo.tblCustomers.ContactEmail, ''), ISNULL(dbo.tblStoreOrders.PONumber, ''), ISNULL(dbo.tblCustomers.Phone, ''), dbo.tblCarrierGroupsAndBoxWeights.BoxWeight, dbo.tblCarrierGroupsAndBoxWeights.PackType "
            ' Carrier here is the ShortName alias from the SELECT list. ORDER BY may use SELECT
            ' aliases, unlike GROUP BY above.
            sqlQuery &= "ORDER BY Carrier, dbo.tblCarriers.ShippingPickOrderMode, dbo.tblInvoicedPOLines.AWB, dbo.tblInvoicedPOLines.StartSequence"
        End If
        Return GetDataTable(sqlQuery)
    End Function
#End Region
#Region "Save Label Number"
    ''' <summary>
    ''' Passes the carrier group's table, counter column, key column and key value to the inherited
    ''' GetNextID, and returns that call's Integer unchanged. CarrierGroupId is ByRef but is only
    ''' read here.
    ''' </summary>
    Public Function GetNextShippingLabelSequenceNumber(ByRef CarrierGroupId As Integer) As Integer
        Return GetNextID("tblCarrierGroups", "ShippingLabelSequenceNumber", "CarrierGroupId", CarrierGroupId.ToString)
    End Function
    ''' <summary>
    ''' Writes ShippingLabelSequenceNumber for one carrier group and reports success as a Boolean,
    ''' not as an exception. A CarrierGroupId that matches no row updates nothing and still returns
    ''' True, because the affected-row count is never checked.
    ''' </summary>
    Public Function SaveShippingLabelSequenceNumber(ByRef CarrierGroupId As Integer, ShippingLabelSequenceNumber As Integer) As Boolean
        Dim newSqlConnection As SqlConnection = New SqlConnection(m_SqlConnectionString)
        Dim sqlTransaction As SqlTransaction
        Dim sqlCmd As SqlCommand = New SqlCommand
        Dim sqlQuery As String = ""
        Dim bolSuccess As Boolean = False

        ' Open is called before the Try. A connection failure is therefore thrown to the caller,
        ' not turned into False, and this connection is not disposed on that path.
        newSqlConnection.Open()

        sqlCmd.Connection = newSqlConnection
        ' The command must be given this transaction. SqlCommand refuses to run on a connection
        ' that has a pending local transaction unless its Transaction property is set.
        sqlTransaction = newSqlConnection.BeginTransaction()
        sqlCmd.CommandType = CommandType.Text
        sqlCmd.Transaction = sqlTransaction

        Try
            sqlQuery = "UPDATE tblCarrierGroups SET ShippingLabelSequenceNumber = " + ShippingLabelSequenceNumber.ToString + " "
            sqlQuery &= "WHERE CarrierGroupId = " + CarrierGroupId.ToString
            sqlCmd.CommandText = sqlQuery
            sqlCmd.ExecuteNonQuery()
            sqlTransaction.Commit()
            bolSuccess = True
        Catch ex As Exception
            sqlTransaction.Rollback()
            bolSuccess = False
        Finally
            newSqlConnection.Close()
            sqlTransaction.Dispose()
            sqlCmd.Dispose()
            newSqlConnection.Dispose()
        End Try
        Return bolSuccess

    End Function

#End Region
#Region "SCANNER BOX/PIECE"
    ''' <summary>
    ''' Returns every box in tblInvoicedPOLineBoxes whose AWB, AWB date parts and sequence range
    ''' match at least one cooler work-order line of the given pick order and work order. EXISTS
    ''' returns each box once, however many work-order lines share its identity.
    ''' </summary>
    Public Function GetPossibleFreeBoxes(ByVal ShippingPickOrderId As Integer, WorkOrderNumber As Integer) As DataTable
        Dim sqlQuery As String

        sqlQuery = " SELECT     PieceId, CoolerWorkOrderLineId, AWB, AWBYear, AWBMonth, AWBDay, StartSequence, EndSequence, CharSequence,  "
        ' Serial joins the identity parts with no separator. For example, AWB 12 and StartSequence
        ' 3 give the same text as AWB 1 and StartSequence 23 when the parts between them are
        ' equal, so Serial alone cannot always tell two boxes apart.
        sqlQuery &= "           CAST(AWB as varchar) + CAST(AWBYear as varchar) + CAST(AWBMonth as varchar) "
        sqlQuery &= "           + CAST(AWBDAY as varchar)+ CAST(StartSequence as varchar) "
        sqlQuery &= "           + CAST(EndSequence as varchar) + CAST(ISNULL(CharSequence,'') as varchar) AS Serial"
        sqlQuery &= " FROM      tblInvoicedPOLineBoxes "
        sqlQuery &= " WHERE      EXISTS (SELECT * FROM qryCoolerWorkOrderLines WHERE qryCoolerWorkOrderLines.AWB = tblInvoicedPOLineBoxes.AWB"
        sqlQuery &= "            AND qryCoolerWorkOrderLines.AWBYear = tblInvoicedPOLineBoxes.AWBYear"
        sqlQuery &= "            AND qryCoolerWorkOrderLines.AWBMonth = tblInvoicedPOLineBoxes.AWBMonth  "
        sqlQuery &= "            AND qryCoolerWorkOrderLines.AWBDay = tblInvoicedPOLineBoxes.AWBDay  "
        sqlQuery &= "            AND qryCoolerWorkOrderLines.StartSequence = tblInvoicedPOLineBoxes.StartSequence  "
        sqlQuery &= "            AND qryCoolerWorkOrderLines.EndSequence = tblInvoicedPOLineBoxes.EndSequence  "
        ' CharSequence is compared with ISNULL on both sides, so a NULL CharSequence matches
        ' a NULL or empty one.
        sqlQuery &= "            AND ISNULL(qryCoolerWorkOrderLines.CharSequence,'') = ISNULL(tblInvoicedPOLineBoxes.CharSequence,'')"
        ' The pick-order and work-order filters sit inside the EXISTS subquery. The outer table
        ' itself is not filtered by either id.
        sqlQuery &= "            AND qryCoolerWorkOrderLines.ShippingPickOrderId = " & ShippingPickOrderId.ToString
        sqlQuery &= "            AND qryCoolerWorkOrderLines.WorkOrderNumber = " & WorkOrderNumber.ToString & ")"
        Return GetDataTable(sqlQuery)
    End Function
    ''' <summary>
    ''' Returns the raw, ungrouped cooler work-order lines of one work order, including each line's
    ''' picked-box id and BoxesScanned count. No As clause is given, so callers receive the
    ''' DataTable typed as Object. sqlQuery starts as Nothing, and VB's &amp; treats Nothing as an
    ''' empty string, so the first &amp;= still yields the full text.
    ''' </summary>
    Public Function GetCoolerWorkOrderLines(ByVal ShippingPickOrderId As Integer, WorkOrderNumber As Integer)
        Dim sqlQuery As String
        sqlQuery &= " SELECT CoolerWorkOrderLineId, WorkOrderNumber, ShippingPickOrderId, ShippingPickOrderLineBoxesPickedId, "
        sqlQuery &= " Boxes, FullBoxes, BoxesScanned, AWB, AWBYear, AWBMonth, AWBDay, StartSequence, EndSequence, CharSequence "
        sqlQuery &= " FROM qryCoolerWorkOrderLines "
        sqlQuery &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
        sqlQuery &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Builds the scanning grid for a pick order. It sums Boxes, FullBoxes and BoxesScanned per
    ''' product and box run, then derives the pending counts from those sums. A WorkOrderNumber of
    ''' -1 returns every work order of the pick order, and any other value limits the rows to that
    ''' work order.
    ''' </summary>
    Public Function GetCoolerWorkOrderLinesForScanning(ByVal ShippingPickOrderId As Integer, WorkOrderNumber As Integer, ByVal ShippingProductGroupingMode As ShippingProductGroupingMode) As DataTable
        Dim sqlQuery As String
        If (ShippingProductGroupingMode = ShippingProductGroupingMode.BoxSize Or ShippingProductGroupingMode = ShippingProductGroupingMode.SkuProduct) Then
            ' PendingBoxes is SUM(Boxes) - SUM(BoxesScanned). For example, 4 boxes with 3 scanned
            ' give 1 pending.
            sqlQuery = " SELECT AWB, AWBYear, AWBMonth, AWBDAY, Grower, Flower, Color, BoxSize, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, PendingBoxes = SUM(Boxes) - SUM(BoxesScanned), SUM(BoxesScanned) AS BoxesScanned"
            ' Scanned full boxes are estimated by scaling the scanned count by the group's
            ' full-box ratio. With FullBoxes 4, Boxes 4 and BoxesScanned 3, FullBoxesScanned is
            ' (4/4)*3 = 3 and FullBoxesPending is 4 - 3 = 1. Every group returned has a positive
            ' SUM(Boxes), which is the divisor here.
            sqlQuery &= " ,FullBoxesScanned = (SUM(FullBoxes)/SUM(Boxes)) * SUM(BoxesScanned), FullBoxesPending = SUM(FullBoxes) - (SUM(FullBoxes)/SUM(Boxes)) * SUM(BoxesScanned) "
            ' Serial is the start and end sequence joined by a slash, plus the char sequence.
            ' StartSequence 3, EndSequence 5 and a NULL CharSequence give "3/5".
            sqlQuery &= " ,InventoryAtSale, StartSequence, EndSequence, ISNULL(CharSequence,'') AS CharSequence, CAST(StartSequence as varchar)+'/'+ CAST(EndSequence as varchar)+ "
            sqlQuery &= " CAST(ISNULL(CharSequence,'') as varchar) AS Serial, SlotName as ProductName, UnitsPerBox, DeliveryDate, CarrierGroupId, "
            sqlQuery &= " CAST(AWB AS varchar) + CAST(AWBYear AS varchar) + CAST(AWBMonth AS varchar) + CAST( AWBDAY AS varchar)+ CAST(StartSequence AS varchar) "
            sqlQuery &= " + CAST( EndSequence AS varchar) + CAST(ISNULL(CharSequence,'') AS varchar) AS SerialComplete, WorkOrderNumber, "
            sqlQuery &= " CAST(Grower AS Varchar) + '-' + CAST(Flower AS Varchar) + '-' + CAST(Color AS Varchar) AS Product, CarrierGroupName"
            sqlQuery &= " FROM qryCoolerWorkOrderLines"
            sqlQuery &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
            ' -1 is the only value that leaves the work order unfiltered. Any other number,
            ' including 0, is used as a real WorkOrderNumber.
            If WorkOrderNumber <> -1 Then
                sqlQuery &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
            End If
            ' CarrierGroupName and the product parts are grouping keys too. One box run therefore
            ' gives more than one row if the view shows it under different names.
            sqlQuery &= " GROUP BY BoxSize, AWB, StartSequence, EndSequence, ISNULL(CharSequence,''), SlotName, UnitsPerBox, DeliveryDate, "
            sqlQuery &= " AWBYear, AWBMonth, AWBDAY, InventoryAtSale, WorkOrderNumber, Grower, Flower, Color , CarrierGroupId, CarrierGroupName"
            sqlQuery &= " HAVING SUM(Boxes) > 0 "
            ' Serial is text, so it sorts by characters. "10/12" sorts before "3/5", so rows
            ' within one AWB do not follow numeric sequence order.
            sqlQuery &= " ORDER BY WorkOrderNumber, AWB, Serial ASC"
        ElseIf (ShippingProductGroupingMode = ShippingProductGroupingMode.ByCarrier) Then
            ' This has the same totals and derived counts as the box-size shape, with the
            ' carrier's ShippingPickOrderMode, name and id in front so that rows are split and
            ' sorted by carrier.
            sqlQuery = " SELECT ShippingPickOrderMode, Carrier, CarrierId, Grower, Flower, Color, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, PendingBoxes = SUM(Boxes) - SUM(BoxesScanned), SUM(BoxesScanned) AS BoxesScanned"
            sqlQuery &= " ,FullBoxesScanned = (SUM(FullBoxes)/SUM(Boxes)) * SUM(BoxesScanned), FullBoxesPending = SUM(FullBoxes) - (SUM(FullBoxes)/SUM(Boxes)) * SUM(BoxesScanned) "
            ' The ISNULL(CharSequence,'') column here has no alias. Unlike the box-size shape,
            ' this table has no column named CharSequence, so code that reads that column by name
            ' gets nothing from this shape.
            sqlQuery &= " ,BoxSize, AWB,StartSequence, EndSequence,ISNULL(CharSequence,''),CAST(StartSequence as varchar)+'/'+ CAST(EndSequence as varchar)+ "
            sqlQuery &= " CAST(ISNULL(CharSequence,'') as varchar) AS Serial, SlotName as ProductName, UnitsPerBox, DeliveryDate, CarrierGroupId"
            sqlQuery &= " ,CAST(AWB AS varchar) + CAST(AWBYear AS varchar) + CAST(AWBMonth AS varchar) + CAST( AWBDAY AS varchar)+ CAST(StartSequence AS varchar) "
            sqlQuery &= " + CAST( EndSequence AS varchar) + CAST(ISNULL(CharSequence,'') AS varchar) AS SerialComplete, InventoryAtSale,WorkOrderNumber, "
            sqlQuery &= "CAST(Grower AS Varchar) + '-' + CAST(Flower AS Varchar) + '-' + CAST(Color AS Varchar) AS Product, CarrierGroupName"
            sqlQuery &= " FROM qryCoolerWorkOrderLines"
            sqlQuery &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
            If WorkOrderNumber <> -1 Then
                sqlQuery &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
            End If
            ' The grouping keys match the box-size shape plus Carrier, CarrierId and
            ' ShippingPickOrderMode. The derived counts are therefore computed per carrier within
            ' each box run.
            sqlQuery &= " GROUP BY BoxSize,AWB, SlotName,UnitsPerBox, DeliveryDate, CarrierGroupId, InventoryAtSale,WorkOrderNumber, Carrier"
            sqlQuery &= " , CarrierId,   ShippingPickOrderMode, Grower, Flower, Color,AWBYear, AWBMonth, AWBDAY, StartSequence, EndSequence "
            sqlQuery &= " ,ISNULL(CharSequence,''), CarrierGroupName"
            sqlQuery &= " HAVING SUM(Boxes) > 0 "
            ' The sort runs by work order, then by the carrier's ShippingPickOrderMode and name,
            ' then by AWB and the text Serial. Rows of one carrier stay together inside each work
            ' order.
            sqlQuery &= " ORDER BY WorkOrderNumber, ShippingPickOrderMode, Carrier, AWB, Serial ASC"
        End If
        Return GetDataTable(sqlQuery)
    End Function
#End Region
End Class
