' Holds sales order maintenance routines: matching order lines to recipes through customer UPC
' identifiers, setting order release flags, spreading weekly sales forecasts over order lines as
' boxes, and reading or saving a store's order lines. The two batch writers,
' ReplaceOrderLinesProductsFromRecipeIdentifiers and UpdateReleasedOrders, open their own
' connection and transaction. They pass one SqlCommand into the lookup helpers and into
' InsertOrderChange, so reads, updates and audit rows all run in that transaction.
' UpdateWeeklySaleOrders instead works inside the caller's command, and it reads each order's slot
' shares through GetWeeklySaleOrderLinesSlotsDistribution. Every audited change becomes one row in
' tblOrdersAndChanges.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports System.Collections.Generic
Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "Key Decoding"

    ''' <summary>
    ''' For each order it reads the lines that have no recipe and finds a customer recipe identifier
    ''' for each line's UPC. It rewrites a matched line as a combo or as a single recipe, rescales
    ''' the price for stem units and logs the product change. All orders share one transaction, so
    ''' an exception in any order undoes every order in the batch.
    ''' </summary>
    Public Sub ReplaceOrderLinesProductsFromRecipeIdentifiers(ByVal Orders As List(Of Integer), ByVal UserFullName As String)
        Dim oDMProducts As New DataManagerProducts(Me.DBConnectionString)
        Dim oConnection As New SqlConnection(Me.DBConnectionString)
        Dim oCommand As New SqlCommand
        oConnection.Open()
        ' The command is bound to this transaction, and the helper methods receive the same
        ' command, so their queries see the uncommitted updates made here.
        Dim oTransaction As SqlTransaction = oConnection.BeginTransaction()
        oCommand.Connection = oConnection
        oCommand.Transaction = oTransaction
        Try
            For Each OrderId As Integer In Orders
                Dim strSQL As String
                ' For combo lines the UPC and RetailPrice columns come from the box-level fields,
                ' so a combo is matched by its box UPC rather than by its component list.
                strSQL = "SELECT tblCustomers.CustomerId, tblCustomers.CustomerGroupId, tblOrders.OrderId, tblOrders.IsMultiStoreOrder, tblOrderLines.ProductId, tblOrderLines.LineId, tblOrderLines.RecipeId, " & _
                         " tblOrderLines.IsCombo, CASE tblOrderLines.IsCombo WHEN 0 THEN RTRIM(tblOrderLines.UPC) ELSE RTRIM(tblOrderLines.UPCBox) END AS UPC, " & _
                         " CASE tblOrderLines.IsCombo WHEN 0 THEN RTRIM(tblOrderLines.RetailPrice) ELSE RTRIM(tblOrderLines.RetailPriceBox) END AS RetailPrice, " & _
                         " tblOrderLines.Price, tblOrderLines.Pack, tblOrderLines.CustomerUnitOfMeasure " & _
                         " FROM tblOrderLines INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN tblCustomers ON " & _
                         " tblOrders.CustomerId = tblCustomers.CustomerId " & _
                         " WHERE tblOrders.OrderId = " & OrderId.ToString()
                Dim dtOrderLines As DataTable = Me.GetDataTable(strSQL, oCommand)
                For Each row As DataRow In dtOrderLines.Rows
                    ' Lines that already carry a recipe are left untouched. Only lines with
                    ' RecipeId 0 are decoded.
                    If row("RecipeId") = 0 Then
                        'Product is not a recipe.
                        Dim iGroupId As Integer = -1
                        Dim iCustomerId As Integer = -1
                        Dim strUPC As String = ""
                        Dim strRetailPrice As String = ""
                        If Not row("CustomerGroupId") Is DBNull.Value Then
                            iGroupId = row("CustomerGroupId")
                        End If
                        If Not row("CustomerId") Is DBNull.Value Then
                            iCustomerId = row("CustomerId")
                        End If
                        If Not row("UPC") Is DBNull.Value Then
                            strUPC = row("UPC").ToString.Trim
                        End If
                        If Not row("RetailPrice") Is DBNull.Value Then
                            strRetailPrice = row("RetailPrice").ToString.Trim
                        End If
                        ' Returns Nothing when neither the customer nor its group has a top-level
                        ' identifier for this UPC. In that case the line keeps its current
                        ' product.
                        Dim drCustomerRecipeIdentifier As DataRow = Me.GetCustomerRecipeIdentifierByUPC(iGroupId, iCustomerId, strUPC, oCommand)
                        If Not drCustomerRecipeIdentifier Is Nothing Then
                            'There is a recipe Identifier for that UPC
                            If drCustomerRecipeIdentifier("IsCombo") = True Then
                                'Is combo. This require a change of all the lines with that UPC.
                                Dim strNewComboUPCs As String = ""
                                Dim strNewComboRetailPrices As String = ""
                                Dim strNewComboPullDates As String = ""
                                Dim dtComboDetail As DataTable
                                ' The child identifiers of the combo identifier. Each one can
                                ' override the UPC and retail price for one component recipe.
                                dtComboDetail = Me.GetCustomerRecipeIdentifierDetail(drCustomerRecipeIdentifier("CustomerRecipeIdentifierId"), oCommand)
                                ' ProductId, Stems, Roses and Pack are all derived from the
                                ' combo's components. Stems sums Quantity × Stems over every
                                ' component, Roses sums the same product only for TypeId 15, and
                                ' Pack sums the quantities. For example, 2 × a 10-stem recipe plus
                                ' 1 × a 12-stem recipe gives Stems 32 and Pack 3. ISNULL turns a
                                ' combo with no components into 0.
                                oCommand.CommandText = "UPDATE tblOrderLines SET ProductId = " & _
                                "(SELECT TOP 1 ProductTypeId FROM qryAllProducts WHERE Code = " & drCustomerRecipeIdentifier("RecipeId").ToString() & "), " & _
                                "RecipeId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & ", " & _
                                "IsCombo = 1, " & _
                                "Slot = " & FormatSQLString(drCustomerRecipeIdentifier("Slot")) & ", " & _
                                "Stems = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) " & _
                                " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN " & _
                                " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                " WHERE ComboId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & "),0) , " & _
                                "Roses = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) " & _
                                " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN " & _
                                " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                " WHERE ComboId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & " AND tblFlowerRecipes.TypeId = 15), 0) , " & _
                                "Pack = ISNULL((SELECT SUM(tblComboRecipes.Quantity) " & _
                                " FROM tblComboRecipes WHERE ComboId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & "),0) " & _
                                " WHERE LineId = " & row("LineId").ToString()
                                oCommand.ExecuteNonQuery()
                                Dim dtCombos As DataTable = oDMProducts.GetComboRecipe(drCustomerRecipeIdentifier("RecipeId"))
                                For Each row1 As DataRow In dtCombos.Rows
                                    Dim drComboDetailIdentifier As DataRow = Nothing
                                    ' A component with a child identifier gets that identifier's
                                    ' UPC and price. Any other component repeats the box UPC and
                                    ' price read from the line.
                                    If dtComboDetail.Select("RecipeId = " & row1("RecipeId").ToString()).Length > 0 Then
                                        drComboDetailIdentifier = dtComboDetail.Select("RecipeId = " & row1("RecipeId").ToString())(0)
                                    End If
                                    ' One separator is added per component, so PullDate and
                                    ' UPCName become lists of empty slots. With three components
                                    ' they hold "¦¦¦".
                                    strNewComboPullDates &= "¦"
                                    ' For example, with box UPC "B" and an override "X" only on
                                    ' the second component, the UPC list becomes "B¦X¦B¦".
                                    If Not drComboDetailIdentifier Is Nothing Then
                                        'There is a change in UPCs.
                                        strNewComboUPCs &= drComboDetailIdentifier("UPC").ToString.Trim & "¦"
                                        strNewComboRetailPrices &= drComboDetailIdentifier("RetailPrice").ToString.Trim & "¦"
                                    Else
                                        'There is NOT a change in UPCs.
                                        strNewComboUPCs &= strUPC & "¦"
                                        strNewComboRetailPrices &= strRetailPrice & "¦"
                                    End If
                                Next
                                'Fill the UPCs
                                oCommand.CommandText = "UPDATE tblOrderLines SET " & _
                                 " UPCBox = " & FormatSQLString(strUPC.Trim) & " ," & _
                                "RetailPriceBox = " & FormatSQLString(strRetailPrice.Trim) & " ," & _
                                "UPC = " & FormatSQLString(strNewComboUPCs) & " ," & _
                                "PullDate = " & FormatSQLString(strNewComboPullDates) & " ," & _
                                "RetailPrice = " & FormatSQLString(strNewComboRetailPrices) & " ," & _
                                "UPCName = " & FormatSQLString(strNewComboPullDates) & " " & _
                                "WHERE LineId = " & row("LineId").ToString()
                                oCommand.ExecuteNonQuery()
                            Else
                                'No combo
                                oCommand.CommandText = "UPDATE tblOrderLines SET ProductId = " & _
                                "(SELECT TOP 1 ProductTypeId FROM qryAllProducts WHERE Code = " & drCustomerRecipeIdentifier("RecipeId").ToString() & "), " & _
                                "tblOrderLines.RecipeId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & ", " & _
                                "IsCombo = 0, " & _
                                "UPC = " & FormatSQLString(strUPC) & ", " & _
                                "UPCBox = NULL , " & _
                                "RetailPriceBox = NULL , " & _
                                "PullDate = NULL , " & _
                                "RetailPrice = " & FormatSQLString(strRetailPrice) & ", " & _
                                "UPCName = NULL , " & _
                                "Slot = " & FormatSQLString(drCustomerRecipeIdentifier("Slot")) & ", " & _
                                "Stems = ISNULL((SELECT SUM(tblFlowerRecipes.Stems) AS Stems " & _
                                " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                " WHERE tblRecipes.RecipeId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & "), 0) , " & _
                                "Roses = ISNULL((SELECT SUM(tblFlowerRecipes.Stems) AS Stems" & _
                                " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId" & _
                                " WHERE tblRecipes.RecipeId = " & drCustomerRecipeIdentifier("RecipeId").ToString() & " AND tblFlowerRecipes.TypeId = 15), 0) " & _
                                " WHERE LineId = " & row("LineId").ToString()
                                oCommand.ExecuteNonQuery()
                            End If
                            ' Each value is read inside its own Try block, so a null or
                            ' non-numeric field becomes 0 instead of aborting the batch.
                            Dim iDefaultPackRecipeIdentifier As Integer
                            Dim iPackOrderLine As Integer
                            Dim fPriceOrderLine As Single
                            Dim fPriceRecipeIdentifier As Single
                            Try
                                iDefaultPackRecipeIdentifier = drCustomerRecipeIdentifier("DefaultPack")
                            Catch ex As Exception
                                iDefaultPackRecipeIdentifier = 0
                            End Try
                            Try
                                iPackOrderLine = row("Pack")
                            Catch ex As Exception
                                iPackOrderLine = 0
                            End Try
                            Try
                                fPriceOrderLine = row("Price")
                            Catch ex As Exception
                                fPriceOrderLine = 0
                            End Try
                            Try
                                fPriceRecipeIdentifier = drCustomerRecipeIdentifier("Price")
                            Catch ex As Exception
                                fPriceRecipeIdentifier = 0
                            End Try
                            ' Prices are rescaled only for stem units. The "ST" check is trimmed
                            ' and case-insensitive, and any other unit keeps its price.
                            If row("CustomerUnitOfMeasure").ToString.ToUpper.Trim = "ST" Then
                                'Stem
                                If row("IsMultiStoreOrder") = False Then
                                    Dim fNewPrice As Single = 0
                                    If iDefaultPackRecipeIdentifier > 0 Then
                                        ' The line total is preserved across the new pack size.
                                        ' For example, 0.50 per stem × pack 20 over a default pack
                                        ' of 25 gives 0.40. A default pack of 0 sets the price to
                                        ' 0.
                                        fNewPrice = (fPriceOrderLine * iPackOrderLine) / iDefaultPackRecipeIdentifier
                                    End If
                                    oCommand.CommandText = "UPDATE tblOrderLines SET " & _
                                    " Price = " & fNewPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & _
                                    "WHERE LineId = " & row("LineId").ToString()
                                    oCommand.ExecuteNonQuery()
                                Else
                                    ' For multi-store orders the same rescaling is applied to
                                    ' every store row of the line in SQL. A default pack of 0 sets
                                    ' each store price to 0.
                                    oCommand.CommandText = "UPDATE tblOrderLinesAndCustomers SET " & _
                                    " Price = " & IIf(iDefaultPackRecipeIdentifier > 0, "CAST(((Price * " & iPackOrderLine.ToString & ")/" & iDefaultPackRecipeIdentifier.ToString & ") AS float)", "0") & " " & _
                                    "WHERE LineId = " & row("LineId").ToString()
                                    oCommand.ExecuteNonQuery()
                                    ' The line price then becomes the box-weighted average of the
                                    ' store prices. For example, 2 boxes at 0.40 and 3 boxes at
                                    ' 0.50 give (0.80 + 1.50) / 5 = 0.46.
                                    oCommand.CommandText = "SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & row("LineId").ToString
                                    Dim iTotalBox As Integer
                                    Try
                                        iTotalBox = oCommand.ExecuteScalar
                                    Catch ex As Exception
                                        iTotalBox = 0
                                    End Try
                                    ' With no store rows the SUM is NULL, CDbl then throws, and
                                    ' the amount falls back to 0.
                                    oCommand.CommandText = "SELECT SUM(ISNULL(Boxes,0) * Price) FROM tblOrderLinesAndCustomers WHERE LineId = " & row("LineId").ToString
                                    Dim fOverallAmount As Single
                                    Try
                                        fOverallAmount = CDbl(oCommand.ExecuteScalar)
                                    Catch ex As Exception
                                        fOverallAmount = 0
                                    End Try
                                    ' A line with no boxes gets price 0 rather than a division by
                                    ' zero.
                                    If iTotalBox > 0 Then
                                        fOverallAmount = fOverallAmount / iTotalBox
                                    Else
                                        fOverallAmount = 0
                                    End If
                                    oCommand.CommandText = "UPDATE tblOrderLines SET " & _
                                    " Price = " & fOverallAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & _
                                    "WHERE LineId = " & row("LineId").ToString()
                                    oCommand.ExecuteNonQuery()
                                End If
                            End If
                            ' The old value comes from the row read before any update, and the new
                            ' value comes from the identifier. The recipe is padded to five
                            ' digits, so 42 becomes "00042".
                            Me.InsertOrderChange(row("OrderId"), UserFullName, "Product", DataManagerProducts.ProductCodes(row("ProductId")) & "-" & Format(row("RecipeId"), "#00000"), DataManagerProducts.ProductCodes(drCustomerRecipeIdentifier("ProductId")) & "-" & Format(drCustomerRecipeIdentifier("RecipeId"), "#00000"), "N/A", row("LineId"), oCommand)
                        Else
                            'No UPC was found.  Therefore, no changes.
                        End If
                    End If
                Next
            Next
            ' Commits only after every order is processed, so a later failure also rolls back
            ' earlier orders.
            oTransaction.Commit()
        Catch ex As Exception
            oTransaction.Rollback()
            Throw ex
        Finally
            ' The connection is closed on both success and failure.
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Sub


