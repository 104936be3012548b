Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.Common.DataAccess.Utilities
Imports JalriNo.Products.DataAccess.DBManagerProducts
Imports JalriNo.Products.DataAccess.Utilities
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports JalriNo.DataAccess.Utilities
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports System.Data
Imports JalriNo.Integration.Core
Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region " Protected Methods "
    ''' <summary>
    ''' Writes a new sale order in one transaction on its own connection: the header, an "Order
    ''' Created" log row, then for each line its row, product rows, sublines, store allocations and
    ''' guesstimate link, and finally the store orders. On success it returns the same SaleOrder
    ''' instance it was given, with Id, InvoiceId, line ids and reloaded StoreOrders. On failure it
    ''' rolls back and rethrows, so it never returns Nothing to a caller.
    ''' </summary>
    Private Function InsertSaleOrder(ByVal SaleOrder As SaleOrder) As SaleOrder

        Dim SettingsManager = New DBManagerSettings(ConnString)
        Dim SqlNewOrder As String
        Dim SqlConn As New SqlConnection(ConnString)
        Dim SqlCmd As New SqlCommand()
        Dim Trans As SqlTransaction
        Dim Line As SaleOrderLine
        Dim SOLineStoreOrder As ThinSaleOrderLineStore
        Dim ProductName, BoxCode, SKU, Box, UPC, PullDate, RetailPriceBox, Comments As String
        Dim IdSoLine As Integer
        ' The week is computed from DueDate as passed in, before DueDate is cut to its date part
        ' further down.
        Dim weekId As Integer = GetWeekOfYear(DayOfWeek.Sunday, SaleOrder.DueDate)
        Dim SaleOrderInserted As SaleOrder
        Dim UPCLabel As Products.BusinessEntities.UPCLabel
        Dim ProductSpecification As Products.BusinessEntities.ProductSpecification
        Dim LineAverage As Double = 0
        Dim BoxCount As Integer = 0
        Dim CustomerManager As New DBManagerCustomers(Me.ConnString)
        Dim ProductManager As New Products.DataAccess.DBManagerProducts(Me.ConnString)
        Dim deliveryCentersCount As Integer
        Dim columnNumberBefore As Integer
        Dim storeOrdersHaveItems As Integer
        Try
            ' StoreOrders may be Nothing, and any failure reading it counts as a single-store
            ' order. This flag is written to IsMultiStoreOrder and also decides whether each
            ' line's boxes and prices are recomputed from its store allocations.
            storeOrdersHaveItems = If(SaleOrder.StoreOrders.Count > 0, 1, 0)
        Catch ex As Exception
            storeOrdersHaveItems = 0
        End Try

        ' Both ids are obtained before the connection below is opened. The header takes them as
        ' literal values instead of generating its own.
        Dim orderId As Integer = GetNextID("tblOrders", "OrderId")
        Dim invoiceId As Integer = GetNextID("tblOrders", "InvoiceId")
        ' Keeping only the date part stores the due date at midnight, and the derived dates below
        ' start from it.
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        ' CreatedBy is formatted once and reused in the header, in the audit rows and in every
        ' store allocation row.
        Dim strCurrentUserId As String = FormatSQLString(SaleOrder.CreatedBy)

        SqlConn.Open()
        Try
            ' From here on, every statement runs through SqlCmd on this transaction. Helper calls
            ' that receive SqlCmd run inside it too, so one commit or rollback covers them.
            Trans = SqlConn.BeginTransaction()

            SqlCmd.Connection = SqlConn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.Transaction = Trans
            ' The timeout of 300 seconds applies to every statement sent through SqlCmd, including
            ' those run by helpers.
            SqlCmd.CommandTimeout = 300

            SqlNewOrder = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId "
            SqlNewOrder &= ", DueDate, WeekId, PONumber, CutoffTime, Comments, DateCreated, CreatedBy "
            SqlNewOrder &= ", SalesPerson, SaleTypeId, Released, AllowLastTimeChanges, IsMultiStoreOrder "
            SqlNewOrder &= ",  StoreAssigned, ShippingMode, InvoicingMode, SalesProgram, LabelPrintingMode "
            SqlNewOrder &= ", StoreAllocationEnabled, EstimatedDelivery, DeliveryDate,NumberOfInvoices, FulFillmentDate) VALUES ( "
            SqlNewOrder &= orderId.ToString & ","
            SqlNewOrder &= invoiceId.ToString & ","
            SqlNewOrder &= SaleOrder.CompanyId.ToString & ","
            SqlNewOrder &= SaleOrder.Customer.Id & ","
            SqlNewOrder &= SaleOrder.Carrier.Id.ToString & ","
            ' Dates are written as yyyyMMdd with the invariant culture, so the text sent does not
            ' depend on the thread's culture settings.
            SqlNewOrder += FormatSQLString(SaleOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ","
            SqlNewOrder &= weekId.ToString & ","
            SqlNewOrder += FormatSQLString(SaleOrder.PONumber) + ","
            SqlNewOrder += FormatSQLString(SaleOrder.CutoffTime) + ","
            SqlNewOrder += FormatSQLString(SaleOrder.Comments) + ","
            SqlNewOrder &= "GETDATE(),"
            SqlNewOrder &= strCurrentUserId & ", "
            SqlNewOrder += FormatSQLString(SaleOrder.SalesPerson) + ","
            SqlNewOrder &= SaleOrder.SaleTypeId.ToString & ","
            ' CInt(True) is -1 in Visual Basic, so Math.Abs turns each Boolean into the 1 or 0
            ' stored in its bit column.
            SqlNewOrder &= Math.Abs(CInt(SaleOrder.Released)).ToString & ","
            ' AllowLastTimeChanges is always written as 0.
            SqlNewOrder &= "0,"
            SqlNewOrder &= storeOrdersHaveItems.ToString() & ","
            SqlNewOrder &= Math.Abs(CInt(SaleOrder.Allocated)).ToString & ","
            SqlNewOrder &= CInt(SaleOrder.ShippingMode).ToString & ","
            SqlNewOrder &= CInt(SaleOrder.InvoicingMode).ToString & ","
            SqlNewOrder &= CInt(SaleOrder.SalesProgram).ToString & ","
            SqlNewOrder &= CInt(SaleOrder.LabelPrintingMode).ToString & ","
            SqlNewOrder &= Math.Abs(CInt(SaleOrder.StoreAllocationEnabled)).ToString & ","

            ' EstimatedDelivery is the due date plus the customer's transit days for that weekday.
            ' For example, a transit time of 2 gives a date two days after the due date. The
            ' lookup runs through SqlCmd, inside the open transaction.
            Dim deliveryDateToInsert As String = SaleOrder.DueDate.AddDays(GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, SqlCmd)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

            SqlNewOrder += FormatSQLString(deliveryDateToInsert) + ","
            SqlNewOrder += FormatSQLString(SaleOrder.DeliveryDate) + ","
            If SaleOrder.NumberOfinvoices.HasValue Then
                SqlNewOrder += FormatSQLString(SaleOrder.NumberOfinvoices.Value) + ","
            Else
                SqlNewOrder &= "NULL,"
            End If
            If SaleOrder.FulFillmentDate.HasValue Then
                SqlNewOrder += FormatSQLString(SaleOrder.FulFillmentDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ")"
            Else
                ' Without an explicit fulfillment date, the production setting is subtracted from
                ' the due date. A setting of 3 gives a date three days before the due date.
                columnNumberBefore = CInt(SettingsManager.GetProductionSettings()("DaysBeforeFulfillmentDate"))
                SqlNewOrder += FormatSQLString(SaleOrder.DueDate.AddDays(columnNumberBefore * -1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ")"
            End If
            SqlCmd.CommandText = SqlNewOrder

            SqlCmd.ExecuteNonQuery()

            ' The ids are copied onto the order only after the header insert runs, and later
            ' statements use the local orderId.
            SaleOrder.Id = orderId
            SaleOrder.InvoiceId = invoiceId

            ' The audit row uses "-" for both old and new values and NULL for Product, and it
            ' marks the creation of the order.
            SqlNewOrder = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            SqlNewOrder &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            SqlNewOrder &= orderId.ToString & ","
            SqlNewOrder &= strCurrentUserId & ", "
            SqlNewOrder &= "'Order Created',"
            SqlNewOrder &= "'-',"
            SqlNewOrder &= "'-',"
            SqlNewOrder &= "NULL,"
            SqlNewOrder &= "GETDATE()"
            SqlNewOrder &= ")"

            SqlCmd.CommandText = SqlNewOrder

            SqlCmd.ExecuteNonQuery()

            ' The first LineId is fetched once and then incremented per line. If the next id is
            ' 500 and there are three lines, they get 500, 501 and 502.
            IdSoLine = GetNextID("tblOrderLines", "LineId")

            For Each Line In SaleOrder.Lines

                ' The name is trimmed and upper-cased. A name longer than 100 characters is cut to
                ' its first 99, so a 120-character name is stored with 99 characters and a
                ' 100-character name is kept whole.
                ProductName = Line.ProductName.Trim
                If ProductName.Length > 100 Then
                    ProductName = FormatSQLString(ProductName.ToUpper.Substring(0, 99))
                Else
                    ProductName = FormatSQLString(ProductName.ToUpper)
                End If

                BoxCode = FormatSQLString(Line.BoxCode)
                SKU = FormatSQLString(Line.SKU)

                ' These first values are used only for combo products. Other products send NULL in
                ' those columns.
                If Line.Product.IsCombo Then
                    Box = FormatSQLString(Line.UPCBox.Name)
                    UPC = FormatSQLString(Line.UPCBox.Number)
                    PullDate = FormatSQLString(Line.UPCBox.PullDate)
                    RetailPriceBox = FormatSQLString(Line.UPCBox.RetailPrice)
                Else
                    Box = "NULL"
                    UPC = "NULL"
                    PullDate = "NULL"
                    RetailPriceBox = "NULL"
                End If

                ' The UPC label is resolved before the insert and is used later to build the
                ' product row for non-combo lines.
                UPCLabel = GetSaleOrderLineUPC(Line, Nothing)

                SqlNewOrder = "INSERT INTO tblOrderLines "
                SqlNewOrder &= "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot "
                SqlNewOrder &= ", UPCBox, PullDateBox, RetailPriceBox, Boxes, Pack, PackUnit "
                SqlNewOrder &= ", Price, IsCombo, Stems, Roses, UPC, RetailPrice, PullDate "
                SqlNewOrder &= ", UPCName, UPCComments, CustomerPackUnit, ParentKitId, ProductKitComponentId "
                SqlNewOrder &= ", VendorCode, SleeveCode, BoxesProjected, GoalUnits, Comments) VALUES "
                SqlNewOrder &= "(" & orderId.ToString
                SqlNewOrder &= "," & IdSoLine.ToString
                ' Values match columns by position: ProductType.Id fills ProductId, Product.Id
                ' fills RecipeId, SKU fills Slot and UPC fills UPCBox.
                SqlNewOrder &= "," & Line.Product.ProductType.Id
                SqlNewOrder &= "," & Line.Product.Id
                SqlNewOrder &= "," & ProductName
                SqlNewOrder &= "," & BoxCode.ToUpper
                SqlNewOrder &= "," & SKU
                SqlNewOrder &= "," & UPC
                SqlNewOrder &= "," & PullDate
                SqlNewOrder &= "," & RetailPriceBox
                SqlNewOrder &= "," & Line.Boxes.ToString
                SqlNewOrder &= "," & Line.Pack.ToString
                SqlNewOrder &= "," & CInt(Line.PackUnit)
                SqlNewOrder &= "," & Line.Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SqlNewOrder &= "," & Math.Abs(CInt(Line.Product.IsCombo)).ToString
                ' Stem and rose counts are looked up through SqlCmd, inside the transaction.
                SqlNewOrder &= "," & GetStems(Line.Product, SqlCmd).ToString
                SqlNewOrder &= "," & GetRoseStems(Line.Product, SqlCmd).ToString

                ' The same variables are reused for the second set of UPC columns. For combos,
                ' each UPC product adds its field plus a "¦" separator, so numbers A and B give
                ' "A¦B¦". Without UPCProducts the fields are empty strings.
                If Line.Product.IsCombo Then
                    RetailPriceBox = ""
                    UPC = ""
                    PullDate = ""
                    Box = ""

                    If Line.UPCProducts IsNot Nothing Then
                        For Each ProductSpecification In Line.UPCProducts
                            UPC &= ProductSpecification.UPCLabel.Number.ToString & "¦"
                            Box &= ProductSpecification.UPCLabel.Name.ToString & "¦"
                            RetailPriceBox &= ProductSpecification.UPCLabel.RetailPrice.ToString & "¦"
                            PullDate &= ProductSpecification.UPCLabel.PullDate.ToString & "¦"
                        Next
                    End If

                    PullDate = FormatSQLString(PullDate)
                    UPC = FormatSQLString(UPC)
                    Box = FormatSQLString(Box)
                    RetailPriceBox = FormatSQLString(RetailPriceBox)
                Else
                    UPC = FormatSQLString(Line.UPCBox.Number)
                    Box = FormatSQLString(Line.UPCBox.Name)
                    PullDate = FormatSQLString(Line.UPCBox.PullDate)
                    RetailPriceBox = FormatSQLString(Line.UPCBox.RetailPrice)
                End If

                ' UPC comments always come from the line's UPCBox, whether or not the product is a
                ' combo.
                Comments = FormatSQLString(Line.UPCBox.Comments)

                SqlNewOrder &= "," & UPC.ToString
                SqlNewOrder &= "," & RetailPriceBox.ToString
                SqlNewOrder &= "," & PullDate.ToString
                SqlNewOrder &= "," & Box.ToString
                SqlNewOrder &= "," & Comments.ToString
                ' Only a CustomerPackUnit of exactly 1 is stored. Any other value becomes NULL.
                SqlNewOrder += "," + IIf(Line.CustomerPackUnit = 1, "1", "NULL")

                ' Here and in the three checks below, -1 on the line is the sentinel that is
                ' written as NULL.
                If Line.ParentKitId <> -1 Then
                    SqlNewOrder &= "," & Line.ParentKitId.ToString
                Else
                    SqlNewOrder &= ",NULL"
                End If

                If Line.ProductKitComponentId <> -1 Then
                    SqlNewOrder &= "," & Line.ProductKitComponentId.ToString
                Else
                    SqlNewOrder &= ",NULL"
                End If

                SqlNewOrder += "," + FormatSQLString(Line.VendorCode)
                SqlNewOrder += "," + FormatSQLString(Line.SleeveCode)

                If Line.BoxesProjected <> -1 Then
                    SqlNewOrder &= "," & Line.BoxesProjected.ToString
                Else
                    SqlNewOrder &= ",NULL"
                End If

                If Line.GoalUnits <> -1 Then
                    SqlNewOrder &= "," & Line.GoalUnits.ToString
                Else
                    SqlNewOrder &= ",NULL"
                End If

                SqlNewOrder += "," + FormatSQLString(Line.Comments)

                SqlNewOrder &= ")"

                SqlCmd.CommandText = SqlNewOrder
                SqlCmd.ExecuteNonQuery()


                Line.OrderId = orderId

                ' The new id is set through the BusinessEntity type, and the calls below read it
                ' back the same way.
                CType(Line, Common.BusinessEntities.BusinessEntity).Id = IdSoLine

                ' Substitution runs only after the line row exists, and it is passed the new line
                ' id.
                If Line.Product.LifeCycle = Common.BusinessEntities.ProductLifeCycle.Substitute Then
                    SubstituteSaleOrderLineProduct(CType(Line, Common.BusinessEntities.BusinessEntity).Id, Line.Product, Line, SqlCmd)
                End If

                ' For a combo, the combo row and, when ParentId is not -1, its parent are both
                ' marked as sold today. The two UPDATEs are joined with ";" and run as one
                ' command. Other products update tblRecipes.
                If Line.Product.IsCombo Then
                    SqlNewOrder = "UPDATE tblCombos SET "
                    SqlNewOrder &= " LastDateSold = GETDATE() "
                    SqlNewOrder &= " WHERE ComboId = " & Line.Product.Id.ToString & ";"

                    If Line.Product.ParentId <> -1 Then
                        SqlNewOrder &= "UPDATE tblCombos SET "
                        SqlNewOrder &= " LastDateSold = GETDATE() "
                        SqlNewOrder &= " WHERE ComboId = " & Line.Product.ParentId.ToString & ";"
                    End If
                Else
                    SqlNewOrder = "UPDATE tblRecipes SET "
                    SqlNewOrder &= " LastDateSold = GETDATE() "
                    SqlNewOrder &= " WHERE RecipeId = " & Line.Product.Id.ToString

                End If

                SqlCmd.CommandText = SqlNewOrder
                SqlCmd.ExecuteNonQuery()
                ' Existing product rows for this line id are deleted before new ones are saved
                ' below.
                deleteOrderLinesProducts(CType(Line, Common.BusinessEntities.BusinessEntity).Id, SqlCmd)

                If Line.Product.IsCombo Then

                    SaveOrderLinesProducts(Line, SqlCmd)

                Else
                    ' A non-combo line gets a new one-item UPCProducts list holding the resolved
                    ' label, so SaveOrderLinesProducts receives the same shape as for combos. This
                    ' replaces any list the line had.
                    Line.UPCProducts = New List(Of Products.BusinessEntities.ProductSpecification)()
                    Line.UPCProducts.Add(New Products.BusinessEntities.ProductSpecification())
                    Line.UPCProducts.Item(0).UPCLabel = UPCLabel
                    SaveOrderLinesProducts(Line, SqlCmd)

                End If

                SaveOrderSubLines(SaleOrder.Id, CType(Line, Common.BusinessEntities.BusinessEntity).Id, Line.SubLines, SqlCmd)

                ' Each store allocation stores its boxes twice, once as Boxes and once as
                ' OriginalBoxes. A CustomerPrice or ExternalSequenceNumber of -1 is written as
                ' NULL. Each allocation also gets a "Boxes" audit row.
                For Each SOLineStoreOrder In Line.SaleOrderLineStores

                    SqlNewOrder = " INSERT INTO tblOrderLinesAndCustomers "
                    SqlNewOrder &= " (LineId, CustomerId, Boxes, Price, CustomerPrice, DateCreated, OriginalBoxes, ExternalSequenceNumber, Createdby) "
                    SqlNewOrder &= " VALUES ( "
                    SqlNewOrder &= IdSoLine.ToString & ", "
                    SqlNewOrder &= SOLineStoreOrder.StoreId & ", "
                    SqlNewOrder &= SOLineStoreOrder.Boxes & ", "
                    SqlNewOrder &= SOLineStoreOrder.Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                    SqlNewOrder &= CStr(IIf(SOLineStoreOrder.CustomerPrice = -1, "NULL", SOLineStoreOrder.CustomerPrice.ToString(System.Globalization.CultureInfo.InvariantCulture))) & ", "
                    SqlNewOrder &= " GETDATE() , "
                    SqlNewOrder &= SOLineStoreOrder.Boxes & ", "
                    SqlNewOrder &= CStr(IIf(SOLineStoreOrder.ExternalSequenceNumber = -1, "NULL", SOLineStoreOrder.ExternalSequenceNumber)) & ", "
                    SqlNewOrder &= strCurrentUserId
                    SqlNewOrder &= ")"

                    SqlCmd.CommandText = SqlNewOrder
                    SqlCmd.ExecuteNonQuery()

                    SqlNewOrder = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    SqlNewOrder &= "FieldName, OldValue, NewValue, Product, LogDate, LineId, StoreId) VALUES ("
                    SqlNewOrder &= orderId.ToString & ","
                    SqlNewOrder &= strCurrentUserId & ", "
                    SqlNewOrder &= "'Boxes',"
                    SqlNewOrder &= "'-',"
                    SqlNewOrder &= "'" & CStr(SOLineStoreOrder.Boxes) & "',"
                    ' The product code is the category code, a dash and the id padded to five
                    ' digits, so id 42 becomes "-00042" after the code.
                    SqlNewOrder &= "'" & GetProductCategoryCode(Line.Product.ProductType.Id) & "-" & Format(Line.Product.Id, "#00000") & "',"
                    SqlNewOrder &= "GETDATE(), "
                    SqlNewOrder &= Line.Id & ","
                    SqlNewOrder &= SOLineStoreOrder.StoreId
                    SqlNewOrder &= ")"

                    SqlCmd.CommandText = SqlNewOrder
                    SqlCmd.ExecuteNonQuery()

                    SOLineStoreOrder.LineId = IdSoLine
                Next

                ' For multi-store orders, the line is recomputed from its allocations. Boxes
                ' becomes their sum, and Price and CustomerPrice become box-weighted averages.
                ' With 2 boxes at 10 and 3 at 15, Boxes is 5 and Price is (20 + 45) / 5 = 13.
                If storeOrdersHaveItems = 1 Then

                    SqlNewOrder = "UPDATE tblOrderLines SET "
                    SqlNewOrder &= "Boxes = (SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & IdSoLine.ToString & ") "
                    SqlNewOrder &= " WHERE LineId = " & IdSoLine.ToString

                    SqlCmd.CommandText = SqlNewOrder
                    SqlCmd.ExecuteNonQuery()

                    SqlNewOrder = "SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & IdSoLine.ToString


                    SqlCmd.CommandText = SqlNewOrder
                    Try
                        ' ISNULL makes the sum 0 when no allocations exist, and any conversion
                        ' failure also gives 0.
                        BoxCount = CInt(SqlCmd.ExecuteScalar)
                    Catch ex As Exception
                        BoxCount = 0
                    End Try

                    ' With no rows, SUM returns NULL. CDbl then throws, and the catch sets the
                    ' total to 0.
                    SqlNewOrder = "SELECT SUM(ISNULL(Boxes,0) * Price) FROM tblOrderLinesAndCustomers WHERE LineId = " & IdSoLine.ToString

                    SqlCmd.CommandText = SqlNewOrder
                    Try
                        LineAverage = CDbl(SqlCmd.ExecuteScalar)
                    Catch ex As Exception
                        LineAverage = 0
                    End Try

                    ' A zero box count sets the average to 0 instead of dividing.
                    If BoxCount > 0 Then
                        LineAverage = LineAverage / BoxCount
                    Else
                        LineAverage = 0
                    End If

                    SqlNewOrder = " UPDATE tblOrderLines SET "
                    SqlNewOrder &= " Price = " & LineAverage.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    SqlNewOrder &= " WHERE LineId = " & IdSoLine.ToString

                    SqlCmd.CommandText = SqlNewOrder
                    SqlCmd.ExecuteNonQuery()

                    ' SUM skips allocations with a NULL CustomerPrice, but the division still uses
                    ' every box. With 2 boxes at 12 and 3 boxes with NULL, the result is 24 / 5 =
                    ' 4.8.
                    SqlNewOrder = "SELECT SUM(Boxes * CustomerPrice) FROM tblOrderLinesAndCustomers WHERE LineId = " & IdSoLine.ToString

                    SqlCmd.CommandText = SqlNewOrder
                    Try
                        LineAverage = CDbl(SqlCmd.ExecuteScalar)
                    Catch ex As Exception
                        LineAverage = 0
                    End Try

                    If BoxCount > 0 Then
                        LineAverage = LineAverage / BoxCount
                    Else
                        LineAverage = 0
                    End If

                    SqlNewOrder = "UPDATE tblOrderLines SET "
                    SqlNewOrder &= " CustomerPrice = " & LineAverage.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    SqlNewOrder &= " WHERE LineId = " & IdSoLine.ToString

                    SqlCmd.CommandText = SqlNewOrder
                    SqlCmd.ExecuteNonQuery()

                End If

                ' A line that came from a guesstimate line is linked to it through the new order
                ' line id.
                If Line.GuesstimateLineId <> -1 Then

                    SqlNewOrder = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                    SqlNewOrder &= " (GuesstimateLineId, OrderLineId) VALUES"
                    SqlNewOrder &= " (" & Line.GuesstimateLineId.ToString
                    SqlNewOrder &= "," & CType(Line, Common.BusinessEntities.BusinessEntity).Id.ToString
                    SqlNewOrder &= ")"

                    SqlCmd.CommandText = SqlNewOrder
                    SqlCmd.ExecuteNonQuery()

                End If

                ' The next line gets the following consecutive id.
                IdSoLine += 1
                deliveryCentersCount = 0
            Next

            ' Store orders are saved on the same connection and transaction, so they commit
            ' together with everything above.
            SaveStoreOrders(SaleOrder, SqlConn, Trans)
            Trans.Commit()

            SaleOrderInserted = SaleOrder
        Catch ex As Exception
            ' The text of the last SQL statement built is attached to the exception under
            ' "SqlString" before it is rethrown.
            Trans.Rollback()
            SaleOrderInserted = Nothing
            ex.Data.Add("SqlString", SqlNewOrder)
            Throw ex
        Finally
            ' The connection, transaction and command are released whether the insert succeeded or
            ' failed.
            SqlConn.Close()

            Trans.Dispose()
            SqlConn.Dispose()
            SqlCmd.Dispose()
        End Try
        If SaleOrderInserted IsNot Nothing Then
            ' Store orders are reloaded by order id after the commit, outside the transaction.
            SaleOrderInserted.StoreOrders = GetStoreOrders(SaleOrder.Id)
        End If

        ' This is the same object that was passed in, now carrying the ids assigned above.
        Return SaleOrderInserted

    End Function
#End Region

End Class
