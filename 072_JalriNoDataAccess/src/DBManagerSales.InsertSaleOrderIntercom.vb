Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports System.Math


Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region "Sales Orders"

#Region "Intercom"
    ''' <summary>
    ''' Inserts the given sale order as a new order under freshly allocated order and line IDs,
    ''' recording the passed company as sender and the order's incoming Id as the related order.
    ''' Everything is written inside one SQL transaction: the header, an 'Order Created' log, every
    ''' line, the per-store box splits with their logs, and any guesstimate links. The customer's
    ''' unit-of-measure defaults and EDI trading-partner flag are read once through the shared
    ''' command, then applied to each line before it is written. Each line is first inserted with
    ''' its full column set; if that insert throws, a reduced insert is tried that carries the
    ''' line's former Id and OrderId as related keys. On success the passed object is returned with
    ''' its Id, line Ids and store LineIds replaced; on any failure the transaction is rolled back
    ''' and Nothing is returned.
    ''' </summary>
    Public Function InsertSaleOrderIntercom(SaleOrder As SaleOrder, Company As Companies.BusinessEntities.ThinCompany) As SaleOrder
        ' The settings and customer helpers are built on this class's connection string; only the
        ' customer and general helpers are later handed cmd, so their queries can run on the same
        ' connection and transaction.
        Dim dbMngProductionSettings As New DBManagerSettings(Me.ConnString)
        Dim dbMngCustomers As New DBManagerCustomers(Me.ConnString)
        Dim dbGeneral As New General.DataAccess.DBManagerGeneral(connectionString)
        Dim strSQL As String
        Dim conn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand
        Dim transaction As SqlTransaction
        Dim saleOrderLine As SaleOrderLine
        Dim saleStore As ThinSaleOrderLineStore
        Dim productTitle As String
        Dim upcBoxCode As String
        Dim upcBoxNumber As String
        Dim upcBoxName As String
        Dim upcBoxPullDate As String
        Dim upcBoxRetailPrice As String
        Dim productSpecification As Products.BusinessEntities.ProductSpecification
        Dim upcBoxComments As String
        Dim sku As String
        Dim itemIsCorrect As Boolean = True
        Dim upcLabel As Products.BusinessEntities.UPCLabel
        Dim nDaysBeforeFulfillmentDate As Integer
        Dim defaultUnitOfMeasureCode As String
        Dim comboProductUnitOfMeasureCode As String
        Dim customerIsEDITrandingPartner As Boolean = False
        Dim unitOfMeasureEDIFlag As Boolean = False

        Dim userId As String
        Dim lineId As Integer
        Dim flowerStems As Double
        Dim roseStems As Double


        ' Both numbers are read before the connection below is opened and the transaction begun,
        ' and both come from tblOrders.
        Dim nextOrderId As Integer = GetNextID("tblOrders", "OrderId")
        Dim nextInvoiceId As Integer = GetNextID("tblOrders", "InvoiceId")
        ' Drops the time part, so the DueDate written as yyyyMMdd and the fulfillment date derived
        ' from it both start from midnight; the caller sees this change on the returned object.
        SaleOrder.DueDate = SaleOrder.DueDate.Date

        ' The creator value is formatted once and then reused verbatim in every log and store
        ' insert, matching what the header insert writes to CreatedBy.
        userId = CStr(FormatSQLString(SaleOrder.CreatedBy))

        Try
            'Open connection and begin transaction
            conn.Open()
            ' Every statement below goes through cmd, which carries this transaction, so the
            ' header, lines, stores and logs commit or roll back together.
            transaction = conn.BeginTransaction()
            'Create command, to execute sql
            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transaction

            'Insert the Order
            strSQL = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId"
            strSQL = strSQL + ", DueDate, PONumber, CutoffTime, Comments, DateCreated, CreatedBy, SalesPerson "
            strSQL = strSQL + ", SaleTypeId, Released, AllowLastTimeChanges, IsMultiStoreOrder, StoreAssigned"
            strSQL = strSQL + ", DateTransferred, SentBy, SentByCompanyId, RelatedOrderId, ShippingMode, InvoicingMode, SalesProgram, LabelPrintingMode, FulFillmentDate) VALUES ("
            strSQL = strSQL + nextOrderId.ToString & ","
            strSQL = strSQL + nextInvoiceId.ToString & ","
            strSQL = strSQL + SaleOrder.CompanyId.ToString & ","
            ' CustomerId is the only header value bound as a parameter; every other value is
            ' concatenated into the text, so this parameter is added just before execution and
            ' cleared straight after.
            strSQL = strSQL + "@CustomerId,"
            strSQL = strSQL + CType(SaleOrder.Carrier.Id, Integer).ToString & ","
            ' Dates are written as yyyyMMdd with the invariant culture, so the text does not
            ' depend on the thread's culture.
            strSQL = strSQL + FormatSQLString(SaleOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ","
            strSQL = strSQL + FormatSQLString(SaleOrder.PONumber) + ","
            strSQL = strSQL + FormatSQLString(SaleOrder.CutoffTime) + ","
            strSQL = strSQL + FormatSQLString(SaleOrder.Comments) + ","
            strSQL = strSQL + " GETDATE(),"
            strSQL = strSQL + FormatSQLString(SaleOrder.CreatedBy) + ","
            strSQL = strSQL + FormatSQLString(SaleOrder.SalesPerson) + ","
            strSQL = strSQL + CType(SaleOrder.SaleTypeId, Integer).ToString & ","
            ' A VB True converts to -1 and False to 0, so Abs yields 1 or 0 for the bit column;
            ' the same pattern is used for Allocated and IsCombo.
            strSQL = strSQL + Abs(CInt(SaleOrder.Released)).ToString & ","
            ' AllowLastTimeChanges and IsMultiStoreOrder are always written as 0, while
            ' StoreAssigned comes from Allocated.
            strSQL = strSQL + "0,0,"
            strSQL = strSQL + Abs(CInt(SaleOrder.Allocated)).ToString & ","
            strSQL = strSQL + " GETDATE(),"
            ' SentBy, SentByCompanyId and RelatedOrderId record where the order came from: the
            ' passed company and the order's Id as it arrived, read here before that Id is
            ' replaced by the new one.
            strSQL = strSQL + FormatSQLString(Company.Name) + ","
            strSQL = strSQL + FormatSQLString(Company.Id) + ","
            strSQL = strSQL + SaleOrder.Id.ToString & ","
            strSQL = strSQL + CType(SaleOrder.ShippingMode, Integer).ToString & ","
            strSQL = strSQL + CType(SaleOrder.InvoicingMode, Integer).ToString & ","
            strSQL = strSQL + CType(SaleOrder.SalesProgram, Integer).ToString & ","
            strSQL = strSQL + CType(SaleOrder.LabelPrintingMode, Integer).ToString & ","

            ' An explicit fulfillment date wins. Otherwise the DueDate is moved back by the
            ' DaysBeforeFulfillmentDate production setting; for example, a setting of 3 gives a
            ' fulfillment date three days before the due date. The setting is only read in this
            ' branch.
            If SaleOrder.FulFillmentDate IsNot Nothing Then
                strSQL = strSQL + FormatSQLString(SaleOrder.FulFillmentDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            Else
                nDaysBeforeFulfillmentDate = CInt(dbMngProductionSettings.GetProductionSettings()("DaysBeforeFulfillmentDate"))
                strSQL = strSQL + FormatSQLString(SaleOrder.DueDate.AddDays(nDaysBeforeFulfillmentDate * (-1)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            End If

            strSQL = strSQL + ")"
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("@CustomerId", SaleOrder.Customer.Id)
            cmd.ExecuteNonQuery()
            ' cmd is reused for every later statement, so clearing lets those statements start
            ' without a stale @CustomerId.
            cmd.Parameters.Clear()

            ' From here on SaleOrder.Id holds the new order number; the incoming Id survives only
            ' in the RelatedOrderId already written.
            SaleOrder.Id = nextOrderId

            'insertar en los logs
            strSQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            strSQL += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            ' Writes a single 'Order Created' entry with placeholder old and new values and no
            ' product, before any line exists.
            strSQL = strSQL + nextOrderId.ToString & ","
            strSQL = strSQL + userId & ", "
            strSQL += "'Order Created',"
            strSQL += "'-',"
            strSQL += "'-',"
            strSQL += "NULL,"
            strSQL += "GETDATE()"
            strSQL += ")"
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            'get ucd unit of measure for customer.
            defaultUnitOfMeasureCode = dbMngCustomers.GetInvoicingUnitOfMeasure(SaleOrder.Customer.Id, cmd)
            'get ucd unit of measure available for combo product
            comboProductUnitOfMeasureCode = dbMngCustomers.GetComboInvoicingUnitOfMeasure(SaleOrder.Customer.Id, cmd)
            'get if customer is an EDI tradding partner 
            customerIsEDITrandingPartner = dbMngCustomers.IsCustomerEDITradingPartner(SaleOrder.Customer.Id, cmd)

            ' Read once; the counter is then advanced locally only after a line goes through the
            ' full insert, so lines written that way get consecutive LineIds from this start.
            lineId = GetNextID("tblOrderLines", "LineId")
            '----------------------------------------------------------------- Insert line items
            For Each saleOrderLine In SaleOrder.Lines
                ' These two stem counts are used only by the fallback insert; the main insert
                ' recomputes stems and roses through the GetStems and GetRoseStems overloads that
                ' take cmd.
                flowerStems = saleOrderLine.Product.Quantity
                'Get the number of rose stems
                roseStems = GetRoseStems(saleOrderLine.Product)
                productTitle = CStr(FormatSQLString(saleOrderLine.ProductName))
                upcBoxCode = CStr(FormatSQLString(saleOrderLine.BoxCode))
                sku = CStr(FormatSQLString(saleOrderLine.SKU))

                ' For combo lines the box-level UPC fields go into the UPCBox, PullDateBox and
                ' RetailPriceBox columns. Non-combo lines get the SQL keyword NULL there, and
                ' their box UPC values go to the per-line UPC columns further down.
                If saleOrderLine.Product.IsCombo Then
                    upcBoxName = CStr(FormatSQLString(saleOrderLine.UPCBox.Name))
                    upcBoxNumber = CStr(FormatSQLString(saleOrderLine.UPCBox.Number))
                    upcBoxPullDate = CStr(FormatSQLString(saleOrderLine.UPCBox.PullDate))
                    upcBoxRetailPrice = CStr(FormatSQLString(saleOrderLine.UPCBox.RetailPrice))
                Else
                    upcBoxName = "NULL"
                    upcBoxNumber = "NULL"
                    upcBoxPullDate = "NULL"
                    upcBoxRetailPrice = "NULL"
                End If


                upcLabel = GetSaleOrderLineUPC(saleOrderLine, Nothing)
                'Try to get the unit of measure from products
                If saleOrderLine.CustomerUnitOfMeasure Is Nothing OrElse saleOrderLine.CustomerUnitOfMeasure = "" Then
                    If saleOrderLine.Product.IsCombo Then
                        If comboProductUnitOfMeasureCode IsNot Nothing Then
                            saleOrderLine.CustomerUnitOfMeasure = comboProductUnitOfMeasureCode
                        Else
                            If defaultUnitOfMeasureCode Is Nothing Then
                                If saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                    saleOrderLine.CustomerUnitOfMeasure = "BU"
                                ElseIf saleOrderLine.PackUnit = EnumPackUnits.Single Then
                                    saleOrderLine.CustomerUnitOfMeasure = "SM"
                                End If
                            Else
                                saleOrderLine.CustomerUnitOfMeasure = defaultUnitOfMeasureCode
                            End If
                        End If
                    Else
                        If defaultUnitOfMeasureCode Is Nothing Then
                            If saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                saleOrderLine.CustomerUnitOfMeasure = "BU"
                            ElseIf saleOrderLine.PackUnit = EnumPackUnits.Single Then
                                saleOrderLine.CustomerUnitOfMeasure = "SM"
                            End If
                        Else
                            saleOrderLine.CustomerUnitOfMeasure = defaultUnitOfMeasureCode
                        End If
                    End If
                End If

                ' For EDI trading partners the resolved unit must be EDI-enabled. The exception
                ' thrown here is caught by the outer handler, which rolls back the whole order and
                ' returns Nothing.
                If customerIsEDITrandingPartner Then
                    unitOfMeasureEDIFlag = dbGeneral.IsUnitOfMeasureEDIEnable(saleOrderLine.CustomerUnitOfMeasure, cmd)
                    If unitOfMeasureEDIFlag = False Then
                        Throw New Exception("Customer unit of measure '" + saleOrderLine.CustomerUnitOfMeasure + "' is not valid for EDI standard.")
                    End If
                End If

                'Inserting sale order line
                'IsCombo

                strSQL = "INSERT INTO tblOrderLines "
                strSQL += "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot "
                strSQL += ", UPCBox, PullDateBox, RetailPriceBox, Boxes, Pack, PackUnit "
                strSQL += ", Price, IsCombo, Stems, Roses, UPC, RetailPrice, PullDate "
                strSQL += ", UPCName, UPCComments, CustomerPackUnit, ParentKitId, "
                strSQL += " ProductKitComponentId, VendorCode, SleeveCode, BoxesProjected, Comments, CustomerUnitOfMeasure, CostUnit,ExternalSequenceNumber) VALUES "
                strSQL = strSQL + "(" + nextOrderId.ToString
                strSQL = strSQL + "," + lineId.ToString
                ' Values follow the column list position by position, so ProductId receives the
                ' product type's Id and RecipeId receives the product's own Id.
                strSQL = strSQL + "," + CType(saleOrderLine.Product.ProductType.Id, String)
                strSQL = strSQL + "," + CType(saleOrderLine.Product.Id, String)

                strSQL = strSQL + "," + productTitle
                ' BoxCode is stored in upper case, and Slot receives the SKU.
                strSQL = strSQL + "," + upcBoxCode.ToUpper
                strSQL = strSQL + "," + sku
                strSQL = strSQL + "," + upcBoxNumber
                strSQL = strSQL + "," + upcBoxPullDate
                strSQL = strSQL + "," + upcBoxRetailPrice
                strSQL = strSQL + "," + saleOrderLine.Boxes.ToString
                strSQL = strSQL + "," + saleOrderLine.Pack.ToString
                strSQL = strSQL + "," + CType(saleOrderLine.PackUnit, String)
                ' Invariant culture keeps a period as the decimal separator regardless of the
                ' thread's culture, so the price stays a valid numeric literal.
                strSQL = strSQL + "," + saleOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL + "," + Abs((CInt(saleOrderLine.Product.IsCombo))).ToString
                strSQL = strSQL + "," + GetStems(saleOrderLine.Product, cmd).ToString
                strSQL = strSQL + "," + GetRoseStems(saleOrderLine.Product, cmd).ToString
                'UPCBox Data
                If saleOrderLine.Product.IsCombo Then
                    upcBoxRetailPrice = ""
                    upcBoxNumber = ""
                    upcBoxPullDate = ""
                    upcBoxName = ""

                    If saleOrderLine.UPCProducts IsNot Nothing Then
                        For Each productSpecification In saleOrderLine.UPCProducts
                            upcBoxNumber = upcBoxNumber & productSpecification.UPCLabel.Number.ToString & "¦"
                            upcBoxName = upcBoxName & productSpecification.UPCLabel.Name.ToString & "¦"
                            upcBoxRetailPrice = upcBoxRetailPrice & productSpecification.UPCLabel.RetailPrice.ToString & "¦"
                            upcBoxPullDate = upcBoxPullDate & productSpecification.UPCLabel.PullDate.ToString & "¦"
                        Next
                    End If
                    upcBoxPullDate = CStr(FormatSQLString(upcBoxPullDate))
                    upcBoxNumber = CStr(FormatSQLString(upcBoxNumber))
                    upcBoxName = CStr(FormatSQLString(upcBoxName))
                    upcBoxRetailPrice = CStr(FormatSQLString(upcBoxRetailPrice))

                Else
                    ' Non-combo lines write their box UPC values here instead of in the box
                    ' columns, which got NULL above.
                    upcBoxNumber = CStr(FormatSQLString(saleOrderLine.UPCBox.Number))
                    upcBoxName = CStr(FormatSQLString(saleOrderLine.UPCBox.Name))
                    upcBoxPullDate = CStr(FormatSQLString(saleOrderLine.UPCBox.PullDate))
                    upcBoxRetailPrice = CStr(FormatSQLString(saleOrderLine.UPCBox.RetailPrice))
                End If
                ' UPCBox is read for every line, combo or not, so the comments column always comes
                ' from the box.
                upcBoxComments = CStr(FormatSQLString(saleOrderLine.UPCBox.Comments))

                strSQL = strSQL + "," + upcBoxNumber.ToString
                strSQL = strSQL + "," + upcBoxRetailPrice.ToString
                strSQL = strSQL + "," + upcBoxPullDate.ToString
                strSQL = strSQL + "," + upcBoxName.ToString
                strSQL = strSQL + "," + upcBoxComments.ToString
                ' Only a CustomerPackUnit of exactly 1 is written; any other value becomes NULL.
                strSQL = strSQL + "," + IIf(saleOrderLine.CustomerPackUnit = 1, "1", "NULL")

                ' A value of -1 marks an unset kit parent, kit component or projected box count,
                ' and each of these is written as NULL.
                If saleOrderLine.ParentKitId <> -1 Then
                    strSQL = strSQL + "," + saleOrderLine.ParentKitId.ToString
                Else
                    strSQL = strSQL + "," + "NULL"
                End If
                If saleOrderLine.ProductKitComponentId <> -1 Then
                    strSQL = strSQL + "," + saleOrderLine.ProductKitComponentId.ToString
                Else
                    strSQL = strSQL + "," + "NULL"
                End If
                strSQL = strSQL + "," + FormatSQLString(saleOrderLine.VendorCode)
                strSQL = strSQL + "," + FormatSQLString(saleOrderLine.SleeveCode)
                If saleOrderLine.BoxesProjected <> -1 Then
                    strSQL = strSQL + "," + saleOrderLine.BoxesProjected.ToString
                Else
                    strSQL = strSQL + "," + "NULL"
                End If
                strSQL = strSQL + "," + FormatSQLString(saleOrderLine.Comments)
                strSQL = strSQL + "," + FormatSQLString(saleOrderLine.CustomerUnitOfMeasure)
                strSQL = strSQL + "," + FormatSQLString(saleOrderLine.CostUnit)
                strSQL = strSQL + "," + FormatSQLString(saleOrderLine.ExternalSequenceNumber)
                strSQL = strSQL + ")"
                cmd.CommandText = strSQL

                ' If the full insert throws, the line is retried with a reduced column list inside
                ' this handler; a second failure propagates to the outer handler and rolls back
                ' the order.
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' Marks the line so the LineId counter is not advanced for it.
                    itemIsCorrect = False
                    ' The unit of measure was already resolved before the first attempt, so this
                    ' repeat only changes anything when that pass left it empty.
                    If saleOrderLine.CustomerUnitOfMeasure Is Nothing OrElse saleOrderLine.CustomerUnitOfMeasure = "" Then
                        If saleOrderLine.Product.IsCombo Then
                            If comboProductUnitOfMeasureCode IsNot Nothing Then
                                saleOrderLine.CustomerUnitOfMeasure = comboProductUnitOfMeasureCode
                            Else
                                If defaultUnitOfMeasureCode Is Nothing Then
                                    If saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                        saleOrderLine.CustomerUnitOfMeasure = "BU"
                                    ElseIf saleOrderLine.PackUnit = EnumPackUnits.Single Then
                                        saleOrderLine.CustomerUnitOfMeasure = "SM"
                                    End If
                                Else
                                    saleOrderLine.CustomerUnitOfMeasure = defaultUnitOfMeasureCode
                                End If
                            End If
                        Else
                            If defaultUnitOfMeasureCode Is Nothing Then
                                If saleOrderLine.PackUnit = EnumPackUnits.Stems Then
                                    saleOrderLine.CustomerUnitOfMeasure = "BU"
                                ElseIf saleOrderLine.PackUnit = EnumPackUnits.Single Then
                                    saleOrderLine.CustomerUnitOfMeasure = "SM"
                                End If
                            Else
                                saleOrderLine.CustomerUnitOfMeasure = defaultUnitOfMeasureCode
                            End If
                        End If
                    End If

                    If customerIsEDITrandingPartner Then
                        unitOfMeasureEDIFlag = dbGeneral.IsUnitOfMeasureEDIEnable(saleOrderLine.CustomerUnitOfMeasure, cmd)
                        If unitOfMeasureEDIFlag = False Then
                            Throw New Exception("Customer unit of measure '" + saleOrderLine.CustomerUnitOfMeasure + "' is not valid for EDI standard.")
                        End If
                    End If

                    'Inserting sale order line
                    'IsCombo
                    strSQL = "INSERT INTO tblOrderLines "
                    ' The reduced insert has no LineId, UPC comments, pack-unit, kit, vendor,
                    ' sleeve, projected-box or comment columns, and adds RelatedLineId and
                    ' RelatedOrderId.
                    strSQL += "(OrderId, ProductId, RecipeId, Name, BoxCode, Slot"
                    strSQL += ", UPCBox, PullDateBox, RetailPriceBox, Boxes, Pack, PackUnit, Price, IsCombo, Stems, Roses, UPC, RetailPrice, PullDate, UPCName, RelatedLineId, RelatedOrderId, CustomerUnitOfMeasure, CostUnit,ExternalSequenceNumber) VALUES "
                    strSQL = strSQL + "(" + nextOrderId.ToString
                    strSQL = strSQL + "," + CType(saleOrderLine.Product.ProductType.Id, String)
                    strSQL = strSQL + "," + CType(saleOrderLine.Product.Id, String)

                    ' Unlike the full insert, this one upper-cases the product name.
                    strSQL = strSQL + "," + productTitle.ToUpper
                    strSQL = strSQL + "," + upcBoxCode.ToUpper
                    strSQL = strSQL + "," + sku
                    strSQL = strSQL + "," + upcBoxNumber
                    strSQL = strSQL + "," + upcBoxPullDate
                    strSQL = strSQL + "," + upcBoxRetailPrice
                    strSQL = strSQL + "," + saleOrderLine.Boxes.ToString
                    strSQL = strSQL + "," + saleOrderLine.Pack.ToString
                    strSQL = strSQL + "," + CType(saleOrderLine.PackUnit, String)
                    strSQL = strSQL + "," + saleOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    strSQL = strSQL + "," + Abs((CInt(saleOrderLine.Product.IsCombo))).ToString
                    ' Stems and roses come from the values captured at the top of the loop: the
                    ' product quantity and the result of the single-argument GetRoseStems.
                    strSQL = strSQL + "," + flowerStems.ToString
                    strSQL = strSQL + "," + roseStems.ToString
                    'UPCBox Data
                    If saleOrderLine.Product.IsCombo Then
                        upcBoxRetailPrice = ""
                        upcBoxNumber = ""
                        upcBoxPullDate = ""
                        upcBoxName = ""

                        If saleOrderLine.UPCProducts IsNot Nothing Then
                            For Each productSpecification In saleOrderLine.UPCProducts
                                upcBoxNumber = upcBoxNumber & productSpecification.UPCLabel.Number.ToString & "¦"
                                upcBoxName = upcBoxName & productSpecification.UPCLabel.Name.ToString & "¦"
                                upcBoxRetailPrice = upcBoxRetailPrice & productSpecification.UPCLabel.RetailPrice.ToString & "¦"
                                upcBoxPullDate = upcBoxPullDate & productSpecification.UPCLabel.PullDate.ToString & "¦"
                            Next
                        End If
                        upcBoxPullDate = CStr(FormatSQLString(upcBoxPullDate))
                        upcBoxNumber = CStr(FormatSQLString(upcBoxNumber))
                        upcBoxName = CStr(FormatSQLString(upcBoxName))
                        upcBoxRetailPrice = CStr(FormatSQLString(upcBoxRetailPrice))

                    Else
                        upcBoxNumber = CStr(FormatSQLString(saleOrderLine.UPCBox.Number))
                        upcBoxName = CStr(FormatSQLString(saleOrderLine.UPCBox.Name))
                        upcBoxPullDate = CStr(FormatSQLString(saleOrderLine.UPCBox.PullDate))
                        upcBoxRetailPrice = CStr(FormatSQLString(saleOrderLine.UPCBox.RetailPrice))
                    End If
                    strSQL = strSQL + "," + upcBoxNumber.ToString
                    strSQL = strSQL + "," + upcBoxRetailPrice.ToString
                    strSQL = strSQL + "," + upcBoxPullDate.ToString
                    strSQL = strSQL + "," + upcBoxName.ToString

                    ' The line's incoming Id and OrderId are stored as the related keys; they are
                    ' read before the line's Id is overwritten with the new LineId.
                    strSQL = strSQL + "," + FormatSQLString(saleOrderLine.Id)
                    strSQL = strSQL + "," + FormatSQLString(saleOrderLine.OrderId)
                    strSQL = strSQL + "," + FormatSQLString(saleOrderLine.CustomerUnitOfMeasure)
                    strSQL = strSQL + "," + FormatSQLString(saleOrderLine.CostUnit)
                    strSQL = strSQL + "," + FormatSQLString(saleOrderLine.ExternalSequenceNumber)
                    strSQL = strSQL + ")"
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                End Try


                'set Line id generated
                saleOrderLine.Id = lineId
                'line and customers stores
                For Each saleStore In saleOrderLine.SaleOrderLineStores
                    ' Writes one row per store split, keyed by the new LineId with the store bound
                    ' as @StoreId; the price is fixed at 0 and the creator is the preformatted
                    ' userId.
                    strSQL = " INSERT INTO tblOrderLinesAndCustomers "
                    strSQL += " (LineId, CustomerId, Boxes, Price, DateCreated, Createdby) "
                    strSQL += " VALUES ( "
                    strSQL = strSQL + lineId.ToString + ", "
                    strSQL = strSQL + "@StoreId, "
                    strSQL = strSQL + CType(saleStore.Boxes, String) + ", "
                    strSQL += "0 , "
                    strSQL += " GETDATE() , "
                    strSQL += userId
                    strSQL += ")"
                    cmd.CommandText = strSQL
                    cmd.Parameters.AddWithValue("@StoreId", saleStore.StoreId)
                    cmd.ExecuteNonQuery()
                    ' Clearing lets the log insert, and the next store's insert, add their own
                    ' parameters to the shared command without duplicates.
                    cmd.Parameters.Clear()

                    'insert logs
                    strSQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    ' Each store split also gets a 'Boxes' change log entry, with the box count as
                    ' the new value.
                    strSQL += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    strSQL = strSQL + nextOrderId.ToString & ","
                    strSQL = strSQL + userId & ", "
                    strSQL += "'Boxes',"
                    strSQL += "'-',"
                    strSQL += "@NewValue,"
                    strSQL += "@Product,"
                    strSQL += " GETDATE()"
                    strSQL += ")"
                    cmd.CommandText = strSQL
                    cmd.Parameters.AddWithValue("@NewValue", CType(saleStore.Boxes, String))
                    ' The product text is the category code, a dash, the product Id padded to at
                    ' least five digits, and the store Id in brackets; product 42 at store 7 gives
                    ' <code>-00042 [7].
                    cmd.Parameters.AddWithValue("@Product", GetProductCategoryCode(saleOrderLine.Product.ProductType.Id) & "-" &
                        Format(saleOrderLine.Product.Id, "#00000") + " [" & saleStore.StoreId & "]")
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    'set the line id for the saleOrderLineStore
                    saleStore.LineId = lineId
                Next

                'Guesstimate relation with sales order
                If saleOrderLine.GuesstimateLineId <> -1 Then
                    ' When a guesstimate line is set (-1 means none), links it to the LineId just
                    ' assigned to this line.
                    strSQL = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                    strSQL += " (GuesstimateLineId, OrderLineId) VALUES"
                    strSQL = strSQL + " (" + saleOrderLine.GuesstimateLineId.ToString
                    strSQL = strSQL + "," + saleOrderLine.Id.ToString
                    strSQL += ")"
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                End If

                ' After a fallback insert the counter stays put, so the next line gets the same
                ' LineId value that this line's Id, store rows and guesstimate link already use.
                If itemIsCorrect Then
                    lineId += 1
                End If
                ' Reset so the next line starts as a full insert.
                itemIsCorrect = True
                ' Runs after the line's Id has been set, and passes the shared command that
                ' carries the transaction.
                Call SaveOrderLinesProducts(saleOrderLine, cmd)
            Next

            ' The commit happens only after every line is written; the returned object now carries
            ' the new order Id, line Ids and store LineIds.
            transaction.Commit()
            Return SaleOrder

        Catch ex As Exception
            ' Any failure ends up here, including the EDI unit check. The transaction is still
            ' Nothing if opening the connection failed, hence the check. The exception itself is
            ' discarded, so the caller only sees Nothing.
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            Return Nothing
        Finally
            ' Runs after the Return in the Try and after the one in the Catch, so the connection,
            ' transaction and command are released on every path.
            conn.Close()
            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
            cmd.Dispose()
            conn.Dispose()

        End Try
    End Function

#End Region

#End Region

End Class