#End Region

#Region "Release Orders"

    ''' <summary>
    ''' Sets the Released flag of each listed order and logs the old and new value. Ids that match
    ''' no order do not stop the batch: the found orders are still updated and committed, and the
    ''' returned text reports the missing ones. The method returns an empty string when every order
    ''' is found.
    ''' </summary>
    Public Function UpdateReleasedOrders(ByVal Orders As List(Of Integer), ByVal UserFullName As String, ByVal Released As Integer) As String
        Dim bFirstRelease As Boolean = True
        Dim oConnection As New SqlConnection(Me.DBConnectionString)
        Dim oCommand As New SqlCommand
        Dim oTransaction As SqlTransaction
        Dim strSQL As String
        Dim dt As DataTable
        Dim NotFoundOrders As New List(Of Integer)
        Dim strError As String = ""
        Dim iOldReleased As Integer = 0
        oConnection.Open()
        oTransaction = oConnection.BeginTransaction()
        oCommand.Connection = oConnection
        oCommand.Transaction = oTransaction
        Try
            For Each ArOrderId As Integer In Orders
                strSQL = "SELECT OrderId, Released FROM tblOrders " & _
                " WHERE tblOrders.OrderId = " & ArOrderId.ToString()
                dt = Me.GetDataTable(strSQL, oCommand)
                If dt.Rows.Count > 0 Then
                    ' iOldReleased is reset after each order, so one order's old flag never
                    ' carries into the next order's audit row.
                    If dt.Rows(0)("Released") = True Then
                        iOldReleased = 1
                    End If
                    strSQL = "UPDATE tblOrders SET " & _
                    " Released = " & Me.FormatSQLString(Released.ToString) & _
                    " WHERE OrderId = " & ArOrderId.ToString()
                    oCommand.CommandText = strSQL.Trim
                    oCommand.ExecuteNonQuery()
                    ' The string "-1" converts to the LineId -1, which InsertOrderChange stores as
                    ' NULL because the change is order-level. The flag values are logged as 0 or
                    ' 1.
                    Me.InsertOrderChange(ArOrderId, UserFullName, "Released", iOldReleased, Released, "N/A", "-1", oCommand)
                    iOldReleased = 0
                Else
                    NotFoundOrders.Add(ArOrderId)
                End If
            Next
            ' The missing ids themselves are not returned, only a general message.
            If NotFoundOrders.Count > 0 Then
                strError = "Error: Some Orders were not found."
            End If
            oTransaction.Commit()
        Catch ex As Exception
            strError = "There was an error releasing orders."
            oTransaction.Rollback()
            Throw ex
        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
        Return strError
    End Function

