' Members that the other DBManagerProcurement pieces call: farm lines
' read and recalculated on the caller's command, the purchase order change log
' (tblFlowerOrdersAndChanges), standing order loaders and the shipment header loader.
Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Farm lines"

    ''' <summary>Reads one farm line (tblFarmLines) on the caller's command and transaction; Nothing when the SubLineId is unknown.</summary>
    Protected Function GetFarmOrderLine(ByVal SubLineId As Integer, ByRef Command As SqlCommand) As FarmOrderLine
        Dim dt As New DataTable
        ' This overwrites the caller's CommandType and CommandText, so a caller reusing the
        ' command afterwards must set both again.
        Command.CommandType = CommandType.Text
        Command.CommandText = "SELECT * FROM tblFarmLines WHERE SubLineId = @SubLineId"
        ' The command is shared across calls, so parameters left by an earlier statement are
        ' cleared first. Otherwise they would stay attached or collide with @SubLineId.
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@SubLineId", SubLineId)
        ' The Using closes the reader before returning. This frees the shared connection for the
        ' caller's next statement on the same command.
        Using reader As SqlDataReader = Command.ExecuteReader()
            dt.Load(reader)
        End Using
        ' Clearing again leaves the command empty for the next caller, as
        ' RecalculateFarmOrderLines and SaveModificationReportItems also do.
        Command.Parameters.Clear()
        ' Zero rows means the SubLineId does not exist. Only the first row is read when rows are
        ' found.
        If dt.Rows.Count = 0 Then Return Nothing

        Dim dr As DataRow = dt.Rows(0)
        Dim FarmOrderLine As New FarmOrderLine
        ' SubLineId uses a plain CInt without Cast, because the row was matched on SubLineId in
        ' the WHERE clause and so holds a value there.
        FarmOrderLine.SubLineId = CInt(dr("SubLineId"))
        FarmOrderLine.LineId = CInt(Cast(dr("LineId"), TypeCode.Int32, False))
        FarmOrderLine.Boxes = CInt(Cast(dr("Boxes"), TypeCode.Int32, False))
        FarmOrderLine.Pack = CInt(Cast(dr("Pack"), TypeCode.Int32, False))
        FarmOrderLine.Cost = CDec(Cast(dr("Cost"), TypeCode.Decimal, False))
        FarmOrderLine.BoxCode = CStr(Cast(dr("BoxCode"), TypeCode.String, False))
        FarmOrderLine.VendorId = CInt(Cast(dr("VendorId"), TypeCode.Int32, False))
        FarmOrderLine.ComponentId = CInt(Cast(dr("ComponentId"), TypeCode.Int32, False))
        FarmOrderLine.CreatedBy = CStr(Cast(dr("CreatedBy"), TypeCode.String, False))
        FarmOrderLine.DateCreated = CDate(Cast(dr("DateCreated"), TypeCode.DateTime, False))
        ' SELECT * returns whatever columns the table has, so BoxesInPO is read only when present.
        ' Otherwise the property keeps its default.
        If dt.Columns.Contains("BoxesInPO") Then FarmOrderLine.BoxesInPO = CInt(Cast(dr("BoxesInPO"), TypeCode.Int32, False))
        Return FarmOrderLine
    End Function

    ''' <summary>
    ''' Brings the farm line in step with the purchase order line made from it: the farm line is
    ''' now sourced from the order's vendor at the line's cost per unit. Its Boxes stay the sale's
    ''' demand (the callers keep BoxesInPO). Runs on the caller's command, so it commits or rolls
    ''' back with the order.
    ''' </summary>
    Protected Sub RecalculateFarmOrderLines(ByVal FarmOrderLine As FarmOrderLine, ByVal PurchaseOrder As ProductPurchaseOrder,
                                            ByVal PurchaseOrderLine As ProductPurchaseOrderLine, ByRef Command As SqlCommand)
        ' A missing farm line is a no-op, and nothing is written to the database.
        If FarmOrderLine Is Nothing Then Return
        ' The object is updated as well as the row, so the caller's in-memory line matches what
        ' the UPDATE writes.
        FarmOrderLine.VendorId = PurchaseOrder.VendorId
        FarmOrderLine.Cost = CDec(PurchaseOrderLine.CostPerUnit)

        Command.CommandType = CommandType.Text
        ' Only VendorId and Cost change. Boxes, Pack and BoxCode on the farm line are left as they
        ' were.
        Command.CommandText = "UPDATE tblFarmLines SET VendorId = @VendorId, Cost = @Cost WHERE SubLineId = @SubLineId"
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@VendorId", FarmOrderLine.VendorId)
        Command.Parameters.AddWithValue("@Cost", FarmOrderLine.Cost)
        Command.Parameters.AddWithValue("@SubLineId", FarmOrderLine.SubLineId)
        ' An unknown SubLineId updates zero rows and raises no error.
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

#End Region

#Region "Modification report"

    ''' <summary>Writes one tblFlowerOrdersAndChanges row per item on the caller's command and transaction.</summary>
    Protected Sub SaveModificationReportItems(ByVal FlowerOrderId As Integer, ByVal ModificationReportItems As List(Of ModificationReportItem), ByRef Command As SqlCommand)
        ' Nothing means there is nothing to log. An empty list reaches the loop, inserts no rows,
        ' and only clears the parameters.
        If ModificationReportItems Is Nothing Then Return
        Command.CommandType = CommandType.Text
        ' LogDate comes from the server's GETDATE() at insert time. The item's CreationDate, set
        ' in AddModificationReportItem, is not written.
        Command.CommandText = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate)" &
                              " VALUES (@FlowerOrderId, @ChangedBy, @FieldName, @OldValue, @NewValue, @Product, GETDATE())"
        For Each Item As ModificationReportItem In ModificationReportItems
            ' Parameters are cleared on every pass, because adding @FlowerOrderId a second time to
            ' the same command would give duplicate parameter names.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@FlowerOrderId", FlowerOrderId)
            ' A Nothing value becomes DBNull through If(CObj(x), DBNull.Value), but an empty
            ' string is stored as an empty string.
            Command.Parameters.AddWithValue("@ChangedBy", If(CObj(Item.CreatedBy), DBNull.Value))
            Command.Parameters.AddWithValue("@FieldName", If(CObj(Item.FieldName), DBNull.Value))
            Command.Parameters.AddWithValue("@OldValue", If(CObj(Item.OldValue), DBNull.Value))
            Command.Parameters.AddWithValue("@NewValue", If(CObj(Item.NewValue), DBNull.Value))
            ' Product is handled differently from the other fields: both Nothing and "" become
            ' NULL. Header items pass "", so their Product column is stored as NULL.
            Command.Parameters.AddWithValue("@Product", If(String.IsNullOrEmpty(Item.Product), DBNull.Value, CObj(Item.Product)))
            Command.ExecuteNonQuery()
        Next
        Command.Parameters.Clear()
    End Sub

    ''' <summary>The header changes of an edited flower order against its stored copy, then the changes of each stored line (matched by Id).</summary>
    Protected Function GetFlowerPurchaseOrderModificationReportItems(ByVal FlowerPurchaseOrder As FlowerPurchaseOrder) As List(Of ModificationReportItem)
        ' The stored copy is reloaded to serve as the old values. The comparison only finds
        ' differences while the database still holds the pre-edit order, so this must run before
        ' the edit is written.
        Dim Original As FlowerPurchaseOrder = GetFlowerPurchaseOrder(FlowerPurchaseOrder.Id)
        ' The header items come first. If no stored order is found, this returns an empty list and
        ' the method returns it unchanged below.
        Dim Items As List(Of ModificationReportItem) = GetPurchaseOrderHeaderModificationReportItems(Original, FlowerPurchaseOrder, FlowerPurchaseOrder.ModifiedBy)
        ' With no lines on either side, only header changes are reported.
        If Original Is Nothing OrElse Original.Lines Is Nothing OrElse FlowerPurchaseOrder.Lines Is Nothing Then Return Items
        For Each Line As FlowerPurchaseOrderLine In FlowerPurchaseOrder.Lines
            ' Lines are paired by Id. A line added in the edit has no stored match and is skipped.
            ' A line removed in the edit is never visited, so neither case is logged.
            Dim OriginalLine As FlowerPurchaseOrderLine = Original.Lines.FirstOrDefault(Function(l) l.Id = Line.Id)
            If OriginalLine IsNot Nothing Then
                ' A line without a Flower gets "" as its product, which
                ' SaveModificationReportItems stores as NULL.
                Dim Product As String = If(Line.Flower Is Nothing, "", Line.Flower.CompleteName)
                AddModificationReportLineItems(Items, OriginalLine, Line, Product, FlowerPurchaseOrder.ModifiedBy)
            End If
        Next
        Return Items
    End Function

    ''' <summary>The header changes of an edited product order against its stored copy, then the changes of each stored line (matched by Id).</summary>
    Protected Function GetProductPurchaseOrderModificationReportItems(ByVal ProductPurchaseOrder As ProductPurchaseOrder) As List(Of ModificationReportItem)
        Dim Original As ProductPurchaseOrder = GetProductPurchaseOrder(ProductPurchaseOrder.Id)
        Dim Items As List(Of ModificationReportItem) = GetPurchaseOrderHeaderModificationReportItems(Original, ProductPurchaseOrder, ProductPurchaseOrder.ModifiedBy)
        If Original Is Nothing OrElse Original.Lines Is Nothing OrElse ProductPurchaseOrder.Lines Is Nothing Then Return Items
        For Each Line As ProductPurchaseOrderLine In ProductPurchaseOrder.Lines
            Dim OriginalLine As ProductPurchaseOrderLine = Original.Lines.FirstOrDefault(Function(l) l.Id = Line.Id)
            If OriginalLine IsNot Nothing Then
                ' Product lines use the line's Name as the product label, whereas flower lines use
                ' the flower's CompleteName.
                AddModificationReportLineItems(Items, OriginalLine, Line, Line.Name, ProductPurchaseOrder.ModifiedBy)
            End If
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Edited is dereferenced without a check, so only Original may be Nothing.
    ''' </summary>
    Private Shared Function GetPurchaseOrderHeaderModificationReportItems(ByVal Original As ThinPurchaseOrder, ByVal Edited As ThinPurchaseOrder, ByVal ChangedBy As String) As List(Of ModificationReportItem)
        Dim Items As New List(Of ModificationReportItem)
        If Original Is Nothing Then Return Items
        ' Vendors are compared as id text. For example, changing vendor 12 to 15 logs "12" → "15",
        ' not the vendor names.
        AddModificationReportItem(Items, "Vendor", Original.VendorId.ToString, Edited.VendorId.ToString, "", ChangedBy)
        ' Only the short date string is compared, so a change of time on the same day logs
        ' nothing. The text follows the current culture.
        AddModificationReportItem(Items, "Due Date", Original.DueDate.ToShortDateString, Edited.DueDate.ToShortDateString, "", ChangedBy)
        AddModificationReportItem(Items, "Reference", Original.Reference, Edited.Reference, "", ChangedBy)
        AddModificationReportItem(Items, "Invoice Number", Original.InvoiceNumber, Edited.InvoiceNumber, "", ChangedBy)
        AddModificationReportItem(Items, "Comments", Original.Comments, Edited.Comments, "", ChangedBy)
        Return Items
    End Function

    ''' <summary>
    ''' The same four fields are compared for flower and product lines, through their common
    ''' PurchaseOrderLine base.
    ''' </summary>
    Private Shared Sub AddModificationReportLineItems(ByVal Items As List(Of ModificationReportItem), ByVal Original As PurchaseOrderLine, ByVal Edited As PurchaseOrderLine, ByVal Product As String, ByVal ChangedBy As String)
        AddModificationReportItem(Items, "Boxes", Original.Boxes.ToString, Edited.Boxes.ToString, Product, ChangedBy)
        AddModificationReportItem(Items, "Box Code", Original.BoxCode, Edited.BoxCode, Product, ChangedBy)
        AddModificationReportItem(Items, "Pack", Original.Pack.ToString, Edited.Pack.ToString, Product, ChangedBy)
        AddModificationReportItem(Items, "Cost Per Unit", Original.CostPerUnit.ToString, Edited.CostPerUnit.ToString, Product, ChangedBy)
    End Sub

    ''' <summary>Adds an item when the trimmed values differ; an empty value is logged as "-".</summary>
    Private Shared Sub AddModificationReportItem(ByVal Items As List(Of ModificationReportItem), ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal Product As String, ByVal ChangedBy As String)
        ' Values are trimmed before comparing. For example, "ABC " against "ABC" logs nothing, and
        ' Nothing against "" logs nothing either.
        Dim OldText As String = If(OldValue, "").Trim()
        Dim NewText As String = If(NewValue, "").Trim()
        If OldText = NewText Then Return
        ' An emptied or newly filled field shows "-" on the empty side. For example, Reference
        ' Nothing → "R1" logs OldValue "-" and NewValue "R1".
        Items.Add(New ModificationReportItem With {.FieldName = FieldName, .OldValue = If(OldText = "", "-", OldText),
                                                   .NewValue = If(NewText = "", "-", NewText), .Product = Product,
                                                   .CreatedBy = ChangedBy, .CreationDate = Now})
    End Sub

