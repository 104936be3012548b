' Members that the other DBManagerProducts pieces and the managers above them (072, 073, 078,
' 093, 099) call. They read and write the same tables, procedures and
' queues as the pieces beside them.
Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region "Products"

    ''' <summary>
    ''' The product (recipe or combo) with this id, loaded by the active product model, or
    ''' Nothing when no row matches or its life cycle differs from LifeCycle.
    ''' </summary>
    Public Function GetProduct(ByVal RecipeId As Integer, Optional ByVal LifeCycle As ProductLifeCycle? = Nothing, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As Product
        ' The product model is asked for on every call, so a switch of model takes effect at once.
        ' Both paths apply the LifeCycle filter in GetProductOldModel. A product whose life cycle
        ' differs comes back as Nothing, the same as an id that matches no row.
        If GetActiveProductModel() = ActiveProductModel.OldModel Then
            Return GetProductOldModel(RecipeId, LifeCycle, AvoidFlowersAndHardgoodsComposition)
        End If
        Return GetProductNewModel(RecipeId, LifeCycle, AvoidFlowersAndHardgoodsComposition)
    End Function

    ''' <summary>
    ''' Loads a single id through LoadProductsByIds. Under the new model that query reads tblCombos
    ''' only, so through this path a plain recipe id finds nothing and only combo ids return a
    ''' product.
    ''' </summary>
    Private Function GetProductOldModel(ByVal RecipeId As Integer, ByVal LifeCycle As ProductLifeCycle?, ByVal AvoidFlowersAndHardgoodsComposition As Boolean) As Product
        Dim p As Product = LoadProductsByIds(RecipeId.ToString(), AvoidFlowersAndHardgoodsComposition).FirstOrDefault()
        ' LifeCycle is compared as its integer value against the loaded product's LifeCycle. For
        ' example, a product stored with LifeCycle 0 asked for with a non-zero enum value returns
        ' Nothing.
        If p Is Nothing OrElse (LifeCycle.HasValue AndAlso p.LifeCycle <> CInt(LifeCycle.Value)) Then Return Nothing
        Return p
    End Function

    Private Function GetProductNewModel(ByVal RecipeId As Integer, ByVal LifeCycle As ProductLifeCycle?, ByVal AvoidFlowersAndHardgoodsComposition As Boolean) As Product
        Dim p As Product = GetProductOldModel(RecipeId, LifeCycle, AvoidFlowersAndHardgoodsComposition)
        ' The components LoadProduct built are replaced by those of GetRecipeComponentsNewModel.
        ' They are chosen by the IsCombo flag, which the query fills with the literal 0 or 1.
        If p IsNot Nothing Then p.RecipeComponents = GetRecipeComponentsNewModel(p.Id, p.IsCombo, AvoidFlowersAndHardgoodsComposition)
        Return p
    End Function

    ''' <summary>
    ''' Full products for a comma separated id list: recipes (old model only) and combos, with the
    ''' columns LoadProduct reads.
    ''' </summary>
    Private Function LoadProductsByIds(ByVal ProductIds As String, ByVal AvoidFlowersAndHardgoodsComposition As Boolean, Optional ByVal IsActive As Boolean? = Nothing) As List(Of Product)
        Dim Products As New List(Of Product)
        ' SanitizeIdList runs before the split, so the list must come out of it as comma-separated
        ' integers. Each piece is later converted with CInt.
        Dim IdValues As String() = SanitizeIdList(ProductIds).Split(","c)
        ' Splitting an empty string yields one empty element. An empty or fully sanitized-away
        ' list therefore returns the empty list without a query.
        If IdValues(0) = "" Then Return Products
        ' Builds one placeholder per id. For example, "12,7" becomes "@Id0,@Id1", and the loop
        ' below binds @Id0=12 and @Id1=7, so no id text enters the SQL.
        Dim Ids As String = String.Join(",", IdValues.Select(Function(Id, i) "@Id" & i.ToString()))
        ' Column template shared by both halves of the union. {0} is the table, {1} the Pack
        ' expression, {2} the id column aliased RecipeId, {3} the Stems expression and {4} the
        ' literal IsCombo value.
        Dim Columns As String = "{0}.ProductId, {0}.Name, {0}.IntegrationCode, {1} AS Pack, {0}.{2} AS RecipeId, {3} AS Stems, {4} AS IsCombo, " &
                                "{0}.BoxCode, {0}.SeasonId, {0}.CollectionId, {0}.Specifications, {0}.OwnerCompanyId, {0}.ForeignId, {0}.DateModified, {0}.ModifiedBy, " &
                                "{0}.PackUnit, {0}.LastDateSold, {0}.LastDateBought, {0}.ParentRecipeId, {0}.ParentIsCombo, {0}.LifeCycle, {0}.IsActive, {0}.Identifier"
        ' Stems is an aggregate, so every other selected column must be grouped. For recipes, {1}
        ' is "RecipeId, tblRecipes.Pack", which expands to "tblRecipes.RecipeId, tblRecipes.Pack".
        ' For combos, it is only ComboId, since their Pack is a subquery keyed on that grouped
        ' column.
        Dim GroupBy As String = " GROUP BY {0}.ProductId, {0}.Name, {0}.IntegrationCode, {0}.{1}, {0}.BoxCode, {0}.SeasonId, {0}.CollectionId, {0}.Specifications, " &
                                "{0}.OwnerCompanyId, {0}.ForeignId, {0}.DateModified, {0}.ModifiedBy, {0}.PackUnit, {0}.LastDateSold, {0}.LastDateBought, " &
                                "{0}.ParentRecipeId, {0}.ParentIsCombo, {0}.LifeCycle, {0}.IsActive, {0}.Identifier"
        ' With IsActive given, the filter also demands LifeCycle = 0. IsActive=False therefore
        ' returns inactive products of life cycle 0 only, not every inactive one.
        Dim Activated As String = If(IsActive.HasValue, " AND {0}.IsActive = @IsActive AND {0}.LifeCycle = 0", "")
        Dim SQL As New StringBuilder()
        If GetActiveProductModel() = ActiveProductModel.OldModel Then
            ' Recipe half, used only under the old model: Stems is the sum of the flower recipe's
            ' lines and IsCombo is 0. The inner join drops recipes whose flower recipe has no
            ' lines. UNION (not UNION ALL) also removes identical rows.
            SQL.Append("SELECT " & String.Format(Columns, "tblRecipes", "tblRecipes.Pack", "RecipeId", "SUM(tblFlowerRecipes.Stems)", "0"))
            SQL.Append(" FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId")
            SQL.Append(" WHERE tblRecipes.RecipeId IN (" & Ids & ")" & String.Format(Activated, "tblRecipes") & String.Format(GroupBy, "tblRecipes", "RecipeId, tblRecipes.Pack") & " UNION ")
        End If
        ' Combo half. Pack is the total quantity of the combo's recipes. Stems multiplies each
        ' recipe quantity by each of its flower lines. For example, 2 of a recipe with lines of 10
        ' and 5 stems plus 1 of a recipe with 12 stems gives Pack 3 and Stems 2*10+2*5+1*12=42.
        SQL.Append("SELECT " & String.Format(Columns, "tblCombos", "(SELECT SUM(Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId)", "ComboId", "SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems)", "1"))
        SQL.Append(" FROM tblCombos INNER JOIN tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId")
        SQL.Append(" INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId")
        SQL.Append(" INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId")
        ' All three joins are inner joins, so a combo counts only when some recipe of it has
        ' flower lines. Combos without any are not returned.
        SQL.Append(" WHERE tblCombos.ComboId IN (" & Ids & ")" & String.Format(Activated, "tblCombos") & String.Format(GroupBy, "tblCombos", "ComboId"))

        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand(SQL.ToString(), cnn)
            For i As Integer = 0 To IdValues.Length - 1
                cmd.Parameters.AddWithValue("@Id" & i.ToString(), CInt(IdValues(i)))
            Next
            ' @IsActive is bound only when the Activated text that references it was appended.
            If IsActive.HasValue Then cmd.Parameters.AddWithValue("@IsActive", IsActive.Value)
            cnn.Open()
            Using dr As IDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' Each row becomes a full Product through LoadProduct.
                    ' AvoidFlowersAndHardgoodsComposition is passed through to it unchanged.
                    Products.Add(LoadProduct(dr, AvoidFlowersAndHardgoodsComposition))
                End While
            End Using
        End Using
        Return Products
    End Function

    ''' <summary>
    ''' The newest recipe made of this one flower line (type, colour, grade, variety and stems),
    ''' or Nothing.
    ''' </summary>
    Public Function GetFlowerRecipeId(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerVarietyId As Integer, ByVal Stems As Integer) As Integer?
        ' The HAVING COUNT(*) = 1 subquery keeps only flower recipes with a single line, so a
        ' mixed recipe never matches even if one of its lines fits. Among matches, ORDER BY
        ' RecipeId DESC with TOP 1 returns the highest recipe id.
        Dim SQL As String = "SELECT TOP 1 tblRecipes.RecipeId FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId" &
                            " WHERE tblRecipes.FlowerRecipeId IN (SELECT FlowerRecipeId FROM tblFlowerRecipes GROUP BY FlowerRecipeId HAVING COUNT(*) = 1)" &
                            " AND tblFlowerRecipes.TypeId = @TypeId AND tblFlowerRecipes.ColorId = @ColorId AND tblFlowerRecipes.GradeId = @GradeId" &
                            " AND tblFlowerRecipes.VarietyId = @VarietyId AND tblFlowerRecipes.Stems = @Stems ORDER BY tblRecipes.RecipeId DESC"
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand(SQL, cnn)
            cmd.Parameters.AddWithValue("@TypeId", FlowerTypeId)
            cmd.Parameters.AddWithValue("@ColorId", FlowerColorId)
            cmd.Parameters.AddWithValue("@GradeId", FlowerGradeId)
            cmd.Parameters.AddWithValue("@VarietyId", FlowerVarietyId)
            cmd.Parameters.AddWithValue("@Stems", Stems)
            cnn.Open()
            Dim Value As Object = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches and DBNull for a NULL column; both
            ' map to a Nothing result.
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return Nothing
            Return CInt(Value)
        End Using
    End Function

    ''' <summary>
    ''' No IsActive filter and no composition avoidance: every matching recipe and combo is
    ''' returned, in whatever order the query yields.
    ''' </summary>
    Public Function GetProductsByProductsIds(ByVal ProductIds As String) As List(Of Product)
        Return LoadProductsByIds(ProductIds, False)
    End Function

    ''' <summary>
    ''' Active products of the list (IsActive as given, life cycle 0), sorted by the sort text or
    ''' by Name.
    ''' </summary>
    Public Function GetActivatedProductsByProductIds(ByVal ProductIds As String, ByVal IsActive As Boolean, ByVal SortParemetersString As String) As List(Of Product)
        Dim Products As IEnumerable(Of Product) = LoadProductsByIds(ProductIds, False, IsActive)
        ' A Nothing sort text is treated as empty.
        Dim Sort As String = If(SortParemetersString, "").Trim()
        ' Only an empty sort text or one that starts with "Name" reorders the list. Any other text
        ' leaves the query's order untouched.
        If Sort = "" OrElse Sort.StartsWith("Name", StringComparison.OrdinalIgnoreCase) Then
            ' Descending only when the text ends in "DESC". For example, "Name DESC" sorts Z to A,
            ' while "Name" or "name asc" sorts A to Z.
            Products = If(Sort.EndsWith("DESC", StringComparison.OrdinalIgnoreCase), Products.OrderByDescending(Function(p) p.Name), Products.OrderBy(Function(p) p.Name))
        End If
        Return Products.ToList()
    End Function

    ''' <summary>
    ''' Public entry to LoadThinProduct for callers that already hold a reader positioned on a row.
    ''' </summary>
    Public Function LoadThinProductNewModel(ByVal DataReader As IDataReader) As ThinProduct
        Return LoadThinProduct(DataReader)
    End Function

    ''' <summary>
    ''' The thin product with this id under the new product model, or Nothing: a recipe (a combo's
    ''' component, which the purchase lines read by ComponentId) with its own Pack and Stems, or a
    ''' combo whose Stems are its recipes' tblRecipes.Stems times their quantities, as the new
    ''' model's recipe loaders read them.
    ''' </summary>
    Public Function GetThinProductNewModel(ByVal RecipeId As Integer) As ThinProduct
        ' Unlike LoadProductsByIds, both halves read single rows without a top-level aggregate, so
        ' no GROUP BY is needed. A recipe's Stems is its own tblRecipes.Stems column, not a sum of
        ' flower lines.
        Dim Columns As String = "{0}.ProductId, {0}.Name, {1} AS Pack, {0}.{2} AS RecipeId, {3} AS Stems, {4} AS IsCombo, {0}.BoxCode, {0}.SeasonId, {0}.CollectionId, {0}.Specifications, " &
                                "{0}.OwnerCompanyId, {0}.ForeignId, {0}.DateModified, {0}.ModifiedBy, {0}.LifeCycle, {0}.ParentRecipeId, {0}.ParentIsCombo, {0}.IntegrationCode, {0}.Identifier"
        ' For combos, Pack and Stems come from correlated subqueries. For example, 2 of a recipe
        ' with Stems 12 plus 1 with Stems 6 gives Pack 3 and Stems 30. UNION ALL keeps both rows
        ' when the id exists as a recipe and as a combo.
        Dim SQL As String = "SELECT " & String.Format(Columns, "tblRecipes", "tblRecipes.Pack", "RecipeId", "tblRecipes.Stems", "0") &
                            " FROM tblRecipes WHERE tblRecipes.RecipeId = @RecipeId UNION ALL SELECT " &
                            String.Format(Columns, "tblCombos", "(SELECT SUM(Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId)", "ComboId",
                                          "(SELECT SUM(tblComboRecipes.Quantity * tblRecipes.Stems) FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId WHERE tblComboRecipes.ComboId = tblCombos.ComboId)", "1") &
                            " FROM tblCombos WHERE tblCombos.ComboId = @RecipeId"
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand(SQL, cnn)
            cmd.Parameters.AddWithValue("@RecipeId", RecipeId)
            cnn.Open()
            Using dr As IDataReader = cmd.ExecuteReader()
                ' Only the first row the reader returns is used, and an id found in neither table
                ' yields Nothing.
                If dr.Read() Then Return LoadThinProduct(dr)
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on the caller's command, so it shares that command's connection and transaction. The
    ''' connection must already be open, and CommandText is left holding this SELECT.
    ''' </summary>
    Private Function GetProductLifeCycle(ByVal RecipeId As Integer, ByVal IsCombo As Boolean, ByVal Command As SqlCommand) As ProductLifeCycle
        Command.CommandText = If(IsCombo, "SELECT LifeCycle FROM tblCombos WHERE ComboId = @ProductId", "SELECT LifeCycle FROM tblRecipes WHERE RecipeId = @ProductId")
        ' Parameters are cleared before and after so neither the caller's earlier parameters nor
        ' @ProductId leak between uses of the shared command.
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@ProductId", RecipeId)
        Dim Value As Object = Command.ExecuteScalar()
        Command.Parameters.Clear()
        ' A missing row or NULL life cycle is read as 0 and cast to ProductLifeCycle.
        Return CType(If(Value Is Nothing OrElse Value Is DBNull.Value, 0, CInt(Value)), ProductLifeCycle)
    End Function

    ''' <summary>
    ''' With no matching row, the result is an empty new ProductCategory, never Nothing, so callers
    ''' must check its fields rather than test for Nothing.
    ''' </summary>
    Public Function GetProductCategory(ByVal ProductCategoryId As Integer) As JalriNo.Products.BusinessEntities.ProductCategory
        Dim Result As New JalriNo.Products.BusinessEntities.ProductCategory()
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblProductCategories WHERE ProductCategoryId = @ProductCategoryId", cnn)
            cmd.Parameters.AddWithValue("@ProductCategoryId", ProductCategoryId)
            cnn.Open()
            Using dr As IDataReader = cmd.ExecuteReader()
                ' SELECT * columns map by name; ProductCategoryId fills Id through
                ' LoadEntityColumns.
                If dr.Read() Then Result = LoadProductCategories(dr)
            End Using
        End Using
        Return Result
    End Function

    Private Function LoadProductCategories(ByVal DataReader As IDataReader) As JalriNo.Products.BusinessEntities.ProductCategory
        Return LoadEntityColumns(New JalriNo.Products.BusinessEntities.ProductCategory(), DataReader, "ProductCategoryId")
    End Function

    ''' <summary>
    ''' Full-equivalent boxes of Boxes boxes of this code, from the box's FullEquivalent; Nothing
    ''' when the box has none.
    ''' </summary>
    Public Function GetFullEquivalentBoxes(ByVal Boxes As Decimal, ByVal BoxCode As String) As Decimal?
        ' The box is read through a new DBManagerHardgoods on the same connection string.
        Dim Box As ThinBox = New DBManagerHardgoods(ConnString).GetBox(BoxCode)
        ' A missing box or a FullEquivalent of zero or less yields Nothing. Otherwise, for
        ' example, 3 boxes with FullEquivalent 0.5 gives 1.5.
        If Box Is Nothing OrElse Box.FullEquivalent <= 0 Then Return Nothing
        Return Boxes * Box.FullEquivalent
    End Function

    ''' <summary>
    ''' The hardgood recipe of the recipe with this name ("[NO HARDGOOD]" for recipes without
    ''' hardgoods), or -1.
    ''' </summary>
    Public Function GetHardgoodRecipeId(ByVal RecipeName As String) As Integer
        ' The query has no ORDER BY, so when several recipes share the name, the server decides
        ' which row TOP 1 returns. No match or a NULL HardgoodRecipeId gives -1.
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT TOP 1 HardgoodRecipeId FROM tblRecipes WHERE Name = @Name", cnn)
            cmd.Parameters.AddWithValue("@Name", RecipeName)
            cnn.Open()
            Dim Value As Object = cmd.ExecuteScalar()
            Return If(Value Is Nothing OrElse Value Is DBNull.Value, -1, CInt(Value))
        End Using
    End Function

    ''' <summary>
    ''' One specification per component of the combo (dbo.GetUpcProductInfo), in sequence order.
    ''' </summary>
    Public Function GetComboProductsSpecifications(ByVal ComboId As Integer) As List(Of ProductSpecification)
        Dim Specifications As New List(Of ProductSpecification)
        ' Rows come from GetUpcProductInfo. The result keeps their order, so it is in sequence
        ' order only as far as those rows are.
        For Each Row As DataRow In GetUpcProductInfo(ComboId).Rows
            ' Several rows can carry one SequenceNumber, and only the first row of each number is
            ' kept. For example, rows with numbers 1,1,2 give two specifications.
            If Specifications.Any(Function(s) s.SequenceNumber = CInt(Row("SequenceNumber"))) Then Continue For
            ' Each kept component costs one GetThinProduct call for its RecipeId.
            Specifications.Add(New ProductSpecification With {.Product = GetThinProduct(CInt(Row("RecipeId"))), .SequenceNumber = CInt(Row("SequenceNumber"))})
        Next
        Return Specifications
    End Function

    ''' <summary>
    ''' Read from the host's appSettings ("IsProductGetFromDataSet"); False when it is not set.
    ''' </summary>
    Public Function IsProductGetFromDataSet() As Boolean
        Dim Value As String = System.Configuration.ConfigurationManager.AppSettings("IsProductGetFromDataSet")
        ' A missing key gives False. A present value goes through Boolean.Parse, which accepts
        ' "true"/"false" in any case and throws FormatException for any other text.
        Return Value IsNot Nothing AndAlso Boolean.Parse(Value)
    End Function

    ''' <summary>
    ''' The packings of tblBoxProductPackings that match the search's set fields.
    ''' </summary>
    Private Function GetBoxProductPacking(ByVal Search As SearchBoxProductPackingsParam) As List(Of BoxProductPacking)
        Dim Packings As New List(Of BoxProductPacking)
        ' Keys are fixed column names, so only these constant names ever reach the SQL text; the
        ' values are always bound as parameters.
        Dim Filters As New Dictionary(Of String, Object) From {
            {"BoxProductPackingId", Search.BoxProductPackingId}, {"FlowerTypeId", Search.FlowerTypeId}, {"FlowerGradeId", Search.FlowerGradeId},
            {"FlowerVarietyId", Search.FlowerVarietyId}, {"StemsPerBunch", Search.StemsPerBunch}, {"BoxSizeCode", Search.BoxSizeCode}}
        ' "WHERE 1 = 1" lets each filter append " AND ..." the same way. With every search field
        ' Nothing, all packings are returned.
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblBoxProductPackings WHERE 1 = 1", cnn)
            ' A field left Nothing adds no condition, so it matches any value, including NULL
            ' columns.
            For Each Filter In Filters.Where(Function(f) f.Value IsNot Nothing)
                cmd.CommandText &= " AND " & Filter.Key & " = @" & Filter.Key
                cmd.Parameters.AddWithValue("@" & Filter.Key, Filter.Value)
            Next
            cnn.Open()
            Using dr As IDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Packings.Add(LoadEntityColumns(New BoxProductPacking(), dr, "BoxProductPackingId"))
                End While
            End Using
        End Using
        Return Packings
    End Function

#End Region

#Region "Product instances"

    ''' <summary>
    ''' Saves a copy of the product as a new instance whose parent is the product (optionally in
    ''' another box) and returns the new id.
    ''' </summary>
    Public Function CreateProductInstance(ByVal ProductId As Integer, ByVal UserName As String, Optional ByVal BoxCode As String = Nothing) As Integer
        ' Loaded with no life-cycle filter, so any stored product can be copied. An id with no
        ' product leaves Instance as Nothing, and the next line then throws
        ' NullReferenceException.
        Dim Instance As Product = GetProduct(ProductId)
        ' The parent link is taken from the loaded id before Id is reset below; reversing the
        ' order would store -1 as the parent.
        Instance.ParentId = Instance.Id
        Instance.ParentIsCombo = Instance.IsCombo
        ' Id -1 marks the copy as new, the same marker SaveProductOldModel uses to choose an
        ' insert, so SaveProduct returns the product with its freshly assigned id.
        Instance.Id = -1
        Instance.ModifiedBy = UserName
        ' The box code is replaced only for a non-empty BoxCode. This assumes the loaded product
        ' has a Box object.
        If Not String.IsNullOrEmpty(BoxCode) Then Instance.Box.BoxCode = BoxCode
        Return SaveProduct(Instance).Id
    End Function

    Public Function GetProductInstances(ByVal ProductIds As List(Of Integer), ByVal UserName As String) As List(Of Product)
        ' Every id costs one save and one reload in list order; the reload reads the instance back
        ' under the new id.
        Return ProductIds.Select(Function(id) GetProduct(CreateProductInstance(id, UserName))).ToList()
    End Function

    ''' <summary>
    ''' One new instance per template (ProductId, BoxCode).
    ''' </summary>
    Public Function GetProductInstancesWithBoxSize(ByVal ProductTemplates As List(Of ExpandoObject), ByVal UserName As String) As List(Of Product)
        Dim Products As New List(Of Product)
        ' Each ExpandoObject is read through its IDictionary view, so the keys "ProductId" and
        ' "BoxCode" must be present or the lookup throws.
        For Each Template As IDictionary(Of String, Object) In ProductTemplates
            ' A BoxCode value of Nothing becomes an empty code through CStr, and
            ' CreateProductInstance then keeps the source product's box.
            Products.Add(GetProduct(CreateProductInstance(CInt(Template("ProductId")), UserName, CStr(Template("BoxCode")))))
        Next
        Return Products
    End Function

    ''' <summary>
    ''' As GetProductInstancesWithBoxSize / GetProductInstances, then each new instance takes
    ''' PropertyValue for the named property, and its combo component of sequence number
    ''' ComboSequenceNumbers(i) takes ValuesToChange(i) (as a UPC label value); the instances are
    ''' read again after the change.
    ''' </summary>
    Public Function GetProductInstancesWithBoxSizeAndAllProperties(ByVal ProductTemplates As List(Of ExpandoObject), ByVal UserName As String, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal ValuesToChange As List(Of String), ByVal ComboSequenceNumbers As List(Of Integer)) As List(Of Product)
        ' Instances are created first, then each gets its property values; a failure midway leaves
        ' the instances already saved.
        Return GetProductInstancesWithBoxSize(ProductTemplates, UserName).Select(Function(p) SetInstanceProperties(p, PropertyName, PropertyValue, ValuesToChange, ComboSequenceNumbers)).ToList()
    End Function

    Public Function GetProductInstancesWithAllProperties(ByVal ProductIds As List(Of Integer), ByVal UserName As String, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal ValuesToChange As List(Of String), ByVal ComboSequenceNumbers As List(Of Integer)) As List(Of Product)
        Return GetProductInstances(ProductIds, UserName).Select(Function(p) SetInstanceProperties(p, PropertyName, PropertyValue, ValuesToChange, ComboSequenceNumbers)).ToList()
    End Function

    ''' <summary>
    ''' ValuesToChange is read in step with ComboSequenceNumbers, so it needs at least as many
    ''' entries.
    ''' </summary>
    Private Function SetInstanceProperties(ByVal Instance As Product, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal ValuesToChange As List(Of String), ByVal ComboSequenceNumbers As List(Of Integer)) As Product
        UpdateProductPropertyValue(Instance.Id, PropertyName, PropertyValue)
        ' For example, ComboSequenceNumbers {1,3} with ValuesToChange {"A","B"} gives the
        ' component of sequence 1 the value "A" and the component of sequence 3 the value "B" for
        ' PropertyName.
        For i As Integer = 0 To ComboSequenceNumbers.Count - 1
            Dim SequenceNumber As Integer = ComboSequenceNumbers(i)
            ' Sequence numbers with no matching component are skipped silently.
            Dim Component As ThinRecipeComponent = Instance.RecipeComponents.FirstOrDefault(Function(c) c.SequenceNumber = SequenceNumber)
            If Component IsNot Nothing Then UpdateRecipeUPCLabelsPropertyValue(Component.Recipe.Id, PropertyName, ValuesToChange(i))
        Next
        ' Reloads by id so the returned product shows the values as stored, not the in-memory copy
        ' changed above.
        Return GetProduct(Instance.Id)
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' A recipe saved under InsertNewRecipe's rules (072, 078 and 093 call it by this name).
    ''' </summary>
    Public Function InsertRecipe(ByVal Recipe As Recipe, Optional ByVal ContextCommand As SqlCommand = Nothing) As Recipe
        ' Thin alias: the optional ContextCommand goes straight to InsertNewRecipe, so the insert
        ' joins the caller's transaction when one is given.
        Return InsertNewRecipe(Recipe, ContextCommand)
    End Function

    ''' <summary>
    ''' Forms that 093 calls: a recipe or combo equal to a stored one is not saved again; the
    ''' stored one's id comes back in the out value (else -1) and the result is Nothing. An
    ''' Unverified recipe is always inserted (093 asks for a new copy so that two components of
    ''' one product do not share a recipe).
    ''' </summary>
    Public Function InsertRecipe(ByVal Recipe As Recipe, ByVal ContextCommand As SqlCommand, <Runtime.InteropServices.Out()> ByRef EqualsRecipeId As Integer?) As Recipe
        ' An Unverified recipe skips the search and is treated as "no equal found". Any other life
        ' cycle looks for an equal stored recipe.
        EqualsRecipeId = If(Recipe.LifeCycle = ProductLifeCycle.Unverified, -1, FindEqualRecipe(Recipe, ContextCommand))
        ' For example, when FindEqualRecipe returns 57, EqualsRecipeId is 57 and the result is
        ' Nothing. The caller must then use 57 instead of a newly inserted recipe.
        If EqualsRecipeId.Value <> -1 Then Return Nothing
        Return InsertNewRecipe(Recipe, ContextCommand)
    End Function

    Public Function SaveProductCombo(ByVal Product As Product, ByVal Command As SqlCommand, <Runtime.InteropServices.Out()> ByRef ExistentComboProductId As Integer?) As Product
        ' FindCombo returns -1 or the id of a stored combo with the same components.
        ExistentComboProductId = FindCombo(Product.RecipeComponents, Command)
        ' A match that is the product itself, as when saving an existing combo unchanged, does not
        ' block the save. Only a different combo with the same components returns Nothing.
        If ExistentComboProductId.Value <> -1 AndAlso ExistentComboProductId.Value <> Product.Id Then Return Nothing
        Return SaveProductNewModel(Product, Command)
    End Function

    ''' <summary>
    ''' The stored recipe (life cycle 0) made of the same flower and hardgood recipes, as
    ''' UpdateRecipe looks for it, or -1.
    ''' </summary>
    Private Function FindEqualRecipe(ByVal Recipe As Recipe, ByVal ContextCommand As SqlCommand) As Integer
        ' Both lookups share the caller's command and transaction. A flower or hardgood recipe
        ' that is not yet stored cannot belong to an equal recipe, so either one missing returns
        ' -1 without querying tblRecipes.
        Dim FlowerRecipeId As Integer = New DBManagerFlowers(ConnString).FindFlowerRecipe(Recipe.FlowerRecipe, ContextCommand)
        Dim HardgoodRecipeId As Integer = New DBManagerHardgoods(ConnString).FindHardgoodRecipe(Recipe.HardgoodRecipe, ContextCommand)
        If FlowerRecipeId = -1 OrElse HardgoodRecipeId = -1 Then Return -1
        ' With a caller's command, the query runs inside its transaction and that connection stays
        ' open. Otherwise a private connection is opened here and released in the Finally block.
        Dim Command As SqlCommand = If(ContextCommand, New SqlCommand("", New SqlConnection(ConnString)))
        If ContextCommand Is Nothing Then Command.Connection.Open()
        Try
            ' The caller's command may have been set up for a stored procedure, so it is reset to
            ' text before reuse.
            Command.CommandType = CommandType.Text
            Command.CommandText = "SELECT RecipeId FROM tblRecipes WHERE FlowerRecipeId = @FlowerRecipeId AND HardgoodRecipeId = @HardgoodRecipeId AND LifeCycle = 0"
            ' Parameters are cleared before and after, so the shared command leaves with no
            ' parameters, whatever it carried in.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
            Command.Parameters.AddWithValue("@HardgoodRecipeId", HardgoodRecipeId)
            Dim Value As Object = Command.ExecuteScalar()
            Command.Parameters.Clear()
            Return If(Value Is Nothing OrElse Value Is DBNull.Value, -1, CInt(Value))
        Finally
            If ContextCommand Is Nothing Then
                ' Only the private connection and command are disposed; the caller still owns a
                ' ContextCommand.
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The new product model's save: combo, recipes, flower and hardgood components, box sizes
    ''' and property values in one transaction (FillProductNewModelDocumentDB).
    ''' </summary>
    Private Function SaveProductNewModel(ByVal Product As Product, ByVal Command As SqlCommand) As Product
        ' A Command of Nothing is passed on as is, and FillProductNewModelDocumentDB decides how
        ' to run without one.
        Return FillProductNewModelDocumentDB(Product, Command)
    End Function

    ''' <summary>
    ''' The old model keeps each component as a recipe of tblRecipes: new ones are inserted,
    ''' stored ones updated.
    ''' </summary>
    Private Function SaveProductOldModel(ByVal Product As Product) As Product
        ' Id -1 selects an insert and any other id an update.
        For Each Component As ThinRecipeComponent In Product.RecipeComponents
            ' The returned recipe replaces the component's own, so ids assigned by InsertNewRecipe
            ' are carried back on the product.
            Component.Recipe = If(Component.Recipe.Id = -1, InsertNewRecipe(Component.Recipe), UpdateRecipe(Component.Recipe))
        Next
        Return Product
    End Function

    ''' <summary>
    ''' Unlike the overload with the out value, this one performs no FindCombo check, so an equal
    ''' combo may be saved again.
    ''' </summary>
    Public Function SaveProductCombo(ByVal Product As Product, Optional ByVal Command As SqlCommand = Nothing) As Product
        Return SaveProductNewModel(Product, Command)
    End Function

    ''' <summary>
    ''' Same path as SaveProductCombo; a single-recipe product goes through the combo save of the
    ''' new model.
    ''' </summary>
    Public Function SaveSingleRecipeProduct(ByVal Product As Product, Optional ByVal Command As SqlCommand = Nothing) As Product
        Return SaveProductNewModel(Product, Command)
    End Function

    ''' <summary>
    ''' Keeps the product as it is now: a tblProductSnapshots row and the product's JSON in blob
    ''' storage (container "productsnapshot", under the company code), both under one new id.
    ''' DBManagerSales.GetProductSnapshot reads it back.
    ''' </summary>
    Public Sub SaveProductSnapshot(ByVal ProductId As Integer, ByVal CompanyCode As String, ByVal CreatedBy As String)
        ' One GUID names both the tblProductSnapshots row and the blob, which is how a snapshot
        ' row finds its JSON.
        Dim SnapshotId As Guid = Guid.NewGuid()
        ' GetProduct applies no life-cycle filter; a missing product is serialized as the JSON
        ' text null.
        Dim Json As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(GetProduct(ProductId)))
        ' The row is inserted and committed before the blob upload; a failed upload therefore
        ' leaves a row whose blob does not exist.
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("INSERT INTO tblProductSnapshots (ProductSnapshotId, ComboId, CreationUtcDate, CreatedBy) VALUES (@ProductSnapshotId, @ComboId, GETUTCDATE(), @CreatedBy)", cnn)
            cmd.Parameters.AddWithValue("@ProductSnapshotId", SnapshotId.ToString())
            cmd.Parameters.AddWithValue("@ComboId", ProductId)
            cmd.Parameters.AddWithValue("@CreatedBy", If(CreatedBy, ""))
            cnn.Open()
            cmd.ExecuteNonQuery()
        End Using
        ' The upload goes through a fresh DBManagerCommon: blob name is the snapshot id, extension
        ' "json", container "productsnapshot", and CompanyCode is passed through.
        Call New DBManagerCommon(ConnString).SaveDocumentToBlob(SnapshotId.ToString(), CompanyCode, Json, "json", "productsnapshot")
    End Sub

    Private Sub InsertAssortedFlowerGradesAssortmentsSalesProgram(ByVal AssortedProductFlowerGradeAssortmentId As Integer, ByVal SalesProgramId As Integer, Optional ByVal ContextCommand As SqlCommand = Nothing)
        ' Same ownership rule as FindEqualRecipe: the caller's command and transaction are used as
        ' is, and only a private connection is opened and closed here.
        Dim Command As SqlCommand = If(ContextCommand, New SqlCommand("", New SqlConnection(ConnString)))
        If ContextCommand Is Nothing Then Command.Connection.Open()
        Try
            Command.CommandText = "INSERT INTO tblAssortedFlowerGradesAssortmentsSalesPrograms (AssortedProductFlowerGradeAssortmentId, SalesProgramId) VALUES (@AssortmentId, @SalesProgramId)"
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@AssortmentId", AssortedProductFlowerGradeAssortmentId)
            Command.Parameters.AddWithValue("@SalesProgramId", SalesProgramId)
            Command.ExecuteNonQuery()
            Command.Parameters.Clear()
        Finally
            If ContextCommand Is Nothing Then
                Command.Connection.Close()
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Queues"

    ' Each product message is the product's JSON, sent to the named queue of the service bus
    ' that QueueManager's configuration names, as DBManagerSales.QueueOrderChange does. It runs
    ' on its own thread, so a failed send is traced here and never reaches the caller.
    Private Shared Sub QueueProductMessage(ByVal QueueName As String, ByVal Product As Product)
        Try
            Dim Manager As New QueueManager(QueueName)
            ' The queue is created on first use, so a send to a new queue name succeeds without
            ' setup elsewhere.
            If Not Manager.QueueExists() Then Manager.CreateQueue()
            Dim Message As New BrokeredMessage(JsonConvert.SerializeObject(Product))
            Message.ContentType = "application/json"
            ' Each send gets a new MessageId, so sending the same product twice produces two
            ' distinct messages.
            Message.MessageId = Guid.NewGuid().ToString()
            ' The ProductId property lets receivers identify the product without parsing the JSON
            ' body.
            Message.Properties.Add("ProductId", Product.Id)
            Manager.QueueMessage(Message)
        Catch ex As Exception
            ' Only the exception message is traced; the stack trace is lost, and the caller sees
            ' no failure.
            System.Diagnostics.Trace.TraceError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread, unlike SendProductDefinitionToAllocationProcess, but a failed
    ''' send is still swallowed by QueueProductMessage.
    ''' </summary>
    Private Sub QueueProduct(ByVal Product As Product)
        QueueProductMessage("ProductsIntegration", Product)
    End Sub

    Private Sub QueueProductCatalogForCalculateCost(ByVal Product As Product)
        QueueProductMessage("ProductsCalculateCost", Product)
    End Sub

    Public Sub SendProductDefinitionToAllocationProcess(ByVal Product As Product)
        ' The caller returns as soon as the thread starts. Product is serialized on the worker, so
        ' changes the caller makes afterwards may appear in the message.
        Dim Worker As New Thread(Sub() QueueProductMessage("ProductsAllocation", Product))
        ' A foreground thread keeps the process alive until the send finishes or fails.
        Worker.IsBackground = False
        Worker.Start()
    End Sub

