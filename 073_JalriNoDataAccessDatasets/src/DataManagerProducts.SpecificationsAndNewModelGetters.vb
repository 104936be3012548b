' Builds SQL text for product recipes and combos and runs most of it through the inherited
' GetDataTable, returning DataTables or small lists. Several methods join integer ids into a
' comma-separated string for an IN clause and trim the final comma. GetSpecification and
' GetRecipeName instead open their own SqlConnection from ConnectionString to read one scalar
' value, and they turn read errors into empty strings. The two integration-code searches combine
' recipes and combos with UNION ALL, tag each row with IsCombo, and page results by numbering rows
' and selecting an IndexId window computed from PageNumber and ItemsPerPage.
' GetActiveSingleProducts first resolves its flower, hardgood and season filters into id lists,
' then runs one batch that sorts into temp tables and returns the requested page.
Imports System.Data
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

#Region "Custom"

    ''' <summary>
    ''' Returns per-recipe flower lines from qryRecipesAndFlowers with stems summed across rows that
    ''' share the same recipe, type, color, grade and variety, so repeated flower lines in one
    ''' recipe collapse into a single total.
    ''' </summary>
    Public Function GetRecipeFlowers(ByVal RecipeIds As List(Of Integer)) As DataTable
        Dim sSQL As String
        Dim sListRecipeIds As String = ""

        ' Joins the ids into a comma list for the IN clause; the trailing comma is trimmed below,
        ' so [12, 40] becomes "12,40".
        For Each RecipeId As Integer In RecipeIds
            sListRecipeIds += RecipeId.ToString + ","
        Next
        If sListRecipeIds.Length > 0 Then
            sListRecipeIds = sListRecipeIds.Substring(0, sListRecipeIds.Length - 1)
        End If

        sSQL = " SELECT RecipeId, TypeId, ColorId, GradeId, VarietyId, "
        sSQL += " Flower, Color, Grade, Variety, SUM(Stems) AS Stems "
        sSQL += " FROM qryRecipesAndFlowers "

        sSQL += " WHERE RecipeId IN(" + sListRecipeIds + ") "
        sSQL += " GROUP BY RecipeId, TypeId, ColorId, GradeId, VarietyId, "
        sSQL += " Flower, Color, Grade, Variety "

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Lists sold-product stem needs for the given recipes with DueDate between DateFrom and
    ''' DateTo, inclusive at both ends; the dates go in as quoted strings, so their format must be
    ''' one the database can compare against DueDate.
    ''' </summary>
    Public Function GetFlowerNeeds(ByVal RecipeIds As List(Of Integer), ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim sSQL As String = ""
        Dim sListRecipeIds As String = ""
        For Each RecipeId As Integer In RecipeIds
            sListRecipeIds += RecipeId.ToString + ","
        Next
        If sListRecipeIds.Length > 0 Then
            sListRecipeIds = sListRecipeIds.Substring(0, sListRecipeIds.Length - 1)
        End If


        sSQL = " SELECT DueDate, ProductId, RecipeId, Name, TypeId, ColorId, GradeId, VarietyId, Flower, Color, Grade, Variety, RecipeStems, StemsPending "
        sSQL += " FROM qrySingleProductSoldStems "
        ' Single quotes inside each date string are doubled so the value stays one SQL literal.
        sSQL += " WHERE DueDate >= " + "'" + Replace(DateFrom, "'", "''") + "'" + " AND DueDate " + "<=" + "'" + Replace(DateTo, "'", "''") + "'" + " AND "
        sSQL += " RecipeId IN (" + sListRecipeIds + ") "

        Return GetDataTable(sSQL)

    End Function


    ''' <summary>
    ''' Returns one row per distinct product, combo name, parent recipe and sequence number for the
    ''' listed combos, by joining recipes to their combo membership through tblComboRecipes.
    ''' </summary>
    Public Function GetComboSpecification(ByVal ListComboIds As List(Of Integer)) As DataTable
        Dim sSQL As String = ""
        Dim sListComboIds As String = ""

        For Each ComboId As Integer In ListComboIds
            sListComboIds += ComboId.ToString + ","
        Next
        If sListComboIds.Length > 0 Then
            sListComboIds = sListComboIds.Substring(0, sListComboIds.Length - 1)
        End If

        sSQL += " SELECT  tblRecipes.ProductId, tblCombos.Name As ComboName ,tblCombos.ParentRecipeId, tblComboRecipes.SequenceNumber "
        sSQL += " FROM tblRecipes "
        sSQL += " INNER JOIN  tblComboRecipes ON tblRecipes.RecipeId = tblComboRecipes.RecipeId "
        sSQL += " INNER JOIN  tblCombos ON tblComboRecipes.ComboId = tblCombos.ComboId "
        sSQL += " WHERE tblCombos.ComboId In(" + sListComboIds + ") "
        sSQL += " GROUP BY tblRecipes.ProductId, tblCombos.Name, tblCombos.ParentRecipeId, tblComboRecipes.SequenceNumber "

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Collects the RecipeId of every tblComboRecipes row for one combo, in the order the rows come
    ''' back; a combo with no rows gives an empty list rather than Nothing.
    ''' </summary>
    Public Function GetComboRecipies(ByVal ComboId As Integer) As List(Of Integer)
        Dim sSQL As String = ""
        Dim dtComboRecipe As DataTable
        Dim lRecipe As New List(Of Integer)
        sSQL += "SELECT * "
        sSQL += "FROM tblComboRecipes WHERE ComboId = " + ComboId.ToString
        dtComboRecipe = GetDataTable(sSQL)
        If dtComboRecipe.Rows.Count > 0 Then
            For Each drComboRecipe As DataRow In dtComboRecipe.Rows
                ' The field arrives as Object and is converted to text before Integer.Parse reads
                ' it.
                lRecipe.Add(Integer.Parse(drComboRecipe("RecipeId")))
            Next
        End If
        Return lRecipe
    End Function

    ''' <summary>
    ''' This Function Get The Specification Of Recipes And Combos
    ''' </summary>
    ''' <returns>List Of Strings</returns>
    Public Function GetSpecification(ByVal RecipeId As Integer) As List(Of String)
        ' Uses its own connection rather than GetDataTable because only one scalar value is
        ' needed; the Finally block closes and disposes both connection and command whether the
        ' read succeeds or throws.
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim sSQL As String = ""
        Dim aList As New List(Of String)
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            ' The same id is looked up as a RecipeId in tblRecipes and as a ComboId in tblCombos;
            ' UNION removes duplicate values, and ExecuteScalar keeps only the first column of the
            ' first row, so when both tables match, only one Specifications value is returned.
            sSQL = " SELECT Specifications FROM tblRecipes WHERE RecipeId = " + RecipeId.ToString
            sSQL += " UNION "
            sSQL += " SELECT Specifications FROM tblCombos WHERE ComboId = " + RecipeId.ToString
            cmd.CommandText = sSQL
            Dim Specification As String
            Try
                ' No matching row gives Nothing, which becomes an empty string here; any exception
                ' from the read also yields an empty string instead of reaching the caller.
                Specification = cmd.ExecuteScalar
                If Specification Is Nothing Then Specification = ""
            Catch ex As Exception
                Specification = ""
            End Try
            ' Split always returns at least one element, so an empty specification produces a list
            ' holding one empty string, while "A¦B¦C" gives three entries.
            Dim aStringSpecification() As String = Specification.Split("¦")
            If aStringSpecification.Length > 0 Then
                For J As Integer = 0 To aStringSpecification.Length - 1
                    aList.Add(aStringSpecification(J))
                Next

            End If

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return aList
    End Function

    ''' <summary>
    ''' Returns the fixed value 30 without reading ProductId or the database.
    ''' </summary>
    Public Function GetProductCategoryMaxShrinkRate(ByVal ProductId As Integer) As Single
        Return 30.0F
    End Function
    ''' <summary>
    ''' Looks up a recipe's name within one company; the variable sSQL holds the returned name, not
    ''' query text. When no row matches, ExecuteScalar returns Nothing and so does this method; when
    ''' the query throws, the catch returns an empty string instead, so callers see two different
    ''' values for "no name".
    ''' </summary>
    Public Function GetRecipeName(ByVal CompanyId As Integer, ByVal RecipeId As Integer) As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim sSQL As String
        Try
            cn.Open()
            cmd.Connection = cn

            cmd.CommandText = "  SELECT Name FROM qryRecipes WHERE CompanyId = " + CompanyId.ToString + _
            "  AND RecipeId = " + RecipeId.ToString
            sSQL = cmd.ExecuteScalar
        Catch ex As Exception
            sSQL = ""
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return sSQL

    End Function

#End Region

#Region "Getters New Model"
    ''' <summary>
    ''' Searches recipes and combos of one company whose IntegrationCode contains the given text
    ''' anywhere, limited to LifeCycle 0, and returns both in one table with IsCombo 0 for recipes
    ''' and 1 for combos.
    ''' </summary>
    Public Function GetRecipeByIntegrationCode(ByVal CompanyId As Integer, ByVal IntegrationCode As String, ByVal IsActive As Nullable(Of Boolean), ByVal DefaultManufacture As Nullable(Of Integer), Optional IsRaibow As Boolean = False) As DataTable
        Dim sSQL As String
        sSQL = "SELECT 0 AS IsCombo, qryRecipes.DateModified AS DateModified, qryRecipes.ProductId AS ProductId, qryRecipes.RecipeId AS RecipeId,"
        sSQL += " qryRecipes.Name AS Name, ISNULL(qryRecipes.Pack, 0) AS Pack, qryRecipes.Stems AS Stems, qryRecipes.Collection AS Collection,"
        sSQL += " qryRecipes.FlowerRecipeId AS FlowerRecipeId, qryRecipes.HardgoodRecipeId AS HardgoodRecipeId, qryRecipes.ModifiedBy,"
        sSQL += " qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season,"
        sSQL += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight,"
        sSQL += " qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IntegrationCode, qryRecipes.IsActive, qryRecipes.DefaultManufacture,qryRecipes.IsRainbow"
        ' The right outer join keeps every recipe whether or not it belongs to a combo; the GROUP
        ' BY below, over all selected columns, folds the repeated rows from recipes that appear in
        ' several combos back into one.
        sSQL += " FROM tblComboRecipes RIGHT OUTER JOIN "
        sSQL += " qryRecipes ON tblComboRecipes.RecipeId = qryRecipes.RecipeId"
        sSQL += " WHERE(qryRecipes.CompanyId =" + CompanyId.ToString + ") AND qryRecipes.LifeCycle = 0 "
        ' Leading and trailing % make this a substring match; quotes in the code are doubled
        ' first.
        sSQL += " AND qryRecipes.IntegrationCode LIKE '%" + Replace(IntegrationCode, "'", "''") + "%'"
        If IsActive.HasValue Then
            ' A VB True converts to -1, so Math.Abs turns it into 1 to match the bit column; False
            ' stays 0.
            sSQL += " AND qryRecipes.IsActive = " + Math.Abs(CType(IsActive.Value, Integer)).ToString
        End If
        If DefaultManufacture.HasValue Then
            sSQL += " AND qryRecipes.DefaultManufacture = " + DefaultManufacture.ToString
        End If
        ' When the flag is False the filter is IS NULL, so rows whose IsRainbow is 0 are excluded
        ' along with those set to 1; only rows with no value match.
        If IsRaibow Then
            sSQL += " AND qryRecipes.IsRainbow = " + FormatSQLString(IsRaibow)
        Else
            sSQL += " AND qryRecipes.IsRainbow IS NULL "
        End If
        sSQL += " GROUP BY qryRecipes.DateModified, qryRecipes.ProductId, qryRecipes.RecipeId, qryRecipes.Name, qryRecipes.Pack, qryRecipes.Stems, qryRecipes.Collection, "
        sSQL += " qryRecipes.FlowerRecipeId, qryRecipes.HardgoodRecipeId, qryRecipes.ModifiedBy, qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season, "
        sSQL += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight, qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought,qryRecipes.IntegrationCode, qryRecipes.IsActive, qryRecipes.DefaultManufacture,qryRecipes.IsRainbow"
        ' UNION ALL needs both SELECTs to have the same column count and order, which is why the
        ' combo half fills FlowerRecipeId and HardgoodRecipeId with -1.
        sSQL += " UNION ALL "
        sSQL += " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        sSQL += " qryCombos.Name AS Name, ISNULL(qryCombos.Pack, 0) AS Pack, qryCombos.Stems AS Stems, qryCombos.Collection AS Collection,"
        sSQL += " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        sSQL += " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        sSQL += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        sSQL += " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IntegrationCode, qryCombos.IsActive, qryCombos.DefaultManufacture,qryCombos.IsRainbow"
        sSQL += " FROM qryCombos "
        sSQL += " WHERE(qryCombos.CompanyId = " + CompanyId.ToString + ") and qryCombos.LifeCycle = 0 "
        sSQL += " AND qryCombos.IntegrationCode LIKE '%" + Replace(IntegrationCode, "'", "''") + "%'"
        If IsActive.HasValue Then
            sSQL += " AND qryCombos.IsActive = " + Math.Abs(CType(IsActive.Value, Integer)).ToString
        End If
        If DefaultManufacture.HasValue Then
            sSQL += " AND qryCombos.DefaultManufacture = " + DefaultManufacture.ToString
        End If
        If IsRaibow Then
            sSQL += " AND qryCombos.IsRainbow = " + FormatSQLString(IsRaibow)
        Else
            sSQL += " AND qryCombos.IsRainbow IS NULL "
        End If

        sSQL += " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.Pack,qryCombos.Stems, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        sSQL += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IntegrationCode, qryCombos.IsActive, qryCombos.DefaultManufacture,qryCombos.IsRainbow"
        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Paged form of the integration-code search. It reads the ActiveProductModel setting first;
    ''' recipes are included only under the old model, otherwise the result holds combos alone. Here
    ''' IntegrationCode is a prefix match, there is no DefaultManufacture filter, and combos report
    ''' Stems as -1.
    ''' </summary>
    Public Function GetNewModelRecipeByIntegrationCode(ByVal CompanyId As Integer, ByVal IntegrationCode As String, ByVal IsActive As Nullable(Of Boolean), ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, Optional IsRainbow As Boolean = False) As DataTable
        Dim dbm2 As New DBManagerSettings(ConnectionString)
        Dim sSQL As String = String.Empty
        Dim ActiveProductModel As Object = CInt(dbm2.GetProductsSettings()("ActiveProductModel"))

        ' The DECLARE ends with a semicolon because SQL Server requires the statement before a
        ' WITH common table expression to be terminated; CompanyCode takes the CODE of the first
        ' row in tblCompanies and is repeated on every output row.
        sSQL = " DECLARE @CompanyCode CHAR(5) =( SELECT TOP 1 CODE FROM tblCompanies); "

        sSQL += " WITH temp AS ( "
        If ActiveProductModel = JalriNo.Enums.ActiveProductModel.OldModel Then
            sSQL += " SELECT 0 AS IsCombo, qryRecipes.DateModified AS DateModified, qryRecipes.ProductId AS ProductId, qryRecipes.RecipeId AS RecipeId,"
            sSQL += " qryRecipes.Name AS Name, ISNULL(qryRecipes.Pack, 0) AS Pack, qryRecipes.Stems AS Stems, qryRecipes.Collection AS Collection,"
            sSQL += " qryRecipes.FlowerRecipeId AS FlowerRecipeId, qryRecipes.HardgoodRecipeId AS HardgoodRecipeId, qryRecipes.ModifiedBy,"
            sSQL += " qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season,"
            sSQL += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight,"
            ' NULL placeholders for UserId and Identifier keep the recipe half aligned with the
            ' columns of the combo half.
            sSQL += " qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.IntegrationCode, qryRecipes.IsActive, qryRecipes.DefaultManufacture, qryRecipes.IsRainbow, qryRecipes.CreatedBy, NULL AS UserId, qryRecipes.LifeCycle, NULL AS Identifier, @CompanyCode AS CompanyCode"
            sSQL += " FROM tblComboRecipes RIGHT OUTER JOIN "
            sSQL += " qryRecipes ON tblComboRecipes.RecipeId = qryRecipes.RecipeId"
            sSQL += " WHERE(qryRecipes.CompanyId =" + CompanyId.ToString + ") AND qryRecipes.LifeCycle = 0 "
            ' Only a trailing % here, so "AB" matches codes starting with AB, unlike the substring
            ' match in GetRecipeByIntegrationCode.
            sSQL += " AND qryRecipes.IntegrationCode LIKE '" + Replace(IntegrationCode, "'", "''") + "%'"
            If IsActive.HasValue Then
                sSQL += " AND qryRecipes.IsActive = " + Math.Abs(CType(IsActive.Value, Integer)).ToString
            End If
            If IsRainbow Then
                sSQL += " AND qryRecipes.IsRainbow = " + FormatSQLString(IsRainbow)
            Else
                sSQL += " AND qryRecipes.IsRainbow IS NULL "
            End If

            sSQL += " GROUP BY qryRecipes.DateModified, qryRecipes.ProductId, qryRecipes.RecipeId, qryRecipes.Name, qryRecipes.Pack, qryRecipes.Stems, qryRecipes.Collection, "
            sSQL += " qryRecipes.FlowerRecipeId, qryRecipes.HardgoodRecipeId, qryRecipes.ModifiedBy, qryRecipes.CreatedBy, qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season, "
            sSQL += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight, qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought,qryRecipes.IntegrationCode, qryRecipes.IsActive, qryRecipes.DefaultManufacture, qryRecipes.IsRainbow,qryRecipes.LifeCycle "
            sSQL += " UNION ALL "
        End If

        sSQL += " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        sSQL += " qryCombos.Name AS Name, ISNULL(qryCombos.Pack, 0) AS Pack, -1 AS Stems, qryCombos.Collection AS Collection,"
        sSQL += " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        sSQL += " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        sSQL += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        sSQL += " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.IntegrationCode, qryCombos.IsActive, qryCombos.DefaultManufacture, qryCombos.IsRainbow, qryCombos.CreatedBy,qryCombos.UserId,qryCombos.LifeCycle, qryCombos.Identifier, @CompanyCode AS CompanyCode  "
        sSQL += " FROM qryCombos "
        sSQL += " WHERE(qryCombos.CompanyId = " + CompanyId.ToString + ") and qryCombos.LifeCycle = 0 "
        sSQL += " AND qryCombos.IntegrationCode LIKE '" + Replace(IntegrationCode, "'", "''") + "%'"
        If IsActive.HasValue Then
            sSQL += " AND qryCombos.IsActive = " + Math.Abs(CType(IsActive.Value, Integer)).ToString
        End If
        If IsRainbow Then
            sSQL += " AND qryCombos.IsRainbow = " + FormatSQLString(IsRainbow)
        Else
            sSQL += " AND qryCombos.IsRainbow IS NULL "
        End If

        sSQL += " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.Pack, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        sSQL += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IntegrationCode, qryCombos.IsActive, qryCombos.DefaultManufacture, qryCombos.IsRainbow, qryCombos.CreatedBy,qryCombos.UserId,qryCombos.LifeCycle, qryCombos.Identifier), "

        ' temp2 numbers every row of temp by RecipeId ascending; when a recipe and a combo share a
        ' RecipeId, their relative order is left to the server.
        sSQL += " temp2 as (SELECT  ROW_NUMBER()Over(Order by temp.RecipeId Asc) As IndexId, * FROM temp )"

        ' TotalItems counts all rows before paging and is repeated on each returned row. With
        ' PageNumber 3 and ItemsPerPage 20 the window is IndexId 41 to 60; PageNumber 1 gives 1 to
        ' 20.
        sSQL += " SELECT (SELECT COUNT(*) FROM temp) AS TotalItems,* FROM temp2 WHERE IndexId>= " + CType(((PageNumber - 1) * ItemsPerPage) + 1, String) + " AND IndexId <= " + CType(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage, String)

        Return GetDataTable(sSQL, 60)
    End Function

    ''' <summary>
    ''' Returns every row of qryProductFlowersExplosion for one recipe.
    ''' </summary>
    Public Function GetProductFlowersExplosion(ByVal RecipeId As Integer) As DataTable
        Dim sSQL As String
        sSQL = ""
        sSQL += "SELECT * "
        sSQL += "FROM qryProductFlowersExplosion WHERE RecipeId = " + RecipeId.ToString
        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Exact match on IntegrationCode, with the literal built by FormatSQLString from
    ''' DataManagerCommon.
    ''' </summary>
    Public Function GetHardgoodItemsByIntegrationCode(ByVal IntegrationCode As String) As DataTable
        Dim sSQL As String = "SELECT * FROM qryHardgoodItems "
        sSQL += " WHERE IntegrationCode = " + FormatSQLString(IntegrationCode)

        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Lists single recipes of one product type that pass the optional filters, sorted by a
    ''' caller-chosen column and cut to one page. Each optional filter is off when its argument is
    ''' empty: Name "", Stems 0, CollectionId -2 with no seasons, Nothing or empty flower and
    ''' hardgood tables, and Nothing for IsActive and DefaultManufacture.
    ''' </summary>
    Public Function GetActiveSingleProducts(ByVal CompanyId As Integer, ByVal ProductId As ProductTypes, ByVal Name As String, ByVal CollectionId As Integer,
                                     ByVal Seasons As String, ByVal Stems As Integer, ByVal dtFlowers As DataTable, ByVal dtHardgoods As DataTable,
                                      ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal IsActive As Nullable(Of Boolean),
                                      ByVal DefaultManufacture As Nullable(Of Integer), ByVal sortBy As String, ByVal sortMode As String, Optional IsRaibow As Boolean = False) As DataTable

        Dim sSQL As String
        Dim sListFlowerRecipes As String = ""
        Dim sListHardGoodRecipes As String = ""
        Dim drRecipe As DataRow
        Dim dtRecipes As DataTable
        Dim sListComboIds As String = ""

        ' The flower filter is switched on only when the table has rows. GetFlowerRecipes turns
        ' the wanted flowers into matching FlowerRecipeIds, and if it finds none the list becomes
        ' "-1", which keeps the IN clause valid while still restricting results; an empty string
        ' means no flower filter at all.
        If Not dtFlowers Is Nothing AndAlso dtFlowers.Rows.Count > 0 Then

            dtRecipes = GetFlowerRecipes(Stems, dtFlowers)
            For Each drRecipe In dtRecipes.Rows
                sListFlowerRecipes += CStr(drRecipe("FlowerRecipeId")) + ","
            Next
            If sListFlowerRecipes <> "" Then
                sListFlowerRecipes = Left(sListFlowerRecipes, sListFlowerRecipes.Length - 1)
            Else
                sListFlowerRecipes = "-1"
            End If
        End If

        ' Same pattern for hardgoods: HardgoodRecipeIds come from GetHardgoodRecipes, and the list
        ' is "-1" when the lookup found nothing.
        If Not dtHardgoods Is Nothing AndAlso dtHardgoods.Rows.Count > 0 Then

            dtRecipes = GetHardgoodRecipes(dtHardgoods)
            For Each drRecipe In dtRecipes.Rows
                sListHardGoodRecipes += CStr(drRecipe("HardgoodRecipeId")) + ","
            Next
            If sListHardGoodRecipes <> "" Then
                sListHardGoodRecipes = Left(sListHardGoodRecipes, sListHardGoodRecipes.Length - 1)
            Else
                sListHardGoodRecipes = "-1"
            End If
        End If

        ' Finds the combos whose recipes meet the flower, hardgood and stem criteria and joins
        ' their ComboIds into sListComboIds, again falling back to "-1" when none match.
        If sListFlowerRecipes <> "" Or sListHardGoodRecipes <> "" Then

            If sListFlowerRecipes <> "" And sListHardGoodRecipes <> "" Then
                sSQL = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sSQL += " WHERE FlowerRecipeId IN (" + sListFlowerRecipes + ")"
                sSQL += " AND HardgoodRecipeId IN (" + sListHardGoodRecipes + ")"
            ElseIf sListFlowerRecipes <> "" Then
                sSQL = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE FlowerRecipeId IN (" + sListFlowerRecipes + ")"
            ElseIf sListHardGoodRecipes <> "" Then
                sSQL = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE HardgoodRecipeId IN (" + sListHardGoodRecipes + ")"
            End If
            If Stems > 0 Then
                sSQL += " AND Stems = " + Stems.ToString
            End If
            dtRecipes = GetDataTable(sSQL)

            For Each drRecipe In dtRecipes.Rows
                sListComboIds += CStr(drRecipe("ComboId")) + ","
            Next
            If sListComboIds <> "" Then
                sListComboIds = Left(sListComboIds, sListComboIds.Length - 1)
            Else
                sListComboIds = "-1"
            End If
        Else
            If Stems > 0 Then
                sSQL = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sSQL += " WHERE Stems = " + Stems.ToString
                dtRecipes = GetDataTable(sSQL)
                For Each drRecipe In dtRecipes.Rows
                    sListComboIds += CStr(drRecipe("ComboId")) + ","
                Next
                If sListComboIds <> "" Then
                    sListComboIds = Left(sListComboIds, sListComboIds.Length - 1)
                Else
                    sListComboIds = "-1"
                End If
            End If
        End If

        Dim sListCollectionIds As String
        ' Blank or missing Seasons is normalized to "-1", the value that turns season filtering
        ' off.
        If String.IsNullOrWhiteSpace(Seasons) Then Seasons = "-1"
        ' With CollectionId -2 and seasons given, collections are taken from the seasons instead.
        ' Seasons is reduced to digits, commas and minus signs before use, so "3, 7" becomes
        ' "3,7"; if no collection belongs to those seasons, the list is "-2".
        If CollectionId = -2 And Seasons <> "-1" Then
            Dim sSafeSeasons As String = New String(If(Seasons, "").Where(Function(c) Char.IsDigit(c) OrElse c = ","c OrElse c = "-"c).ToArray())
            sSQL = "SELECT DISTINCT CollectionId FROM tblCollectionsAndSeasons"
            sSQL += " WHERE SeasonId IN (" + sSafeSeasons + ")"
            dtRecipes = GetDataTable(sSQL)
            sListCollectionIds = ""
            For Each drRecipe In dtRecipes.Rows
                sListCollectionIds += CStr(drRecipe("CollectionId")) + ","
            Next
            If sListCollectionIds <> "" Then
                sListCollectionIds = Left(sListCollectionIds, sListCollectionIds.Length - 1)
            Else
                sListCollectionIds = "-2"
            End If
        End If

        ' Rows are first copied unsorted into a temp table. Both # temp tables exist only for this
        ' connection's session and are dropped at the end of the same batch, so the whole script
        ' must run as one command.
        sSQL = " CREATE TABLE #tempUnsortedTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        sSQL += "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL) "
        sSQL += " INSERT INTO #tempUnsortedTblProducts "
        sSQL += "SELECT 0 AS IsCombo, qryRecipes.DateModified AS [DateModified], qryRecipes.ProductId,"
        sSQL += " qryRecipes.RecipeId, qryRecipes.Name AS [Name], qryRecipes.Pack, qryRecipes.Stems,"
        sSQL += " qryRecipes.Collection, qryRecipes.LastDateSold, qryRecipes.IsActive, qryRecipes.DefaultManufacture,  NULL AS TotalItems, qryRecipes.IsRainbow"
        sSQL += " FROM dbo.qryRecipes"
        ' ProductId is a ProductTypes value sent as its integer value.
        sSQL += " WHERE qryRecipes.ProductId = " + CType(ProductId, Integer).ToString + " AND qryRecipes.LifeCycle = 0 "
        If Stems > 0 Then
            sSQL += " AND qryRecipes.Stems = " + Stems.ToString
        End If
        If Name <> "" Then
            sSQL += " AND qryRecipes.Name LIKE '%" + Replace(Name, "'", "''") + "%'"
        End If
        ' A specific CollectionId takes priority over Seasons; -2 with seasons uses the collection
        ' list built above, and -2 without seasons applies no collection filter.
        If CollectionId <> -2 Then
            sSQL += " AND qryRecipes.CollectionId = " + CollectionId.ToString
        ElseIf CollectionId = -2 And Seasons <> "-1" Then
            sSQL += " AND qryRecipes.CollectionId IN (" + sListCollectionIds + ")"
        End If
        If sListFlowerRecipes <> "" Then
            sSQL += " AND qryRecipes.FlowerRecipeId IN (" + sListFlowerRecipes + ")"
        End If
        If sListHardGoodRecipes <> "" Then
            sSQL += " AND qryRecipes.HardgoodRecipeId IN (" + sListHardGoodRecipes + ")"
        End If
        If IsActive.HasValue Then
            sSQL += " AND qryRecipes.IsActive = " + Math.Abs(CType(IsActive.Value, Integer)).ToString
        End If
        If DefaultManufacture.HasValue Then
            sSQL += " AND qryRecipes.DefaultManufacture = " + DefaultManufacture.ToString
        End If
        If IsRaibow Then
            sSQL += " AND qryRecipes.IsRainbow = " + FormatSQLString(IsRaibow)
        Else
            sSQL += " AND qryRecipes.IsRainbow IS NULL "
        End If

        ' The second temp table is filled with INSERT ... SELECT ... ORDER BY so its IDENTITY
        ' column numbers rows in sort order, which gives the IndexId values that paging relies on.
        sSQL += " CREATE TABLE #tempTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        sSQL += "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL) "
        sSQL += " INSERT INTO #tempTblProducts "
        sSQL += "SELECT IsCombo, [DateModified], ProductId, RecipeId, [Name], Pack, Stems,"
        sSQL += " Collection, LastDateSold, IsActive, DefaultManufacture, TotalItems,IsRainbow"
        sSQL += " FROM #tempUnsortedTblProducts "
        ' The sort column is wrapped in brackets with any ] doubled, and the direction is DESC
        ' only when sortMode trims to DESC in any letter case; anything else sorts ascending.
        sSQL += " ORDER BY [" + Replace(sortBy, "]", "]]") + "] " + If(String.Equals(Trim(sortMode), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
        ' Secondary sort: Name for every column except Name itself; sorting by Name falls through
        ' to the ElseIf, which is then always true, and adds DateModified.
        If sortBy <> "Name" Then
            sSQL += ", Name"
        ElseIf sortBy <> "BoxesSold" Then
            sSQL += ", DateModified"
        End If

        sSQL += " UPDATE #tempTblProducts SET "

        ' IDENTITY starts at 1 and steps by 1 in a fresh table, so MAX(IndexId) is the total row
        ' count. It is written only on the first row of the requested page, and the other rows
        ' keep NULL; with PageNumber 2 and ItemsPerPage 25 it lands on IndexId 26.
        sSQL += " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProducts) "
        sSQL += " WHERE IndexId = " + CType(((PageNumber - 1) * ItemsPerPage) + 1, String)

        sSQL += " SELECT * FROM #tempTblProducts "
        ' Same window as the other paged query: page 2 of 25 returns IndexId 26 to 50, and a page
        ' past the end returns no rows.
        sSQL += " WHERE IndexId >= " + CType(((PageNumber - 1) * ItemsPerPage) + 1, String) + " AND IndexId <= " + CType(((PageNumber - 1) * ItemsPerPage) + ItemsPerPage, String)

        sSQL += " DROP TABLE #tempUnsortedTblProducts "
        sSQL += " DROP TABLE #tempTblProducts "

        Dim dt As DataTable
        dt = GetDataTable(sSQL, 60)

        Return dt

    End Function
#End Region


End Class
