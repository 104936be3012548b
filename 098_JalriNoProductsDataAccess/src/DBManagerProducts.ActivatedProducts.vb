' Looks up recipe and combo products for listing, by id fragment, name fragment or integration
' code, and returns them as full Product or ThinProduct objects. Each method builds one SQL string
' from a recipe SELECT and a combo SELECT joined by UNION, adding the recipe half only when
' GetActiveProductModel reports the Recipes model. The thin variants work in two steps: a first
' query gathers matching active recipe and combo ids into a comma-separated list, and a second
' query loads the rows whose ids are in that list. Any caller-supplied sort text passes through
' CheckSortParameters before it is appended as the ORDER BY clause.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Tools
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.HardGoods.BusinessEntities
Imports JalriNo.HardGoods.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Exceptions
Partial Public Class DBManagerProducts
    Inherits DBManagerCommon


#Region "GetActivatedProducts"
#Region "Products By ProductIds"
    ''' <summary>
    ''' Finds active, LifeCycle 0 recipes and combos whose id contains ProductIds as text, and
    ''' returns them as thin products, or Nothing when the first query finds no id at all. For
    ''' example, "12" also matches ids 112 and 120, because the match is LIKE '%12%'.
    ''' </summary>
    Public Function GetActivatedThinProductsByProductIds(ByVal ProductIds As String, ByVal IsActive As Boolean, ByVal SortParemetersString As String) As List(Of ThinProduct)

        Dim lProduct As New List(Of ThinProduct)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        ' Starts as Nothing so the Finally block can tell whether ExecuteReader ever returned a
        ' reader.
        Dim dr As IDataReader = Nothing
        Dim SQLString As String = ""
        'Get Activated ComboRecipes
        Dim dtComboRecipes As DataTable
        ' Holds the ids from the first query as a comma-separated list. The second query uses this
        ' list in both IN clauses.
        Dim strComboRecipeIds As String = ""

        ' Standalone recipes are searched only under the Recipes model. Its SELECT ends in UNION
        ' so that the combo SELECT below completes the statement.
        If GetActiveProductModel() = ActiveProductModel.Recipes Then
            'Get Activated ComboRecipes
            SQLString = " SELECT RecipeId FROM tblRecipes WHERE (RecipeId LIKE '%" & Replace(ProductIds, "'", "''") & "%')AND IsActive =  1 " & _
                               " AND LifeCycle = 0 UNION "
        End If

        ' The inner joins keep only combos that have at least one row in tblComboRecipes with a
        ' matching recipe. Without a recipe half, a combo with several recipes comes back once per
        ' recipe. The duplicate ids are harmless inside IN.
        SQLString &= "SELECT tblCombos.ComboId AS RecipeId" & _
                                  " FROM tblCombos INNER JOIN " & _
                                  " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN " & _
                                  " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId " & _
                                  " WHERE (tblCombos.ComboId LIKE '%" & Replace(ProductIds, "'", "''") & "%') AND tblCombos.IsActive = 1 AND tblCombos.LifeCycle = 0 "

        dtComboRecipes = Me.GetDataTable(SQLString)

        ' No matching id means no second query runs, and the method returns Nothing rather than an
        ' empty list.
        If Not dtComboRecipes Is Nothing AndAlso dtComboRecipes.Rows.Count > 0 Then

            For Each drComboRecipe As DataRow In dtComboRecipes.Rows
                strComboRecipeIds &= drComboRecipe("RecipeId").ToString().Trim() & ","
            Next

            ' Drops the trailing comma, so "5,7," becomes "5,7". The Rows.Count check above
            ' guarantees the string is not empty here.
            strComboRecipeIds = Microsoft.VisualBasic.Left(strComboRecipeIds, strComboRecipeIds.Length - 1)

            If GetActiveProductModel() = ActiveProductModel.Recipes Then

                ' Recipe half of the detail query. IsCombo is fixed at 0 here and at 1 in the
                ' combo half. Callers can therefore tell the two kinds apart in the merged result.
                SQLString = " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.IntegrationCode, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo,"
                SQLString &= " tblRecipes.BoxCode, tblRecipes.SeasonId, tblRecipes.CollectionId, tblRecipes.Specifications, "
                SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy,tblRecipes.PackUnit, tblRecipes.LastDateSold, tblRecipes.LastDateBought, "
                SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "
                SQLString &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                ' The same id list serves both halves, so each id matches in whichever of
                ' tblRecipes or tblCombos holds it.
                SQLString &= " WHERE tblRecipes.RecipeId IN (" & strComboRecipeIds.Trim() & ") "
                ' Every non-aggregated column must appear in the GROUP BY because SUM(Stems)
                ' collapses the flower rows of one recipe into a single row.
                SQLString &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.IntegrationCode, tblRecipes.Pack, tblRecipes.RecipeId "
                SQLString &= " , tblRecipes.SeasonId,tblRecipes.CollectionId, tblRecipes.Specifications, "
                SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.BoxCode, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateSold, tblRecipes.LastDateBought, "
                SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "

                ' UNION pairs columns by position and removes duplicate rows. Both halves must
                ' therefore list the same columns in the same order.
                SQLString &= " UNION "

            End If

            ' For combos, Pack is the total Quantity over the combo's recipes, and Stems weights
            ' each recipe's stems by its quantity. If a combo has 2 of a 10-stem recipe and 3 of a
            ' 5-stem recipe, each joining one flower row, then Pack = 5 and Stems = 2*10 + 3*5 =
            ' 35.
            SQLString &= " SELECT tblCombos.ProductId, tblCombos.Name, tblCombos.IntegrationCode, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,"
            SQLString &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo, "
            SQLString &= " tblCombos.BoxCode, tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
            SQLString &= " tblCombos.OwnerCompanyId, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateSold, tblCombos.LastDateBought, "
            SQLString &= " tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.LifeCycle, tblCombos.IsActive "
            SQLString &= " FROM tblCombos INNER JOIN "
            SQLString &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
            SQLString &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
            SQLString &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            SQLString &= " WHERE tblCombos.ComboId IN (" & strComboRecipeIds.Trim() & ")"
            SQLString &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.IntegrationCode, tblCombos.ProductId "
            SQLString &= " ,tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
            SQLString &= " tblCombos.OwnerCompanyId, tblCombos.BoxCode, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit,  tblCombos.LastDateSold, tblCombos.LastDateBought, "
            SQLString &= " tblCombos.LifeCycle, tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.IsActive "

            ' The ORDER BY applies to the whole UNION result. Name refers to the output column
            ' named by the first SELECT.
            If SortParemetersString = "" Then
                SQLString &= " ORDER BY Name ASC"
            Else
                ' CheckSortParameters throws ArgumentException before anything runs if any
                ' comma-separated term is not a plain column reference with an optional direction.
                SQLString &= " ORDER BY " & CheckSortParameters(SortParemetersString)
            End If

            cnn.Open()

            cmd.Connection = cnn
            cmd.CommandText = SQLString


            Try
                ' Each row is mapped through LoadThinProduct in reader order, so the list keeps
                ' the SQL sort order.
                dr = cmd.ExecuteReader
                While dr.Read
                    lProduct.Add(LoadThinProduct(dr))
                End While
            Catch ex As Exception
                ' The exception reaches the caller only after the Finally block has closed the
                ' reader and connection.
                Throw ex
            Finally
                ' Closes the reader before the connection, then disposes the connection and the
                ' command.
                If dr IsNot Nothing Then If dr.IsClosed = False Then dr.Close()
                cnn.Close()
                cnn.Dispose()
                cmd.Dispose()
            End Try

            Return lProduct
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "Products by Name"
    ''' <summary>
    ''' Returns full Product objects for recipes and combos whose name contains Name, restricted to
    ''' LifeCycle 0 and to the given active flag. It returns an empty list, never Nothing, when
    ''' nothing matches.
    ''' </summary>
    Public Function GetActivatedProductsByName(ByVal Name As String, ByVal IsActive As Boolean, ByVal SortParemetersString As String) As List(Of Product)

        Dim lProduct As New List(Of Product)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As IDataReader = Nothing
        Dim SQLString As String = ""

        ' The recipe half is included only under the Recipes model; otherwise the statement starts
        ' directly with the combo SELECT.
        If GetActiveProductModel() = ActiveProductModel.Recipes Then

            SQLString = " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.IntegrationCode, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo,"
            SQLString &= " tblRecipes.BoxCode, tblRecipes.SeasonId, tblRecipes.CollectionId, tblRecipes.Specifications, "
            SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, "
            SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive  "
            SQLString &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            ' A VB True converts to -1 through CInt, so Math.Abs turns True into 1 and False into
            ' 0, which are the values compared against IsActive.
            SQLString &= " WHERE tblRecipes.Name LIKE '%' + @Name + '%' AND tblRecipes.LifeCycle = 0 AND tblRecipes.IsActive = " & Math.Abs(CInt(IsActive)).ToString
            SQLString &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
            SQLString &= " , tblRecipes.SeasonId,tblRecipes.CollectionId, tblRecipes.Specifications, "
            SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.BoxCode, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, tblRecipes.IntegrationCode, "
            SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "

            ' Both halves must keep matching column order because UNION aligns them by position.
            SQLString &= " UNION "

        End If

        ' Pack and Stems are derived per combo the same way as in the thin lookups: total
        ' quantity, and quantity-weighted stems.
        SQLString &= " SELECT tblCombos.ProductId, tblCombos.Name, tblCombos.IntegrationCode, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,"
        SQLString &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo, "
        SQLString &= " tblCombos.BoxCode, tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
        SQLString &= " tblCombos.OwnerCompanyId, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold,  "
        SQLString &= " tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.LifeCycle, tblCombos.IsActive "
        SQLString &= " FROM tblCombos INNER JOIN "
        SQLString &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
        SQLString &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        SQLString &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        ' The one @Name parameter is shared by both halves of the UNION.
        SQLString &= " WHERE tblCombos.Name LIKE '%' + @Name + '%' AND tblCombos.LifeCycle = 0 AND tblCombos.IsActive = " & Math.Abs(CInt(IsActive)).ToString
        SQLString &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
        SQLString &= " ,tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
        SQLString &= " tblCombos.OwnerCompanyId, tblCombos.BoxCode, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold, tblCombos.IntegrationCode, "
        SQLString &= " tblCombos.LifeCycle, tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.IsActive "

        ' An empty sort string falls back to sorting by name, ascending.
        If SortParemetersString = "" Then
            SQLString &= " ORDER BY Name ASC"
        Else
            SQLString &= " ORDER BY " & CheckSortParameters(SortParemetersString)
        End If

        cnn.Open()

        cmd.Connection = cnn
        cmd.CommandText = SQLString
        ' A Name of Nothing becomes an empty string, so the filter becomes LIKE '%%' and every
        ' non-null name matches.
        cmd.Parameters.AddWithValue("@Name", If(Name, ""))

        ' LoadProduct is called with False for every row. The rows come back in the order chosen
        ' above.
        Try
            dr = cmd.ExecuteReader
            While dr.Read
                lProduct.Add(LoadProduct(dr, False))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing Then If dr.IsClosed = False Then dr.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        ' The list may be empty but is never Nothing.
        Return lProduct

    End Function

    'Get Thin Products By Name
    Public Function GetActivatedThinProductsByName(ByVal Name As String, ByVal IsActive As Boolean, ByVal SortParemetersString As String) As List(Of ThinProduct)

        ' Thin counterpart of the name search, using the two-step id lookup. Only rows with
        ' IsActive = 1 and LifeCycle 0 are collected. The method returns Nothing when no id
        ' matches.
        Dim lProduct As New List(Of ThinProduct)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As IDataReader = Nothing
        Dim SQLString As String = ""
        'Get Activated ComboRecipes
        Dim dtComboRecipes As DataTable
        Dim strComboRecipeIds As String = ""

        If GetActiveProductModel() = ActiveProductModel.Recipes Then
            'Get Activated ComboRecipes
            SQLString = " SELECT RecipeId FROM tblRecipes WHERE (Name LIKE '%" & Name.Trim().Replace("'", "''") & "%')AND IsActive =  1 " & _
                               " AND LifeCycle = 0 UNION "
        End If

        ' Name is trimmed and its quotes doubled before being embedded in the LIKE text. Name must
        ' not be Nothing because Trim is called on it.
        SQLString &= "SELECT tblCombos.ComboId AS RecipeId" & _
                                  " FROM tblCombos INNER JOIN " & _
                                  " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN " & _
                                  " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId " & _
                                  " WHERE (tblCombos.Name LIKE '%" & Name.Trim().Replace("'", "''") & "%') AND tblCombos.IsActive = 1 AND tblCombos.LifeCycle = 0 "

        ' GetDataTable runs the id query. The result decides whether the second query is built at
        ' all.
        dtComboRecipes = Me.GetDataTable(SQLString)

        ' An empty or missing id table ends the method with Nothing.
        If Not dtComboRecipes Is Nothing AndAlso dtComboRecipes.Rows.Count > 0 Then

            For Each drComboRecipe As DataRow In dtComboRecipes.Rows
                strComboRecipeIds &= drComboRecipe("RecipeId").ToString().Trim() & ","
            Next

            ' Removes the final comma left by the loop above. At least one id exists at this
            ' point.
            strComboRecipeIds = Microsoft.VisualBasic.Left(strComboRecipeIds, strComboRecipeIds.Length - 1)

            If GetActiveProductModel() = ActiveProductModel.Recipes Then

                ' Recipe half of the detail query, limited to the ids collected above and grouped
                ' so that SUM(Stems) gives one row per recipe.
                SQLString = " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.IntegrationCode, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo,"
                SQLString &= " tblRecipes.BoxCode, tblRecipes.SeasonId, tblRecipes.CollectionId, tblRecipes.Specifications, "
                SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, "
                SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive  "
                SQLString &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                ' Recipe ids and combo ids share one list, so an id only yields rows from the
                ' table that contains it.
                SQLString &= " WHERE tblRecipes.RecipeId IN (" & strComboRecipeIds.Trim() & ") "
                SQLString &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
                SQLString &= " , tblRecipes.SeasonId,tblRecipes.CollectionId, tblRecipes.Specifications, "
                SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.BoxCode, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, tblRecipes.IntegrationCode, "
                SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "

                SQLString &= " UNION "

            End If

            ' For combos, Pack is the total quantity and Stems is weighted by quantity, for
            ' example 2×10 + 3×5 = 35 for two recipes.
            SQLString &= " SELECT tblCombos.ProductId, tblCombos.Name, tblCombos.IntegrationCode, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,"
            SQLString &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo, "
            SQLString &= " tblCombos.BoxCode, tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
            SQLString &= " tblCombos.OwnerCompanyId, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold,  "
            SQLString &= " tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.LifeCycle, tblCombos.IsActive "
            SQLString &= " FROM tblCombos INNER JOIN "
            SQLString &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
            SQLString &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
            SQLString &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            ' Duplicate ids in the list, from combos with several recipes, do not duplicate rows,
            ' because the GROUP BY collapses them.
            SQLString &= " WHERE tblCombos.ComboId IN (" & strComboRecipeIds.Trim() & ")"
            SQLString &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
            SQLString &= " ,tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
            SQLString &= " tblCombos.OwnerCompanyId, tblCombos.BoxCode, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold, tblCombos.IntegrationCode, "
            SQLString &= " tblCombos.LifeCycle, tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.IsActive "

            ' Sort text other than empty is checked term by term before being appended.
            If SortParemetersString = "" Then
                SQLString &= " ORDER BY Name ASC"
            Else
                SQLString &= " ORDER BY " & CheckSortParameters(SortParemetersString)
            End If

            ' The connection is opened only on this branch, so the Nothing return above leaves no
            ' connection to close.
            cnn.Open()

            cmd.Connection = cnn
            cmd.CommandText = SQLString


            ' Rows are mapped through LoadThinProduct. The Finally block releases the reader,
            ' connection and command even when mapping throws.
            Try
                dr = cmd.ExecuteReader
                While dr.Read
                    lProduct.Add(LoadThinProduct(dr))
                End While
            Catch ex As Exception
                Throw ex
            Finally
                If dr IsNot Nothing Then If dr.IsClosed = False Then dr.Close()
                cnn.Close()
                cnn.Dispose()
                cmd.Dispose()
            End Try

            ' Returned only when the id query found at least one id. The list may still be empty
            ' if the joins drop every id.
            Return lProduct
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "Products by IntegrationCode"
    ''' <summary>
    ''' Returns full products whose IntegrationCode contains the given text, restricted to LifeCycle
    ''' 0 and to the given active flag. It follows the same UNION layout as the name search.
    ''' </summary>
    Public Function GetActivatedProductsByIntegrationCode(ByVal IntegrationCode As String, ByVal IsActive As Boolean, ByVal SortParemetersString As String) As List(Of Product)

        Dim lProduct As New List(Of Product)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As IDataReader = Nothing
        Dim SQLString As String = ""

        If GetActiveProductModel() = ActiveProductModel.Recipes Then

            SQLString = " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.IntegrationCode, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo,"
            SQLString &= " tblRecipes.BoxCode, tblRecipes.SeasonId, tblRecipes.CollectionId, tblRecipes.Specifications, "
            SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, "
            SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "
            SQLString &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            ' Containment match: "AB" matches codes such as "XAB1". The active flag becomes 1 or 0
            ' through Math.Abs(CInt(...)).
            SQLString &= " WHERE tblRecipes.IntegrationCode LIKE '%' + @IntegrationCode + '%' AND tblRecipes.LifeCycle = 0 AND tblRecipes.IsActive = " & Math.Abs(CInt(IsActive)).ToString
            SQLString &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
            SQLString &= " , tblRecipes.SeasonId,tblRecipes.CollectionId, tblRecipes.Specifications, "
            SQLString &= " tblRecipes.OwnerCompanyId, tblRecipes.BoxCode, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, tblRecipes.IntegrationCode, "
            SQLString &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "

            SQLString &= " UNION "

        End If

        ' Combo half. Its Pack and Stems follow the same quantity-based derivation as the other
        ' lookups.
        SQLString &= " SELECT tblCombos.ProductId, tblCombos.Name, tblCombos.IntegrationCode, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,"
        SQLString &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo, "
        SQLString &= " tblCombos.BoxCode, tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
        SQLString &= " tblCombos.OwnerCompanyId, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold,  "
        SQLString &= " tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.LifeCycle, tblCombos.IsActive "
        SQLString &= " FROM tblCombos INNER JOIN "
        SQLString &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
        SQLString &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        SQLString &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        ' The combo half reuses the @IntegrationCode parameter and the same active flag as the
        ' recipe half.
        SQLString &= " WHERE tblCombos.IntegrationCode LIKE '%' + @IntegrationCode + '%' AND tblCombos.LifeCycle = 0 AND tblCombos.IsActive = " & Math.Abs(CInt(IsActive)).ToString
        SQLString &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
        SQLString &= " ,tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
        SQLString &= " tblCombos.OwnerCompanyId, tblCombos.BoxCode, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold, tblCombos.IntegrationCode, "
        SQLString &= " tblCombos.LifeCycle, tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.IsActive "

        ' Without caller sort text the results come back ordered by name.
        If SortParemetersString = "" Then
            SQLString &= " ORDER BY Name ASC"
        Else
            SQLString &= " ORDER BY " & CheckSortParameters(SortParemetersString)
        End If

        cnn.Open()

        cmd.Connection = cnn
        cmd.CommandText = SQLString
        ' Nothing is replaced by an empty string, which makes the LIKE match every non-null
        ' integration code.
        cmd.Parameters.AddWithValue("@IntegrationCode", If(IntegrationCode, ""))


        ' Each row is read through LoadProduct with False, exactly as in the name search.
        Try
            dr = cmd.ExecuteReader
            While dr.Read
                lProduct.Add(LoadProduct(dr, False))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing Then If dr.IsClosed = False Then dr.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        ' An empty list, not Nothing, signals no match.
        Return lProduct

    End Function
#End Region


#End Region

    ''' <summary>
    ''' Checks caller-supplied ORDER BY text and returns it unchanged. It throws ArgumentException
    ''' when any term fails the pattern.
    ''' </summary>
    Private Function CheckSortParameters(ByVal SortParemetersString As String) As String
        ' Splits on commas only. An empty string yields one empty term, which fails the pattern,
        ' so callers test for "" before calling.
        For Each sortTerm As String In SortParemetersString.Split(","c)
            ' Each term must be a column name or bracketed name, optionally dotted, and optionally
            ' followed by ASC or DESC, in any letter case. For example, "tblRecipes.Name desc,
            ' [Pack]" passes, while "Name DESC NULLS" fails because of the extra word.
            If Not Regex.IsMatch(sortTerm, "^\s*(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)(\.(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))*(\s+(ASC|DESC))?\s*$", RegexOptions.IgnoreCase) Then
                ' The first failing term stops the check, and no SQL is run by the caller.
                Throw New ArgumentException("Invalid sort parameters.", "SortParemetersString")
            End If
        Next
        ' The original string, with its spacing intact, is what ends up after ORDER BY.
        Return SortParemetersString
    End Function

End Class
