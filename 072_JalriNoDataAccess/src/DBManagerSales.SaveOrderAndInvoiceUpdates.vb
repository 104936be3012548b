' SaveOrder turns the order header arguments and a DataTable of line rows into a SaleOrder. It
' fills each line with its product, unit of measure, UPC label data and combo component
' specifications, saves the order through SaveSaleOrderFixed, and then replaces the caller's table
' with the lines reloaded by GetOrderLinesDataTable. GetUPComments is called once per row to
' supply the box label comments. The remaining members are query helpers: one reads standing order
' request lines, one reads a single store order line for an invoice integration number, and
' several update statements run through ExecuteNonQuery on a SqlCommand that the caller supplies.
' UpdateInvoice passes the order and that same command to an accounting data-access class that it
' loads by type name through RuntimeObject.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess

Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports GalviNor.Core.Runtime
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Save order
    ''' </summary>
    Public Function SaveOrder(ByRef OrderId As Integer, ByRef OrderNumber As Integer,
                                ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer,
                                ByVal DueDate As String, ByVal WeekId As Integer, ByVal PONumber As String,
                                ByVal CutoffTime As String, ByVal SaleTypeId As Integer, ByVal Comments As String,
                                ByVal CreatedBy As String, ByVal SalesPerson As String, ByVal Released As Boolean,
                                ByVal SalesProgram As Enums.SalesProgram, ByVal SaveInitialBoxesProjected As Boolean,
                                ByRef dtProducts As DataTable, ByVal FinalCustomerId As String, ByVal InvoiceId As Integer,
                                ByVal CustomerVendorAccountNumberId As String, ByVal OrderAdjustments As List(Of OrderAdjustment),
                                ByVal CustomerCode As String, Optional ByVal AutoCompleteOpenMarketOrders As Boolean = False,
                                Optional ByVal SaleOrderRelationshipMode As Integer? = Nothing, Optional ByVal NumberOfInvoices As Integer? = Nothing,
                                Optional ByVal OptionPrice As String = "") As Boolean


        ' The product manager supplies the active product model and the product lookups, and the
        ' settings manager supplies the fulfillment-day and farm-line settings read below.
        Dim dbManagerProduct As New DBManagerProducts(connectionString)
        Dim dbManagerSettings As New DBManagerSettings(connectionString)
        Dim saleOrder As New SaleOrder
        Dim tempSaleOrderLine As New SaleOrderLine
        Dim dr As DataRow
        Dim productName As String
        Dim boxCode As String
        Dim slot As String
        Dim upcName As String
        Dim upcCode As String
        Dim pullDate As String
        Dim retailPrice As String
        Dim upcNameBox As String
        Dim retailPriceBox As String
        Dim pullDateBox As String
        Dim vendorCode As String
        Dim integrationCode As String
        Dim alternativeName As String
        Dim alternativeNameBox As String
        Dim arrayUPCNames() As String
        Dim arrayUPCCodes() As String
        Dim arrayPullDates() As String
        Dim arrayRetailPrices() As String
        Dim arrayAlternativeNames() As String
        Dim offset As Integer = 0
        Dim numDaysForFulfillmentDate As Integer
        Dim chpSplitter As Char = Chr(166) 'Chr(166) = ¦, this is the splitter character.
        Dim generateFarmLineOnSaleLineApproval As Boolean
        Dim _activeProductModel As ActiveProductModel

        ' Read once before the loop, this model decides which product life-cycle stage combo
        ' recipes are loaded from.
        _activeProductModel = dbManagerProduct.GetActiveProductModel()

        ' Customer and Carrier must exist before their Id properties are assigned below, or those
        ' assignments would fail on Nothing.
        saleOrder.Customer = New ThinCustomer
        saleOrder.Carrier = New ThinCarrier

        saleOrder.Lines = New List(Of SaleOrderLine)()
        Dim saved As Boolean = False
        Dim priceOptionDefault As String

        ' A Nothing or empty OptionPrice falls back to "BUL", and the choice is kept in the
        ' instance field priceOption, so it stays set on this manager after the call.
        If String.IsNullOrEmpty(OptionPrice) Then
            priceOptionDefault = "BUL"
            Me.priceOption = priceOptionDefault
        Else
            Me.priceOption = OptionPrice
        End If

        saved = False

        saleOrder.Id = OrderId
        saleOrder.CompanyId = CompanyId
        saleOrder.Customer.Id = CustomerId
        saleOrder.Carrier.Id = CarrierId
        ' Date.Parse follows the current culture and throws on text it cannot read, which aborts
        ' the save before any line is built; DeliveryDate is parsed from the same string.
        saleOrder.DueDate = Date.Parse(DueDate)

        saleOrder.SaleTypeId = SaleTypeId
        saleOrder.Released = Released
        saleOrder.CustomerCode = CustomerCode
        saleOrder.PONumber = PONumber
        saleOrder.CutoffTime = CutoffTime
        saleOrder.Comments = Comments

        saleOrder.CreatedBy = CreatedBy
        saleOrder.SalesPerson = SalesPerson
        saleOrder.SalesProgram = SalesProgram
        ' The invoicing, label printing and shipping modes are all set to the enum member whose
        ' value is zero.
        saleOrder.InvoicingMode = CType(0, InvoicingMode)
        saleOrder.LabelPrintingMode = CType(0, LabelPrintingMode)
        saleOrder.ShippingMode = CType(0, ShippingMode)

        saleOrder.DeliveryDate = Date.Parse(DueDate)

        ' Integer.Parse throws if FinalCustomerId is empty or not numeric, so callers must always
        ' pass a number here.
        saleOrder.FinalCustomerId = Integer.Parse(FinalCustomerId)
        ' Cleared here and then recomputed from the due date once the production setting has been
        ' read.
        saleOrder.FulFillmentDate = Nothing

        saleOrder.Invoice = InvoiceId
        saleOrder.NumberOfinvoices = NumberOfInvoices


        ' In Visual Basic, Nothing compares equal to "", so both Nothing and empty text leave the
        ' vendor account at its default; non-numeric text makes CInt throw.
        If (CustomerVendorAccountNumberId <> "") Then
            saleOrder.CustomerVendorAccountNumberId = CInt(CustomerVendorAccountNumberId)
        End If

        ' Without an explicit mode, the order is saved as the Primary side of its relationship.
        If (SaleOrderRelationshipMode.HasValue) Then
            saleOrder.SaleOrderRelationShipMode = SaleOrderRelationshipMode.Value
        Else
            saleOrder.SaleOrderRelationShipMode = Common.Enums.SaleOrderRelationShipMode.Primary
        End If

        ' With a setting of 2, a due date on day 10 gives a fulfillment date on day 8, because the
        ' day count is negated before AddDays.
        numDaysForFulfillmentDate = dbManagerSettings.GetProductionSettings("DaysBeforeFulfillmentDate")
        saleOrder.FulFillmentDate = saleOrder.DueDate.AddDays(numDaysForFulfillmentDate * -1)

        ' When this setting is False, every line is approved by the creator at the end of the
        ' loop.
        generateFarmLineOnSaleLineApproval = dbManagerSettings.GetSalesSettings("GenerateFarmLineOnSaleLineApproval")
        ' Any exception is rethrown, so saved stays False, the table is not reloaded and the
        ' caller sees the error instead of a False return.
        Try
            For Each dr In dtProducts.Rows
                Dim UnitOfMeasure As String = ""
                ' A new line object is created for each row, so no values carry over from the
                ' previous row.
                tempSaleOrderLine = New SaleOrderLine

                ' A DBNull unit leaves UnitOfMeasure empty, which later decides between the
                ' product default and an error.
                If (Not dr("UnitOfMeasure") Is DBNull.Value) Then
                    UnitOfMeasure = dr("UnitOfMeasure").ToString.Trim
                End If

                tempSaleOrderLine.UPCBox = New UPCLabel()
                tempSaleOrderLine.UPCProducts = New List(Of ProductSpecification)()

                'You're adding a Product
                If Not dr("LineId") Is DBNull.Value Then
                    ' Rows without a LineId leave Id at its default value.
                    tempSaleOrderLine.Id = dr("LineId")
                End If

                ' A row with a RecipeId is a product line. An explicit unit wins over the
                ' product's default, which is "BU" for bundle products and "SM" for everything
                ' else.
                If Not dr("RecipeId") Is DBNull.Value Then
                    tempSaleOrderLine.Product = dbManagerProduct.GetThinProduct(dr("RecipeId"))

                    If UnitOfMeasure <> "" Then
                        tempSaleOrderLine.UnitOfMeasure = UnitOfMeasure
                    Else
                        If tempSaleOrderLine.Product.DefaultPackUnit = Enums.DefaultPackUnit.ProductBundle Then
                            tempSaleOrderLine.UnitOfMeasure = "BU"
                        Else
                            tempSaleOrderLine.UnitOfMeasure = "SM"
                        End If
                    End If

                    tempSaleOrderLine.ProductCategory = tempSaleOrderLine.Product.ProductCategory
                Else
                    ' A row without a RecipeId is an item line and must carry its own unit.
                    ' Throwing here aborts the whole order, because nothing is saved until every
                    ' row has been built.
                    If UnitOfMeasure = "" Then
                        Throw New Exception("Unit of measure is required.")
                    Else
                        tempSaleOrderLine.UnitOfMeasure = UnitOfMeasure
                    End If
                    tempSaleOrderLine.ProductCategory = Nothing
                End If



                ' -1 marks a line that has no original recipe.
                If Not dr("OriginalRecipeId") Is DBNull.Value Then
                    tempSaleOrderLine.OriginalRecipeId = dr("OriginalRecipeId")
                Else
                    tempSaleOrderLine.OriginalRecipeId = -1
                End If

                ' DBNull.ToString gives an empty string, so null text columns become "" here; of
                ' these fields only AlternativeUPCNameBox is trimmed.
                productName = dr("Name").ToString
                boxCode = dr("BoxCode").ToString
                slot = dr("Slot").ToString
                upcName = dr("UPCName").ToString
                upcCode = dr("UPC").ToString
                pullDate = dr("PullDate").ToString
                retailPrice = dr("RetailPrice").ToString
                upcNameBox = dr("UPCBox").ToString
                retailPriceBox = dr("RetailPriceBox").ToString
                pullDateBox = dr("PullDateBox").ToString
                vendorCode = dr("VendorCode").ToString
                integrationCode = dr("IntegrationCode").ToString
                alternativeName = dr("AlternativeUPCName").ToString
                alternativeNameBox = dr("AlternativeUPCNameBox").ToString.Trim

                tempSaleOrderLine.ProductName = productName
                tempSaleOrderLine.BoxCode = boxCode
                tempSaleOrderLine.SKU = slot
                tempSaleOrderLine.VendorCode = vendorCode
                tempSaleOrderLine.IntegrationCode = integrationCode

                tempSaleOrderLine.SaveInitialBoxesProjected = SaveInitialBoxesProjected
                ' Convert.ToInt32 throws on DBNull, so Boxes and Pack must be present on every
                ' row, and so must PackUnit, Price and CostUnit below.
                tempSaleOrderLine.Boxes = System.Convert.ToInt32(dr("Boxes"))
                tempSaleOrderLine.Pack = System.Convert.ToInt32(dr("Pack"))
                ' Without a value in the row, AlternativeUPCName keeps its default.
                If Not dr("AlternativeUPCNameBox") Is DBNull.Value Then
                    tempSaleOrderLine.AlternativeUPCName = dr("AlternativeUPCNameBox").ToString.Trim
                End If


                ' For combos the pack unit is forced to Units whatever the PackUnit column holds;
                ' CInt throws if IsCombo is DBNull.
                If CInt(dr("IsCombo")) = 1 Then 'It is Combo, then PackUnit no matters
                    tempSaleOrderLine.PackUnit = EnumPackUnits.Units
                Else
                    tempSaleOrderLine.PackUnit = System.Convert.ToInt32(dr("PackUnit"))
                End If
                tempSaleOrderLine.Price = System.Convert.ToDouble(dr("Price"))
                If Not dr("CustomerReference") Is DBNull.Value Then tempSaleOrderLine.CustomerReference = dr("CustomerReference").ToString.Trim
                If Not dr("CustomerComments") Is DBNull.Value Then tempSaleOrderLine.CustomerComments = dr("CustomerComments").ToString.Trim
                If Not dr("RejectComments") Is DBNull.Value Then tempSaleOrderLine.RejectComments = dr("RejectComments").ToString.Trim


                If Not dr("ApprovedBy") Is DBNull.Value Then tempSaleOrderLine.ApprovedBy = dr("ApprovedBy").ToString
                If Not dr("DateApproved") Is DBNull.Value Then tempSaleOrderLine.DateApproved = dr("DateApproved")
                If Not dr("LineComments") Is DBNull.Value Then tempSaleOrderLine.Comments = dr("LineComments").ToString
                ' A rejected line that still has boxes loses the reject comments copied above,
                ' while a rejected line with zero boxes keeps them.
                If Not dr("RejectedBy") Is DBNull.Value Then
                    tempSaleOrderLine.RejectedBy = dr("RejectedBy").ToString
                    If tempSaleOrderLine.Boxes > 0 Then
                        tempSaleOrderLine.RejectComments = Nothing
                    End If
                End If
                If Not dr("DateRejected") Is DBNull.Value Then tempSaleOrderLine.DateRejected = dr("DateRejected")
                If Not dr("DueUP") Is DBNull.Value Then tempSaleOrderLine.DueUP = dr("DueUP")

                tempSaleOrderLine.CostUnit = System.Convert.ToInt32(dr("CostUnit"))

                'To add UPCBox information
                Dim upcComments As String = GetUPComments(CustomerId, slot)

                ' Combo box labels take the box-level code, price and pull date. Other lines take
                ' the unit-level values plus the alternative box name. Item rows have no Product
                ' and go through the Else branch, but their label is blanked later.
                If tempSaleOrderLine.Product IsNot Nothing AndAlso tempSaleOrderLine.Product.IsCombo Then
                    tempSaleOrderLine.UPCBox.Number = upcNameBox
                    tempSaleOrderLine.UPCBox.RetailPrice = retailPriceBox
                    tempSaleOrderLine.UPCBox.PullDate = pullDateBox
                Else
                    tempSaleOrderLine.UPCBox.Number = upcCode
                    tempSaleOrderLine.UPCBox.RetailPrice = retailPrice
                    tempSaleOrderLine.UPCBox.PullDate = pullDate
                    tempSaleOrderLine.UPCBox.AlternativeUPCName = alternativeNameBox

                End If
                tempSaleOrderLine.UPCBox.Comments = upcComments

                ' The second RecipeId check builds UPCProducts: one specification per recipe
                ' component for combos, and a single one for plain products or items.
                If Not dr("RecipeId") Is DBNull.Value Then

                    If tempSaleOrderLine.Product.IsCombo Then

                        Dim recipe As Product

                        ' Under the ProductLifeCycle model, the recipe is read from MasterData and
                        ' falls back to DesignDevelopment only when none is found and the product
                        ' Id is 0; other models always read DesignDevelopment.
                        If _activeProductModel = ActiveProductModel.ProductLifeCycle Then
                            recipe = dbManagerProduct.GetProduct(tempSaleOrderLine.Product.Id, ProductLifeCycle.MasterData, True)

                            If recipe Is Nothing AndAlso tempSaleOrderLine.Product.Id = 0 Then
                                recipe = dbManagerProduct.GetProduct(tempSaleOrderLine.Product.Id, ProductLifeCycle.DesignDevelopment, True)
                            End If
                        Else
                            recipe = dbManagerProduct.GetProduct(tempSaleOrderLine.Product.Id, ProductLifeCycle.DesignDevelopment, True)
                        End If

                        ' Each label column holds one value per component, split on the splitter
                        ' character. For example, "A¦B" with three components gives "A" to the
                        ' first component, "B" to the second and an empty string to the third.
                        arrayUPCNames = upcName.Split(chpSplitter)
                        arrayUPCCodes = upcCode.Split(chpSplitter)
                        arrayPullDates = pullDate.Split(chpSplitter)
                        arrayRetailPrices = retailPrice.Split(chpSplitter)
                        arrayAlternativeNames = alternativeName.Split(chpSplitter)

                        For Each tempRecipeComponent In recipe.RecipeComponents
                            Dim specification As New ProductSpecification()
                            specification.UPCLabel = New UPCLabel()
                            ' Index is the component's position in RecipeComponents and selects
                            ' the matching entry from each split array.
                            Dim Index As Integer = recipe.RecipeComponents.IndexOf(tempRecipeComponent)

                            ' Each length check turns a missing entry into String.Empty instead of
                            ' an out-of-range error. The row-level variables are overwritten here,
                            ' but they are read again from the next row.
                            If arrayUPCNames.Length - 1 >= Index Then
                                upcName = arrayUPCNames(Index).ToString.Trim
                            Else
                                upcName = String.Empty
                            End If

                            If arrayPullDates.Length - 1 >= Index Then
                                pullDate = arrayPullDates(Index).ToString.Trim
                            Else
                                pullDate = String.Empty
                            End If

                            If arrayUPCCodes.Length - 1 >= Index Then
                                upcCode = arrayUPCCodes(Index).ToString.Trim
                            Else
                                upcCode = String.Empty
                            End If

                            If arrayRetailPrices.Length - 1 >= Index Then
                                retailPrice = arrayRetailPrices(Index).ToString.Trim
                            Else
                                retailPrice = String.Empty
                            End If

                            If arrayAlternativeNames.Length - 1 >= Index Then
                                alternativeName = arrayAlternativeNames(Index).ToString.Trim
                            Else
                                alternativeName = String.Empty
                            End If

                            ' The component product's Pack is set to the quantity the recipe uses
                            ' of it.
                            specification.Product = tempRecipeComponent.Recipe
                            specification.Product.Pack = tempRecipeComponent.Quantity
                            specification.UPCLabel.Number = upcCode
                            specification.UPCLabel.Name = upcName
                            specification.UPCLabel.RetailPrice = retailPrice
                            specification.UPCLabel.PullDate = pullDate
                            specification.UPCLabel.AlternativeUPCName = alternativeName
                            tempSaleOrderLine.UPCProducts.Add(specification)
                        Next
                    Else

                        ' A plain product gets a single specification whose label is the line's
                        ' box label.
                        Dim label As New ProductSpecification()
                        label.UPCLabel = New UPCLabel()
                        label.Product = tempSaleOrderLine.Product
                        label.UPCLabel = tempSaleOrderLine.UPCBox

                        tempSaleOrderLine.UPCProducts.Add(label)
                    End If
                Else

                    'You're adding an item
                    tempSaleOrderLine.UPCBox.Number = ""
                    ' Item lines blank every box label field, including the comments fetched
                    ' above.
                    tempSaleOrderLine.UPCBox.RetailPrice = ""
                    tempSaleOrderLine.UPCBox.PullDate = ""
                    tempSaleOrderLine.UPCBox.AlternativeUPCName = ""
                    tempSaleOrderLine.UPCBox.Comments = ""

                    Dim label As New ProductSpecification()
                    label.UPCLabel = New UPCLabel()
                    label.Product = Nothing
                    label.UPCLabel = tempSaleOrderLine.UPCBox

                    tempSaleOrderLine.UPCProducts.Add(label)
                End If

                Dim externalSeqNumber As Integer
                ' MAX is recomputed on every pass, so rows without a sequence number are numbered
                ' after the current maximum. With existing values 1, 2 and 5 and two empty rows,
                ' those rows get 6 and then 7; if every row is empty, they get 1, 2 and so on.
                If Not dtProducts.Compute("MAX(ExternalSequenceNumber)", "") Is DBNull.Value Then
                    externalSeqNumber = dtProducts.Compute("MAX(ExternalSequenceNumber)", "") + 1
                Else
                    externalSeqNumber = 1
                End If

                If dr("ExternalSequenceNumber") Is DBNull.Value Then
                    dr("ExternalSequenceNumber") = externalSeqNumber
                    ' AcceptChanges marks the row unchanged after the sequence number is written
                    ' into it.
                    dr.AcceptChanges()
                End If
                tempSaleOrderLine.ExternalSequenceNumber = dr("ExternalSequenceNumber")

                ' -1 marks a line that has no guesstimate line.
                If Not dr("GuesstimateLineId") Is DBNull.Value Then
                    tempSaleOrderLine.GuesstimateLineId = dr("GuesstimateLineId")
                Else
                    tempSaleOrderLine.GuesstimateLineId = -1
                End If

                ' This overrides any ApprovedBy and DateApproved read from the row with the
                ' creator and today's date.
                If Not generateFarmLineOnSaleLineApproval Then
                    tempSaleOrderLine.ApprovedBy = CreatedBy
                    tempSaleOrderLine.DateApproved = Now.Date
                End If

                saleOrder.Lines.Add(tempSaleOrderLine)

            Next

            ' Adjustments are assigned only when the list is non-empty; otherwise the order keeps
            ' its default value.
            If OrderAdjustments IsNot Nothing Then
                If OrderAdjustments.Count > 0 Then
                    saleOrder.Adjustments = OrderAdjustments
                End If
            End If

            ' The returned order replaces the local one, so the Id read next is the saved one.
            saleOrder = SaveSaleOrderFixed(saleOrder)

            'Sets the ref variable of Order Id for future usage
            OrderId = saleOrder.Id
            ' OrderNumber receives the same value as OrderId.
            OrderNumber = saleOrder.Id

            saved = True

        Catch ex As Exception
            Throw ex
        Finally

        End Try

        ' The caller's ByRef table is replaced by a fresh query result ordered by LineId, so the
        ' sequence numbers written into the old rows survive only through what was saved.
        If (saved) Then
            dtProducts = GetOrderLinesDataTable(saleOrder.Id)
        End If

        ' Only True can be returned here, because failures surface as exceptions.
        Return saved

    End Function

    ''' <summary>
    ''' Gets the UPC comments.
    ''' </summary>
    ''' <param name="CustomerId">The id of the Customer</param>
    ''' <param name="Slot">The value of the slot</param>
    ''' <returns>The comments</returns>
    Public Function GetUPComments(ByVal CustomerId As Integer, ByVal Slot As String) As String
        ' Opens its own connection from ConnString instead of using a caller's command.
        Dim sqlConn As New SqlClient.SqlConnection(ConnString)
        Dim sqlComm As New SqlCommand
        Dim comment As String

        sqlConn.Open()
        sqlComm.Connection = sqlConn

        Try
            ' The Slot condition sits inside the subquery, so it filters the tblCustomers rows;
            ' the slot is trimmed and passed through FormatSQLString.
            sqlComm.CommandText =
                " SELECT UPCComments FROM tblCustomerRecipeIdentifiers " &
                " WHERE CustomerGroupId = (SELECT CustomerGroupId FROM tblCustomers " &
                "                           WHERE CustomerId = " + CustomerId.ToString() + " " &
                "                          AND Slot = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Slot.Trim) + ")"

            ' ExecuteScalar returns Nothing when no row matches and DBNull when the column is
            ' null, and both cases get the fixed default text.
            Dim rslt As Object = sqlComm.ExecuteScalar()

            If rslt Is Nothing OrElse rslt Is DBNull.Value Then
                comment = "Product Of Colombia"
            Else
                comment = rslt.ToString.Trim
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection and command are closed and disposed in Finally, whether or not the
            ' query failed.
            sqlConn.Close()
            sqlConn.Dispose()
            sqlComm.Dispose()
        End Try
        Return comment
    End Function

    ''' <summary>
    ''' Get order lines.
    ''' </summary>
    ''' <param name="OrderId">The id of the order</param>
    ''' <returns>The table with the lines</returns>
    Public Function GetOrderLinesDataTable(OrderId As Integer) As DataTable
        ' Ordering by LineId returns the lines in the order they were inserted by id.
        Dim strQuery As String = "SELECT * FROM qryOrderLines WHERE OrderId = " & OrderId.ToString
        strQuery += " ORDER BY LineId "
        Return GetDataTable(strQuery, 900)
    End Function

    Public Function GetSORequestLinesDataTable(ByVal RequestId As Integer) As DataTable
        ' RequestId is an integer, so String.Format inserts it as plain digits.
        Dim strQuery As String = String.Format(" SELECT * FROM qryStandingOrderRequestLines WHERE StandingOrderRequestId = {0} ORDER BY StandingOrderRequestLineId", RequestId)
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' GetStoreOrderLineByRowNumberDataTable
    ''' </summary>
    ''' <returns>Returns DataRow</returns>
    Public Function GetStoreOrderLineByRowNumberDataTable(ByVal InvoiceIntegrationNumber As String, ByVal RowNumber As Integer) As DataRow
        ' The CTE numbers the store order's lines by LineId, keeping only lines whose store boxes
        ' are above zero, for the store order linked to the invoice whose trimmed integration
        ' number matches; single quotes are doubled. RowNumber starts at 1, so 2 selects the
        ' second such line.
        Dim strQuery As String = "WITH Lines AS (" + _
                                 "   SELECT ROW_NUMBER() OVER (ORDER BY dbo.tblOrderLines.LineId) AS RowNumber, " + _
                                 "    dbo.tblStoreOrders.StoreOrderId, dbo.tblStoreOrders.StoreId, dbo.tblOrderLinesAndCustomers.Boxes AS StoreBoxes, " + _
                                 "    dbo.tblOrderLinesAndCustomers.Price AS StorePrice, dbo.tblOrderLines.*  " + _
                                 "  FROM dbo.tblOrderLines INNER JOIN" + _
                                 "    dbo.tblOrderLinesAndCustomers ON dbo.tblOrderLines.LineId = dbo.tblOrderLinesAndCustomers.LineId INNER JOIN" + _
                                 "    dbo.tblStoreOrders ON dbo.tblOrderLines.OrderId = dbo.tblStoreOrders.OrderId" + _
                                 "    AND dbo.tblOrderLinesAndCustomers.CustomerId = dbo.tblStoreOrders.StoreId" + _
                                 "  WHERE dbo.tblStoreOrders.StoreOrderId = (SELECT StoreOrderId FROM dbo.tblInvoices WHERE RTRIM(InvoiceIntegrationNumber) = '" + InvoiceIntegrationNumber.Trim().Replace("'", "''") + "')" + _
                                 "  AND dbo.tblOrderLinesAndCustomers.Boxes > 0" + _
                                 " )" + _
                                 "SELECT * FROM Lines WHERE RowNumber = " + RowNumber.ToString
        Dim lnsDetails As DataTable
        lnsDetails = GetDataTable(strQuery)
        ' Rows(0) throws when nothing matches, for example when RowNumber is larger than the
        ' number of lines.
        Return lnsDetails.Rows(0)
    End Function

    Protected Sub UpdateInvoice(ByVal SaleOrder As SaleOrder, ByVal Command As SqlClient.SqlCommand)


        Dim parameters() As String = {connectionString}
        ' The accounting manager is built through RuntimeObject from its type name, with the
        ' connection string as its constructor argument. UpdateInvoiceFromSaleOrder then receives
        ' the order and the caller's command.
        With New GalviNor.Core.Runtime.RuntimeObject("JalriNo.Accounting.DataAccess.DBManagerAccounting,JalriNo.Accounting.DataAccess", parameters)
            Dim parameters2() As Object = {SaleOrder, Command}
            .InvokeMethod("UpdateInvoiceFromSaleOrder", parameters2)
        End With

    End Sub

    Public Function UpdateSaleOrderlineBoxesInvoiced(ByVal SaleOrderLineId As Integer, ByVal BoxesInvoiced As Integer, ByVal Command As SqlClient.SqlCommand) As Boolean


        ' Any failure is swallowed and reported only as a False return, so callers must check the
        ' result.
        Dim success As Boolean = True
        Dim cmd As SqlClient.SqlCommand = Command
        ' BoxesInvoiced is overwritten with an absolute value, unlike NumberOfInvoices below,
        ' which is incremented.
        Dim strQuery As String = "UPDATE  tblOrderLines SET BoxesInvoiced=" + BoxesInvoiced.ToString + _
                                 " WHERE LineId = " + SaleOrderLineId.ToString

        Try
            ExecuteNonQuery(strQuery, Command)

        Catch ex As Exception
            success = False
        End Try


        Return success

    End Function

    Public Function UpdateStoreOrderlineBoxesInvoiced(ByVal SaleOrderLineId As Integer, ByVal BoxesInvoiced As Integer, ByVal Command As SqlClient.SqlCommand) As Boolean
        Dim success As Boolean = True
        Dim cmd As SqlClient.SqlCommand = Command
        ' Every tblOrderLinesAndCustomers row with this LineId gets the same BoxesInvoiced value;
        ' failures return False as above.
        Dim strQuery As String = "UPDATE  tblOrderLinesAndCustomers SET BoxesInvoiced=" + BoxesInvoiced.ToString + _
                                 " WHERE LineId = " + SaleOrderLineId.ToString
        Try
            ExecuteNonQuery(strQuery, Command)
        Catch ex As Exception
            success = False
        End Try
        Return success
    End Function

    Public Sub UpdateNumberOfInvoicesFromSaleOrder(ByVal NumberOfinvoices As Integer, ByVal OrderId As Integer, ByVal Command As SqlClient.SqlCommand)
        Dim strQuery As Object
        ' ISNULL treats a null count as 0 before the addition, so null plus 2 gives 2 and 3 plus 2
        ' gives 5. There is no Try here, so errors propagate to the caller.
        strQuery = "UPDATE tblOrders SET NumberOfInvoices=ISNULL(NumberOfInvoices,0) + " + NumberOfinvoices.ToString
        strQuery += " WHERE OrderId = " + OrderId.ToString
        ExecuteNonQuery(strQuery, Command)
    End Sub

End Class
