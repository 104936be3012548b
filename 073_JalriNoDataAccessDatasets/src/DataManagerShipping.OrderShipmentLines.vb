Imports System.Text.RegularExpressions
Imports JalriNo.Enums
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports GenCode128

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Shipping"

    ''' <summary>
    ''' Recuperar líneas de orden de trabajo del Cooler / Shipping
    ''' </summary>
    ''' <param name="ShippingPickOrderId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCoolerWorkOrderLines(ByVal ShippingPickOrderId As Integer, ByVal WorkOrderNumber As Integer, ByVal ShippingProductGroupingMode As ShippingProductGroupingMode) As DataTable
        'Definir la consulta sql
        Dim sql As String

        ' Only three grouping modes are handled; each one builds its own grouping and order.
        If ShippingProductGroupingMode = ShippingProductGroupingMode.MergeProductsByBoxWithPickOrderMergedBoxes Then 'Merge por Caja

            sql = " SELECT NULL AS PackageDeliveryId, AWB, AWBYear, AWBMonth, AWBDAY, Grower, Flower, Color, BoxSize, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, "
            ' Serial is Start/End followed by the char sequence, e.g. 3, 10 and 'A' give "3/10A".
            ' CharSequence goes through ISNULL so a missing one does not turn the whole string
            ' NULL.
            sql &= " InventoryAtSale, StartSequence, EndSequence, ISNULL(CharSequence,'') AS CharSequence, CAST(StartSequence as varchar)+'/'+ CAST(EndSequence as varchar)+ "
            sql &= " CAST(ISNULL(CharSequence,'') as varchar) AS Serial, SlotName as ProductName, UnitsPerBox, DeliveryDate, CarrierGroupId, "
            ' The parts are joined with no separator. For example, AWB 45, AWBYear 7, AWBMonth 3,
            ' AWBDAY 9, StartSequence 1, EndSequence 20 and no CharSequence give "45739120".
            sql &= " CAST(AWB AS varchar) + CAST(AWBYear AS varchar) + CAST(AWBMonth AS varchar) + CAST( AWBDAY AS varchar)+ CAST(StartSequence AS varchar) "
            sql &= " + CAST( EndSequence AS varchar) + CAST(ISNULL(CharSequence,'') AS varchar) AS SerialComplete, WorkOrderNumber, "
            sql &= " CAST(Grower AS Varchar) + '-' + CAST(Flower AS Varchar) + '-' + CAST(Color AS Varchar) AS Product, CarrierGroupName"
            sql &= " FROM qryCoolerWorkOrderLines"
            sql &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
            ' -1 means all work orders of the pick order.
            If WorkOrderNumber <> -1 Then
                sql &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
            End If
            ' Every column in the select that is not summed must appear here, including the
            ' ISNULL(CharSequence,'') expression written the same way.
            sql &= " GROUP BY BoxSize,AWB,StartSequence, EndSequence, ISNULL(CharSequence,''), SlotName, UnitsPerBox, DeliveryDate, "
            sql &= " AWBYear, AWBMonth, AWBDAY, InventoryAtSale, WorkOrderNumber, Grower, Flower, Color , CarrierGroupId, CarrierGroupName"
            ' Groups whose box total is zero or negative are dropped.
            sql &= " HAVING SUM(Boxes) > 0 "
            ' Serial is text, so it sorts as text: "10/12" comes before "9/12".
            sql &= " ORDER BY WorkOrderNumber, AWB, Serial ASC"

            GetCoolerWorkOrderLines = Me.GetDataTable(sql)

        ElseIf ShippingProductGroupingMode = ShippingProductGroupingMode.MergeByCarrier Then

            sql = " SELECT NULL AS PackageDeliveryId, ShippingPickOrderMode, Carrier, CarrierId, Grower, Flower, Color, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, "
            ' This expression has no alias, so the returned column gets a generated name instead
            ' of CharSequence.
            sql &= " BoxSize, AWB,StartSequence, EndSequence,ISNULL(CharSequence,''),CAST(StartSequence as varchar)+'/'+ CAST(EndSequence as varchar)+ "
            sql &= " CAST(ISNULL(CharSequence,'') as varchar) AS Serial, SlotName as ProductName, UnitsPerBox, DeliveryDate, CarrierGroupId"
            sql &= " ,CAST(AWB AS varchar) + CAST(AWBYear AS varchar) + CAST(AWBMonth AS varchar) + CAST( AWBDAY AS varchar)+ CAST(StartSequence AS varchar) "
            sql &= " + CAST( EndSequence AS varchar) + CAST(ISNULL(CharSequence,'') AS varchar) AS SerialComplete, InventoryAtSale,WorkOrderNumber, "
            sql &= "CAST(Grower AS Varchar) + '-' + CAST(Flower AS Varchar) + '-' + CAST(Color AS Varchar) AS Product, CarrierGroupName"
            sql &= " FROM qryCoolerWorkOrderLines"
            sql &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
            If WorkOrderNumber <> -1 Then
                sql &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
            End If
            ' The carrier mode also groups by carrier and pick-order mode, so the same box serial
            ' can show once per carrier.
            sql &= " GROUP BY BoxSize,AWB, SlotName,UnitsPerBox, DeliveryDate, CarrierGroupId, InventoryAtSale,WorkOrderNumber, Carrier"
            sql &= " , CarrierId,   ShippingPickOrderMode, Grower, Flower, Color,AWBYear, AWBMonth, AWBDAY, StartSequence, EndSequence "
            sql &= " ,ISNULL(CharSequence,''), CarrierGroupName"
            sql &= " HAVING SUM(Boxes) > 0 "
            sql &= " ORDER BY WorkOrderNumber, ShippingPickOrderMode, Carrier, AWB, Serial ASC"

            GetCoolerWorkOrderLines = Me.GetDataTable(sql)

        ElseIf ShippingProductGroupingMode = ShippingProductGroupingMode.MergeByBox_PerPackageDelivery Then  'Unificar por Caja (Box) por package delivery

            sql = " SELECT NULL As PackageDeliveryId, AWB, AWBYear, AWBMonth, AWBDAY, Grower, Flower, Color, BoxSize, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, "
            sql &= " InventoryAtSale, StartSequence, EndSequence, ISNULL(CharSequence,'') AS CharSequence, CAST(StartSequence as varchar)+'/'+ CAST(EndSequence as varchar)+ "
            sql &= " CAST(ISNULL(CharSequence,'') as varchar) AS Serial, SlotName as ProductName, UnitsPerBox, DeliveryDate, CarrierGroupId, "
            sql &= " CAST(AWB AS varchar) + CAST(AWBYear AS varchar) + CAST(AWBMonth AS varchar) + CAST( AWBDAY AS varchar)+ CAST(StartSequence AS varchar) "
            sql &= " + CAST( EndSequence AS varchar) + CAST(ISNULL(CharSequence,'') AS varchar) AS SerialComplete, WorkOrderNumber, "
            sql &= " CAST(Grower AS Varchar) + '-' + CAST(Flower AS Varchar) + '-' + CAST(Color AS Varchar) AS Product, CarrierGroupName"
            sql &= " FROM qryCoolerWorkOrderLines"
            sql &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
            ' This first set only takes lines stored with GroupingProductMode
            ' MergeProductsByBoxWithPickOrderMergedBoxes. The lines stored with
            ' MergeByBox_PerPackageDelivery come from qryPackageDeliveryLines in the next query.
            sql &= " AND GroupingProductMode = " & FormatSQLString(ShippingProductGroupingMode.MergeProductsByBoxWithPickOrderMergedBoxes)
            If WorkOrderNumber <> -1 Then
                sql &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
            End If
            sql &= " GROUP BY BoxSize,AWB,StartSequence, EndSequence, ISNULL(CharSequence,''), SlotName, UnitsPerBox, DeliveryDate, "
            sql &= " AWBYear, AWBMonth, AWBDAY, InventoryAtSale, WorkOrderNumber, Grower, Flower, Color , CarrierGroupId, CarrierGroupName"
            sql &= " HAVING SUM(Boxes) > 0 "
            sql &= " ORDER BY WorkOrderNumber, AWB, Serial ASC"

            'Ejecutando la consulta inicial
            Dim dtInitial As DataTable = Me.GetDataTable(sql)

            'CARGANDO LAS PACKAGE DELIVERY LINES
            sql = " SELECT PackageDeliveryId, AWB, AWBYear, AWBMonth, AWBDAY, Grower, Flower, Color, BoxSize, SUM(Boxes) AS Boxes, SUM(FullBoxes) AS FullBoxes, "
            sql &= " InventoryAtSale, StartSequence, EndSequence, ISNULL(CharSequence,'') AS CharSequence, CAST(StartSequence as varchar)+'/'+ CAST(EndSequence as varchar)+ "
            sql &= " CAST(ISNULL(CharSequence,'') as varchar) AS Serial, SlotName as ProductName, UnitsPerBox, DeliveryDate, CarrierGroupId, "
            sql &= " CAST(AWB AS varchar) + CAST(AWBYear AS varchar) + CAST(AWBMonth AS varchar) + CAST( AWBDAY AS varchar)+ CAST(StartSequence AS varchar) "
            sql &= " + CAST( EndSequence AS varchar) + CAST(ISNULL(CharSequence,'') AS varchar) AS SerialComplete, WorkOrderNumber, "
            sql &= " CAST(Grower AS Varchar) + '-' + CAST(Flower AS Varchar) + '-' + CAST(Color AS Varchar) AS Product, CarrierGroupName"
            sql &= " FROM qryPackageDeliveryLines "
            sql &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString
            sql &= " AND GroupingProductMode = " & FormatSQLString(ShippingProductGroupingMode.MergeByBox_PerPackageDelivery)
            If WorkOrderNumber <> -1 Then
                sql &= " AND WorkOrderNumber = " & WorkOrderNumber.ToString
            End If
            sql &= " GROUP BY PackageDeliveryId, BoxSize, AWB, StartSequence, EndSequence, ISNULL(CharSequence,''), SlotName, UnitsPerBox, DeliveryDate, "
            sql &= " AWBYear, AWBMonth, AWBDAY, InventoryAtSale, WorkOrderNumber, Grower, Flower, Color , CarrierGroupId, CarrierGroupName"
            sql &= " HAVING SUM(Boxes) > 0 "
            ' Rows are ordered by package delivery first, so each delivery's boxes stay together.
            sql &= " ORDER BY PackageDeliveryId, WorkOrderNumber, AWB, Serial ASC"

            'Ejecutando la consulta de los package delivery
            Dim dtPackageDelivery As DataTable = Me.GetDataTable(sql)
            ' The two selects return the same column names, so Merge lines them up by name. The
            ' first set carries PackageDeliveryId as NULL, which is how the pick-order rows are
            ' told apart from the package delivery rows.
            dtInitial.Merge(dtPackageDelivery, True)

            GetCoolerWorkOrderLines = dtInitial
        Else
            ' Any other grouping mode returns Nothing, so callers must check for it.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Recuperar números de orden que aparecen en la orden de pick de Shipping
    ''' </summary>
    ''' <param name="ShippingPickOrderId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkOrderNumbers(ByVal ShippingPickOrderId As Integer) As DataTable
        'Definir la consulta sql
        Dim sql As String

        ' Each work order number comes back once, in no set order.
        sql = " SELECT DISTINCT WorkOrderNumber FROM tblCoolerWorkOrderLines"
        sql &= " WHERE ShippingPickOrderId = " & ShippingPickOrderId.ToString

        GetWorkOrderNumbers = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Obtener inventario de producto final según una sola orden de compra
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFinalProductInventoryBoxesByStoreOrderId(ByVal CompanyId As Integer, ByVal StoreOrderId As Integer, ByVal MinBoxDueDate As Date) As DataTable
        Dim sql As String
        ' The StoreOrderId subquery must find at most one store order per OrderId and StoreId, or
        ' SQL Server raises an error.
        sql = " SELECT BoxId, OrderId , InvoiceId, Status, PalletId, ProductId, RecipeId, StoreId, OrderLineId, RTRIM(ProductName) AS ProductName,  IsCombo, Pack, PackUnit, RTRIM(BoxCode) AS BoxCode, "
        sql &= "      RTRIM(UPC) AS UPC, RTRIM(RetailPrice) AS RetailPrice, RTRIM(Slot) AS Slot, RTRIM(UPCName) AS UPCName, RTRIM(UPCBox) AS UPCBox, RTRIM(PullDateBox) AS PullDateBox, "
        sql &= "      RTRIM(RetailPriceBox) AS RetailPriceBox, StoreOrderId = (SELECT StoreOrderId FROM tblStoreOrders "
        sql &= "      WHERE OrderId = qryBoxesTracking.OrderId AND StoreId = qryBoxesTracking.StoreId) "
        sql &= " FROM qryBoxesTracking "
        sql &= " WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND DueDate >= '" + MinBoxDueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00' "
        ' Boxes are chosen by recipe, not by order. A box of the same company and recipe counts
        ' even if it belongs to another order.
        sql &= " AND RecipeId IN ( "
        sql &= "	    SELECT DISTINCT tblOrderLines.RecipeId "
        sql &= "      FROM tblOrderLinesAndCustomers INNER JOIN "
        sql &= " 	    tblOrderLines ON tblOrderLinesAndCustomers.LineId = tblOrderLines.LineId INNER JOIN "
        sql &= "	    tblStoreOrders ON tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId AND tblOrderLines.OrderId = tblStoreOrders.OrderId "
        sql &= "      WHERE tblStoreOrders.StoreOrderId = " & StoreOrderId.ToString
        sql &= ")"
        GetFinalProductInventoryBoxesByStoreOrderId = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Obtener inventario de producto final según una sola factura
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFinalProductInventoryBoxesByInvoiceId(ByVal CompanyId As Integer, ByVal InvoiceId As Integer, ByVal MinBoxDueDate As Date) As DataTable
        Dim sql As String
        sql = "SELECT BoxId, InvoiceId , Status, PalletId, AllowMixPallets, RecipeId, OrderLineId "
        sql &= " FROM qryBoxesTracking "
        sql &= " WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND DueDate >= '" + MinBoxDueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00' "
        ' Only boxes of the company on that invoice, due on or after the given date.
        sql &= " AND InvoiceId = " & InvoiceId.ToString
        GetFinalProductInventoryBoxesByInvoiceId = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Actualizar caja
    ''' </summary>
    ''' <param name="AWB"></param>
    ''' <param name="AWBYear"></param>
    ''' <param name="AWBMonth"></param>
    ''' <param name="AWBDay"></param>
    ''' <param name="StartSequence"></param>
    ''' <param name="EndSequence"></param>
    ''' <param name="CharSequence"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateInvoicedPOLineBoxes(ByVal AWB As String, ByVal AWBYear As String, ByVal AWBMonth As String, ByVal AWBDay As String,
                                             ByVal StartSequence As String, ByVal EndSequence As String, ByVal CharSequence As String, ByVal PieceId As String,
                                             ByVal CoolerWorkOrderLineId As Integer) As Boolean