#End Region

#Region "Recipe parts"

    ''' <summary>
    ''' Maps RecipePropertyId to Id; other columns map by name.
    ''' </summary>
    Private Function LoadRecipeProperty(ByVal DataReader As IDataReader) As RecipeProperty
        Return LoadEntityColumns(New RecipeProperty(), DataReader, "RecipePropertyId")
    End Function

    ''' <summary>
    ''' One value per recipe property, in property order; a property with no stored value gets
    ''' an empty one (Id -1), as GetFlowerRecipePropertyValues does.
    ''' </summary>
    Private Function GetRecipePropertyValues(ByVal RecipeId As Integer, ByVal RecipeProperties As List(Of RecipeProperty)) As List(Of RecipePropertyValue)
        ' Unlike the batch loaders, this issues one query per property on a single open
        ' connection, so N properties cost N round trips.
        Dim Values As New List(Of RecipePropertyValue)
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblRecipePropertyValues WHERE RecipeId = @RecipeId AND RecipePropertyId = @RecipePropertyId", cnn)
            cnn.Open()
            For Each RecipeProperty As RecipeProperty In RecipeProperties
                ' Placeholder for a property with no stored value: Id -1 and RecipeId -1 mark it
                ' as not yet saved, with an empty Value.
                Dim Value As New RecipePropertyValue With {.Id = -1, .RecipeId = -1, .Value = ""}
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@RecipeId", RecipeId)
                cmd.Parameters.AddWithValue("@RecipePropertyId", RecipeProperty.Id)
                Using dr As IDataReader = cmd.ExecuteReader()
                    If dr.Read() Then Value = LoadEntityColumns(New RecipePropertyValue(), dr, "RecipePropertyValueId")
                End Using
                Value.RecipeProperty = RecipeProperty
                ' SequenceNumber is the 1-based position in RecipeProperties, not a stored column.
                ' For example, three properties with only the second stored give values numbered
                ' 1, 2 and 3, where 1 and 3 are placeholders.
                Value.SequenceNumber = Values.Count + 1
                Values.Add(Value)
            Next
        End Using
        Return Values
    End Function

    ''' <summary>
    ''' Maps ComboRecipeBoxSizeId to Id; other columns map by name.
    ''' </summary>
    Private Function LoadComboRecipeBoxSize(ByVal DataReader As IDataReader) As ComboRecipeBoxSize
        Return LoadEntityColumns(New ComboRecipeBoxSize(), DataReader, "ComboRecipeBoxSizeId")
    End Function

    ''' <summary>
    ''' Conditions and substitutions share one loader that differs only in table and id column.
    ''' </summary>
    Private Function GetFlowerRecipeConditions(ByVal FlowerRecipeId As Integer) As List(Of FlowerRecipeCondition)
        Return LoadFlowerRecipeParts(Of FlowerRecipeCondition)("tblFlowerRecipeConditions", "FlowerRecipeConditionId", FlowerRecipeId)
    End Function

    Private Function GetFlowerRecipeSubstitutions(ByVal FlowerRecipeId As Integer) As List(Of FlowerRecipeSubstitution)
        Return LoadFlowerRecipeParts(Of FlowerRecipeSubstitution)("tblFlowerRecipeSubstitutions", "FlowerRecipeSubstitutionId", FlowerRecipeId)
    End Function

    ''' <summary>
    ''' TableName is spliced into the SQL text, so callers pass only the fixed table names above,
    ''' while FlowerRecipeId is bound as a parameter.
    ''' </summary>
    Private Function LoadFlowerRecipeParts(Of T As New)(ByVal TableName As String, ByVal IdColumn As String, ByVal FlowerRecipeId As Integer) As List(Of T)
        Dim Parts As New List(Of T)
        ' Rows come back ordered by SequenceNumber, and IdColumn fills each part's Id.
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM " & TableName & " WHERE FlowerRecipeId = @FlowerRecipeId ORDER BY SequenceNumber", cnn)
            cmd.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
            cnn.Open()
            Using dr As IDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Parts.Add(LoadEntityColumns(New T(), dr, IdColumn))
                End While
            End Using
        End Using
        Return Parts
    End Function

#End Region

#Region "Bulk flower standards"

    ' The bulk standard of a flower type, preferring the row of the variety over the type's
    ' general row (tblBulkFlowersStandard: StemsPerBunch, GramsPerBunch, PackUnit).
    Private Function GetBulkFlowerStandardValue(ByVal Column As String, ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer) As Object
        ' Column is spliced into the SQL; callers pass only fixed column names or expressions. SQL
        ' Server sorts NULL lowest, so ORDER BY FlowerVarietyId DESC puts the variety's own row
        ' ahead of the type's general row with NULL variety.
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT TOP 1 " & Column & " FROM tblBulkFlowersStandard WHERE FlowerTypeId = @FlowerTypeId AND (FlowerVarietyId = @FlowerVarietyId OR FlowerVarietyId IS NULL) ORDER BY FlowerVarietyId DESC", cnn)
            cmd.Parameters.AddWithValue("@FlowerTypeId", FlowerTypeId)
            cmd.Parameters.AddWithValue("@FlowerVarietyId", FlowerVarietyId)
            cnn.Open()
            Dim Value As Object = cmd.ExecuteScalar()
            ' No row makes ExecuteScalar return Nothing and a NULL column returns DBNull; both
            ' come back as Nothing.
            Return If(Value Is DBNull.Value, Nothing, Value)
        End Using
    End Function

    Public Function GetFlowerStemsPerBunchByFlowerType(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer) As Integer
        Dim Value As Object = GetBulkFlowerStandardValue("StemsPerBunch", FlowerTypeId, FlowerVarietyId)
        ' 0 when neither a variety row nor a general row exists or its value is NULL.
        Return If(Value Is Nothing, 0, CInt(Value))
    End Function

    Public Function GetFlowerDefaultPackUnitByFlowerType(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer) As Integer
        Dim Value As Object = GetBulkFlowerStandardValue("PackUnit", FlowerTypeId, FlowerVarietyId)
        ' -1, not 0, marks a missing pack unit.
        Return If(Value Is Nothing, -1, CInt(Value))
    End Function

    Private Function GetGramsPerStemsByFlowerType(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer) As Double
        ' NULLIF turns zero stems into NULL, so the division yields NULL instead of an error, and
        ' that maps to 0. For example, 500 grams per bunch of 25 stems gives 20 grams per stem.
        Dim Value As Object = GetBulkFlowerStandardValue("CAST(GramsPerBunch AS float) / NULLIF(StemsPerBunch, 0)", FlowerTypeId, FlowerVarietyId)
        Return If(Value Is Nothing, 0, CDbl(Value))
    End Function

    ''' <summary>
    ''' The stems that weigh Grams, by the flower's grams per stem; 0 when the standard has none.
    ''' </summary>
    Public Function GetFlowerStemsPerBunchByFlowerAndGrams(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer, ByVal Grams As Integer) As Integer
        Dim GramsPerStem As Double = GetGramsPerStemsByFlowerType(FlowerTypeId, FlowerVarietyId)
        ' Math.Round rounds halves to even: at 20 grams per stem, 450 grams gives 22.5, which
        ' rounds to 22, while 470 gives 23.5, which rounds to 24. No grams-per-stem value gives 0.
        Return If(GramsPerStem > 0, CInt(Math.Round(Grams / GramsPerStem)), 0)
    End Function

