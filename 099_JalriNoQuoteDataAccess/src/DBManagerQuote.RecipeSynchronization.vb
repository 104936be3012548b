' The synchronizing steps that DBManagerQuote.SynchronizeProductQuote calls besides
' SynchronizeProductQuoteHardgoodComponents, written the same way.
Partial Public Class DBManagerQuote

    ''' <summary>
    ''' Matches the quote's flowers with the flower components of the product's recipe at Index
    ''' (same type, grade, colour and variety): matches take the product's flower recipe and
    ''' stems, missing ones are added at cost 0, and quote flowers the product no longer has are
    ''' deleted. The rest are saved.
    ''' </summary>
    Public Sub SynchronizeProductQuoteFlowerComponents(ByVal Product As Product, ByVal ProductQuoteFlowerRecipes As List(Of ProductQuoteFlowerRecipe), ByVal Index As Integer, ByVal ProductQuote As ProductQuote, ByRef Command As SqlCommand)
        Dim Recipe As Recipe = Product.RecipeComponents(Index).Recipe

        For Each FlowerComponent As ThinFlowerComponent In Recipe.FlowerRecipe.FlowerComponents
            Dim Flower As ThinFlower = FlowerComponent.Flower
            Dim FlowerRecipe As ProductQuoteFlowerRecipe = ProductQuoteFlowerRecipes.FirstOrDefault(
                Function(item) item.FlowerTypeId = Flower.Type.Id AndAlso item.FlowerGradeId = Flower.Grade.Id AndAlso
                               item.FlowerColorId = Flower.Color.Id AndAlso item.FlowerVarietyId = Flower.Variety.Id)

            If FlowerRecipe Is Nothing Then
                FlowerRecipe = New ProductQuoteFlowerRecipe With {
                    .Id = -1, .ProductQuoteRecipeId = ProductQuote.ProductQuoteRecipes(Index).Id,
                    .FlowerTypeId = Flower.Type.Id, .FlowerGradeId = Flower.Grade.Id, .FlowerColorId = Flower.Color.Id, .FlowerVarietyId = Flower.Variety.Id,
                    .Cost = 0, .SuggestedCost = 0}
                ProductQuote.ProductQuoteRecipes(Index).ProductQuoteFlowerRecipes.Add(FlowerRecipe)
            End If
            FlowerRecipe.FlowerRecipeId = Recipe.FlowerRecipe.Id
            FlowerRecipe.ThinFlower = FlowerComponent
            FlowerRecipe.CopyRecipe = True
        Next

        For Each FlowerRecipe As ProductQuoteFlowerRecipe In ProductQuote.ProductQuoteRecipes(Index).ProductQuoteFlowerRecipes.ToList()
            If FlowerRecipe.CopyRecipe Then
                SaveProductQuoteFlowerRecipe(FlowerRecipe, Command)
            Else
                Command.CommandText = " DELETE FROM tblProductQuoteFlowerRecipes WHERE ProductQuoteFlowerRecipeId = @ProductQuoteFlowerRecipeId"
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@ProductQuoteFlowerRecipeId", FlowerRecipe.Id)
                Command.ExecuteNonQuery()
                Command.Parameters.Clear()
                ProductQuote.ProductQuoteRecipes(Index).ProductQuoteFlowerRecipes.Remove(FlowerRecipe)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives the quote one recipe per recipe component of the (combo) product, in the product's
    ''' order: quote recipes of the same recipe are kept, the others are added, and each one's
    ''' flowers and hardgoods are synchronized.
    ''' </summary>
    Public Sub SynchronizeProductQuoteRecipes(ByVal Product As Product, ByVal ProductQuote As ProductQuote, ByRef Command As SqlCommand)
        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim QuoteRecipes As New List(Of ProductQuoteRecipe)

        For Each Component As ThinRecipeComponent In Product.RecipeComponents
            Dim RecipeId As Integer = Component.Recipe.Id
            Dim QuoteRecipe As ProductQuoteRecipe = ProductQuote.ProductQuoteRecipes.FirstOrDefault(Function(item) item.ThinProduct.Id = RecipeId)
            If QuoteRecipe Is Nothing Then
                QuoteRecipe = New ProductQuoteRecipe With {.Id = -1, .ProductQuoteId = ProductQuote.Id, .ThinProduct = DBManagerProducts.GetThinProduct(RecipeId)}
            End If
            QuoteRecipes.Add(QuoteRecipe)
        Next
        ProductQuote.ProductQuoteRecipes = QuoteRecipes
        SaveProductQuoteRecipes(ProductQuote, Command)

        For Index As Integer = 0 To QuoteRecipes.Count - 1
            SynchronizeProductQuoteFlowerComponents(Product, QuoteRecipes(Index).ProductQuoteFlowerRecipes, Index, ProductQuote, Command)
            SynchronizeProductQuoteHardgoodComponents(Product, QuoteRecipes(Index).ProductQuoteHardgoodRecipes, ProductQuote, Index, Command)
        Next
    End Sub

    ''' <summary>
    ''' As SynchronizeProductQuoteRecipes, after deleting the quote recipes (with their flowers,
    ''' hardgoods and boxes) whose recipe the combo no longer has.
    ''' </summary>
    Public Sub SynchronizeComboProductQuoteRecipes(ByVal Product As Product, ByVal ProductQuote As ProductQuote, ByRef Command As SqlCommand)
        Dim RecipeIds As List(Of Integer) = Product.RecipeComponents.Select(Function(c) c.Recipe.Id).ToList()

        For Each QuoteRecipe As ProductQuoteRecipe In ProductQuote.ProductQuoteRecipes.Where(Function(item) item.Id <> -1 AndAlso Not RecipeIds.Contains(item.ThinProduct.Id)).ToList()
            For Each Table As String In {"tblProductQuoteFlowerRecipes", "tblProductQuoteHardgoodRecipes", "tblProductQuoteRecipesBoxes", "tblProductQuoteRecipes"}
                Command.CommandText = " DELETE FROM " & Table & " WHERE ProductQuoteRecipeId = @ProductQuoteRecipeId"
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@ProductQuoteRecipeId", QuoteRecipe.Id)
                Command.ExecuteNonQuery()
            Next
            Command.Parameters.Clear()
        Next

        SynchronizeProductQuoteRecipes(Product, ProductQuote, Command)
    End Sub

End Class
