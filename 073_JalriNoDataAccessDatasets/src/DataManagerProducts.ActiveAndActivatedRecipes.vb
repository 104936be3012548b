' Builds SQL Server query text for listing and fetching product recipes and combos, and runs each
' query through the inherited GetDataTable, which returns a DataTable. GetActiveRecipes first
' turns the flower, hardgood, stem and season filters into comma-separated id lists using small
' preliminary queries. It then sends one batch that merges recipes and combos into a temp table,
' numbers the rows in the requested sort order and returns one page. The single-recipe lookups
' (GetRecipe, GetActivatedRecipe and both GetNewModelActivatedRecipe overloads) filter on RecipeId
' and CompanyId and join a recipe branch and a combo branch with UNION ALL; the two branches'
' columns line up position by position. No state is kept between calls: each query string is built
' fresh from the parameters, and GetRecipe also reads the product settings.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Text

Imports JalriNo
Imports JalriNo.Integration.Core
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports JalriNo.Common
Imports JalriNo.General
Imports JalriNo.Hardgoods
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers
Imports JalriNo.Products.DataAccess
Imports JalriNo.Supply
Imports JalriNo.Supply.DataAccess
Imports JalriNo.Manufacturing
Imports JalriNo.Manufacturing.DataAccess
Imports JalriNo.SupplyChain
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Products
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Inventory.DataAccess
Imports GS = JalriNo.GS1.Controller
Imports JalriNo.Tools.Measure.PackUnit.PackUnitClass
Imports GalviNor.Core.Services.Integrations.Digiflora
Imports System.Linq

''' <summary>
''' This is the Partial class for DataManagerProducts
''' </summary>
''' <remarks>
''' This is the Partial class for DataManagerProducts
''' </remarks>
Partial Public Class DataManagerProducts
    Inherits DataManagerCommon


