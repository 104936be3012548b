' The invoice builders that CreateInvoices, PrintInvoices and GetInvoice call, and the invoice
' refresh that 072's DBManagerSales.UpdateInvoice reaches by name after an order is saved.
Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

    ''' <summary>
    ''' Fills a sales invoice from the order: header from the order, one line per order line with
    ''' boxes (Units = Boxes * Pack at the line price), in the currency of the accounting settings.
    ''' </summary>
    Public Sub FillInvoiceFromOrder(ByRef Invoice As Invoice, ByVal SaleOrder As SaleOrder, ByVal Command As SqlCommand, ByVal InvoicedBy As String)
        Invoice.OrderId = SaleOrder.Id
        Invoice.Customer.Id = SaleOrder.Customer.Id
        Invoice.ShipToId = SaleOrder.Customer.Id
        Invoice.PONumber = SaleOrder.PONumber
        Invoice.DueDate = SaleOrder.DueDate
        Invoice.Comments = SaleOrder.Comments
        Invoice.InvoiceIntegrationNumber = SaleOrder.InvoiceIntegrationNumber
        FillInvoiceLines(Invoice, SaleOrder.Lines.Cast(Of ThinSaleOrderLine), -1, Command, InvoicedBy)
    End Sub

    ''' <summary>
    ''' Same as FillInvoiceFromOrder for one store of a multi-store order: billed to CustomerId,
    ''' shipped to the store, lines marked with the store order.
    ''' </summary>
    Public Sub FillInvoiceFromStoreOrder(ByRef Invoice As Invoice, ByVal StoreOrder As StoreOrder, ByVal CustomerId As Integer, ByVal Command As SqlCommand, ByVal InvoicedBy As String)
        Invoice.OrderId = StoreOrder.SaleOrderId
        Invoice.StoreOrderId = StoreOrder.Id
        Invoice.Customer.Id = CustomerId
        Invoice.ShipToId = StoreOrder.StoreId
        Invoice.PONumber = StoreOrder.PONumber
        Invoice.DueDate = StoreOrder.DueDate
        Invoice.InvoiceIntegrationNumber = StoreOrder.InvoiceIntegrationNumber
        FillInvoiceLines(Invoice, StoreOrder.Lines, StoreOrder.Id, Command, InvoicedBy)
    End Sub

    Private Sub FillInvoiceLines(ByVal Invoice As Invoice, ByVal Lines As IEnumerable(Of ThinSaleOrderLine), ByVal StoreOrderId As Integer, ByVal Command As SqlCommand, ByVal InvoicedBy As String)
        Dim CurrencyCode As String = GetCurrencyCode(Command)
        Dim InvoiceLine As InvoiceLine
        Invoice.TotalAmount = 0
        For Each Line As ThinSaleOrderLine In Lines
            If Line.Boxes <= 0 Then Continue For
            ' A line already on the invoice keeps its row (and Id), so saving updates it.
            InvoiceLine = Invoice.Lines.FirstOrDefault(Function(x) x.OrderLineId.HasValue AndAlso x.OrderLineId.Value = Line.Id)
            If InvoiceLine Is Nothing Then
                InvoiceLine = New InvoiceLine()
                Invoice.Lines.Add(InvoiceLine)
            End If
            InvoiceLine.OrderLineId = Line.Id
            InvoiceLine.StoreOrderId = StoreOrderId
            InvoiceLine.ExchangeRate = 1
            InvoiceLine.CurrencyCode = CurrencyCode
            InvoiceLine.Product = Line.Product
            If Line.Product IsNot Nothing Then
                InvoiceLine.IsCombo = Line.Product.IsCombo
                InvoiceLine.ProductCode = String.Concat(Line.Product.ProductType.Code, "-", Line.Product.Id.ToString)
            Else
                InvoiceLine.ProductCode = "-"
            End If
            InvoiceLine.Name = Line.ProductName
            InvoiceLine.UnitOfMeasureCode = "EA"
            InvoiceLine.Boxes = Line.Boxes
            InvoiceLine.Units = CDec(Line.Boxes * Line.Pack)
            InvoiceLine.UnitsCost = CDec(Line.Price)
            InvoiceLine.TotalCost = InvoiceLine.Units * InvoiceLine.UnitsCost
            Invoice.TotalAmount += InvoiceLine.TotalCost.Value
        Next
        Invoice.CreatedBy = InvoicedBy
        Invoice.InvoiceBy = InvoicedBy
        Invoice.DateInvoiced = Date.Now
    End Sub

    ''' <summary>
    ''' Lines of one invoice, read on the caller's command when one is given. A StoreOrderId
    ''' (not -1) keeps the lines of that store order, an OrderId (not -1) those of that order's lines.
    ''' </summary>
    Public Function GetInvoiceLines(ByVal InvoiceType As Integer, ByVal InvoiceId As Integer, ByVal OrderId As Integer, ByVal StoreOrderId As Integer, Optional ByVal Command As SqlCommand = Nothing) As List(Of InvoiceLine)
        Dim Lines As New List(Of InvoiceLine)
        Dim Connection As SqlConnection = Nothing
        Dim oCommand As SqlCommand = Command
        If oCommand Is Nothing Then
            Connection = New SqlConnection(ConnString)
            Connection.Open()
            oCommand = New SqlCommand() With {.Connection = Connection}
        End If
        oCommand.CommandText = "SELECT * FROM tblInvoiceLines WHERE InvoiceTypeId = @InvoiceTypeId AND Invoice = @Invoice" &
            If(StoreOrderId <> -1, " AND StoreOrderId = @StoreOrderId", "") &
            If(OrderId <> -1, " AND OrderLineId IN (SELECT LineId FROM tblOrderLines WHERE OrderId = @OrderId)", "") &
            " ORDER BY InvoiceLineId"
        oCommand.Parameters.Clear()
        oCommand.Parameters.AddWithValue("@InvoiceTypeId", InvoiceType)
        oCommand.Parameters.AddWithValue("@Invoice", InvoiceId)
        oCommand.Parameters.AddWithValue("@StoreOrderId", StoreOrderId)
        oCommand.Parameters.AddWithValue("@OrderId", OrderId)
        Try
            Using Reader As SqlDataReader = oCommand.ExecuteReader()
                While Reader.Read()
                    Lines.Add(LoadInvoiceLine(Reader))
                End While
            End Using
        Finally
            oCommand.Parameters.Clear()
            If Connection IsNot Nothing Then
                Connection.Dispose()
                oCommand.Dispose()
            End If
        End Try
        Return Lines
    End Function

    ''' <summary>
    ''' Called (by name, from 072's DBManagerSales.UpdateInvoice) inside the transaction that saves
    ''' the order: an order that is already invoiced gets its sales invoice (InvoiceType.Invoice) refilled from the
    ''' saved order; an order without an invoice is left alone.
    ''' </summary>
    Public Sub UpdateInvoiceFromSaleOrder(ByVal SaleOrder As SaleOrder, ByVal Command As SqlCommand)
        If Not SaleOrder.Invoice.HasValue OrElse SaleOrder.Invoice.Value <= 0 Then Return
        Dim Invoice As Invoice = GetInvoice(InvoiceType.Invoice, SaleOrder.Invoice.Value, Command)
        If Invoice.Id = -1 Then Return
        FillInvoiceFromOrder(Invoice, SaleOrder, Command, If(Invoice.InvoiceBy, Invoice.CreatedBy))
        SaveInvoice(Invoice, Command)
    End Sub

End Class