#Region "Update InvoicedPOLine"

        'inicializar la conexion a la db
        Dim cnx As New SqlClient.SqlConnection(ConnectionString)

        'crear el comandos
        Dim cmd As New SqlClient.SqlCommand()

        'declarar transaction
        Dim tran As SqlClient.SqlTransaction

        'declarar valores
        Dim sql As String = ""

        'abrir la conexion a la base de datos
        cnx.Open()

        'Asociar los comandos a la transaction
        cmd.Connection = cnx

        'inicializar transaction
        tran = cnx.BeginTransaction()

        'Asociar los comandos a la transaction
        cmd.Transaction = tran

        'Definir la propiedad CommandType
        cmd.CommandType = CommandType.Text
        ' Both updates run in one transaction. Any exception rolls back both and returns False
        ' instead of throwing.
        Try

            'Definir la consulta sería
            sql = " UPDATE tblInvoicedPOLineBoxes SET "
            sql &= " CoolerWorkOrderLineId = " & CoolerWorkOrderLineId.ToString
            sql &= " , DateShipped = GetDate() "
            ' Quotes are doubled inside each value. Every part of the key must match exactly; if
            ' no box matches, zero rows change and the method still recounts and returns True.
            sql &= " WHERE AWB = '" & Replace(AWB, "'", "''") & "' AND AWBYear = '" & Replace(AWBYear, "'", "''") & "' AND AWBMonth = '" & Replace(AWBMonth, "'", "''") & "'"
            sql &= " AND AWBDAY = '" & Replace(AWBDay, "'", "''") & "' AND StartSequence= '" & Replace(StartSequence, "'", "''") & "' AND EndSequence = '" & Replace(EndSequence, "'", "''") & "'"
            sql &= " AND CharSequence = '" & Replace(CharSequence, "'", "''") & "'"
            sql &= " AND PieceId = '" & Replace(PieceId.ToString, "'", "''") & "'"

            'Asociar la consulta al comando
            cmd.CommandText = sql

            'Ejecutar.
            cmd.ExecuteNonQuery()

            'Actualizar la cantidad de cajas ya escaneadas
            sql = " UPDATE tblCoolerWorkOrderLines SET "
            sql &= "  BoxesScanned = "
            sql &= "  (SELECT IsNull(COUNT(*),0) FROM tblInvoicedPOLineBoxes "
            sql &= "   WHERE CoolerWorkOrderLineId = tblCoolerWorkOrderLines.CoolerWorkOrderLineId) "
            sql &= " WHERE CoolerWorkOrderLineId = " & CoolerWorkOrderLineId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'Confirmar la transaction
            tran.Commit()

            'Devolver resultado
            Return True

        Catch ex As Exception
            'Abortar la transaction
            tran.Rollback()
            'Devolver resultado
            Return False
        Finally
            'si hay conexion abierta
            If cnx.State = ConnectionState.Open Then
                'finalizar la conexion con la bd
                cnx.Close()
            End If

            'liberar la conexión
            cnx.Dispose()
            tran.Dispose()
            cmd.Dispose()

        End Try

