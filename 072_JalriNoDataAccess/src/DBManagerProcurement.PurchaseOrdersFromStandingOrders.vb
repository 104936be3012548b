' Builds flower and product purchase orders from standing orders.
' GetFlowerPurchaseOrderFromStandingOrder and GetProductPurchaseOrderFromStandingOrder build one
' order in memory for a date and do not save it. CreateFlowerPurchaseOrdersFromStandingOrders and
' CreateProductPurchaseOrdersFromStandingOrders loop over standing order ids. For each id they
' first call ExistsRelatedPurchaseOrder to skip standing orders that already have an order on the
' due date, then build an order, save it, and return a mixed list of saved orders and Exception
' objects. Per-day box counts come from the FindPurchaseStandingOrderLineDay overloads, and the
' product preview shifts dates by the vendor's transit days through GetDueDateOrShippingDate.
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Imaging
Imports LZStringCSharp
Imports JalriNo.BusinessEntities.JDEIntegration
Imports GalviNorAzure.CrossCutting.Utils.Cache
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Flowers.DataAccess
Imports System.Collections.Generic
Imports JalriNo.Products.DataAccess
Imports JalriNo.BusinessEntities.JDE_XML
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports System.Collections.Concurrent
Imports JalriNo.BusinessEntities.JDE_XML.InventoryPlusEstimated
Imports System.Xml.Serialization
Imports JalriNo.Hardgoods.DataAccess
Imports Newtonsoft.Json
Imports GalviNor.Core

Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon

