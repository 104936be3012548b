' Closes and reopens weekly sales-consensus approval rows, and swaps the product on a sale order
' line. A row is found by store, year, period and week. Closing stamps the server date and a user
' name, and reopening clears both. The batch methods run every update inside one transaction,
' while the single-row methods send one statement on their own connection. The substitution method
' uses the caller's command when one is passed and creates its own otherwise. It saves recipes or
' a combo through DBManagerProducts, rewrites the tblOrderLines row, then logs a modification
' report item. It commits only when the command is its own.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities


Partial Public Class DBManagerSales

    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Consensus"

    ''' <summary>
    ''' StoreIds, Periods and Weeks are parallel lists read by position i, and Year applies to every
    ''' entry. For example, StoreIds {5,7}, Periods {3,3} and Weeks {1,2} send two updates, keyed
    ''' (5,Year,3,1) and (7,Year,3,2). Periods and Weeks need at least as many entries as StoreIds,
    ''' or indexing throws and the whole batch rolls back.
    ''' </summary>
    Public Sub CloseAllConsensus(StoreIds As List(Of Integer), Year As Integer, Periods As List(Of Integer), Weeks As List(Of Integer), ClosedBy As String)
        Dim lobjConn As New SqlConnection(ConnString)
        Dim lobjTrans As SqlTransaction
        Dim lobjCommand As New SqlCommand
        Dim lintStoreId As Integer

        Dim lintPeriod As Integer
        Dim lintPeriodWeek As Integer
        Dim i As Integer = 0

        ' The connection is opened before the Try block, so an open failure goes straight to the
        ' caller without reaching the Catch or Finally blocks.
        lobjConn.Open()
        lobjCommand.Connection = lobjConn

        Try
            lobjTrans = lobjConn.BeginTransaction()
            lobjCommand.CommandType = CommandType.Text
            lobjCommand.Transaction = lobjTrans

            For Each lintStoreId In StoreIds

                ' The counter i pairs each store with the period and week at the same position.
                ' The ToString/CInt round trip gives back the same integer.
                lintPeriod = CInt(Periods(i).ToString())
                lintPeriodWeek = CInt(Weeks(i).ToString())
                ' DateClosed comes from the database server's clock through GetDate(). A key with
                ' no matching row updates nothing, and the affected-row count is not checked.
                lobjCommand.CommandText = " UPDATE tblCustomerGroupWeeklySalesConsensusApprovals SET " +
                                  " DateClosed = GetDate(), ClosedBy = " + FormatSQLString(ClosedBy) +
                                  " WHERE StoreId = " + FormatSQLString(lintStoreId) +
                                  " AND Year = " + FormatSQLString(Year) +
                                  " AND Period = " + FormatSQLString(lintPeriod) +
                                  " AND PeriodWeek = " + FormatSQLString(lintPeriodWeek)

                lobjCommand.ExecuteNonQuery()
                i += 1
            Next
            ' Commit runs only after every store is processed, so either all rows change or none
            ' do. An empty StoreIds list commits an empty transaction.
            lobjTrans.Commit()
        Catch ex As Exception
            ' Rolling back undoes the updates already sent for earlier stores in this call, then
            ' the error is rethrown.
            lobjTrans.Rollback()
            Throw ex
        Finally
            lobjCommand.Dispose()
            lobjTrans.Dispose()
            lobjConn.Close()
            lobjConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The reverse of CloseAllConsensus: it sets DateClosed and ClosedBy back to NULL. It uses the
    ''' same parallel-list pairing and the same all-or-nothing transaction.
    ''' </summary>
    Public Sub OpenAllConsensus(StoreIds As List(Of Integer), Year As Integer, Periods As List(Of Integer), Weeks As List(Of Integer))
        Dim lobjConn As New SqlConnection(ConnString)
        Dim lobjTrans As SqlTransaction
        Dim lobjCommand As New SqlCommand
        Dim lintStoreId As Integer

        Dim lintPeriod As Integer
        Dim lintPeriodWeek As Integer
        Dim i As Integer = 0

        lobjConn.Open()
        lobjCommand.Connection = lobjConn

        Try
            lobjTrans = lobjConn.BeginTransaction()
            lobjCommand.CommandType = CommandType.Text
            lobjCommand.Transaction = lobjTrans

            For Each lintStoreId In StoreIds

                lintPeriod = CInt(Periods(i).ToString())
                lintPeriodWeek = CInt(Weeks(i).ToString())
                lobjCommand.CommandText = " UPDATE tblCustomerGroupWeeklySalesConsensusApprovals SET " &
                                                      " DateClosed = NULL, ClosedBy = NULL " &
                                                     " WHERE StoreId = " + FormatSQLString(lintStoreId) +
                                                   " AND Year = " + FormatSQLString(Year) +
                                                   " AND Period = " + FormatSQLString(lintPeriod) +
                                                   " AND PeriodWeek = " + FormatSQLString(lintPeriodWeek)
                lobjCommand.ExecuteNonQuery()

                i += 1
            Next

            lobjTrans.Commit()
        Catch ex As Exception
            lobjTrans.Rollback()
            Throw ex
        Finally
            lobjCommand.Dispose()
            lobjTrans.Dispose()
            lobjConn.Close()
            lobjConn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Closes one consensus row without an explicit transaction. A single UPDATE statement is
    ''' atomic on its own.
    ''' </summary>
    Public Sub CloseConsensus(StoreId As Integer, Year As Integer, Period As Integer, PeriodWeek As Integer, ClosedBy As String)
        Dim lobjConn As New SqlConnection(ConnString)
        Dim lobjCommand As New SqlCommand

        lobjConn.Open()
        lobjCommand.Connection = lobjConn

        Try
            lobjCommand.CommandText = " UPDATE tblCustomerGroupWeeklySalesConsensusApprovals SET " +
                                      " DateClosed = GetDate(), ClosedBy = " + FormatSQLString(ClosedBy) +
                                      " WHERE StoreId = " + FormatSQLString(StoreId) +
                                      " AND Year = " + FormatSQLString(Year) +
                                      " AND Period = " + FormatSQLString(Period) +
                                      " AND PeriodWeek = " + FormatSQLString(PeriodWeek)

            lobjCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            lobjConn.Close()
            lobjCommand.Dispose()
            lobjConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reopens one consensus row by clearing its close date and user, using one UPDATE on a
    ''' connection of its own.
    ''' </summary>
    Public Sub OpenConsensus(StoreId As Integer, Year As Integer, Period As Integer, PeriodWeek As Integer)
        Dim lobjConn As New SqlConnection(ConnString)
        Dim lobjCommand As New SqlCommand

        lobjConn.Open()
        lobjCommand.Connection = lobjConn

        Try
            lobjCommand.CommandText = " UPDATE tblCustomerGroupWeeklySalesConsensusApprovals SET " &
                                                  " DateClosed = NULL, ClosedBy = NULL " &
                                                 " WHERE StoreId = " + FormatSQLString(StoreId) +
                                               " AND Year = " + FormatSQLString(Year) +
                                               " AND Period = " + FormatSQLString(Period) +
                                               " AND PeriodWeek = " + FormatSQLString(PeriodWeek)

            lobjCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            lobjConn.Close()
            lobjCommand.Dispose()
            lobjConn.Dispose()
        End Try
    End Sub

