' DBManagerSales: the order, line and store-order loaders, the line child savers (products,
' sublines, stores), the order change log and the approval-status calls. They read and write
' tblOrders, tblOrderLines, tblOrderLinesProducts, tblOrderSubLines, tblOrderLinesAndCustomers,
' tblStoreOrders and tblOrdersAndChanges.
Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' The base class receives the main connection string, and TVConnectionString keeps the second
    ''' one.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, ByVal TVConnectionString As String)
        MyBase.New(ConnectionString)
        Me.TVConnectionString = TVConnectionString
    End Sub

#Region "Order change log"

    ''' <summary>
    ''' Saves report items on the caller's command and transaction. Each item carries its order id
    ''' in Id, as the callers set it.
    ''' </summary>
    Public Function SaveModificationReportItems(ByVal ModificationReportItems As List(Of ModificationReportItem), ByRef Command As SqlCommand) As Boolean
        ' Items are grouped by their Id, so each order's items go to the per-order overload in one
        ' call. The caller's connection and transaction are passed through, so the log rows commit
        ' or roll back with the caller's own work. An empty list forms no group and writes
        ' nothing.
        For Each OrderItems In ModificationReportItems.GroupBy(Function(item) item.Id)
            SaveModificationReportItems(OrderItems.Key, OrderItems.ToList(), Command.Connection, Command.Transaction)
        Next
        ' True comes back once the loop ends; the results of the per-order saves are not combined
        ' into it.
        Return True
    End Function

    Public Function InsertOrderChange(ByVal OrderId As Integer, ByVal ChangedBy As String, ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal Product As String, ByVal LineId As Integer, ByVal StoreId As Integer) As Boolean
        ' The command is opened without a transaction, so the single log row is written and kept
        ' at once, apart from any other work.
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand()
            Connection.Open()
            Command.Connection = Connection
            ' The string arguments bind to the Object parameters of the overload below, where
            ' ChangeText passes strings through as they are.
            Return InsertOrderChange(OrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LineId, StoreId, Command)
        End Using
    End Function

    ''' <summary>Logs one change. A value that is no plain value (a list of line vendors) is logged as its JSON.</summary>
    Public Function InsertOrderChange(ByVal OrderId As Integer, ByVal ChangedBy As String, ByVal FieldName As String, ByVal OldValue As Object, ByVal NewValue As Object, ByVal Product As String, ByVal LineId As Integer, ByVal StoreId As Integer, ByRef Command As SqlCommand) As Boolean
        ' Both values go through ChangeText, so an Integer 5 is logged as "5" and a list of line
        ' vendors as the text of a JSON array.
        Dim Item As New ModificationReportItem With {.CreatedBy = ChangedBy, .FieldName = FieldName, .OldValue = ChangeText(OldValue), .NewValue = ChangeText(NewValue),
                                                     .Product = Product, .LineId = LineId, .StoreId = StoreId}
        ' Command.Transaction may be Nothing, as with the overload above; the row is then written
        ' outside any transaction.
        Return SaveModificationReportItems(OrderId, New List(Of ModificationReportItem) From {Item}, Command.Connection, Command.Transaction)
    End Function

    Public Shared Function ChangeText(ByVal Value As Object) As String
        ' Strings, numbers, dates, booleans and enums implement IConvertible and become text
        ' through CStr; Nothing takes the same path. Anything else, such as a list or a custom
        ' object, is serialized with Json.NET, so its log text holds its public members.
        If Value Is Nothing OrElse TypeOf Value Is IConvertible Then Return CStr(Value)
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Value)
    End Function

#End Region

