' Substitutes the product on one sale order line and rewrites the line inside a single SQL
' transaction so it points at an edited recipe or combo. The method first refuses to run while
' GetRunningOrderLineProductsSustitutionProcesses reports a user, then records a substitution
' process and loads the line. An active product is cloned into a new inactive child and saved
' through DBManagerProducts; after that, the line's tblOrderLinesProducts rows and joined UPC
' strings are rebuilt, the changes are logged and follow-up recalculations run. SaveProduct runs
' before the transaction opens, and the Finally blocks release the process record on every exit
' after it was inserted.
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.General.BusinessEntities
Imports Newtonsoft.Json
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports System.Data.OleDb
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Integration.Core
Imports Newtonsoft.Json.Linq
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Companies.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "SaleOrder"

    Public Function SubstituteSaleOrderLine(ByVal Product As Products.BusinessEntities.Product, ByVal LineId As Integer, ByVal Comments As String) As Products.BusinessEntities.Product
        ' Set only after the substitution process record is inserted. The catch and Finally blocks
        ' test HasValue so they release only a record this call created.
        Dim processId As Integer?
        Dim errMessage As String
        Dim saleOrderLine As SaleOrderLine
        ' Per-stem price of the line under the Products model, derived from the line price and the
        ' product's stems per bunch. It is later multiplied by the combo's bunches to get price.
        Dim factor As Decimal
        ' Holds the Id of an active top-level product before the clone resets it to -1. It becomes
        ' the line's OriginalRecipeId when no other parent is known.
        Dim oldProductId As Integer
        Dim dborigin As New Products.DataAccess.DBManagerProducts(ConnString)
        Dim dbCustomer As New DBManagerCustomers(ConnString)
        Dim dbGeneral As DBManagerSettings
        Dim userModification As String
        Dim items As List(Of ModificationReportItem)
        Dim reportItem As ModificationReportItem
        ' The call takes no arguments, so the busy check is not tied to LineId. A non-blank result
        ' is the name of the user already running a substitution and blocks this call.
        Dim User As String = GetRunningOrderLineProductsSustitutionProcesses()
        Try
            ' Fast path for a standalone product save. With LineId -1 and an inactive product, no
            ' line, lock or transaction is involved; the saved product is returned directly.
            ' Product must not be Nothing because And evaluates both sides.
            If LineId = -1 And Product.LifeCycle = ProductLifeCycle.Inactive Then
                Product = dborigin.SaveProduct(Product)
                Return Product
            End If
            If (User Is Nothing OrElse User.Trim() = "") Then

                'Registro de que el producto se esta sustituyendo
                processId = InsertOrderLineProductsSustitutionProcesses(LineId, Product.CreatedBy.Trim())
                ' This connection and command carry every line write below, so they all commit or
                ' roll back together. They are disposed in the inner Finally.
                Dim connection As New SqlClient.SqlConnection(ConnString)
                Dim command As New SqlClient.SqlCommand
                Dim dbhardgoods As New JalriNo.Hardgoods.DataAccess.DBManagerHardgoods(connectionString)
                dbGeneral = New DBManagerSettings(connectionString)
                items = New List(Of ModificationReportItem)
                userModification = Product.ModifiedBy
                ' Becomes True only when an active product is cloned into a new inactive recipe.
                ' That later decides how the line's OriginalRecipeId is reset.
                Dim needcreateNewRecipe As Object = False
                Dim removeDuplicateComponent = False
                Dim productModel As ActiveProductModel
                ' The active product model selects both the pricing factor logic and how combo
                ' components and UPC data are written.
                productModel = dborigin.GetActiveProductModel
                Dim price As Decimal
                Dim bunches As Decimal
                Dim lineIds As New List(Of Integer)
                ' A negative LineId leaves saleOrderLine Nothing, and so does an Id with no
                ' matching row. Both cases return Nothing below, and the outer Finally still
                ' releases the process record.
                If LineId >= 0 Then
                    lineIds.Add(LineId)
                    If saleOrderLine Is Nothing Then
                        saleOrderLine = GetSaleOrderLines(lineIds).FirstOrDefault()
                    End If
                Else
                    saleOrderLine = Nothing
                End If

                If saleOrderLine Is Nothing Then
                    Return Nothing
                End If

                ' The line's bunches value is captured here before the line is rewritten.
                bunches = saleOrderLine.Bunches

                ' Example: Quantity 120 stems per box with component quantities 4 and 6 gives
                ' recipeBunches 10 and StemsPerBunch 12. A line price of 6 then gives factor 0.5.
                ' Components whose recipe Id is -1 do not count toward the bunches.
                If productModel = ActiveProductModel.Products Then
                    If Product.DefaultPackUnit = 1 Then
                        Dim StemsPerBox As Integer = Product.Quantity
                        Dim recipeBunches As Integer
                        For Each recipeComponent In Product.RecipeComponents
                            If recipeComponent.Recipe.Id <> -1 Then
                                recipeBunches = recipeBunches + recipeComponent.Quantity
                            End If
                        Next
                        Dim StemsPerBunch As Decimal = StemsPerBox / recipeBunches
                        factor = saleOrderLine.Price / StemsPerBunch
                    End If
                End If
                ' An active product is never modified in place. It is turned into a new inactive
                ' copy, with Id -1 so SaveProduct inserts it, and parented to the line's original
                ' recipe, or to the line's current product when there is none.
                If Product.LifeCycle = ProductLifeCycle.Active Then
                    needcreateNewRecipe = True

                    ' Only a product without a parent keeps its own Id as the fallback original. A
                    ' child product keeps its existing parent chain through ParentId.
                    If Product.ParentId = -1 Then
                        oldProductId = Product.Id
                    End If
                    Product.Id = -1
                    Product.LifeCycle = ProductLifeCycle.Inactive
                    If saleOrderLine.OriginalRecipeId <> -1 Then
                        Product.ParentId = saleOrderLine.OriginalRecipeId
                        'Consumer Markets Nueva Columna 
                        Product.ParentIsCombo = saleOrderLine.OriginalRecipeIsCombo
                    Else
                        Product.ParentId = saleOrderLine.Product.Id
                        Product.ParentIsCombo = saleOrderLine.Product.IsCombo
                    End If

                    ' Each component recipe is also reset to Id -1 and made inactive, so
                    ' SaveProduct creates fresh recipes. The active originals stay untouched.
                    For Each recipeComponent In Product.RecipeComponents
                        recipeComponent.Recipe.Id = -1
                        recipeComponent.Recipe.LifeCycle = ProductLifeCycle.Inactive
                    Next

                Else
                    ' An inactive product being edited again becomes its own parent when it has
                    ' none, so ParentId is never -1 for it after this point.
                    If Product.ParentId = -1 Then
                        Product.ParentId = Product.Id
                    End If
                End If

                ' Combos and multi-component products are prepared here. Under the Flowers model,
                ' the DefaultPackUnit of the product and of every component recipe is forced to 0
                ' before saving.
                If Product.IsCombo OrElse Product.RecipeComponents.Count > 1 Then
                    If Not Product.IsCombo And Product.RecipeComponents.Count > 1 And Product.DefaultPackUnit = 1 Then
                        removeDuplicateComponent = True
                    End If
                    If productModel = ActiveProductModel.Flowers Then
                        Product.DefaultPackUnit = 0
                    End If
                    For Each comp As Products.BusinessEntities.ThinRecipeComponent In Product.RecipeComponents
                        If productModel = ActiveProductModel.Flowers Then
                            comp.Recipe.DefaultPackUnit = 0
                        End If

                    Next
                End If

                ' The saved product replaces the local reference, so every write below uses the
                ' Ids assigned by SaveProduct, including the new recipe Ids of a cloned product.
                Product = dborigin.SaveProduct(Product)


                ' After cloning, the line's OriginalRecipeId follows the saved product's parent.
                ' It falls back to the pre-clone Id only when both the parent and the line's
                ' existing original are -1.
                If needcreateNewRecipe = True Then
                    If Product.ParentId = -1 And saleOrderLine.OriginalRecipeId = -1 Then
                        saleOrderLine.OriginalRecipeId = oldProductId
                    Else
                        saleOrderLine.OriginalRecipeId = Product.ParentId
                    End If
                End If

                'if exists more UPCProduct than in Product.RecipeComponents delete the old list
                If saleOrderLine.UPCProducts.Count > Product.RecipeComponents.Count Then
                    saleOrderLine.UPCProducts.Clear()
                End If
                For Each recipeComponent In Product.RecipeComponents

                    Dim RecipeId As Integer = recipeComponent.Recipe.Id
                    Dim RecipeName As String = recipeComponent.Recipe.Name.Trim()
                    Dim ind As Integer = 0


                    ' A result of 0 is taken to mean no specification carries this recipe name.
                    ind = FindProductNameInObject(RecipeName, saleOrderLine.UPCProducts)

                    ' A missing component gets a blank specification named after its recipe. After
                    ' this loop the list has at least one entry whenever the product has
                    ' components, which the non-combo branch relies on through UPCProducts(0).
                    If ind = 0 Then
                        Dim ProductSpecification As New ProductSpecification

                        ProductSpecification.UPCLabel.Name = RecipeName
                        saleOrderLine.UPCProducts.Add(ProductSpecification)
                    End If
                Next

                ' Every statement from here to the commit shares this transaction, so a failure in
                ' any of them undoes the box delete, the line updates and the component rows
                ' together.
                connection.Open()
                Dim transaction As SqlTransaction = connection.BeginTransaction
                command.Connection = connection
                command.Transaction = transaction
                Try
                    If Product IsNot Nothing Then
                        ' A changed box code reloads the box from hardgoods and deletes the line's
                        ' stored box row. The in-memory box is cleared so it matches the database.
                        If Product.Box.BoxCode <> saleOrderLine.Product.Box.BoxCode Then
                            Product.Box = dbhardgoods.GetBox(Product.Box.BoxCode)
                            DeleteSaleOrderLineBox(saleOrderLine.Id, command)
                            saleOrderLine.SaleOrderLineBox = Nothing
                        End If
                        ' All existing component rows of the line are removed first. Both branches
                        ' below then insert the full set again, so repeated substitutions do not
                        ' accumulate rows.
                        command.CommandText = "DELETE tblOrderLinesProducts WHERE LineId = " & LineId.ToString()
                        command.ExecuteNonQuery()
                        Dim strdefaultManufacture As String
                        Dim PackOrderLineProduct As String
                        Dim intProductNumberProductSO As String
                        Dim strNameProductSO As String
                        Dim manufacture As String
                        Dim manufactureUPCBox As String
                        Dim manufactureUPCBoxPullDate As String
                        Dim upcLabelName As String
                        Dim eliminar As Boolean ' Elimina Recetas duplicadas o si la linea es una combo.

                        If Product.IsCombo Then ' Ver si debo aplicar al vigente condicion o quitarla
                            Dim AllowChangeComboPackUnit As Boolean = False
                            ' The setting is converted with CBool, so a missing or non-Boolean
                            ' value throws. That failure rolls the transaction back through the
                            ' catch below.
                            AllowChangeComboPackUnit = CBool(dbGeneral.GetSalesSettings.Item("AllowChangeComboPackUnit"))

                            If Product IsNot Nothing Then
                                eliminar = False

                                Dim StemsPerBunch As Decimal
                                Dim StemsPerBox As Integer
                                Dim QuantityBunches As Decimal
                                Dim comboBunches As Integer


                                ' When DefaultPackUnit is 1, three values are read back from the
                                ' database. The variable named StemsPerBunch receives the line's
                                ' Price column and QuantityBunches receives its StemsPerBunch
                                ' column; the price update further down uses them in that sense.
                                If Product.DefaultPackUnit = 1 Then
                                    command.CommandText = " SELECT StemsPerBox FROM tblCombos WHERE ComboId = " & Product.Id.ToString()
                                    StemsPerBox = command.ExecuteScalar()
                                    command.CommandText = " SELECT Price FROM tblOrderLines  WHERE LineId = " & LineId.ToString()
                                    StemsPerBunch = command.ExecuteScalar
                                    command.CommandText = " SELECT StemsPerBunch FROM tblOrderLines  WHERE LineId = " & LineId.ToString()
                                    QuantityBunches = command.ExecuteScalar
                                    For Each recipeComponent In Product.RecipeComponents
                                        comboBunches = comboBunches + recipeComponent.Quantity
                                    Next
                                    ' Example: StemsPerBox 240 over component quantities totalling
                                    ' 20 gives 12. With factor 0.5, price becomes 6.
                                    Dim TotalQuantityBunches As Decimal = StemsPerBox / comboBunches

                                    price = factor * TotalQuantityBunches
                                End If

                                ' The line is pointed at the saved combo. Its ProductId takes the
                                ' product type Id, and RecipeId takes the combo Id. An empty
                                ' Comments argument stores NULL.
                                command.CommandText = "UPDATE tblOrderLines SET ProductId = " + Product.ProductType.Id.ToString + IIf(Comments <> "", ", Comments = " + DBManagerCommon.FormatSQLString(Comments), ", Comments = NULL ")
                                command.CommandText &= ", CostUnit = " & Product.DefaultPackUnit.ToString
                                command.CommandText &= ", RecipeId = " & Product.Id.ToString
                                command.CommandText &= ", IsCombo = " & "1"
                                command.CommandText &= ", PackUnit = " & "0"
                                command.CommandText += ", BoxCode = " + DBManagerCommon.FormatSQLString(Product.Box.BoxCode)
                                command.CommandText += ", Name = " + DBManagerCommon.FormatSQLString(Product.Name)
                                ' The saved product's parent is preferred, and the line's
                                ' OriginalRecipeId is used only when the product has no parent.
                                command.CommandText += IIf(Product.ParentId <> -1, ", OriginalRecipeId = " & Product.ParentId.ToString, ", OriginalRecipeId = " & saleOrderLine.OriginalRecipeId.ToString)
                                command.CommandText += ", OriginalRecipeIsCombo = " + DBManagerCommon.FormatSQLString(Product.ParentIsCombo)
                                ' Stems, Roses and Pack are computed in SQL from the combo rows
                                ' SaveProduct just wrote, by multiplying each combo recipe
                                ' quantity by its flower recipe stems. Missing rows yield 0
                                ' through ISNULL.
                                command.CommandText &= ", Stems = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) "
                                command.CommandText &= " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                                command.CommandText &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                                command.CommandText &= " WHERE ComboId = " & Product.Id.ToString() & "),0) "
                                command.CommandText &= ", Roses = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) "
                                command.CommandText &= " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                                command.CommandText &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                                command.CommandText &= " WHERE ComboId = " & Product.Id.ToString() & " AND tblFlowerRecipes.TypeId = 15), 0) "
                                command.CommandText &= ", Pack = ISNULL((SELECT SUM(tblComboRecipes.Quantity) "
                                command.CommandText &= " FROM tblComboRecipes WHERE ComboId = " & Product.Id.ToString() & "),0) "
                                command.CommandText &= " WHERE LineId = " & LineId.ToString()
                                command.ExecuteNonQuery()
                                If Product.DefaultPackUnit = 1 Then

                                    command.CommandText = ""
                                    ' The new price is recomputed from the pre-update Price and
                                    ' StemsPerBunch and the Stems value the previous statement
                                    ' just stored. Example: old Price 6 and StemsPerBunch 12 give
                                    ' 0.5 per stem; with 200 new Stems and 10 Bunches, Price
                                    ' becomes 10. InvariantCulture keeps a dot as the decimal
                                    ' separator in the SQL text. A Bunches value of 0 makes SQL
                                    ' Server raise a division error, which rolls everything back.
                                    command.CommandText &= " UPDATE tblOrderLines SET Price = ((" & StemsPerBunch.ToString(System.Globalization.CultureInfo.InvariantCulture) & " / " & QuantityBunches.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") *  Stems) / Bunches WHERE LineId = " & LineId.ToString()
                                    command.ExecuteNonQuery()
                                End If


                                Dim CantProduct As Integer = 0
                                Dim internalUnitPrice As Integer = 0
                                Dim TotalQuantity As Integer = 0
                                ' The sequence numbers of the inserted component rows start at 1
                                ' and rise only when a row is actually inserted.
                                Dim consecutivo As Integer = 1

                                If productModel = ActiveProductModel.Flowers Then
                                    ' The loop runs once per component and hands back the
                                    ' separator string each time. Components and UPC
                                    ' specifications are matched purely by position through
                                    ' CantProduct.
                                    For Each recipeComponent As String In ArrayList.Repeat("¦", Product.RecipeComponents.Count)
                                        If saleOrderLine.UPCProducts IsNot Nothing Then
                                            ' A component whose position has no UPC specification
                                            ' gets no inserted row. It still receives an empty
                                            ' slot in every joined string.
                                            If CantProduct < saleOrderLine.UPCProducts.Count Then
                                                strNameProductSO &= saleOrderLine.UPCProducts(CantProduct).UPCLabel.Number.Trim
                                                strdefaultManufacture &= saleOrderLine.UPCProducts(CantProduct).UPCLabel.PullDate.Trim
                                                PackOrderLineProduct &= saleOrderLine.UPCProducts(CantProduct).UPCLabel.RetailPrice.Trim
                                                ' Any exception while reading the specification's
                                                ' product name, for example when it has no product,
                                                ' falls back to the UPC label name.
                                                Try
                                                    intProductNumberProductSO &= saleOrderLine.UPCProducts(CantProduct).Product.Name.Trim
                                                    upcLabelName = saleOrderLine.UPCProducts(CantProduct).Product.Name.Trim
                                                Catch ex As Exception
                                                    intProductNumberProductSO &= saleOrderLine.UPCProducts(CantProduct).UPCLabel.Name.Trim
                                                    upcLabelName = saleOrderLine.UPCProducts(CantProduct).UPCLabel.Name.Trim
                                                End Try
                                                ' The specification's product Pack is preferred as
                                                ' the per-box quantity. Its Quantity is used when
                                                ' reading Pack throws.
                                                Try
                                                    internalUnitPrice = saleOrderLine.UPCProducts(CantProduct).Product.Pack
                                                Catch ex As Exception
                                                    internalUnitPrice = saleOrderLine.UPCProducts(CantProduct).Product.Quantity
                                                End Try

                                                ' Example: 4 boxes with 12 units each give a
                                                ' TotalQuantity of 48 for the inserted row.
                                                TotalQuantity = saleOrderLine.Boxes * internalUnitPrice

                                                'Se Realiza el Insert en el tblOrderlinesProduct
                                                command.CommandText = "INSERT INTO tblOrderLinesProducts ( "
                                                command.CommandText &= " LineId, RecipeId, ComboId, Quantity, UPCName "
                                                command.CommandText &= ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity) VALUES ( "
                                                command.CommandText &= saleOrderLine.Id.ToString() & ", "
                                                ' The RecipeId comes from the component at the same
                                                ' position as the UPC specification, and ComboId is
                                                ' the saved combo.
                                                command.CommandText &= Product.RecipeComponents(CantProduct).Recipe.Id.ToString() & ", "
                                                command.CommandText &= Product.Id.ToString() & ", "
                                                command.CommandText += DBManagerCommon.FormatSQLString(internalUnitPrice) + ","
                                                command.CommandText += DBManagerCommon.FormatSQLString(upcLabelName) + ", "
                                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(CantProduct).UPCLabel.Number) + ", "
                                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(CantProduct).UPCLabel.PullDate) + ", "
                                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(CantProduct).UPCLabel.RetailPrice) + ", "
                                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.SKU) + ", "
                                                command.CommandText &= "NULL, "
                                                command.CommandText += DBManagerCommon.FormatSQLString(consecutivo) + ", "
                                                command.CommandText += DBManagerCommon.FormatSQLString(TotalQuantity)
                                                command.CommandText &= ")"
                                                command.ExecuteNonQuery()
                                                consecutivo += 1

                                            End If
                                        End If
                                        ' One separator is appended per component, whether or not
                                        ' a row was inserted. Example: three components with two
                                        ' specifications give slots like "A¦B¦¦", so positions
                                        ' stay aligned with components.
                                        strNameProductSO &= recipeComponent
                                        strdefaultManufacture &= recipeComponent
                                        PackOrderLineProduct &= recipeComponent
                                        intProductNumberProductSO &= recipeComponent
                                        CantProduct += 1
                                    Next


                                Else
                                    ' Both box-level values start as empty strings. Each is filled
                                    ' once, from the first component that supplies a non-empty
                                    ' value.
                                    manufactureUPCBox = ""
                                    manufactureUPCBoxPullDate = String.Empty
                                    ' The result is filtered with row expressions on RecipeId and
                                    ' Name, and each matching row's Value column gives the UPC,
                                    ' product name, pull date or retail price.
                                    Dim recipeUpc = dborigin.GetUpcProductInfo(Product.Id, Nothing)
                                    For Each recipeComponent In Product.RecipeComponents
                                        Dim UpcName As String = ""
                                        Dim PullDate As String = ""
                                        Dim Retailprice As String = ""
                                        Dim ProductName As String = ""

                                        ' UPC values are looked up only for component recipes
                                        ' whose hardgood recipe has a part of subtype "UPC LABEL",
                                        ' compared in upper case. Other components keep empty
                                        ' values, but both branches still append one slot and
                                        ' insert one row for them.
                                        Dim hardgoods As Object = recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents.Where(Function(item) item.Hardgood.HardgoodType.HardgoodSubType.Name.ToUpper = "UPC LABEL").[Select](Function(item) item).ToList()
                                        If hardgoods.Count > 0 Then
                                            Dim comp As ThinHardgoodComponent = hardgoods(0)

                                            Dim _recipeId = recipeComponent.Recipe.Id
                                            Dim recipeUpcProduct = recipeUpc.Select($"RecipeId = {_recipeId} And Name='Upc'").FirstOrDefault()
                                            Dim recipeProductName = recipeUpc.Select($"RecipeId = {_recipeId} And Name='Name'").FirstOrDefault()
                                            Dim recipePullDate = recipeUpc.Select($"RecipeId = {_recipeId} And Name='PullDate'").FirstOrDefault()
                                            Dim recipeRetailPrice = recipeUpc.Select($"RecipeId = {_recipeId} And Name='RetailPrice'").FirstOrDefault()
                                            If (recipeUpcProduct IsNot Nothing) Then UpcName = recipeUpcProduct("Value").ToString()
                                            If (recipeProductName IsNot Nothing) Then ProductName = recipeProductName("Value").ToString()
                                            If (recipePullDate IsNot Nothing) Then PullDate = recipePullDate("Value").ToString()
                                            If (recipeRetailPrice IsNot Nothing) Then Retailprice = recipeRetailPrice("Value").ToString()

                                            strNameProductSO &= UpcName.Trim ' UPC
                                            strdefaultManufacture &= PullDate.Trim 'Pull Date
                                            PackOrderLineProduct &= Retailprice.Trim 'RetailPrice
                                            intProductNumberProductSO &= ProductName.Trim ' Nombre del Producto 
                                            manufacture &= recipeComponent.Recipe.Name.ToString().Trim ' Manufacture
                                            ' The box UPC ends up as the first non-empty UPC among
                                            ' the components, because later components cannot
                                            ' overwrite a filled value.
                                            If manufactureUPCBox IsNot Nothing Then
                                                If manufactureUPCBox = String.Empty Then
                                                    manufactureUPCBox = UpcName.Trim
                                                End If
                                            End If

                                            ' The variable named manufactureUPCBoxPullDate is
                                            ' filled from the retail price, and it is written
                                            ' below to the RetailPriceBox column.
                                            If manufactureUPCBoxPullDate IsNot Nothing Then
                                                If manufactureUPCBoxPullDate = String.Empty Then
                                                    manufactureUPCBoxPullDate = Retailprice.Trim
                                                End If
                                            End If

                                            strNameProductSO &= "¦"
                                            strdefaultManufacture &= "¦"
                                            PackOrderLineProduct &= "¦"
                                            intProductNumberProductSO &= "¦"
                                            manufacture &= "¦"
                                            internalUnitPrice = recipeComponent.Quantity
                                            TotalQuantity = saleOrderLine.Boxes * internalUnitPrice
                                        Else
                                            strNameProductSO &= UpcName.Trim ' UPC
                                            strdefaultManufacture &= PullDate.Trim 'Pull Date
                                            PackOrderLineProduct &= Retailprice.Trim 'RetailPrice
                                            intProductNumberProductSO &= ProductName.Trim ' Nombre del Producto 
                                            manufacture &= recipeComponent.Recipe.Name.ToString().Trim ' Manufacture
                                            If manufactureUPCBox IsNot Nothing Then
                                                If manufactureUPCBox = String.Empty Then
                                                    manufactureUPCBox = UpcName.Trim
                                                End If
                                            End If

                                            If manufactureUPCBoxPullDate IsNot Nothing Then
                                                If manufactureUPCBoxPullDate = String.Empty Then
                                                    manufactureUPCBoxPullDate = Retailprice.Trim
                                                End If
                                            End If

                                            strNameProductSO &= "¦"
                                            strdefaultManufacture &= "¦"
                                            PackOrderLineProduct &= "¦"
                                            intProductNumberProductSO &= "¦"
                                            manufacture &= "¦"
                                            internalUnitPrice = recipeComponent.Quantity
                                            TotalQuantity = saleOrderLine.Boxes * internalUnitPrice
                                        End If
                                        'Se Realiza el Insert en el tblOrderlinesProduct
                                        command.CommandText = "INSERT INTO tblOrderLinesProducts ( "
                                        command.CommandText &= " LineId, RecipeId, ComboId, Quantity, UPCName "
                                        command.CommandText &= ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity, AlternativeUPCName) VALUES ( "
                                        command.CommandText &= saleOrderLine.Id.ToString() & ", "
                                        ' In this model, each row stores the component's own
                                        ' recipe and quantity, the recipe name as UPCName and the
                                        ' looked-up product name as AlternativeUPCName. The row's
                                        ' sequence number is taken from the component.
                                        command.CommandText &= recipeComponent.Recipe.Id.ToString() & ", "
                                        command.CommandText &= Product.Id.ToString() & ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(internalUnitPrice) + ","
                                        command.CommandText += DBManagerCommon.FormatSQLString(recipeComponent.Recipe.Name) + ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(UpcName) + ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(PullDate) + ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(Retailprice) + ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.SKU) + ", "
                                        command.CommandText &= "NULL, "
                                        command.CommandText += DBManagerCommon.FormatSQLString(recipeComponent.SequenceNumber) + ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(TotalQuantity) + ", "
                                        command.CommandText += DBManagerCommon.FormatSQLString(ProductName)
                                        command.CommandText &= ")"
                                        command.ExecuteNonQuery()

                                    Next

                                End If

                                Dim CustomerId As Integer

                                ' The customer is resolved from the order to decide whether the
                                ' box UPC may be overwritten.
                                CustomerId = dbCustomer.GetCustomerIdByOrderId(saleOrderLine.OrderId)


                                command.CommandText = "SELECT AllowUPCEdition FROM tblCustomers WHERE CustomerId = @CustomerId"
                                command.Parameters.AddWithValue("@CustomerId", CustomerId)
                                Dim allowUPCEdition As Boolean = command.ExecuteScalar()
                                ' The parameter is cleared right away because the same command
                                ' object is reused for the concatenated statements that follow.
                                command.Parameters.Clear()

                                command.CommandText = "UPDATE tblOrderLines SET "
                                ' The joined strings are written to the line, each holding one
                                ' slot per component. The UPCBox column is written only when the
                                ' customer does not allow UPC edition, so a box UPC the customer
                                ' edited is kept.
                                command.CommandText += " UPC = " + DBManagerCommon.FormatSQLString(strNameProductSO)
                                command.CommandText += ", PullDate = " + DBManagerCommon.FormatSQLString(strdefaultManufacture)
                                command.CommandText += ", RetailPrice = " + DBManagerCommon.FormatSQLString(PackOrderLineProduct)
                                command.CommandText += ", RetailPriceBox = " + DBManagerCommon.FormatSQLString(manufactureUPCBoxPullDate)
                                command.CommandText += ", UPCName = " + DBManagerCommon.FormatSQLString(manufacture)
                                If Not allowUPCEdition Then
                                    command.CommandText += ", UPCBox = " + DBManagerCommon.FormatSQLString(manufactureUPCBox)
                                End If
                                command.CommandText &= " WHERE LineId = " & LineId.ToString()


                                command.ExecuteNonQuery()
                            End If
                        Else

                            Dim packOrderLine As Integer = 0
                            Dim TotalQuantity As Integer = 0
                            'Updating sales order line
                            If Product.RecipeComponents.Count > 0 AndAlso Product.RecipeComponents(0).Recipe IsNot Nothing Then
                                ' For a non-combo product, the line takes the first component's
                                ' recipe and product type, with IsCombo 0 and Pack from the
                                ' product. Stems and Roses are summed from that one recipe's
                                ' flower rows. When there is no first recipe, neither the line nor
                                ' any component row is written.
                                command.CommandText = "UPDATE tblOrderLines Set ProductId = " + Product.RecipeComponents(0).Recipe.ProductType.Id.ToString() + IIf(Comments <> "", ", Comments = " + DBManagerCommon.FormatSQLString(Comments), ", Comments = NULL ") +
                                    ", RecipeId = " + Product.RecipeComponents(0).Recipe.Id.ToString() +
                                    ", IsCombo = 0" +
                                    ", BoxCode = " + DBManagerCommon.FormatSQLString(Product.Box.BoxCode) +
                                    ", Name = " + DBManagerCommon.FormatSQLString(Product.Name) +
                                    ", OriginalRecipeId = " + saleOrderLine.OriginalRecipeId.ToString +
                                    ", OriginalRecipeIsCombo = " + DBManagerCommon.FormatSQLString(Product.ParentIsCombo) +
                                    ", Pack = " + Product.Pack.ToString() +
                                    ", Stems = ISNULL((Select SUM(tblFlowerRecipes.Stems) As Stems " +
                                    " FROM tblRecipes INNER JOIN tblFlowerRecipes On tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " +
                                    " WHERE tblRecipes.RecipeId = " + Product.RecipeComponents(0).Recipe.Id.ToString() + "), 0) " +
                                    ", Roses = ISNULL((Select SUM(tblFlowerRecipes.Stems) As Stems" +
                                    " FROM tblRecipes INNER JOIN tblFlowerRecipes On tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId" +
                                    " WHERE tblRecipes.RecipeId = " + Product.RecipeComponents(0).Recipe.Id.ToString() + " And tblFlowerRecipes.TypeId = 15), 0) " +
                                    " WHERE LineId = " + LineId.ToString()
                                command.ExecuteNonQuery()

                                ' The quantity and UPC data come from the first UPC specification,
                                ' which the reconciliation loop above guarantees exists when there
                                ' are components.
                                packOrderLine = saleOrderLine.UPCProducts(0).Product.Pack
                                TotalQuantity = saleOrderLine.Boxes * packOrderLine

                                'Se Realiza el Insert en el tblOrderlinesProduct
                                command.CommandText = "INSERT INTO tblOrderLinesProducts ( "
                                command.CommandText &= " LineId, RecipeId, ComboId, Quantity, UPCName "
                                command.CommandText &= ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity) VALUES ( "
                                command.CommandText &= saleOrderLine.Id.ToString() & ", "
                                command.CommandText &= Product.RecipeComponents(0).Recipe.Id.ToString() & ", "
                                ' A single component row is inserted with a NULL ComboId, marking
                                ' it as belonging to a plain recipe line.
                                command.CommandText &= "NULL, "
                                command.CommandText += DBManagerCommon.FormatSQLString(packOrderLine) + ","
                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(0).Product.Name) + ", "
                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(0).UPCLabel.Number) + ", "
                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(0).UPCLabel.PullDate) + ", "
                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(0).UPCLabel.RetailPrice) + ", "
                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.SKU) + ", "
                                command.CommandText &= "NULL, "
                                command.CommandText += DBManagerCommon.FormatSQLString(saleOrderLine.UPCProducts(0).SequenceNumber) + ", "
                                command.CommandText += DBManagerCommon.FormatSQLString(TotalQuantity)
                                command.CommandText &= ")"
                                command.ExecuteNonQuery()

                            End If

                        End If
                        ' Modification log entries are built for the order. The first always
                        ' records the substitution, comparing the line's pre-substitution product
                        ' Id with the combo Id or the first component recipe Id.
                        If Product IsNot Nothing Then
                            Dim ProductFlorida As String
                            reportItem = New ModificationReportItem
                            reportItem.Id = saleOrderLine.OrderId
                            reportItem.FieldName = "Sale Order Line Product Substituted"
                            reportItem.OldValue = "Recipe: " & saleOrderLine.Product.Id.ToString()
                            reportItem.CreatedBy = userModification
                            If Product.IsCombo Then
                                reportItem.NewValue = "Recipe: " & Product.Id.ToString()
                            Else
                                If Product.RecipeComponents.Count > 0 AndAlso Product.RecipeComponents(0).Recipe IsNot Nothing Then
                                    reportItem.NewValue = "Recipe: " & Product.RecipeComponents(0).Recipe.Id.ToString()
                                End If
                            End If
                            reportItem.LineId = saleOrderLine.Id
                            items.Add(reportItem)
                            ' Nothing is treated as empty and both sides are trimmed. Changing
                            ' only surrounding spaces therefore logs no comment change.
                            If If(Comments, "").Trim <> If(saleOrderLine.Comments, "").Trim Then
                                ' Product code written to the log: the category code, a dash, and
                                ' the old product Id padded to at least five digits. Example: Id
                                ' 42 gives "<code>-00042".
                                ProductFlorida = GetProductCategoryCode(saleOrderLine.Product.ProductType.Id) & "-" & Format$(saleOrderLine.Product.Id, "#00000")
                                reportItem = New ModificationReportItem
                                reportItem.Id = saleOrderLine.OrderId
                                reportItem.LineId = saleOrderLine.Id
                                reportItem.Product = ProductFlorida
                                reportItem.FieldName = "Comments"
                                reportItem.OldValue = If(saleOrderLine.Comments, "").Trim
                                reportItem.NewValue = If(Comments, "").Trim
                                reportItem.CreatedBy = userModification
                                items.Add(reportItem)
                            End If
                            ' Each differing header field adds its own entry, comparing the saved
                            ' product with the line's product as loaded before substitution.
                            If Product.IntegrationCode <> saleOrderLine.Product.IntegrationCode Then
                                ProductFlorida = GetProductCategoryCode(saleOrderLine.Product.ProductType.Id) & "-" & Format$(saleOrderLine.Product.Id, "#00000")
                                reportItem = ModificarEncabezados(Product, saleOrderLine, reportItem, ProductFlorida, "IntegrationCode", saleOrderLine.Product.IntegrationCode, Product.IntegrationCode, userModification)
                                items.Add(reportItem)
                            End If
                            If Product.Name <> saleOrderLine.Product.Name Then
                                ProductFlorida = GetProductCategoryCode(saleOrderLine.Product.ProductType.Id) & "-" & Format$(saleOrderLine.Product.Id, "#00000")
                                reportItem = ModificarEncabezados(Product, saleOrderLine, reportItem, ProductFlorida, "Name", saleOrderLine.Product.Name, Product.Name, userModification)
                                items.Add(reportItem)
                            End If
                            If Product.DefaultManufacture <> saleOrderLine.Product.DefaultManufacture Then
                                ProductFlorida = GetProductCategoryCode(saleOrderLine.Product.ProductType.Id) & "-" & Format$(saleOrderLine.Product.Id, "#00000")
                                reportItem = ModificarEncabezados(Product, saleOrderLine, reportItem, ProductFlorida, "DefaultManufacture", saleOrderLine.Product.DefaultManufacture, Product.DefaultManufacture, userModification)
                                items.Add(reportItem)
                            End If

                            If Product.Box.BoxCode <> saleOrderLine.Product.Box.BoxCode Then
                                ProductFlorida = GetProductCategoryCode(saleOrderLine.Product.ProductType.Id) & "-" & Format$(saleOrderLine.Product.Id, "#00000")
                                reportItem = ModificarEncabezados(Product, saleOrderLine, reportItem, ProductFlorida, "BoxCode", saleOrderLine.Product.Box.BoxCode, Product.Box.BoxCode, userModification)
                                items.Add(reportItem)
                            End If

                            ' The log is written through the shared command, so it commits or
                            ' rolls back with the line changes.
                            SaveModificationReportItems(items, command)
                        End If

                        ' The production planning lines are recalculated only when both the
                        ' CompanyTypeId setting and the order's SalesProgram equal 2.
                        ' Integer.Parse throws if the order has no SalesProgram value, which rolls
                        ' everything back.
                        If CType(dbGeneral.GetGeneralSettings.Item("CompanyTypeId").ToString(), Double) = 2 Then
                            Dim salesProgram As Integer
                            Dim strSQL1 As String = " SELECT SalesProgram FROM tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId WHERE tblOrderLines.LineId = " & LineId.ToString()
                            command.CommandText = strSQL1

                            salesProgram = Integer.Parse(command.ExecuteScalar())
                            If salesProgram = 2 Then
                                RecalculateProductionPlanningOrderLines(LineId, userModification, Product.Id, command)
                            End If
                        End If

                        ' The product order line is refreshed from the sale order line as the last
                        ' step, on the same transaction, so it sees all the writes above.
                        UpdateProductOrderLineFromSaleOrderLine(New List(Of Integer)({LineId}), command)


                        transaction.Commit()
                    Else
                        ' A Nothing result from SaveProduct is routed into the catch below so the
                        ' transaction is rolled back.
                        Throw New Exception
                    End If
                Catch ex As Exception
                    ' The process record is released before rolling back. The outer Finally also
                    ' checks processId and calls the release again.
                    If processId.HasValue Then
                        UpdateOrderLineProductsSustitutionProcesses(processId.Value)
                    End If
                    ' The rollback undoes every statement since BeginTransaction. The exception is
                    ' then rethrown to the outer catch, which wraps its message.
                    transaction.Rollback()
                    Throw ex
                Finally
                    ' The connection and command are always closed and disposed, whether the
                    ' transaction committed or rolled back.
                    connection.Close()
                    connection.Dispose()
                    command.Dispose()
                End Try
            Else
                'Envia el mensaje de error al usuario que esta guardando
                errMessage = "The User '" & User.ToString() & "' is working on this page, please try again later."
                ' A bare exception is thrown here only to reach the outer catch, which raises it
                ' again carrying errMessage, so the caller sees which user holds the page.
                Throw New Exception
            End If
        Catch ex As Exception
            ' Every failure path discards the product reference and surfaces a new exception, so
            ' callers never receive a partially substituted product.
            Product = Nothing
            ' For failures other than the busy case, errMessage is still Nothing. VB compares
            ' Nothing as equal to "", so both tests are False and the original message is rethrown
            ' instead.
            If errMessage IsNot Nothing Or errMessage <> "" Then
                Throw New Exception(errMessage)
            Else
                Throw New Exception(ex.Message)
            End If

        Finally
            ' Runs on every exit after the process record was inserted, including success, the
            ' early Return Nothing and failures, so the line is not left marked as being
            ' substituted.
            If processId.HasValue Then
                UpdateOrderLineProductsSustitutionProcesses(processId.Value)
            End If
        End Try
        ' Returns the product as saved by SaveProduct, carrying the new Ids when an active product
        ' was cloned.
        Return Product

    End Function

#End Region

End Class