#Region "ProductGroups"
#Region "GetActiveRecipes"
    ''' <summary>
    ''' Returns one page of recipes (IsCombo 0) and combos (IsCombo 1) for a product type. Rows can
    ''' be filtered by name, collection or seasons, stem count, component flower and hardgood
    ''' recipes, active flag, default manufacture and rainbow flag. A filter is not applied when its
    ''' value is empty, Nothing or at its sentinel (-2 for CollectionId, zero or less for Stems).
    ''' Only the first row of the page carries the total match count, in TotalItems.
    ''' </summary>
    Function GetActiveRecipes(ByVal CompanyId As Integer, ByVal ProductId As DataManagerProducts.ProductTypes, ByVal Name As String, ByVal CollectionId As Integer, ByVal Seasons As String,
                              ByVal Stems As Integer, ByVal dtFlowers As DataTable, ByVal dtHardgoods As DataTable, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer,
                              ByVal IsActive As Nullable(Of Boolean), ByVal DefaultManufacture As Nullable(Of Integer), ByVal sortBy As String, ByVal sortMode As String, Optional ByVal IsRainbow As Boolean = False) As DataTable
        Dim strSQLstatement As String
        Dim dt As DataTable
        Dim dr As DataRow
        ' Holds the combo RecipeIds reached through matching component recipes or stem count; it
        ' stays empty when combos are not narrowed this way.
        Dim strCollections As String
        ' Holds the collection ids that belong to the chosen seasons; it is filled only when
        ' CollectionId is -2 and a season list was given.
        Dim strSeasons As String = ""
        ' For this list and the flower list, an empty string means "no filter" and "-1" means the
        ' filter was requested but nothing matched.
        Dim strHardgoodRecipes As String = ""
        Dim strFLowerRecipes As String = ""
        strCollections = ""
        If Seasons IsNot Nothing Then
            ' Keeps only digits, commas, hyphens and spaces so the text can be placed inside an IN
            ' list; for example "3, 7;x" becomes "3, 7".
            Seasons = Regex.Replace(Seasons, "[^0-9,\- ]", "")
        End If
        ' "-1" marks "no season filter" for the checks further down; input that is empty after
        ' stripping counts as no seasons.
        If String.IsNullOrWhiteSpace(Seasons) Then
            Seasons = "-1"
        End If
        '' GET ALL CONFORMING FLOWER RECIPES
        If dtFlowers IsNot Nothing AndAlso dtFlowers.Rows.Count > 0 Then
            ' Collects the FlowerRecipeId of each row that GetFlowerRecipes returns for the stem
            ' count and the requested flower table.
            dt = GetFlowerRecipes(Stems, dtFlowers)
            For Each dr In dt.Rows
                strFLowerRecipes = strFLowerRecipes & dr("FlowerRecipeId") & ","
            Next
            If strFLowerRecipes <> "" Then
                ' Drops the trailing comma left by the loop, so "12,15," becomes "12,15".
                strFLowerRecipes = Microsoft.VisualBasic.Left(strFLowerRecipes, strFLowerRecipes.Length - 1)
            Else
                ' An empty list would produce "IN ()", which is invalid SQL, so "-1" is used
                ' instead and the filter remains in the later queries.
                strFLowerRecipes = "-1"
            End If
        End If
        '' GET ALL CONFORMING HARDGOOD RECIPES
        If dtHardgoods IsNot Nothing AndAlso dtHardgoods.Rows.Count > 0 Then
            ' Same collection as for flowers, using the HardgoodRecipeId of each row that
            ' GetHardgoodRecipes returns.
            dt = GetHardgoodRecipes(dtHardgoods)
            For Each dr In dt.Rows
                strHardgoodRecipes = strHardgoodRecipes & dr("HardgoodRecipeId") & ","
            Next
            If strHardgoodRecipes <> "" Then
                ' Drops the trailing comma, as for the flower list.
                strHardgoodRecipes = Microsoft.VisualBasic.Left(strHardgoodRecipes, strHardgoodRecipes.Length - 1)
            Else
                strHardgoodRecipes = "-1"
            End If
        End If
        ' Combo ids are looked up only when a flower or hardgood filter was given. qryComboRecipes
        ' links combos to component recipes, so a combo qualifies when one of its component rows
        ' matches.
        If strFLowerRecipes <> "" Or strHardgoodRecipes <> "" Then
            ' With both filters, a single qryComboRecipes row must match both the flower id list
            ' and the hardgood id list.
            If strFLowerRecipes <> "" And strHardgoodRecipes <> "" Then
                strSQLstatement = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                strSQLstatement = strSQLstatement & " WHERE FlowerRecipeId IN (" & strFLowerRecipes & ")"
                strSQLstatement = strSQLstatement & " AND HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
            Else
                If strFLowerRecipes <> "" Then
                    strSQLstatement = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE FlowerRecipeId IN (" & strFLowerRecipes & ")"
                Else
                    If strHardgoodRecipes <> "" Then
                        strSQLstatement = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
                    End If
                End If
            End If
            ' The Stems condition can be appended with AND because every branch above already
            ' wrote a WHERE clause.
            If Stems > 0 Then
                strSQLstatement = strSQLstatement & " AND Stems = " & Stems.ToString
            End If
            ' Turns the qualifying combos into a comma-separated RecipeId list for the combo half
            ' of the main query.
            dt = GetDataTable(strSQLstatement)
            For Each dr In dt.Rows
                strCollections = strCollections & dr("ComboId") & ","
            Next
            If strCollections <> "" Then
                strCollections = Microsoft.VisualBasic.Left(strCollections, strCollections.Length - 1)
            Else
                ' No qualifying combo gives "-1" instead of an empty IN list.
                strCollections = "-1"
            End If
        Else
            ' Without component filters, a positive Stems still narrows combos through their
            ' component stem counts, because the combo SELECT below has no direct Stems condition.
            If Stems > 0 Then
                strSQLstatement = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                strSQLstatement = strSQLstatement & " WHERE Stems = " & Stems.ToString
                dt = GetDataTable(strSQLstatement)
                For Each dr In dt.Rows
                    strCollections = strCollections & dr("ComboId") & ","
                Next
                If strCollections <> "" Then
                    strCollections = Microsoft.VisualBasic.Left(strCollections, strCollections.Length - 1)
                Else
                    strCollections = "-1"
                End If
            End If
        End If
        ' CollectionId -2 together with a season list means "any collection in these seasons", so
        ' the seasons are mapped to collection ids here.
        If CollectionId = -2 And Seasons <> "-1" Then
            strSQLstatement = "SELECT DISTINCT CollectionId FROM tblCollectionsAndSeasons"
            strSQLstatement = strSQLstatement & " WHERE SeasonId IN (" & Seasons & ")"
            dt = GetDataTable(strSQLstatement)
            strSeasons = ""
            For Each dr In dt.Rows
                strSeasons = strSeasons & dr("CollectionId") & ","
            Next
            If strSeasons <> "" Then
                strSeasons = Microsoft.VisualBasic.Left(strSeasons, strSeasons.Length - 1)
            Else
                ' When no collection falls in those seasons, the list becomes "-2" instead of
                ' empty.
                strSeasons = "-2"
            End If
        End If

        ' The first temp table receives the unsorted union of recipes and combos. Paging uses the
        ' second table's IndexId, not this one's.
        strSQLstatement = " CREATE TABLE #tempUnsortedTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        strSQLstatement &= "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL) "

        strSQLstatement &= " INSERT INTO #tempUnsortedTblProducts "
        strSQLstatement &= "SELECT 0 AS IsCombo, qryRecipes.DateModified AS [DateModified], qryRecipes.ProductId,"
        strSQLstatement &= " qryRecipes.RecipeId, qryRecipes.Name AS [Name], qryRecipes.Pack, qryRecipes.Stems,"
        strSQLstatement &= " qryRecipes.Collection, qryRecipes.LastDateSold, qryRecipes.IsActive, qryRecipes.DefaultManufacture, NULL AS TotalItems,qryRecipes.IsRainbow"
        strSQLstatement &= " FROM dbo.qryRecipes"
        ' ProductId is an enum; the & operator writes it as its numeric value. LifeCycle 0 limits
        ' the result to rows with that life-cycle value.
        strSQLstatement = strSQLstatement & " WHERE qryRecipes.ProductId = " & ProductId & " AND qryRecipes.LifeCycle = 0 "
        ' Recipes are filtered on Stems directly; combos get the stem filter only through
        ' strCollections.
        If Stems > 0 Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.Stems = " & Stems.ToString
        End If
        If Name <> "" Then
            ' Doubling single quotes keeps a name such as O'Hara inside the LIKE literal; the % on
            ' both sides matches the text anywhere in the name.
            strSQLstatement = strSQLstatement & " AND qryRecipes.Name LIKE '%" & Name.Replace("'", "''") & "%'"
        End If
        ' Any CollectionId other than -2 is an exact match. A value of -2 without seasons applies
        ' no collection filter.
        If CollectionId <> -2 Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.CollectionId = " & CollectionId.ToString
        ElseIf CollectionId = -2 And Seasons <> "-1" Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.CollectionId IN (" & strSeasons & ")"
        End If
        ' Restricts recipes to the component ids found above; "-1" here means the component filter
        ' matched nothing.
        If strFLowerRecipes <> "" Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.FlowerRecipeId IN (" & strFLowerRecipes & ")"
        End If
        If strHardgoodRecipes <> "" Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
        End If
        If IsActive IsNot Nothing Then
            ' VB converts True to -1 when casting to Integer, so Abs turns it into 1 for the bit
            ' column; False stays 0.
            strSQLstatement = strSQLstatement & " AND qryRecipes.IsActive = " & Abs(CType(IsActive, Integer)).ToString
        End If
        If DefaultManufacture IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.DefaultManufacture = " & DefaultManufacture.ToString
        End If
        ' When IsRainbow is False, only rows whose rainbow flag is NULL are returned, not rows
        ' where it is 0.
        If IsRainbow Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.IsRainbow = " + DataManagerCommon.FormatSQLString(IsRainbow)
        Else
            strSQLstatement &= " AND IsRainbow IS NULL "
        End If

        '''UNION ALL
        strSQLstatement &= " UNION ALL "


        ' The combo SELECT lists the same 13 columns, in the same order, as the recipe SELECT and
        ' the temp table, which UNION ALL needs. Pack falls back to 0 when it is NULL.
        strSQLstatement &= "SELECT 1 AS IsCombo, qryCombos.DateModified AS [DateModified], qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        strSQLstatement &= " qryCombos.Name AS [Name], ISNULL(qryCombos.Pack, 0) AS Pack, qryCombos.Stems AS Stems, qryCombos.Collection AS Collection,"
        strSQLstatement &= " qryCombos.LastDateSold, qryCombos.IsActive, qryCombos.DefaultManufacture, NULL AS TotalItems, qryCombos.IsRainbow "
        strSQLstatement &= " FROM qryCombos"
        strSQLstatement = strSQLstatement & " WHERE qryCombos.ProductId = " & ProductId & " AND qryCombos.LifeCycle = 0 "
        If Name <> "" Then
            strSQLstatement = strSQLstatement & " AND qryCombos.Name LIKE '%" & Name.Replace("'", "''") & "%'"
        End If
        ' Collection filtering mirrors the recipe branch, so both halves honour the same
        ' CollectionId or season set.
        If CollectionId <> -2 Then
            strSQLstatement = strSQLstatement & " AND qryCombos.CollectionId = " & CollectionId.ToString
        ElseIf CollectionId = -2 And Seasons <> "-1" Then
            strSQLstatement = strSQLstatement & " AND qryCombos.CollectionId IN (" & strSeasons & ")"
        End If
        ' Limits combos to those found through the component or stem lookups above.
        If strCollections <> "" Then
            strSQLstatement = strSQLstatement & " AND qryCombos.RecipeId IN (" & strCollections & ")"
        End If
        ' Same 1/0 conversion of the active flag as in the recipe branch.
        If IsActive IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.IsActive = " & Abs(CType(IsActive, Integer)).ToString
        End If
        If DefaultManufacture IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.DefaultManufacture = " & DefaultManufacture.ToString
        End If
        ' Same rainbow rule as in the recipe branch: False keeps only NULL flags.
        If IsRainbow Then
            strSQLstatement = strSQLstatement & " AND qryCombos.IsRainbow = " + DataManagerCommon.FormatSQLString(IsRainbow)
        Else
            strSQLstatement &= " AND IsRainbow IS NULL "
        End If

        ' The second temp table is filled from the first with ORDER BY, so its IDENTITY IndexId
        ' numbers the rows 1, 2, 3… in the chosen sort order. The paging below depends on this
        ' numbering.
        strSQLstatement &= " CREATE TABLE #tempTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        strSQLstatement &= "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL) "
        strSQLstatement &= " INSERT INTO #tempTblProducts "
        strSQLstatement &= "SELECT IsCombo, [DateModified], ProductId, RecipeId, [Name], Pack, Stems,"
        strSQLstatement &= " Collection, LastDateSold, IsActive, DefaultManufacture, TotalItems,IsRainbow"
        strSQLstatement &= " FROM #tempUnsortedTblProducts "

        ' sortBy is pasted into ORDER BY as text, so only letters, digits, underscores, dots and
        ' brackets are accepted. Any other value, such as one containing a space, falls back to
        ' Name.
        If Not Regex.IsMatch(If(sortBy, ""), "^[A-Za-z0-9_\.\[\]]+$") Then
            sortBy = "Name"
        End If
        ' sortMode may be empty, ASC or DESC in any letter case. Other values become empty, which
        ' leaves SQL Server's default ascending order.
        If Not Regex.IsMatch(If(sortMode, ""), "^(?i:asc|desc)?$") Then
            sortMode = ""
        End If
        strSQLstatement = strSQLstatement & " ORDER BY " & sortBy & " " & sortMode
        ' Adds a secondary key for ties: Name after any other sort column, and DateModified after
        ' Name.
        If sortBy <> "Name" Then
            strSQLstatement = strSQLstatement & ", Name"
        Else
            If sortBy <> "BoxesSold" Then
                strSQLstatement = strSQLstatement & ", DateModified"
            End If
        End If
        ' Only the first row of the page gets TotalItems. Its value is the highest IndexId, which
        ' equals the number of merged rows because IndexId starts at 1 and steps by 1.
        strSQLstatement &= " UPDATE #tempTblProducts SET "
        strSQLstatement &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProducts) "
        ' For example, PageNumber 3 with ItemsPerPage 20 sets TotalItems on IndexId 41.
        strSQLstatement = strSQLstatement & " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
        strSQLstatement &= " SELECT * FROM #tempTblProducts "
        ' Page 3 of size 20 returns IndexId 41 through 60; a page past the end returns no rows.
        strSQLstatement = strSQLstatement & " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage)
        ' Both temp tables are dropped at the end of the batch, so a later batch on the same
        ' connection can create them again.
        strSQLstatement &= " DROP TABLE #tempUnsortedTblProducts "
        strSQLstatement &= " DROP TABLE #tempTblProducts "

        ' The whole batch runs as one command, so every statement in it can see the temp tables
        ' created in the same session.
        dt = GetDataTable(strSQLstatement, 60)

        Return dt
    End Function
