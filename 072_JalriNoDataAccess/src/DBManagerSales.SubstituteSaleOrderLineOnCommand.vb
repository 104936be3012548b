' Replaces the product on an existing sale order line with a substitute, running every SQL
' statement through the SqlCommand the caller passes in. A process record is checked and inserted
' first so that only one substitution works at a time, and the Finally block releases it on every
' exit once it exists. The product is saved through DBManagerProducts, with committed products
' first reset to new plan products. The line's tblOrderLinesProducts rows are then deleted and
' rebuilt, and the tblOrderLines row is rewritten with recipe, stem, pack, price and ¦-separated
' UPC data. Changes are logged as modification report items, and one company type also regenerates
' production planning for the line.
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common
Imports System.Data.SqlClient
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports LZStringCSharp
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports JalriNo.Hardgoods.BusinessEntities

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region " Functions "

    ''' <summary>
    ''' Returns the saved product, or Nothing when LineId is negative outside the plan-only shortcut
    ''' or when no order line is found. Any failure surfaces as a new Exception that carries only a
    ''' message: either the busy-user text or the inner exception's message. Command needs an open
    ''' connection, because the method only sets CommandText and executes it. The caller therefore
    ''' decides the connection and any transaction scope.
    ''' </summary>
    Public Function SubstituteSaleOrderLine(Product As Product, LineId As Integer, Comments As String, Command As SqlCommand) As Product

        Dim oDBManagerProducts As New Products.DataAccess.DBManagerProducts(ConnString)
        Dim ErrorMessage As String = Nothing
        Dim ProcessId As Nullable(Of Integer) = Nothing
        ' This is read before anything else, even before the plan-only shortcut. A non-empty value
        ' is treated below as another user's running substitution and is placed in the error
        ' message.
        Dim ActualProcessId As String = GetOrEndRunningOrderLineProductsSustitutionProcesses()

        Try
            ' A plan product not yet tied to a line (LineId -1) is only saved and returned. No
            ' process record is created, so the Finally block has nothing to release.
            If LineId = -1 And Product.LifeCycle = ProductLifeCycle.Plan Then
                Product = oDBManagerProducts.SaveProduct(Product)
                Return Product
            End If

            ' The work proceeds only when no other substitution is reported as running. Otherwise
            ' control jumps to the Else branch and raises the busy message.
            If ActualProcessId Is Nothing OrElse ActualProcessId.Trim() = "" Then
                Dim OrderLine As SaleOrderLine = Nothing
                ' ProcessId is what the inner Catch and the outer Finally use to close the process
                ' record. It is assigned before any later step that can throw, so every failure
                ' after this point still releases it.
                ProcessId = InsertOrderLineProductsSustitutionProcesses(LineId, Product.CreatedBy.Trim())
                Dim oDBManagerSettings As New DBManagerSettings(connectionString)
                Dim ModificationReportItems As New List(Of ModificationReportItem)
                Dim ModificationReportItem As ModificationReportItem
                Dim ModifiedBy As String = Product.ModifiedBy
                Dim NuevoCodigoIntegracion As String
                Dim NewParentId As Integer
                Dim NewPrice As Decimal = 0
                Dim TotalRecipeStems As Integer = 0
                Dim OriginalBunches As Decimal
                Dim OldActiveProductModel As Object = False
                Dim IsMixedBox As Boolean = False
                Dim Pack As Integer
                Dim StemsPerBunch As Decimal
                Dim Price As Decimal
                Dim StemsPerBox As Integer
                Dim LineQuantity As Decimal = 0
                Dim UPC As String = Nothing
                Dim PullDate As String = Nothing
                Dim RetailPrice As String = Nothing
                Dim UPCName As String = Nothing
                Dim UPCNumber As String = Nothing
                ' The active product model is read once and drives three choices: the per-unit
                ' price at the start, pack-unit zeroing before saving, and which of the two
                ' detail-row branches writes tblOrderLinesProducts.
                Dim CurrentProductModel As ActiveProductModel = oDBManagerProducts.GetActiveProductModel()
                Dim Lines As New List(Of Integer)
                ' The process record is already inserted at this point. Even the Return Nothing
                ' below, taken for a negative LineId or a missing line, passes through Finally and
                ' releases it.
                If LineId >= 0 Then
                    Lines.Add(LineId)
                    If OrderLine Is Nothing Then
                        OrderLine = GetSaleOrderLines(Lines).FirstOrDefault()
                    End If
                Else
                    OrderLine = Nothing
                End If
                If OrderLine Is Nothing Then
                    Return Nothing
                End If
                OriginalBunches = OrderLine.Bunches
                ' Under the PackUnitOptional model with DefaultPackUnit 1, the per-unit quantity
                ' is the product quantity divided by the stems of the saved components. Components
                ' whose recipe Id is -1 are left out of the total.
                If CurrentProductModel = ActiveProductModel.PackUnitOptional Then
                    If Product.DefaultPackUnit = 1 Then
                        Pack = Product.Quantity
                        For Each RecipeComponent In Product.RecipeComponents
                            If RecipeComponent.Recipe.Id <> -1 Then
                                TotalRecipeStems += RecipeComponent.Quantity
                            End If
                        Next
                        ' Example: Quantity 12 with saved components of 4 and 2 stems gives
                        ' TotalRecipeStems 6 and LineQuantity 2. NewPrice is then the line price
                        ' halved, so 10 becomes 5.
                        LineQuantity = Pack / TotalRecipeStems
                        NewPrice = OrderLine.Price / Convert.ToDouble(LineQuantity)
                    End If
                End If
                ' A committed product is not saved under its own Id. Its Id and every component's
                ' Id are reset to -1 and the lifecycle set to Plan, so SaveProduct receives it as
                ' a plan product. Its ParentId points at the line's original recipe when one is
                ' recorded, otherwise at the line's current product.
                If Product.LifeCycle = ProductLifeCycle.Committed Then
                    OldActiveProductModel = True
                    ' The product's own Id is kept in NewParentId before it is overwritten. It
                    ' serves as the OriginalRecipeId fallback after saving.
                    If Product.ParentId = -1 Then
                        NewParentId = Product.Id
                    End If
                    Product.Id = -1
                    Product.LifeCycle = ProductLifeCycle.Plan
                    If OrderLine.OriginalRecipeId <> -1 Then
                        Product.ParentId = OrderLine.OriginalRecipeId
                        Product.ParentIsCombo = OrderLine.OriginalRecipeIsCombo
                    Else
                        Product.ParentId = OrderLine.Product.Id
                        Product.ParentIsCombo = OrderLine.Product.IsCombo
                    End If

                    For Each RecipeComponent In Product.RecipeComponents
                        RecipeComponent.Recipe.Id = -1
                        RecipeComponent.Recipe.LifeCycle = ProductLifeCycle.Plan
                    Next
                Else
                    ' A plan product without a parent becomes its own parent. On this path
                    ' ParentId therefore stays -1 only if the Id itself is -1.
                    If Product.ParentId = -1 Then
                        Product.ParentId = Product.Id
                    End If
                End If
                ' For combos and multi-component products, a non-combo with several components and
                ' DefaultPackUnit 1 is flagged as a mixed box. Under the UnitOnly model the pack
                ' unit is also zeroed on the product and on each component before saving.
                If Product.IsCombo OrElse Product.RecipeComponents.Count > 1 Then

                    If Product.IsCombo = False AndAlso Product.RecipeComponents.Count > 1 AndAlso Product.DefaultPackUnit = 1 Then
                        IsMixedBox = True
                    End If

                    If CurrentProductModel = ActiveProductModel.UnitOnly Then
                        Product.DefaultPackUnit = 0
                    End If
                    For Each RecipeComponent In Product.RecipeComponents
                        If CurrentProductModel = ActiveProductModel.UnitOnly Then
                            RecipeComponent.Recipe.DefaultPackUnit = 0
                        End If
                    Next
                End If
                ' The result of SaveProduct replaces Product. Every Id used from here on,
                ' including the combo Id, component recipe Ids and ParentId, comes from the saved
                ' copy.
                Product = oDBManagerProducts.SaveProduct(Product)
                ' The line's in-memory OriginalRecipeId changes only after a committed product was
                ' reset. It takes the saved ParentId, or NewParentId when both the saved ParentId
                ' and the line's value are -1. The non-combo UPDATE below writes this value.
                If OldActiveProductModel = True Then
                    If Product.ParentId = -1 And OrderLine.OriginalRecipeId = -1 Then
                        OrderLine.OriginalRecipeId = NewParentId
                    Else
                        OrderLine.OriginalRecipeId = Product.ParentId
                    End If
                End If
                ' When the line has more UPC entries than the product has components, the old list
                ' is discarded. The list is then rebuilt from the new component names below.
                If OrderLine.UPCProducts.Count > Product.RecipeComponents.Count Then
                    OrderLine.UPCProducts.Clear()
                End If
                ' Agregar Contenido de los Productos.
                For Each RecipeComponent In Product.RecipeComponents
                    Dim RecipeComponentId = RecipeComponent.Recipe.Id
                    Dim RecipeComponentProductName = RecipeComponent.Recipe.Name.Trim()
                    Dim index As Integer = 0
                    ' A result of 0 is taken to mean the component name is absent, and a
                    ' specification holding only that name is appended. Afterwards the list has at
                    ' least one entry whenever the product has a component.
                    index = FindProductNameInObject(RecipeComponentProductName, OrderLine.UPCProducts)
                    If index = 0 Then
                        Dim AggregateProductSpecification As New ProductSpecification
                        AggregateProductSpecification.UPCLabel.Name = RecipeComponentProductName
                        OrderLine.UPCProducts.Add(AggregateProductSpecification)
                    End If
                Next
                ' FIN - Agregar Contenido de los Productos.
                Try
                    If Not Product Is Nothing Then
                        ' All detail rows for the line are removed first. The inserts below
                        ' therefore rebuild them from scratch rather than adding to the old ones.
                        Command.CommandText = "DELETE tblOrderLinesProducts " + _
                            "WHERE LineId = " + LineId.ToString()
                        Command.ExecuteNonQuery()
                        If Product.IsCombo Then
                            Dim AllowChangeComboPackUnit As Boolean = Nothing
                            AllowChangeComboPackUnit = CBool(oDBManagerSettings.GetSalesSettings().Item("AllowChangeComboPackUnit"))
                            If Not Product Is Nothing Then
                                Dim NeedUpdatedPrice As Boolean = False
                                ' With DefaultPackUnit 1, the combo's StemsPerBox and the line's
                                ' current Price and StemsPerBunch are read from the database.
                                ' Price and StemsPerBunch feed the price recalculation after the
                                ' header UPDATE.
                                If Product.DefaultPackUnit = 1 Then
                                    Command.CommandText = " SELECT StemsPerBox FROM tblCombos WHERE ComboId = " + Product.Id.ToString()
                                    StemsPerBox = Command.ExecuteScalar()
                                    Command.CommandText = " SELECT Price FROM tblOrderLines  WHERE LineId = " + LineId.ToString()
                                    Price = Command.ExecuteScalar()
                                    Command.CommandText = " SELECT StemsPerBunch FROM tblOrderLines  WHERE LineId = " + LineId.ToString()
                                    StemsPerBunch = Command.ExecuteScalar()
                                    Dim TotalStemsPerBox As Integer = 0
                                    For Each RecipeComponent In Product.RecipeComponents
                                        TotalStemsPerBox += RecipeComponent.Quantity
                                    Next
                                    Dim TotalQuantityRecipe As Decimal = StemsPerBox / TotalStemsPerBox
                                    Dim TotalPrice As Decimal = NewPrice * TotalQuantityRecipe
                                End If

                                ' Rewrites the line header for a combo. RecipeId becomes the saved
                                ' combo Id, CostUnit takes the product's DefaultPackUnit, and
                                ' empty or Nothing Comments store NULL. Stems, Roses and Pack are
                                ' computed in SQL from tblComboRecipes, each wrapped in ISNULL so
                                ' that a combo with no component rows writes 0.
                                Command.CommandText = "UPDATE tblOrderLines " + _
                                    "SET ProductId = " + Product.ProductType.Id.ToString() + IIf(Comments <> "", ", Comments = " + FormatSQLString(Comments), ", Comments = NULL ")
                                Command.CommandText += ", CostUnit = " + Product.DefaultPackUnit.ToString()
                                Command.CommandText += ", RecipeId = " + Product.Id.ToString()
                                Command.CommandText += ", IsCombo = 1"
                                Command.CommandText += ", PackUnit = 0"
                                Command.CommandText += ", BoxCode = " + FormatSQLString(Product.Box.BoxCode)
                                Command.CommandText += ", Name = " + FormatSQLString(Product.Name)
                                ' OriginalRecipeId follows the product's ParentId when it has one,
                                ' otherwise it keeps the line's in-memory value.
                                Command.CommandText += IIf(Product.ParentId <> -1, ", OriginalRecipeId = " + Product.ParentId.ToString(), ", OriginalRecipeId = " + OrderLine.OriginalRecipeId.ToString())
                                Command.CommandText += ", OriginalRecipeIsCombo = " + FormatSQLString(Product.ParentIsCombo)
                                Command.CommandText += ", Stems = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) "
                                Command.CommandText += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                                Command.CommandText += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                                Command.CommandText += " WHERE ComboId = " + Product.Id.ToString() + "),0) "
                                Command.CommandText += ", Roses = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) "
                                Command.CommandText += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                                Command.CommandText += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                                ' Roses sums the same quantity-times-stems products as Stems, but
                                ' only over flower recipes with TypeId 15.
                                Command.CommandText += " WHERE ComboId = " + Product.Id.ToString() + " AND tblFlowerRecipes.TypeId = 15), 0) "
                                Command.CommandText += ", Pack = ISNULL((SELECT SUM(tblComboRecipes.Quantity) "
                                Command.CommandText += " FROM tblComboRecipes WHERE ComboId = " + Product.Id.ToString() + "),0) "
                                Command.CommandText += " WHERE LineId = " + LineId.ToString()

                                Command.ExecuteNonQuery()
                                ' This runs after the header UPDATE because it reads the Stems
                                ' column just written. Price becomes the old price per stem times
                                ' Stems, divided by the line's Bunches. Example: Price 5 and
                                ' StemsPerBunch 10 give 0.5 per stem, so Stems 60 and Bunches 2
                                ' give 15. InvariantCulture keeps the decimal point a dot inside
                                ' the SQL text.
                                If Product.DefaultPackUnit = 1 Then
                                    Command.CommandText = ""
                                    Command.CommandText += " UPDATE tblOrderLines SET Price = ((" + Price.ToString(System.Globalization.CultureInfo.InvariantCulture) + " / " + StemsPerBunch.ToString(System.Globalization.CultureInfo.InvariantCulture) + ") *  Stems) / Bunches WHERE LineId = " + LineId.ToString()
                                    Command.ExecuteNonQuery()
                                End If
                                Dim IndexProduct As Integer = 0
                                Dim Pack2 As Integer = 0
                                Dim Box As Integer = 0
                                Dim SequenceNumber As Integer = 1
                                Dim ProductName As String
                                ' Under UnitOnly the loop runs once per component and pairs each
                                ' component with the UPC entry at the same index. A separator is
                                ' appended on every pass, even with no entry, so the joined fields
                                ' stay aligned by position. For example, three components and two
                                ' entries give "a¦b¦¦".
                                If CurrentProductModel = ActiveProductModel.UnitOnly Then
                                    For Each Item As String In ArrayList.Repeat("¦", Product.RecipeComponents.Count)
                                        If Not OrderLine.UPCProducts Is Nothing AndAlso IndexProduct < OrderLine.UPCProducts.Count Then
                                            UPC += OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.Number.Trim()
                                            PullDate += OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.PullDate.Trim()
                                            RetailPrice += OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.RetailPrice.Trim()
                                            ' If reading the entry's product name throws, the
                                            ' label name is used instead. The fallback applies
                                            ' both to the joined UPCName and to the row's UPCName
                                            ' column.
                                            Try
                                                UPCName += OrderLine.UPCProducts.Item(IndexProduct).Product.Name.Trim()
                                                ProductName = OrderLine.UPCProducts.Item(IndexProduct).Product.Name.Trim
                                            Catch ex As Exception
                                                UPCName += OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.Name.Trim()
                                                ProductName = OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.Name.Trim
                                            End Try
                                            ' Quantity falls back from Product.Pack to
                                            ' Product.Quantity in the same way. TotalQuantity is
                                            ' that pack times the line's Boxes, so 3 boxes of 4
                                            ' give 12.
                                            Try
                                                Pack2 = OrderLine.UPCProducts.Item(IndexProduct).Product.Pack
                                            Catch ex As Exception
                                                Pack2 = OrderLine.UPCProducts.Item(IndexProduct).Product.Quantity
                                            End Try
                                            Box = OrderLine.Boxes * Pack2
                                            Command.CommandText = "INSERT INTO tblOrderLinesProducts ( "
                                            Command.CommandText += " LineId, RecipeId, ComboId, Quantity, UPCName "
                                            Command.CommandText += ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity) VALUES ( "
                                            Command.CommandText += OrderLine.Id.ToString() + ", "
                                            ' RecipeId comes from the component at the same index
                                            ' as the UPC entry, so the two lists must be kept in
                                            ' the same order.
                                            Command.CommandText += Product.RecipeComponents.Item(IndexProduct).Recipe.Id.ToString() + ", "
                                            Command.CommandText += Product.Id.ToString() + ", "
                                            Command.CommandText += FormatSQLString(Pack2) + ","
                                            Command.CommandText += FormatSQLString(ProductName) + ", "
                                            Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.Number) + ", "
                                            Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.PullDate) + ", "
                                            Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(IndexProduct).UPCLabel.RetailPrice) + ", "
                                            Command.CommandText += FormatSQLString(OrderLine.SKU) + ", "
                                            Command.CommandText += "NULL, "
                                            ' SequenceNumber starts at 1 and counts only the rows
                                            ' actually inserted. Components without a UPC entry do
                                            ' not advance it.
                                            Command.CommandText += FormatSQLString(SequenceNumber) + ", "
                                            Command.CommandText += FormatSQLString(Box)
                                            Command.CommandText += ")"
                                            Command.ExecuteNonQuery()
                                            SequenceNumber += 1
                                        End If
                                        UPC += Item
                                        PullDate += Item
                                        RetailPrice += Item
                                        UPCName += Item
                                        IndexProduct += 1
                                    Next
                                Else
                                    ' In this branch the label data come from each component's own
                                    ' hardgood recipe. The first hardgood whose subtype name
                                    ' equals "UPC LABEL", in any letter case, supplies the values.
                                    For Each RecipeComponent In Product.RecipeComponents
                                        Dim Upc2 As String = ""
                                        Dim PullDate2 As String = ""
                                        Dim RetailPrice2 As String = ""
                                        Dim Name As String = ""
                                        Dim UPCLabels As Object = RecipeComponent.Recipe.HardgoodRecipe.HardgoodComponents.Where(Function(item) item.Hardgood.HardgoodType.HardgoodSubType.Name.ToUpper() = "UPC LABEL").Select(Function(item) item).ToList()
                                        If UPCLabels.Count > 0 Then
                                            Dim UPCLabelComponent As ThinHardgoodComponent = UPCLabels(0)
                                            ' Properties are matched by exact name, with "Text-2"
                                            ' and "Text-3" accepted as alternatives to PullDate
                                            ' and RetailPrice. If a name repeats, the last value
                                            ' wins.
                                            For Each PropertyValue In UPCLabelComponent.HardgoodRecipePropertyValues
                                                If PropertyValue.HardgoodRecipeProperty.Name = "Upc" Then Upc2 = PropertyValue.Value
                                                If PropertyValue.HardgoodRecipeProperty.Name = "Text-2" OrElse PropertyValue.HardgoodRecipeProperty.Name = "PullDate" Then PullDate2 = PropertyValue.Value
                                                If PropertyValue.HardgoodRecipeProperty.Name = "Text-3" OrElse PropertyValue.HardgoodRecipeProperty.Name = "RetailPrice" Then RetailPrice2 = PropertyValue.Value
                                                If PropertyValue.HardgoodRecipeProperty.Name = "Name" Then Name = PropertyValue.Value
                                            Next
                                            UPC += Upc2.Trim()
                                            PullDate += PullDate2.Trim()
                                            RetailPrice += RetailPrice2.Trim()
                                            UPCName += Name.ToString.Trim()
                                            UPCNumber += RecipeComponent.Recipe.Name.ToString.Trim()
                                            UPC += "¦"
                                            PullDate += "¦"
                                            RetailPrice += "¦"
                                            UPCName += "¦"
                                            UPCNumber += "¦"
                                            Pack2 = RecipeComponent.Quantity
                                            Box = OrderLine.Boxes * Pack2
                                        Else
                                            UPC += Upc2.Trim()
                                            PullDate += PullDate2.Trim()
                                            RetailPrice += RetailPrice2.Trim()
                                            UPCName += Name.ToString.Trim()
                                            UPCNumber += RecipeComponent.Recipe.Name.ToString.Trim()
                                            UPC += "¦"
                                            PullDate += "¦"
                                            RetailPrice += "¦"
                                            UPCName += "¦"
                                            UPCNumber += "¦"
                                            Pack2 = RecipeComponent.Quantity
                                            Box = OrderLine.Boxes * Pack2
                                        End If
                                        ' Unlike the UnitOnly rows, UPCName here holds the recipe
                                        ' name and the label's Name goes to AlternativeUPCName.
                                        ' SequenceNumber is the component's own.
                                        Command.CommandText = "INSERT INTO tblOrderLinesProducts ( "
                                        Command.CommandText += " LineId, RecipeId, ComboId, Quantity, UPCName "
                                        Command.CommandText += ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity, AlternativeUPCName) VALUES ( "
                                        Command.CommandText += OrderLine.Id.ToString() + ", "
                                        Command.CommandText += RecipeComponent.Recipe.Id.ToString() + ", "
                                        Command.CommandText += Product.Id.ToString() + ", "
                                        Command.CommandText += FormatSQLString(Pack2) + ","
                                        Command.CommandText += FormatSQLString(RecipeComponent.Recipe.Name) + ", "
                                        Command.CommandText += FormatSQLString(Upc2) + ", "
                                        Command.CommandText += FormatSQLString(PullDate2) + ", "
                                        Command.CommandText += FormatSQLString(RetailPrice2) + ", "
                                        Command.CommandText += FormatSQLString(OrderLine.SKU) + ", "
                                        Command.CommandText += "NULL, "
                                        Command.CommandText += FormatSQLString(RecipeComponent.SequenceNumber) + ", "
                                        Command.CommandText += FormatSQLString(Box) + ", "
                                        Command.CommandText += FormatSQLString(Name)
                                        Command.CommandText += ")"
                                        Command.ExecuteNonQuery()
                                    Next
                                End If
                                ' Stores the ¦-joined UPC, PullDate, RetailPrice and UPCName
                                ' strings on the header. Each string has one slot per component,
                                ' in component order.
                                Command.CommandText = "UPDATE tblOrderLines " & _
                                "Set  UPC = " + FormatSQLString(UPC) + ", PullDate = " + FormatSQLString(PullDate) + ", RetailPrice = " & _
                                    FormatSQLString(RetailPrice) + ", UPCName = " & _
                                    FormatSQLString(UPCName) & _
                                    " WHERE LineId = " + LineId.ToString()
                                Command.ExecuteNonQuery()
                            End If
                        Else
                            ' A non-combo is written from its first component only. If there is no
                            ' component or its recipe is Nothing, the line has no detail rows
                            ' after the DELETE above and its header is left unchanged.
                            Dim RecipePack As Integer = 0
                            Dim Boxes As Integer = 0
                            If Product.RecipeComponents.Count > 0 AndAlso Not Product.RecipeComponents(0).Recipe Is Nothing Then
                                ' ProductId and RecipeId come from that first component, while
                                ' Pack is the product's own. Stems and Roses are summed in SQL
                                ' over the component's flower recipe, with ISNULL turning no rows
                                ' into 0. OriginalRecipeId is the in-memory line value set after
                                ' saving.
                                Command.CommandText = "UPDATE tblOrderLines " & _
                                "Set ProductId = " + Product.RecipeComponents.Item(0).Recipe.ProductType.Id.ToString() + _
                                    IIf(Comments <> "", ", Comments = " + FormatSQLString(Comments), ", Comments = NULL ") + _
                                      ", RecipeId = " & Product.RecipeComponents.Item(0).Recipe.Id.ToString + _
                                            ", IsCombo = 0" +
                                            ", BoxCode = " + FormatSQLString(Product.Box.BoxCode) +
                                            ", Name = " + FormatSQLString(Product.Name) +
                                            ", OriginalRecipeId = " & OrderLine.OriginalRecipeId.ToString() + _
                                            ", OriginalRecipeIsCombo = " + FormatSQLString(Product.ParentIsCombo) + _
                                            ", Pack = " & Product.Pack.ToString() & _
                                            ", Stems = ISNULL((Select SUM(tblFlowerRecipes.Stems) As Stems " & _
                                            " FROM tblRecipes INNER JOIN tblFlowerRecipes On tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                            " WHERE tblRecipes.RecipeId = " & Product.RecipeComponents.Item(0).Recipe.Id.ToString & "), 0) " & _
                                            ", Roses = ISNULL((Select SUM(tblFlowerRecipes.Stems) As Stems" & _
                                            " FROM tblRecipes INNER JOIN tblFlowerRecipes On tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId" & _
                                            " WHERE tblRecipes.RecipeId = " & Product.RecipeComponents.Item(0).Recipe.Id.ToString & " And tblFlowerRecipes.TypeId = 15), 0) " & _
                                         " WHERE LineId = " + LineId.ToString()

                                Command.ExecuteNonQuery()
                                ' The single detail row takes its name, label fields, pack and
                                ' sequence from the first UPC entry, with ComboId NULL.
                                ' TotalQuantity is Boxes times that pack.
                                RecipePack = OrderLine.UPCProducts.Item(0).Product.Pack
                                Boxes = OrderLine.Boxes * RecipePack

                                Command.CommandText = "INSERT INTO tblOrderLinesProducts ( "
                                Command.CommandText += " LineId, RecipeId, ComboId, Quantity, UPCName "
                                Command.CommandText += ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments, SequenceNumber, TotalQuantity) VALUES ( "
                                Command.CommandText += OrderLine.Id.ToString + ", "
                                Command.CommandText += Product.RecipeComponents.Item(0).Recipe.Id.ToString + ", "
                                Command.CommandText += "NULL, "
                                Command.CommandText += FormatSQLString(RecipePack) + ","
                                Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(0).Product.Name) + ", "
                                Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(0).UPCLabel.Number) + ", "
                                Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(0).UPCLabel.PullDate) + ", "
                                Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(0).UPCLabel.RetailPrice) + ", "
                                Command.CommandText += FormatSQLString(OrderLine.SKU) + ", "
                                Command.CommandText += "NULL, "
                                Command.CommandText += FormatSQLString(OrderLine.UPCProducts.Item(0).SequenceNumber) + ", "
                                Command.CommandText += FormatSQLString(Boxes)
                                Command.CommandText += ")"
                                Command.ExecuteNonQuery()
                            End If
                        End If
                        ' One report item always records the substitution itself. Its old value is
                        ' the line's previous product Id, and its new value is the combo Id or the
                        ' first component's recipe Id. Further items follow only for fields that
                        ' differ.
                        If Not Product Is Nothing Then
                            ModificationReportItem = New ModificationReportItem
                            ModificationReportItem.Id = OrderLine.OrderId
                            ModificationReportItem.FieldName = "Sale Order Line Product Substituted"
                            ModificationReportItem.OldValue = "Recipe: " & OrderLine.Product.Id.ToString()
                            ModificationReportItem.CreatedBy = ModifiedBy
                            If Product.IsCombo Then
                                ModificationReportItem.NewValue = "Recipe: " + Product.Id.ToString()
                            Else
                                If Product.RecipeComponents.Count > 0 AndAlso Not Product.RecipeComponents(0).Recipe Is Nothing Then
                                    ModificationReportItem.NewValue = "Recipe: " + Product.RecipeComponents.Item(0).Recipe.Id.ToString()
                                End If
                            End If
                            ModificationReportItem.LineId = OrderLine.Id
                            ModificationReportItems.Add(ModificationReportItem)
                            ' Nothing counts as empty on both sides, as in the check at the UPDATE above.
                            If If(Comments, "").Trim() <> If(OrderLine.Comments, "").Trim() Then
                                ' The product code for the report is the category code, a dash and
                                ' the previous product's Id padded to five digits. For example, Id
                                ' 42 yields "-00042" after the category code.
                                NuevoCodigoIntegracion = GetProductCategoryCode(OrderLine.Product.ProductType.Id) + "-" + Format(OrderLine.Product.Id, "#00000")
                                ModificationReportItem = New ModificationReportItem
                                ModificationReportItem.Id = OrderLine.OrderId
                                ModificationReportItem.LineId = OrderLine.Id
                                ModificationReportItem.Product = NuevoCodigoIntegracion
                                ModificationReportItem.FieldName = "Comments"
                                ModificationReportItem.OldValue = If(OrderLine.Comments, "").Trim()
                                ModificationReportItem.NewValue = If(Comments, "").Trim()
                                ModificationReportItem.CreatedBy = ModifiedBy
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            ' Integration code, name, default manufacture and box code are each
                            ' compared between the new product and the line's previous product.
                            ' Every difference adds one item built by ModificarEncabezados.
                            If Product.IntegrationCode <> OrderLine.Product.IntegrationCode Then
                                NuevoCodigoIntegracion = GetProductCategoryCode(OrderLine.Product.ProductType.Id) + "-" + Format(OrderLine.Product.Id, "#00000")
                                ModificationReportItem = ModificarEncabezados(Product, OrderLine, ModificationReportItem, NuevoCodigoIntegracion, "IntegrationCode", OrderLine.Product.IntegrationCode, Product.IntegrationCode, ModifiedBy)
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            If Product.Name <> OrderLine.Product.Name Then
                                NuevoCodigoIntegracion = GetProductCategoryCode(OrderLine.Product.ProductType.Id) + "-" + Format(OrderLine.Product.Id, "#00000")
                                ModificationReportItem = ModificarEncabezados(Product, OrderLine, ModificationReportItem, NuevoCodigoIntegracion, "Name", OrderLine.Product.Name, Product.Name, ModifiedBy)
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            If Product.DefaultManufacture <> OrderLine.Product.DefaultManufacture Then
                                NuevoCodigoIntegracion = GetProductCategoryCode(OrderLine.Product.ProductType.Id) + "-" + Format(OrderLine.Product.Id, "#00000")
                                ModificationReportItem = ModificarEncabezados(Product, OrderLine, ModificationReportItem, NuevoCodigoIntegracion, "DefaultManufacture", CStr(OrderLine.Product.DefaultManufacture), CStr(Product.DefaultManufacture), ModifiedBy)
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            If Product.Box.BoxCode <> OrderLine.Product.Box.BoxCode Then
                                NuevoCodigoIntegracion = GetProductCategoryCode(OrderLine.Product.ProductType.Id) + "-" + Format(OrderLine.Product.Id, "#00000")
                                ModificationReportItem = ModificarEncabezados(Product, OrderLine, ModificationReportItem, NuevoCodigoIntegracion, "BoxCode", OrderLine.Product.Box.BoxCode, Product.Box.BoxCode, ModifiedBy)
                                ModificationReportItems.Add(ModificationReportItem)
                            End If
                            ' All collected items are saved through the same Command. They
                            ' therefore run on whatever connection and transaction the caller gave
                            ' it.
                            SaveModificationReportItems(ModificationReportItems, Command)
                        End If
                        ' The setting is compared with 2 after ToString. Only then is the
                        ' production planning procedure run for the line, with the creator's name
                        ' quoted by doubling single quotes.
                        If oDBManagerSettings.GetGeneralSettings().Item("CompanyTypeId").ToString = 2 Then

                            Dim QuerySP As New Text.StringBuilder()
                            QuerySP.Append(" EXEC [dbo].[Production_GenerateProductionPlanningOrderLine] ")
                            QuerySP.Append(LineId.ToString() + _
                            ",'" + Product.CreatedBy.Trim().Replace("'", "''") + "'")
                            Command.CommandText = QuerySP.ToString()
                            Command.ExecuteNonQuery()

                        End If
                    Else
                        ' A Nothing result from SaveProduct is turned into an exception here so
                        ' that the inner Catch runs.
                        Throw New Exception()
                    End If
                Catch ex As Exception
                    ' On failure the process record is updated here before rethrowing. The Finally
                    ' block below calls the same update again because ProcessId is still set.
                    If ProcessId Is Nothing = False Then UpdateOrderLineProductsSustitutionProcesses(ProcessId)
                    Throw ex
                End Try
            Else
                ' ErrorMessage is set before throwing so that the outer Catch can tell a busy line
                ' from other failures.
                ErrorMessage = "The User '" & ActualProcessId.ToString() & "' is working on this page, please try again later."
                Throw New Exception()
            End If
        Catch ex As Exception
            ' Product is cleared, then the busy message is raised if it was set. Otherwise a new
            ' exception carries only the original message, and the original exception object and
            ' its stack are not attached.
            Product = Nothing
            If Not ErrorMessage Is Nothing Or ErrorMessage <> "" Then Throw New Exception(ErrorMessage)
            Throw New Exception(ex.Message)
        Finally
            ' Runs on every exit after ProcessId is set, including the Return Nothing for a
            ' missing line and successful completion.
            If ProcessId Is Nothing = False Then UpdateOrderLineProductsSustitutionProcesses(ProcessId)
        End Try
        ' Reached only when no exception escapes, returning the product as SaveProduct saved it.
        Return Product
    End Function
#End Region
End Class