#End Region

#Region "Standing orders"

    ''' <summary>Builds one flower standing order line from the reader row, with its flower and weekday boxes.</summary>
    Private Function LoadFlowerPurchaseStandingOrderLine(ByVal DataReader As IDataReader) As FlowerPurchaseStandingOrderLine
        Dim Line As New FlowerPurchaseStandingOrderLine
        Dim FlowersDBManager As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnString)
        Line.Id = CInt(Cast(DataReader("PurchaseStandingOrderLineId"), TypeCode.Int32, False))
        Line.StandingOrderId = CInt(Cast(DataReader("StandingOrderId"), TypeCode.Int32, False))
        ' TypeId is read with a plain CInt, unlike the other columns, so a DBNull there throws an
        ' InvalidCastException.
        Line.Flower = FlowersDBManager.GetFlower(CInt(DataReader("TypeId")), CInt(Cast(DataReader("VarietyId"), TypeCode.Int32, False)),
                                                 CInt(Cast(DataReader("GradeId"), TypeCode.Int32, False)), CInt(Cast(DataReader("ColorId"), TypeCode.Int32, False)))
        Line.BoxCode = CStr(Cast(DataReader("BoxCode"), TypeCode.String, False))
        Line.Pack = CInt(Cast(DataReader("Pack"), TypeCode.Int32, False))
        ' CostUnit is read as an Int32, while CostPerUnit and Cost are read as Doubles.
        Line.CostUnit = CInt(Cast(DataReader("CostUnit"), TypeCode.Int32, False))
        Line.CostPerUnit = CDbl(Cast(DataReader("CostPerUnit"), TypeCode.Double, False))
        Line.Stems = CInt(Cast(DataReader("Stems"), TypeCode.Int32, False))
        Line.Boxes = CInt(Cast(DataReader("Boxes"), TypeCode.Int32, False))
        Line.Cost = CDbl(Cast(DataReader("Cost"), TypeCode.Double, False))
        Line.CustomerId = CInt(Cast(DataReader("CustomerId"), TypeCode.Int32, False))
        Line.SaleStandingOrderId = CInt(Cast(DataReader("SaleStandingOrderId"), TypeCode.Int32, False))
        ' The Days list is always looked up as a flower line, whatever the line's data says.
        Line.Days = GetPurchaseStandingOrderLineDays(Line.Id, POTypes.Flowers)
        Return Line
    End Function

    ''' <summary>
    ''' The weekday boxes of one standing order line: flower lines (POTypes.Flowers) from
    ''' tblFlowerPurchaseStandingOrderLinesAndDays, any other type from the product table.
    ''' </summary>
    Public Function GetPurchaseStandingOrderLineDays(ByVal PurchaseStandingOrderLineId As Integer, ByVal POType As POTypes) As List(Of PurchaseStandingOrderLineDay)
        ' The prefix picks both the table and the id column. For example, POTypes.Flowers reads
        ' tblFlowerPurchaseStandingOrderLinesAndDays, and any other value reads
        ' tblProductPurchaseStandingOrderLinesAndDays. Only these two literals are concatenated,
        ' and the line id stays a parameter.
        Dim Prefix As String = If(POType = POTypes.Flowers, "Flower", "Product")
        Dim Days As New List(Of PurchaseStandingOrderLineDay)
        ' This uses its own connection rather than a caller's command, so it runs outside any
        ' transaction the caller holds.
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand()
            cmd.Connection = cn
            ' The alias gives both tables' day id the same column name, so the reader below works
            ' for either.
            cmd.CommandText = "SELECT " & Prefix & "PurchaseStandingOrderLineDayId AS StandingOrderLineDayId, PurchaseStandingOrderLineId, [DayOfWeek], Boxes" &
                              " FROM tbl" & Prefix & "PurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = @LineId"
            cmd.Parameters.AddWithValue("@LineId", PurchaseStandingOrderLineId)
            cn.Open()
            ' A line with no day rows yields an empty list, never Nothing.
            Using dr As SqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Days.Add(New PurchaseStandingOrderLineDay With {
                        .StandingOrderLineDayId = CInt(dr("StandingOrderLineDayId")),
                        .StandingOrderLineId = CInt(dr("PurchaseStandingOrderLineId")),
                        .DayOfWeek = CInt(Cast(dr("DayOfWeek"), TypeCode.Int32, False)),
                        .Boxes = CInt(Cast(dr("Boxes"), TypeCode.Int32, False))})
                End While
            End Using
        End Using
        ' Days are returned in whatever order the query returns them, because the SQL has no ORDER
        ' BY.
        Return Days
    End Function

    ''' <summary>The product standing order header (tblFlowerPurchaseStandingOrders) with its lines and weekdays; Nothing when not found or on a read failure.</summary>
    Public Function GetProductPurchaseStandingOrder(ByVal ProductPurchaseStandingOrderId As Integer) As ProductPurchaseStandingOrder
        Dim result As ProductPurchaseStandingOrder = Nothing
        Try
            Using cn As New SqlConnection(ConnString), cmd As New SqlCommand()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM tblFlowerPurchaseStandingOrders WHERE FlowerPurchaseStandingOrderId = @Id"
                cmd.Parameters.AddWithValue("@Id", ProductPurchaseStandingOrderId)
                cn.Open()
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    ' Only the first matching row is read. No row leaves result as Nothing, so
                    ' lines and days are not loaded.
                    If dr.Read() Then
                        result = New ProductPurchaseStandingOrder
                        result.Id = CInt(dr("FlowerPurchaseStandingOrderId"))
                        result.Reference = CStr(Cast(dr("Reference"), TypeCode.String, False))
                        result.VendorId = CInt(Cast(dr("VendorId"), TypeCode.Int32, False))
                        ' The stored number is cast straight to POTypes, and the value is not
                        ' checked against the enum's members.
                        result.POType = CType(CInt(Cast(dr("POType"), TypeCode.Int32, False)), POTypes)
                        result.StartDate = CDate(Cast(dr("StartDate"), TypeCode.DateTime, False))
                        result.EndDate = CDate(Cast(dr("EndDate"), TypeCode.DateTime, False))
                        result.IsActive = CBool(Cast(dr("IsActive"), TypeCode.Boolean, False))
                        result.Comments = CStr(Cast(dr("Comments"), TypeCode.String, False))
                        result.DateType = CInt(Cast(dr("DateType"), TypeCode.Int32, False))
                        result.CreatedBy = CStr(Cast(dr("CreatedBy"), TypeCode.String, False))
                        result.CreationDate = CDate(Cast(dr("DateCreated"), TypeCode.DateTime, False))
                        result.DateTransferred = CDate(Cast(dr("DateTransferred"), TypeCode.DateTime, False))
                    End If
                End Using
            End Using
            ' Lines and days are loaded after the header's reader and connection have been closed.
            If result IsNot Nothing Then
                result.Lines = GetProductPurchaseStandingOrderLines(result.Id)
                result.Days = GetFlowerPurchaseStandingOrderWeekDays(result.Id)
            End If
        Catch ex As Exception
            ' Any exception, including one from loading lines or days, discards the header already
            ' read. The caller only sees Nothing.
            result = Nothing
        End Try
        Return result
    End Function