#End Region

#Region "Table-valued parameters"

    ' The save procedures take their rows as table-valued parameters; each table below has the
    ' columns of the parameter's table type, read from the database.
    Private Function GetTableTypeStructure(ByVal ProcedureName As String, ByVal ParameterName As String) As DataTable
        ' The catalog query finds the user table type of the procedure's parameter and quotes its
        ' schema and name. Dynamic SQL then declares an empty variable of that type and selects
        ' it, so the result carries the type's columns and no rows.
        Dim SQL As String = "DECLARE @TypeName nvarchar(300) = (SELECT QUOTENAME(SCHEMA_NAME(t.schema_id)) + '.' + QUOTENAME(t.name) FROM sys.parameters p " &
                            "INNER JOIN sys.table_types t ON t.user_type_id = p.user_type_id WHERE p.object_id = OBJECT_ID(@ProcedureName) AND p.name = @ParameterName); " &
                            "DECLARE @Sql nvarchar(max) = N'DECLARE @Rows ' + @TypeName + N'; SELECT * FROM @Rows'; EXEC sp_executesql @Sql"
        ' The table is named after the parameter without "@", for example "FlowerRecipes" for
        ' "@FlowerRecipes".
        Dim Table As New DataTable(ParameterName.TrimStart("@"c))
        ' SqlDataAdapter.Fill opens and closes the connection itself and builds the table's
        ' columns from the result schema, so each call costs one round trip.
        Using cnn As New SqlConnection(ConnString), cmd As New SqlCommand(SQL, cnn), Adapter As New SqlDataAdapter(cmd)
            cmd.Parameters.AddWithValue("@ProcedureName", ProcedureName)
            cmd.Parameters.AddWithValue("@ParameterName", ParameterName)
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    ''' <summary>
    ''' Each getter pairs a save procedure with one of its table-valued parameters; several
    ''' parameters belong to the same procedure.
    ''' </summary>
    Private Function GetFlowerRecipeDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveFlowerRecipes", "@FlowerRecipes")
    End Function
    Private Function GetFlowerRecipePropertyValuesDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveFlowerRecipesExtendProperties", "@FlowerRecipePropertyValues")
    End Function
    Private Function GetFlowerRecipeSubstitutionsDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveFlowerRecipesExtendProperties", "@FlowerRecipeSubstitutions")
    End Function
    Private Function GetFlowerRecipeConditionsDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveFlowerRecipesExtendProperties", "@FlowerRecipeConditions")
    End Function
    Private Function GetHardgoodRecipeDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveHardgoodRecipes", "@HardgoodRecipes")
    End Function
    Private Function GetHardgoodRecipePropertyValuesDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveHardgoodRecipesExtendProperties", "@HardgoodRecipePropertyValues")
    End Function
    Private Function GetRecipeDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveRecipe", "@Recipe")
    End Function
    Private Function GetRecipePropertyValuesDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveRecipe", "@RecipePropertyValues")
    End Function
    Private Function GetComboDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveCombo", "@Combo")
    End Function
    Private Function GetComboRecipeDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveCombo", "@ComboRecipes")
    End Function
    Private Function GetComboRecipeBoxSizeDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveCombo", "@ComboRecipeBoxSizes")
    End Function
    Private Function GetComboPropertyValuesDataTableStructure() As DataTable
        Return GetTableTypeStructure("SaveCombo", "@ComboPropertyValues")
    End Function

    ''' <summary>
    ''' Like the other Fill helpers, it maps columns by name through FillEntityDataRow, and the
    ''' caller must add the returned row to its table.
    ''' </summary>
    Private Function FillComboDataRow(ByVal Product As Product, ByVal Table As DataTable, ByVal Command As SqlCommand) As DataRow
        Return FillEntityDataRow(Product, Table)
    End Function
    Private Function FillRecipeDataRow(ByVal Recipe As Recipe, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(Recipe, Table)
    End Function
    Private Function FillRecipePropertyValueDataRow(ByVal Value As RecipePropertyValue, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(Value, Table)
    End Function
    Private Function FillComboRecipeBoxSizeDataRow(ByVal BoxSize As ComboRecipeBoxSize, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(BoxSize, Table)
    End Function
    Private Function FillFlowerRecipePropertyValueDataRow(ByVal Value As FlowerRecipePropertyValue, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(Value, Table)
    End Function
    Private Function FillFlowerRecipeSubstitutionDataRow(ByVal Substitution As FlowerRecipeSubstitution, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(Substitution, Table)
    End Function
    Private Function FillFlowerRecipeConditionDataRow(ByVal Condition As FlowerRecipeCondition, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(Condition, Table)
    End Function
    Private Function FillHardgoodRecipePropertyValueDataRow(ByVal Value As HardgoodRecipePropertyValue, ByVal Table As DataTable) As DataRow
        Return FillEntityDataRow(Value, Table)
    End Function

#End Region

#Region "Column mapping"

    Private Shared Function IsSimpleType(ByVal Type As Type) As Boolean
        Dim T As Type = If(Nullable.GetUnderlyingType(Type), Type)
        ' Nullable types are unwrapped first. Primitives, enums, String, Decimal, Date and Guid
        ' count as column values; any other type is treated as a part object that holds its own
        ' values.
        Return T.IsPrimitive OrElse T.IsEnum OrElse T Is GetType(String) OrElse T Is GetType(Decimal) OrElse T Is GetType(Date) OrElse T Is GetType(Guid)
    End Function

    ''' <summary>
    ''' The name lookup ignores case, so a column "productid" finds ProductId. Two public properties
    ''' differing only by case would make GetProperty throw AmbiguousMatchException.
    ''' </summary>
    Private Shared Function FindProperty(ByVal Entity As Object, ByVal Name As String) As PropertyInfo
        Return Entity.GetType().GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
    End Function

    ''' <summary>
    ''' Sets the entity's properties from the row's columns of the same name (a leading "_" is
    ''' ignored); IdColumn fills Id, and a column "XId" fills X.Id. NULL columns are skipped.
    ''' </summary>
    Friend Shared Function LoadEntityColumns(Of T)(ByVal Entity As T, ByVal DataReader As IDataReader, ByVal IdColumn As String) As T
        ' For example, columns ProductCategoryId=4, Name="Roses" and _Code="R" with IdColumn
        ' "ProductCategoryId" set Id=4, Name="Roses" and Code="R".
        For i As Integer = 0 To DataReader.FieldCount - 1
            Dim Column As String = DataReader.GetName(i)
            ' A NULL column is skipped, so the property keeps the value the entity was constructed
            ' with.
            If DataReader.IsDBNull(i) Then Continue For
            ' The IdColumn comparison ignores case, and only a leading underscore is trimmed from
            ' other names.
            SetEntityValue(Entity, If(Column.Equals(IdColumn, StringComparison.OrdinalIgnoreCase), "Id", Column.TrimStart("_"c)), DataReader.GetValue(i))
        Next
        Return Entity
    End Function

    ''' <summary>
    ''' Values go in by property name, or by owner and Id for "XId" columns that have no property of
    ''' their own.
    ''' </summary>
    Private Shared Sub SetEntityValue(ByVal Entity As Object, ByVal Name As String, ByVal Value As Object)
        Dim Prop As PropertyInfo = FindProperty(Entity, Name)
        ' A writable scalar property takes the value converted to its type, so a reader Int64 fits
        ' an Integer property.
        If Prop IsNot Nothing AndAlso Prop.CanWrite AndAlso IsSimpleType(Prop.PropertyType) Then
            Dim Target As Type = If(Nullable.GetUnderlyingType(Prop.PropertyType), Prop.PropertyType)
            ' Enums are built with Enum.ToObject from the stored number, and other types through
            ' Convert.ChangeType.
            Prop.SetValue(Entity, If(Target.IsEnum, [Enum].ToObject(Target, Value), Convert.ChangeType(Value, Target)), Nothing)
        ElseIf Prop Is Nothing AndAlso Name.Length > 2 AndAlso Name.EndsWith("Id", StringComparison.OrdinalIgnoreCase) Then
            Dim Owner As PropertyInfo = FindProperty(Entity, Name.Substring(0, Name.Length - 2))
            If Owner Is Nothing OrElse IsSimpleType(Owner.PropertyType) Then Return
            Dim Child As Object = Owner.GetValue(Entity, Nothing)
            ' A missing part is created with its parameterless constructor. For example,
            ' FlowerRecipeId=12 with no FlowerRecipeId property creates FlowerRecipe if needed and
            ' sets its Id to 12.
            If Child Is Nothing AndAlso Owner.CanWrite Then
                Child = Activator.CreateInstance(Owner.PropertyType)
                Owner.SetValue(Entity, Child, Nothing)
            End If
            ' The recursion sets the part's own Id property, so it goes only one part deep.
            If Child IsNot Nothing Then SetEntityValue(Child, "Id", Value)
        End If
    End Sub

    ''' <summary>
    ''' A new row of Table (not added) whose columns take the entity's values of the same name, of
    ''' X.Id for a column "XId", or of a property of the entity's parts (Box.BoxCode for "BoxCode").
    ''' Unset ids (below 0) stay NULL.
    ''' </summary>
    Friend Shared Function FillEntityDataRow(ByVal Entity As Object, ByVal Table As DataTable) As DataRow
        ' The row is created from the table but not added to it. Columns left untouched keep their
        ' default value, DBNull unless the table defines another default.
        Dim Row As DataRow = Table.NewRow()
        For Each Column As DataColumn In Table.Columns
            Dim Value As Object = GetEntityValue(Entity, Column.ColumnName, True)
            ' A Nothing value, including a Nullable without a value, leaves the column at its
            ' default.
            If Value Is Nothing Then Continue For
            ' Only Integer ids are checked. For example, a Recipe whose FlowerRecipe.Id is -1
            ' leaves FlowerRecipeId NULL, so the procedure sees a new part rather than id -1.
            If Column.ColumnName.EndsWith("Id", StringComparison.OrdinalIgnoreCase) AndAlso TypeOf Value Is Integer AndAlso CInt(Value) < 0 Then Continue For
            Row(Column) = Value
        Next
        Return Row
    End Function

    ''' <summary>
    ''' Looks in three steps, and the first step that finds a value wins.
    ''' </summary>
    Private Shared Function GetEntityValue(ByVal Entity As Object, ByVal Name As String, ByVal SearchParts As Boolean) As Object
        If Entity Is Nothing Then Return Nothing
        Dim Prop As PropertyInfo = FindProperty(Entity, Name)
        ' First step: a non-indexed scalar property of that exact name, matched without regard to
        ' case.
        If Prop IsNot Nothing AndAlso Prop.GetIndexParameters().Length = 0 AndAlso IsSimpleType(Prop.PropertyType) Then Return Prop.GetValue(Entity, Nothing)
        ' Second step: "XId" reads X.Id, with part searching turned off for that nested read.
        If Name.Length > 2 AndAlso Name.EndsWith("Id", StringComparison.OrdinalIgnoreCase) Then
            Dim Owner As PropertyInfo = FindProperty(Entity, Name.Substring(0, Name.Length - 2))
            If Owner IsNot Nothing AndAlso Not IsSimpleType(Owner.PropertyType) Then Return GetEntityValue(Owner.GetValue(Entity, Nothing), "Id", False)
        End If
        ' Third step runs only at the top level, so parts of parts are never searched.
        If Not SearchParts Then Return Nothing
        ' Each non-indexed, non-scalar, non-collection property is searched one level down, as
        ' BoxCode reads Box.BoxCode. GetProperties has no fixed order, so when two parts share a
        ' property name, which one supplies the value is not defined.
        For Each Part As PropertyInfo In Entity.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If Part.GetIndexParameters().Length > 0 OrElse IsSimpleType(Part.PropertyType) OrElse GetType(System.Collections.IEnumerable).IsAssignableFrom(Part.PropertyType) Then Continue For
            Dim Value As Object = GetEntityValue(Part.GetValue(Entity, Nothing), Name, False)
            If Value IsNot Nothing Then Return Value
        Next
        Return Nothing
    End Function

#End Region

End Class