#End Region

#Region "Customer recipe identifiers"

    ''' <summary>
    ''' The customer-level identifier wins over the group-level one. Only top-level identifiers are
    ''' searched (no parent), because child rows describe combo components. Trailing spaces are
    ''' ignored on both sides of the UPC comparison. When several rows match, TOP 1 without ORDER BY
    ''' returns whichever row the server reads first.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierByUPC(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal UPC As String, ByVal Command As SqlCommand) As DataRow
        Dim strSQL As String
        Dim dt As DataTable = Nothing
        If CustomerId <> -1 Then
            ' ProductId is added from qryAllProducts so callers can log the product code next to
            ' the recipe.
            strSQL = "SELECT TOP 1 tblCustomerRecipeIdentifiers.*, (SELECT ProductTypeId FROM qryAllProducts WHERE Code = tblCustomerRecipeIdentifiers.RecipeId) AS ProductId " & _
                         " FROM tblCustomerRecipeIdentifiers WHERE CustomerId = " & CustomerId.ToString() & " AND RTRIM(UPC) = " & FormatSQLString(UPC.Trim()) & " AND ParentCustomerRecipeIdentifierId IS NULL "
            dt = Me.GetDataTable(strSQL, Command)
        End If
        ' dt is Nothing when the customer id is -1. That case, and a customer with no match, both
        ' fall back to the group search.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            strSQL = "SELECT TOP 1 tblCustomerRecipeIdentifiers.*, (SELECT ProductTypeId FROM qryAllProducts WHERE Code = tblCustomerRecipeIdentifiers.RecipeId) AS ProductId " & _
                          " FROM tblCustomerRecipeIdentifiers WHERE CustomerGroupId = " & CustomerGroupId.ToString() & " AND RTRIM(UPC) = " & FormatSQLString(UPC.Trim()) & " AND ParentCustomerRecipeIdentifierId IS NULL "
            dt = Me.GetDataTable(strSQL, Command)
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the child identifiers of one identifier. The combo branch uses their RecipeId, UPC
    ''' and RetailPrice per component. The table is empty when the identifier has no children.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierDetail(ByVal CustomerRecipeIdentifierId As Integer, ByVal Command As SqlCommand) As DataTable
        Dim strSQL = "SELECT tblCustomerRecipeIdentifiers.*, (SELECT ProductTypeId FROM qryAllProducts WHERE Code = tblCustomerRecipeIdentifiers.RecipeId) AS ProductId " & _
        " FROM tblCustomerRecipeIdentifiers WHERE ParentCustomerRecipeIdentifierId = " & CustomerRecipeIdentifierId.ToString()
        Return Me.GetDataTable(strSQL, Command)
    End Function