#End Region

#Region "Sales Override"
    ''' <summary>
    ''' Returns the product saved by SaveProductCombo or SaveSingleRecipeProduct, or the modified
    ''' input when there is no sale order line. A negative SaleOrderLineId forces SaleOrderLine to
    ''' Nothing. The non-combo path reads SaleOrderLine directly, so it needs a non-negative id or a
    ''' loaded line.
    ''' </summary>
    Public Function SubstituteSaleOrderLineProduct(SaleOrderLineId As Integer,
                                                   Product As JalriNo.Products.BusinessEntities.Product,
                                                   Optional SaleOrderLine As JalriNo.BusinessEntities.SaleOrderLine = Nothing,
                                                   Optional Command As SqlCommand = Nothing) As JalriNo.Products.BusinessEntities.Product

        Dim lobjProductSystemDataAccess As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim lobjDBSettings As New JalriNo.DataAccess.DBManagerSettings(connectionString)
        Dim lisrSaleOrderLineIdList As List(Of Integer)
        Dim lboolIsLocalCommand As Boolean

#Region "Validates the command"

        ' Ownership rule: when no command is passed, a new command and connection are created and
        ' flagged local. Only local objects are committed, rolled back and disposed in this
        ' method. A caller's command leaves transaction control to the caller.
        If Command Is Nothing Then
            Command = New SqlCommand
            Command.Connection = New SqlConnection(ConnString)
            lboolIsLocalCommand = True
        Else
            lboolIsLocalCommand = False
        End If

        If Command.Connection.State <> ConnectionState.Open Then
            Command.Connection.Open()
        End If

        ' A transaction is started on the command's connection when none is attached, so the
        ' recipe saves, order line updates and report insert below all share it.
        If Command.Transaction Is Nothing Then
            Command.Transaction = Command.Connection.BeginTransaction()
        End If