#End Region
    End Function

    ''' <summary>
    ''' Takes boxes of any line of the order for that customer, whatever their status.
    ''' </summary>
    Public Function GetAvailableFinalInventoryBoxesToShip(ByVal CompanyId As Integer, ByVal OrderId As Integer, ByVal StoreId As Integer) As DataTable
        Dim sql As String
        sql = " SELECT BoxId, Status, PalletId " &
        " FROM tblFinalProductInventory " &
        " WHERE CompanyId = " & CompanyId.ToString &
        " AND CustomerId = " & StoreId.ToString &
        " AND LineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & ")"
        GetAvailableFinalInventoryBoxesToShip = Me.GetDataTable(sql)
    End Function

    Public Function GetAvailableFinalInventoryBoxesToShipByInvoiceId(ByVal CompanyId As Integer, ByVal InvoiceId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT BoxId,OrderId, InvoiceId , Status, PalletId, PONumber " &
        "FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString & " AND InvoiceId = " & InvoiceId.ToString
        GetAvailableFinalInventoryBoxesToShipByInvoiceId = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Carga el detalle de una orden de envío
    ''' </summary>
    ''' <param name="OrderShipmentId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOrderShipmentLines(OrderShipmentId As Integer, companyTypeId As Integer, AllowPartializationsOnShipments As Boolean, Optional SortBy As String = "OrderShipmentLineId", Optional SortMod As String = "ASC") As DataTable
        'Definir la consulta sql 
        Dim sql As String

        ' With company type 0 and partializations on, each shipment line repeats once per
        ' production planning row. Boxes then come from the planning row, and unplanned lines keep
        ' their own Boxes with Index 1 and planning line -1.
        If companyTypeId = CompanyType.Bouquetera AndAlso AllowPartializationsOnShipments Then
            sql = " SELECT  T1.* "
            sql &= ",CASE WHEN T2.OrderShipmentLineId IS NULL THEN T1.Boxes ELSE T2.Boxes END Boxes "
            sql &= ",ISNULL(T2.PlanningOrderLineId, -1) AS ProductionPlanningOrderLineId  "
            sql &= ",ISNULL(T2.[Index], 1) AS Partialization  "
            sql &= " FROM qryOrderShipmentLines T1 "
            sql &= " LEFT JOIN [dbo].[qryProductionPlanning] T2 ON T2.OrderShipmentLineId = T1.OrderShipmentLineId"
            sql &= " WHERE T1.OrderShipmentId = " & OrderShipmentId.ToString
            ' The T1. prefix is only written before the first column of SortBy.
            sql &= " ORDER BY T1." & FormatOrderBy(SortBy, SortMod)
        Else
            ' The extra columns give this branch the same column names as the other one, so
            ' callers can read either result.
            sql = " SELECT *,'' AS ProductionPlanningOrderLineId,'' AS Partialization, NULL AS Boxes1 FROM qryOrderShipmentLines " _
            & " WHERE OrderShipmentId = " & OrderShipmentId.ToString _
            & " ORDER BY " & FormatOrderBy(SortBy, SortMod)
        End If

        'Ejecutar la consulta.
        Return Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Carga el detalle de una orden de envío
    ''' </summary>
    ''' <param name="OrderShipmentFileId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJalreRiaOrderShipmentFileLines(ByVal OrderShipmentFileId As Integer) As DataTable
        'Definir la consulta sql
        Dim sql As String
        ' Lines with no boxes are left out.
        sql = " SELECT *  FROM qryJalreRiaOrderShipmentFiles " &
        " WHERE OrderShipmentFileId = " & OrderShipmentFileId.ToString &
        " AND ncajas > 0 " &
        " ORDER BY Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC"
        'Ejecutar la consulta.
        GetJalreRiaOrderShipmentFileLines = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Carga el detalle de una orden de envío con su archivo
    ''' </summary>
    ''' <param name="OrderShipmentId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOrderShipmentLinesAndShipmentFileLines(ByVal OrderShipmentId As Integer, ByVal SequenceNumber As Integer) As DataTable
        'Definir la consulta sql
        Dim sql As String
        sql = " SELECT *  FROM qryOrderShipmentFileLines " &
        " WHERE OrderShipmentId = " & OrderShipmentId.ToString &
        " AND SequenceNumber = " & SequenceNumber.ToString &
        " ORDER BY OrderShipmentLineId ASC "
        'Ejecutar la consulta.
        GetOrderShipmentLinesAndShipmentFileLines = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Busca las facturas para Shippments
    ''' </summary>
    ''' <param name="DateFrom"></param>
    ''' <param name="DateTo"></param>
    ''' <param name="OrderNumber"></param>
    ''' <param name="PONumber"></param>
    ''' <param name="FinalCustomerIDs"></param>
    ''' <param name="Product"></param>
    ''' <param name="BoxCode"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOrderLinesAndShipments(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal OrderNumber As Integer, ByVal PONumber As String,
    ByVal FinalCustomerIDs As String, ByVal Product As String, ByVal BoxCode As String, ByVal ExcludeLocalMarket As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sql As String = ""

        sql = " SELECT *  FROM dbo.qryOrderLinesAndShipments " &
        " WHERE DueDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' "

        ' An unset DateTo (the default Date) means no upper bound.
        If DateTo <> New Date Then
            sql &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        End If

        ' When both an order number and a PO are given, a row matching either one is kept. When
        ' only one is given, only that filter applies.
        If OrderNumber > -1 AndAlso Not String.IsNullOrEmpty(PONumber) Then
            sql &= " AND ("
            sql &= "         InvoiceId = " & OrderNumber.ToString
            sql &= "      OR PONumber LIKE '%" + Replace(PONumber, "'", "''") + "%' "
            sql &= "      ) "
        Else
            If OrderNumber > -1 Then
                sql &= " AND InvoiceId = " & OrderNumber.ToString
            Else
                If Not String.IsNullOrEmpty(PONumber) Then
                    sql &= " AND PONumber LIKE '%" + Replace(PONumber, "'", "''") + "%' "
                End If
            End If
        End If

        ' "-1" or empty means all final customers. Otherwise the list must be integers separated
        ' by commas.
        If FinalCustomerIDs <> "-1" AndAlso Not String.IsNullOrEmpty(FinalCustomerIDs) Then
            sql &= " AND FinalCustomerId IN (" & FormatIdList(FinalCustomerIDs) & ") "
        End If

        If Not String.IsNullOrEmpty(Product) Then
            sql &= " AND ("
            sql &= "         ProductCode LIKE '%" + Replace(Product, "'", "''") + "%' "
            sql &= "      OR ProductName LIKE '%" + Replace(Product, "'", "''") + "%' "
            sql &= "      OR VendorCode  LIKE '%" + Replace(Product, "'", "''") + "%' "
            sql &= "      ) "
        End If

        If Not String.IsNullOrEmpty(BoxCode) Then
            sql &= " AND BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
        End If

        If ExcludeLocalMarket Then
            ' Leading spaces are trimmed from CustomerCode before comparing.
            sql &= " AND LTRIM(CustomerCode) <> 'ML01990' "
        End If

        sql &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Carga el detalle de una orden de envío
    ''' </summary>
    ''' <param name="OrderShipmentId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJalreRiaOrderShipmentLines(ByVal OrderShipmentId As Integer) As DataTable
        'Definir la consulta sql
        Dim sql As String
        ' Lines with no boxes are left out, in the same order as the shipment file lines.
        sql = " SELECT *  FROM qryJalreRiaOrderShipments " &
        " WHERE OrderShipmentId = " & OrderShipmentId.ToString &
        " AND ncajas > 0 " &
        " ORDER BY Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC"

        'Ejecutar la consulta
        Return Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Carga el detalle de una venta destino ID
    ''' </summary>
    ''' <param name="ShipmentDate"></param>
    ''' <param name="CustomerAccountNumber"></param>
    ''' <param name="PONumber"></param>
    ''' <param name="ExternalSequenceNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOrderShipmentLine(ShipmentDate As Date, ShipmentName As String, CustomerAccountNumber As String, PONumber As String, ExternalSequenceNumber As Integer) As DataRow
        'Definir la consulta sql
        Dim sql As String
        ' ShipmentDate is compared to that day at midnight, and each text value is trimmed before
        ' comparing.
        sql = " SELECT *  FROM  qryOrderShipmentLines " _
            & " WHERE ShipmentDate = '" & ShipmentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'" _
            & " AND  ShipmentName = '" & Replace(ShipmentName.Trim(), "'", "''") & "'" _
            & " AND  CustomerCode = '" & Replace(CustomerAccountNumber.Trim(), "'", "''") & "'" _
            & " AND  PONumber = '" & Replace(PONumber.Trim(), "'", "''") & "'" _
            & " AND  ExternalSequenceNumber " + IIf(ExternalSequenceNumber <> -1, " = " & ExternalSequenceNumber.ToString(), " IS NULL")

        ' Rows(0) throws on an empty result and the Catch turns that into Nothing. Any other query
        ' error reaches the caller. With several matches, only the first row is returned.
        Try
            Return Me.GetDataTable(sql).Rows(0)
        Catch ex As IndexOutOfRangeException
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Guardar el número de AWB.
    ''' </summary>
    ''' <param name="dtOrderShipmentLinesAndAWBNumbers"></param>
    ''' <remarks></remarks>
    Public Sub SaveAWBNumbers(ByVal dtOrderShipmentLinesAndAWBNumbers As DataTable)
        'inicializar la conexion a la db
        Dim cnx As New SqlClient.SqlConnection(ConnectionString)

        'crear el comandos
        Dim cmd As New SqlClient.SqlCommand()

        'abrir la conexion a la base de datos
        cnx.Open()

        'Asociar los comandos a la transaction
        cmd.Connection = cnx

        Try

            'recorrer cada línea que se recibió en el data table
            For Each drOrderShipmentLinesAndAWBNumbers As DataRow In dtOrderShipmentLinesAndAWBNumbers.Rows
                'Asociar el transaction al command
                cmd.Transaction = cnx.BeginTransaction

                'Definir la consulta sql
                Dim sql As String
                ' The header is updated once for every row, so when several rows share an
                ' OrderShipmentId, the CarrierId of the last of those rows is the one that stays.
                sql = "UPDATE tblOrderShipments SET " &
                " CarrierId = " & FormatSQLString(drOrderShipmentLinesAndAWBNumbers("CarrierId")) &
                " WHERE OrderShipmentId = " & drOrderShipmentLinesAndAWBNumbers("OrderShipmentId").ToString

                'Asociar la consulta al comando
                cmd.CommandText = sql

                'Ejecutar.
                cmd.ExecuteNonQuery()

                'Definir la consulta sql
                sql = "UPDATE tblOrderShipmentLines SET " &
                " SerialNumber = " & FormatSQLString(drOrderShipmentLinesAndAWBNumbers("SerialNumber")) & "," &
                " Consecutive = " & FormatSQLString(drOrderShipmentLinesAndAWBNumbers("Consecutive")) & "," &
                " HomeAWBNumber = " & FormatSQLString(drOrderShipmentLinesAndAWBNumbers("HomeAWBNumber")) & "," &
                " MasterAWBNumber = " & FormatSQLString(drOrderShipmentLinesAndAWBNumbers("MasterAWBNumber")) &
                " WHERE OrderShipmentLineId = " & drOrderShipmentLinesAndAWBNumbers("OrderShipmentLineId").ToString

                'Asociar la consulta al comando
                cmd.CommandText = sql

                'Ejecutar.
                cmd.ExecuteNonQuery()

                'Confirmar la transaction
                cmd.Transaction.Commit()

            Next

        Catch ex As Exception
            'Abortar la transaction
            If Not cmd.Transaction Is Nothing Then
                cmd.Transaction.Rollback()
            End If

            'Enviar el error hacía quién mandó a llamar el proceso
            Throw ex

        Finally

            'finalizar la conexion con la bd
            cnx.Close()

            'liberar la conexión
            cmd.Dispose()
            cnx.Dispose()
            If Not cmd.Transaction Is Nothing Then
                cmd.Transaction.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Obtiene las cajas que se han recogido a través de Qr
    ''' </summary>
    ''' <param name="StoreId"></param>
    ''' <param name="LineId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetShippingPickOrderLinesBoxesPicked(StoreId As Integer, LineId As Integer) As DataTable
        'Definir la consulta sql
        Dim sql As String
        ' StoreId is matched against the CustomerId column.
        sql = "SELECT * FROM qryShippingPickOrderLinesBoxesPicked WHERE CustomerId = " & StoreId.ToString & " AND OrderLineId = " & LineId.ToString
        'Ejecutar la consulta.
        GetShippingPickOrderLinesBoxesPicked = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Obtener las líneas de package delivery lines
    ''' </summary>
    ''' <param name="ShippingPickOrderLineBoxesPickedId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPackageDeliveryLines(ByVal ShippingPickOrderLineBoxesPickedId As Integer) As DataTable
        'Definir la consulta sql
        Dim sql As String
        ' Boxes are summed per package delivery, so each tracking number shows once with its
        ' total.
        sql = "SELECT PackageDeliveryId, TrackingNumber, DeliveryTo, DeliveryDate, SignedByName, DeliveryDescription, PackageDeliveryDate, Status, PickupDate, " &
                            "SUM(Boxes) AS Boxes " &
                            " FROM qryPackageDeliveryLinesTrackingReport WHERE ShippingPickOrderLineBoxesPickedId = " & ShippingPickOrderLineBoxesPickedId.ToString &
                            " GROUP BY PackageDeliveryId, TrackingNumber, DeliveryTo, DeliveryDate, SignedByName, DeliveryDescription, PackageDeliveryDate, Status, PickupDate "

        'Ejecutar la consulta.
        GetPackageDeliveryLines = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Obtener una lista de las órdenes de compra que están listadas en el reporte de Delivery Tracking
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="CustomerIds"></param>
    ''' <param name="DateFrom"></param>
    ''' <param name="DateTo"></param>
    ''' <param name="SalesProgram"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDeliveryTrackingReportStoreOrders(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal SalesProgram As SalesProgram, ByVal VendorCode As String) As List(Of Integer)
        'Crear la lista de ordenes de compra.
        Dim myStoreOrderIds As New List(Of Integer)

        'Definir la consulta sql
        Dim sql As String = "SELECT DISTINCT StoreOrderId FROM qryPackageDeliveryLinesTrackingReport" _
                            & " WHERE CompanyId = " & CompanyId.ToString _
                            + IIf(CustomerIds <> "-1", " AND OrderCustomerId IN (" & FormatIdList(CustomerIds) & ")", "") _
                            + IIf(SalesProgram <> Enums.SalesProgram.All, " AND SalesProgram = " & CInt(SalesProgram).ToString(), "") _
                            + IIf(VendorCode <> "", " AND RTRIM(VendorCode) = '" & Replace(VendorCode, "'", "''") & "'", "") _
                            + IIf(DateFrom <> "" And DateTo <> "", " AND (DueDate BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59') ", "") _
                            + " ORDER BY StoreOrderId ASC "
        'Ejecutar la consulta
        Dim StoreOrderItems As DataTable = Me.GetDataTable(sql)

        ' DISTINCT already removes repeats, and the Contains check keeps the list free of
        ' duplicates too. CInt throws if a StoreOrderId comes back NULL.
        For Each rOrder As DataRow In StoreOrderItems.Rows
            If Not myStoreOrderIds.Contains(CInt(rOrder("StoreOrderId"))) Then
                myStoreOrderIds.Add(CInt(rOrder("StoreOrderId")))
            End If
        Next

        'Retornar la lista
        Return myStoreOrderIds

    End Function

    ''' <summary>
    ''' Obtener una lista de las órdenes de compra que están listadas en el reporte de Delivery Tracking
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="TrackingNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDeliveryTrackingReportStoreOrdersByTrackingNumber(ByVal CompanyId As Integer, ByVal TrackingNumber As String) As List(Of Integer)

        'Crear la lista de ordenes de compra.
        Dim myStoreOrderIds As New List(Of Integer)

        'Definir la consulta sql
        Dim sql As String = "SELECT DISTINCT StoreOrderId FROM qryPackageDeliveryLinesTrackingReport" _
                            & " WHERE CompanyId = " & CompanyId.ToString _
                            + IIf(TrackingNumber <> "", " AND RTRIM(TrackingNumber) = '" & Replace(TrackingNumber, "'", "''") & "'", "") _
                            + " ORDER BY StoreOrderId ASC "

        'Ejecutar la consulta
        Dim StoreOrderItems As DataTable = Me.GetDataTable(sql)

        'Ciclar por cada row
        For Each rOrder As DataRow In StoreOrderItems.Rows
            'Agregar object
            If Not myStoreOrderIds.Contains(CInt(rOrder("StoreOrderId"))) Then
                ' Same duplicate check as the other tracking lookups. An empty TrackingNumber
                ' returns every store order of the company.
                myStoreOrderIds.Add(CInt(rOrder("StoreOrderId")))
            End If
        Next

        'Retornar la lista
        Return myStoreOrderIds

    End Function

    ''' <summary>
    ''' Obtener una lista de las órdenes de compra que están listadas en el reporte de Delivery Tracking
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="PONumber"></param>
    ''' <param name="VendorCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDeliveryTrackingReportStoreOrdersByPONumber(ByVal CompanyId As Integer, ByVal PONumber As String, ByVal VendorCode As String) As List(Of Integer)
        'Crear la lista de ordenes de compra.
        Dim myStoreOrderIds As New List(Of Integer)

        'Definir la consulta sql
        Dim sql As String = "SELECT DISTINCT StoreOrderId FROM qryPackageDeliveryLinesTrackingReport" _
                            & " WHERE CompanyId = " & CompanyId.ToString _
                            + IIf(PONumber <> "", " AND PONumber LIKE '%" & Replace(PONumber, "'", "''") & "%'", "") _
                            + IIf(VendorCode <> "", " AND RTRIM(VendorCode) = '" & Replace(VendorCode, "'", "''") & "'", "") _
                            + " ORDER BY StoreOrderId ASC "

        'Ejecutar la consulta
        Dim StoreOrderItems As DataTable = Me.GetDataTable(sql)

        'Ciclar por cada row
        For Each rOrder As DataRow In StoreOrderItems.Rows
            'Agregar object
            If Not myStoreOrderIds.Contains(CInt(rOrder("StoreOrderId"))) Then
                ' An empty PONumber and VendorCode return every store order of the company. The PO
                ' matches anywhere in the text.
                myStoreOrderIds.Add(CInt(rOrder("StoreOrderId")))
            End If
        Next

        'Retornar la lista
        Return myStoreOrderIds
    End Function

    Private Shared Function FormatIdList(ByVal Ids As String) As String
        ' Null or empty is returned as it came, without parsing.
        If String.IsNullOrEmpty(Ids) Then Return Ids
        Dim values As New List(Of String)
        For Each part As String In Ids.Split(","c)
            ' Each part must parse as an Int32, or Parse throws FormatException or
            ' OverflowException, for example with an empty part as in "1,,2". " 5, 07 ,12" becomes
            ' "5,7,12".
            values.Add(Integer.Parse(part.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", values)
    End Function

    Private Shared Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        ' SortBy may only hold names made of word characters, dots and brackets, each with an
        ' optional ASC or DESC, in a comma list. "T1.Boxes DESC, [Index]" passes; anything with
        ' parentheses, quotes or spaces inside a name throws.
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^\s*[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort column.", "SortBy")
        End If
        ' SortMode may be Nothing or blank. FormatOrderBy("OrderShipmentId", "DESC") gives
        ' "OrderShipmentId DESC"; with a blank mode the result ends in a space.
        If SortMode IsNot Nothing AndAlso Not Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return SortBy & " " & SortMode
    End Function

#End Region

End Class
