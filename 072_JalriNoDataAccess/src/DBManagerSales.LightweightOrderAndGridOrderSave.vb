' Loads one sale order with its lines and store orders, serializes it to JSON and compresses it
' with LZString's URI-component encoding, returning an empty string when no order is found or
' anything fails. GetLightweightSaleOrder reads the header row and hands the open reader to
' LoadLightweightSaleOrder, which builds the order from the thin record and runs separate queries
' for lines and store orders. SaveOrder__ turns grid rows from a DataTable into a SaleOrder and
' its lines, then calls SaveSaleOrderFixed_. That method inserts or updates the order and updates
' the invoice inside one transaction. After a successful save, the grid table is reloaded from the
' database.
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports GalviNor.Core
Imports GalviNor.Core.Runtime
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Only the first matching row is used. Items, when given, limits the loaded lines to those
    ''' ExternalSequenceNumber values. Callers get the same empty string whether the order is
    ''' missing or an error occurred.
    ''' </summary>
    Public Function GetLightweightSaleOrder(ByVal OrderId As Integer, Optional ByVal Items As List(Of Integer) = Nothing) As String
        Dim CompressedObject As String = String.Empty
        Dim Json As String = String.Empty
        Dim LoadedObject As SaleOrder = Nothing
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Try
            Using conn As New SqlClient.SqlConnection(ConnString)
                ' OrderId is an Integer, so the formatted text holds only digits and an optional
                ' minus sign.
                Using cmd As New SqlClient.SqlCommand(String.Format("SELECT * FROM tblOrders WHERE OrderId = {0}", OrderId), conn)
                    conn.Open()
                    Reader = cmd.ExecuteReader
                    ' HasRows followed by a single Read means at most one order is converted even
                    ' if several rows match.
                    If Reader.HasRows Then
                        If Reader.Read Then
                            LoadedObject = Me.LoadLightweightSaleOrder(Reader, Items)
                        End If
                    End If
                    ' On the normal path the reader is closed here, so the Finally block only
                    ' closes and disposes it when an exception left it open.
                    Reader.Close()
                End Using
            End Using

            ' LZString's encoded-URI-component output is text that can be placed in a URL without
            ' further escaping.
            If LoadedObject IsNot Nothing Then
                Json = Newtonsoft.Json.JsonConvert.SerializeObject(LoadedObject)
                CompressedObject = LZStringCSharp.LZString.CompressToEncodedURIComponent(Json)
            End If
        Catch ex As Exception
            ' Any exception from the query, the loaders, serialization or compression ends in an
            ' empty string rather than propagating.
            CompressedObject = String.Empty
        Finally
            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
        End Try
        Return CompressedObject
    End Function
    ''' <summary>
    ''' This overload matches on the order reference through a parameter. A Nothing reference is
    ''' sent as DBNull, and under SQL Server's default ANSI_NULLS setting "= NULL" matches no row,
    ''' so the result is an empty string.
    ''' </summary>
    Public Function GetLightweightSaleOrder(ByVal OrderReference As String, Optional ByVal Items As List(Of Integer) = Nothing) As String
        Dim CompressedObject As String = String.Empty
        Dim Json As String = String.Empty
        Dim LoadedObject As SaleOrder = Nothing
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Try
            Using conn As New SqlClient.SqlConnection(ConnString)
                Using cmd As New SqlClient.SqlCommand("SELECT * FROM tblOrders WHERE OrderReference = @OrderReference", conn)
                    cmd.Parameters.AddWithValue("@OrderReference", If(OrderReference Is Nothing, CObj(DBNull.Value), CObj(OrderReference)))
                    conn.Open()
                    Reader = cmd.ExecuteReader
                    If Reader.HasRows Then
                        If Reader.Read Then
                            LoadedObject = Me.LoadLightweightSaleOrder(Reader, Items)
                        End If
                    End If
                    Reader.Close()
                End Using
            End Using

            If LoadedObject IsNot Nothing Then
                Json = Newtonsoft.Json.JsonConvert.SerializeObject(LoadedObject)
                CompressedObject = LZStringCSharp.LZString.CompressToEncodedURIComponent(Json)
            End If
        Catch ex As Exception
            CompressedObject = String.Empty
        Finally
            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
        End Try
        Return CompressedObject
    End Function
    ''' <summary>
    ''' The reader must already be positioned on a tblOrders row. Lines and store orders are fetched
    ''' on their own connections while the caller's reader is still open.
    ''' </summary>
    Public Function LoadLightweightSaleOrder(ByVal DataReader As SqlClient.SqlDataReader, Optional ByVal Items As List(Of Integer) = Nothing) As SaleOrder
        Dim Thin As ThinSaleOrder = LoadThinSaleOrder(DataReader, "")
        Dim SaleOrder As SaleOrder = RuntimeObject.BuildObjectFromBase(Of SaleOrder)(Thin)
        ' If the line query fails, Lines becomes Nothing rather than an empty list, because
        ' GetLightweightSaleOrderLines returns Nothing on any exception.
        SaleOrder.Lines = Me.GetLightweightSaleOrderLines(SaleOrder.Id, Items)
        SaleOrder.StoreOrders = Me.GetStoreOrders(SaleOrder.Id)
        Return SaleOrder
    End Function

    ''' <summary>
    ''' Returns lines sorted by ExternalSequenceNumber ascending. A Nothing or empty Items list
    ''' loads every line of the order. A non-empty list restricts the load to those sequence
    ''' numbers.
    ''' </summary>
    Public Function GetLightweightSaleOrderLines(ByVal OrderId As Integer, Optional ByVal Items As List(Of Integer) = Nothing) As List(Of SaleOrderLine)
        Dim Lines As New List(Of SaleOrderLine)
        Dim Line As SaleOrderLine
        Dim SQL As String = String.Empty
        Dim ItemList As String = String.Empty
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Try
            If Items IsNot Nothing AndAlso Items.Count > 0 Then
                ' For Items {3, 7} ItemList becomes "3,7", giving "ExternalSequenceNumber IN
                ' (3,7)".
                ItemList = String.Join(",", Items)
                SQL = String.Format("SELECT * FROM tblOrderLines WHERE OrderId = {0} AND ExternalSequenceNumber IN ({1}) ORDER BY ExternalSequenceNumber ASC", OrderId, ItemList)
            Else
                SQL = String.Format("SELECT * FROM tblOrderLines WHERE OrderId = {0} ORDER BY ExternalSequenceNumber ASC", OrderId)
            End If

            Using conn As New SqlClient.SqlConnection(ConnString)
                Using cmd As New SqlClient.SqlCommand(SQL, conn)

                    conn.Open()

                    Reader = cmd.ExecuteReader

                    ' An order with no lines returns an empty list, which callers can tell apart
                    ' from the Nothing returned on failure.
                    If Reader.HasRows Then
                        While Reader.Read
                            Line = New SaleOrderLine
                            Line = LoadSaleOrderLine(Reader)
                            Lines.Add(Line)
                        End While
                    End If

                    Reader.Close()
                End Using
            End Using
        Catch ex As Exception
            Lines = Nothing
        Finally
            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
        End Try
        Return Lines
    End Function
    ''' <summary>
    ''' Builds a SaleOrder from the grid rows in dtProducts and saves it. OrderId and OrderNumber
    ''' both receive the saved order's Id. dtProducts is replaced with a freshly loaded table only
    ''' on success. DueDate and FinalCustomerId are parsed before the Try block, so parse errors
    ''' escape directly, and any error inside the loop or the save is rethrown.
    ''' </summary>
    Public Function SaveOrder__(ByRef OrderId As Integer, ByRef OrderNumber As Integer, ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer, ByVal DueDate As String, ByVal WeekId As Integer, ByVal PONumber As String, ByVal CutoffTime As String, ByVal SaleTypeId As Integer, ByVal Comments As String, ByVal CreatedBy As String, ByVal SalesPerson As String, ByVal Released As Boolean, ByVal SalesProgram As SalesProgram, ByVal SaveInitialBoxesProjected As Boolean, ByRef dtProducts As DataTable, ByVal FinalCustomerId As String, ByVal InvoiceId As Integer, ByVal CustomerVendorAccountNumberId As String, ByVal OrderAdjustments As List(Of OrderAdjustment), ByVal CustomerCode As String, Optional ByVal AutoCompleteOpenMarketOrders As Boolean = False, Optional ByVal SaleOrderRelationshipMode As Integer? = Nothing, Optional ByVal NumberOfInvoices As Integer? = Nothing) As Boolean
        Dim ProductManager As New DBManagerProducts(connectionString)
        Dim SettingsManager As New DBManagerSettings(connectionString)
        Dim Order As New SaleOrder
        Dim OrderLine As New SaleOrderLine
        Dim Product As Product
        Dim ProductSpecification As ProductSpecification
        ' Separator used to split combo column values into one piece per recipe component.
        Dim CrossReference As Char = Chr(166)
        Order.Customer = New ThinCustomer
        Order.Carrier = New ThinCarrier
        Order.Lines = New List(Of SaleOrderLine)
        Dim BoxCode, SKU, ProductName, UPCName, UPC, PullDate, RetailPrice, UPCBox, RetailPriceBox, PullDateBox As String
        Dim LineUpcComments As String
        Dim ProductUPCNames(), ProductUPCS(), ProductUPCDates(), ProductUPCRetails(), AlternativeUPCNames() As String
        Dim index As Integer = 0, DaysBeforeFulfillmentDate As Integer
        Dim ByPassGuesstimate As Boolean
        Dim VendorCode As String
        Dim IntegrationCode As String
        Dim SaveOrderSuccess As Boolean = False
        Dim MaximumExternalSequenceNumber As Integer
        Dim AlternativeUPCName As String
        Dim AlternativeUPCNameBox As String
        Dim UnitOfMeasure As String

        ' An OrderId of -1 makes SaveSaleOrderFixed_ insert a new order; any other value updates
        ' the existing one.
        Order.Id = OrderId
        Order.CompanyId = CompanyId
        Order.Customer.Id = CustomerId
        Order.Carrier.Id = CarrierId
        Order.DueDate = Date.Parse(DueDate)
        Order.SaleTypeId = SaleTypeId
        Order.Released = Released
        Order.CustomerCode = CustomerCode
        Order.PONumber = PONumber
        Order.CutoffTime = CutoffTime
        Order.Comments = Comments
        Order.CreatedBy = CreatedBy
        Order.SalesPerson = SalesPerson
        Order.SalesProgram = SalesProgram
        ' Invoicing, label printing and shipping are always set per order here, regardless of the
        ' inputs.
        Order.InvoicingMode = InvoicingMode.ByOrder
        Order.LabelPrintingMode = LabelPrintingMode.ByOrder
        Order.ShippingMode = ShippingMode.ByOrder
        Order.DeliveryDate = Date.Parse(DueDate)
        Order.FinalCustomerId = Int32.Parse(FinalCustomerId)
        Order.FulFillmentDate = Nothing
        Order.Invoice = InvoiceId
        Order.NumberOfinvoices = NumberOfInvoices
        ' An empty string leaves CustomerVendorAccountNumberId at its default; any other text must
        ' convert with CInt or the call throws.
        If CustomerVendorAccountNumberId <> "" Then
            Order.CustomerVendorAccountNumberId = CInt(CustomerVendorAccountNumberId)
        End If
        If SaleOrderRelationshipMode.HasValue Then
            Order.SaleOrderRelationShipMode = SaleOrderRelationshipMode.Value
        Else
            Order.SaleOrderRelationShipMode = 0
        End If
        ' The fulfillment date is the due date minus this setting. For example, a due date of the
        ' 10th with a setting of 2 gives the 8th.
        DaysBeforeFulfillmentDate = CInt(SettingsManager.GetProductionSettings()("DaysBeforeFulfillmentDate"))
        Order.FulFillmentDate = Order.DueDate.AddDays(DaysBeforeFulfillmentDate * (-1))
        ' When this setting is true, lines keep the approval data from the grid. When it is false,
        ' every line is stamped as approved (see the check near the end of the loop).
        ByPassGuesstimate = CBool(SettingsManager.GetSalesSettings()("GenerateFarmLineOnSaleLineApproval"))

        Try
            ' Each grid row becomes exactly one order line, in table order.
            For Each Row As DataRow In dtProducts.Rows
                UnitOfMeasure = ""
                OrderLine = New SaleOrderLine
                ' A unit of measure given on the row always wins over the product's default pack
                ' unit.
                If Not Row.Item("UnitsOfMeasure") Is DBNull.Value Then
                    UnitOfMeasure = Row.Item("UnitsOfMeasure").ToString().Trim()
                End If
                OrderLine.UPCBox = New UPCLabel
                OrderLine.UPCProducts = New List(Of ProductSpecification)
                If Not Row.Item("LineId") Is DBNull.Value Then
                    OrderLine.Id = CInt(Row.Item("LineId"))
                End If
                If Not Row.Item("RecipeId") Is DBNull.Value Then

                    ' Lines with a recipe take their product and category from it. Without an
                    ' explicit unit, bundle products default to "BU" and all others to "SM".
                    OrderLine.Product = ProductManager.GetThinProduct(Row.Item("RecipeId"))
                    If UnitOfMeasure <> "" Then
                        OrderLine.UnitOfMeasure = UnitOfMeasure
                    Else
                        If OrderLine.Product.DefaultPackUnit = Enums.DefaultPackUnit.ProductBundle Then
                            OrderLine.UnitOfMeasure = "BU"
                        Else
                            OrderLine.UnitOfMeasure = "SM"
                        End If
                    End If
                    OrderLine.ProductCategory = OrderLine.Product.ProductCategory
                Else
                    ' A line without a recipe must carry its own unit. Otherwise the exception
                    ' aborts the whole save before anything is written.
                    If UnitOfMeasure = "" Then
                        Throw New Exception("Unit of measure is required.")
                    Else
                        OrderLine.UnitOfMeasure = UnitOfMeasure
                        OrderLine.ProductCategory = Nothing
                    End If
                End If
                If Not Row.Item("OriginalRecipeId") Is DBNull.Value Then
                    OrderLine.OriginalRecipeId = CInt(Row.Item("OriginalRecipeId"))
                Else
                    ' -1 marks a line with no original recipe.
                    OrderLine.OriginalRecipeId = -1
                End If
                ' ToString on a DBNull cell yields an empty string, so these label fields are
                ' never Nothing.
                ProductName = Row.Item("Name").ToString()
                BoxCode = Row.Item("BoxCode").ToString()
                SKU = Row.Item("Slot").ToString()
                UPCName = Row.Item("UPCName").ToString()
                UPC = Row.Item("UPC").ToString()
                PullDate = Row.Item("PullDate").ToString()
                RetailPrice = Row.Item("RetailPrice").ToString()
                UPCBox = Row.Item("UPCBox").ToString()
                RetailPriceBox = Row.Item("RetailPriceBox").ToString()
                PullDateBox = Row.Item("PullDateBox").ToString()
                VendorCode = Row.Item("VendorCode").ToString()
                IntegrationCode = Row.Item("IntegrationCode").ToString()
                AlternativeUPCName = Row.Item("AlternativeUPCName").ToString()
                AlternativeUPCNameBox = Row.Item("AlternativeUPCNameBox").ToString().Trim()

                OrderLine.ProductName = ProductName
                OrderLine.BoxCode = BoxCode
                OrderLine.SKU = SKU
                OrderLine.VendorCode = VendorCode
                OrderLine.IntegrationCode = IntegrationCode
                OrderLine.SaveInitialBoxesProjected = SaveInitialBoxesProjected

                ' Convert.ToInt32 throws on DBNull, so Boxes, Pack, CostUnit and Price must be
                ' present on every row.
                OrderLine.Boxes = System.Convert.ToInt32(Row.Item("Boxes"))
                OrderLine.Pack = System.Convert.ToInt32(Row.Item("Pack"))
                If Not Row.Item("AlternativeUPCNameBox") Is DBNull.Value Then
                    OrderLine.AlternativeUPCName = Row.Item("AlternativeUPCNameBox").ToString().Trim()
                End If
                ' Combo rows are always forced to the Units pack unit; their PackUnit column is
                ' ignored.
                If CInt(Row.Item("IsCombo")) = 1 Then
                    OrderLine.PackUnit = EnumPackUnits.Units
                Else
                    OrderLine.PackUnit = System.Convert.ToInt32(Row.Item("PackUnit"))
                End If

                OrderLine.Price = System.Convert.ToDouble(Row.Item("Price"))
                If Not Row.Item("CustomerReference") Is DBNull.Value Then
                    OrderLine.CustomerReference = Row.Item("CustomerReference").ToString().Trim
                End If

                If Not Row.Item("CustomerComments") Is DBNull.Value Then
                    OrderLine.CustomerComments = Row.Item("CustomerComments").ToString().Trim
                End If
                If Not Row.Item("RejectComments") Is DBNull.Value Then
                    OrderLine.RejectComments = Row.Item("RejectComments").ToString().Trim
                End If
                If Not Row.Item("ApprovedBy") Is DBNull.Value Then
                    OrderLine.ApprovedBy = Row.Item("ApprovedBy").ToString()
                End If
                If Not Row.Item("DateApproved") Is DBNull.Value Then
                    OrderLine.DateApproved = CDate(Row.Item("DateApproved"))
                End If
                If Not Row.Item("LineComments") Is DBNull.Value Then
                    OrderLine.Comments = Row.Item("LineComments").ToString()
                End If
                ' A rejected line that still has boxes loses its reject comments. Boxes = 5 clears
                ' them, while Boxes = 0 keeps them.
                If Not Row.Item("RejectedBy") Is DBNull.Value Then
                    OrderLine.RejectedBy = Row.Item("RejectedBy").ToString()
                    If OrderLine.Boxes > 0 Then
                        OrderLine.RejectComments = Nothing
                    End If

                End If
                If Not Row.Item("DateRejected") Is DBNull.Value Then
                    OrderLine.DateRejected = CDate(Row.Item("DateRejected"))
                End If
                OrderLine.CostUnit = System.Convert.ToInt32(Row.Item("CostUnit"))
                ' UPC comments are looked up per customer and SKU for every row, but are only
                ' applied to lines that have a recipe.
                LineUpcComments = GetUPComments(CustomerId, SKU)
                If Not Row.Item("RecipeId") Is DBNull.Value Then
                    ' Combo lines take their box label from the Box columns. Other lines use the
                    ' unit UPC, retail and pull-date columns plus the trimmed box alternative
                    ' name.
                    If OrderLine.Product.IsCombo Then
                        OrderLine.UPCBox.Number = UPCBox
                        OrderLine.UPCBox.RetailPrice = RetailPriceBox
                        OrderLine.UPCBox.PullDate = PullDateBox


                    Else
                        OrderLine.UPCBox.Number = UPC
                        OrderLine.UPCBox.RetailPrice = RetailPrice
                        OrderLine.UPCBox.PullDate = PullDate
                        OrderLine.UPCBox.AlternativeUPCName = AlternativeUPCNameBox
                    End If

                    OrderLine.UPCBox.Comments = LineUpcComments

                    ' For combos, each label column holds one value per component joined by the
                    ' separator, and component i takes piece i. For example, two UPC values
                    ' against three components leave the third component's UPC as "".
                    If OrderLine.Product.IsCombo Then
                        Product = ProductManager.GetProduct(OrderLine.Product.Id)
                        ProductUPCNames = UPCName.Split(CrossReference)
                        ProductUPCS = UPC.Split(CrossReference)
                        ProductUPCDates = PullDate.Split(CrossReference)
                        ProductUPCRetails = RetailPrice.Split(CrossReference)
                        AlternativeUPCNames = AlternativeUPCName.Split(CrossReference)
                        For Each RecipeComponent As ThinRecipeComponent In Product.RecipeComponents

                            ProductSpecification = New ProductSpecification
                            ProductSpecification.UPCLabel = New UPCLabel
                            ' The component's position in RecipeComponents picks its piece from
                            ' each split array.
                            index = Product.RecipeComponents.IndexOf(RecipeComponent)

                            If ProductUPCNames.Length - 1 >= index Then

                                UPCName = ProductUPCNames(index).ToString().Trim()
                            Else
                                UPCName = ""
                            End If
                            If ProductUPCDates.Length - 1 >= index Then
                                PullDate = ProductUPCDates(index).ToString().Trim()
                            Else
                                PullDate = ""
                            End If
                            If ProductUPCS.Length - 1 >= index Then
                                UPC = ProductUPCS(index).ToString().Trim()


                            Else
                                UPC = ""
                            End If
                            If ProductUPCRetails.Length - 1 >= index Then
                                RetailPrice = ProductUPCRetails(index).ToString().Trim()

                            Else
                                RetailPrice = ""
                            End If
                            If AlternativeUPCNames.Length - 1 >= index Then
                                AlternativeUPCName = AlternativeUPCNames(index).ToString().Trim()

                            Else
                                AlternativeUPCName = ""
                            End If

                            ProductSpecification.Product = RecipeComponent.Recipe
                            ' The component quantity is stored as the Pack of the specification's
                            ' product.
                            ProductSpecification.Product.Pack = RecipeComponent.Quantity
                            ProductSpecification.UPCLabel.Number = UPC
                            ProductSpecification.UPCLabel.Name = UPCName
                            ProductSpecification.UPCLabel.RetailPrice = RetailPrice
                            ProductSpecification.UPCLabel.PullDate = PullDate
                            ProductSpecification.UPCLabel.AlternativeUPCName = AlternativeUPCName
                            OrderLine.UPCProducts.Add(ProductSpecification)
                        Next
                    Else
                        ' A non-combo line gets a single specification whose label is the same
                        ' UPCLabel object as the line's box label.
                        ProductSpecification = New ProductSpecification
                        ProductSpecification.UPCLabel = New UPCLabel
                        ProductSpecification.Product = OrderLine.Product
                        ProductSpecification.UPCLabel = OrderLine.UPCBox
                        OrderLine.UPCProducts.Add(ProductSpecification)
                    End If


                Else
                    ' Lines without a recipe carry blank label fields and one specification with
                    ' no product, so later code still finds exactly one entry in UPCProducts.
                    OrderLine.UPCBox.Number = ""
                    OrderLine.UPCBox.RetailPrice = ""
                    OrderLine.UPCBox.PullDate = ""
                    OrderLine.UPCBox.AlternativeUPCName = ""
                    OrderLine.UPCBox.Comments = ""
                    ProductSpecification = New ProductSpecification
                    ProductSpecification.UPCLabel = New UPCLabel
                    ProductSpecification.Product = Nothing
                    ProductSpecification.UPCLabel = OrderLine.UPCBox
                    OrderLine.UPCProducts.Add(ProductSpecification)
                End If
                ' The maximum is recomputed for every row, so each row missing a number gets the
                ' current maximum plus one. With existing numbers 1, 2 and 5, the first empty row
                ' gets 6 and the next gets 7. If no row has a number, the first one gets 1.
                If dtProducts.Compute("MAX(ExternalSequenceNumber)", "") Is DBNull.Value Then
                    MaximumExternalSequenceNumber = 1
                Else
                    MaximumExternalSequenceNumber = CInt(dtProducts.Compute("MAX(ExternalSequenceNumber)", "") + 1)

                End If

                If Row.Item("ExternalSequenceNumber") Is DBNull.Value Then
                    Row.Item("ExternalSequenceNumber") = MaximumExternalSequenceNumber
                    ' AcceptChanges marks the row unchanged after the sequence number is written
                    ' back into the caller's table.
                    Row.AcceptChanges()
                End If
                OrderLine.ExternalSequenceNumber = CInt(Row.Item("ExternalSequenceNumber"))
                If Not Row.Item("GuesstimateLineId") Is DBNull.Value Then
                    OrderLine.GuesstimateLineId = CInt(Row.Item("GuesstimateLineId"))
                Else
                    ' -1 marks a line with no guesstimate line.
                    OrderLine.GuesstimateLineId = -1
                End If
                ' This overwrites any approver and date read from the row with the creator and
                ' today's date.
                If Not ByPassGuesstimate Then
                    OrderLine.ApprovedBy = CreatedBy
                    OrderLine.DateApproved = Now.Date
                End If
                Order.Lines.Add(OrderLine)
            Next

            ' Adjustments are attached only when the list has entries; otherwise Order.Adjustments
            ' keeps its default.
            If OrderAdjustments IsNot Nothing Then
                If OrderAdjustments.Count > 0 Then
                    Order.Adjustments = OrderAdjustments
                End If
            End If
            ' Order is replaced by the saved copy, whose Id is the new one after an insert.
            Order = SaveSaleOrderFixed_(Order)
            OrderId = Order.Id
            OrderNumber = Order.Id
            SaveOrderSuccess = True


        Catch ex As Exception
            Throw ex

        End Try
        ' Reloading gives the caller's grid the saved lines with their database ids.
        If SaveOrderSuccess Then
            dtProducts = GetOrderLinesDataTable(Order.Id)
        End If

        Return SaveOrderSuccess
    End Function

    ''' <summary>
    ''' Saves a deep copy of the order, so the caller's object is left unchanged. The settings read,
    ''' the insert or update, and the invoice update all run on one command and transaction. The
    ''' transaction is committed only after all of them succeed, and on any failure it is rolled
    ''' back and the exception rethrown. The connection is always closed and disposed in Finally.
    ''' </summary>
    Public Function SaveSaleOrderFixed_(ByVal SaleOrder As SaleOrder) As SaleOrder

        Dim SettingsManager As New DBManagerSettings(connectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim SaleOrderRelationShipMode As Boolean
        Dim AccountingSettings As DataRow

        SaleOrder = CType(SaleOrder.DeepClone(), SaleOrder)
        conn.Open()

        Dim tran As SqlClient.SqlTransaction = conn.BeginTransaction

        cmd.Connection = conn
        cmd.Transaction = tran
        Try
            ' Passing cmd makes the settings query run inside the same transaction.
            AccountingSettings = SettingsManager.GetAccountingSettings(cmd)
            SaleOrderRelationShipMode = CBool(AccountingSettings("SaleOrderRelationShipMode"))

            ' The accounting setting replaces whatever relationship mode the caller put on the
            ' order.
            If SaleOrderRelationShipMode Then
                SaleOrder.SaleOrderRelationShipMode = 1
            Else
                SaleOrder.SaleOrderRelationShipMode = 0
            End If
            ' An Id of -1 means the order is new and is inserted; any other Id updates the
            ' existing order.
            If SaleOrder.Id = -1 Then
                SaleOrder = InsertSaleOrderFixed_(SaleOrder, cmd)
            Else
                SaleOrder = UpdateSaleOrderFixed_(SaleOrder, cmd)
            End If
            ' The invoice update sees the order as returned by the insert or update, including a
            ' newly assigned Id.
            Me.UpdateInvoice(SaleOrder, cmd)
            cmd.Transaction.Commit()
        Catch ex As Exception
            cmd.Transaction.Rollback()
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()

        End Try
        Return SaleOrder
    End Function

End Class