#End Region

        Try
#Region "Gets the saleorderline"

        lisrSaleOrderLineIdList = New List(Of Integer)

        ' The line is loaded only when the caller did not pass it. The first element of the
        ' GetSaleOrderLines result is used.
        If SaleOrderLineId >= 0 Then
            lisrSaleOrderLineIdList.Add(SaleOrderLineId)
            If SaleOrderLine Is Nothing Then SaleOrderLine = GetSaleOrderLines(lisrSaleOrderLineIdList)(0)
        Else
            SaleOrderLine = Nothing
        End If

#End Region

#Region "Create Recipes"

        ' Collects at most one report item here. It is saved through the same command, so it
        ' commits or rolls back with the substitution.
        Dim ModificationReport As New List(Of ModificationReportItem)
        Dim modrow As ModificationReportItem
            'Product is a recipe is not top level recipe (product is equal to recipe)
            If Product.IsCombo Then
                'updates the recipe

                If Product.LifeCycle = ProductLifeCycle.PrePackOrder Then
                    'ASSigns to insert
                    Product.Id = -1
                End If
                ' The combo becomes an order-use product. Its parent is chosen in this order: the
                ' line's original recipe when that is not -1, otherwise the line's current
                ' product, otherwise the combo itself. For example, OriginalRecipeId 40 gives
                ' ParentId 40. OriginalRecipeId -1 with a line product Id of 12 gives ParentId 12.
                Product.LifeCycle = ProductLifeCycle.OrderUse
                If Not SaleOrderLine Is Nothing Then
                    If SaleOrderLine.OriginalRecipeId <> -1 Then
                        Product.ParentId = SaleOrderLine.OriginalRecipeId
                        Product.ParentIsCombo = SaleOrderLine.OriginalRecipeIsCombo
                    Else
                        Product.ParentId = SaleOrderLine.Product.Id
                        Product.ParentIsCombo = SaleOrderLine.Product.IsCombo
                    End If
                Else
                    Product.ParentId = Product.Id
                    Product.ParentIsCombo = Product.IsCombo
                End If

                ' Each component recipe is saved before the combo. A component with no flower
                ' components is reloaded with GetRecipe and tagged PrePackOrder, which sends it
                ' down the insert branch. The saved recipe replaces the component's reference, so
                ' ids from the insert or update reach SaveProductCombo.
                For Each lobjRecipeComponent As ThinRecipeComponent In Product.RecipeComponents

                    If lobjRecipeComponent.Recipe.FlowerRecipe.FlowerComponents.Count = 0 Then
                        lobjRecipeComponent.Recipe = lobjProductSystemDataAccess.GetRecipe(lobjRecipeComponent.Recipe.Id, False)
                        lobjRecipeComponent.Recipe.LifeCycle = ProductLifeCycle.PrePackOrder
                        lobjRecipeComponent.Recipe.ParentId = lobjRecipeComponent.Recipe.Id
                        lobjRecipeComponent.Recipe.ParentIsCombo = False
                    End If
                    If lobjRecipeComponent.Recipe.LifeCycle = ProductLifeCycle.PrePackOrder Then
                        lobjRecipeComponent.Recipe.LifeCycle = ProductLifeCycle.OrderUse
                        ' ParentId is set before InsertRecipe, so the parent recorded is the Id
                        ' the recipe had when it was read.
                        lobjRecipeComponent.Recipe.ParentId = lobjRecipeComponent.Recipe.Id
                        lobjRecipeComponent.Recipe.ParentIsCombo = False
                        lobjRecipeComponent.Recipe = lobjProductSystemDataAccess.InsertRecipe(lobjRecipeComponent.Recipe, Command)
                    Else
                        lobjRecipeComponent.Recipe = lobjProductSystemDataAccess.UpdateRecipe(lobjRecipeComponent.Recipe, Command)
                    End If
                Next

            Else
                ' Non-combo products use only the first recipe component. Its parent comes from
                ' the sale order line by the same original-recipe-or-current-product rule as the
                ' combo branch.
                If Product.RecipeComponents(0).Recipe.LifeCycle = ProductLifeCycle.PrePackOrder Then
                    'Assigns to Insert
                    Product.RecipeComponents(0).Recipe.Id = -1
                End If

                Product.RecipeComponents(0).Recipe.LifeCycle = ProductLifeCycle.OrderUse

                If SaleOrderLine.OriginalRecipeId <> -1 Then
                    Product.RecipeComponents(0).Recipe.ParentId = SaleOrderLine.OriginalRecipeId
                    Product.RecipeComponents(0).Recipe.ParentIsCombo = SaleOrderLine.OriginalRecipeIsCombo
                Else
                    Product.RecipeComponents(0).Recipe.ParentId = SaleOrderLine.Product.Id
                    Product.RecipeComponents(0).Recipe.ParentIsCombo = SaleOrderLine.Product.IsCombo
                End If

            End If

            ' tblOrderLines is rewritten and the report is logged only when a sale order line
            ' exists. Without one, only the recipe work above is persisted.
            If Not SaleOrderLine Is Nothing Then

                If Product.IsCombo Then
                    'Updates sale order line product (Combo)
                    Product = lobjProductSystemDataAccess.SaveProductCombo(Product, Command)

                    ' When SaveProductCombo returns Nothing, both order line updates are skipped
                    ' and Nothing is returned.
                    If Not Product Is Nothing Then
                        ' Stems is the sum, over the combo's components, of Quantity times the
                        ' stems of each component's flower recipe. Roses is the same sum limited
                        ' to flower recipes with TypeId 15. Pack is the total quantity. ISNULL
                        ' turns a combo with no rows into 0. For example, 2 of a 10-stem recipe
                        ' plus 1 of a 6-stem recipe gives Stems 26 and Pack 3.
                        Command.CommandText = "UPDATE tblOrderLines SET " +
                                                "ProductId = " + Product.ProductType.Id.ToString +
                                                ", RecipeId = " + Product.Id.ToString +
                                                ", IsCombo = 1" +
                                                ", OriginalRecipeId = " + Product.ParentId.ToString() +
                                                ", OriginalRecipeIsCombo = " + FormatSQLString(Product.ParentIsCombo) +
                                                ", Stems = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) " +
                                                " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN " +
                                                " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " +
                                                " WHERE ComboId = " + Product.Id.ToString() + "),0) " +
                                                ", Roses = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) " +
                                                " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN " +
                                                " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " +
                                                " WHERE ComboId = " + Product.Id.ToString() + " AND tblFlowerRecipes.TypeId = 15), 0) " +
                                                ", Pack = ISNULL((SELECT SUM(tblComboRecipes.Quantity) " +
                                                " FROM tblComboRecipes WHERE ComboId = " + Product.Id.ToString() + "),0) " +
                                                " WHERE LineId = " + SaleOrderLineId.ToString()

                        Command.ExecuteNonQuery()
                        Dim lstrPullDate As String
                        Dim lstrUPC As String
                        Dim lstrRetailPrice As String
                        Dim lstrProduct As String

                        Dim j As Integer = 0
                        ' Builds four "¦"-delimited strings with one segment per recipe component.
                        ' ArrayList.Repeat supplies Count copies of the separator. Values come
                        ' from the line's UPCProducts by position, and missing positions leave
                        ' empty segments. For example, 3 components and UPC numbers A and B give
                        ' "A¦B¦¦". In Visual Basic, & with a Nothing string yields the other
                        ' operand, so the undeclared-value strings start out empty.
                        For Each lstrSeparator As String In ArrayList.Repeat("¦", Product.RecipeComponents.Count)

                            If SaleOrderLine.UPCProducts IsNot Nothing AndAlso j < SaleOrderLine.UPCProducts.Count Then
                                lstrUPC = lstrUPC & SaleOrderLine.UPCProducts(j).UPCLabel.Number.Trim
                                lstrPullDate = lstrPullDate & SaleOrderLine.UPCProducts(j).UPCLabel.PullDate.Trim
                                lstrRetailPrice = lstrRetailPrice & SaleOrderLine.UPCProducts(j).UPCLabel.RetailPrice.Trim
                                lstrProduct = lstrProduct & SaleOrderLine.UPCProducts(j).Product.Name.Trim
                            End If

                            lstrUPC = lstrUPC & lstrSeparator
                            lstrPullDate = lstrPullDate & lstrSeparator
                            lstrRetailPrice = lstrRetailPrice & lstrSeparator
                            lstrProduct = lstrProduct & lstrSeparator

                            j = j + 1
                        Next


                        ' A second update stores the delimited UPC, pull date, retail price and
                        ' name strings on the same order line.
                        Command.CommandText = "UPDATE tblOrderLines SET " +
                        " UPC = " + FormatSQLString(lstrUPC) +
                        ", PullDate = " + FormatSQLString(lstrPullDate) +
                        ", RetailPrice = " + FormatSQLString(lstrRetailPrice) +
                        ", UPCName = " + FormatSQLString(lstrProduct) +
                        " WHERE LineId = " + SaleOrderLineId.ToString()

                        Command.ExecuteNonQuery()

                    End If

                Else
                    'Updates sale order line Product (Recipe)
                    Product = lobjProductSystemDataAccess.SaveSingleRecipeProduct(Product, Command)

                    ' The order line is updated only when a first component recipe exists.
                    ' ProductId, RecipeId and the stem counts come from that recipe.
                    ' OriginalRecipeId and OriginalRecipeIsCombo come from the product's own
                    ' ParentId and ParentIsCombo, not from the component values set above.
                    If Product.RecipeComponents.Count > 0 AndAlso Not Product.RecipeComponents(0).Recipe Is Nothing Then

                        Command.CommandText = "UPDATE tblOrderLines SET ProductId = " + Product.RecipeComponents(0).Recipe.ProductType.Id.ToString +
                                            ", RecipeId = " + Product.RecipeComponents(0).Recipe.Id.ToString +
                                            ", IsCombo = 0" +
                                            ", OriginalRecipeId = " + Product.ParentId.ToString() +
                                            ", OriginalRecipeIsCombo = " + FormatSQLString(Product.ParentIsCombo) +
                                            ", Stems = ISNULL((SELECT SUM(tblFlowerRecipes.Stems) AS Stems " +
                                            " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " +
                                            " WHERE RecipeId = " + Product.RecipeComponents(0).Recipe.Id.ToString() + "), 0) " +
                                            ", Roses = ISNULL((SELECT SUM(tblFlowerRecipes.Stems) AS Stems" +
                                            " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId" +
                                            " WHERE RecipeId = " + Product.RecipeComponents(0).Recipe.Id.ToString() + " AND tblFlowerRecipes.TypeId = 15), 0) " +
                                            " WHERE LineId = " + SaleOrderLineId.ToString()

                        Command.ExecuteNonQuery()
                    End If
                End If

                ' The report item stores the order id and the line id. The old value is the line's
                ' previous product Id. The new value is the combo Id, or the first component
                ' recipe Id for a single recipe. NewValue stays unset when there is no component
                ' recipe.
                If Not Product Is Nothing Then
                    modrow = New ModificationReportItem()
                    modrow.Id = SaleOrderLine.OrderId

                    modrow.FieldName = "Sale Order Line Product Substituted"
                    modrow.OldValue = "Recipe: " & SaleOrderLine.Product.Id.ToString()
                    modrow.CreatedBy = Product.ModifiedBy

                    If Product.IsCombo Then
                        modrow.NewValue = "Recipe: " & Product.Id.ToString()
                    Else
                        If Product.RecipeComponents.Count > 0 AndAlso Not Product.RecipeComponents(0).Recipe Is Nothing Then
                            modrow.NewValue = "Recipe: " & Product.RecipeComponents(0).Recipe.Id.ToString()
                        End If
                    End If
                    modrow.LineId = SaleOrderLine.Id
                    ModificationReport.Add(modrow)

                    SaveModificationReportItems(ModificationReport, Command)
                End If

            End If

