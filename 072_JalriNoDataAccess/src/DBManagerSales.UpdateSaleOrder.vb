Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Tools

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "[ CREATE ]"

    ''' <summary>
    ''' Saves an edited sales order in one transaction: it rewrites the tblOrders header, then for
    ''' each line either updates the existing row or inserts a new one when its Id is -1, writes
    ''' store lines and change log rows, refreshes invoice totals and saves store orders. On success
    ''' it returns the same SaleOrder instance, whose new lines, store lines and DueDate have been
    ''' changed in place, with StoreOrders reloaded after the commit. On any failure everything is
    ''' rolled back and the exception is rethrown.
    ''' </summary>
    Public Function UpdateSaleOrder(ByVal SaleOrder As SaleOrder) As SaleOrder
        Dim objDBManagerSettings As New DBManagerSettings(ConnString)
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim sqlTransaction As SqlTransaction = Nothing
        Dim SqlString As String
        Dim tmpBoolean As Boolean = False
        ' Local time with the seconds dropped, e.g. 14:37:52 becomes "...T14:37:00". Only the
        ' 'Addition' change log rows use it as LogDate; the other log rows use the server's
        ' GETDATE().
        Dim strfecha_actual As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        ' The week is taken from DueDate as passed in, before DueDate is cut to its date part
        ' below.
        Dim weekId As Integer = GetWeekOfYear(DayOfWeek.Sunday, SaleOrder.DueDate)
        Dim returnValue As SaleOrder = Nothing
        Dim newOrderLineID, ToUpdate_i As Integer
        Dim cmp_ModificationReportItems As List(Of ModificationReportItem)
        Dim tmpSaleOrderLine As SaleOrderLine
        Dim upcBox As UPCLabel
        Dim productName, upccode, boxcode, slot, upcBoxNumber As String
        Dim UPCBoxName, upcBoxPullDate, upcBoxPrice, UPCBoxComments As String
        ' Held as 0 or 1 so it can be concatenated straight into IsMultiStoreOrder and tested per
        ' line.
        Dim isMultiStore As Integer
        Dim totalcustomerboxes As Integer = 0
        ' Holds weighted average prices; Single keeps only about seven significant digits.
        Dim totalcustomerprice As Single = 0.0
        Dim Boxes As Integer
        ' Only the first line decides whether the whole order is multi-store.
        Try
            isMultiStore = If(SaleOrder.Lines(0).SaleOrderLineStores.Count > 0, 1, 0)
        Catch ex As Exception
            ' With no lines, or a first line whose store list is Nothing, the order is treated as
            ' single-store.
            isMultiStore = 0
        End Try
        ' The report items are gathered before any statement of this method runs, then saved
        ' inside the transaction once all lines are written.
        cmp_ModificationReportItems = Me.GetModificationReportItems(SaleOrder)
        ' Drops the time part on the caller's object, so every later use of DueDate (due date,
        ' estimated delivery, fulfillment date, invoice) sees midnight.
        SaleOrder.DueDate = SaleOrder.DueDate.Date
        ' Formatted once as an SQL literal and concatenated unquoted into the store line inserts,
        ' updates and change log rows.
        Dim modifiedBy As String = FormatSQLString(SaleOrder.CreatedBy)

        ' Every statement from here on runs on cm inside sqlTransaction, so a failure at any point
        ' undoes the header, all lines, store lines and logs together.
        Try
            cn.Open()
            sqlTransaction = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = sqlTransaction
            ' Allows up to 300 seconds per statement.
            cm.CommandTimeout = 300
            SqlString = "UPDATE tblOrders SET "
            SqlString &= "CustomerId = " & SaleOrder.Customer.Id.ToString & ","
            SqlString &= "CarrierId = " & SaleOrder.Carrier.Id.ToString & ","
            ' Dates go in as yyyyMMdd with the invariant culture, so the text does not depend on
            ' the server's regional settings.
            SqlString &= "DueDate = " & FormatSQLString(SaleOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
            SqlString &= "WeekId = " & weekId.ToString & ","
            SqlString &= "PONumber = " & FormatSQLString(SaleOrder.PONumber) & ","
            SqlString &= "CutoffTime = " & FormatSQLString(SaleOrder.CutoffTime) & ","
            SqlString &= "Comments = " & FormatSQLString(SaleOrder.Comments) & ","
            SqlString &= "SaleTypeId = " & SaleOrder.SaleTypeId.ToString & ","
            SqlString &= "Released = " & If(SaleOrder.Released, 1, 0).ToString & ","
            ' Each save turns AllowLastTimeChanges off for the order.
            SqlString &= "AllowLastTimeChanges = 0, "
            SqlString &= "IsMultiStoreOrder = " & isMultiStore.ToString & ","
            SqlString &= "StoreAssigned = " & If(SaleOrder.Allocated, 1, 0).ToString & ","
            SqlString &= "ShippingMode = " & CInt(SaleOrder.ShippingMode).ToString & ","
            SqlString &= "InvoicingMode = " & CInt(SaleOrder.InvoicingMode).ToString & ","
            SqlString &= "SalesProgram = " & CInt(SaleOrder.SalesProgram).ToString & ","
            SqlString &= "LabelPrintingMode = " & CInt(SaleOrder.LabelPrintingMode).ToString & ","
            SqlString &= "StoreAllocationEnabled = " & If(SaleOrder.StoreAllocationEnabled, 1, 0).ToString & ","
            ' Estimated delivery is DueDate plus the customer's transit days for the due date's
            ' weekday, e.g. a transit time of 2 moves day 10 to day 12. CommandText is assigned
            ' only after the whole string is built, so cm can be lent to this lookup first.
            SqlString &= "EstimatedDelivery = " & FormatSQLString(SaleOrder.DueDate.AddDays(Me.GetCustomerTransitTime(SaleOrder.Customer.Id, SaleOrder.DueDate.DayOfWeek, cm)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
            SqlString &= "DeliveryDate = " & FormatSQLString(SaleOrder.DeliveryDate) & ","

            ' The FulfillmentDate item is the last SET item, so it carries no trailing comma
            ' before WHERE.
            If SaleOrder.FulFillmentDate.HasValue Then
                SqlString &= "FulfillmentDate = " & FormatSQLString(SaleOrder.FulFillmentDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            Else
                ' With no fulfillment date given, it is DueDate minus the
                ' DaysBeforeFulfillmentDate setting, e.g. day 10 with a setting of 3 gives day 7.
                Dim daysBeforeFF As Integer = objDBManagerSettings.GetProductionSettings.Item("DaysBeforeFulfillmentDate")
                SqlString &= "FulfillmentDate = " & FormatSQLString(SaleOrder.DueDate.AddDays((daysBeforeFF * -1)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            End If

            SqlString &= " WHERE OrderId = " & SaleOrder.Id.ToString
            cm.CommandText = SqlString
            cm.ExecuteNonQuery()

            ' One id is fetched before the loop and increased after each inserted line, so new
            ' lines get consecutive LineIds, e.g. 500, 501 and 502 for three new lines; updated
            ' lines do not use up ids.
            newOrderLineID = GetNextID("tblOrderLines", "LineId")
            For Each tmpSaleOrderLine In SaleOrder.Lines
                ' Looked up for every line but used only for non-combo lines, where it becomes the
                ' single UPC product saved for the line.
                upcBox = Me.GetSaleOrderLineUPC(tmpSaleOrderLine, Nothing)
                'Enforce the 50 characters limit for the product name
                productName = tmpSaleOrderLine.ProductName.Trim
                ' The name is trimmed and uppercased, and names over 50 characters keep only their
                ' first 50, e.g. a 60 character name loses its last 10.
                If productName.Length > 50 Then
                    productName = FormatSQLString(productName.ToUpper.Substring(0, 50))
                Else
                    productName = FormatSQLString(productName.ToUpper)
                End If
                boxcode = FormatSQLString(tmpSaleOrderLine.BoxCode)
                slot = FormatSQLString(tmpSaleOrderLine.SKU)
                UPCBoxComments = FormatSQLString(tmpSaleOrderLine.UPCBox.Comments)
                ' These values fill the box columns UPCBox, PullDateBox and RetailPriceBox: taken
                ' from UPCBox for combos, literal NULL otherwise.
                If tmpSaleOrderLine.Product.IsCombo Then
                    UPCBoxName = FormatSQLString(tmpSaleOrderLine.UPCBox.Name)
                    upcBoxNumber = FormatSQLString(tmpSaleOrderLine.UPCBox.Number)
                    upcBoxPullDate = FormatSQLString(tmpSaleOrderLine.UPCBox.PullDate)
                    upcBoxPrice = FormatSQLString(tmpSaleOrderLine.UPCBox.RetailPrice)
                Else
                    UPCBoxName = "NULL"
                    upcBoxNumber = "NULL"
                    upcBoxPullDate = "NULL"
                    upcBoxPrice = "NULL"
                End If
                ' An Id of -1 marks a line not yet stored; any other Id updates the row matched by
                ' both OrderId and LineId.
                If tmpSaleOrderLine.Id <> -1 Then
                    SqlString = "UPDATE tblOrderLines SET "
                    SqlString &= "Name = " & productName.ToUpper & ","
                    SqlString &= "BoxCode = " & boxcode.ToUpper & ","
                    SqlString &= "Slot = " & slot & ","
                    SqlString &= "UPCBox = " & upcBoxNumber & ","
                    SqlString &= "PullDateBox = " & upcBoxPullDate & ","
                    SqlString &= "RetailPriceBox = " & upcBoxPrice & ","
                    SqlString &= "Boxes = " & tmpSaleOrderLine.Boxes.ToString & ","
                    SqlString &= "Pack = " & tmpSaleOrderLine.Pack.ToString & ","
                    SqlString &= "PackUnit = " & tmpSaleOrderLine.PackUnit & ","
                    ' Invariant culture keeps a dot as the decimal separator, e.g. 2.5 never
                    ' becomes "2,5" in the SQL text.
                    SqlString &= "Price = " & tmpSaleOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                    ' Stems and rose counts are recalculated from the product on every save, using
                    ' the same command and transaction.
                    SqlString &= "Stems = " & Me.GetStems(tmpSaleOrderLine.Product, cm).ToString & ","
                    SqlString &= "Roses = " & Me.GetRoseStems(tmpSaleOrderLine.Product, cm).ToString & ","
                    ' -1 is the sentinel for no kit parent or kit component and is stored as NULL.
                    If tmpSaleOrderLine.ParentKitId <> -1 Then
                        SqlString &= "ParentKitId = " & tmpSaleOrderLine.ParentKitId.ToString & ","
                    Else
                        SqlString &= "ParentKitId = NULL,"
                    End If
                    If tmpSaleOrderLine.ProductKitComponentId <> -1 Then
                        SqlString &= "ProductKitComponentId = " & tmpSaleOrderLine.ProductKitComponentId.ToString & ","
                    Else
                        SqlString &= "ProductKitComponentId = NULL,"
                    End If
                    SqlString &= "VendorCode = " & FormatSQLString(tmpSaleOrderLine.VendorCode) & ","
                    SqlString &= "SleeveCode = " & FormatSQLString(tmpSaleOrderLine.SleeveCode) & ","

                    ' The box values above are now replaced for the UPC columns. For a combo each
                    ' UPC product's label adds its value followed by "¦", e.g. numbers 111 and 222
                    ' give "111¦222¦"; with no UPC products the columns get an empty string.
                    If tmpSaleOrderLine.Product.IsCombo Then
                        upcBoxPrice = ""
                        upcBoxNumber = ""
                        upcBoxPullDate = ""
                        UPCBoxName = ""

                        If tmpSaleOrderLine.UPCProducts IsNot Nothing Then
                            Dim cur_product As ProductSpecification
                            For Each cur_product In tmpSaleOrderLine.UPCProducts
                                upcBoxNumber &= cur_product.UPCLabel.Number.ToString & "¦"
                                UPCBoxName &= cur_product.UPCLabel.Name.ToString & "¦"
                                upcBoxPrice &= cur_product.UPCLabel.RetailPrice.ToString & "¦"
                                upcBoxPullDate &= cur_product.UPCLabel.PullDate.ToString & "¦"
                            Next
                        End If

                        upcBoxPullDate = FormatSQLString(upcBoxPullDate)
                        upcBoxNumber = FormatSQLString(upcBoxNumber)
                        UPCBoxName = FormatSQLString(UPCBoxName)
                        upcBoxPrice = FormatSQLString(upcBoxPrice)
                    Else
                        ' A non-combo existing line takes its UPC columns from UPCBox, while its
                        ' box columns were set to NULL above.
                        UPCBoxName = FormatSQLString(tmpSaleOrderLine.UPCBox.Name)
                        upcBoxNumber = FormatSQLString(tmpSaleOrderLine.UPCBox.Number)
                        upcBoxPullDate = FormatSQLString(tmpSaleOrderLine.UPCBox.PullDate)
                        upcBoxPrice = FormatSQLString(tmpSaleOrderLine.UPCBox.RetailPrice)
                    End If

                    SqlString &= "UPC = " & upcBoxNumber.ToString & ","
                    SqlString &= "PullDate = " & upcBoxPullDate.ToString & ","
                    SqlString &= "UPCName = " & UPCBoxName.ToString & ","
                    SqlString &= "RetailPrice = " & upcBoxPrice.ToString & ","
                    SqlString &= "UPCComments = " & UPCBoxComments.ToString & ","
                    ' Only a CustomerPackUnit of 1 is stored; any other value is written as NULL.
                    SqlString &= "CustomerPackUnit = " & IIf(tmpSaleOrderLine.CustomerPackUnit = 1, "1", "NULL") & ","
                    ' -1 means not set for projected boxes and goal units and is stored as NULL.
                    SqlString &= "BoxesProjected = " & IIf(tmpSaleOrderLine.BoxesProjected <> -1, tmpSaleOrderLine.BoxesProjected.ToString, "NULL") & ","
                    SqlString &= "GoalUnits = " & IIf(tmpSaleOrderLine.GoalUnits <> -1, tmpSaleOrderLine.GoalUnits.ToString, "NULL") & ","
                    SqlString &= "Comments = " & FormatSQLString(tmpSaleOrderLine.Comments)
                    SqlString &= " WHERE OrderId = " & SaleOrder.Id.ToString
                    SqlString &= " AND LineId = " & tmpSaleOrderLine.Id.ToString
                    cm.CommandText = SqlString
                    cm.ExecuteNonQuery()

                    ' The line's product rows are deleted and written again on every save. For a
                    ' non-combo line the caller's UPCProducts list is replaced by one entry
                    ' carrying the looked-up UPC label.
                    Me.deleteOrderLinesProducts(tmpSaleOrderLine.Id, cm)
                    If tmpSaleOrderLine.Product.IsCombo Then
                        Me.SaveOrderLinesProducts(tmpSaleOrderLine, cm)
                    Else
                        tmpSaleOrderLine.UPCProducts = New List(Of ProductSpecification)
                        tmpSaleOrderLine.UPCProducts.Add(New ProductSpecification)
                        tmpSaleOrderLine.UPCProducts(0).UPCLabel = upcBox
                        Me.SaveOrderLinesProducts(tmpSaleOrderLine, cm)
                    End If
                    Me.SaveOrderSubLines(SaleOrder.Id, tmpSaleOrderLine.Id, tmpSaleOrderLine.SubLines, cm)
                    ' A store line with LineId -1 is inserted, others are updated. The update
                    ' finds its row by line id and StoreId, so StoreId acts as the row key and the
                    ' CustomerId assignment rewrites the same value.
                    For Each tmpStoreOrderLine As ThinSaleOrderLineStore In tmpSaleOrderLine.SaleOrderLineStores
                        If tmpStoreOrderLine.LineId = -1 Then
                            'INSERT A NEW STORE ORDER LINE
                            SqlString = " INSERT INTO tblOrderLinesAndCustomers "
                            ' OriginalBoxes is set to Boxes only when the row is created; the
                            ' update below leaves it alone, so it keeps the first box count.
                            SqlString &= " (LineId, CustomerId, Boxes, Price, CustomerPrice, DateCreated, OriginalBoxes, ExternalSequenceNumber, CreatedBy) "
                            SqlString &= " VALUES ( "
                            SqlString &= tmpSaleOrderLine.Id.ToString & ", "
                            SqlString &= tmpStoreOrderLine.StoreId.ToString & ", "
                            SqlString &= tmpStoreOrderLine.Boxes.ToString & ", "
                            SqlString &= tmpStoreOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                            ' A CustomerPrice of -1 is stored as NULL.
                            SqlString &= IIf(tmpStoreOrderLine.CustomerPrice = -1, "NULL", tmpStoreOrderLine.CustomerPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)) & ", "
                            SqlString &= " GETDATE() , "
                            SqlString &= tmpStoreOrderLine.Boxes.ToString & ","
                            SqlString &= IIf(tmpStoreOrderLine.ExternalSequenceNumber = -1, "NULL", tmpStoreOrderLine.ExternalSequenceNumber) & ", "
                            SqlString &= modifiedBy
                            SqlString &= ")"
                            cm.CommandText = SqlString
                            cm.ExecuteNonQuery()
                            ' Marks the store line as stored, so saving the same object again
                            ' updates this row instead of inserting it again.
                            tmpStoreOrderLine.LineId = tmpSaleOrderLine.Id
                        Else
                            'UPDATE THE EXISTING STORE ORDER LINE
                            SqlString = " UPDATE tblOrderLinesAndCustomers SET "
                            SqlString &= " CustomerId = " & tmpStoreOrderLine.StoreId.ToString & ", "
                            SqlString &= " Boxes = " & tmpStoreOrderLine.Boxes.ToString & ", "
                            SqlString &= " Price = " & tmpStoreOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                            SqlString &= " CustomerPrice = " & IIf(tmpStoreOrderLine.CustomerPrice = -1, "NULL", tmpStoreOrderLine.CustomerPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)) & ", "
                            SqlString &= " ExternalSequenceNumber = " & IIf(tmpStoreOrderLine.ExternalSequenceNumber = -1, "NULL", tmpStoreOrderLine.ExternalSequenceNumber) & ", "
                            ' DateModified comes from the database function applied to the
                            ' server's UTC time, not from the application's clock.
                            SqlString &= " DateModified = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()), "
                            SqlString &= " ModifiedBy = " & modifiedBy
                            SqlString &= " WHERE LineId = " & tmpSaleOrderLine.Id.ToString & " AND CustomerId = " & tmpStoreOrderLine.StoreId.ToString
                            cm.CommandText = SqlString
                            cm.ExecuteNonQuery()
                        End If ' If - tmpStoreOrderLine.LineId = -1 Then
                    Next ' For Each tmpStoreOrderLine As ThinSaleOrderLineStore In tmpSaleOrderLine.SaleOrderLineStores
                    ' Multi-store lines get their Boxes, Price and CustomerPrice rebuilt from the
                    ' store rows after they are written, overwriting the values set in the line
                    ' update above.
                    If isMultiStore = 1 Then
                        SqlString = "UPDATE tblOrderLines SET "
                        ' ISNULL makes a line with no store rows get 0 boxes rather than NULL.
                        SqlString &= "Boxes = (SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString & ") "

                        SqlString &= " WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                        'Now Update the Sale Line Price with the Number of Boxes that have been Assigned from the ShoppingCart
                        SqlString = "SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        Try
                            ' Any failure to read or convert the total is treated as 0 boxes,
                            ' which then forces both averages to 0.
                            totalcustomerboxes = cm.ExecuteScalar
                        Catch ex As Exception
                            totalcustomerboxes = 0
                        End Try

                        ' SUM returns NULL when the line has no store rows; converting that fails
                        ' and the catch sets the total to 0.
                        SqlString = "SELECT SUM(ISNULL(Boxes,0) * Price) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        Try
                            totalcustomerprice = cm.ExecuteScalar
                        Catch ex As Exception
                            totalcustomerprice = 0.0
                        End Try

                        ' Price is the box-weighted average of store prices, e.g. 10 boxes at 2.00
                        ' and 30 at 3.00 give 110 / 40 = 2.75. With no boxes the price is set to
                        ' 0.
                        If totalcustomerboxes > 0 Then totalcustomerprice = totalcustomerprice / totalcustomerboxes Else totalcustomerprice = 0.0
                        SqlString = "UPDATE tblOrderLines SET "
                        SqlString &= "Price = " & totalcustomerprice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        SqlString &= " WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()

                        'Now Update the Customer Line Price with the CustomerPrice
                        SqlString = "SELECT SUM(Boxes * CustomerPrice) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        Try
                            totalcustomerprice = cm.ExecuteScalar
                        Catch ex As Exception
                            totalcustomerprice = 0.0
                        End Try
                        If totalcustomerboxes > 0 Then totalcustomerprice = totalcustomerprice / totalcustomerboxes Else totalcustomerprice = 0.0
                        SqlString = "UPDATE tblOrderLines SET "
                        SqlString &= "CustomerPrice = " & totalcustomerprice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        SqlString &= " WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                    End If
                Else
                    ' New line insert. The ProductId column receives the product type id and
                    ' RecipeId receives the product id.
                    SqlString = "INSERT INTO tblOrderLines "
                    SqlString = SqlString & "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot "
                    SqlString = SqlString & ", UPCBox, PullDateBox, RetailPriceBox, Boxes, Pack, PackUnit "
                    SqlString = SqlString & ", Price, IsCombo, Stems, Roses, UPC, RetailPrice, PullDate "
                    SqlString = SqlString & ", UPCName, UPCComments, CustomerPackUnit, ParentKitId, ProductKitComponentId "
                    SqlString = SqlString & ", VendorCode, SleeveCode, BoxesProjected, GoalUnits, Comments) VALUES "
                    SqlString = SqlString & "(" & SaleOrder.Id.ToString
                    SqlString = SqlString & "," & newOrderLineID.ToString
                    SqlString = SqlString & "," & tmpSaleOrderLine.Product.ProductType.Id.ToString
                    SqlString = SqlString & "," & tmpSaleOrderLine.Product.Id.ToString
                    SqlString = SqlString & "," & productName.ToUpper
                    SqlString = SqlString & "," & boxcode.ToUpper
                    SqlString = SqlString & "," & slot
                    SqlString = SqlString & "," & upcBoxNumber
                    SqlString = SqlString & "," & upcBoxPullDate
                    SqlString = SqlString & "," & upcBoxPrice

                    SqlString = SqlString & "," & tmpSaleOrderLine.Boxes.ToString
                    SqlString = SqlString & "," & tmpSaleOrderLine.Pack.ToString
                    ' PackUnit is written as its integer value here.
                    SqlString = SqlString & "," & CInt(tmpSaleOrderLine.PackUnit)
                    SqlString = SqlString & "," & tmpSaleOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    SqlString = SqlString & "," & If(tmpSaleOrderLine.Product.IsCombo, 1, 0).ToString
                    SqlString = SqlString & "," & Me.GetStems(tmpSaleOrderLine.Product, cm).ToString
                    SqlString = SqlString & "," & Me.GetRoseStems(tmpSaleOrderLine.Product, cm).ToString

                    UPCBoxComments = FormatSQLString(tmpSaleOrderLine.UPCBox.Comments)
                    ' For a new combo line the UPC columns get the "¦"-joined label values as in
                    ' the update branch; a new non-combo line gets NULL in all UPC columns, unlike
                    ' an updated non-combo line.
                    If tmpSaleOrderLine.Product.IsCombo Then
                        upcBoxPrice = ""
                        upcBoxNumber = ""
                        upcBoxPullDate = ""
                        UPCBoxName = ""

                        If tmpSaleOrderLine.UPCProducts IsNot Nothing Then
                            Dim check_product As ProductSpecification
                            For Each check_product In tmpSaleOrderLine.UPCProducts
                                upcBoxNumber &= check_product.UPCLabel.Number.ToString & "¦"
                                UPCBoxName &= check_product.UPCLabel.Name.ToString & "¦"
                                upcBoxPrice &= check_product.UPCLabel.RetailPrice.ToString & "¦"
                                upcBoxPullDate &= check_product.UPCLabel.PullDate.ToString & "¦"
                            Next
                        End If

                        upcBoxPullDate = FormatSQLString(upcBoxPullDate)
                        upcBoxNumber = FormatSQLString(upcBoxNumber)
                        UPCBoxName = FormatSQLString(UPCBoxName)
                        upcBoxPrice = FormatSQLString(upcBoxPrice)
                    Else
                        upcBoxNumber = "NULL"
                        UPCBoxName = "NULL"
                        upcBoxPrice = "NULL"
                        upcBoxPullDate = "NULL"
                    End If
                    SqlString = SqlString & "," & upcBoxNumber.ToString
                    SqlString = SqlString & "," & upcBoxPrice.ToString
                    SqlString = SqlString & "," & upcBoxPullDate.ToString
                    SqlString = SqlString & "," & UPCBoxName.ToString
                    SqlString = SqlString & "," & UPCBoxComments.ToString
                    ' The remaining values follow the same sentinel rules as the update branch: 1
                    ' or NULL for CustomerPackUnit and -1 as NULL for kit, projected boxes and
                    ' goal units.
                    SqlString &= ", " & IIf(tmpSaleOrderLine.CustomerPackUnit = 1, "1", "NULL")
                    If tmpSaleOrderLine.ParentKitId <> -1 Then
                        SqlString &= "," & tmpSaleOrderLine.ParentKitId.ToString
                    Else
                        SqlString &= ",NULL"
                    End If
                    If tmpSaleOrderLine.ProductKitComponentId <> -1 Then
                        SqlString &= "," & tmpSaleOrderLine.ProductKitComponentId.ToString
                    Else
                        SqlString &= ",NULL"
                    End If

                    SqlString &= "," & FormatSQLString(tmpSaleOrderLine.VendorCode)
                    SqlString &= "," & FormatSQLString(tmpSaleOrderLine.SleeveCode)
                    If tmpSaleOrderLine.BoxesProjected <> -1 Then
                        SqlString &= "," & tmpSaleOrderLine.BoxesProjected.ToString
                    Else
                        SqlString &= ",NULL"
                    End If
                    If tmpSaleOrderLine.GoalUnits <> -1 Then
                        SqlString &= "," & tmpSaleOrderLine.GoalUnits.ToString
                    Else
                        SqlString &= ",NULL"
                    End If

                    SqlString &= "," & FormatSQLString(tmpSaleOrderLine.Comments)
                    SqlString &= ")"
                    cm.CommandText = SqlString
                    cm.ExecuteNonQuery()
                    ' The caller's line object receives its new LineId and OrderId, so all
                    ' statements below and the returned order refer to the inserted row.
                    tmpSaleOrderLine.Id = newOrderLineID
                    tmpSaleOrderLine.OrderId = SaleOrder.Id
                    ' Clears any product rows already stored under the new id before writing the
                    ' line's products.
                    Me.deleteOrderLinesProducts(tmpSaleOrderLine.Id, cm)
                    If tmpSaleOrderLine.Product.IsCombo Then
                        Me.SaveOrderLinesProducts(tmpSaleOrderLine, cm)
                    Else
                        tmpSaleOrderLine.UPCProducts = New List(Of ProductSpecification)
                        tmpSaleOrderLine.UPCProducts.Add(New ProductSpecification)
                        tmpSaleOrderLine.UPCProducts(0).UPCLabel = upcBox
                        Me.SaveOrderLinesProducts(tmpSaleOrderLine, cm)
                    End If
                    'Check Discontinued Products
                    If tmpSaleOrderLine.Product.LifeCycle = ProductLifeCycle.Discontinued Then
                        ' A line whose product is discontinued is passed for substitution after
                        ' its products are saved.
                        Me.SubstituteSaleOrderLineProduct(tmpSaleOrderLine.Id, tmpSaleOrderLine.Product, tmpSaleOrderLine, cm)
                    End If

                    Me.SaveOrderSubLines(SaleOrder.Id, tmpSaleOrderLine.Id, tmpSaleOrderLine.SubLines, cm)
                    ' Stamps the sale date on the combo and also on its parent combo when ParentId
                    ' is not -1; both statements are sent as one command text separated by ";".
                    If tmpSaleOrderLine.Product.IsCombo Then
                        SqlString = "UPDATE tblCombos SET "
                        SqlString &= " LastDateSold = GETDATE() "
                        SqlString &= " WHERE ComboId = " & tmpSaleOrderLine.Product.Id.ToString & ";"
                        If tmpSaleOrderLine.Product.ParentId <> -1 Then
                            SqlString &= " UPDATE tblCombos SET "
                            SqlString &= " LastDateSold = GETDATE() "
                            SqlString &= " WHERE ComboId = " & tmpSaleOrderLine.Product.ParentId.ToString & ";"
                        End If

                    Else
                        SqlString = "UPDATE tblRecipes SET "
                        SqlString &= " LastDateSold = GETDATE() "
                        SqlString &= " WHERE RecipeId = " & tmpSaleOrderLine.Product.Id.ToString
                    End If
                    cm.CommandText = SqlString
                    cm.ExecuteNonQuery()
                    ' For a new line every store line is inserted without checking its LineId, and
                    ' each gets a 'Boxes' change log row with '-' as the old value.
                    For Each tmpStoreOrderLine As ThinSaleOrderLineStore In tmpSaleOrderLine.SaleOrderLineStores
                        'INSERT A NEW STORE ORDER LINE
                        SqlString = " INSERT INTO tblOrderLinesAndCustomers "
                        SqlString &= " (LineId, CustomerId, Boxes, Price, CustomerPrice, DateCreated, OriginalBoxes, ExternalSequenceNumber, CreatedBy) "
                        SqlString &= " VALUES ( "
                        SqlString &= newOrderLineID.ToString & ", "
                        SqlString &= tmpStoreOrderLine.StoreId.ToString & ", "
                        SqlString &= tmpStoreOrderLine.Boxes.ToString & ", "
                        SqlString &= tmpStoreOrderLine.Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        SqlString &= IIf(tmpStoreOrderLine.CustomerPrice = -1, "NULL", tmpStoreOrderLine.CustomerPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)) & ", "
                        SqlString &= " GETDATE() , "
                        SqlString &= tmpStoreOrderLine.Boxes.ToString & ", "
                        ' An ExternalSequenceNumber of -1 is stored as NULL.
                        SqlString &= IIf(tmpStoreOrderLine.ExternalSequenceNumber <> -1, tmpStoreOrderLine.ExternalSequenceNumber.ToString, "NULL") & ", "
                        SqlString &= modifiedBy
                        SqlString &= ")"
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                        tmpStoreOrderLine.LineId = newOrderLineID

                        SqlString = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                        SqlString &= "FieldName, OldValue, NewValue, Product, LogDate, LineId, StoreId) VALUES ("
                        SqlString &= SaleOrder.Id.ToString & ","
                        SqlString &= modifiedBy & ","
                        SqlString &= "'Boxes',"
                        SqlString &= "'-',"
                        SqlString &= "'" & tmpStoreOrderLine.Boxes.ToString & "',"
                        ' The product code is the category code, a dash and the product id padded
                        ' to five digits, e.g. id 42 gives "<category>-00042".
                        SqlString &= "'" & Me.GetProductCategoryCode(tmpSaleOrderLine.Product.ProductType.Id) & "-" & Format(tmpSaleOrderLine.Product.Id, "#00000") & "',"
                        SqlString &= "GETDATE(),"
                        SqlString &= tmpSaleOrderLine.Id.ToString & ","
                        SqlString &= tmpStoreOrderLine.StoreId.ToString
                        SqlString &= ")"
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                    Next ' For Each tmpStoreOrderLine As ThinSaleOrderLineStore In tmpSaleOrderLine.SaleOrderLineStores

                    ' Same box and weighted price rebuild as for updated multi-store lines;
                    ' newOrderLineID still equals the line's Id at this point.
                    If isMultiStore = 1 Then
                        SqlString = "UPDATE tblOrderLines SET "
                        SqlString &= "Boxes = (SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers  WHERE LineId = " & tmpSaleOrderLine.Id.ToString & ") "
                        SqlString &= " WHERE LineId = " & newOrderLineID.ToString
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                        'Now Update the Sale Line Price with the Number of Boxes that have been Assigned from the ShoppingCart
                        SqlString = "SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        Try
                            totalcustomerboxes = cm.ExecuteScalar
                        Catch ex As Exception
                            totalcustomerboxes = 0
                        End Try

                        SqlString = "SELECT SUM(ISNULL(Boxes,0) * Price) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        Try
                            totalcustomerprice = cm.ExecuteScalar
                        Catch ex As Exception
                            totalcustomerprice = 0.0
                        End Try

                        If totalcustomerboxes > 0 Then totalcustomerprice = totalcustomerprice / totalcustomerboxes Else totalcustomerprice = 0.0
                        SqlString = "UPDATE tblOrderLines SET "
                        SqlString &= "Price = " & totalcustomerprice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        SqlString &= " WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()

                        'Now Update the Customer Line Price with the CustomerPrice
                        SqlString = "SELECT SUM(Boxes * CustomerPrice) FROM tblOrderLinesAndCustomers WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        Try
                            totalcustomerprice = cm.ExecuteScalar
                        Catch ex As Exception
                            totalcustomerprice = 0.0
                        End Try
                        If totalcustomerboxes > 0 Then totalcustomerprice = totalcustomerprice / totalcustomerboxes Else totalcustomerprice = 0.0
                        SqlString = "UPDATE tblOrderLines SET "
                        SqlString &= "CustomerPrice = " & totalcustomerprice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        SqlString &= " WHERE LineId = " & tmpSaleOrderLine.Id.ToString
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                    End If

                    ' Links the new line to its guesstimate line when one is set; -1 means none.
                    If tmpSaleOrderLine.GuesstimateLineId <> -1 Then
                        SqlString = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                        SqlString &= " (GuesstimateLineId, OrderLineId) VALUES"
                        SqlString &= " (" & tmpSaleOrderLine.GuesstimateLineId.ToString
                        SqlString &= "," & tmpSaleOrderLine.Id.ToString
                        SqlString &= ")"
                        cm.CommandText = SqlString
                        cm.ExecuteNonQuery()
                    End If
                    ' Logs the new line as an 'Addition' going from '0' to its box count.
                    SqlString = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    SqlString = SqlString & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    SqlString = SqlString & SaleOrder.Id.ToString & ","
                    SqlString = SqlString & modifiedBy & ","
                    SqlString = SqlString & "'Addition',"
                    SqlString = SqlString & "'0',"
                    SqlString = SqlString & "'" & tmpSaleOrderLine.Boxes.ToString & "',"
                    SqlString = SqlString & "'" & Me.GetProductCategoryCode(tmpSaleOrderLine.Product.ProductType.Id) & "-" & Format(tmpSaleOrderLine.Product.Id, "#00000") & "',"
                    SqlString = SqlString & "'" & strfecha_actual.ToString & "'"
                    SqlString = SqlString & ")"
                    cm.CommandText = SqlString
                    cm.ExecuteNonQuery()
                    ' Advanced only after an insert, so the next new line gets the following id.
                    newOrderLineID += 1
                End If ' If - tmpSaleOrderLine.Id <> -1 Then
                ToUpdate_i = 0
            Next ' For Each tmpSaleOrderLine As SaleOrderLine In SaleOrder.Lines

            ' Runs on the same connection and transaction, so the report rows commit or roll back
            ' with the order.
            Me.SaveModificationReportItems(SaleOrder.Id, cmp_ModificationReportItems, cn, sqlTransaction)

            ' Invoice totals are refreshed only when the order has an invoice, with -1 meaning
            ' none.
            If SaleOrder.Invoice IsNot Nothing AndAlso SaleOrder.Invoice <> -1 Then
                If SaleOrder.InvoicingMode = InvoicingMode.ByOrder Then
                    SqlString = "UPDATE tblInvoices SET TotalAmount = "
                    ' Invoicing by order sums Boxes * Price * Pack over all order lines and rounds
                    ' to 2 decimals, e.g. 10 boxes at 2.50 with pack 12 give 300.00.
                    SqlString &= "ROUND((SELECT SUM(Boxes * Price * Pack) FROM tblOrderLines WHERE OrderId = " & SaleOrder.Id.ToString & "), 2),"
                    SqlString &= "CustomerId = " & SaleOrder.Customer.Id.ToString & ","
                    SqlString &= "DueDate = " & FormatSQLString(SaleOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
                    SqlString &= "PONumber = " & FormatSQLString(SaleOrder.PONumber)

                    SqlString &= " WHERE OrderId = " & SaleOrder.Id.ToString
                Else
                    ' Otherwise each invoice row of the order is totalled from the store lines
                    ' whose store belongs to that invoice's store order, and an invoice with no
                    ' matching store lines gets 0.
                    SqlString = "UPDATE tblInvoices SET "
                    SqlString &= " TotalAmount = ROUND(ISNULL(( "
                    SqlString &= " SELECT SUM(tblOrderLinesAndCustomers.Boxes * tblOrderLinesAndCustomers.Price * tblOrderLines.Pack) "
                    SqlString &= " FROM   tblOrderLines INNER JOIN "
                    SqlString &= "        tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId INNER JOIN "
                    SqlString &= "        tblStoreOrders ON tblOrderLines.OrderId = tblStoreOrders.OrderId AND tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId "
                    SqlString &= " WHERE  (tblStoreOrders.StoreOrderId = tblInvoices.StoreOrderId) "
                    SqlString &= " ), 0), 2),  "
                    SqlString &= "CustomerId = " & SaleOrder.Customer.Id.ToString & ","
                    SqlString &= "DueDate = " & FormatSQLString(SaleOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
                    SqlString &= "PONumber = " & FormatSQLString(SaleOrder.PONumber)
                    SqlString &= " WHERE tblInvoices.OrderId = " & SaleOrder.Id.ToString
                End If
                cm.CommandText = SqlString
                cm.ExecuteNonQuery()
            End If ' If SaleOrder.Invoice IsNot Nothing AndAlso SaleOrder.Invoice <> -1 Then
            ' Store orders are saved inside the same transaction, after all lines and invoices,
            ' just before the commit.
            SaveStoreOrders(SaleOrder, cn, sqlTransaction)
            sqlTransaction.Commit()
            returnValue = SaleOrder

        Catch ex As Exception
            ' Rolls back every statement of this call; the text of the last statement built is
            ' attached to the exception under "SqlString".
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            returnValue = Nothing
            ex.Data.Add("SqlString", SqlString)
            Throw ex
        Finally
            cn.Close()
            If sqlTransaction IsNot Nothing Then sqlTransaction.Dispose()
            cn.Dispose()
            cm.Dispose()
        End Try
        ' Store orders are read back only after a successful commit, outside the transaction.
        If returnValue IsNot Nothing Then
            returnValue.StoreOrders = GetStoreOrders(SaleOrder.Id)
        End If
        Return returnValue

    End Function

#End Region

End Class