#Region "Loaders"

    ''' <summary>Builds a ThinSaleOrder from the current tblOrders row. ReturnedId, when numeric, is kept on the order.</summary>
    Protected Function LoadThinSaleOrder(ByVal DataReader As IDataReader, ByVal ReturnedId As String) As ThinSaleOrder
        ' The order is filled only from the columns of the current row, and nothing else is
        ' queried here; callers that need lines or store orders use LoadSaleOrder.
        Dim SaleOrder As New ThinSaleOrder
        ' OrderId is read with a plain CInt, so it must be present and not NULL; the other columns
        ' pass through Cast first.
        SaleOrder.Id = CInt(DataReader("OrderId"))
        SaleOrder.CompanyId = CInt(Cast(DataReader("CompanyId"), TypeCode.Int32, False))
        SaleOrder.InvoiceId = CInt(Cast(DataReader("InvoiceId"), TypeCode.Int32, False))
        ' Customer and Carrier are built with only their Id, so names and other details are not
        ' loaded here. CustomerId repeats the same Id.
        SaleOrder.Customer = New ThinCustomer With {.Id = CInt(Cast(DataReader("CustomerId"), TypeCode.Int32, False))}
        SaleOrder.CustomerId = SaleOrder.Customer.Id
        SaleOrder.Carrier = New ThinCarrier With {.Id = CInt(Cast(DataReader("CarrierId"), TypeCode.Int32, False))}
        SaleOrder.DueDate = CDate(Cast(DataReader("DueDate"), TypeCode.DateTime, False))
        SaleOrder.DeliveryDate = CDate(Cast(DataReader("DeliveryDate"), TypeCode.DateTime, False))
        SaleOrder.FulFillmentDate = Cast(DataReader("FulFillmentDate"), TypeCode.DateTime, True)
        SaleOrder.PONumber = CStr(Cast(DataReader("PONumber"), TypeCode.String, False)).Trim()
        SaleOrder.FinalCustomerPONumber = CStr(Cast(DataReader("FinalCustomerPONumber"), TypeCode.String, False))
        ' Single quotes are stripped from the stored cutoff text before trimming, so a stored
        ' '5:00 PM' becomes 5:00 PM.
        SaleOrder.CutoffTime = CStr(Cast(DataReader("CutoffTime"), TypeCode.String, False)).Replace("'", "").Trim()
        SaleOrder.Comments = CStr(Cast(DataReader("Comments"), TypeCode.String, False)).Trim()
        SaleOrder.DateCreated = CDate(Cast(DataReader("DateCreated"), TypeCode.DateTime, False))
        SaleOrder.CreatedBy = CStr(Cast(DataReader("CreatedBy"), TypeCode.String, False)).Trim()
        SaleOrder.SalesPerson = CStr(Cast(DataReader("SalesPerson"), TypeCode.String, False)).Trim()
        SaleOrder.SaleTypeId = CInt(Cast(DataReader("SaleTypeId"), TypeCode.Int32, False))
        SaleOrder.Released = CBool(Cast(DataReader("Released"), TypeCode.Boolean, False))
        ' The StoreAssigned column fills the Allocated property.
        SaleOrder.Allocated = CBool(Cast(DataReader("StoreAssigned"), TypeCode.Boolean, False))
        SaleOrder.ShippingMode = CInt(Cast(DataReader("ShippingMode"), TypeCode.Int32, False))
        SaleOrder.InvoicingMode = CInt(Cast(DataReader("InvoicingMode"), TypeCode.Int32, False))
        SaleOrder.SalesProgram = CInt(Cast(DataReader("SalesProgram"), TypeCode.Int32, False))
        SaleOrder.LabelPrintingMode = CInt(Cast(DataReader("LabelPrintingMode"), TypeCode.Int32, False))
        SaleOrder.StoreAllocationEnabled = CBool(Cast(DataReader("StoreAllocationEnabled"), TypeCode.Boolean, False))
        ' -1 marks a missing final customer or standing order day, as the insert writes NULL for -1.
        SaleOrder.FinalCustomerId = If(IsDBNull(DataReader("FinalCustomerId")), -1, CInt(DataReader("FinalCustomerId")))
        SaleOrder.StandingOrderDayOfWeek = If(IsDBNull(DataReader("StandingOrderDayOfWeek")), -1, CInt(DataReader("StandingOrderDayOfWeek")))
        SaleOrder.CustomerVendorAccountNumberId = Cast(DataReader("CustomerVendorAccountId"), TypeCode.Int32, True)
        SaleOrder.SaleOrderRelationShipMode = CInt(Cast(DataReader("SaleOrderRelationshipMode"), TypeCode.Int32, False))
        SaleOrder.NumberOfinvoices = Cast(DataReader("NumberOfInvoices"), TypeCode.Int32, True)
        SaleOrder.SaleStandingOrderId = Cast(DataReader("SaleStandingOrderId"), TypeCode.Int32, True)
        SaleOrder.BillToId = CInt(Cast(DataReader("BillToId"), TypeCode.Int32, False))
        SaleOrder.CustomerCode = CStr(Cast(DataReader("CustomerCode"), TypeCode.String, True))
        SaleOrder.Tags = CStr(Cast(DataReader("Tags"), TypeCode.String, False))
        SaleOrder.PrebookType = Cast(DataReader("PrebookType"), TypeCode.Int32, True)
        ' A null IsRealOrder counts as a real order.
        SaleOrder.IsRealOrder = IsDBNull(DataReader("IsRealOrder")) OrElse CBool(DataReader("IsRealOrder"))
        SaleOrder.RelatedOrderId = Cast(DataReader("RelatedOrderId"), TypeCode.Int32, True)
        SaleOrder.IsMaster = CBool(Cast(DataReader("IsMaster"), TypeCode.Boolean, False))
        SaleOrder.WeekDay = Cast(DataReader("WeekDay"), TypeCode.Int32, True)
        SaleOrder.Ocurrency = Cast(DataReader("Ocurrency"), TypeCode.Int32, True)
        SaleOrder.StartDate = Cast(DataReader("StartDate"), TypeCode.DateTime, True)
        SaleOrder.EndDate = Cast(DataReader("EndDate"), TypeCode.DateTime, True)
        SaleOrder.ShippingDay = Cast(DataReader("ShippingDay"), TypeCode.Int32, True)
        SaleOrder.IsAutoRenewal = Cast(DataReader("IsAutoRenewal"), TypeCode.Boolean, True)
        SaleOrder.Consecutive = CInt(Cast(DataReader("Consecutive"), TypeCode.Int32, False))
        SaleOrder.ThirdPartyService = CBool(Cast(DataReader("ThirdPartyService"), TypeCode.Boolean, False))
        ' Columns checked with HasColumn are read only when the result set has them. This lets one
        ' loader serve both SELECT * on tblOrders and queries with other column sets; an absent
        ' column leaves its property at the default.
        If HasColumn(DataReader, "Invoice") Then SaleOrder.Invoice = Cast(DataReader("Invoice"), TypeCode.Int32, True)
        If HasColumn(DataReader, "OrderReference") Then SaleOrder.OrderReference = CStr(Cast(DataReader("OrderReference"), TypeCode.String, False)).Trim()
        If HasColumn(DataReader, "VoidedBy") Then SaleOrder.VoidedBy = CStr(Cast(DataReader("VoidedBy"), TypeCode.String, False))
        If HasColumn(DataReader, "InvoiceIntegrationNumber") Then SaleOrder.InvoiceIntegrationNumber = CStr(Cast(DataReader("InvoiceIntegrationNumber"), TypeCode.String, True))
        ' Facility stays unset both when the column is missing and when it holds NULL.
        If HasColumn(DataReader, "FacilityId") AndAlso Not IsDBNull(DataReader("FacilityId")) Then SaleOrder.Facility = New Facility With {.Id = CInt(DataReader("FacilityId"))}
        Dim Id As Integer
        ' An empty or non-numeric ReturnedId fails TryParse and leaves ReturnedId at its default;
        ' "42" sets it to 42.
        If Integer.TryParse(ReturnedId, Id) Then SaleOrder.ReturnedId = Id
        Return SaleOrder
    End Function

    ''' <summary>The order of the current tblOrders row with its lines, store orders and adjustments (each read on its own connection).</summary>
    Protected Function LoadSaleOrder(ByVal DataReader As IDataReader, Optional ByVal ReturnedId As String = "") As SaleOrder
        ' BuildObjectFromBase turns the thin order into a full SaleOrder, and three separate reads
        ' follow. Loading many orders this way therefore costs several queries per order.
        Dim SaleOrder As SaleOrder = RuntimeObject.BuildObjectFromBase(Of SaleOrder)(LoadThinSaleOrder(DataReader, ReturnedId))
        ' ReturnedId is passed on to the line loader as well.
        SaleOrder.Lines = GetSaleOrderLines(SaleOrder.Id, ReturnedId)
        SaleOrder.StoreOrders = GetStoreOrders(SaleOrder.Id)
        SaleOrder.Adjustments = GetOrderAdjustments(SaleOrder.Id)
        Return SaleOrder
    End Function

    ''' <summary>The line of the current tblOrderLines row with its sublines and store splits.</summary>
    Protected Function LoadSaleOrderLine(ByVal DataReader As IDataReader) As SaleOrderLine
        ' This follows the same pattern as LoadSaleOrder: the thin line is promoted, then its
        ' sublines and store splits are fetched by line Id in two more reads.
        Dim SaleOrderLine As SaleOrderLine = RuntimeObject.BuildObjectFromBase(Of SaleOrderLine)(LoadThinSaleOrderLine(DataReader))
        SaleOrderLine.SubLines = GetSaleOrderSubLines(SaleOrderLine.Id)
        SaleOrderLine.SaleOrderLineStores = GetSaleOrderLineStores(SaleOrderLine.Id)
        Return SaleOrderLine
    End Function

    Public Function GetThinSaleOrder(ByVal OrderId As Integer) As ThinSaleOrder
        ' The lookup is by key, so at most one row can match.
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand("SELECT * FROM tblOrders WHERE OrderId = @OrderId", Connection)
            Command.Parameters.AddWithValue("@OrderId", OrderId)
            Connection.Open()
            Using Reader As SqlDataReader = Command.ExecuteReader()
                ' Returning inside the Using blocks still closes the reader and the connection.
                ' When no row is found, control falls through to Nothing.
                If Reader.Read() Then Return LoadThinSaleOrder(Reader, "")
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>The first tblOrders row of the customer with this PO number (and, when given, sales program and due day), read by Load; Nothing when none.</summary>
    Private Function FindOrder(Of T)(ByVal PONumber As String, ByVal Customer As ThinCustomer, ByVal SalesProgram As SalesProgram?, ByVal DueDate As Date?, ByVal Load As Func(Of IDataReader, T)) As T
        ' Optional filters are appended only for the arguments that have values, and ORDER BY is
        ' added last, so TOP 1 picks the lowest OrderId among the matches.
        Dim SQL As String = "SELECT TOP 1 * FROM tblOrders WHERE CustomerId = @CustomerId AND PONumber = @PONumber"
        If SalesProgram.HasValue Then SQL &= " AND SalesProgram = @SalesProgram"
        ' Due dates are compared by day only, so an order due in the afternoon matches a DueDate
        ' of the same day at any time.
        If DueDate.HasValue Then SQL &= " AND CAST(DueDate AS DATE) = @DueDate"
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand(SQL & " ORDER BY OrderId", Connection)
            Command.Parameters.AddWithValue("@CustomerId", Customer.Id)
            ' A Nothing PO number is sent as NULL. In SQL an equality test against NULL matches no
            ' row, so the result is then Nothing.
            Command.Parameters.AddWithValue("@PONumber", If(CType(PONumber, Object), DBNull.Value))
            If SalesProgram.HasValue Then Command.Parameters.AddWithValue("@SalesProgram", CInt(SalesProgram.Value))
            If DueDate.HasValue Then Command.Parameters.AddWithValue("@DueDate", DueDate.Value.Date)
            Connection.Open()
            Using Reader As SqlDataReader = Command.ExecuteReader()
                ' Load runs while this reader and connection are still open; LoadSaleOrder's
                ' further reads open connections of their own.
                If Reader.Read() Then Return Load(Reader)
            End Using
        End Using
        ' For a reference type T this is Nothing; the callers here pass SaleOrder or
        ' ThinSaleOrder.
        Return Nothing
    End Function

    Public Function GetSaleOrder(ByVal PONumber As String, ByVal Customer As ThinCustomer) As SaleOrder
        ' Passing Nothing for both filters searches by customer and PO number only.
        Return FindOrder(PONumber, Customer, Nothing, Nothing, Function(Reader) LoadSaleOrder(Reader))
    End Function

    Public Function GetSaleOrder(ByVal PONumber As String, ByVal SalesProgram As SalesProgram, ByVal DueDate As Date, ByVal Customer As ThinCustomer) As SaleOrder
        ' The SalesProgram and DueDate arguments arrive as nullable values that hold values, so
        ' both filters apply.
        Return FindOrder(PONumber, Customer, SalesProgram, DueDate, Function(Reader) LoadSaleOrder(Reader))
    End Function

    Public Function GetThinSaleOrder(ByVal PONumber As String, ByVal SalesProgram As SalesProgram, ByVal DueDate As Date, ByVal Customer As ThinCustomer) As ThinSaleOrder
        ' This works like the overload above but stops at the header row and does no line or store
        ' order reads.
        Return FindOrder(PONumber, Customer, SalesProgram, DueDate, Function(Reader) LoadThinSaleOrder(Reader, ""))
    End Function

    Protected Function LoadThinStoreOrder(ByVal DataReader As IDataReader) As ThinStoreOrder
        Dim StoreOrder As New ThinStoreOrder
        ' Only StoreOrderId, OrderId, StoreId, Boxes, DateCreated and CreatedBy are read
        ' unconditionally. Every other column is optional, so the loader works on any result set
        ' that carries those six.
        StoreOrder.Id = CInt(DataReader("StoreOrderId"))
        StoreOrder.SaleOrderId = CInt(DataReader("OrderId"))
        StoreOrder.StoreId = CInt(DataReader("StoreId"))
        ' Store is a customer reference that holds just the StoreId.
        StoreOrder.Store = New ThinCustomer With {.Id = StoreOrder.StoreId}
        ' Carrier is always an object, even when the column is missing or NULL, so callers can
        ' read Carrier.Id without a null check; in that case it keeps its default Id.
        StoreOrder.Carrier = New ThinCarrier
        If HasColumn(DataReader, "CarrierId") AndAlso Not IsDBNull(DataReader("CarrierId")) Then StoreOrder.Carrier.Id = CInt(DataReader("CarrierId"))
        If HasColumn(DataReader, "PONumber") Then StoreOrder.PONumber = CStr(Cast(DataReader("PONumber"), TypeCode.String, False))
        If HasColumn(DataReader, "DueDate") Then StoreOrder.DueDate = CDate(Cast(DataReader("DueDate"), TypeCode.DateTime, False))
        If HasColumn(DataReader, "EstimatedDelivery") Then StoreOrder.EstimatedDelivery = Cast(DataReader("EstimatedDelivery"), TypeCode.DateTime, True)
        If HasColumn(DataReader, "BOLAcceptedDate") Then StoreOrder.BOLAcceptedDate = CDate(Cast(DataReader("BOLAcceptedDate"), TypeCode.DateTime, False))
        If HasColumn(DataReader, "IsTemporary") Then StoreOrder.IsTemporary = CBool(Cast(DataReader("IsTemporary"), TypeCode.Boolean, False))
        If HasColumn(DataReader, "IsAllocated") Then StoreOrder.IsAllocated = CBool(Cast(DataReader("IsAllocated"), TypeCode.Boolean, False))
        ' Boxes is required, while Units and Amount are read only when present; the totals
        ' otherwise keep their defaults.
        StoreOrder.TotalBoxes = CInt(Cast(DataReader("Boxes"), TypeCode.Int32, False))
        If HasColumn(DataReader, "Units") Then StoreOrder.TotalUnits = CInt(Cast(DataReader("Units"), TypeCode.Int32, False))
        If HasColumn(DataReader, "Amount") Then StoreOrder.TotalAmount = CDec(Cast(DataReader("Amount"), TypeCode.Decimal, False))
        ' Each invoiced store order triggers one more query, on its own connection, for the
        ' integration number, so reading N invoiced store orders makes N such queries.
        If HasColumn(DataReader, "Invoice") AndAlso Not IsDBNull(DataReader("Invoice")) Then
            StoreOrder.InvoiceNumber = CInt(DataReader("Invoice"))
            StoreOrder.InvoiceIntegrationNumber = GetStoreOrderInvoiceIntegrationNumber(StoreOrder.Id)
        End If
        If HasColumn(DataReader, "NumberOfInvoices") AndAlso Not IsDBNull(DataReader("NumberOfInvoices")) Then StoreOrder.NumberOfinvoices = CInt(DataReader("NumberOfInvoices"))
        ' CreationDate is filled from the DateCreated column.
        StoreOrder.CreationDate = CDate(Cast(DataReader("DateCreated"), TypeCode.DateTime, False))
        StoreOrder.CreatedBy = CStr(Cast(DataReader("CreatedBy"), TypeCode.String, False))
        Return StoreOrder
    End Function

    ''' <summary>
    ''' With a Command, the read runs on that command's connection and transaction, and its
    ''' CommandText and parameters are overwritten. With Nothing, a connection and a command are
    ''' made here and disposed in the Finally block.
    ''' </summary>
    Private Function ReadStoreOrders(ByVal SQL As String, ByVal Id As Integer, ByVal Command As SqlCommand) As List(Of ThinStoreOrder)
        Dim StoreOrders As New List(Of ThinStoreOrder)
        Dim OwnConnection As SqlConnection = Nothing
        If Command Is Nothing Then
            OwnConnection = New SqlConnection(ConnString)
            OwnConnection.Open()
            Command = New SqlCommand With {.Connection = OwnConnection}
        End If
        Try
            Command.CommandText = SQL
            ' Parameters are cleared before the read so leftovers from the caller's previous
            ' statement cannot clash with @Id. They are cleared again afterwards so the command
            ' goes back empty.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@Id", Id)
            Using Reader As SqlDataReader = Command.ExecuteReader()
                While Reader.Read()
                    StoreOrders.Add(LoadThinStoreOrder(Reader))
                End While
            End Using
            Command.Parameters.Clear()
        Finally
            ' Both statements after Then belong to the single-line If, so a caller's command and
            ' connection are never disposed here.
            If OwnConnection IsNot Nothing Then OwnConnection.Dispose() : Command.Dispose()
        End Try
        Return StoreOrders
    End Function

    Public Function GetStoreOrders(ByVal SaleOrderId As Integer) As List(Of ThinStoreOrder)
        Return ReadStoreOrders("SELECT * FROM tblStoreOrders WHERE OrderId = @Id ORDER BY StoreOrderId", SaleOrderId, Nothing)
    End Function

    Public Function GetThinStoreOrder(ByVal StoreOrderId As Integer) As ThinStoreOrder
        ' The key lookup yields zero or one row, and FirstOrDefault turns zero rows into Nothing.
        Return ReadStoreOrders("SELECT * FROM tblStoreOrders WHERE StoreOrderId = @Id", StoreOrderId, Nothing).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The store order with its lines: the order's lines split to this store with boxes, each with
    ''' the store's boxes and price (LoadThinStoreOrderLine); Nothing when there is no such store order.
    ''' </summary>
    Public Function GetStoreOrder(ByVal StoreOrderId As Integer) As StoreOrder
        Dim Thin As ThinStoreOrder = GetThinStoreOrder(StoreOrderId)
        If Thin Is Nothing Then Return Nothing
        ' The thin store order is promoted and given a new, empty line list, which is filled
        ' below.
        Dim StoreOrder As StoreOrder = RuntimeObject.BuildObjectFromBase(Of StoreOrder)(Thin)
        StoreOrder.Lines = New List(Of ThinSaleOrderLine)
        ' The join ties each line of the order to the split row for this store order's StoreId and
        ' drops splits with zero boxes. It returns the store's boxes and price as StoreBoxes and
        ' StorePrice beside the line columns, for LoadThinStoreOrderLine.
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand(
            "SELECT tblOrderLinesAndCustomers.Boxes AS StoreBoxes, tblOrderLinesAndCustomers.Price AS StorePrice, tblOrderLines.* " &
            " FROM tblOrderLines INNER JOIN tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId " &
            " INNER JOIN tblStoreOrders ON tblOrderLines.OrderId = tblStoreOrders.OrderId AND tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId " &
            " WHERE tblStoreOrders.StoreOrderId = @StoreOrderId AND tblOrderLinesAndCustomers.Boxes > 0 ORDER BY tblOrderLines.LineId", Connection)
            Command.Parameters.AddWithValue("@StoreOrderId", StoreOrderId)
            Connection.Open()
            Using Reader As SqlDataReader = Command.ExecuteReader()
                While Reader.Read()
                    StoreOrder.Lines.Add(LoadThinStoreOrderLine(Reader))
                End While
            End Using
        End Using
        Return StoreOrder
    End Function

    Public Function GetStoreOrderInvoiceIntegrationNumber(ByVal StoreOrderId As Integer) As String
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand("SELECT TOP 1 InvoiceIntegrationNumber FROM tblInvoices WHERE StoreOrderId = @StoreOrderId", Connection)
            Command.Parameters.AddWithValue("@StoreOrderId", StoreOrderId)
            Connection.Open()
            ' ExecuteScalar gives Nothing when no invoice row exists and DBNull when the column is
            ' NULL.
            Dim Result As Object = Command.ExecuteScalar()
            ' Both of those cases give Nothing; any other value is converted to text and trimmed.
            Return If(Result Is Nothing OrElse IsDBNull(Result), Nothing, CStr(Result).Trim())
        End Using
    End Function

    ''' <summary>
    ''' Shipping once every box of the order is assigned, Packing once any box is produced,
    ''' Production before that, and None for an order without lines.
    ''' </summary>
    Public Function GetSaleOrderStatus(ByVal OrderId As Integer) As OrderStatus
        ' An aggregate without GROUP BY always returns exactly one row, so Read succeeds even for
        ' an order without lines. ISNULL turns the empty sums into 0, and COUNT(*) then gives 0
        ' lines.
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand("SELECT COUNT(*) AS Lines, ISNULL(SUM(Boxes),0) AS Boxes, ISNULL(SUM(BoxesProduced),0) AS Produced, ISNULL(SUM(BoxesAssigned),0) AS Assigned FROM tblOrderLines WHERE OrderId = @OrderId", Connection)
            Command.Parameters.AddWithValue("@OrderId", OrderId)
            Connection.Open()
            Using Reader As SqlDataReader = Command.ExecuteReader()
                Reader.Read()
                Return OrderStatusOf(CInt(Reader("Lines")), CInt(Reader("Boxes")), CInt(Reader("Produced")), CInt(Reader("Assigned")))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The checks run in order, so a fully assigned order is Shipping even when boxes are also
    ''' produced. With 3 lines, 10 boxes, 4 produced and 10 assigned the result is Shipping. With 6
    ''' assigned it is Packing, and with 0 produced and 0 assigned it is Production.
    ''' </summary>
    Public Shared Function OrderStatusOf(ByVal Lines As Integer, ByVal Boxes As Integer, ByVal BoxesProduced As Integer, ByVal BoxesAssigned As Integer) As OrderStatus
        If Lines = 0 Then Return OrderStatus.None
        ' BoxesAssigned must be positive, so lines totalling 0 boxes never reach Shipping. They
        ' are Packing when something is produced and Production otherwise.
        If BoxesAssigned > 0 AndAlso BoxesAssigned >= Boxes Then Return OrderStatus.Shipping
        If BoxesProduced > 0 Then Return OrderStatus.Packing
        Return OrderStatus.Production
    End Function

    ''' <summary>
    ''' Required columns are read directly. StoreName, Approved and ApprovedBy are optional, so
    ''' queries without them still load.
    ''' </summary>
    Protected Function LoadSpecialOrder(ByVal DataReader As IDataReader) As SpecialOrder
        Dim SpecialOrder As New SpecialOrder
        SpecialOrder.Id = CInt(DataReader("SpecialOrderId"))
        SpecialOrder.SpecialOrderNumber = CInt(Cast(DataReader("SpecialOrderNumber"), TypeCode.Int32, False))
        SpecialOrder.DeliveryDate = CDate(Cast(DataReader("DeliveryDate"), TypeCode.DateTime, False))
        SpecialOrder.ShipTo = New ThinCustomer With {.Id = CInt(Cast(DataReader("ShipToId"), TypeCode.Int32, False))}
        ' Without this column ShipTo holds only its Id.
        If HasColumn(DataReader, "StoreName") Then SpecialOrder.ShipTo.Name = CStr(Cast(DataReader("StoreName"), TypeCode.String, False))
        SpecialOrder.CreatedBy = CStr(Cast(DataReader("CreatedBy"), TypeCode.String, False))
        SpecialOrder.CreationDate = CDate(Cast(DataReader("DateCreated"), TypeCode.DateTime, False))
        SpecialOrder.ContactName = CStr(Cast(DataReader("ContactName"), TypeCode.String, False))
        SpecialOrder.ContactPhone = CStr(Cast(DataReader("ContactPhone"), TypeCode.String, False))
        SpecialOrder.ContactMobile = CStr(Cast(DataReader("ContactMobile"), TypeCode.String, False))
        SpecialOrder.Email = CStr(Cast(DataReader("Email"), TypeCode.String, False))
        SpecialOrder.Comments = CStr(Cast(DataReader("Comments"), TypeCode.String, False))
        SpecialOrder.ConfirmationNumber = CStr(Cast(DataReader("ConfirmationNumber"), TypeCode.String, False))
        SpecialOrder.IsVoid = CBool(Cast(DataReader("IsVoid"), TypeCode.Boolean, False))
        SpecialOrder.LabelsPrinted = Cast(DataReader("LabelsPrinted"), TypeCode.Int32, True)
        SpecialOrder.DateLabelsPrinted = Cast(DataReader("DateLabelsPrinted"), TypeCode.DateTime, True)
        SpecialOrder.LastDateLabelsPrinted = CDate(Cast(DataReader("LastDateLabelsPrinted"), TypeCode.DateTime, False))
        SpecialOrder.ReOpenBy = CStr(Cast(DataReader("ReOpenBy"), TypeCode.String, False))
        SpecialOrder.ReOpenDate = Cast(DataReader("ReOpenDate"), TypeCode.DateTime, True)
        If HasColumn(DataReader, "Approved") Then SpecialOrder.Approved = CDate(Cast(DataReader("Approved"), TypeCode.DateTime, False))
        If HasColumn(DataReader, "ApprovedBy") Then SpecialOrder.ApprovedBy = CStr(Cast(DataReader("ApprovedBy"), TypeCode.String, False))
        Return SpecialOrder
    End Function

#End Region

#Region "Line children"

    ''' <summary>
    ''' One store order per store of the order's lines (tblOrderLinesAndCustomers): boxes of an
    ''' existing store order are updated, a missing one is inserted. Runs on the caller's command.
    ''' </summary>
    Public Function SaveStoreOrders(ByVal SaleOrder As SaleOrder, ByVal Command As SqlCommand) As List(Of ThinStoreOrder)
        Dim Stores As New DataTable
        ' The caller's command may still carry parameters from its last statement, so they are
        ' cleared first.
        Command.Parameters.Clear()
        Command.CommandText = "SELECT tblOrderLinesAndCustomers.CustomerId AS StoreId, SUM(tblOrderLinesAndCustomers.Boxes) AS StoreBoxes, " &
                              " (SELECT MIN(StoreOrderId) FROM tblStoreOrders WHERE tblStoreOrders.OrderId = @OrderId AND tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId) AS StoreOrderId " &
                              " FROM tblOrderLinesAndCustomers INNER JOIN tblOrderLines ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId " &
                              " WHERE tblOrderLines.OrderId = @OrderId GROUP BY tblOrderLinesAndCustomers.CustomerId"
        Command.Parameters.AddWithValue("@OrderId", SaleOrder.Id)
        ' The whole result is loaded into a DataTable first, because the same command runs the
        ' inserts and updates next, and it cannot do that while its reader is open.
        Using Reader As SqlDataReader = Command.ExecuteReader()
            Stores.Load(Reader)
        End Using
        ' Only stores that appear in the splits are visited, so a store order whose store has no
        ' split left keeps its row and boxes. A store whose splits add up to 0 boxes still gets a
        ' store order.
        For Each Store As DataRow In Stores.Rows
            ' Parameters are rebuilt for every store, because one command serves both the insert
            ' and the update.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@OrderId", SaleOrder.Id)
            Command.Parameters.AddWithValue("@StoreId", Store("StoreId"))
            Command.Parameters.AddWithValue("@Boxes", Store("StoreBoxes"))
            ' A Nothing creator is written as NULL; the same @User fills both CreatedBy and
            ' AssignedBy on insert.
            Command.Parameters.AddWithValue("@User", If(CType(SaleOrder.CreatedBy, Object), DBNull.Value))
            If IsDBNull(Store("StoreOrderId")) Then
                ' The next id comes from GetNextID on the same command, so it is taken inside the
                ' caller's transaction.
                Command.Parameters.AddWithValue("@StoreOrderId", MyBase.GetNextID("tblStoreOrders", "StoreOrderId", Command))
                Command.CommandText = "INSERT INTO tblStoreOrders (StoreOrderId, OrderId, StoreId, CreatedBy, DateCreated, AssignedBy, DateAssigned, Boxes, ShippingMode, InvoicingMode) " &
                                      " VALUES (@StoreOrderId, @OrderId, @StoreId, @User, GETDATE(), @User, GETDATE(), @Boxes, @ShippingMode, @InvoicingMode)"
                ' Parameters can be added after CommandText is set, since they only need to exist
                ' before ExecuteNonQuery. A new store order copies the order's shipping and
                ' invoicing modes.
                Command.Parameters.AddWithValue("@ShippingMode", CInt(SaleOrder.ShippingMode))
                Command.Parameters.AddWithValue("@InvoicingMode", CInt(SaleOrder.InvoicingMode))
            Else
                Command.Parameters.AddWithValue("@StoreOrderId", Store("StoreOrderId"))
                ' An existing store order has only its Boxes refreshed; its other columns stay as
                ' they were.
                Command.CommandText = "UPDATE tblStoreOrders SET Boxes = @Boxes WHERE StoreOrderId = @StoreOrderId"
            End If
            Command.ExecuteNonQuery()
        Next
        Command.Parameters.Clear()
        ' The re-read runs on the caller's command, so it sees the rows just written in the same
        ' transaction.
        Return ReadStoreOrders("SELECT * FROM tblStoreOrders WHERE OrderId = @Id ORDER BY StoreOrderId", SaleOrder.Id, Command)
    End Function

    Public Function SaveStoreOrders(ByVal SaleOrder As SaleOrder, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction) As List(Of ThinStoreOrder)
        ' The command is bound to the given connection and transaction and disposed after the
        ' save; the connection itself stays open for the caller.
        Using Command As New SqlCommand With {.Connection = Connection, .Transaction = Transaction}
            Return SaveStoreOrders(SaleOrder, Command)
        End Using
    End Function

    ''' <summary>Writes the line's label products (UPCProducts) as tblOrderLinesProducts rows, one per product.</summary>
    Public Sub SaveOrderLinesProducts(ByVal SaleOrderLine As ThinSaleOrderLine, ByRef Command As SqlCommand)
        ' A Nothing product list writes no rows. Existing rows are not removed here;
        ' deleteOrderLinesProducts clears a line's rows.
        If SaleOrderLine.UPCProducts Is Nothing Then Return
        ' ComboId holds the line's product Id only when that product is a combo, and NULL
        ' otherwise; every row of the line gets the same value.
        Dim ComboId As Object = If(SaleOrderLine.Product IsNot Nothing AndAlso SaleOrderLine.Product.IsCombo, CObj(SaleOrderLine.Product.Id), DBNull.Value)
        For Each Specification As ProductSpecification In SaleOrderLine.UPCProducts
            ' Entries without a product are skipped.
            If Specification.Product Is Nothing Then Continue For
            ' An entry without a label is written from a new, empty UPCLabel, so the label reads
            ' below need no null checks.
            Dim Label As UPCLabel = If(Specification.UPCLabel, New UPCLabel())
            Command.Parameters.Clear()
            Command.CommandText = "INSERT INTO tblOrderLinesProducts (LineId, RecipeId, ComboId, Quantity, UPCName, UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity) " &
                                  " VALUES (@LineId, @RecipeId, @ComboId, @Quantity, @UPCName, @UPCNumber, @PullDate, @RetailPrice, @SlotNumber, @Comments, @SequenceNumber, @TotalQuantity)"
            Command.Parameters.AddWithValue("@LineId", SaleOrderLine.Id)
            Command.Parameters.AddWithValue("@RecipeId", Specification.Product.Id)
            Command.Parameters.AddWithValue("@ComboId", ComboId)
            Command.Parameters.AddWithValue("@Quantity", Specification.Product.Pack)
            Command.Parameters.AddWithValue("@UPCName", If(CType(Specification.Product.Name, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@UPCNumber", If(CType(Label.Number, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@PullDate", If(CType(Label.PullDate, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@RetailPrice", If(CType(Label.RetailPrice, Object), DBNull.Value))
            ' SlotNumber takes the line's SKU, which is the same for every product of the line.
            Command.Parameters.AddWithValue("@SlotNumber", If(CType(SaleOrderLine.SKU, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@Comments", If(CType(Label.Comments, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@SequenceNumber", If(CType(Specification.SequenceNumber, Object), DBNull.Value))
            ' TotalQuantity is the boxes times the product's pack, so 12 boxes of a product packed
            ' 10 give 120.
            Command.Parameters.AddWithValue("@TotalQuantity", SaleOrderLine.Boxes * Specification.Product.Pack)
            Command.ExecuteNonQuery()
        Next
        Command.Parameters.Clear()
    End Sub

    Public Sub deleteOrderLinesProducts(ByVal OrderLineId As Integer, ByRef Command As SqlCommand)
        Command.Parameters.Clear()
        ' This removes every product row of the line and leaves the command without parameters.
        Command.CommandText = "DELETE FROM tblOrderLinesProducts WHERE LineId = @LineId"
        Command.Parameters.AddWithValue("@LineId", OrderLineId)
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Each name is a SaleOrderSubLine property read by CallByName, a tblOrderSubLines column and a
    ''' parameter name all at once, so adding a column here needs a property and a column with
    ''' exactly that name. The same array builds the INSERT column list, its VALUES list and the
    ''' UPDATE SET list, so their order always matches.
    ''' </summary>
    Private Shared ReadOnly SubLineColumns As String() = {"PONumber", "ShipToName", "Boxes", "LabelsPrinted", "ExternalSequenceNumber", "BoxesCancelled", "ShipMethod", "ShipMethodCode",
        "ShipToLine", "ShipToLine2", "ShipToLine3", "ShipToCity", "ShipToState", "ShipToZip", "ShipToCountry", "ShipToPhone", "ShipToAttention", "Title", "GiftOrder", "GiftMessage",
        "Cost", "CustomerOrderNumber", "Warehouse", "BillTo", "BillToLocation", "BillToAddressLine1", "BillToAddressLine2", "BillToAddressLine3", "BillToCityName", "BillToState",
        "BillToZip", "BillToCountryCode", "BillToCountryName", "AuthorName", "BindingCode", "SellerOfRecord", "CustomerUnitPrice"}

    ''' <summary>Inserts sublines with Id -1 (or 0) and updates the others, in tblOrderSubLines.</summary>
    Public Sub SaveOrderSubLines(ByVal OrderId As Integer, ByVal LineId As Integer, ByVal SubLines As List(Of SaleOrderSubLine), ByRef Command As SqlCommand)
        If SubLines Is Nothing Then Return
        For Each SubLine As SaleOrderSubLine In SubLines
            ' The parameters are rebuilt for each subline because one command runs all the inserts
            ' and updates.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@OrderId", OrderId)
            Command.Parameters.AddWithValue("@LineId", LineId)
            For Each Column As String In SubLineColumns
                ' CallByName reads the property by name at run time, so a misspelled name fails
                ' only when a subline is saved. Nothing values go to the database as NULL.
                Dim Value As Object = CallByName(SubLine, Column, CallType.Get)
                Command.Parameters.AddWithValue("@" & Column, If(Value, DBNull.Value))
            Next
            ' Any Id of 0 or below is treated as a new row.
            If SubLine.Id <= 0 Then
                ' The insert and SCOPE_IDENTITY run as one batch, so the scalar is the identity
                ' value this insert created. It is written back into SubLine.Id so a later save
                ' updates the row instead of inserting it again.
                Command.CommandText = "INSERT INTO tblOrderSubLines (OrderId, LineId, DateCreated, " & String.Join(", ", SubLineColumns) & ") VALUES (@OrderId, @LineId, GETDATE(), @" & String.Join(", @", SubLineColumns) & "); SELECT CAST(SCOPE_IDENTITY() AS INT)"
                SubLine.Id = CInt(Command.ExecuteScalar())
            Else
                Command.Parameters.AddWithValue("@OrderSubLineId", SubLine.Id)
                ' An update rewrites every listed column, OrderId and LineId included, so a
                ' subline can move to the given line. Sublines missing from the list are left in
                ' the table.
                Command.CommandText = "UPDATE tblOrderSubLines SET OrderId = @OrderId, LineId = @LineId, " & String.Join(", ", SubLineColumns.Select(Function(c) c & " = @" & c)) & " WHERE OrderSubLineId = @OrderSubLineId"
                Command.ExecuteNonQuery()
            End If
            ' The subline object is stamped with its order and line on both paths.
            SubLine.OrderId = OrderId
            SubLine.OrderLineId = LineId
        Next
        Command.Parameters.Clear()
    End Sub

    ''' <summary>Writes the line's store splits into tblOrderLinesAndCustomers (update when the store row exists, insert otherwise).</summary>
    Public Function SaveSaleOrderLineStores(ByVal LineId As Integer, ByVal CreatedBy As String, ByVal SaleOrderLineStores As List(Of ThinSaleOrderLineStore), ByRef Command As SqlCommand) As List(Of ThinSaleOrderLineStore)
        ' A Nothing list is returned as Nothing, with no writes.
        If SaleOrderLineStores Is Nothing Then Return SaleOrderLineStores
        For Each LineStore As ThinSaleOrderLineStore In SaleOrderLineStores
            ' The line Id is set on each split object before it is written, so the returned list
            ' carries it.
            LineStore.LineId = LineId
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@LineId", LineId)
            Command.Parameters.AddWithValue("@StoreId", LineStore.StoreId)
            Command.Parameters.AddWithValue("@Boxes", LineStore.Boxes)
            Command.Parameters.AddWithValue("@Price", LineStore.Price)
            Command.Parameters.AddWithValue("@GoalUnits", If(CType(LineStore.GoalUnits, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@User", If(CType(CreatedBy, Object), DBNull.Value))
            ' One batch decides for each row: an existing split of this line and store is updated,
            ' otherwise a new one is inserted. OriginalBoxes is set only on insert, so it keeps
            ' the first box count while Boxes follows later edits. Splits missing from the list
            ' are not deleted.
            Command.CommandText = "IF EXISTS (SELECT 1 FROM tblOrderLinesAndCustomers WHERE LineId = @LineId AND CustomerId = @StoreId) " &
                                  " UPDATE tblOrderLinesAndCustomers SET Boxes = @Boxes, Price = @Price, GoalUnits = @GoalUnits, DateModified = GETDATE(), ModifiedBy = @User WHERE LineId = @LineId AND CustomerId = @StoreId " &
                                  " ELSE INSERT INTO tblOrderLinesAndCustomers (LineId, CustomerId, Boxes, OriginalBoxes, Price, GoalUnits, DateCreated, CreatedBy) VALUES (@LineId, @StoreId, @Boxes, @Boxes, @Price, @GoalUnits, GETDATE(), @User)"
            Command.ExecuteNonQuery()
        Next
        Command.Parameters.Clear()
        Return SaleOrderLineStores
    End Function

    ''' <summary>
    ''' The line's product label: the label of each label product, joined with the ¦ separator
    ''' that the UPC columns of tblOrderLines use for combos.
    ''' </summary>
    Public Function GetSaleOrderLineUPC(ByVal SaleOrderLine As ThinSaleOrderLine, ByVal Command As SqlCommand) As UPCLabel
        ' Only label products that carry a label count, and a missing product list is treated as
        ' empty.
        Dim Labels As List(Of UPCLabel) = If(SaleOrderLine.UPCProducts, New List(Of ProductSpecification)).Where(Function(p) p.UPCLabel IsNot Nothing).Select(Function(p) p.UPCLabel).ToList()
        ' When there are no labels, a saved line falls back to the label stored on its
        ' tblOrderLines row. That row is read on a new connection rather than the given command,
        ' and LoadUPCLabel is told whether the product is a combo.
        If Labels.Count = 0 AndAlso SaleOrderLine.Id > 0 Then
            Using Connection As New SqlConnection(ConnString), Reader As New SqlCommand("SELECT * FROM tblOrderLines WHERE LineId = @LineId", Connection)
                Reader.Parameters.AddWithValue("@LineId", SaleOrderLine.Id)
                Connection.Open()
                Using DataReader As SqlDataReader = Reader.ExecuteReader()
                    If DataReader.Read() Then Return LoadUPCLabel(DataReader, SaleOrderLine.Product IsNot Nothing AndAlso SaleOrderLine.Product.IsCombo)
                End Using
            End Using
        End If
        ' An unsaved line without labels gets a label of empty strings, since joining an empty
        ' list concatenates nothing.
        Return JoinUPCLabels(Labels)
    End Function

    ''' <summary>
    ''' Each field joins the values of all labels in order, each followed by the separator, the last
    ''' one included, and a Nothing value adds an empty piece. Labels numbered 111 and 222 give
    ''' 111¦222¦. Pull dates X and none give X¦¦.
    ''' </summary>
    Public Shared Function JoinUPCLabels(ByVal Labels As List(Of UPCLabel)) As UPCLabel
        Dim Separator As String = Chr(166)
        Return New UPCLabel With {
            .Number = String.Concat(Labels.Select(Function(l) If(l.Number, "") & Separator)),
            .Name = String.Concat(Labels.Select(Function(l) If(l.Name, "") & Separator)),
            .PullDate = String.Concat(Labels.Select(Function(l) If(l.PullDate, "") & Separator)),
            .RetailPrice = String.Concat(Labels.Select(Function(l) If(l.RetailPrice, "") & Separator)),
            .Comments = String.Concat(Labels.Select(Function(l) If(l.Comments, "") & Separator))}
    End Function

    ''' <summary>The box label of a line: the one it carries, else the stored one of a saved line.</summary>
    Public Function GetSaleOrderLineUPCBox(ByVal SaleOrderLine As ThinSaleOrderLine) As UPCLabel
        ' A label already on the line wins. Only a saved line without one reads its stored box
        ' label by Id, and an unsaved line gets empty strings in every field.
        If SaleOrderLine.UPCBox IsNot Nothing Then Return SaleOrderLine.UPCBox
        If SaleOrderLine.Id > 0 Then Return GetSaleOrderLineUPCBox(SaleOrderLine.Id)
        Return New UPCLabel With {.Number = "", .Name = "", .PullDate = "", .RetailPrice = "", .Comments = ""}
    End Function

    ''' <summary>GetRoseStems run on the caller's connection and transaction.</summary>
    Private Function GetRoseStems(ByVal Product As ThinProduct, ByVal Command As SqlCommand) As Integer
        ' Without a command, the overload that takes only the product does the work.
        If Command Is Nothing Then Return GetRoseStems(Product)
        ' The query adds up the stems of the combo's components, each component's stems times its
        ' quantity, counting only rows of the type filtered in the query. When the active product
        ' model is FlowerRecipe, the product's own flower recipe stems are added too through UNION
        ' ALL. For example, 2 of a recipe with 12 stems plus 1 of a recipe with 6 gives 30. ISNULL
        ' on the outer sum gives 0 when nothing matches.
        Dim Query As String = "SELECT ISNULL(SUM(Stems),0) FROM (" &
            If(New DBManagerProducts(ConnString).GetActiveProductModel = ActiveProductModel.FlowerRecipe,
               "SELECT SUM(tblFlowerRecipes.Stems) AS Stems FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId WHERE RecipeId = @RecipeId AND tblFlowerRecipes.TypeId = 15 UNION ALL ", "") &
            "SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId " &
            " INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId WHERE ComboId = @RecipeId AND tblFlowerRecipes.TypeId = 15) AS T"
        ' The caller's CommandText is saved and put back in Finally, so the caller's statement
        ' survives this query. Its parameters are cleared, not restored.
        Dim CommandText As String = Command.CommandText
        Try
            Command.Parameters.Clear()
            Command.CommandText = Query
            Command.Parameters.AddWithValue("@RecipeId", Product.Id)
            ' Because of the outer ISNULL the scalar is never NULL, so CInt always has a number.
            Return CInt(Command.ExecuteScalar())
        Finally
            Command.Parameters.Clear()
            Command.CommandText = CommandText
        End Try
    End Function

#End Region

#Region "Approval status"

    Public Sub SaveOrderLinesApprovalStatus(ByVal OrderLinesApprovalStatus As List(Of OrderLineApprovalStatus), ByVal Process As String)
        ' The whole list becomes one XML document, and the stored procedure receives it as a
        ' single string with the Process name, so all statuses go over in one call.
        Dim Serializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of OrderLineApprovalStatus)))
        Dim Writer As New System.IO.StringWriter()
        Serializer.Serialize(Writer, OrderLinesApprovalStatus)
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand("SaveOrderLinesApprovalStatus", Connection)
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.AddWithValue("@OrderLinesApprovalStatus", Writer.ToString())
            Command.Parameters.AddWithValue("@Process", Process)
            Connection.Open()
            ' The call runs on its own connection without a transaction from this code, apart from
            ' any caller's work.
            Command.ExecuteNonQuery()
        End Using
    End Sub

    Protected Function CountOrderLineApprovalStatus(ByVal OrderLineId As Integer) As Integer
        ' COUNT(*) always returns a number, which is 0 when the line has no status rows.
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand("SELECT ISNULL(COUNT(*),0) FROM tblOrderLinesApprovalStatus WHERE OrderLineId = @OrderLineId", Connection)
            Command.Parameters.AddWithValue("@OrderLineId", OrderLineId)
            Connection.Open()
            Return CInt(Command.ExecuteScalar())
        End Using
    End Function

#End Region

#Region "Sale order and invoice from inventory (SaveSaleOrderAndInvoice)"

    ''' <summary>
    ''' A new, unsaved order header (Id -1) for the customer, with the customer's company, default
    ''' carrier and sale type; Invoice holds InvoiceId unless it is -1.
    ''' </summary>
    Private Function CreateSalesOrder(ByVal InvoiceId As Integer, ByVal CustomerId As Integer, ByVal PONumber As String, ByVal UserFullName As String, ByVal DueDate As String) As SaleOrder
        Dim Customer As DataTable
        ' Fill opens and closes the connection itself, so no Open call is needed.
        Using Connection As New SqlConnection(ConnString), Adapter As New SqlDataAdapter("SELECT CompanyId, DefaultCarrierId, SaleTypeId FROM tblCustomers WHERE CustomerId = @CustomerId", Connection)
            Adapter.SelectCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            Customer = New DataTable
            Adapter.Fill(Customer)
        End Using
        ' An unknown customer gives Nothing instead of an order.
        If Customer.Rows.Count = 0 Then Return Nothing
        ' FinalCustomerId and StandingOrderDayOfWeek take the -1 no-value marker that
        ' LoadThinSaleOrder also uses. Company, carrier and sale type come from the customer row,
        ' and the child lists start empty so the save path can iterate them.
        Dim SaleOrder As New SaleOrder With {.Id = -1, .PONumber = PONumber, .CreatedBy = UserFullName, .SalesPerson = UserFullName,
            .Customer = New ThinCustomer With {.Id = CustomerId}, .CustomerId = CustomerId, .FinalCustomerId = -1, .StandingOrderDayOfWeek = -1,
            .CompanyId = CInt(Cast(Customer.Rows(0)("CompanyId"), TypeCode.Int32, False)),
            .Carrier = New ThinCarrier With {.Id = CInt(Cast(Customer.Rows(0)("DefaultCarrierId"), TypeCode.Int32, False))},
            .SaleTypeId = CInt(Cast(Customer.Rows(0)("SaleTypeId"), TypeCode.Int32, False)),
            .Lines = New List(Of SaleOrderLine), .StoreOrders = New List(Of ThinStoreOrder), .Adjustments = New List(Of OrderAdjustment)}
        ' Date.Parse uses the current culture and throws FormatException on text it cannot read.
        ' The delivery date simply copies the due date.
        SaleOrder.DueDate = Date.Parse(DueDate)
        SaleOrder.DeliveryDate = SaleOrder.DueDate
        ' Both statements after Then belong to the single-line If, so -1 leaves both Invoice and
        ' InvoiceId untouched.
        If InvoiceId <> -1 Then SaleOrder.Invoice = InvoiceId : SaleOrder.InvoiceId = InvoiceId
        Return SaleOrder
    End Function

    ''' <summary>
    ''' Lines for the purchase order lines sold from procurement or farm inventory: each product PO
    ''' line gives a new line with its product, box code and pack, priced at its cost, with the
    ''' boxes given for it (TotalBoxes(i) belongs to OrderLineIds(i)).
    ''' </summary>
    Private Function GetPurchaseOrderOrderLine(ByVal OrderLineIds As List(Of String), ByVal TotalBoxes As List(Of String), ByVal SaleOrder As SaleOrder) As SaleOrder
        ' A Nothing id list leaves the order as it is.
        If OrderLineIds Is Nothing Then Return SaleOrder
        Dim Products As New DBManagerProducts(ConnString)
        If SaleOrder.Lines Is Nothing Then SaleOrder.Lines = New List(Of SaleOrderLine)
        ' TotalBoxes is indexed with the same i, so it needs at least as many entries as
        ' OrderLineIds, each one a whole-number string.
        For i As Integer = 0 To OrderLineIds.Count - 1
            Dim POLine As New DataTable
            Using Connection As New SqlConnection(ConnString), Adapter As New SqlDataAdapter("SELECT RecipeId, Name, BoxCode, Pack, Cost FROM tblProductOrderLines WHERE POLineId = @POLineId", Connection)
                ' Each purchase order line id is a string converted with CInt, which throws on
                ' non-numeric text.
                Adapter.SelectCommand.Parameters.AddWithValue("@POLineId", CInt(OrderLineIds(i)))
                Adapter.Fill(POLine)
            End Using
            ' An id with no purchase order line adds no line, and its boxes entry is skipped with
            ' it.
            If POLine.Rows.Count = 0 Then Continue For
            Dim Row As DataRow = POLine.Rows(0)
            ' The new line is unsaved, with Id -1 and no kit or guesstimate line. It takes a
            ' product only when RecipeId is set, fetched through the products manager, and its
            ' price is the purchase order line's cost.
            Dim Line As New SaleOrderLine With {.Id = -1, .OrderId = SaleOrder.Id, .ParentKitId = -1, .GuesstimateLineId = -1,
                .Product = If(IsDBNull(Row("RecipeId")), Nothing, Products.GetThinProduct(CInt(Row("RecipeId")))),
                .ProductName = CStr(Cast(Row("Name"), TypeCode.String, False)).Trim(), .BoxCode = CStr(Cast(Row("BoxCode"), TypeCode.String, False)).Trim(),
                .Pack = CInt(Cast(Row("Pack"), TypeCode.Int32, False)), .Price = CDbl(Cast(Row("Cost"), TypeCode.Double, False)), .Boxes = CInt(TotalBoxes(i)),
                .CreatedBy = SaleOrder.CreatedBy, .SaleOrderLineStores = New List(Of ThinSaleOrderLineStore), .OrderLineAdjustments = New List(Of OrderLineAdjustment), .SubLines = New List(Of SaleOrderSubLine)}
            SaleOrder.Lines.Add(Line)
        Next
        Return SaleOrder
    End Function

    ''' <summary>
    ''' Bills the saved order (064's DBManagerAccounting.CreateInvoices, reached by name as
    ''' UpdateInvoice reaches it) and then takes the sold boxes out of inventory.
    ''' </summary>
    Private Sub CreateInvoice(ByVal SaleOrder As SaleOrder, ByVal UserFullName As String, ByVal BoxIds As List(Of String), ByVal TotalBoxes As List(Of String), ByVal OrderLineIds As List(Of String), ByVal InventorySource As Integer)
        ' DBManagerAccounting is created from its type name at run time and called by method name,
        ' so a change to its name or to the CreateInvoices signature shows up only as a run-time
        ' error.
        With New RuntimeObject("JalriNo.Accounting.DataAccess.DBManagerAccounting,JalriNo.Accounting.DataAccess", New Object() {connectionString})
            ' The order id goes over as text, with an empty second argument and the user's name.
            .InvokeMethod("CreateInvoices", New Object() {SaleOrder.Id.ToString(), "", UserFullName})
        End With
        ' Inventory moves only after CreateInvoices returns, so an exception there leaves
        ' inventory untouched.
        SaveInvoicedInventoryItems(BoxIds, OrderLineIds, TotalBoxes, SaleOrder, UserFullName, InventorySource, SaleOrder.InvoiceId)
    End Sub

    ''' <summary>
    ''' Takes the sold boxes out of inventory. BoxIds(i) lists (comma-separated) the boxes sold for
    ''' OrderLineIds(i). Final-product boxes (Sales source) move to the order's line of the same
    ''' product; flower boxes (Procurement, Farm) leave physical inventory for the customer's group,
    ''' as MoveFlowerBox takes them out. Invoice is the invoice they were billed on, Nothing when the
    ''' order has none.
    ''' </summary>
    Private Sub SaveInvoicedInventoryItems(ByVal BoxIds As List(Of String), ByVal OrderLineIds As List(Of String), ByVal TotalBoxes As List(Of String), ByVal SaleOrder As SaleOrder, ByVal UserFullName As String, ByVal InventorySource As Integer, ByVal Invoice As Integer?)
        ' A Nothing value in either list skips all inventory changes.
        If BoxIds Is Nothing OrElse OrderLineIds Is Nothing Then Return
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand()
            Connection.Open()
            Command.Connection = Connection
            ' Every update runs in one transaction that is committed only after the last box. If
            ' any update throws, disposing the connection without Commit rolls all of them back.
            Command.Transaction = Connection.BeginTransaction()
            ' Only indexes present in both lists are processed; extra entries in the longer list
            ' are ignored.
            For i As Integer = 0 To Math.Min(BoxIds.Count, OrderLineIds.Count) - 1
                Dim LineId As Integer = -1
                If InventorySource = CInt(InventorySourceType.Sales) Then
                    ' For final-product boxes, the source sale order line is read by its id, and
                    ' the order's first line with the same product id becomes the boxes' new line.
                    Dim Source As SaleOrderLine = GetSaleOrderLine(CInt(OrderLineIds(i)))
                    ' If the source line is not found, or no line matches its product, no target
                    ' is found.
                    Dim Target As SaleOrderLine = SaleOrder.Lines.FirstOrDefault(Function(l) Source IsNot Nothing AndAlso l.Product IsNot Nothing AndAlso Source.Product IsNot Nothing AndAlso l.Product.Id = Source.Product.Id)
                    ' Without a target, that group of boxes is left where it was.
                    If Target Is Nothing Then Continue For
                    LineId = Target.Id
                End If
                ' The id text is split on commas and blank parts are dropped, so "12, 15," gives
                ' boxes 12 and 15. Each part is trimmed and converted with CInt, which throws on
                ' non-numeric text and so rolls back the whole batch.
                For Each BoxId As String In BoxIds(i).Split(","c).Where(Function(b) b.Trim() <> "")
                    Command.Parameters.Clear()
                    Command.Parameters.AddWithValue("@BoxId", CInt(BoxId.Trim()))
                    If InventorySource = CInt(InventorySourceType.Sales) Then
                        ' Final-product boxes are moved to the target line of this order.
                        Command.CommandText = "UPDATE tblFinalProductInventory SET LineId = @LineId WHERE BoxId = @BoxId"
                        Command.Parameters.AddWithValue("@LineId", LineId)
                    Else
                        ' Flower boxes are marked out of physical inventory with the current time
                        ' and the user, and they take the group of the order's customer found by
                        ' the subquery.
                        Command.CommandText = "UPDATE tblFlowersInventory SET InPhysicalInventory = NULL, DateOut = GETDATE(), MoveBoxesBy = @User, " &
                                              " CustomerGroupId = (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = @CustomerId) WHERE BoxId = @BoxId"
                        Command.Parameters.AddWithValue("@User", If(CType(UserFullName, Object), DBNull.Value))
                        Command.Parameters.AddWithValue("@CustomerId", SaleOrder.Customer.Id)
                    End If
                    Command.ExecuteNonQuery()
                Next
            Next
            ' The commit is reached only when every box of every index has been updated.
            Command.Transaction.Commit()
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' The company's customers for a sales person: 073's DataManagerCustomers holds this query and
    ''' is reached by name, as 072 reaches 073's other managers (073 references 072).
    ''' </summary>
    Public Function GetSalePersonCustomersBasicInfo(ByVal CompanyId As Integer, ByVal SalesPersonId As Integer) As DataTable
        ' The manager is created from its assembly-qualified type name with ConnString, and the
        ' method is called by name. CType throws InvalidCastException if the result is not a
        ' DataTable.
        Return CType(New RuntimeObject("JalriNo.DataAccess.Datasets.DataManagerCustomers,JalriNo.DataAccess.Datasets", New Object() {ConnString}) _
            .InvokeMethod("GetSalePersonCustomersBasicInfo", New Object() {CompanyId, SalesPersonId}), DataTable)
    End Function

End Class