#Region "Purchase Orders"
    ''' <summary>
    ''' Copies the standing order's header and every line into a new, unsaved FlowerPurchaseOrder
    ''' dated DateOfWeek. Each line's box count comes from the day entry matching that date's
    ''' weekday. The standing order is loaded by id through GetFlowerPurchaseStandingOrder, and its
    ''' Lines are iterated directly.
    ''' </summary>
    Public Function GetFlowerPurchaseOrderFromStandingOrder(FlowerPurchaseStandingOrderId As Integer, DayOfWeek As Integer, DateOfWeek As String) As BusinessEntities.FlowerPurchaseOrder
        Dim FlowerPurchaseOrder As New BusinessEntities.FlowerPurchaseOrder
        Dim FlowerPurchaseStandingOrder As BusinessEntities.FlowerPurchaseStandingOrder = GetFlowerPurchaseStandingOrder(FlowerPurchaseStandingOrderId)

        ' The incoming DayOfWeek is overwritten here, so only DateOfWeek decides which day entries
        ' are used. Weekday with a Sunday start returns 1 to 7, and subtracting 1 gives 0 for
        ' Sunday through 6 for Saturday; a Wednesday gives 4 - 1 = 3.
        DayOfWeek = Weekday(CDate(DateOfWeek), FirstDayOfWeek.Sunday) - 1

        ' Every id on the new order and its lines starts at -1, because nothing has been saved
        ' yet.
        FlowerPurchaseOrder.Id = -1
        FlowerPurchaseOrder.POId = -1
        FlowerPurchaseOrder.FlowerOrderShipmentId = -1
        FlowerPurchaseOrder.Comments = FlowerPurchaseStandingOrder.Comments
        FlowerPurchaseOrder.CreatedBy = FlowerPurchaseStandingOrder.CreatedBy
        ' CDate parses DateOfWeek with the current culture, so the text must be in a form that
        ' culture accepts; otherwise the conversion throws.
        FlowerPurchaseOrder.DueDate = CDate(DateOfWeek)
        FlowerPurchaseOrder.POType = FlowerPurchaseStandingOrder.POType
        FlowerPurchaseOrder.Reference = FlowerPurchaseStandingOrder.Reference
        FlowerPurchaseOrder.VendorId = FlowerPurchaseStandingOrder.VendorId
        FlowerPurchaseOrder.DateReceived = GetDateNullValue()
        FlowerPurchaseOrder.DateClosed = GetDateNullValue()
        FlowerPurchaseOrder.TimeRequired = "00:00"
        FlowerPurchaseOrder.FlowerPurchaseStandingOrderId = FlowerPurchaseStandingOrder.Id
        FlowerPurchaseOrder.Lines = New List(Of BusinessEntities.FlowerPurchaseOrderLine)

        ' Unlike the Create path, no line is filtered out here, so a line without an entry for the
        ' day still appears, with 0 boxes.
        For Each FlowerPurchaseStandingOrderLine In FlowerPurchaseStandingOrder.Lines
            Dim FlowerPurchaseOrderLine As New BusinessEntities.FlowerPurchaseOrderLine
            FlowerPurchaseOrderLine.Id = -1
            FlowerPurchaseOrderLine.PurchaseOrderId = -1
            FlowerPurchaseOrderLine.StandingOrderLineId = FlowerPurchaseStandingOrderLine.Id
            FlowerPurchaseOrderLine.Flower = FlowerPurchaseStandingOrderLine.Flower
            FlowerPurchaseOrderLine.BoxCode = FlowerPurchaseStandingOrderLine.BoxCode
            FlowerPurchaseOrderLine.Pack = FlowerPurchaseStandingOrderLine.Pack
            FlowerPurchaseOrderLine.Stems = FlowerPurchaseStandingOrderLine.Stems

            Dim PurchaseStandingOrderLineDay As PurchaseStandingOrderLineDay = FindPurchaseStandingOrderLineDay(FlowerPurchaseStandingOrderLine, DayOfWeek)

            ' Boxes defaults to 0 and is replaced only when the line has a day entry for this
            ' weekday.
            FlowerPurchaseOrderLine.Boxes = 0
            If PurchaseStandingOrderLineDay IsNot Nothing Then FlowerPurchaseOrderLine.Boxes = PurchaseStandingOrderLineDay.Boxes

            FlowerPurchaseOrderLine.CostUnit = FlowerPurchaseStandingOrderLine.CostUnit
            FlowerPurchaseOrderLine.CostPerUnit = FlowerPurchaseStandingOrderLine.CostPerUnit
            FlowerPurchaseOrderLine.Cost = FlowerPurchaseStandingOrderLine.Cost

            FlowerPurchaseOrderLine.CustomerId = FlowerPurchaseStandingOrderLine.CustomerId

            FlowerPurchaseOrderLine.LabelsPrinted = 0
            FlowerPurchaseOrderLine.BoxesReceived = 0
            FlowerPurchaseOrderLine.BoxesInspected = 0
            FlowerPurchaseOrderLine.DateLabelsPrinted = GetDateNullValue()
            FlowerPurchaseOrderLine.OrderId = -1
            FlowerPurchaseOrderLine.RelatedLineId = -1

            FlowerPurchaseOrder.Lines.Add(FlowerPurchaseOrderLine)
        Next

        Return FlowerPurchaseOrder

    End Function

    ''' <summary>
    ''' For each standing order id in list order, adds either a saved FlowerPurchaseOrder or an
    ''' Exception object to the result, so callers must check each item's type. Exceptions are
    ''' returned, not thrown. Unlike GetFlowerPurchaseOrderFromStandingOrder, the day index is used
    ''' exactly as passed, so callers must keep DayOfWeek consistent with DueDate themselves.
    ''' </summary>
    Public Function CreateFlowerPurchaseOrdersFromStandingOrders(DueDate As Date, FlowerPurchaseStandingOrderIds As List(Of Integer), DayOfWeek As Integer) As List(Of Object)
        Dim FlowerPurchaseOrders As New List(Of Object)

        For Each FlowerPurchaseStandingOrderId In FlowerPurchaseStandingOrderIds
            ' A non-Nothing result is the POId of an order already linked to this standing order
            ' on DueDate's calendar day. That id is skipped, so a second run for the same date
            ' does not create a duplicate order.
            Dim TempId As Object = ExistsRelatedPurchaseOrder(FlowerPurchaseStandingOrderId, DueDate)
            If TempId IsNot Nothing Then
                ' Format pads the numbers, so standing order 42 with existing PO 7 reads "S.O#
                ' 000042:...P.O#: 00007".
                FlowerPurchaseOrders.Add(New Exception("S.O# " & Format(FlowerPurchaseStandingOrderId, "#000000") & ":Already has an existing P.O. for this date. P.O#: " & Format(CInt(TempId), "#00000")))
            Else
                Dim FlowerPurchaseOrder As New BusinessEntities.FlowerPurchaseOrder
                ' The standing order is loaded again for each id, so each order gets its own
                ' header and lines.
                Dim FlowerPurchaseStandingOrder As BusinessEntities.FlowerPurchaseStandingOrder = GetFlowerPurchaseStandingOrder(FlowerPurchaseStandingOrderId)
                Dim PurchaseStandingOrderLineDay As PurchaseStandingOrderLineDay = Nothing

                FlowerPurchaseOrder.Id = -1
                FlowerPurchaseOrder.POId = -1
                FlowerPurchaseOrder.FlowerOrderShipmentId = -1
                FlowerPurchaseOrder.Comments = FlowerPurchaseStandingOrder.Comments
                FlowerPurchaseOrder.CreatedBy = FlowerPurchaseStandingOrder.CreatedBy
                ' The order takes DueDate exactly as given; no shipping date is set on this path.
                FlowerPurchaseOrder.DueDate = DueDate
                FlowerPurchaseOrder.POType = FlowerPurchaseStandingOrder.POType
                FlowerPurchaseOrder.Reference = FlowerPurchaseStandingOrder.Reference
                FlowerPurchaseOrder.VendorId = FlowerPurchaseStandingOrder.VendorId
                FlowerPurchaseOrder.DateReceived = GetDateNullValue()
                FlowerPurchaseOrder.DateClosed = GetDateNullValue()
                FlowerPurchaseOrder.TimeRequired = "00:00"
                FlowerPurchaseOrder.FlowerPurchaseStandingOrderId = FlowerPurchaseStandingOrder.Id
                FlowerPurchaseOrder.Lines = New List(Of BusinessEntities.FlowerPurchaseOrderLine)

                For Each FlowerPurchaseStandingOrderLine In FlowerPurchaseStandingOrder.Lines
                    Dim FlowerPurchaseOrderLine As New BusinessEntities.FlowerPurchaseOrderLine
                    FlowerPurchaseOrderLine.Id = -1
                    FlowerPurchaseOrderLine.PurchaseOrderId = -1
                    FlowerPurchaseOrderLine.StandingOrderLineId = FlowerPurchaseStandingOrderLine.Id
                    FlowerPurchaseOrderLine.Flower = FlowerPurchaseStandingOrderLine.Flower
                    FlowerPurchaseOrderLine.BoxCode = FlowerPurchaseStandingOrderLine.BoxCode
                    FlowerPurchaseOrderLine.Pack = FlowerPurchaseStandingOrderLine.Pack
                    FlowerPurchaseOrderLine.Stems = FlowerPurchaseStandingOrderLine.Stems

                    ' The variable is reassigned for each line, so a line without a matching day
                    ' entry gets Nothing here, not the previous line's day.
                    PurchaseStandingOrderLineDay = FindPurchaseStandingOrderLineDay(FlowerPurchaseStandingOrderLine, DayOfWeek)

                    FlowerPurchaseOrderLine.Boxes = 0
                    If PurchaseStandingOrderLineDay IsNot Nothing Then FlowerPurchaseOrderLine.Boxes = PurchaseStandingOrderLineDay.Boxes

                    FlowerPurchaseOrderLine.CostUnit = FlowerPurchaseStandingOrderLine.CostUnit
                    FlowerPurchaseOrderLine.CostPerUnit = FlowerPurchaseStandingOrderLine.CostPerUnit
                    FlowerPurchaseOrderLine.Cost = FlowerPurchaseStandingOrderLine.Cost

                    FlowerPurchaseOrderLine.CustomerId = FlowerPurchaseStandingOrderLine.CustomerId

                    FlowerPurchaseOrderLine.LabelsPrinted = 0
                    FlowerPurchaseOrderLine.BoxesReceived = 0
                    FlowerPurchaseOrderLine.BoxesInspected = 0
                    FlowerPurchaseOrderLine.DateLabelsPrinted = GetDateNullValue()
                    FlowerPurchaseOrderLine.OrderId = -1
                    FlowerPurchaseOrderLine.RelatedLineId = -1

                    ' Only lines with a positive box count for the day go on the order; a standing
                    ' order whose day entries are all 0 or missing ends up with an empty Lines
                    ' list.
                    If FlowerPurchaseOrderLine.Boxes > 0 Then 'only save lines with boxes greater than 0
                        FlowerPurchaseOrder.Lines.Add(FlowerPurchaseOrderLine)
                    End If
                Next

                ' The save runs even when Lines is empty. Its return value replaces the local
                ' order, and only that returned object is reported.
                FlowerPurchaseOrder = SaveFlowerPurchaseOrder(FlowerPurchaseOrder)
                ' A Nothing result or an order with no lines is reported as "no boxes for this
                ' day" instead of as an order.
                If FlowerPurchaseOrder IsNot Nothing AndAlso FlowerPurchaseOrder.Lines.Count > 0 Then
                    FlowerPurchaseOrders.Add(FlowerPurchaseOrder)
                Else
                    FlowerPurchaseOrders.Add(New Exception("S.O#: " & Format(FlowerPurchaseStandingOrderId, "#000000") & " does not have boxes for this day. "))
                End If

            End If
        Next

        Return FlowerPurchaseOrders

    End Function

    ''' <summary>
    ''' Returns the first entry in the line's Days whose DayOfWeek equals the requested day, or
    ''' Nothing when none match, including when Days is empty. Callers pass an Integer, which
    ''' arrives as its string form, so 3 becomes "3" before the comparison. Days is iterated
    ''' directly and must not be Nothing.
    ''' </summary>
    Protected Function FindPurchaseStandingOrderLineDay(FlowerPurchaseStandingOrderLine As BusinessEntities.FlowerPurchaseStandingOrderLine, DayOfWeek As String) As PurchaseStandingOrderLineDay
        Dim PurchaseStandingOrderLineDay As PurchaseStandingOrderLineDay

        For Each PurchaseStandingOrderLineDay In FlowerPurchaseStandingOrderLine.Days
            If PurchaseStandingOrderLineDay.DayOfWeek = DayOfWeek Then
                Return PurchaseStandingOrderLineDay
            End If
        Next

        Return Nothing
    End Function

    'in this function we need to know if is due or shipping date for calculate this 
    Public Function GetDueDateOrShippingDate(DateToReturn As Date, DateType As Integer, VendorId As Integer) As Date

        ' Reads the vendor's transitDays and moves the date by that many days: forward when
        ' DateType is 0, backward otherwise. With 3 transit days, a date D becomes D + 3 or D - 3.
        ' A vendor id with no row fails at Rows(0), and an empty transitDays value fails in
        ' Integer.Parse.
        Dim dt As New System.Data.DataTable
        Dim lresult As Date = Nothing
        dt = GetDataTable("Select transitDays from tblVendors where VendorId =" + VendorId.ToString())

        If DateType = 0 Then
            lresult = DateToReturn.AddDays(Integer.Parse(dt.Rows(0)("transitDays").ToString()))
        Else
            lresult = DateToReturn.AddDays((Integer.Parse(dt.Rows(0)("transitDays").ToString()) * -1))
        End If
        Return lresult
    End Function
    'product purchase order 
    Public Function GetProductPurchaseOrderFromStandingOrder(ProductPurchaseStandingOrderId As Integer, DayOfWeek As Integer, DateOfWeek As String) As BusinessEntities.ProductPurchaseOrder
        ' Builds an unsaved ProductPurchaseOrder for DateOfWeek, deriving whichever date the
        ' standing order does not fix. When DateType is 0, DateOfWeek is the due date and the
        ' shipping date is set earlier by the vendor's transit days; otherwise DateOfWeek is the
        ' shipping date and the due date is set later. With 2 transit days and DateType 0, a due
        ' date D ships on D - 2.
        Dim ProductPurchaseOrder As New BusinessEntities.ProductPurchaseOrder
        Dim ProdPurchOrderLine As BusinessEntities.ProductPurchaseOrderLine
        Dim ProductPurchaseStandingOrder As BusinessEntities.ProductPurchaseStandingOrder = GetProductPurchaseStandingOrder(ProductPurchaseStandingOrderId)
        Dim PurchaseStandingOrderLineDay As PurchaseStandingOrderLineDay

        Dim loc_DateOfWeek As New Date
        loc_DateOfWeek = CDate(DateOfWeek)

        ' The passed DayOfWeek is replaced by the 0 (Sunday) to 6 (Saturday) index of DateOfWeek,
        ' as in the flower version.
        DayOfWeek = Weekday(CDate(DateOfWeek), FirstDayOfWeek.Sunday) - 1

        ProductPurchaseOrder.Id = -1
        ProductPurchaseOrder.POId = -1
        ProductPurchaseOrder.FlowerOrderShipmentId = -1
        ProductPurchaseOrder.Comments = ProductPurchaseStandingOrder.Comments
        ProductPurchaseOrder.CreatedBy = ProductPurchaseStandingOrder.CreatedBy

        'date rules
        If ProductPurchaseStandingOrder.DateType = 0 Then
            'Due Date
            ProductPurchaseOrder.DueDate = loc_DateOfWeek

            'calculate the shipping date
            ProductPurchaseOrder.ShippingDate = GetDueDateOrShippingDate(loc_DateOfWeek, 1, ProductPurchaseStandingOrder.VendorId)
        Else
            'Shipping Date
            ProductPurchaseOrder.DueDate = GetDueDateOrShippingDate(loc_DateOfWeek, 0, ProductPurchaseStandingOrder.VendorId)

            ' Here the due date was computed by adding transit days, so DueDate is always on or
            ' after ShippingDate when transitDays is non-negative.
            ProductPurchaseOrder.ShippingDate = loc_DateOfWeek
        End If

        ProductPurchaseOrder.POType = ProductPurchaseStandingOrder.POType
        ProductPurchaseOrder.Reference = ProductPurchaseStandingOrder.Reference
        ProductPurchaseOrder.VendorId = ProductPurchaseStandingOrder.VendorId
        ProductPurchaseOrder.DateReceived = GetDateNullValue()
        ProductPurchaseOrder.DateClosed = GetDateNullValue()
        ProductPurchaseOrder.TimeRequired = "00:00"
        ' Only this preview path sets VendorStatus; CreateProductPurchaseOrdersFromStandingOrders
        ' leaves it unset.
        ProductPurchaseOrder.VendorStatus = "Approved"
        ' The product standing order's id is stored in the property whose name matches the column
        ' that ExistsRelatedPurchaseOrder filters on.
        ProductPurchaseOrder.FlowerPurchaseStandingOrderId = ProductPurchaseStandingOrder.Id
        ProductPurchaseOrder.Lines = New List(Of BusinessEntities.ProductPurchaseOrderLine)

        For Each ProductPurchaseStandingOrderLine In ProductPurchaseStandingOrder.Lines
            ProdPurchOrderLine = New BusinessEntities.ProductPurchaseOrderLine
            ProdPurchOrderLine.Id = -1
            ProdPurchOrderLine.PurchaseOrderId = -1
            ProdPurchOrderLine.StandingOrderLineId = ProductPurchaseStandingOrderLine.Id
            ProdPurchOrderLine.Product = ProductPurchaseStandingOrderLine.Product
            ' Name is read through Product, so each standing order line must have a Product.
            ProdPurchOrderLine.Name = ProductPurchaseStandingOrderLine.Product.Name
            ProdPurchOrderLine.BoxCode = ProductPurchaseStandingOrderLine.BoxCode
            ProdPurchOrderLine.Pack = ProductPurchaseStandingOrderLine.Pack
            ProdPurchOrderLine.Stems = ProductPurchaseStandingOrderLine.Stems
            ProdPurchOrderLine.Reference = ProductPurchaseStandingOrderLine.Reference
            ProdPurchOrderLine.UPCNumber = ProductPurchaseStandingOrderLine.UPC
            ProdPurchOrderLine.SlotNumber = ProductPurchaseStandingOrderLine.Slot
            ProdPurchOrderLine.RetailPrice = ProductPurchaseStandingOrderLine.RetailPrice
            ProdPurchOrderLine.PullDate = ProductPurchaseStandingOrderLine.PullDate

            PurchaseStandingOrderLineDay = FindPurchaseStandingOrderLineDay(ProductPurchaseStandingOrderLine, DayOfWeek)

            ' Unlike the flower preview, Boxes starts from the standing line's own Boxes and is
            ' replaced only when a day entry for this weekday exists.
            ProdPurchOrderLine.Boxes = ProductPurchaseStandingOrderLine.Boxes
            If PurchaseStandingOrderLineDay IsNot Nothing Then ProdPurchOrderLine.Boxes = PurchaseStandingOrderLineDay.Boxes

            ProdPurchOrderLine.CostUnit = ProductPurchaseStandingOrderLine.CostUnit
            ProdPurchOrderLine.CostPerUnit = ProductPurchaseStandingOrderLine.CostPerUnit
            ProdPurchOrderLine.Cost = ProductPurchaseStandingOrderLine.Cost

            ProdPurchOrderLine.CustomerId = ProductPurchaseStandingOrderLine.CustomerId
            ProdPurchOrderLine.CustomerName = ""
            ProdPurchOrderLine.DateLabelsPrinted = GetDateNullValue()
            ProdPurchOrderLine.LabelsPrinted = 0
            ProdPurchOrderLine.BoxesReceived = 0
            ProdPurchOrderLine.BoxesInspected = 0
            ProdPurchOrderLine.OrderId = -1
            ProdPurchOrderLine.RelatedLineId = -1
            ProdPurchOrderLine.FarmSubLineId = -1

            ProdPurchOrderLine.Comments = ProductPurchaseStandingOrderLine.Comments

            ' Every line is added whatever its box count, so the preview can contain lines with 0
            ' boxes.
            ProductPurchaseOrder.Lines.Add(ProdPurchOrderLine)

        Next

        Return ProductPurchaseOrder

    End Function

    ''' <summary>
    ''' Works like the flower version for product standing orders: it skips ids that already have an
    ''' order on DueDate, keeps only lines with positive boxes for DayOfWeek, and saves through
    ''' SaveProductPurchaseOrder. The result list holds saved orders and Exception objects in input
    ''' order. DayOfWeek is used as given, and only DueDate is set; no shipping date or vendor
    ''' status is derived here.
    ''' </summary>
    Public Function CreateProductPurchaseOrdersFromStandingOrders(DueDate As Date,
                                                                  ProductPurchaseStandingOrderIds As List(Of Integer),
                                                                  DayOfWeek As Integer) As List(Of Object)
        Dim ProductPurchaseOrders As New List(Of Object)
        Dim TempId As Object

        Dim ProductPurchaseOrderLine As BusinessEntities.ProductPurchaseOrderLine

        For Each ProductPurchaseStandingOrderId In ProductPurchaseStandingOrderIds
            TempId = ExistsRelatedPurchaseOrder(ProductPurchaseStandingOrderId, DueDate)
            If TempId IsNot Nothing Then
                ProductPurchaseOrders.Add(New Exception("S.O# " & Format(ProductPurchaseStandingOrderId, "#000000") & ":  Already has an existing P.O. for this date. P.O#: " & Format(CInt(TempId), "#00000")))
            Else
                Dim ProductPurchaseOrder As New BusinessEntities.ProductPurchaseOrder
                Dim ProductPurchaseStandingOrder As BusinessEntities.ProductPurchaseStandingOrder = GetProductPurchaseStandingOrder(ProductPurchaseStandingOrderId)
                Dim PurchaseStandingOrderLineDay As PurchaseStandingOrderLineDay = Nothing

                ProductPurchaseOrder.Id = -1
                ProductPurchaseOrder.POId = -1
                ProductPurchaseOrder.FlowerOrderShipmentId = -1
                ' The order gets a Shipment object with Id -1, unlike the preview path, which
                ' leaves Shipment unset.
                ProductPurchaseOrder.Shipment = New BusinessEntities.ThinFlowerOrderShipment
                ProductPurchaseOrder.Shipment.Id = -1
                ProductPurchaseOrder.Comments = ProductPurchaseStandingOrder.Comments
                ProductPurchaseOrder.CreatedBy = ProductPurchaseStandingOrder.CreatedBy
                ProductPurchaseOrder.DueDate = DueDate
                ProductPurchaseOrder.POType = ProductPurchaseStandingOrder.POType
                ProductPurchaseOrder.Reference = ProductPurchaseStandingOrder.Reference
                ProductPurchaseOrder.VendorId = ProductPurchaseStandingOrder.VendorId
                ProductPurchaseOrder.DateReceived = GetDateNullValue()
                ProductPurchaseOrder.DateClosed = GetDateNullValue()
                ProductPurchaseOrder.TimeRequired = "00:00"
                ProductPurchaseOrder.FlowerPurchaseStandingOrderId = ProductPurchaseStandingOrder.Id
                ProductPurchaseOrder.Lines = New List(Of BusinessEntities.ProductPurchaseOrderLine)

                For Each ProductPurchaseStandingOrderLine In ProductPurchaseStandingOrder.Lines
                    ProductPurchaseOrderLine = New BusinessEntities.ProductPurchaseOrderLine
                    ProductPurchaseOrderLine.Id = -1
                    ProductPurchaseOrderLine.PurchaseOrderId = -1
                    ProductPurchaseOrderLine.StandingOrderLineId = ProductPurchaseStandingOrderLine.Id

                    ProductPurchaseOrderLine.Product = ProductPurchaseStandingOrderLine.Product
                    ' Product.Name is dereferenced, so each line must carry a Product.
                    ProductPurchaseOrderLine.Name = ProductPurchaseStandingOrderLine.Product.Name

                    ProductPurchaseOrderLine.BoxCode = ProductPurchaseStandingOrderLine.BoxCode
                    ProductPurchaseOrderLine.Pack = ProductPurchaseStandingOrderLine.Pack
                    ProductPurchaseOrderLine.Stems = ProductPurchaseStandingOrderLine.Stems

                    PurchaseStandingOrderLineDay = FindPurchaseStandingOrderLineDay(ProductPurchaseStandingOrderLine, DayOfWeek)

                    ' Boxes starts at 0 here, not at the standing line's Boxes as in the preview,
                    ' so a missing day entry drops the line at the filter below.
                    ProductPurchaseOrderLine.Boxes = 0
                    If PurchaseStandingOrderLineDay IsNot Nothing Then ProductPurchaseOrderLine.Boxes = PurchaseStandingOrderLineDay.Boxes


                    ProductPurchaseOrderLine.CostUnit = ProductPurchaseStandingOrderLine.CostUnit
                    ProductPurchaseOrderLine.CostPerUnit = ProductPurchaseStandingOrderLine.CostPerUnit
                    ProductPurchaseOrderLine.Cost = ProductPurchaseStandingOrderLine.Cost

                    ProductPurchaseOrderLine.CustomerId = ProductPurchaseStandingOrderLine.CustomerId
                    ProductPurchaseOrderLine.DateLabelsPrinted = GetDateNullValue()
                    ProductPurchaseOrderLine.LabelsPrinted = 0
                    ProductPurchaseOrderLine.BoxesReceived = 0
                    ProductPurchaseOrderLine.BoxesInspected = 0
                    ProductPurchaseOrderLine.OrderId = -1
                    ProductPurchaseOrderLine.RelatedLineId = -1
                    ProductPurchaseOrderLine.FarmSubLineId = -1

                    ' This filter leaves Lines empty when no line has boxes for the day, which
                    ' leads to the "does not have boxes" entry after saving.
                    If ProductPurchaseOrderLine.Boxes > 0 Then 'only save lines with boxes greater than 0
                        ProductPurchaseOrder.Lines.Add(ProductPurchaseOrderLine)
                    End If
                Next

                ' The save result replaces the local order; a Nothing result or an empty Lines
                ' list is reported as an Exception entry.
                ProductPurchaseOrder = SaveProductPurchaseOrder(ProductPurchaseOrder)
                If ProductPurchaseOrder IsNot Nothing AndAlso ProductPurchaseOrder.Lines.Count > 0 Then
                    ProductPurchaseOrders.Add(ProductPurchaseOrder)
                Else
                    ProductPurchaseOrders.Add(New Exception("S.O#: " & Format(ProductPurchaseStandingOrderId, "#000000") & " does not have boxes for this day. "))
                End If
            End If
        Next

        Return ProductPurchaseOrders

    End Function

    ''' <summary>
    ''' This overload takes product standing order lines; it matches by the same rule as the flower
    ''' overload and returns the first day entry whose DayOfWeek equals the string form of the
    ''' requested day, or Nothing.
    ''' </summary>
    Protected Function FindPurchaseStandingOrderLineDay(ProductPurchaseStandingOrderLine As BusinessEntities.ProductPurchaseStandingOrderLine, DayOfWeek As String) As PurchaseStandingOrderLineDay
        Dim PurchaseStandingOrderLineDay As PurchaseStandingOrderLineDay

        For Each PurchaseStandingOrderLineDay In ProductPurchaseStandingOrderLine.Days
            If PurchaseStandingOrderLineDay.DayOfWeek = DayOfWeek Then
                Return PurchaseStandingOrderLineDay
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the POId of an order linked to the standing order on DueDate's day, or Nothing when
    ''' no such row exists. Both creation methods use this check, for flowers and products alike,
    ''' against tblFlowerOrders. When several orders match, ExecuteScalar returns the first row's
    ''' POId.
    ''' </summary>
    Public Function ExistsRelatedPurchaseOrder(FlowerPurchaseStandingOrderId As Integer, DueDate As Date) As Object
        Dim Conn As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        ' The day is bounded by its yyyyMMdd date text from 00:00 to 23:59, so only DueDate's date
        ' part matters.
        Dim Sql As String = "SELECT POId FROM tblFlowerOrders " &
                            "WHERE FlowerPurchaseStandingOrderId = " & FlowerPurchaseStandingOrderId.ToString & " AND " &
                            "DueDate BETWEEN '" & DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'"
        Dim POId As Object

        ' The connection opens before the Try block, so the Finally below only covers the query
        ' itself.
        Conn.Open()

        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.CommandText = Sql

        Try
            ' ExecuteScalar yields the first column of the first row; with no rows it yields
            ' Nothing, which the callers read as "no existing order".
            POId = Command.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection and command are closed and disposed whether the query succeeds or
            ' throws.
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        ' The value is returned as Object and not converted here; callers test it for Nothing and
        ' convert it with CInt only when an order exists.
        Return POId

    End Function
#End Region

End Class