#End Region

            ' Only a command created here is committed. A caller's transaction stays open for the
            ' caller to finish.
            If lboolIsLocalCommand Then
                Command.Transaction.Commit()
            End If

        Catch ex As Exception
            ' Rollback is likewise limited to the local transaction before the error is rethrown.
            ' A caller's transaction must be rolled back by the caller.
            If lboolIsLocalCommand Then
                Command.Transaction.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup only touches objects this method created. A caller's command and connection
            ' are left open for further use.
            If lboolIsLocalCommand Then
                Command.Connection.Close()
                If Not Command.Transaction Is Nothing Then
                    Command.Transaction.Dispose()
                End If
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try


        ' Product may have been replaced by the object the save methods returned, so callers
        ' should use this return value rather than the instance they passed in.
        Return Product

    End Function

    ''' <summary>
    ''' Loads a line with LoadSaleOrderLine, then overwrites Boxes and Price with the StoreBoxes and
    ''' StorePrice columns. The parses use the current culture's number format.
    ''' </summary>
    Private Function LoadThinStoreOrderLine(DataReader As IDataReader) As BusinessEntities.ThinSaleOrderLine
        Dim SaleOrderLine As ThinSaleOrderLine = LoadSaleOrderLine(DataReader)

        SaleOrderLine.Boxes = Integer.Parse(DataReader("StoreBoxes"))
        SaleOrderLine.Price = Double.Parse(DataReader("StorePrice"))

        Return SaleOrderLine
    End Function

#End Region


End Class
