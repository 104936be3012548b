' Builds Product entities from rows of a sale-order DataSet and supplies row-matching predicates
' for walking that DataSet one level at a time. ProductRowScope holds the DataSet and the
' DBManagerSales whose converters every load goes through. GroupRowScope, LineRowScope and
' SaleOrderLineScope each keep the current group row, line row or loaded line, and link upward
' through their Owner fields. Their Matches functions compare one key column of a candidate row
' with that current item, so they fit LINQ Where calls or the Func(Of DataRow, Boolean) fields.
' Each copy constructor carries over only the current item.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    Partial Friend NotInheritable Class ProductRowScope
        ''' <summary>
        ''' Read by LoadProduct at table indexes 10, 11 and 12; it must be set before LoadProduct
        ''' runs, or indexing its Tables throws a null reference.
        ''' </summary>
        Public SaleOrderData As DataSet
        ''' <summary>
        ''' Supplies the FormatLoadEntitie* converters and GetProductType used by LoadProduct; it
        ''' must be set before the first column is read.
        ''' </summary>
        Public Manager As DBManagerSales

        ''' <summary>
        ''' Maps one product row onto a new Product. Most columns go through Manager's converters,
        ''' but IsCombo, ProductId and LifeCycle use direct VB conversions, which throw on DBNull.
        ''' Every column named here must exist in the row, since indexing a DataRow by an unknown
        ''' column name throws.
        ''' </summary>
        Friend Function LoadProduct(productRow As DataRow) As Product
            Dim prod As New Product()
            ' The Id comes from the RecipeId column, and this same value is the key later used to
            ' pick component rows.
            prod.Id = Manager.FormatLoadEntitieInteger(productRow("RecipeId"))
            prod.Name = Manager.FormatLoadEntitieString(productRow("Name"))
            prod.IntegrationCode = Manager.FormatLoadEntitieString(productRow("IntegrationCode"))
            prod.Box.BoxCode = Manager.FormatLoadEntitieString(productRow("BoxCode"))
            prod.Pack = Manager.FormatLoadEntitieInteger(productRow("Pack"))
            prod.Season.Id = Manager.FormatLoadEntitieInteger(productRow("SeasonId"))
            prod.Collection.Id = Manager.FormatLoadEntitieInteger(productRow("CollectionId"))
            prod.Specifications = Manager.FormatLoadEntitieString(productRow("Specifications"))
            prod.IsCombo = CBool(productRow("IsCombo"))
            ' The product type is resolved through Manager from the ProductId column rather than
            ' stored on the row.
            prod.ProductType = Manager.GetProductType(CInt(productRow("ProductId")))
            ' Stems passes through the string converter and then CInt, so "12" becomes 12, while
            ' non-numeric text throws.
            prod.Quantity = CInt(Manager.FormatLoadEntitieString(productRow("Stems")))
            prod.DefaultPackUnit = Manager.FormatLoadEntitieInteger(productRow("PackUnit"))
            prod.OwnerId = Manager.FormatLoadEntitieInteger(productRow("OwnerCompanyId"))
            prod.ForeignId = Manager.FormatLoadEntitieInteger(productRow("ForeignId"))
            prod.DateModified = Manager.FormatLoadEntitieDate(productRow("DateModified"))
            prod.ModifiedBy = Manager.FormatLoadEntitieString(productRow("ModifiedBy"))
            ' Both dates go through DBManagerCommon.Cast with TypeCode.DateTime before CDate.
            prod.LastDateSold = CDate(DBManagerCommon.Cast(productRow("LastDateSold"), TypeCode.DateTime, False))
            prod.LastDateBought = CDate(DBManagerCommon.Cast(productRow("LastDateBought"), TypeCode.DateTime, False))
            ' The stored integer is cast to ProductLifeCycle by value; an integer with no matching
            ' member still converts without error.
            prod.LifeCycle = CType(CInt(productRow("LifeCycle")), ProductLifeCycle)
            prod.ParentId = CInt(DBManagerCommon.Cast(productRow("ParentRecipeId"), TypeCode.Int32, False))
            prod.ParentIsCombo = CBool(DBManagerCommon.Cast(productRow("ParentIsCombo"), TypeCode.Boolean, False))
            ' On DBNull, DefaultManufacture keeps whatever value a new Product starts with.
            If productRow("DefaultManufacture") IsNot DBNull.Value Then prod.DefaultManufacture = Convert.ToInt32(productRow("DefaultManufacture"))
            If productRow("Identifier") IsNot DBNull.Value Then
                ' The identifier is parsed from the column's string form; Guid.Parse throws
                ' FormatException for text not in a GUID layout.
                prod.Identifier = Guid.Parse(productRow("Identifier").ToString())
            Else
                prod.Identifier = Nothing
            End If
            ' Any component list on the new Product is replaced with a fresh empty list before the
            ' component rows are selected.
            prod.RecipeComponents = New List(Of ThinRecipeComponent)()
            ' IsCombo chooses the component table: combos look at table 10 and others at table 11,
            ' both filtered on RecipeId equal to prod.Id.
            If prod.IsCombo Then
                SaleOrderData.Tables(10).Rows.Cast(Of DataRow)().Where(Function(row As DataRow) row("RecipeId") = prod.Id).Select(
                    Function(componentRow As DataRow)
                        Dim component As New ThinRecipeComponent()
                        component.Recipe.Id = CInt(componentRow("RecipeId"))
                        ' A component's recipe details are taken from table 12 rows whose RecipeId
                        ' equals the component row's RecipeId.
                        component.Recipe = SaleOrderData.Tables(12).Rows.Cast(Of DataRow)().Where(Function(row As DataRow) row("RecipeId") = componentRow("RecipeId")).Select(
                            Function(recipeRow As DataRow)
                                Dim recipeEntity As New Recipe()
                                recipeEntity.Id = Manager.FormatLoadEntitieInteger(recipeRow("RecipeId"))
                                recipeEntity.Name = Manager.FormatLoadEntitieString(recipeRow("Name"))
                                recipeEntity.IntegrationCode = Manager.FormatLoadEntitieString(recipeRow("IntegrationCode"))
                                recipeEntity.Box.BoxCode = Manager.FormatLoadEntitieString(recipeRow("BoxCode"))
                                recipeEntity.Season.Id = Manager.FormatLoadEntitieInteger(recipeRow("SeasonId"))
                                recipeEntity.Collection.Id = Manager.FormatLoadEntitieInteger(recipeRow("CollectionId"))
                                recipeEntity.Specifications = Manager.FormatLoadEntitieString(recipeRow("Specifications"))
                                recipeEntity.IsCombo = CBool(recipeRow("IsCombo"))
                                recipeEntity.ProductType = Manager.GetProductType(CInt(recipeRow("ProductId")))
                                recipeEntity.DefaultPackUnit = Manager.FormatLoadEntitieInteger(recipeRow("PackUnit"))
                                ' A DBNull Stems column yields Quantity -1 instead of a converted
                                ' value.
                                If recipeRow("Stems") Is DBNull.Value Then
                                    recipeEntity.Quantity = -1
                                Else
                                    recipeEntity.Quantity = Manager.FormatLoadEntitieInteger(recipeRow("Stems"))
                                End If
                                ' Pack takes -1 under the same Stems test as Quantity; otherwise
                                ' it reads the Pack column.
                                If recipeRow("Stems") Is DBNull.Value Then
                                    recipeEntity.Pack = -1
                                Else
                                    recipeEntity.Pack = Manager.FormatLoadEntitieInteger(recipeRow("Pack"))
                                End If
                                recipeEntity.OwnerId = Manager.FormatLoadEntitieInteger(recipeRow("OwnerCompanyId"))
                                recipeEntity.ForeignId = Manager.FormatLoadEntitieInteger(recipeRow("ForeignId"))
                                recipeEntity.DateModified = Manager.FormatLoadEntitieDate(recipeRow("DateModified"))
                                recipeEntity.ModifiedBy = Manager.FormatLoadEntitieString(recipeRow("ModifiedBy"))
                                ' Nested recipes carry no flower or hardgood component lists, so
                                ' callers of these entities cannot rely on them being filled.
                                recipeEntity.FlowerRecipe.FlowerComponents = Nothing
                                recipeEntity.HardgoodRecipe.HardgoodComponents = Nothing
                                recipeEntity.LifeCycle = CType(CInt(recipeRow("LifeCycle")), ProductLifeCycle)
                                recipeEntity.ParentId = CInt(DBManagerCommon.Cast(recipeRow("ParentRecipeId"), TypeCode.Int32, False))
                                recipeEntity.ParentIsCombo = CBool(DBManagerCommon.Cast(recipeRow("ParentIsCombo"), TypeCode.Boolean, False))
                                recipeEntity.UPC = CStr(DBManagerCommon.Cast(recipeRow("UPC"), TypeCode.String, False))
                                ' Unlike the neighbouring lines, the Cast result here is assigned
                                ' without an explicit conversion, and the last argument is True.
                                recipeEntity.UPCPrice = DBManagerCommon.Cast(recipeRow("UPCPrice"), TypeCode.Decimal, True)
                                ' Any exception while converting DefaultManufacture is caught and
                                ' discarded, leaving the recipe's initial value in place.
                                Try
                                    recipeEntity.DefaultManufacture = CInt(DBManagerCommon.Cast(recipeRow("DefaultManufacture"), TypeCode.Int32, False))
                                Catch ex As Exception
                                End Try
                                Return recipeEntity
                            End Function)
                        ' The component quantity goes through the string converter and then CInt,
                        ' so non-numeric text throws.
                        component.Quantity = CInt(Manager.FormatLoadEntitieString(componentRow("Quantity")))
                        ' SequenceNumber is assigned only when the column holds a value; otherwise
                        ' it keeps its initial value.
                        If componentRow("SequenceNumber") IsNot DBNull.Value Then component.SequenceNumber = Manager.FormatLoadEntitieString(componentRow("SequenceNumber"))
                        prod.RecipeComponents.Add(component)
                        Return Nothing
                    End Function)
            Else
                ' The non-combo branch repeats the combo branch step for step, differing only in
                ' reading table 11.
                SaleOrderData.Tables(11).Rows.Cast(Of DataRow)().Where(Function(row As DataRow) row("RecipeId") = prod.Id).Select(
                    Function(componentRow As DataRow)
                        Dim component As New ThinRecipeComponent()
                        component.Recipe.Id = CInt(componentRow("RecipeId"))
                        component.Recipe = SaleOrderData.Tables(12).Rows.Cast(Of DataRow)().Where(Function(row As DataRow) row("RecipeId") = componentRow("RecipeId")).Select(
                            Function(recipeRow As DataRow)
                                Dim recipeEntity As New Recipe()
                                recipeEntity.Id = Manager.FormatLoadEntitieInteger(recipeRow("RecipeId"))
                                recipeEntity.Name = Manager.FormatLoadEntitieString(recipeRow("Name"))
                                recipeEntity.IntegrationCode = Manager.FormatLoadEntitieString(recipeRow("IntegrationCode"))
                                recipeEntity.Box.BoxCode = Manager.FormatLoadEntitieString(recipeRow("BoxCode"))
                                recipeEntity.Season.Id = Manager.FormatLoadEntitieInteger(recipeRow("SeasonId"))
                                recipeEntity.Collection.Id = Manager.FormatLoadEntitieInteger(recipeRow("CollectionId"))
                                recipeEntity.Specifications = Manager.FormatLoadEntitieString(recipeRow("Specifications"))
                                recipeEntity.IsCombo = CBool(recipeRow("IsCombo"))
                                recipeEntity.ProductType = Manager.GetProductType(CInt(recipeRow("ProductId")))
                                recipeEntity.DefaultPackUnit = Manager.FormatLoadEntitieInteger(recipeRow("PackUnit"))
                                If recipeRow("Stems") Is DBNull.Value Then
                                    recipeEntity.Quantity = -1
                                Else
                                    recipeEntity.Quantity = Manager.FormatLoadEntitieInteger(recipeRow("Stems"))
                                End If
                                If recipeRow("Stems") Is DBNull.Value Then
                                    recipeEntity.Pack = -1
                                Else
                                    recipeEntity.Pack = Manager.FormatLoadEntitieInteger(recipeRow("Pack"))
                                End If
                                recipeEntity.OwnerId = Manager.FormatLoadEntitieInteger(recipeRow("OwnerCompanyId"))
                                recipeEntity.ForeignId = Manager.FormatLoadEntitieInteger(recipeRow("ForeignId"))
                                recipeEntity.DateModified = Manager.FormatLoadEntitieDate(recipeRow("DateModified"))
                                recipeEntity.ModifiedBy = Manager.FormatLoadEntitieString(recipeRow("ModifiedBy"))
                                recipeEntity.FlowerRecipe.FlowerComponents = Nothing
                                recipeEntity.HardgoodRecipe.HardgoodComponents = Nothing
                                recipeEntity.LifeCycle = CType(CInt(recipeRow("LifeCycle")), ProductLifeCycle)
                                recipeEntity.ParentId = CInt(DBManagerCommon.Cast(recipeRow("ParentRecipeId"), TypeCode.Int32, False))
                                recipeEntity.ParentIsCombo = CBool(DBManagerCommon.Cast(recipeRow("ParentIsCombo"), TypeCode.Boolean, False))
                                recipeEntity.UPC = CStr(DBManagerCommon.Cast(recipeRow("UPC"), TypeCode.String, False))
                                recipeEntity.UPCPrice = DBManagerCommon.Cast(recipeRow("UPCPrice"), TypeCode.Decimal, True)
                                Try
                                    recipeEntity.DefaultManufacture = CInt(DBManagerCommon.Cast(recipeRow("DefaultManufacture"), TypeCode.Int32, False))
                                Catch ex As Exception
                                End Try
                                Return recipeEntity
                            End Function)
                        component.Quantity = CInt(Manager.FormatLoadEntitieString(componentRow("Quantity")))
                        If componentRow("SequenceNumber") IsNot DBNull.Value Then component.SequenceNumber = Manager.FormatLoadEntitieString(componentRow("SequenceNumber"))
                        prod.RecipeComponents.Add(component)
                        Return Nothing
                    End Function)
            End If
            Return prod
        End Function
    End Class

    ''' <summary>
    ''' Holds the group row currently being processed. The four Func fields have the same signature
    ''' as the Matches methods below, so those methods can be stored in them as delegates.
    ''' </summary>
    Friend NotInheritable Class GroupRowScope
        Public GroupRow As DataRow
        Public Owner As ProductRowScope
        Public GroupFilter As Func(Of DataRow, Boolean)
        Public OrderFilter As Func(Of DataRow, Boolean)
        Public SecondOrderFilter As Func(Of DataRow, Boolean)
        Public SecondGroupFilter As Func(Of DataRow, Boolean)

        ''' <summary>
        ''' Copies only GroupRow; Owner and all four filters stay Nothing. Passing Nothing yields a
        ''' scope with every field unset.
        ''' </summary>
        Public Sub New(other As GroupRowScope)
            If other IsNot Nothing Then GroupRow = other.GroupRow
        End Sub

        Friend Function MatchesGroup(row As DataRow) As Boolean
            ' Compares the two GroupId values as Objects in a late-bound comparison. GroupRow must
            ' be set, or this throws a null reference.
            Return CBool(row("GroupId") = GroupRow("GroupId"))
        End Function

        Friend Function MatchesOrder(row As DataRow) As Boolean
            ' Selects rows that belong to the same order as the current group row, using its
            ' OrderId.
            Return CBool(row("OrderId") = GroupRow("OrderId"))
        End Function

        ''' <summary>
        ''' Performs the same OrderId comparison as MatchesOrder.
        ''' </summary>
        Friend Function MatchesOrderSecond(row As DataRow) As Boolean
            Return CBool(row("OrderId") = GroupRow("OrderId"))
        End Function

        ''' <summary>
        ''' Performs the same GroupId comparison as MatchesGroup.
        ''' </summary>
        Friend Function MatchesGroupSecond(row As DataRow) As Boolean
            Return CBool(row("GroupId") = GroupRow("GroupId"))
        End Function
    End Class

    ''' <summary>
    ''' Holds the current line row. Owner links back to the enclosing group scope.
    ''' </summary>
    Friend NotInheritable Class LineRowScope
        Public LineRow As DataRow
        Public Owner As GroupRowScope

        ''' <summary>
        ''' Copies only LineRow; Owner is left Nothing.
        ''' </summary>
        Public Sub New(other As LineRowScope)
            If other IsNot Nothing Then LineRow = other.LineRow
        End Sub

        Friend Function MatchesLine(row As DataRow) As Boolean
            ' Matches rows whose LineId equals that of the current line row; LineRow must be set.
            Return CBool(row("LineId") = LineRow("LineId"))
        End Function
    End Class

    ''' <summary>
    ''' Compares against the loaded SaleOrderLine entity rather than a DataRow, so Line must be
    ''' assigned before any Matches call.
    ''' </summary>
    Friend NotInheritable Class SaleOrderLineScope
        Public Line As SaleOrderLine
        Public Owner As LineRowScope
        Public LineFilter As Func(Of DataRow, Boolean)
        Public SecondLineFilter As Func(Of DataRow, Boolean)
        Public OrderLineFilter As Func(Of DataRow, Boolean)
        Public ThirdLineFilter As Func(Of DataRow, Boolean)

        ''' <summary>
        ''' Copies only Line; Owner and the four filters stay Nothing.
        ''' </summary>
        Public Sub New(other As SaleOrderLineScope)
            If other IsNot Nothing Then Line = other.Line
        End Sub

        Friend Function MatchesLine(row As DataRow) As Boolean
            ' Compares the row's LineId with Line.Id through a late-bound Object comparison.
            Return CBool(row("LineId") = Line.Id)
        End Function

        Friend Function MatchesLineSecond(row As DataRow) As Boolean
            Return CBool(row("LineId") = Line.Id)
        End Function

        Friend Function MatchesOrderLine(row As DataRow) As Boolean
            ' Uses the OrderLineId column instead of LineId, for tables keyed that way.
            Return CBool(row("OrderLineId") = Line.Id)
        End Function

        Friend Function MatchesLineThird(row As DataRow) As Boolean
            ' Performs the same LineId comparison as MatchesLine; MatchesLineSecond and
            ' MatchesLineFourth do likewise.
            Return CBool(row("LineId") = Line.Id)
        End Function

        Friend Function MatchesLineFourth(row As DataRow) As Boolean
            Return CBool(row("LineId") = Line.Id)
        End Function

        Friend Function MatchesProduct(row As DataRow) As Boolean
            ' Matches on RecipeId against the line's product, so Line.Product must also be
            ' non-null.
            Return CBool(row("RecipeId") = Line.Product.Id)
        End Function
    End Class

End Class
