Imports JalriNo.DataAccess.BusinessEntities
Imports JalriNo.DataAccess.Tools
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Common
Imports JalriNo.Common.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports System.Reflection.MethodBase
Imports JalriNo.Common.BusinessEntities
Imports Newtonsoft.Json
Imports JalriNo.General.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Saves an edited order in a single transaction. It rewrites the tblOrders header, then
    ''' updates each dtProducts row that has a LineId and inserts each row that has none. Next it
    ''' logs the header changes and, when IsInvoiced is set, refreshes the invoice. It returns True
    ''' only after Commit. On success, dtProducts is replaced by the order's lines read back from
    ''' the database. Any exception rolls everything back and returns False without rethrowing, so
    ''' callers see only the Boolean.
    ''' </summary>
    Function UpdateOrder(ByVal OrderId As Int32,
                         ByVal CustomerId As Int32,
                         ByVal CarrierId As Int32,
                         ByVal DueDate As String,
                         ByVal WeekId As Int32,
                         ByVal PONumber As String,
                         ByVal CutoffTime As String,
                         ByVal SaleTypeId As Int32,
                         ByVal Comments As String,
                         ByVal Customer As String,
                         ByVal Carrier As String,
                         ByVal CreatedBy As String,
                         ByVal Released As Boolean,
                         ByVal SalesProgram As Enums.SalesProgram,
                         ByRef dtProducts As DataTable,
                         ByVal IsInvoiced As Boolean,
                         ByVal SaveInitialBoxesProjected As Boolean,
                         ByVal FinalCustomerId As String,
                         Optional AutoCompleteOpenMarketOrders As Boolean = False
                         ) As Boolean
        Dim objDataManagerSettings As New DataManagerSettings(ConnectionString)
        ' Supplies GetComboRecipe, which is called with the shared transactional command so the
        ' recipe read takes part in the open transaction.
        Dim objDataManagerProducts As New DataManagerProducts(ConnectionString)
        Dim strSQL As String
        Dim blnOK As Boolean = False
        Dim objConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim objCommand As New SqlClient.SqlCommand
        Dim objTransaction As SqlClient.SqlTransaction
        Dim drwProduct As DataRow
        Dim strProductName As String
        Dim strBoxCode As String
        Dim strSlot As String
        Dim strUPCName As String
        Dim strUPC As String
        Dim strPullDate As String
        Dim strUom As String
        Dim strRetailPrice As String
        Dim strUPCBox As String
        Dim strRetailPriceBox As String
        Dim strPullDateBox As String
        Dim alOrderChanges() As DataManagerProcurement.OrderChanges
        Dim OrderChanges As DataManagerProcurement.OrderChanges
        ' One timestamp, with seconds forced to 00, is taken before any work starts. Every
        ' tblOrdersAndChanges row written by this call gets the same LogDate.
        Dim dtString As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim LineId As Integer
        ' The sale type name is looked up here, before the connection is opened, because
        ' FillOrderChanges needs the name rather than the id.
        Dim strSaleType As String = GetSaleTypeName(SaleTypeId)
        Dim strEstimatedDelivery As String
        Dim arrUPCName(), arrUPC(), arrPullDate(), arrRetailPrice() As String
        Dim i As Integer
        Dim intFilterExternalSequenceElement As Integer

        ' The DueDate string is converted to a Date implicitly, so it must parse under the current
        ' culture. A text that does not parse throws here, outside the Try, and the method does
        ' not return False.
        Dim dtTimeDue As Date = DueDate
        ' The customer's transit time in days is added to the due date. For example, a transit
        ' time of 3 gives an EstimatedDelivery three days after DueDate, written as yyyyMMdd.
        dtTimeDue = dtTimeDue.AddDays(GetCustomerTransitTime(CustomerId, Nothing))
        strEstimatedDelivery = dtTimeDue.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        ' i indexes the pieces of the split UPC and price strings while a combo's recipe rows are
        ' walked. It is set back to 0 at the end of each product row.
        i = 0

        ' The Date form of DueDate is kept here because DueDate itself is rewritten as a SQL
        ' literal by FormatToSQL below.
        Dim dtDueDate As Date = DueDate

        ' Runs before the FormatToSQL calls so the change comparison sees the raw header values.
        ' Its alOrderChanges result is only written out at the end of the transaction, and it may
        ' be Nothing.
        FillOrderChanges(OrderId, CustomerId, CarrierId, strSaleType,
                              DueDate, PONumber,
                              CutoffTime, Customer, Carrier, Released, dtProducts, alOrderChanges)

        ' FormatToSQL is called only for its effect on the variable. From here on DueDate,
        ' PONumber, CutoffTime and Comments are pasted straight into SQL text without quotes
        ' added, so these calls must come before any statement is built.
        FormatToSQL(DueDate)
        FormatToSQL(PONumber)
        FormatToSQL(CutoffTime)
        FormatToSQL(Comments)
        Try
            objConnection.Open()
            ' Every statement below runs on objCommand under this one transaction, so a failure in
            ' any order line undoes the header update as well.
            objTransaction = objConnection.BeginTransaction()
            objCommand.Connection = objConnection
            objCommand.CommandType = CommandType.Text
            objCommand.Transaction = objTransaction
            strSQL = "UPDATE tblOrders SET "
            strSQL = strSQL & "CustomerId = " & CustomerId.ToString & ","
            strSQL = strSQL & "CarrierId = " & CarrierId.ToString & ","
            strSQL = strSQL & "DueDate = " & DueDate & ","
            strSQL = strSQL & "WeekId = " & WeekId.ToString & ","
            strSQL = strSQL & "PONumber = " & PONumber & ","
            strSQL = strSQL & "CutoffTime = " & CutoffTime & ","
            strSQL = strSQL & "Comments = " & Comments & ","
            strSQL = strSQL & "SaleTypeId = " & SaleTypeId.ToString & ","
            ' In VB, CInt(True) is -1, so Math.Abs turns True into 1 and False into 0 for the bit
            ' column.
            strSQL = strSQL & "Released = " & Math.Abs(CInt(Released)).ToString & ","
            ' These four mode flags are reset to 0 on every save, whatever they held before.
            strSQL = strSQL & "AllowLastTimeChanges = " & "0" & ","
            strSQL = strSQL & "InvoicingMode = " & "0" & ","
            strSQL = strSQL & "LabelPrintingMode = " & "0" & ","
            strSQL = strSQL & "ShippingMode = " & "0" & ", "
            strSQL = strSQL & "SalesProgram = " & FormatSQLString(SalesProgram) & ","
            strSQL = strSQL & "EstimatedDelivery = " & FormatSQLString(strEstimatedDelivery) & ","
            strSQL = strSQL & "DeliveryDate = " & DueDate & ","
            ' A FinalCustomerId of "-1" clears the column to NULL. Any other text is inserted
            ' unquoted, so it must be numeric.
            strSQL &= "FinalCustomerId" & " = " & IIf(FinalCustomerId.ToString = "-1", "NULL", FinalCustomerId.ToString) & ","


            ' The DaysBeforeFulfillmentDate production setting decides how far FulfillmentDate
            ' sits before the due date.
            Dim intNumberDaysBeforeDeliveryDate As Integer = DataManagerSettings.GetProductionSettings()("DaysBeforeFulfillmentDate")

            ' FulfillmentDate is the due date minus the setting. With a setting of 2, it falls two
            ' days before DueDate. It is the last column in the SET list, so it has no trailing
            ' comma before the WHERE.
            strSQL = strSQL & "FulfillmentDate" & " = " & FormatSQLString(dtDueDate.AddDays(intNumberDaysBeforeDeliveryDate * -1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))



            strSQL = strSQL & " WHERE OrderId = " & OrderId.ToString
            objCommand.CommandText = strSQL
            objCommand.ExecuteNonQuery()

            ' Only one id is fetched. The first inserted line gets it and each later inserted line
            ' gets the next integer, because LineId is advanced at the end of the insert branch
            ' only.
            LineId = GetNextID("tblOrderLines", "LineId")
            ' A row with a LineId is an existing line to update. A row with a DBNull LineId is a
            ' new line to insert.
            For Each drwProduct In dtProducts.Rows
                ' These ten columns are assigned to String variables. A DBNull in any of them
                ' throws an exception, which rolls back the whole save.
                strProductName = drwProduct("Name")
                FormatToSQL(strProductName)
                strBoxCode = drwProduct("BoxCode")
                FormatToSQL(strBoxCode)
                strSlot = drwProduct("Slot")
                FormatToSQL(strSlot)
                strUPCName = drwProduct("UPCName")
                FormatToSQL(strUPCName)
                strUPC = drwProduct("UPC")
                FormatToSQL(strUPC)
                strPullDate = drwProduct("PullDate")
                FormatToSQL(strPullDate)
                strRetailPrice = drwProduct("RetailPrice")
                FormatToSQL(strRetailPrice)
                strUPCBox = drwProduct("UPCBox")
                FormatToSQL(strUPCBox)
                strRetailPriceBox = drwProduct("RetailPriceBox")
                FormatToSQL(strRetailPriceBox)
                strPullDateBox = drwProduct("PullDateBox")
                FormatToSQL(strPullDateBox)

                ' Open-market lines need an ExternalSequenceNumber. A row lacking one gets the
                ' table's current maximum plus 1, or 1 when no row has a number yet. The maximum
                ' is recomputed for each row, so numbers keep climbing. For example, existing 1
                ' and 2 followed by two empty rows give 3 and then 4.
                If SalesProgram = Enums.SalesProgram.OpenMarket Then
                    If dtProducts.Compute("MAX(ExternalSequenceNumber)", "") IsNot DBNull.Value Then
                        intFilterExternalSequenceElement = CInt(dtProducts.Compute("MAX(ExternalSequenceNumber)", "") + 1)
                    Else
                        intFilterExternalSequenceElement = 1
                    End If

                    If drwProduct("ExternalSequenceNumber") Is DBNull.Value Then
                        drwProduct("ExternalSequenceNumber") = intFilterExternalSequenceElement
                        ' AcceptChanges marks the row as unchanged, so the number assigned here
                        ' does not show up as a pending edit in the caller's table.
                        drwProduct.AcceptChanges()
                    End If
                End If


                If drwProduct("LineId") IsNot DBNull.Value Then
                    strSQL = "UPDATE tblOrderLines SET "
                    strSQL = strSQL & "Name = " & strProductName.ToUpper & ","
                    strSQL = strSQL & "VendorCode = " & FormatSQLString(drwProduct("VendorCode")) & ","
                    strSQL = strSQL & "BoxCode = " & strBoxCode.ToUpper & ","
                    strSQL = strSQL & "Slot = " & strSlot & ","
                    strSQL = strSQL & "UPCName = " & strUPCName & ","
                    strSQL = strSQL & "UPC = " & strUPC & ","
                    strSQL = strSQL & "PullDate = " & strPullDate & ","
                    strSQL = strSQL & "RetailPrice = " & strRetailPrice & ","
                    strSQL = strSQL & "Boxes = " & drwProduct("Boxes") & ","
                    strSQL = strSQL & "Pack = " & drwProduct("Pack") & ","
                    strSQL = strSQL & "PackUnit = " & drwProduct("PackUnit") & ","
                    strSQL = strSQL & "Price = " & drwProduct("Price") & ","
                    strSQL = strSQL & "Stems = " & drwProduct("Stems") & ","
                    strSQL = strSQL & "Roses = " & drwProduct("Roses") & ","
                    ' A line that was rejected and now has a nonzero box count has its rejection
                    ' date, rejecting user and comments cleared. IIf and And evaluate both sides,
                    ' so Boxes is read even when RejectedBy is null.
                    If IIf(Not drwProduct("RejectedBy") Is DBNull.Value, True, False) And drwProduct("Boxes") <> 0 Then
                        strSQL = strSQL & "DateRejected = " & "NULL" & ","
                        strSQL = strSQL & "RejectedBy = " & "NULL" & ","
                        strSQL = strSQL & "Comments = " & "NULL" & ","
                    End If
                    strSQL = strSQL & "UPCBox = " & strUPCBox & ","
                    ' Unlike the string columns above, ExternalSequenceNumber and IntegrationCode
                    ' are formatted as they are concatenated.
                    strSQL = strSQL & "ExternalSequenceNumber = " & DataManagerCommon.FormatSQLString(drwProduct("ExternalSequenceNumber")) & ","
                    strSQL = strSQL & "RetailPriceBox = " & strRetailPriceBox & ","
                    strSQL = strSQL & "PullDateBox = " & strPullDateBox & ","
                    strSQL = strSQL & "IntegrationCode = " & DataManagerCommon.FormatSQLString(drwProduct("IntegrationCode"))

                    ' InitialBoxesProjected is overwritten only on request, so an ordinary edit
                    ' keeps the originally projected box count.
                    If SaveInitialBoxesProjected Then
                        strSQL = strSQL & ",InitialBoxesProjected = " & drwProduct("Boxes")
                    End If

                    strSQL = strSQL & " WHERE OrderId = " & OrderId.ToString
                    ' Matching on OrderId as well as LineId keeps a stale LineId from touching a
                    ' line of another order.
                    strSQL = strSQL & " AND LineId = " & (drwProduct("LineId"))
                    objCommand.CommandText = strSQL
                    objCommand.ExecuteNonQuery()

                    ' The line's product rows are deleted and then rebuilt from the current
                    ' values. A changed recipe or combo therefore replaces the old component rows
                    ' instead of adding to them.
                    deleteOrderLinesProducts(drwProduct("LineId"), objCommand)
                    ' For a combo, UPCName, UPC, PullDate and RetailPrice each hold one value per
                    ' recipe component, separated by "¦" and in recipe row order. The i-th piece
                    ' goes to the i-th component. If a string has fewer pieces than the recipe has
                    ' rows, the index fails and the save rolls back.
                    If CBool(drwProduct("IsCombo")) Then
                        Dim dtRecipe As DataTable
                        dtRecipe = objDataManagerProducts.GetComboRecipe(CInt(CStr(drwProduct("RecipeId"))), objCommand)

                        Dim values(), valuesTwo(), valuesThree(), valuesFour() As String
                        values = strUPCName.Split("¦")
                        valuesTwo = strUPC.Split("¦")
                        valuesThree = strPullDate.Split("¦")
                        valuesFour = strRetailPrice.Split("¦")

                        For Each drwRecipe As DataRow In dtRecipe.Rows

                            strUPCName = values(i).ToString.Trim
                            strUPC = valuesTwo(i).ToString.Trim
                            strPullDate = valuesThree(i).ToString.Trim
                            strRetailPrice = valuesFour(i).ToString.Trim

                            ' The first and last pieces are the two ends of the string formatted
                            ' at the top of the loop, so their apostrophes are stripped. Each
                            ' piece is then formatted on its own. With three components, pieces 0
                            ' and 2 are stripped and piece 1 is not.
                            If i = 0 OrElse i = values.Length - 1 Then
                                strUPCName = strUPCName.Replace("'", "")
                                strPullDate = strPullDate.Replace("'", "")
                                strUPC = strUPC.Replace("'", "")
                                strRetailPrice = strRetailPrice.Replace("'", "")
                            End If

                            FormatToSQL(strUPCName)
                            FormatToSQL(strUPC)
                            FormatToSQL(strPullDate)
                            FormatToSQL(strRetailPrice)


                            InsertOrderLinesProducts(drwProduct("LineId"),
                                               drwRecipe("RecipeId"),
                                               drwProduct("RecipeId"),
                                               drwRecipe("Quantity"),
                                               strUPCName,
                                               strUPC,
                                               strPullDate,
                                               strRetailPrice,
                                               strSlot,
                                               Comments,
                                               objCommand)
                            i = i + 1

                        Next
                    Else

                        ' A plain recipe gets a single product row whose quantity is the line's
                        ' Pack. No UPC name is passed in this form.
                        InsertOrderLinesProducts(drwProduct("LineId"),
                                               drwProduct("RecipeId"),
                                               drwProduct("Pack"),
                                               strUPC,
                                               strPullDate,
                                               strRetailPrice,
                                               strSlot,
                                               Comments,
                                               objCommand)

                    End If
                Else
                    ' This is the same sequence numbering as above. It repeats here because the
                    ' insert branch is reached only when LineId is null.
                    If SalesProgram = Enums.SalesProgram.OpenMarket Then
                        If dtProducts.Compute("MAX(ExternalSequenceNumber)", "") IsNot DBNull.Value Then
                            intFilterExternalSequenceElement = CInt(dtProducts.Compute("MAX(ExternalSequenceNumber)", "") + 1)
                        Else
                            intFilterExternalSequenceElement = 1
                        End If
                        If drwProduct("ExternalSequenceNumber") Is DBNull.Value Then
                            drwProduct("ExternalSequenceNumber") = intFilterExternalSequenceElement
                            drwProduct.AcceptChanges()
                        End If
                    End If

                    ' Reads the UPC comment configured for the customer's group. strSlot is
                    ' already a SQL literal, so it is concatenated as is.
                    objCommand.CommandText = " SELECT UPCComments " &
                                                "FROM tblCustomerRecipeIdentifiers " &
                                                " WHERE CustomerGroupId = " &
                                                "(SELECT CustomerGroupId FROM tblCustomers " &
                                                   "                          WHERE CustomerId = " & CustomerId.ToString &
                                                   "                          AND Slot = " & strSlot & ")"

                    Dim results = objCommand.ExecuteScalar()
                    Dim strUPC_COM As String

                    ' ExecuteScalar returns Nothing when no row matches and DBNull when the column
                    ' is null. Both cases fall back to the fixed origin text.
                    If results Is Nothing OrElse results Is DBNull.Value Then
                        strUPC_COM = "Product Of Colombia"
                    Else
                        strUPC_COM = results.ToString.Trim()
                    End If

                    ' The new line takes the LineId counted locally from GetNextID, not an
                    ' identity value from the database.
                    strSQL = "INSERT INTO tblOrderLines "
                    strSQL = strSQL & "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot, "
                    strSQL = strSQL & " UPCName, UPC, PullDate, RetailPrice, Boxes, Pack, PackUnit, Price, "
                    strSQL = strSQL & " IsCombo, Stems, Roses,  UPCBox, RetailPriceBox, PullDateBox, "
                    strSQL = strSQL & " InitialBoxesProjected, UPCComments, ExternalSequenceNumber, IntegrationCode) VALUES "
                    strSQL = strSQL & "(" & OrderId.ToString
                    strSQL = strSQL & "," & LineId.ToString
                    strSQL = strSQL & "," & drwProduct("ProductId")
                    strSQL = strSQL & "," & drwProduct("RecipeId")
                    strSQL = strSQL & "," & strProductName.ToUpper
                    strSQL = strSQL & "," & strBoxCode.ToUpper
                    strSQL = strSQL & "," & strSlot
                    strSQL = strSQL & "," & strUPCName
                    strSQL = strSQL & "," & strUPC
                    strSQL = strSQL & "," & strPullDate
                    strSQL = strSQL & "," & strRetailPrice
                    strSQL = strSQL & "," & drwProduct("Boxes")
                    strSQL = strSQL & "," & drwProduct("Pack")
                    strSQL = strSQL & "," & drwProduct("PackUnit")
                    strSQL = strSQL & "," & drwProduct("Price")
                    strSQL = strSQL & "," & drwProduct("IsCombo")
                    strSQL = strSQL & "," & drwProduct("Stems")
                    strSQL = strSQL & "," & drwProduct("Roses")
                    strSQL = strSQL & "," & strUPCBox
                    strSQL = strSQL & "," & strRetailPriceBox
                    strSQL = strSQL & "," & strPullDateBox
                    ' A new line records its box count as the initial projection only when
                    ' requested, and 0 otherwise.
                    strSQL = strSQL & "," & IIf(SaveInitialBoxesProjected, drwProduct("Boxes"), "0")
                    ' The UPC comment comes from the database or the fallback and did not pass
                    ' through FormatToSQL, so it is quoted here with apostrophes doubled.
                    strSQL = strSQL & ",'" & strUPC_COM.Replace("'", "''") & "',"
                    strSQL = strSQL & DataManagerCommon.FormatSQLString(drwProduct("ExternalSequenceNumber"))
                    strSQL = strSQL & "," & DataManagerCommon.FormatSQLString(drwProduct("IntegrationCode"))
                    strSQL = strSQL & ")"
                    objCommand.CommandText = strSQL
                    objCommand.ExecuteNonQuery()

                    ' Update reports PriorityProduct

                    If CBool(drwProduct("IsCombo")) Then
                        ' Only newly added lines stamp LastDateSold. Combos are stamped in
                        ' tblCombos and plain recipes in tblRecipes, both keyed by the line's
                        ' RecipeId.
                        strSQL = "UPDATE tblCombos SET "
                        strSQL = strSQL & " LastDateSold = GETDATE() "
                        strSQL = strSQL & " WHERE ComboId = " & drwProduct("RecipeId")
                    Else
                        strSQL = "UPDATE tblRecipes SET "
                        strSQL = strSQL & " LastDateSold = GETDATE() "
                        strSQL = strSQL & " WHERE RecipeId = " & drwProduct("RecipeId")
                    End If
                    objCommand.CommandText = strSQL
                    objCommand.ExecuteNonQuery()


                    ' The component rows for a new combo are built the same way as in the update
                    ' branch, but keyed by the freshly assigned LineId. This runs after the
                    ' INSERT, so overwriting strUPCName and the other variables here does not
                    ' affect the stored line.
                    If CBool(drwProduct("IsCombo")) Then
                        Dim dtRecipe As DataTable
                        Dim values(), valuesTwo(), valuesThree(), valuesFour() As String
                        values = strUPCName.Split("¦")
                        valuesTwo = strUPC.Split("¦")
                        valuesThree = strPullDate.Split("¦")
                        valuesFour = strRetailPrice.Split("¦")
                        dtRecipe = objDataManagerProducts.GetComboRecipe(CInt(CStr(drwProduct("RecipeId"))), objCommand)
                        For Each drwRecipe As DataRow In dtRecipe.Rows

                            strUPCName = values(i).ToString.Trim
                            strUPC = valuesTwo(i).ToString.Trim
                            strPullDate = valuesThree(i).ToString.Trim
                            strRetailPrice = valuesFour(i).ToString.Trim

                            If i = 0 OrElse i = values.Length - 1 Then
                                strUPCName = strUPCName.Replace("'", "")
                                strPullDate = strPullDate.Replace("'", "")
                                strUPC = strUPC.Replace("'", "")
                                strRetailPrice = strRetailPrice.Replace("'", "")
                            End If

                            FormatToSQL(strUPCName)
                            FormatToSQL(strUPC)
                            FormatToSQL(strPullDate)
                            FormatToSQL(strRetailPrice)


                            InsertOrderLinesProducts(LineId,
                                                   drwRecipe("RecipeId"),
                                                   drwProduct("RecipeId"),
                                                   drwRecipe("Quantity"),
                                                   strUPCName,
                                                   strUPC,
                                                   strPullDate,
                                                   strRetailPrice,
                                                   strSlot,
                                                   Comments,
                                                   objCommand)
                            i = i + 1

                        Next

                    Else
                        InsertOrderLinesProducts(LineId,
                                               drwProduct("RecipeId"),
                                               drwProduct("Pack"),
                                               strUPC,
                                               strPullDate,
                                               strRetailPrice,
                                               strSlot,
                                               Comments,
                                               objCommand)

                    End If

                    ' When the row came from a guesstimate line, the new order line is linked back
                    ' to it.
                    If Not drwProduct("GuesstimateLineId") Is DBNull.Value Then
                        strSQL = "INSERT INTO tblGuesstimateLinesAndOrderLines"
                        strSQL = strSQL & " (GuesstimateLineId, OrderLineId) VALUES"
                        strSQL = strSQL & " (" & drwProduct("GuesstimateLineId")
                        strSQL = strSQL & "," & LineId.ToString
                        strSQL = strSQL & ")"
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()
                    End If


                    ' Each added line is logged as an "Addition" going from 0 to its box count.
                    ' The product text is the product code, a hyphen and the RecipeId padded to
                    ' five digits, so RecipeId 42 becomes "00042".
                    strSQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    strSQL = strSQL & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    strSQL = strSQL & OrderId.ToString & ","
                    strSQL = strSQL & "'" & CreatedBy.Replace("'", "''") & "',"
                    strSQL = strSQL & "'" & "Addition" & "',"
                    strSQL = strSQL & "'" & "0" & "',"
                    strSQL = strSQL & "'" & drwProduct("Boxes") & "',"
                    strSQL = strSQL & "'" & DataManagerProducts.ProductCodes(drwProduct("ProductId")) & "-" &
                        Format(drwProduct("RecipeId"), "#00000") & "',"
                    strSQL = strSQL & "'" & dtString & "'"
                    strSQL = strSQL & ")"
                    objCommand.CommandText = strSQL
                    objCommand.ExecuteNonQuery()

                    ' The counter advances only after an insert, so updated lines never consume an
                    ' id.
                    LineId = LineId + 1
                End If
                ' Resetting here makes the next combo start at piece 0 of its own strings.
                i = 0
            Next

            ' Header changes are written with parameters. Appending "" turns a Nothing field into
            ' an empty string, and an empty Product is stored as NULL.
            If Not alOrderChanges Is Nothing Then
                For Each OrderChanges In alOrderChanges
                    strSQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    strSQL = strSQL & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    strSQL = strSQL & OrderId.ToString & ","
                    strSQL = strSQL & "'" & CreatedBy.Replace("'", "''") & "',"
                    strSQL = strSQL & "@FieldName,"
                    strSQL = strSQL & "@OldValue,"
                    strSQL = strSQL & "@NewValue,"
                    strSQL = strSQL & "@Product,"
                    strSQL = strSQL & "'" & dtString & "'"
                    strSQL = strSQL & ")"
                    objCommand.CommandText = strSQL
                    ' The command object is shared by every statement in the transaction.
                    ' Parameters are cleared before and after each insert so none carry over to
                    ' the next command text.
                    objCommand.Parameters.Clear()
                    objCommand.Parameters.AddWithValue("@FieldName", OrderChanges.FieldName & "")
                    objCommand.Parameters.AddWithValue("@OldValue", OrderChanges.OldValue & "")
                    objCommand.Parameters.AddWithValue("@NewValue", OrderChanges.NewValue & "")
                    If OrderChanges.Product <> "" Then
                        objCommand.Parameters.AddWithValue("@Product", OrderChanges.Product & "")
                    Else
                        objCommand.Parameters.AddWithValue("@Product", DBNull.Value)
                    End If
                    objCommand.ExecuteNonQuery()
                    objCommand.Parameters.Clear()
                Next
            End If
            ' The invoice is refreshed after all line changes, so the qryOrders total read inside
            ' the same transaction already reflects them. Only the row with InvoiceTypeId 0, which
            ' the InvoiceType enum calls Invoice, is updated.
            If IsInvoiced Then
                strSQL = " UPDATE tblInvoices SET "
                strSQL = strSQL & " TotalAmount = "
                strSQL = strSQL & " ROUND((SELECT TotalAmount FROM qryOrders WHERE OrderId = " & OrderId.ToString & "),2),"
                strSQL = strSQL & " CustomerId = " & CustomerId.ToString & ","
                strSQL = strSQL & " DueDate = " & DueDate & ","
                strSQL = strSQL & " PONumber = " & PONumber
                strSQL = strSQL & " WHERE OrderId = " & OrderId.ToString
                strSQL = strSQL & " AND InvoiceTypeId = 0 "
                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()
            End If

            objTransaction.Commit()
            ' The lines are re-read after Commit, so the caller's table gets database-assigned
            ' values and the new LineIds in place of the rows it passed in.
            dtProducts = GetOrderLines(OrderId)
            blnOK = True
        Catch exp As Exception
            ' The exception is swallowed. The caller gets only False, and dtProducts keeps
            ' whatever sequence numbers were assigned before the failure.
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            blnOK = False
        Finally
            objConnection.Close()
            If objTransaction IsNot Nothing Then objTransaction.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return blnOK
    End Function

    ''' <summary>
    ''' Loades the last Recipe usage with a CustomerGroupId
    ''' </summary>
    Public Function GetLastSaleOrderLineByRecipeId(ByVal RecipeId As Integer, ByVal CustomerGroupId As Integer) As DataRow
        ' Returns the order line with the highest LineId for this recipe among all customers in
        ' the group, counting only lines with a Pack above 0. It returns Nothing when there is no
        ' such line.
        Dim dtOderLines As DataTable
        Dim strSQL As String
        strSQL = "SELECT  TOP 1 tblOrderLines.* FROM tblOrderLines " &
            "INNER JOIN tblOrders ON tblOrders.OrderId = tblOrderlines.OrderId " &
            " INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblOrders.CustomerId " &
            " WHERE tblCustomers.CustomerGroupId = " & CustomerGroupId.ToString & " AND " &
             " tblOrderLines.RecipeId = " & RecipeId.ToString & " AND tblOrderLines.Pack > 0 "
        ' Sorting by LineId descending treats the highest id as the most recent sale, which
        ' matches how UpdateOrder hands out increasing LineIds.
        strSQL &= " ORDER BY LineId DESC "
        dtOderLines = GetDataTable(strSQL)

        If dtOderLines.Rows.Count = 0 Then Return Nothing Else Return dtOderLines.Rows(0)

    End Function


End Class