#End Region

#Region "Orders and Changes"

    ''' <summary>
    ''' Writes one audit row stamped with the server's GETDATE. It runs on the caller's command, so
    ''' the row joins the caller's transaction and replaces whatever CommandText the command held. A
    ''' LineId of -1 is stored as NULL.
    ''' </summary>
    Public Sub InsertOrderChange(ByVal OrderId As Integer, ByVal ChangedBy As String, ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal ProductId As String, ByVal LineId As Integer, ByRef Command As SqlCommand)
        Command.CommandText = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product,LineId, LogDate) VALUES (" & _
                OrderId.ToString() & "," & FormatSQLString(ChangedBy) & "," & FormatSQLString(FieldName) & "," & FormatSQLString(OldValue) & "," & FormatSQLString(NewValue) & "," & FormatSQLString(ProductId) & "," & IIf(LineId <> -1, FormatSQLString(LineId), "NULL") & "," & _
                "GETDATE())"
        Command.ExecuteNonQuery()
    End Sub

#End Region

#Region "Weekly sales"


    ''' <summary>
    ''' An empty PeriodIds updates no order. All work uses the
    ''' caller's command and transaction.
    ''' </summary>
    Public Sub UpdateWeeklySaleOrders(ByVal CustomerGroupId As Integer, ByVal PeriodIds As List(Of Integer), ByVal Source As Integer, ByRef Command As SqlCommand)
        ' For each weekly sale order of the group in the given periods, it decides whether the
        ' forecast comes from consensus or from the latest projections. It then fetches the
        ' forecast units per slot, gives each line its share as boxes, and records the source on
        ' the order row.
        Dim oDMVendorManagement As New DataManagerVendorManagement(Me.DBConnectionString)
        Dim strSQL As String
        Dim strPeriodIds As String = Nothing
        If PeriodIds.Count = 0 Then Return
        ' For example, periods {3, 7} become "3,7," and the trailing comma is then removed.
        For Each PeriodId As Integer In PeriodIds
            strPeriodIds &= PeriodId.ToString & ","
        Next
        If strPeriodIds.Length > 0 Then
            strPeriodIds = strPeriodIds.Remove(strPeriodIds.Length - 1, 1)
        End If
        ' Consensus and LastWeekForecasted are placeholder columns, filled per order inside the
        ' loop below.
        strSQL = " SELECT tblForecastWeeklySaleOrders.*, 0 AS Consensus, NULL AS LastWeekForecasted FROM tblForecastWeeklySaleOrders WHERE CustomerGroupId = " & CustomerGroupId.ToString() & " AND CustomerGroupCalendarPeriodId IN(" & strPeriodIds & ")"
        Dim dtOrders As DataTable = GetDataTable(strSQL, Command)
        For Each rowOrder As DataRow In dtOrders.Rows
            ' Finds stores whose latest projection week for the period has no consensus row (the
            ' LEFT JOIN with StoreId IS NULL). Any such store means the order cannot come from
            ' consensus.
            strSQL = " SELECT DISTINCT tblCustomerGroupStoreWeeklySalesProjections.StoreId, " & _
            " LastWeekForecasted = (SELECT MAX(WeekForecasted) FROM tblCustomerGroupStoreWeeklySalesProjections AS Projections WHERE Projections.StoreId = tblCustomerGroupStoreWeeklySalesProjections.StoreId AND " & _
            " Projections.PeriodId = tblCustomerGroupStoreWeeklySalesProjections.PeriodId) " & _
            " FROM tblCustomerGroupStoreWeeklySalesProjections LEFT OUTER JOIN tblCustomerGroupStoreWeeklySalesConsensus ON " & _
            " tblCustomerGroupStoreWeeklySalesProjections.PeriodId = tblCustomerGroupStoreWeeklySalesConsensus.PeriodId AND " & _
            " tblCustomerGroupStoreWeeklySalesProjections.StoreId = tblCustomerGroupStoreWeeklySalesConsensus.StoreId " & _
            " WHERE tblCustomerGroupStoreWeeklySalesProjections.PeriodId = " & rowOrder("CustomerGroupCalendarPeriodId").ToString() & " AND tblCustomerGroupStoreWeeklySalesProjections.WeekForeCasted = ( SELECT MAX(WeekForecasted) FROM tblCustomerGroupStoreWeeklySalesProjections AS Projections_1 WHERE Projections_1.StoreId = tblCustomerGroupStoreWeeklySalesProjections.StoreId AND " & _
            " Projections_1.PeriodId = tblCustomerGroupStoreWeeklySalesProjections.PeriodId) " & _
            " AND tblCustomerGroupStoreWeeklySalesProjections.CustomerGroupId = " & CustomerGroupId.ToString() & _
            " AND tblCustomerGroupStoreWeeklySalesConsensus.StoreId IS NULL "
            Dim dtWeekForecasted As DataTable
            Dim drWeekForecasted As DataRow
            ' With no rows, Rows(0) throws and the order is treated as consensus. Otherwise the
            ' first row's LastWeekForecasted is used.
            Try
                drWeekForecasted = GetDataTable(strSQL, Command).Rows(0)
            Catch ex As Exception
                drWeekForecasted = Nothing
            End Try
            If drWeekForecasted Is Nothing Then
                rowOrder("Consensus") = 1
                rowOrder("LastWeekForecasted") = DBNull.Value
            Else
                rowOrder("Consensus") = 0
                rowOrder("LastWeekForecasted") = drWeekForecasted("LastWeekForecasted")
            End If
            ' AcceptChanges only clears the row's change state in memory. Nothing is written to
            ' the database here.
            rowOrder.AcceptChanges()
            ' A consensus order with Source 0 passes -1 as the week. Every other case passes
            ' LastWeekForecasted, which is DBNull for a consensus order.
            If CBool(rowOrder("Consensus")) And Source = 0 Then
                dtWeekForecasted = oDMVendorManagement.GetForecastUnits(CustomerGroupId, rowOrder("CustomerGroupCalendarPeriodId"), rowOrder("Consensus"), Command, -1)
            Else
                dtWeekForecasted = oDMVendorManagement.GetForecastUnits(CustomerGroupId, rowOrder("CustomerGroupCalendarPeriodId"), rowOrder("Consensus"), Command, rowOrder("LastWeekForecasted"))
            End If
            ' The slot shares are read once per order before any Boxes update, so writing Boxes
            ' below does not shift the shares of the remaining lines.
            Dim dtLines As DataTable = Me.GetWeeklySaleOrderLinesSlotsDistribution(rowOrder("OrderId"), Command)
            For Each rowLine As DataRow In dtLines.Rows
                Dim iSlotUnits As Integer
                Try
                    ' A slot with no forecast rows gives a null SUM that fails the conversion, and
                    ' the slot then counts as 0 units.
                    iSlotUnits = dtWeekForecasted.Compute("SUM(Units)", "Slot = '" & rowLine("Slot").ToString & "'")
                Catch ex As Exception
                    iSlotUnits = 0
                End Try
                ' This is the line's share of its slot. For example, 30 of 120 is 25%, and a slot
                ' forecast of 400 units then gives 100 bunches. With Pack 10 that becomes 10
                ' boxes. Assigning to Integer rounds to the nearest whole number, with halves
                ' going to the even one.
                ' A slot with no units gives a share of 0 rather than dividing by zero.
                Dim fSlotPercentage As Single = 0
                If rowLine("TotalSlotUnits") <> 0 Then
                    fSlotPercentage = rowLine("Bunches") * 100 / rowLine("TotalSlotUnits")
                End If
                Dim iWeekForecastedBunches As Integer = iSlotUnits * (fSlotPercentage / 100)
                ' A line with Pack 0 or less gets 0 boxes instead of a division by zero.
                If rowLine("Pack") > 0 Then
                    iWeekForecastedBunches = iWeekForecastedBunches / rowLine("Pack")
                Else
                    iWeekForecastedBunches = 0
                End If
                Command.CommandText = " UPDATE tblOrderLines SET " & _
                " Boxes = " & iWeekForecastedBunches.ToString & " " & _
                "WHERE LineId = " & rowLine("LineId").ToString
                Command.ExecuteNonQuery()
            Next
            ' Stores which projection week fed the order and whether it came from consensus (1) or
            ' from projections (0).
            Command.CommandText = "UPDATE tblForecastWeeklySaleOrders SET " & _
            " FromSequenceNumber =  " & Me.FormatSQLString(rowOrder("LastWeekForecasted")) & "," & _
            "IsFromConsensus = " & rowOrder("Consensus").ToString & " " & _
            "WHERE ForecastWeeklySaleOrderId = " & rowOrder("ForecastWeeklySaleOrderId").ToString
            Command.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Runs as one batch on the caller's command. It copies the order's lines into a temp table,
    ''' where Bunches becomes bunches per box × boxes, and adds each line's slot total. For example,
    ''' lines of 5×4 and 10×1 in the same slot both get TotalSlotUnits 30. A NULL Slot never equals
    ''' another slot, so such a line gets a total of 0.
    ''' </summary>
    Public Function GetWeeklySaleOrderLinesSlotsDistribution(ByVal OrderId As Integer, ByVal Command As SqlCommand) As DataTable
        Dim strSQL As String = " SELECT OrderId, LineId, Slot, RecipeId, Pack, Boxes, (Bunches * Boxes) AS Bunches, 0 AS TotalSlotUnits " & _
                               " INTO #Lines " & _
                                " FROM tblOrderLines WHERE OrderId = " & OrderId.ToString
        strSQL &= " UPDATE #Lines SET " & _
        " TotalSlotUnits = ISNULL((SELECT SUM(Bunches * Boxes) FROM tblOrderLines WHERE tblOrderLines.OrderId = #Lines.OrderId AND " & _
        " tblOrderLines.Slot = #Lines.Slot), 0)"
        strSQL &= " SELECT * FROM #Lines "
        ' The temp table is dropped in the same batch. Without this, the next call on the same
        ' connection would fail at SELECT INTO because #Lines would already exist.
        strSQL &= " DROP TABLE #Lines "
        Return GetDataTable(strSQL, Command)
    End Function

#End Region

#Region "Orders Comparison"

    ''' <summary>
    ''' Both bounds use the invariant yyyyMMdd form, so the filter does not depend on the culture of
    ''' either machine. It covers the given day from 00:00 through 23:59, with results ordered by
    ''' line id.
    ''' </summary>
    Public Function GetStoreOrderLines(ByVal StoreId As Integer, ByVal DueDate As Date) As DataTable
        Dim strSQL As String = "  SELECT * FROM qryStoreOrderLines "
        strSQL &= " WHERE StoreId = " & StoreId.ToString & " AND (DueDate >='" & DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND DueDate <='" & DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
        strSQL &= " ORDER BY LineId ASC "
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Sets the store order's allocation flag and then each line's boxes for that store. No
    ''' transaction is opened, so each UPDATE stands alone, and a failure partway leaves the earlier
    ''' rows changed.
    ''' </summary>
    Public Sub UpdateStoreOrderLines(ByVal StoreOrderId As Integer, ByVal IsAllocated As Boolean, ByVal dtStoreOrderLines As DataTable)
        Dim oConnection As New SqlConnection(Me.DBConnectionString)
        Dim oCommand As New SqlCommand
        oConnection.Open()
        oCommand.Connection = oConnection
        Try
            ' In VB, CInt(True) is -1, so Math.Abs stores 1 for True and 0 for False.
            oCommand.CommandText = "UPDATE tblStoreOrders SET " & _
            "IsAllocated = " & Math.Abs(CInt(IsAllocated)).ToString & " " & _
            "WHERE StoreOrderId = " & StoreOrderId.ToString
            oCommand.ExecuteNonQuery()
            For Each rowLine As DataRow In dtStoreOrderLines.Rows
                ' The same command is reused for every row, so the previous row's parameters must
                ' be cleared before the same names are added again.
                oCommand.Parameters.Clear()
                oCommand.CommandText = "UPDATE tblOrderLinesAndCustomers SET " & _
                " Boxes = @Boxes " & _
                "WHERE LineId = @LineId AND CustomerId = @CustomerId"
                oCommand.Parameters.AddWithValue("@Boxes", rowLine("Boxes"))
                oCommand.Parameters.AddWithValue("@LineId", rowLine("LineId"))
                ' The table's StoreId column fills the CustomerId key, so each store is matched as
                ' a customer of the line.
                oCommand.Parameters.AddWithValue("@CustomerId", rowLine("StoreId"))
                oCommand.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            oConnection.Close()
            oCommand.Dispose()
        End Try
    End Sub

#End Region

End Class
