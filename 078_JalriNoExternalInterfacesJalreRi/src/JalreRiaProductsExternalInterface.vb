Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Datasets
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.ExternalInterfaces.JalreRia.Enums
Imports JalriNo.Exceptions
Imports JalriNo.Tools.Excel
Imports JalriNo.Tools.Data
Imports JalriNo.General.BusinessEntities

Public Class JalreRiaProductsExternalInterface
    Inherits Common
    Protected _FoxProFilePath As String
    ''' <summary>
    ''' Folder handed to FoxproTools.GetFoxproDBFreeTable as the location of Bridezo.dbf. Every
    ''' Bridezo query in this class reads from this folder, including the recursive ones in
    ''' IsComplexComboProduct and GetComplexComboProductComponents.
    ''' </summary>
    Protected _BouquelliFilePath As String
    ''' <summary>
    ''' Running multiplier that only GetComplexComboProductComponents reads and writes. While that
    ''' method recurses, it holds the product of the bunches values of the combo rows above the
    ''' current level. It is restored after each recursive call and set back to zero when any call
    ''' finishes, so it is zero between top-level calls.
    ''' </summary>
    Protected _TotalQuantity As Integer

#Region " Events "
    ''' <summary>
    ''' Raised only by GetHardgoodComponents, as a warning when a sleeve, food, miscellane or tip
    ''' label code cannot be found or created. Processing carries on after the event, so a listener
    ''' sees the problem but the product is still built.
    ''' </summary>
    Public Event ExecutionEvent(ByVal ExecutionEventArgs As ExecutionEventArgs)
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The user name and connection string go to the base class, which exposes them as
    ''' _UserFullName and _JalriNoConnString. The two file paths are only stored here.
    ''' </summary>
    Public Sub New(ByVal UserFullName As String, ByVal JalriNoConnString As String, ByVal FoxProFilePath As String, ByVal BouquelliFilePath As String)
        MyBase.New(UserFullName, JalriNoConnString)
        Me._FoxProFilePath = FoxProFilePath
        Me._BouquelliFilePath = BouquelliFilePath
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Each public wrapper in this class creates its own DBManagerProducts from the inherited
    ''' connection string and returns the data layer's result unchanged.
    ''' </summary>
    Public Function GetProductByProductVendorCode(ByVal ProductVendorCode As String) As ThinProduct
        Dim _products As New DBManagerProducts(Me._JalriNoConnString)
        Return _products.GetThinProduct(ProductVendorCode)
    End Function

    Public Function GetProduct(ByVal RecipeId As Integer) As Product
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)

        Return ProductsDataAccess.GetProduct(RecipeId)
    End Function

    Public Function GetThinProduct(ByVal RecipeId As Integer) As ThinProduct
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)

        Return ProductsDataAccess.GetThinProduct(RecipeId)
    End Function

    ''' <summary>
    ''' Turns a florvaried/CCOD pair into a stored product. Blank CCOD builds a bulk product with
    ''' one flower. Otherwise the Bridezo rows decide between a plain recipe and a combo of
    ''' sub-recipes, and nested combos are flattened first. Hardgoods are attached to every recipe,
    ''' each recipe is inserted (or its existing id is reused), and a combo is also saved. The
    ''' result is always reloaded from the database, so callers get the stored form rather than the
    ''' object built here.
    ''' </summary>
    Public Function GetProduct(ByVal FlowerVariety As String, ByVal CCOD As String, ByVal ProductName As String, ByVal Sleeve As String, ByVal Food As String, ByVal Miscellane As String, ByVal TipLabel As String, Optional ByVal ProductLifeCycle As ProductLifeCycle = ProductLifeCycle.None) As Product
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)
        Dim dtComboComponents As DataTable = Nothing
        Dim ExcelManager As New ExcelManager
        Dim HardgoodComponents As List(Of ThinHardgoodComponent)
        Dim ProductKey As String
        Dim StemsPerBunch As Integer
        Dim Command As String
        Dim ProductComponents As DataTable
        Dim StemsQuantity As Integer
        Dim FlowerComponent As ThinFlowerComponent
        Dim Product As New Product
        Dim ThinRecipeComponent As ThinRecipeComponent
        Dim ProductRow As DataRow
        Dim FlowerVar As String
        Dim FlowerCode As String
        Dim GramsQuantity As Integer

        ' Used only in error and warning texts. For example, "BQ10" and "A1" give "BQ10-A1".
        ProductKey = FlowerVariety + "-" + CCOD

        Product.RecipeComponents = New List(Of ThinRecipeComponent)

        ' A blank CCOD (after trimming) means a bulk product: one recipe that holds one flower,
        ' whose quantity is the flower's stems per bunch from the database.
        If CCOD.Trim() = "" Then
            Product.IsCombo = False

            Product.ProductType = New ProductType
            Product.ProductType.Id = 1
            Product.ProductType.Code = "BK"
            Product.ProductType.Name = "Bulk"

            ' The list was created empty just above, so this branch always runs and slot 0 becomes
            ' the single recipe that is inserted later.
            If Product.RecipeComponents.Count = 0 Then
                Product.RecipeComponents.Add(New ThinRecipeComponent)
                Product.RecipeComponents(0).Recipe = GetInitializedRecipeObject(FlowerVariety, ProductName)
            End If

            ' FlowerVariety itself is resolved as a flower code. The quantity of 1 only satisfies
            ' GetFlowerComponent's positive-quantity rule; it is overwritten with the stems per
            ' bunch below.
            FlowerComponent = Me.GetFlowerComponent(FlowerVariety, 1)
            If Not FlowerComponent Is Nothing Then
                StemsPerBunch = GetFlowerStemsPerBunchByFlowerType(FlowerComponent.Flower.Type.Id, FlowerComponent.Flower.Variety.Id)
                ' Zero is accepted and any negative value throws. The accepted value becomes both
                ' the component quantity and the product pack.
                If StemsPerBunch >= 0 Then
                    FlowerComponent.Quantity = StemsPerBunch
                    Product.Pack = StemsPerBunch
                    Product.RecipeComponents(0).Recipe.FlowerRecipe.FlowerComponents.Add(FlowerComponent)
                Else
                    Throw New Exception("Invalid Flower Stems Per Bunch for: '" + FlowerVariety + "' (JalriNo) - Product:" + ProductKey)
                End If
            End If
        Else
            ' Reads every Bridezo row of this florvaried/ccod pair. A single quote in either value
            ' is turned into a closing quote, + CHR(39) +, and a reopening quote, so FoxPro
            ' rebuilds the quote inside the literal: O'K becomes 'O' + CHR(39) + 'K'. FlowerCode
            ' (codigo + variedad) is the key GetFlowerComponent resolves.
            Command = " SELECT variedad, florvaried, ccod, codigo, cantidad, rccod, gramos, tallos, bunches, porcentaje, " + _
                     " (codigo + variedad) AS FlowerCode " + _
                     " FROM Bridezo " & _
                     " WHERE (florvaried = '" + FlowerVariety.Replace("'", "' + CHR(39) + '") + "') AND (ccod = '" + CCOD.Replace("'", "' + CHR(39) + '") + "') "

            ProductComponents = FoxproTools.GetFoxproDBFreeTable(Command, Me._BouquelliFilePath, "Bridezo.dbf")

            ' An unknown pair stops the whole import with an exception rather than producing an
            ' empty product.
            If ProductComponents.Rows.Count = 0 Then
                Throw New Exception("'" + FlowerVariety + "-" + CCOD + "' is not defined into Gr. Chia database. (Bridezo).")
            End If

            'tests if there are bridezo recipes included into a combo product
            If ProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") > 0 AndAlso _
               ProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") <> ProductComponents.Rows.Count Then
                'if there are bridezo recipes, necessarily all the components must be recipes (bouquelli) 
                Throw New Exception("Invalid '" + FlowerVariety + "-" + CCOD + "' product specification. There are flowers and recipes mixed up in a combo. (Bridezo)")
            End If

            ' Because mixed rows were rejected just above, "any row has an rccod" here means every
            ' row does. Three rows that each carry an rccod make a combo; rows that have none make
            ' one recipe of flowers.
            If ProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") > 0 Then
                Product.IsCombo = True
            Else
                Product.IsCombo = False
            End If

            ' The type comes from the prefix of FlowerVariety; see GetProductType.
            Product.ProductType = Me.GetProductType(FlowerVariety)

            ' A combo is complex when at least one of its sub-recipes is itself a combo.
            ' dtComboComponents starts as Nothing, so GetComplexComboProductComponents creates it
            ' with this table's schema and fills it with the flattened rows, which then replace
            ' ProductComponents for the rest of the method.
            If Product.IsCombo AndAlso IsComplexComboProduct(ProductComponents) Then
                GetComplexComboProductComponents(FlowerVariety, CCOD, ProductComponents, dtComboComponents)
                If Not dtComboComponents Is Nothing Then
                    ProductComponents = dtComboComponents
                Else
                    Throw New Exception("Error getting complex combo components '" + ProductKey + "'")
                End If
            End If

            ' The pack is the total cantidad over all rows, after any flattening. For example,
            ' rows with cantidad 10 and 5 give a pack of 15.
            Product.Pack = ProductComponents.Compute("SUM(cantidad)", "")

            Dim ProductLastSerialIds As New List(Of Integer)
            For Each ProductRow In ProductComponents.Rows

                ' Set on every pass with the same value, so the name is the caller's ProductName
                ' whenever at least one row exists.
                Product.Name = ProductName

                'Flower Recipe FlowerComponent
                If Not ProductRow("rccod") Is DBNull.Value AndAlso ProductRow("rccod").ToString().Trim() <> "" Then
                    ' FlowerVar repeats the FlowerCode column (codigo + variedad) and becomes the
                    ' florvaried of the sub-recipe lookup. FlowerCode becomes the sub-recipe's
                    ' name. For example, codigo "BQ", variedad "7" and rccod "R1" give "BQ7" and
                    ' "BQ7-R1".
                    FlowerVar = ProductRow("codigo").ToString() + ProductRow("variedad").ToString()
                    FlowerCode = FlowerVar + "-" + ProductRow("rccod").ToString().Trim()

                    ' GetRecipe loads the rows of the sub-recipe keyed by this row's rccod and
                    ' returns a component whose Quantity is this row's cantidad. MergeEqualRecipes
                    ' later adds these quantities together.
                    ThinRecipeComponent = GetRecipe(FlowerVar, ProductRow("rccod"), ProductRow("cantidad"), FlowerCode)

                    If Not ThinRecipeComponent Is Nothing Then
                        Product.RecipeComponents.Add(ThinRecipeComponent)
                    End If
                Else
                    ' -1 marks a missing value. A blank tallos or gramos stays -1 so that the
                    ' normalisation below can pick the other measure.
                    StemsQuantity = -1
                    GramsQuantity = -1

                    If ProductRow("tallos").ToString().Trim() <> "" Then
                        StemsQuantity = ProductRow("tallos")
                    End If
                    If ProductRow("gramos").ToString().Trim() <> "" Then
                        GramsQuantity = ProductRow("gramos")
                    End If

                    ' These two lines leave exactly one usable measure wherever possible. tallos 0
                    ' with gramos 250 gives stems -1 and grams 250; tallos 12 with gramos 0 gives
                    ' stems 12 and grams -1. When both are positive, both survive, and stems win
                    ' at the call below.
                    StemsQuantity = IIf(StemsQuantity <= 0 And GramsQuantity > 0, -1, StemsQuantity)
                    GramsQuantity = IIf(GramsQuantity <= 0 And StemsQuantity > 0, -1, GramsQuantity)

                    ' In a non-combo product, every flower row goes into one recipe at index 0.
                    ' That recipe is created on the first row, takes its type from the row's
                    ' florvaried and takes ProductName as its name.
                    If Product.RecipeComponents.Count = 0 Then
                        Product.RecipeComponents.Add(New ThinRecipeComponent)
                        Product.RecipeComponents(0).Recipe = GetInitializedRecipeObject(ProductRow("florvaried").ToString(), ProductName)
                    End If

                    ' Known stems are passed with grams -1. Otherwise stems are -1 and the grams
                    ' are passed, so GetFlowerComponent converts grams to stems. When both are -1,
                    ' GetFlowerComponent throws.
                    FlowerComponent = GetFlowerComponent(ProductRow("FlowerCode"), IIf(StemsQuantity <> -1, StemsQuantity, -1), IIf(StemsQuantity <> -1, -1, GramsQuantity))

                    If Not FlowerComponent Is Nothing Then
                        Product.RecipeComponents(0).Recipe.FlowerRecipe.FlowerComponents.Add(FlowerComponent)
                    End If
                End If
            Next
        End If

        ' Folds sub-recipes with identical flowers into one component whose quantity is the sum of
        ' theirs, so equal recipes are stored once.
        If Product.IsCombo Then
            Product = MergeEqualRecipes(Product)
        End If


        ' One list is built per product and shared by every recipe below. Warnings for codes that
        ' cannot be resolved are raised through ExecutionEvent.
        HardgoodComponents = Me.GetHardgoodComponents(Sleeve, Food, Miscellane, TipLabel, ProductKey)

        ' Each recipe gets a new HardgoodRecipe whose component list is the shared list from
        ' above, so every recipe in a combo carries the same sleeve, food, miscellane and tip
        ' label.
        For Each ThinRecipeComponent In Product.RecipeComponents

            ThinRecipeComponent.Recipe.HardgoodRecipe = New HardgoodRecipe
            ThinRecipeComponent.Recipe.HardgoodRecipe.HardgoodComponents = New List(Of ThinHardgoodComponent)
            ThinRecipeComponent.Recipe.HardgoodRecipe.HardgoodComponents = HardgoodComponents

            ' The optional parameter defaults to ProductLifeCycle.None. The combo itself gets the
            ' same value further down.
            ThinRecipeComponent.Recipe.LifeCycle = ProductLifeCycle

            ' ExistingProductException means an equal recipe is already stored. Its id is reused
            ' so the combo save and the final reload point at that recipe. Every other exception
            ' propagates.
            Try
                ThinRecipeComponent.Recipe = ProductsDataAccess.InsertRecipe(ThinRecipeComponent.Recipe)
            Catch ex As Exception
                Select Case ex.GetType

                    Case GetType(ExistingProductException)
                        ThinRecipeComponent.Recipe.Id = CType(ex, ExistingProductException).ExistentProductId

                    Case Else
                        Throw ex
                End Select
            End Try
        Next

        ' Only a combo is saved as a product of its own. The same existing-product rule applies,
        ' and the reload by Product.Id returns the stored combo.
        If Product.IsCombo Then
            Try
                Product.LifeCycle = ProductLifeCycle
                Product = ProductsDataAccess.SaveProductCombo(Product)

            Catch ex As Exception
                Select Case ex.GetType

                    Case GetType(ExistingProductException)
                        Product.Id = CType(ex, ExistingProductException).ExistentProductId

                    Case Else
                        Throw ex
                End Select
            End Try

            Product = ProductsDataAccess.GetProduct(Product.Id)
        Else
            ' A non-combo product is its single recipe, so the recipe id from the insert above is
            ' the id used for the reload.
            Product = ProductsDataAccess.GetProduct(Product.RecipeComponents(0).Recipe.Id)
        End If

        Return Product
    End Function

    ''' <summary>
    ''' Same flow as the overload above, with box and pack data added. For a combo, the pack is
    ''' still the cantidad total, and BoxCode and PackUnit go on the product. For a non-combo,
    ''' DefaultPack sets the pack, and the box and pack unit go on recipe 0, but only when
    ''' DefaultPack has a value.
    ''' </summary>
    Public Function GetProduct(ByVal FlowerVariety As String, ByVal CCOD As String, ByVal ProductName As String, ByVal BoxCode As String, ByVal DefaultPack As System.Nullable(Of Integer), ByVal Sleeve As String, ByVal Food As String, ByVal Miscellane As String, ByVal TipLabel As String, ByVal PackUnit As EnumPackUnits, Optional ByVal ProductLifeCycle As ProductLifeCycle = ProductLifeCycle.None) As Product
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)
        Dim dtComboComponents As DataTable = Nothing
        Dim ExcelManager As New ExcelManager
        Dim HardgoodComponents As List(Of ThinHardgoodComponent)
        Dim ProductKey As String
        Dim StemsPerBunch As Integer
        Dim Command As String
        Dim ProductComponents As DataTable
        Dim StemsQuantity As Integer
        Dim FlowerComponent As ThinFlowerComponent
        Dim Product As New Product
        Dim ThinRecipeComponent As ThinRecipeComponent
        Dim ProductRow As DataRow
        Dim FlowerVar As String
        Dim FlowerCode As String
        Dim GramsQuantity As Integer

        ProductKey = FlowerVariety + "-" + CCOD

        Product.RecipeComponents = New List(Of ThinRecipeComponent)

        ' As in the other overload, a blank CCOD builds a bulk product whose pack is the stems per
        ' bunch. A given DefaultPack still overrides recipe 0's pack further down.
        If CCOD.Trim() = "" Then
            Product.IsCombo = False

            Product.ProductType = New ProductType
            Product.ProductType.Id = 1
            Product.ProductType.Code = "BK"
            Product.ProductType.Name = "Bulk"

            If Product.RecipeComponents.Count = 0 Then
                Product.RecipeComponents.Add(New ThinRecipeComponent)
                Product.RecipeComponents(0).Recipe = GetInitializedRecipeObject(FlowerVariety, ProductName)
            End If

            FlowerComponent = Me.GetFlowerComponent(FlowerVariety, 1)
            If Not FlowerComponent Is Nothing Then
                StemsPerBunch = GetFlowerStemsPerBunchByFlowerType(FlowerComponent.Flower.Type.Id, FlowerComponent.Flower.Variety.Id)
                If StemsPerBunch >= 0 Then
                    FlowerComponent.Quantity = StemsPerBunch
                    Product.Pack = StemsPerBunch
                    Product.RecipeComponents(0).Recipe.FlowerRecipe.FlowerComponents.Add(FlowerComponent)
                Else
                    Throw New Exception("Invalid Flower Stems Per Bunch for: '" + FlowerVariety + "' (JalriNo) - Product:" + ProductKey)
                End If
            End If
        Else
            ' Same quoting rule as the other overload: each single quote becomes a concatenated
            ' CHR(39) inside the FoxPro literal.
            Command = " SELECT variedad, florvaried, ccod, codigo, cantidad, rccod, gramos, tallos, bunches, porcentaje, " + _
                     " (codigo + variedad) AS FlowerCode " + _
                     " FROM Bridezo " & _
                     " WHERE (florvaried = '" + FlowerVariety.Replace("'", "' + CHR(39) + '") + "') AND (ccod = '" + CCOD.Replace("'", "' + CHR(39) + '") + "') "

            ProductComponents = FoxproTools.GetFoxproDBFreeTable(Command, Me._BouquelliFilePath, "Bridezo.dbf")

            If ProductComponents.Rows.Count = 0 Then
                Throw New Exception("'" + FlowerVariety + "-" + CCOD + "' is not defined into Gr. Chia database. (Bridezo).")
            End If

            'tests if there are bridezo recipes included into a combo product
            If ProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") > 0 AndAlso _
               ProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") <> ProductComponents.Rows.Count Then
                'if there are bridezo recipes, necessarily all the components must be recipes (bouquelli) 
                Throw New Exception("Invalid '" + FlowerVariety + "-" + CCOD + "' product specification. There are flowers and recipes mixed up in a combo. (Bridezo)")
            End If

            ' Mixed rows were rejected above, so a combo here means every row carries an rccod.
            If ProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") > 0 Then
                Product.IsCombo = True
            Else
                Product.IsCombo = False
            End If

            Product.ProductType = Me.GetProductType(FlowerVariety)

            ' Nested combos are flattened into dtComboComponents, which replaces
            ' ProductComponents. A Nothing result throws.
            If Product.IsCombo AndAlso IsComplexComboProduct(ProductComponents) Then
                GetComplexComboProductComponents(FlowerVariety, CCOD, ProductComponents, dtComboComponents)
                If Not dtComboComponents Is Nothing Then
                    ProductComponents = dtComboComponents
                Else
                    Throw New Exception("Error getting complex combo components '" + ProductKey + "'")
                End If
            End If
            ' A combo's pack is the total cantidad. For a non-combo, DefaultPack wins regardless
            ' of row quantities: DefaultPack 25 gives a pack of 25. Without a DefaultPack, the
            ' pack keeps the new Product's default.
            If Product.IsCombo Then
                Product.Pack = ProductComponents.Compute("SUM(cantidad)", "")
            Else
                If DefaultPack IsNot Nothing Then
                    Product.Pack = DefaultPack.Value
                End If
            End If

            Dim ProductLastSerialIds As New List(Of Integer)
            For Each ProductRow In ProductComponents.Rows

                Product.Name = ProductName

                'Flower Recipe FlowerComponent
                If Not ProductRow("rccod") Is DBNull.Value AndAlso ProductRow("rccod").ToString().Trim() <> "" Then
                    FlowerVar = ProductRow("codigo").ToString() + ProductRow("variedad").ToString()
                    FlowerCode = FlowerVar + "-" + ProductRow("rccod").ToString().Trim()

                    ThinRecipeComponent = GetRecipe(FlowerVar, ProductRow("rccod"), ProductRow("cantidad"), FlowerCode)

                    If Not ThinRecipeComponent Is Nothing Then
                        Product.RecipeComponents.Add(ThinRecipeComponent)
                    End If
                Else
                    StemsQuantity = -1
                    GramsQuantity = -1

                    If ProductRow("tallos").ToString().Trim() <> "" Then
                        StemsQuantity = ProductRow("tallos")
                    End If
                    If ProductRow("gramos").ToString().Trim() <> "" Then
                        GramsQuantity = ProductRow("gramos")
                    End If

                    ' Same normalisation as the other overload: a non-positive measure becomes -1
                    ' when the other measure is positive.
                    StemsQuantity = IIf(StemsQuantity <= 0 And GramsQuantity > 0, -1, StemsQuantity)
                    GramsQuantity = IIf(GramsQuantity <= 0 And StemsQuantity > 0, -1, GramsQuantity)

                    If Product.RecipeComponents.Count = 0 Then
                        Product.RecipeComponents.Add(New ThinRecipeComponent)
                        Product.RecipeComponents(0).Recipe = GetInitializedRecipeObject(ProductRow("florvaried").ToString(), ProductName)
                    End If

                    ' Stems are preferred when known; otherwise grams are passed for conversion.
                    FlowerComponent = GetFlowerComponent(ProductRow("FlowerCode"), IIf(StemsQuantity <> -1, StemsQuantity, -1), IIf(StemsQuantity <> -1, -1, GramsQuantity))

                    If Not FlowerComponent Is Nothing Then
                        Product.RecipeComponents(0).Recipe.FlowerRecipe.FlowerComponents.Add(FlowerComponent)
                    End If
                End If
            Next
        End If

        If Product.IsCombo Then
            Product = MergeEqualRecipes(Product)
        End If
        ' Box and pack unit sit on the product for a combo and on recipe 0 otherwise. For a
        ' non-combo without DefaultPack, BoxCode and PackUnit are not applied at all.
        If Product.IsCombo Then
            Product.Box = New ThinBox
            Product.Box.BoxCode = BoxCode
            Product.DefaultPackUnit = PackUnit
        Else
            If DefaultPack IsNot Nothing Then
                Product.RecipeComponents(0).Recipe.Pack = DefaultPack.Value
                Product.RecipeComponents(0).Recipe.Box = New ThinBox
                Product.RecipeComponents(0).Recipe.Box.BoxCode = BoxCode
                Product.RecipeComponents(0).Recipe.DefaultPackUnit = PackUnit
            End If
        End If


        ' As above, every recipe shares this one hardgood list.
        HardgoodComponents = Me.GetHardgoodComponents(Sleeve, Food, Miscellane, TipLabel, ProductKey)

        For Each ThinRecipeComponent In Product.RecipeComponents

            ThinRecipeComponent.Recipe.HardgoodRecipe = New HardgoodRecipe
            ThinRecipeComponent.Recipe.HardgoodRecipe.HardgoodComponents = New List(Of ThinHardgoodComponent)
            ThinRecipeComponent.Recipe.HardgoodRecipe.HardgoodComponents = HardgoodComponents

            ThinRecipeComponent.Recipe.LifeCycle = ProductLifeCycle

            Try
                ' ExistingProductException means the recipe already exists, and its id is kept.
                ' Any other exception propagates.
                ThinRecipeComponent.Recipe = ProductsDataAccess.InsertRecipe(ThinRecipeComponent.Recipe)
            Catch ex As Exception
                Select Case ex.GetType

                    Case GetType(ExistingProductException)
                        ThinRecipeComponent.Recipe.Id = CType(ex, ExistingProductException).ExistentProductId
                    Case Else
                        Throw ex
                End Select
            End Try
        Next

        If Product.IsCombo Then
            Try
                Product.LifeCycle = ProductLifeCycle
                ' Saves the combo after all of its recipes have ids. An existing combo's id is
                ' taken from the exception instead.
                Product = ProductsDataAccess.SaveProductCombo(Product)
            Catch ex As Exception
                Select Case ex.GetType

                    Case GetType(ExistingProductException)
                        Product.Id = CType(ex, ExistingProductException).ExistentProductId
                    Case Else
                        Throw ex
                End Select
            End Try

            ' The reload returns the stored combo, not the object assembled in this method.
            Product = ProductsDataAccess.GetProduct(Product.Id)
        Else
            Product = ProductsDataAccess.GetProduct(Product.RecipeComponents(0).Recipe.Id)
        End If

        Return Product
    End Function

    ''' <summary>
    ''' Builds one sub-recipe of a combo: FlowerVariety is the florvaried and CCOD is the parent
    ''' row's rccod. The query groups by flower and sums the numeric columns, so repeated rows
    ''' collapse: two rows of one flower with tallos 5 and 7 give tallos 12. Only one level is
    ''' allowed here, so any rccod in the sub-recipe throws. Quantity is how many of this recipe the
    ''' combo holds.
    ''' </summary>
    Protected Function GetRecipe(ByVal FlowerVariety As String, ByVal CCOD As String, ByVal Quantity As Integer, ByVal ProductName As String) As ThinRecipeComponent
        Dim ProductComponents As DataTable
        Dim ExcelManager As New ExcelManager
        Dim Command As String
        Dim StemsQuantity As Integer
        Dim FlowerComponent As ThinFlowerComponent
        Dim ThinRecipeComponent As New ThinRecipeComponent
        Dim ProductRow As DataRow
        Dim GramsQuantity As Integer

        Command = "SELECT variedad, florvaried, ccod, codigo, SUM(cantidad) as cantidad, rccod, SUM(gramos) as gramos, SUM(tallos) AS tallos, SUM(bunches) as bunches, SUM(porcentaje) as porcentaje, (codigo + variedad) AS FlowerCode " + _
                 " FROM Bridezo " & _
                 " WHERE (florvaried = '" + FlowerVariety.Replace("'", "' + CHR(39) + '") + "') AND (ccod = '" + CCOD.Replace("'", "' + CHR(39) + '") + "') " + _
                 " GROUP BY  variedad, florvaried, ccod, codigo, rccod"


        ProductComponents = FoxproTools.GetFoxproDBFreeTable(Command, Me._BouquelliFilePath, "Bridezo.dbf")

        If ProductComponents.Rows.Count = 0 Then
            Throw New Exception("'" + FlowerVariety + "-" + CCOD + "' product code is not defined into Gr. Chia database. (Bridezo).")
        Else
            ' A sub-recipe that itself names recipes would need another level of nesting, which
            ' GetRecipe refuses. Nested combos must already have been flattened by
            ' GetComplexComboProductComponents.
            If ProductComponents.Select("rccod <> ''").Length > 0 Then
                Throw New Exception("Invalid '" + FlowerVariety + "-" + CCOD + "' product specification. There is a single recipe with RCCOD definition. (Bridezo)")
            Else
                ThinRecipeComponent.Recipe = GetInitializedRecipeObject(FlowerVariety, ProductName)
                ThinRecipeComponent.Quantity = Quantity

                For Each ProductRow In ProductComponents.Rows

                    StemsQuantity = -1
                    GramsQuantity = -1

                    If ProductRow("tallos").ToString().Trim() <> "" Then
                        StemsQuantity = ProductRow("tallos")
                    End If
                    If ProductRow("gramos").ToString().Trim() <> "" Then
                        GramsQuantity = ProductRow("gramos")
                    End If

                    ' Same rule as in GetProduct: a non-positive measure is set to -1 when the
                    ' other one is positive, so GetFlowerComponent receives one usable value.
                    StemsQuantity = IIf(StemsQuantity <= 0 And GramsQuantity > 0, -1, StemsQuantity)
                    GramsQuantity = IIf(GramsQuantity <= 0 And StemsQuantity > 0, -1, GramsQuantity)

                    ' Both values are passed. GetFlowerComponent uses stems when positive and
                    ' otherwise converts grams.
                    FlowerComponent = Me.GetFlowerComponent(ProductRow("FlowerCode").ToString(), StemsQuantity, GramsQuantity)

                    If Not FlowerComponent Is Nothing Then
                        ThinRecipeComponent.Recipe.FlowerRecipe.FlowerComponents.Add(FlowerComponent)
                    End If

                Next
            End If
        End If

        Return ThinRecipeComponent
    End Function

    ''' <summary>
    ''' Resolves a flower by its integration code. The dictionary exception for the code is always
    ''' read first, but it is used only when the direct lookup finds nothing. Returns Nothing when
    ''' both lookups fail.
    ''' </summary>
    Public Function GetFlowerByJalreRiaCode(ByVal JalreRiaCode As String) As Flower
        Dim FlowersDataAccess As New DBManagerFlowers(Me._JalriNoConnString)
        Dim Flower As Flower

        Dim PreviousJalreRiaCode As String = FlowersDataAccess.GetJalreRiaFlowersDictionaryException(JalreRiaCode)
        Flower = FlowersDataAccess.GetFlowerFromJalreRiaIntegrationCode(JalreRiaCode)

        ' The non-short-circuit And is harmless here because both operands are plain null checks.
        If Flower Is Nothing And Not PreviousJalreRiaCode Is Nothing Then
            Flower = FlowersDataAccess.GetFlowerFromJalreRiaIntegrationCode(PreviousJalreRiaCode)
        End If


        Return Flower
    End Function

    ''' <summary>
    ''' Resolves FlowerCode the same way as GetFlowerByJalreRiaCode, then fixes the quantity.
    ''' Positive stems are used as given. Otherwise positive grams are converted to stems by the
    ''' data layer for that flower type and variety: stems -1 with grams 250 asks for the stems
    ''' equivalent to 250 grams. A missing flower, a conversion that is not positive, or two
    ''' non-positive measures all throw, so the method never returns Nothing.
    ''' </summary>
    Public Function GetFlowerComponent(ByVal FlowerCode As String, ByVal StemsQuantity As Integer, Optional ByVal GramsQuantity As Integer = -1) As ThinFlowerComponent
        Dim FlowersDataAccess As New DBManagerFlowers(Me._JalriNoConnString)
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)
        Dim FlowerComponent As New ThinFlowerComponent
        Dim Flower As Flower
        Dim PreviousJalreRiaCode As String = FlowersDataAccess.GetJalreRiaFlowersDictionaryException(FlowerCode)
        Flower = FlowersDataAccess.GetFlowerFromJalreRiaIntegrationCode(FlowerCode)

        If Flower Is Nothing And Not PreviousJalreRiaCode Is Nothing Then
            Flower = FlowersDataAccess.GetFlowerFromJalreRiaIntegrationCode(PreviousJalreRiaCode)
        End If

        If Not Flower Is Nothing Then
            FlowerComponent.Flower = Flower
            If StemsQuantity > 0 Then
                FlowerComponent.Quantity = StemsQuantity
            Else
                If GramsQuantity > 0 Then
                    StemsQuantity = ProductsDataAccess.GetFlowerStemsPerBunchByFlowerAndGrams(FlowerComponent.Flower.Type.Id, FlowerComponent.Flower.Variety.Id, GramsQuantity)
                    If StemsQuantity > 0 Then
                        FlowerComponent.Quantity = StemsQuantity
                    Else
                        Throw New Exception("Stems per bunch could not be obtained from equivalent grams for flower " & FlowerCode & ".")
                    End If
                Else
                    Throw New Exception("Stems Per bunch Could not be obtained. Flower Code = '" & FlowerCode & "' (JalriNo).")
                End If
            End If
        Else
            Throw New Exception("'" + FlowerCode + "' flower was not found in the Flowers Code Dictionary.")
        End If

        Return FlowerComponent
    End Function

    ''' <summary>
    ''' Builds the hardgood list for a product from four vendor codes. "NO" or "N", in any case and
    ''' trimmed, means none. A blank sleeve means the "DEF" sleeve, while the other three codes are
    ''' skipped when blank. A code that is found becomes one component of quantity 1. A code that is
    ''' not found is created, and a warning is raised if that also fails. Product is used only in
    ''' the warning texts.
    ''' </summary>
    Protected Function GetHardgoodComponents(ByVal Sleeve As String, ByVal Food As String, ByVal Miscellane As String, ByVal TipLabel As String, ByVal Product As String) As List(Of ThinHardgoodComponent)
        Dim HardgoodsDataAccess As New DBManagerHardgoods(Me._JalriNoConnString)
        Dim HardgoodComponentsCollection As New List(Of ThinHardgoodComponent)
        ' Set when GetHardgoodsCombo throws. Its message has already been raised as a warning, so
        ' the second "not found" warning is suppressed.
        Dim SleeveAsPackaging As Boolean = False

        '#region " Sleeve "
        If Not Sleeve.Trim().ToUpper() = "NO" And Not Sleeve.Trim().ToUpper() = "N" Then
            ' A blank sleeve code means the default sleeve, looked up by vendor code "DEF".
            If Sleeve.Trim() = "" Then
                Sleeve = "DEF"
            End If

            Dim ThinHardgoodComponent As New ThinHardgoodComponent
            Dim ThinHardgood As ThinHardgood

            ThinHardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(Sleeve, "Sleeve")

            If Not ThinHardgood Is Nothing Then
                ThinHardgoodComponent.Hardgood = ThinHardgood
                ThinHardgoodComponent.Quantity = 1
                HardgoodComponentsCollection.Add(ThinHardgoodComponent)
            Else
                Try
                    ' The sleeve is handled first, so the list is still empty and replacing it
                    ' loses nothing. A sleeve combo can return several components, and a failure
                    ' turns into a warning instead of stopping the import.
                    HardgoodComponentsCollection = HardgoodsDataAccess.GetHardgoodsCombo(Sleeve, "Sleeve")
                Catch ex As Exception
                    SleeveAsPackaging = True
                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Product", ex.Message + " Product: '" + Product + "'"))
                End Try

                ' Neither a single sleeve nor a sleeve combo matched, so a new sleeve hardgood is
                ' inserted with this code as its name and vendor code.
                If HardgoodComponentsCollection Is Nothing OrElse HardgoodComponentsCollection.Count = 0 Then
                    HardgoodComponentsCollection = CreateHardgoodComponents("Sleeve", Sleeve)
                    If HardgoodComponentsCollection Is Nothing OrElse HardgoodComponentsCollection.Count = 0 Then
                        If SleeveAsPackaging = False Then
                            RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Product", "Sleeve '" + Sleeve + "' was not found for Product: '" + Product + "'"))
                        End If
                    End If
                End If
            End If
        End If
        '#End Region 


        '#region " Food "
        If Not Food.Trim() = "" And Not Food.Trim().ToUpper() = "NO" And Not Food.Trim().ToUpper() = "N" Then
            Dim ThinHardgoodComponent As New ThinHardgoodComponent
            Dim ThinHardgood As ThinHardgood

            ThinHardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(Food, "Food")

            If Not ThinHardgood Is Nothing Then
                ThinHardgoodComponent.Hardgood = ThinHardgood
                ThinHardgoodComponent.Quantity = 1
                HardgoodComponentsCollection.Add(ThinHardgoodComponent)
            Else
                ' CreateHardgoodComponents returns an empty list when the insert fails, and that
                ' is what triggers the warning below.
                Dim CreatedFoodComponents As List(Of ThinHardgoodComponent) = CreateHardgoodComponents("Food", Food)
                HardgoodComponentsCollection.AddRange(CreatedFoodComponents)
                If CreatedFoodComponents.Count = 0 Then
                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Product", "Food '" + Food + "' was not found for Product: '" + Product + "'"))
                End If
            End If
        End If
        '#End Region


        '#region " Miscellane "
        If Not Miscellane.Trim() = "" And Not Miscellane.Trim().ToUpper() = "NO" And Not Miscellane.Trim().ToUpper() = "N" Then
            Dim ThinHardgoodComponent As New ThinHardgoodComponent
            Dim ThinHardgood As ThinHardgood

            ' Looked up under "Miscellane", but created below under the "Pick" kind.
            ' CreateHardgoodComponents reads a new pick back under "Miscellane".
            ThinHardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(Miscellane, "Miscellane")

            If Not ThinHardgood Is Nothing Then
                ThinHardgoodComponent.Hardgood = ThinHardgood
                ThinHardgoodComponent.Quantity = 1
                HardgoodComponentsCollection.Add(ThinHardgoodComponent)
            Else
                Dim CreatedPickComponents As List(Of ThinHardgoodComponent) = CreateHardgoodComponents("Pick", Miscellane)
                HardgoodComponentsCollection.AddRange(CreatedPickComponents)
                If CreatedPickComponents.Count = 0 Then
                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Product", "Miscellane '" + Miscellane + "' was not found for Product: '" + Product + "'"))
                End If
            End If
        End If
        '#End Region


        '#region " TipLabel "
        If Not TipLabel.Trim() = "" And Not TipLabel.Trim().ToUpper() = "NO" And Not TipLabel.Trim().ToUpper() = "N" Then
            Dim ThinHardgoodComponent As New ThinHardgoodComponent
            Dim ThinHardgood As ThinHardgood

            ' Tip labels follow the food path, including creation through the shared Food/TipLabel
            ' branch of CreateHardgoodComponents.
            ThinHardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(TipLabel, "TipLabel")

            If Not ThinHardgood Is Nothing Then
                ThinHardgoodComponent.Hardgood = ThinHardgood
                ThinHardgoodComponent.Quantity = 1
                HardgoodComponentsCollection.Add(ThinHardgoodComponent)
            Else
                Dim CreatedTipLabelComponents As List(Of ThinHardgoodComponent) = CreateHardgoodComponents("TipLabel", TipLabel)
                HardgoodComponentsCollection.AddRange(CreatedTipLabelComponents)
                If CreatedTipLabelComponents.Count = 0 Then
                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Product", "TipLabel '" + TipLabel + "' was not found for Product: '" + Product + "'"))
                End If
            End If
        End If
        '#End Region


        If HardgoodComponentsCollection.Count = 0 Then
            ' When every code was NO/N, blank or unresolved, the list is empty. The "DEF" sleeve
            ' is then required, and the method throws when it does not exist, so a returned list
            ' always has at least one component.
            Dim ThinHardgoodComponent As New ThinHardgoodComponent
            Dim ThinHardgood As ThinHardgood
            ThinHardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode("DEF", "Sleeve")
            If Not ThinHardgood Is Nothing Then
                'default sleeve was found
                ThinHardgoodComponent.Hardgood = ThinHardgood
                ThinHardgoodComponent.Quantity = 1
                HardgoodComponentsCollection.Add(ThinHardgoodComponent)
            Else
                'default sleeve was not found
                Throw New Exception("There is not defined a default sleeve.")
            End If
        End If
        Return HardgoodComponentsCollection
    End Function

    ''' <summary>
    ''' Inserts a new hardgood of the given kind, with Code as both name and vendor code and fixed
    ''' type and vendor ids. It then reads the row back by vendor code so that the component holds
    ''' the stored thin hardgood. An insert failure is swallowed and gives an empty list, and an
    ''' unknown kind also gives an empty list. At most one component is returned.
    ''' </summary>
    Protected Function CreateHardgoodComponents(ByVal HardgoodType As String, ByVal Code As String) As List(Of ThinHardgoodComponent)
        Dim HardgoodsDataAccess As New DBManagerHardgoods(Me._JalriNoConnString)
        Dim VendorsDataAccess As New DBManagerVendors(Me._JalriNoConnString)
        Dim ThinHardgoodComponent As ThinHardgoodComponent
        Dim ThinHardgoods As New List(Of ThinHardgoodComponent)

        ' Food and TipLabel share one ThinHardgood path that differs only in the type id. The
        ' local named Food holds either kind.
        If HardgoodType = "Food" Or HardgoodType = "TipLabel" Then
            Dim Food As New ThinHardgood
            Food.HardgoodType = New HardgoodType
            Food.Name = Code
            Food.VendorCode = Code
            Food.VendorId = 1
            If HardgoodType = "Food" Then
                Food.HardgoodType.Id = 0
            Else
                Food.HardgoodType.Id = -3
            End If
            Try
                ' Any insert exception, a duplicate for instance, sets Food to Nothing so that no
                ' component is added and the caller raises its warning.
                Food.Id = HardgoodsDataAccess.InsertHardgood(Food)
            Catch ex As Exception
                Food = Nothing
            End Try
            If Not Food Is Nothing Then
                ThinHardgoodComponent = New ThinHardgoodComponent
                ' Read back under the same type name ("Food" or "TipLabel") that
                ' GetHardgoodComponents used for its failed lookup.
                ThinHardgoodComponent.Hardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(Code, HardgoodType)
                ThinHardgoodComponent.Quantity = 1
                ThinHardgoods.Add(ThinHardgoodComponent)
            End If
        ElseIf HardgoodType = "Pick" Then
            Dim Pick As New Pick
            Pick.HardgoodType = New HardgoodType
            Pick.Name = Code
            Pick.VendorCode = Code
            Pick.HardgoodType.Id = -2
            Pick.VendorId = 1
            Try
                Pick.Id = HardgoodsDataAccess.InsertPick(Pick)
            Catch ex As Exception
                Pick = Nothing
            End Try
            If Not Pick Is Nothing Then
                ThinHardgoodComponent = New ThinHardgoodComponent
                ' Read back under "Miscellane", the name GetHardgoodComponents looks picks up
                ' under, not under "Pick".
                ThinHardgoodComponent.Hardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(Code, "Miscellane")
                ThinHardgoodComponent.Quantity = 1
                ThinHardgoods.Add(ThinHardgoodComponent)
            End If
        ElseIf HardgoodType = "Sleeve" Then
            Dim Sleeve As New Sleeve
            Sleeve.HardgoodType = New HardgoodType
            Sleeve.Name = Code
            Sleeve.VendorCode = Code
            Sleeve.HardgoodType.Id = -1
            Sleeve.Category.Id = 0
            Sleeve.Pattern.Id = 0
            Sleeve.Shape.Id = 0
            Sleeve.VendorId = 1
            Try
                ' An insert failure leaves the list empty. GetHardgoodComponents then warns,
                ' unless a sleeve combo error was already reported.
                Sleeve.Id = HardgoodsDataAccess.InsertSleeve(Sleeve)
            Catch ex As Exception
                Sleeve = Nothing
            End Try
            If Not Sleeve Is Nothing Then
                ThinHardgoodComponent = New ThinHardgoodComponent
                ThinHardgoodComponent.Hardgood = HardgoodsDataAccess.GetThinHardgoodFromVendorCode(Code, HardgoodType)
                ThinHardgoodComponent.Quantity = 1
                ThinHardgoods.Add(ThinHardgoodComponent)
            End If
        End If
        Return ThinHardgoods
    End Function

    ''' <summary>
    ''' Returns a recipe whose flower and hardgood lists already exist, so callers can Add
    ''' components directly. The product type comes from the prefix of CodCaja, and CreatedBy is the
    ''' user passed to the constructor.
    ''' </summary>
    Protected Function GetInitializedRecipeObject(ByVal CodCaja As String, ByVal RecipeName As String) As Recipe
        Dim Recipe As New Recipe

        Recipe.ProductType = Me.GetProductType(CodCaja)
        Recipe.FlowerRecipe = New FlowerRecipe
        Recipe.FlowerRecipe.FlowerComponents = New List(Of ThinFlowerComponent)
        Recipe.HardgoodRecipe = New HardgoodRecipe
        Recipe.HardgoodRecipe.HardgoodComponents = New List(Of ThinHardgoodComponent)
        Recipe.Name = RecipeName
        Recipe.CreatedBy = Me._UserFullName
        Recipe.Season.Id = 0

        Return Recipe
    End Function

    Public Function GetFlowerStemsPerBunchByFlowerType(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer) As Integer
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)

        Return ProductsDataAccess.GetFlowerStemsPerBunchByFlowerType(FlowerTypeId, FlowerVarietyId)
    End Function

    Public Function GetFlowerDefaultPackUnitByFlowerType(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer) As EnumPackUnits
        Dim ProductsDataAccess As New DBManagerProducts(Me._JalriNoConnString)

        Return ProductsDataAccess.GetFlowerDefaultPackUnitByFlowerType(FlowerTypeId, FlowerVarietyId)
    End Function

    ''' <summary>
    ''' Merges combo sub-recipes whose flowers are identical. Three helper tables are built in
    ''' order: flowers per recipe position, candidate pairs with equal flower count and stem total,
    ''' and pairs whose flowers match one for one. Matching positions are then grouped under the
    ''' first position of each group. Their quantities are added into it, and the others are
    ''' removed. The summed recipe quantities must be the same before and after, otherwise it
    ''' throws.
    ''' </summary>
    Public Function MergeEqualRecipes(ByVal Product As Product) As Product
        Dim dtCollectionIndexesAndFlowers As DataTable
        Dim dtCollectionIndexesWithEqualComponentsNumber As DataTable
        Dim dtCollectionIndexesWithEqualFlowerRecipes As DataTable
        Dim QuantitiesToUpdate As New List(Of KeyValuePair(Of Integer, Integer))
        Dim ProductTotalStems As Integer = 0
        Dim ProductEndingStems As Integer = 0
        Dim PositionToDeleteList As New List(Of Integer)
        Dim IndexesAlreadyEvaluated As New List(Of Integer)
        Dim SequenceId As Integer
        Dim CollectionsIndexesToEvaluate As New List(Of Integer)

        dtCollectionIndexesAndFlowers = GetCollectionIndexesAndFlowersDataTable(Product)
        dtCollectionIndexesWithEqualComponentsNumber = GetCollectionIndexesWithEqualComponentsNumber(Product, dtCollectionIndexesAndFlowers)
        dtCollectionIndexesWithEqualFlowerRecipes = GetCollectionIndexesWithEqualFlowerRecipes(Product, dtCollectionIndexesAndFlowers, dtCollectionIndexesWithEqualComponentsNumber)

        ' The name says stems, but this totals the recipe component quantities; the closing check
        ' compares that total.
        For Each ThinRecipeComponent As ThinRecipeComponent In Product.RecipeComponents
            ProductTotalStems = ProductTotalStems + ThinRecipeComponent.Quantity
        Next


        ' Collects the distinct Index_1 values in order of first appearance. Pairs are stored only
        ' with the earlier position as Index_1, so these are the candidate group heads.
        For Each Row As DataRow In dtCollectionIndexesWithEqualFlowerRecipes.Rows
            If CollectionsIndexesToEvaluate.IndexOf(Row("Index_1")) = -1 Then
                CollectionsIndexesToEvaluate.Add(Row("Index_1"))
            End If
        Next

        ' Takes the first remaining head and absorbs every Index_2 paired with it that no group
        ' has claimed yet. An absorbed position is also dropped from the heads list. For example,
        ' with recipes 0, 1 and 2 identical, the pairs (0,1), (0,2) and (1,2) give heads [0,1];
        ' head 0 absorbs 1 and 2 and removes 1, leaving nothing more to process.
        While CollectionsIndexesToEvaluate.Count > 0
            SequenceId = CollectionsIndexesToEvaluate(0)
            'obtengo todas las filas correspondiente a la primer secuencia 
            Dim rows() As DataRow = dtCollectionIndexesWithEqualFlowerRecipes.Select("Index_1 = " & CollectionsIndexesToEvaluate(0).ToString)
            For Each row1 As DataRow In rows
                ' The pair table holds one row per matching flower, so the same Index_2 can appear
                ' several times. This check records each absorbed position once.
                If IndexesAlreadyEvaluated.IndexOf(row1("Index_2")) = -1 Then
                    IndexesAlreadyEvaluated.Add(row1("Index_2"))
                    QuantitiesToUpdate.Add(New KeyValuePair(Of Integer, Integer)(SequenceId, row1("Index_2")))
                    If CollectionsIndexesToEvaluate.IndexOf(row1("Index_2")) >= 0 Then
                        CollectionsIndexesToEvaluate.RemoveAt(CollectionsIndexesToEvaluate.IndexOf(row1("Index_2")))
                    End If
                End If
            Next
            CollectionsIndexesToEvaluate.RemoveAt(0)
        End While

        If QuantitiesToUpdate.Count > 0 Then

            'here we are going to grouping the equal recipe components
            For Each ThinRecipeComponents As KeyValuePair(Of Integer, Integer) In QuantitiesToUpdate
                ' Indexes still refer to the original positions, because no removal has happened
                ' yet. For example, quantities 4, 6 and 5 for positions 0, 1 and 2 make position 0
                ' hold 15.
                Product.RecipeComponents(ThinRecipeComponents.Key).Quantity = Product.RecipeComponents(ThinRecipeComponents.Key).Quantity + Product.RecipeComponents(ThinRecipeComponents.Value).Quantity
                If PositionToDeleteList.IndexOf(ThinRecipeComponents.Value) = -1 Then
                    PositionToDeleteList.Add(ThinRecipeComponents.Value)
                End If
            Next

            ' Removing from the highest position down keeps the positions still waiting to be
            ' removed valid. [1,2] removes 2 first, then 1.
            PositionToDeleteList.Sort()
            For intCounter As Integer = PositionToDeleteList.Count - 1 To 0 Step -1
                Product.RecipeComponents.RemoveAt(PositionToDeleteList(intCounter))
            Next
        End If

        For Each ThinRecipeComponent As ThinRecipeComponent In Product.RecipeComponents
            ProductEndingStems = ProductEndingStems + ThinRecipeComponent.Quantity
        Next

        ' In the example above, the total is 15 both before and after. A difference means
        ' quantities were lost or counted twice.
        If ProductTotalStems <> ProductEndingStems Then
            Throw New Exception("Error : Combo product grouping process has failed. Initial and Final Pack are not the same. Product : '" & Product.Name & "'")
        End If

        Return Product

    End Function

    ''' <summary>
    ''' One row per flower component. Index is the position of its recipe in RecipeComponents, and
    ''' Id is a running row number. A recipe with no flowers adds no rows but still advances Index,
    ''' so positions stay aligned with the list.
    ''' </summary>
    Protected Function GetCollectionIndexesAndFlowersDataTable(ByVal Product As Product) As DataTable
        Dim Row As DataRow
        Dim dtCollectionIndexesAndFlowers As New DataTable
        Dim IndexCount As Integer = 0

        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("Id", Type.GetType("System.Int32")))
        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("Index", Type.GetType("System.Int32")))
        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("TypeId", Type.GetType("System.Int32")))
        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("GradeId", Type.GetType("System.Int32")))
        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("ColorId", Type.GetType("System.Int32")))
        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("VarietyId", Type.GetType("System.Int32")))
        dtCollectionIndexesAndFlowers.Columns.Add(New DataColumn("Stems", Type.GetType("System.Int32")))

        For Each ThinRecipeComponent As ThinRecipeComponent In Product.RecipeComponents
            For Each FlowerComponent As ThinFlowerComponent In ThinRecipeComponent.Recipe.FlowerRecipe.FlowerComponents
                Row = dtCollectionIndexesAndFlowers.NewRow()
                Row("Id") = dtCollectionIndexesAndFlowers.Rows.Count
                Row("Index") = IndexCount
                Row("TypeId") = FlowerComponent.Flower.Type.Id
                Row("GradeId") = FlowerComponent.Flower.Grade.Id
                Row("ColorId") = FlowerComponent.Flower.Color.Id
                Row("VarietyId") = FlowerComponent.Flower.Variety.Id
                Row("Stems") = FlowerComponent.Quantity
                dtCollectionIndexesAndFlowers.Rows.Add(Row)
            Next
            IndexCount = IndexCount + 1
        Next

        Return dtCollectionIndexesAndFlowers

    End Function

    ''' <summary>
    ''' Pairs up different recipe positions that have the same number of flower rows and the same
    ''' stem total. Each unordered pair is stored once, with the earlier position as Index_1,
    ''' because the reversed pair is found by the Select and skipped. For example, 5+7 and 6+6 stems
    ''' both total 12 and become a candidate; the next step checks the flowers themselves.
    ''' </summary>
    Protected Function GetCollectionIndexesWithEqualComponentsNumber(ByVal Product As Product, ByVal dtCollectionIndexesAndFlowers As DataTable) As DataTable
        Dim ComponentsFirstValue As Integer
        Dim Filter As String
        Dim StemsFirstValue As Integer
        Dim Row As DataRow
        Dim dtCollectionIndexesWithEqualComponentsNumbers As New DataTable
        Dim CollectionSecondIndex As Integer = 0
        Dim CollectionFirstIndex As Integer = 0

        dtCollectionIndexesWithEqualComponentsNumbers.Columns.Add(New DataColumn("Index_1", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualComponentsNumbers.Columns.Add(New DataColumn("Index_2", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualComponentsNumbers.Columns.Add(New DataColumn("Components", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualComponentsNumbers.Columns.Add(New DataColumn("Stems", Type.GetType("System.Int32")))

        For Each ThinRecipeComponent1 As ThinRecipeComponent In Product.RecipeComponents
            CollectionSecondIndex = 0
            ComponentsFirstValue = dtCollectionIndexesAndFlowers.Compute("COUNT(Id)", "Index = " & CollectionFirstIndex.ToString)
            StemsFirstValue = dtCollectionIndexesAndFlowers.Compute("SUM(Stems)", "Index = " & CollectionFirstIndex.ToString)
            For Each ThinRecipeComponent2 As ThinRecipeComponent In Product.RecipeComponents
                If CollectionSecondIndex <> CollectionFirstIndex AndAlso _
                   dtCollectionIndexesAndFlowers.Compute("COUNT(Id)", "Index = " & CollectionSecondIndex.ToString) = ComponentsFirstValue AndAlso _
                   dtCollectionIndexesAndFlowers.Compute("SUM(Stems)", "Index = " & CollectionSecondIndex.ToString) = StemsFirstValue Then
                    Filter = ("(Index_1 = " & CollectionFirstIndex.ToString() & " AND Index_2 = " & CollectionSecondIndex.ToString & ") OR (Index_1 = " & CollectionSecondIndex.ToString & " AND Index_2 = " & CollectionFirstIndex.ToString & ")")
                    If dtCollectionIndexesWithEqualComponentsNumbers.Select(Filter).Length = 0 Then
                        Row = dtCollectionIndexesWithEqualComponentsNumbers.NewRow()
                        Row("Index_1") = CollectionFirstIndex
                        Row("Index_2") = CollectionSecondIndex
                        Row("Components") = ComponentsFirstValue
                        Row("Stems") = StemsFirstValue
                        dtCollectionIndexesWithEqualComponentsNumbers.Rows.Add(Row)
                    End If
                End If
                CollectionSecondIndex = CollectionSecondIndex + 1
            Next
            CollectionFirstIndex = CollectionFirstIndex + 1
        Next

        Return dtCollectionIndexesWithEqualComponentsNumbers

    End Function


    ''' <summary>
    ''' Keeps only candidate pairs in which every flower of the first recipe has a row in the second
    ''' with the same type, color, grade, variety and stems. For such a pair, one row per flower of
    ''' the first recipe is added, so a pair appears once per flower, and MergeEqualRecipes relies
    ''' on that.
    ''' </summary>
    Protected Function GetCollectionIndexesWithEqualFlowerRecipes(ByVal Product As Product, ByVal dtCollectionIndexesAndFlowers As DataTable, ByVal dtCollectionIndexesWithEqualComponentsNumber As DataTable) As DataTable
        Dim Filter As String
        Dim Row As DataRow
        Dim dtCollectionIndexesWithEqualFlowerRecipes As New DataTable
        Dim dtIndexes2 As DataTable
        Dim CollectionFirstIndex As Integer
        Dim CollectionSecondIndex As Integer
        Dim Result As Boolean = False

        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("Index_1", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("Index_2", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("TypeId", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("GradeId", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("ColorId", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("VarietyId", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("Stems", Type.GetType("System.Int32")))
        dtCollectionIndexesWithEqualFlowerRecipes.Columns.Add(New DataColumn("Checked", Type.GetType("System.Boolean")))

        ' Clone copies only the schema. This scratch table is cleared for each pair, so rows
        ' matched before a mismatch are dropped together with the pair.
        dtIndexes2 = dtCollectionIndexesWithEqualFlowerRecipes.Clone

        For Each Row In dtCollectionIndexesWithEqualComponentsNumber.Rows
            CollectionFirstIndex = Row("Index_1")
            CollectionSecondIndex = Row("Index_2")
            dtIndexes2.Rows.Clear()
            Result = True

            For Each Row2 As DataRow In dtCollectionIndexesAndFlowers.Select("Index = " & CollectionFirstIndex.ToString)
                Filter = "Index = " & CollectionSecondIndex.ToString & _
                         " AND TypeId = " & Row2("TypeId").ToString & _
                         " AND ColorId = " & Row2("ColorId").ToString & _
                         " AND GradeId = " & Row2("GradeId").ToString & _
                         " AND VarietyId = " & Row2("VarietyId").ToString & _
                         " AND Stems = " & Row2("Stems").ToString

                If dtCollectionIndexesAndFlowers.Select(Filter).Length > 0 Then
                    Dim r As DataRow
                    r = dtIndexes2.NewRow()
                    r("Index_1") = CollectionFirstIndex
                    r("Index_2") = CollectionSecondIndex
                    r("TypeId") = Row2("TypeId")
                    r("GradeId") = Row2("GradeId")
                    r("ColorId") = Row2("ColorId")
                    r("VarietyId") = Row2("VarietyId")
                    r("Stems") = Row2("Stems")
                    r("Checked") = False
                    dtIndexes2.Rows.Add(r)
                Else
                    ' One unmatched flower rejects the whole pair, but the loop continues over its
                    ' remaining flowers.
                    Result = False
                End If

            Next
            If Result Then
                For Each r As DataRow In dtIndexes2.Rows
                    dtCollectionIndexesWithEqualFlowerRecipes.ImportRow(r)
                    dtCollectionIndexesWithEqualFlowerRecipes.AcceptChanges()
                Next
            End If
        Next

        Return dtCollectionIndexesWithEqualFlowerRecipes

    End Function

    ''' <summary>
    ''' Returns True at the first combo row whose sub-recipe (florvaried = the row's FlowerCode,
    ''' ccod = the row's rccod) itself contains rows with an rccod. Issues one Bridezo query per row
    ''' until that happens, and returns False when no sub-recipe is a combo.
    ''' </summary>
    Protected Function IsComplexComboProduct(ByVal dtProductComponents As DataTable) As Boolean
        Dim StrSQLCommand As String
        Dim dtProductComponents2 As DataTable

        For Each ProductRow As DataRow In dtProductComponents.Rows
            StrSQLCommand = " SELECT variedad, florvaried, ccod, codigo, cantidad, rccod, gramos, tallos, bunches, porcentaje, " + _
                            " (codigo + variedad) AS FlowerCode " + _
                            " FROM Bridezo " & _
                            " WHERE (florvaried = " + Tools.Data.FoxproTools.FormatToFoxpro(ProductRow("FlowerCode").ToString().Trim(), TypeCode.String) + ") AND (ccod = " + Tools.Data.FoxproTools.FormatToFoxpro(ProductRow("rccod").ToString().Trim(), TypeCode.String) + ") "

            dtProductComponents2 = FoxproTools.GetFoxproDBFreeTable(StrSQLCommand, Me._BouquelliFilePath, "Bridezo.dbf")

            If dtProductComponents2.Select("rccod IS NOT NULL AND rccod <>''").Length > 0 Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Flattens nested combos recursively into dtComplexComboComponents. For each row, the
    ''' sub-recipe is fetched, and mixed flowers and recipes throw. A row pointing to a plain recipe
    ''' is copied with its bunches multiplied by the bunches of every combo level above it. A row
    ''' pointing to another combo is expanded by recursing with the multiplier increased. For
    ''' example, bunches 2, then 4, then a row with 3 pointing to a plain recipe, is copied with
    ''' bunches 24; cantidad is not scaled.
    ''' </summary>
    Protected Sub GetComplexComboProductComponents(ByVal ParentProductFlowerCode As String, ByVal ParentProductCCOD As String, ByVal dtProductComponents As DataTable, ByRef dtComplexComboComponents As DataTable)
        ' Only the top-level call finds Nothing here and creates an empty copy of the input
        ' schema. Recursive calls receive the same table by reference, so every level appends to
        ' one result.
        If dtComplexComboComponents Is Nothing Then
            dtComplexComboComponents = dtProductComponents.Clone
        End If
        Dim StrSQLCommand As String
        Dim dtProductComponents2 As DataTable
        For Each ProductRow As DataRow In dtProductComponents.Rows
            StrSQLCommand = " SELECT variedad, florvaried, ccod, codigo, cantidad, rccod, gramos, tallos, bunches, porcentaje, " + _
                            " (codigo + variedad) AS FlowerCode " + _
                            " FROM Bridezo " & _
                            " WHERE (florvaried = " + Tools.Data.FoxproTools.FormatToFoxpro(ProductRow("FlowerCode").ToString().Trim(), TypeCode.String) + ") AND (ccod = " + Tools.Data.FoxproTools.FormatToFoxpro(ProductRow("rccod").ToString().Trim(), TypeCode.String) + ") "

            dtProductComponents2 = FoxproTools.GetFoxproDBFreeTable(StrSQLCommand, Me._BouquelliFilePath, "Bridezo.dbf")

            'tests if there are bridezo recipes included into a combo product
            If dtProductComponents2.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") > 0 AndAlso _
               dtProductComponents2.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''") <> dtProductComponents2.Rows.Count Then
                'if there are bridezo recipes, necessarily all the components must be recipes (bouquelli) 
                Throw New Exception("Invalid '" + ProductRow("FlowerCode").ToString().Trim() + "-" + ProductRow("rccod").ToString().Trim() + "' product specification. There are flowers and recipes mixed up in a combo. (Bridezo)")
            End If

            If dtProductComponents2.Select("rccod IS NOT NULL AND rccod <>''").Length = 0 Then
                ' At the top level the multiplier is zero and becomes 1, so bunches stay as read.
                ' The source row is changed in place and accepted before ImportRow copies it.
                ProductRow("bunches") = ProductRow("bunches") * IIf(_TotalQuantity = 0, 1, _TotalQuantity)
                ProductRow.AcceptChanges()
                dtComplexComboComponents.ImportRow(ProductRow)
            Else
                ' The current multiplier is saved before the recursive call changes it: 0 becomes
                ' this row's bunches, any other value is multiplied by them. This keeps each row's
                ' multiplier independent of its siblings' subtrees.
                Dim ParentTotalQuantity As Integer = _TotalQuantity
                If _TotalQuantity = 0 Then
                    _TotalQuantity = ProductRow("Bunches")
                Else
                    _TotalQuantity = _TotalQuantity * ProductRow("Bunches")
                End If
                GetComplexComboProductComponents(ProductRow("FlowerCode").ToString().Trim(), ProductRow("rccod").ToString().Trim(), dtProductComponents2, dtComplexComboComponents)
                ' The recursive call ends by setting the field to zero, so the saved value must be
                ' put back before the next sibling row is processed.
                _TotalQuantity = ParentTotalQuantity
            End If
        Next
        ' Leaves the field at zero after every call, which the next top-level flattening needs in
        ' order to start with a multiplier of 1.
        _TotalQuantity = 0
    End Sub

    ''' <summary>
    ''' Chooses the product type from the upper-cased prefix of CodCaja: CB gives a consumer bunch,
    ''' BQ a mixed bouquet, and BR, BS or BP a rose bouquet, always with code "BR". Anything else,
    ''' including an empty string, is bulk. For example, "bs20" becomes "BR", Rose Bouquet.
    ''' </summary>
    Protected Function GetProductType(ByVal CodCaja As String) As ProductType
        Dim ProductType As New ProductType()
        If CodCaja.ToUpper().StartsWith("CB") Then
            ProductType.Code = "CB"
            ProductType.Id = ProductBaseType.ConsumerBunch
            ProductType.Name = "Consumer Bunch"
        ElseIf CodCaja.ToUpper().StartsWith("BQ") Then
            ProductType.Code = "BQ"
            ProductType.Id = ProductBaseType.MixBouquet
            ProductType.Name = "Mixed Bouquet"
        ElseIf CodCaja.ToUpper().StartsWith("BR") Or CodCaja.ToUpper().StartsWith("BS") Or CodCaja.ToUpper().StartsWith("BP") Then
            ProductType.Code = "BR"
            ProductType.Id = ProductBaseType.RoseBouquet
            ProductType.Name = "Rose Bouquet"
        Else
            ProductType.Code = "BK"
            ProductType.Id = ProductBaseType.Bulk
            ProductType.Name = "Bulk"
        End If

        Return ProductType

    End Function

#End Region

End Class
