Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Edi.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Sales.Business
Imports JalriNo.EDI.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Sales.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Enums

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Inserts an order header, its change-log entry and one order line per row of dtProducts in
    ''' one transaction, together with component rows for each line and optional guesstimate links.
    ''' On commit it replaces dtProducts with the saved lines from GetOrderLines and returns True.
    ''' On any error it rolls back and returns False without rethrowing.
    ''' </summary>
    Public Overloads Function InsertOrder(ByRef OrderId As Integer, ByRef OrderNumber As Integer, _
                         ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
                         ByVal CarrierId As Integer, ByVal DueDate As String, ByVal WeekId As Integer, _
                         ByVal PONumber As String, ByVal CutoffTime As String, ByVal SaleTypeId As Integer, _
                         ByVal Comments As String, ByVal CreatedBy As String, ByVal SalesPerson As String, _
                         ByVal Released As Boolean, ByVal SalesProgram As Enums.SalesProgram, ByVal SaveInitialBoxesProjected As Boolean, _
                         ByRef dtProducts As DataTable, ByVal FinalCustomerId As String, Optional ByVal AutoCompleteOpenMarketOrders As Boolean = False) As Boolean
        Dim _DataManagerSettings As New DataManagerSettings(ConnectionString)
        Dim _DataManagerProducts As New DataManagerProducts(ConnectionString)
        Dim _DBManagerSettings As New DBManagerSettings(ConnectionString)
        Dim Sql As String
        Dim InsertCompleted As Boolean = False
        Dim _SqlConnection As New SqlConnection(ConnectionString)
        Dim _SqlCommand As New SqlCommand()
        Dim _SqlTransaction As SqlTransaction = Nothing
        ' FinalDueDate and NewDueDate are parsed from DueDate before DueDate goes through
        ' FormatToSQL below.
        Dim FinalDueDate As DateTime
        FinalDueDate = DueDate
        ' EstimatedDelivery is the due date plus the customer's transit days, written as yyyyMMdd
        ' in the invariant culture.
        FinalDueDate = FinalDueDate.AddDays(GetCustomerTransitTime(CustomerId, Nothing))
        Dim EstimatedDelivery As String = FinalDueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim NewDueDate As DateTime = DueDate
        ' When the GenerateFarmLineOnSaleLineApproval setting is true, lines are inserted with
        ' DateApproved and ApprovedBy set to NULL; otherwise they are stamped as approved now by
        ' CreatedBy.
        Dim ReleaseAllSaleLines As Boolean = CType(_DBManagerSettings.GetSalesSettings()("GenerateFarmLineOnSaleLineApproval"), Boolean)


        'Order Header data
        FormatToSQL(DueDate)
        ' The header strings are passed to FormatToSQL here and later concatenated into the INSERT
        ' without added quotes.
        FormatToSQL(PONumber)
        FormatToSQL(CutoffTime)
        FormatToSQL(Comments)
        FormatToSQL(CreatedBy)
        FormatToSQL(SalesPerson)

        'OrderLine data
        Dim dr As DataRow
        Dim Name As String, BoxCode As String, Slot As String
        Dim UPCName As String
        Dim UPC As String, PullDate As String, RetailPrice As String
        Dim UPCBox As String, PullDateBox As String, RetailPriceBox As String
        Dim AryUPCName() As String, AryUPC() As String
        Dim AryPullDate() As String, ARyRetailPrice() As String
        Dim CountComboLine As Integer = 0
        Dim dtComboRecipe As DataTable
        Dim OrderLineId As Integer
        Dim ExternalSequenceNumber As Integer

        Try
            _SqlConnection.Open()
            _SqlTransaction = _SqlConnection.BeginTransaction()
            _SqlCommand.Connection = _SqlConnection
            _SqlCommand.CommandType = CommandType.Text
            _SqlCommand.Transaction = _SqlTransaction
            ' UPDLOCK and HOLDLOCK keep the locks from this MAX read until the transaction ends,
            ' so a concurrent InsertOrder waits instead of reading the same next id. An empty
            ' tblOrders gives OrderId 0.
            _SqlCommand.CommandText = "SELECT ISNULL(MAX(OrderId) + 1, 0) FROM tblOrders WITH (UPDLOCK, HOLDLOCK)"
            OrderId = CInt(_SqlCommand.ExecuteScalar())
            ' InvoiceId numbering runs per company, so OrderNumber is that company's highest
            ' InvoiceId plus one.
            _SqlCommand.CommandText = "SELECT ISNULL(MAX(InvoiceId) + 1, 0) FROM tblOrders WITH (UPDLOCK, HOLDLOCK) WHERE CompanyId = " & CompanyId.ToString
            OrderNumber = CInt(_SqlCommand.ExecuteScalar())

            'Sql is the sales order 
            Sql = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId "
            Sql &= ", DueDate, WeekId, PONumber, CutoffTime, Comments, DateCreated, CreatedBy "
            Sql &= ", SalesPerson, SaleTypeId, Released, AllowLastTimeChanges, InvoicingMode, LabelPrintingMode, ShippingMode, SalesProgram, EstimatedDelivery, "
            Sql &= " DeliveryDate, FinalCustomerId, FulFillmentDate) VALUES ("
            Sql &= OrderId.ToString & ","
            Sql &= OrderNumber.ToString & ","
            Sql &= CompanyId.ToString & ","
            Sql &= CustomerId.ToString & ","
            Sql &= CarrierId.ToString & ","
            Sql &= DueDate & ","
            Sql &= WeekId.ToString & ","
            Sql &= PONumber & ","
            Sql &= CutoffTime & ","
            Sql &= Comments & ","
            Sql &= "GETDATE(),"
            Sql &= CreatedBy & ","
            Sql &= SalesPerson & ","
            Sql &= SaleTypeId.ToString & ","
            ' CInt(True) is -1 in Visual Basic, so Math.Abs turns Released into 1 or 0.
            Sql &= Math.Abs(CInt(Released)).ToString
            ' The four zeros fill AllowLastTimeChanges, InvoicingMode, LabelPrintingMode and
            ' ShippingMode.
            Sql &= ",0,0,0,0, " & FormatSQLString(SalesProgram) & ","
            Sql &= FormatSQLString(EstimatedDelivery) & ","
            ' DeliveryDate is set to the due date only when auto-completion is requested for an
            ' open-market order; otherwise it is NULL.
            Sql += IIf(AutoCompleteOpenMarketOrders And SalesProgram = JalriNo.Enums.SalesProgram.OpenMarket, DueDate, "NULL") + ","
            ' A FinalCustomerId of "-1" stores NULL; any other value must convert to a number
            ' through CLng.
            Sql += IIf(FinalCustomerId.ToString = "-1", "NULL", CLng(FinalCustomerId).ToString) + ","
            Dim DaysBeforeFulfillment As Integer = CType(DataManagerSettings.GetProductionSettings()("DaysBeforeFulfillmentDate"), Integer)
            ' FulFillmentDate is the due date moved back by the DaysBeforeFulfillmentDate
            ' production setting; for example, a setting of 2 gives the date two days before the
            ' due date.
            Sql &= FormatSQLString(NewDueDate.AddDays(DaysBeforeFulfillment * -1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            Sql &= ")"
            _SqlCommand.CommandText = Sql
            _SqlCommand.ExecuteNonQuery()

            'Add ChangeLogOrder
            Sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            ' The change log records the creation with '-' as both the old and new value and NULL
            ' as the product.
            Sql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            Sql &= OrderId.ToString & ","
            Sql &= CreatedBy & ","
            Sql &= "'Order Created',"
            Sql &= "'-',"
            Sql &= "'-',"
            Sql &= "NULL,"
            Sql &= "GETDATE()"
            Sql &= ")"
            _SqlCommand.CommandText = Sql
            _SqlCommand.ExecuteNonQuery()

            'Add OrderLines
            _SqlCommand.CommandText = "SELECT ISNULL(MAX(LineId), 0) + 1 FROM tblOrderLines WITH (UPDLOCK, HOLDLOCK)"
            ' Line ids come from one MAX read under the same locks and then rise by one per row,
            ' so an empty table starts at 1.
            OrderLineId = CInt(_SqlCommand.ExecuteScalar())
            For Each dr In dtProducts.Rows
                ' Each text field is read straight from the DataRow into a String, so DBNull in
                ' any of these columns fails the conversion and rolls back the whole order.
                Name = dr("Name")
                FormatToSQL(Name)
                BoxCode = dr("BoxCode")
                FormatToSQL(BoxCode)
                Slot = dr("Slot")
                FormatToSQL(Slot)
                UPCName = dr("UPCName")
                FormatToSQL(UPCName)
                UPC = dr("UPC")
                FormatToSQL(UPC)
                PullDate = dr("PullDate")
                FormatToSQL(PullDate)
                RetailPrice = dr("RetailPrice")
                FormatToSQL(RetailPrice)
                UPCBox = dr("UPCBox")
                FormatToSQL(UPCBox)
                RetailPriceBox = dr("RetailPriceBox")
                FormatToSQL(RetailPriceBox)
                PullDateBox = dr("PullDateBox")
                FormatToSQL(PullDateBox)
                If AutoCompleteOpenMarketOrders Then
                    If SalesProgram = JalriNo.Enums.SalesProgram.OpenMarket Then

                        ' Open-market lines without an ExternalSequenceNumber get one more than
                        ' the current maximum in the table, recomputed for each row. With an
                        ' existing maximum of 5, two empty rows get 6 and 7; with no numbers at
                        ' all, they get 1 and 2.
                        If dtProducts.Compute("MAX(ExternalSequenceNumber)", "") IsNot System.DBNull.Value Then
                            ExternalSequenceNumber = dtProducts.Compute("MAX(ExternalSequenceNumber)", "") + 1
                        Else
                            ExternalSequenceNumber = 1
                        End If

                        If dr("ExternalSequenceNumber") Is System.DBNull.Value Then
                            dr("ExternalSequenceNumber") = ExternalSequenceNumber
                            ' AcceptChanges marks the row as unchanged after the number is filled
                            ' in, so dtProducts does not report it as a pending edit.
                            dr.AcceptChanges()
                        End If
                    End If
                End If
                ' Reads UPCComments for the customer's group and slot; ExecuteScalar takes the
                ' first column of the first row found.
                _SqlCommand.CommandText = " SELECT UPCComments FROM tblCustomerRecipeIdentifiers  WHERE CustomerGroupId = " & _
                                              "(SELECT CustomerGroupId FROM tblCustomers" & _
                                              "                           WHERE CustomerId = " & CustomerId.ToString & _
                                              "                          AND Slot = " & Slot.Trim & ")"
                Dim VPProduct As Object = _SqlCommand.ExecuteScalar
                Dim UPCComments As String
                If VPProduct Is Nothing OrElse VPProduct Is DBNull.Value Then
                    ' When no comment is found, the line gets the default text "Product Of
                    ' Colombia".
                    UPCComments = "Product Of Colombia"
                Else
                    UPCComments = VPProduct.ToString.Trim
                End If

                'It's a sale line
                Sql = "INSERT INTO tblOrderLines "
                Sql &= "(OrderId, LineId, ProductId, RecipeId, Name, VendorCode, BoxCode, Slot, "
                Sql &= " UPCName, UPC, PullDate, RetailPrice, Boxes, Pack, PackUnit, Price, "
                Sql &= " IsCombo, Stems, Roses, UPCBox, RetailPriceBox, PullDateBox, "
                Sql &= " InitialBoxesProjected, UPCComments, ExternalSequenceNumber, IntegrationCode, DateApproved, ApprovedBy) VALUES "
                Sql &= "(" & OrderId.ToString
                Sql &= "," & OrderLineId.ToString
                Sql &= "," & CStr(dr("ProductId"))
                Sql &= "," & CStr(dr("RecipeId"))
                Sql &= "," & Name.ToUpper
                Sql &= "," & FormatSQLString(dr("VendorCode"))
                Sql &= "," & BoxCode.ToUpper
                Sql &= "," & Slot
                Sql &= "," & UPCName
                Sql &= "," & UPC
                Sql &= "," & PullDate
                Sql &= "," & RetailPrice
                Sql &= "," & CStr(dr("Boxes"))
                Sql &= "," & CStr(dr("Pack"))
                Sql &= "," & CStr(dr("PackUnit"))
                ' Price is written with the invariant culture, so its decimal separator is always
                ' a dot regardless of the current culture.
                Sql &= "," & Convert.ToString(dr("Price"), System.Globalization.CultureInfo.InvariantCulture)
                Sql &= "," & CStr(dr("IsCombo"))
                Sql &= "," & CStr(dr("Stems"))
                Sql &= "," & CStr(dr("Roses"))
                Sql &= "," & UPCBox
                Sql &= "," & RetailPriceBox
                Sql &= "," & PullDateBox
                ' InitialBoxesProjected copies Boxes only when SaveInitialBoxesProjected is set;
                ' otherwise it is 0.
                Sql += "," + IIf(SaveInitialBoxesProjected, CType(dr("Boxes"), String), "0")
                Sql &= ",'" & UPCComments.Replace("'", "''") & "'"
                Sql &= "," & FormatSQLString(dr("ExternalSequenceNumber"))
                Sql &= "," & FormatSQLString(dr("IntegrationCode"))
                If Not ReleaseAllSaleLines Then
                    Sql &= ",GETDATE()"
                    Sql &= ("," + FormatSQLString(CreatedBy))
                Else
                    Sql &= (",NULL")
                    Sql &= (",NULL")
                End If
                Sql &= ")"
                _SqlCommand.CommandText = Sql
                _SqlCommand.ExecuteNonQuery()

                ' LastDateSold is stamped on tblCombos for a combo line and on tblRecipes
                ' otherwise, both keyed by the line's RecipeId.
                If CType(dr("IsCombo"), Boolean) Then
                    Sql = "UPDATE tblCombos SET " & _
                                  " LastDateSold = GETDATE() "
                    Sql &= " WHERE ComboId = " & CType(dr("RecipeId"), String)
                Else
                    Sql = "UPDATE tblRecipes SET " & _
                                  " LastDateSold = GETDATE() "
                    Sql &= " WHERE RecipeId = " & CType(dr("RecipeId"), String)
                End If
                _SqlCommand.CommandText = Sql
                _SqlCommand.ExecuteNonQuery()

                'Add combo products or simple products
                If CType(dr("IsCombo"), Boolean) Then
                    ' A combo row carries one value per component in UPCName, UPC, PullDate and
                    ' RetailPrice, separated by the broken-bar character. These are split from the
                    ' raw row values, not from the formatted ones.
                    AryUPCName = CStr(dr("UPCName")).Split("¦")
                    AryUPC = CStr(dr("UPC")).Split("¦")
                    AryPullDate = CStr(dr("PullDate")).Split("¦")
                    ARyRetailPrice = CStr(dr("RetailPrice")).Split("¦")

                    ' The components are read on the same command, inside the open transaction.
                    dtComboRecipe = _DataManagerProducts.GetComboRecipe(CType(dr("RecipeId"), String), _SqlCommand)
                    For Each ComboRow As DataRow In dtComboRecipe.Rows
                        ' The n-th component row takes the n-th segment of each field, so the
                        ' segments must follow the order in which GetComboRecipe returns rows.
                        ' Fewer segments than components raise an index error and roll the order
                        ' back.
                        UPCName = AryUPCName(CountComboLine).ToString.Trim
                        PullDate = AryPullDate(CountComboLine).ToString.Trim
                        UPC = AryUPC(CountComboLine).ToString.Trim
                        RetailPrice = ARyRetailPrice(CountComboLine).ToString.Trim
                        FormatToSQL(UPCName)
                        FormatToSQL(UPC)
                        FormatToSQL(PullDate)
                        FormatToSQL(RetailPrice)
                        ' Each component row is inserted with the component RecipeId, the combo's
                        ' RecipeId and the component Quantity.
                        InsertOrderLinesProducts(OrderLineId, CType(ComboRow("RecipeId"), Integer), CType(dr("RecipeId"), Integer), CType(ComboRow("Quantity"), Integer), _
                                                 UPCName, UPC, PullDate, RetailPrice, Slot, Comments, _SqlCommand)
                        CountComboLine = CountComboLine + 1
                    Next
                Else
                    ' A non-combo line inserts its product row from its own RecipeId and Pack.
                    InsertOrderLinesProducts(OrderLineId, CType(dr("RecipeId"), Integer), CType(dr("Pack"), Integer), _
                                             UPC, PullDate, RetailPrice, Slot, Comments, _SqlCommand)
                End If

                ' A row with a GuesstimateLineId is linked to the new order line.
                If dr("GuesstimateLineId") IsNot DBNull.Value Then
                    Sql = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                    Sql &= " (GuesstimateLineId, OrderLineId) VALUES"
                    Sql &= " (" & CStr(dr("GuesstimateLineId"))
                    Sql &= "," & OrderLineId.ToString
                    Sql &= ")"
                    _SqlCommand.CommandText = Sql
                    _SqlCommand.ExecuteNonQuery()
                End If
                OrderLineId = OrderLineId + 1
                ' CountComboLine restarts at 0 so the next combo reads its segments from the
                ' beginning.
                CountComboLine = 0
            Next
            _SqlTransaction.Commit()
            InsertCompleted = True
        Catch ex As Exception
            ' Any failure rolls back the header, lines and links together. The exception is not
            ' rethrown, and OrderId and OrderNumber keep the values read inside the transaction.
            If _SqlTransaction IsNot Nothing Then _SqlTransaction.Rollback()
            InsertCompleted = False
        Finally
            _SqlConnection.Close()
            If _SqlTransaction IsNot Nothing Then _SqlTransaction.Dispose()
            _SqlCommand.Dispose()
            _SqlConnection.Dispose()
        End Try
        If InsertCompleted Then
            ' dtProducts is replaced with the lines as saved, read after the connection is closed.
            dtProducts = GetOrderLines(OrderId)
        End If
        Return InsertCompleted
    End Function
End Class