#End Region

#Region "Flower order shipments"

    ''' <summary>The shipment header (tblFlowerOrderShipments) with its agency, carrier and destination ids; Nothing when the Id is not found.</summary>
    Public Function GetThinFlowerOrderShipment(ByVal FlowerOrderShipmentId As Integer) As ThinFlowerOrderShipment
        Dim dt As New DataTable
        ' This uses its own connection, so it does not take part in a caller's transaction.
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblFlowerOrderShipments WHERE FlowerOrderShipmentId = @Id", cn)
            cmd.Parameters.AddWithValue("@Id", FlowerOrderShipmentId)
            cn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
        End Using
        ' An unknown Id returns Nothing, while a found row is mapped from the first row only.
        If dt.Rows.Count = 0 Then Return Nothing

        Dim row As DataRow = dt.Rows(0)
        Dim Shipment As New ThinFlowerOrderShipment
        Shipment.Id = CInt(row("FlowerOrderShipmentId"))
        Shipment.AWBNumber = CStr(Cast(row("AWBNumber"), TypeCode.String, False))
        ' Vendor, Carrier and Company are built with only their Id set from the row. Their other
        ' properties keep their defaults until loaded elsewhere.
        Shipment.Vendor = New Vendor With {.Id = CInt(Cast(row("CargoAgencyId"), TypeCode.Int32, False))}
        Shipment.Carrier = New ThinCarrier With {.Id = CInt(Cast(row("CarrierId"), TypeCode.Int32, False))}
        Shipment.Company = New JalriNo.Companies.BusinessEntities.ThinCompany With {.Id = CInt(Cast(row("DestinationCompanyId"), TypeCode.Int32, False))}
        Shipment.DateCreated = CDate(Cast(row("DateCreated"), TypeCode.DateTime, False))
        Shipment.CreatedBy = CStr(Cast(row("CreatedBy"), TypeCode.String, False))
        Shipment.ShipmentDate = CDate(Cast(row("ShipmentDate"), TypeCode.DateTime, False))
        Shipment.Comments = CStr(Cast(row("Comments"), TypeCode.String, False))
        ' The True argument and the If(..., 0) fallback turn a missing cost into 0. For example, a
        ' NULL AgencyCost gives AgencyCost 0.
        Shipment.AgencyCost = CDbl(If(Cast(row("AgencyCost"), TypeCode.Double, True), 0))
        Shipment.CarrierCost = CDbl(If(Cast(row("CarrierCost"), TypeCode.Double, True), 0))
        ' The SentToCompanyId column is stored in the property SenToCompanyId.
        Shipment.SenToCompanyId = CInt(Cast(row("SentToCompanyId"), TypeCode.Int32, False))
        ' DateClosed and ClosedBy are read only when SELECT * returns those columns. Otherwise
        ' both keep their defaults.
        If dt.Columns.Contains("DateClosed") Then Shipment.DateClosed = CDate(Cast(row("DateClosed"), TypeCode.DateTime, False))
        If dt.Columns.Contains("ClosedBy") Then Shipment.ClosedBy = CStr(Cast(row("ClosedBy"), TypeCode.String, False))
        Return Shipment
    End Function

#End Region

End Class