#End Region
#Region "GetRecipe"
    ''' <summary>
    ''' Fetches a recipe without a life-cycle filter by passing Nothing to the full overload.
    ''' </summary>
    Function GetRecipe(ByVal CompanyId As Integer, ByVal RecipeId As Integer) As DataTable
        Return GetRecipe(CompanyId, RecipeId, Nothing)
    End Function

    ''' <summary>
    ''' Returns the rows for one RecipeId within a company, optionally limited to a life cycle.
    ''' </summary>
    Function GetRecipe(ByVal CompanyId As Integer, ByVal RecipeId As Integer, ByVal LifeCycle As Nullable(Of DataManagerProducts.ProductLifeCycle)) As DataTable
        Dim strSQLstatement As String
        Dim dbManagerSettings As New DBManagerSettings(Me.strConnectionStringOLEDB)

        strSQLstatement = ""

        Dim dr As DataRow
        ' The ActiveProductModel product setting decides the shape of the query. With
        ' BothLegacyAndNew the recipe branch is included; otherwise the query holds only the combo
        ' SELECT.
        Dim activeModel As ActiveProductModel = CType(dbManagerSettings.GetProductsSettings()("ActiveProductModel"), ActiveProductModel)
        If activeModel = ActiveProductModel.BothLegacyAndNew Then
            strSQLstatement &= "SELECT 0 AS IsCombo, qryRecipes.DateModified AS DateModified, qryRecipes.ProductId AS ProductId, qryRecipes.RecipeId AS RecipeId,"
            strSQLstatement &= " qryRecipes.Name AS Name, qryRecipes.IntegrationCode AS IntegrationCode,ISNULL(qryRecipes.Pack, 0) AS Pack, qryRecipes.Stems AS Stems, qryRecipes.Collection AS Collection,"
            strSQLstatement &= " qryRecipes.FlowerRecipeId AS FlowerRecipeId, qryRecipes.HardgoodRecipeId AS HardgoodRecipeId, qryRecipes.ModifiedBy,"
            strSQLstatement &= " qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season,"
            strSQLstatement &= " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight,"
            strSQLstatement &= " qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IsActive"
            ' The RIGHT OUTER JOIN keeps every qryRecipes row even when it has no tblComboRecipes
            ' link. The GROUP BY over all selected columns collapses the duplicate rows that
            ' several links would produce.
            strSQLstatement &= " FROM tblComboRecipes RIGHT OUTER JOIN "
            strSQLstatement &= " qryRecipes ON tblComboRecipes.RecipeId = qryRecipes.RecipeId"
            strSQLstatement = strSQLstatement & " WHERE qryRecipes.RecipeId = " & RecipeId.ToString
            strSQLstatement = strSQLstatement & " AND qryRecipes.CompanyId = " & CompanyId.ToString
            If LifeCycle IsNot Nothing Then
                ' The LifeCycle value is formatted through DataManagerCommon.FormatSQLString
                ' before it is added to the text.
                strSQLstatement = strSQLstatement & " AND qryRecipes.LifeCycle = " + DataManagerCommon.FormatSQLString(LifeCycle)
            End If
            strSQLstatement &= " GROUP BY qryRecipes.DateModified, qryRecipes.ProductId, qryRecipes.RecipeId, qryRecipes.Name, qryRecipes.IntegrationCode, qryRecipes.Pack, qryRecipes.Stems, qryRecipes.Collection, "
            strSQLstatement &= " qryRecipes.FlowerRecipeId, qryRecipes.HardgoodRecipeId, qryRecipes.ModifiedBy, qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season, "
            strSQLstatement &= " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight, qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IsActive"

            'UNION ALL
            strSQLstatement &= " UNION ALL "
        End If

        ' Combo rows report -1 for Stems, FlowerRecipeId and HardgoodRecipeId so that their
        ' columns match the recipe branch. Stems is left out of this GROUP BY because it is a
        ' constant.
        strSQLstatement &= " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        strSQLstatement &= " qryCombos.Name AS Name, qryCombos.IntegrationCode AS IntegrationCode, ISNULL(qryCombos.Pack, 0) AS Pack, -1 AS Stems, qryCombos.Collection AS Collection,"
        strSQLstatement &= " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        strSQLstatement &= " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        strSQLstatement &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        strSQLstatement &= " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive"
        strSQLstatement &= " FROM qryCombos "
        strSQLstatement = strSQLstatement & " WHERE qryCombos.RecipeId = " & RecipeId.ToString
        strSQLstatement = strSQLstatement & " AND qryCombos.CompanyId = " & CompanyId.ToString
        ' The life-cycle condition is repeated on the combo branch so both halves of the union are
        ' filtered alike.
        If LifeCycle IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.LifeCycle = " + DataManagerCommon.FormatSQLString(LifeCycle)
        End If
        strSQLstatement &= " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.IntegrationCode, qryCombos.Pack, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        strSQLstatement &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive"

        Return GetDataTable(strSQLstatement)
    End Function

    ''' <summary>
    ''' Works like GetRecipe but always unions both branches and adds PackUnit, DefaultManufacture
    ''' and IsRainbow. It also filters by active flag, default manufacture and rainbow flag, and
    ''' combo rows carry their real Stems.
    ''' </summary>
    Function GetActivatedRecipe(ByVal CompanyId As Integer, ByVal RecipeId As Integer, ByVal LifeCycle As Nullable(Of DataManagerProducts.ProductLifeCycle), ByVal IsActive As Nullable(Of Boolean),
                                ByVal DefaultManufacture As Nullable(Of Integer), Optional ByVal IsRaibow As Boolean = False) As DataTable
        Dim strSQLstatement As String
        Dim dt As DataTable

        strSQLstatement = "SELECT 0 AS IsCombo, qryRecipes.DateModified AS DateModified, qryRecipes.ProductId AS ProductId, qryRecipes.RecipeId AS RecipeId,"
        strSQLstatement &= " qryRecipes.Name AS Name, qryRecipes.IntegrationCode AS IntegrationCode,ISNULL(qryRecipes.Pack, 0) AS Pack, qryRecipes.Stems AS Stems, qryRecipes.Collection AS Collection,"
        strSQLstatement &= " qryRecipes.FlowerRecipeId AS FlowerRecipeId, qryRecipes.HardgoodRecipeId AS HardgoodRecipeId, qryRecipes.ModifiedBy,"
        strSQLstatement &= " qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season,"
        strSQLstatement &= " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight,"
        strSQLstatement &= " qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IsActive, qryRecipes.PackUnit, qryRecipes.DefaultManufacture,qryRecipes.IsRainbow"
        ' As in GetRecipe, the outer join plus a GROUP BY over every selected column yields one
        ' row per distinct recipe row.
        strSQLstatement &= " FROM tblComboRecipes RIGHT OUTER JOIN "
        strSQLstatement &= " qryRecipes ON tblComboRecipes.RecipeId = qryRecipes.RecipeId"

        strSQLstatement = strSQLstatement & " WHERE qryRecipes.RecipeId = " & RecipeId.ToString
        strSQLstatement = strSQLstatement & " AND qryRecipes.CompanyId = " & CompanyId.ToString
        If LifeCycle IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.LifeCycle = " + DataManagerCommon.FormatSQLString(LifeCycle)
        End If
        If IsActive IsNot Nothing Then
            ' True becomes -1 in VB, so Abs yields 1; False yields 0.
            strSQLstatement = strSQLstatement & " AND qryRecipes.IsActive = " & Abs(CType(IsActive, Integer)).ToString
        End If
        If DefaultManufacture IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.DefaultManufacture = " & DefaultManufacture.ToString
        End If
        ' When the flag is False, only rows whose IsRainbow is NULL are returned, on both
        ' branches.
        If IsRaibow Then
            strSQLstatement = strSQLstatement & " AND qryRecipes.IsRainbow = " + DataManagerCommon.FormatSQLString(IsRaibow)
        Else
            strSQLstatement &= " AND qryRecipes.IsRainbow IS NULL "
        End If

        strSQLstatement &= " GROUP BY qryRecipes.DateModified, qryRecipes.ProductId, qryRecipes.RecipeId, qryRecipes.Name, qryRecipes.IntegrationCode, qryRecipes.Pack, qryRecipes.Stems, qryRecipes.Collection, "
        strSQLstatement &= " qryRecipes.FlowerRecipeId, qryRecipes.HardgoodRecipeId, qryRecipes.ModifiedBy, qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season, "
        strSQLstatement &= " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight, qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IsActive, qryRecipes.PackUnit, qryRecipes.DefaultManufacture,qryRecipes.IsRainbow "

        'UNION ALL
        strSQLstatement &= " UNION ALL "
        ' The combo branch keeps the recipe branch's column order and returns -1 for both
        ' component ids.
        strSQLstatement &= " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        strSQLstatement &= " qryCombos.Name AS Name, qryCombos.IntegrationCode AS IntegrationCode, ISNULL(qryCombos.Pack, 0) AS Pack, qryCombos.Stems AS Stems, qryCombos.Collection AS Collection,"
        strSQLstatement &= " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        strSQLstatement &= " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        strSQLstatement &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        strSQLstatement &= " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive, qryCombos.PackUnit, qryCombos.DefaultManufacture,qryCombos.IsRainbow "
        strSQLstatement &= " FROM qryCombos "
        strSQLstatement = strSQLstatement & " WHERE qryCombos.RecipeId = " & RecipeId.ToString
        strSQLstatement = strSQLstatement & " AND qryCombos.CompanyId = " & CompanyId.ToString
        If LifeCycle IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.LifeCycle = " + DataManagerCommon.FormatSQLString(LifeCycle)
        End If
        ' Active, default-manufacture and rainbow conditions repeat the recipe branch so both
        ' halves of the union are filtered identically.
        If IsActive IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.IsActive = " & Abs(CType(IsActive, Integer)).ToString
        End If
        If DefaultManufacture IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.DefaultManufacture = " & DefaultManufacture.ToString
        End If
        If IsRaibow Then
            strSQLstatement = strSQLstatement & " AND qryCombos.IsRainbow = " + DataManagerCommon.FormatSQLString(IsRaibow)
        Else
            strSQLstatement &= " AND qryCombos.IsRainbow IS NULL "
        End If
        ' Every selected column appears in the GROUP BY, so duplicate combo rows collapse into
        ' one.
        strSQLstatement &= " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.IntegrationCode, qryCombos.Pack, qryCombos.Stems, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        strSQLstatement &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive, qryCombos.PackUnit, qryCombos.DefaultManufacture,qryCombos.IsRainbow"

        dt = GetDataTable(strSQLstatement)

        Return dt
    End Function

    ''' <summary>
    ''' Paged single-recipe lookup over combos only. It adds the company code and puts the total row
    ''' count on every returned row.
    ''' </summary>
    Function GetNewModelActivatedRecipe(ByVal CompanyId As Integer, ByVal RecipeId As Integer, ByVal LifeCycle As Nullable(Of DataManagerProducts.ProductLifeCycle), ByVal IsActive As Nullable(Of Boolean), ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, Optional ByVal IsRainbow As Boolean = False) As DataTable
        Dim strSQLstatement As StringBuilder

        strSQLstatement = New StringBuilder()
        ' @CompanyCode takes the CODE from the row that TOP 1 returns from tblCompanies, and that
        ' code is repeated on every output row.
        strSQLstatement.AppendLine(" DECLARE @CompanyCode CHAR(5) =( SELECT TOP 1 CODE FROM tblCompanies); ")
        ' The semicolon above is required because a WITH common table expression must begin its
        ' own statement. ROW_NUMBER ordered by RecipeId supplies IndexId for paging.
        strSQLstatement.AppendLine(" WITH temp AS (SELECT ROW_NUMBER()Over(Order by qryCombos.RecipeId Asc) As IndexId, ")
        strSQLstatement.AppendLine(" 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,")
        strSQLstatement.AppendLine(" qryCombos.Name AS Name, qryCombos.IntegrationCode AS IntegrationCode, ISNULL(qryCombos.Pack, 0) AS Pack, qryCombos.Stems AS Stems, qryCombos.Collection AS Collection,")
        strSQLstatement.AppendLine(" -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,")
        strSQLstatement.AppendLine(" qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,")
        strSQLstatement.AppendLine(" qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,")
        strSQLstatement.AppendLine(" qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.IsActive, qryCombos.PackUnit, qryCombos.DefaultManufacture, qryCombos.ParentRecipeId, qryCombos.IsRainbow, qryCombos.CreatedBy,qryCombos.UserId, qryCombos.LifeCycle, qryCombos.Identifier, @CompanyCode AS CompanyCode")
        strSQLstatement.AppendLine(" FROM qryCombos ")
        strSQLstatement.AppendLine(" WHERE qryCombos.RecipeId = " & RecipeId.ToString)
        strSQLstatement.AppendLine(" AND qryCombos.CompanyId = " & CompanyId.ToString)
        If LifeCycle IsNot Nothing Then
            ' The LifeCycle value is formatted through DataManagerCommon.FormatSQLString, as in
            ' the other lookups.
            strSQLstatement.AppendLine(" AND qryCombos.LifeCycle = " + DataManagerCommon.FormatSQLString(LifeCycle))
        End If
        If IsActive IsNot Nothing Then
            ' True becomes -1 in VB, so Abs yields 1; False yields 0.
            strSQLstatement.AppendLine(" AND qryCombos.IsActive = " & Abs(CType(IsActive, Integer)).ToString)
        End If

        ' Here too, False keeps only combos whose IsRainbow is NULL.
        If IsRainbow Then
            strSQLstatement.AppendLine(" AND qryCombos.IsRainbow = " + DataManagerCommon.FormatSQLString(IsRainbow))
        Else
            strSQLstatement.AppendLine(" AND qryCombos.IsRainbow IS NULL ")
        End If

        strSQLstatement.AppendLine(" GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.IntegrationCode, qryCombos.Pack, qryCombos.Stems, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, ")
        strSQLstatement.AppendLine(" qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive, qryCombos.PackUnit, qryCombos.DefaultManufacture, qryCombos.ParentRecipeId, qryCombos.IsRainbow, qryCombos.CreatedBy,qryCombos.UserId,qryCombos.LifeCycle, qryCombos.Identifier)")
        ' COUNT(*) over the CTE gives the total before paging and is repeated on each returned
        ' row, unlike GetActiveRecipes, which sets it on the first row only. Page 2 of size 10
        ' returns IndexId 11 through 20.
        strSQLstatement.AppendLine(" SELECT (SELECT COUNT(*) FROM temp) AS TotalItems, * FROM temp WHERE IndexId>= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage))

        Return GetDataTable(strSQLstatement.ToString())
    End Function

    ''' <summary>
    ''' Unpaged overload over combos only. It adds ParentRecipeId, filters by default manufacture
    ''' and applies no rainbow condition.
    ''' </summary>
    Function GetNewModelActivatedRecipe(ByVal CompanyId As Integer, ByVal RecipeId As Integer, ByVal LifeCycle As Nullable(Of DataManagerProducts.ProductLifeCycle), ByVal IsActive As Nullable(Of Boolean), ByVal DefaultManufacture As Nullable(Of Integer)) As DataTable
        Dim strSQLstatement, strSelect As String

        ' strSelect starts as Nothing; VB's & operator treats Nothing as an empty string, so the
        ' first append yields just the text on the right.
        strSelect &= " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        strSelect &= " qryCombos.Name AS Name, qryCombos.IntegrationCode AS IntegrationCode, ISNULL(qryCombos.Pack, 0) AS Pack, qryCombos.Stems AS Stems, qryCombos.Collection AS Collection,"
        strSelect &= " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        strSelect &= " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        strSelect &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        strSelect &= " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive, qryCombos.PackUnit, qryCombos.DefaultManufacture, qryCombos.ParentRecipeId"
        strSelect &= " FROM qryCombos "
        ' strSQLstatement is also Nothing at this point, so after this line it holds just the
        ' SELECT and FROM text.
        strSQLstatement &= strSelect
        strSQLstatement = strSQLstatement & " WHERE qryCombos.RecipeId = " & RecipeId.ToString
        strSQLstatement = strSQLstatement & " AND qryCombos.CompanyId = " & CompanyId.ToString
        If LifeCycle IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.LifeCycle = " + DataManagerCommon.FormatSQLString(LifeCycle)
        End If
        If IsActive IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.IsActive = " & Abs(CType(IsActive, Integer)).ToString
        End If
        If DefaultManufacture IsNot Nothing Then
            strSQLstatement = strSQLstatement & " AND qryCombos.DefaultManufacture = " & DefaultManufacture.ToString
        End If
        ' The GROUP BY covers every selected column, including ParentRecipeId, so identical combo
        ' rows collapse into one.
        strSQLstatement &= " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.IntegrationCode, qryCombos.Pack, qryCombos.Stems, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        strSQLstatement &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive, qryCombos.PackUnit, qryCombos.DefaultManufacture, qryCombos.ParentRecipeId "

        Return GetDataTable(strSQLstatement)
    End Function

#End Region

#End Region

End Class
