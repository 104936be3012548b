' Builds and runs read-only SQL queries that return recipe and combo data: a single-recipe view,
' vendor-code lookups, lists of ids, names, packs, box codes and integration codes, component
' lists, and stem totals. Most methods concatenate a query string and pass it to the inherited
' GetDataTable, while the vendor-code helper and the MRP lookups pass SqlParameters instead.
' Recipes come from tblRecipes or qryRecipes and combos from tblCombos or qryCombos, and many
' queries join the two with UNION ALL, renaming ComboId to RecipeId so callers read a single id
' column. Each Activated variant repeats its plain counterpart with an extra IsActive filter, and
' three methods branch on the active product model to decide whether plain recipes are queried at
' all.
Imports JalriNo.Enums
Imports JalriNo.Enums.GeneralEnums
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports System.Data.SqlClient

Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon
#Region "Selects"
    ''' <summary>
    ''' Returns the header row or rows for one recipe id, marking each with IsCombo 0 for a plain
    ''' recipe or 1 for a combo. Under product model 0 both tables are searched; under any other
    ''' model only combos are, so a plain recipe id returns an empty table there.
    ''' </summary>
    Public Function GetRecipeForViewProduct(ByVal CompanyId As Integer, ByVal RecipeId As Integer) As DataTable
        Dim s As String
        Dim ActiveProduct As JalriNo.Enums.ActiveProductModel

        ActiveProduct = GetActiveProductModel()

        s = ""
        ' Only model 0 emits the plain-recipe SELECT and its trailing UNION ALL. Otherwise the
        ' string starts directly with the combo SELECT, so the statement stays valid in both
        ' cases.
        If ActiveProduct = 0 Then
            'flower recipe with Hardgoods
            s += "SELECT 0 AS IsCombo, qryRecipes.DateModified AS DateModified, qryRecipes.ProductId AS ProductId, qryRecipes.RecipeId AS RecipeId,"
            s += " qryRecipes.Name AS Name, qryRecipes.IntegrationCode AS IntegrationCode,ISNULL(qryRecipes.Pack, 0) AS Pack, qryRecipes.Stems AS Stems, qryRecipes.Collection AS Collection,"
            s += " qryRecipes.FlowerRecipeId AS FlowerRecipeId, qryRecipes.HardgoodRecipeId AS HardgoodRecipeId, qryRecipes.ModifiedBy,"
            s += " qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season,"
            s += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight,"
            s += " qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought"
            ' The RIGHT OUTER JOIN keeps every qryRecipes row even when the recipe belongs to no
            ' combo. Because no tblComboRecipes column is selected, a recipe used in three combos
            ' yields three identical joined rows, and the GROUP BY below folds them back into one.
            s += " FROM tblComboRecipes RIGHT OUTER JOIN "
            s += " qryRecipes ON tblComboRecipes.RecipeId = qryRecipes.RecipeId"
            s += " WHERE(qryRecipes.CompanyId =" & CompanyId.ToString & ") "
            s += " AND qryRecipes.RecipeId = " & RecipeId.ToString

            s += " GROUP BY qryRecipes.DateModified, qryRecipes.ProductId, qryRecipes.RecipeId, qryRecipes.Name, qryRecipes.IntegrationCode, qryRecipes.Pack, qryRecipes.Stems, qryRecipes.Collection, "
            s += " qryRecipes.FlowerRecipeId, qryRecipes.HardgoodRecipeId, qryRecipes.ModifiedBy, qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season, "
            s += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight, qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought"


            ' UNION ALL needs both SELECTs to have the same column count and order. The combo
            ' SELECT therefore mirrors this column list exactly, filling the columns it lacks with
            ' -1.
            s += " UNION ALL "
        End If
        'flower recipe with no Hardgoods and Combos
        s += " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        ' Stems, FlowerRecipeId and HardgoodRecipeId are fixed at -1 for combos. Callers can tell
        ' combo rows apart by these values as well as by IsCombo.
        s += " qryCombos.Name AS Name, qryCombos.IntegrationCode AS IntegrationCode, ISNULL(qryCombos.Pack, 0) AS Pack, -1 AS Stems, qryCombos.Collection AS Collection,"
        s += " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        s += " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        s += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        s += " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought"
        s += " FROM qryCombos "
        s += " WHERE(qryCombos.CompanyId = " & CompanyId.ToString & ") "
        s += " AND qryCombos.RecipeId = " & RecipeId.ToString

        s += " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.IntegrationCode, qryCombos.Pack, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        s += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought"
        Return Me.GetDataTable(s)
    End Function
    ''' <summary>
    ''' Lists live recipes and combos (LifeCycle = 0) whose id matches a vendor product code
    ''' containing VendorCode. When IsActive is Nothing, no activity filter is applied; True or
    ''' False restricts the rows to that state.
    ''' </summary>
    Public Function GetRecipeByVendorCode(ByVal CompanyId As Integer, ByVal VendorCode As String, ByVal IsActive As Nullable(Of Boolean)) As DataTable
        Dim s As String
        Dim RecipesIds As String

        RecipesIds = GetRecipeIdsByVendorCode(VendorCode)
        ' An empty id list would produce "IN ()", which is invalid SQL. "IN (NULL)" stays valid
        ' and is true for no row.
        If RecipesIds = "" Then
            RecipesIds = "NULL"
        End If

        s = "SELECT 0 AS IsCombo, qryRecipes.DateModified AS DateModified, qryRecipes.ProductId AS ProductId, qryRecipes.RecipeId AS RecipeId,"
        s += " qryRecipes.Name AS Name, ISNULL(qryRecipes.Pack, 0) AS Pack, qryRecipes.Stems AS Stems, qryRecipes.Collection AS Collection,"
        s += " qryRecipes.FlowerRecipeId AS FlowerRecipeId, qryRecipes.HardgoodRecipeId AS HardgoodRecipeId, qryRecipes.ModifiedBy,"
        s += " qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season,"
        s += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight,"
        s += " qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IsActive"
        s += " FROM tblComboRecipes RIGHT OUTER JOIN "
        s += " qryRecipes ON tblComboRecipes.RecipeId = qryRecipes.RecipeId"
        s += " WHERE(qryRecipes.CompanyId =" & CompanyId.ToString & ") AND qryRecipes.LifeCycle = 0 "
        If RecipesIds <> "" Then
            s += " AND qryRecipes.RecipeId IN (" & RecipesIds & ")"
        End If
        If IsActive IsNot Nothing Then
            ' In VB, CInt(True) is -1 and CInt(False) is 0. Math.Abs turns these into the 1 and 0
            ' the IsActive column holds, so True appends "= 1".
            s += " AND qryRecipes.IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        End If

        s += " GROUP BY qryRecipes.DateModified, qryRecipes.ProductId, qryRecipes.RecipeId, qryRecipes.Name, qryRecipes.Pack, qryRecipes.Stems, qryRecipes.Collection, "
        s += " qryRecipes.FlowerRecipeId, qryRecipes.HardgoodRecipeId, qryRecipes.ModifiedBy, qryRecipes.CollectionId, qryRecipes.SeasonId, qryRecipes.Season, "
        s += " qryRecipes.BoxCode, qryRecipes.BoxLength, qryRecipes.BoxWidth, qryRecipes.BoxHeight, qryRecipes.Specifications, qryRecipes.LastDateSold, qryRecipes.LastDateBought, qryRecipes.IsActive"

        ' Both branches are always present here, unlike GetRecipeForViewProduct. The same id list
        ' and IsActive filter are applied to the combo half.
        s += " UNION ALL "

        'flower recipe with no Hardgoods and Combos
        s += " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        s += " qryCombos.Name AS Name, ISNULL(qryCombos.Pack, 0) AS Pack, -1 AS Stems, qryCombos.Collection AS Collection,"
        s += " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        s += " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        s += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        s += " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive "
        s += " FROM qryCombos "
        s += " WHERE(qryCombos.CompanyId = " & CompanyId.ToString & ") and qryCombos.LifeCycle = 0 "
        If RecipesIds <> "" Then
            s += " AND qryCombos.RecipeId IN (" & RecipesIds & ")"
        End If
        If IsActive IsNot Nothing Then
            s += " AND qryCombos.IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        End If

        s += " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.Pack, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        s += " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought, qryCombos.IsActive"

        Return Me.GetDataTable(s)
    End Function
    ''' <summary>
    ''' Runs a parameterised LIKE query and joins every returned RecipeId into a comma-separated
    ''' string for use inside an SQL IN list.
    ''' </summary>
    Private Function GetRecipeIdsByVendorCode(ByVal VendorCode As String) As String
        Dim cn As New SqlConnection(GetCnInsite)
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader

        Dim RecipeIds As String

        Dim s As String
        RecipeIds = ""
        s = "SELECT RecipeId FROM tblDefaultVendorProductCodes"
        s += " WHERE ProductCode LIKE @VendorCode"

        Try
            cn.Open()
            With cm
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = s
                ' The % on both sides makes this a substring match: "12" matches codes such as
                ' "A120" and "12B". The value is passed as a parameter, not concatenated into the
                ' SQL.
                .Parameters.AddWithValue("@VendorCode", "%" & VendorCode & "%")

                dr = .ExecuteReader
                While dr.Read
                    ' Each id gets a trailing comma, so ids 4 and 9 build "4,9,". A recipe with
                    ' several matching codes appears more than once, which IN tolerates.
                    RecipeIds = RecipeIds & dr("RecipeId").ToString & ","
                End While
            End With
        Catch ex As Exception
            ' The Finally block still runs before the exception reaches the caller, so the reader
            ' and connection are released on failure too.
            Throw ex
        Finally
            ' dr stays Nothing if Open or ExecuteReader throws, so the null check prevents a
            ' second exception inside Finally.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        ' The trim runs only when at least one id was read. An empty string is returned as is,
        ' and the caller then matches no rows.
        If RecipeIds <> "" Then
            ' Drops the last character, the trailing comma: "4,9," becomes "4,9".
            RecipeIds = RecipeIds.Substring(0, RecipeIds.Length - 1)
        End If

        Return RecipeIds
    End Function

    ''' <summary>
    ''' Lists every recipe built on the given flower recipe, grouped by ProductId and, within each
    ''' product, oldest modification first.
    ''' </summary>
    Public Function GetRecipeIds(ByVal FlowerRecipeId As Integer) As DataTable
        Dim s As String
        s = "SELECT RecipeId, ProductId FROM tblRecipes WHERE FlowerRecipeId = " & FlowerRecipeId.ToString
        s += " ORDER BY ProductId, DateModified"
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Returns the ids of live recipes of one product type for a company, optionally followed by
    ''' the matching combo ids. Combo ids are aliased to RecipeId so both sets fill one column.
    ''' </summary>
    Public Function GetRecipeIds(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes, ByVal GetCombos As Boolean) As DataTable
        Dim s As String

        s = "SELECT RecipeId FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "

        If GetCombos Then
            s += " UNION ALL "
            s += "SELECT ComboId AS RecipeId FROM tblCombos WHERE ProductId = " & CInt(ProductType).ToString
            s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        End If


        ' With UNION ALL, ORDER BY sorts the combined result, so recipe and combo ids are
        ' interleaved in one ascending order.
        s += " ORDER BY RecipeId"
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Same as GetRecipeIds, with both halves limited to the requested IsActive state; False
    ''' selects only inactive rows.
    ''' </summary>
    Public Function GetActivatedRecipeIds(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes, ByVal GetCombos As Boolean, ByVal IsActive As Boolean) As DataTable
        Dim s As String

        s = "SELECT RecipeId FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString

        If GetCombos Then
            s += " UNION ALL "
            s += "SELECT ComboId AS RecipeId FROM tblCombos WHERE ProductId = " & CInt(ProductType).ToString
            s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        End If


        s += " ORDER BY RecipeId"
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Combos are always included here. The result is one alphabetical id-and-name list across both
    ''' tables.
    ''' </summary>
    Public Function GetRecipeNames(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes) As DataTable
        Dim s As String

        s = "SELECT RecipeId, Name FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "


        s += " UNION ALL "
        s += "SELECT ComboId AS RecipeId, Name FROM tblCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        s += " ORDER BY Name"
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Same list as GetRecipeNames, limited in both tables to the requested IsActive state.
    ''' </summary>
    Public Function GetActivatedRecipeNames(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes, ByVal IsActive As Boolean) As DataTable
        Dim s As String

        s = "SELECT RecipeId, Name FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " UNION ALL "
        s += "SELECT ComboId AS RecipeId, Name FROM tblCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " ORDER BY Name"
        Return GetDataTable(s)
    End Function

    ''' <summary>
    ''' Returns the distinct-coded recipes and combos of a product type, sorted by code. When any
    ''' live item lacks a code, a "[Not Defined]" row with RecipeId -1 is also added so callers can
    ''' select the uncoded ones.
    ''' </summary>
    Public Function GetIntegrationCode(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes) As DataTable
        Dim s As String
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim Include As Boolean

        ' COUNT(*) without GROUP BY always returns exactly one row, so this union always yields
        ' two rows: the recipe count first, then the combo count. Rows(0) and Rows(1) below rely
        ' on that.
        s = "SELECT  COUNT(*) AS Integrationcode FROM tblRecipes"
        s += " WHERE ProductId=" & CInt(ProductType).ToString & "  AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        s += " AND (Integrationcode IS NULL OR IntegrationCode='')"

        s += " UNION ALL"

        s += " SELECT  COUNT(*) AS Integrationcode  FROM tblCombos"
        s += " WHERE ProductId=" & CInt(ProductType).ToString & "  AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        s += " AND (Integrationcode IS NULL OR IntegrationCode='')"

        dt = GetDataTable(s)

        ' For example, 2 uncoded recipes and 0 uncoded combos give 2 > 0, so the sentinel row is
        ' added.
        If CInt(dt.Rows(0)("Integrationcode")) + CInt(dt.Rows(1)("Integrationcode")) > 0 Then
            Include = True
        Else
            Include = False
        End If


        ' This query keeps only rows with a non-empty code, the complement of the count above. An
        ' item therefore appears either in the list or under the sentinel, never both.
        s = "  SELECT RecipeId, IntegrationCode, Name FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        s += " AND Integrationcode IS NOT NULL AND IntegrationCode <> '' "

        s += " UNION ALL "

        s += " SELECT ComboId AS RecipeId, IntegrationCode, Name FROM tblCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        s += " AND Integrationcode IS NOT NULL AND IntegrationCode <> '' "
        s += " ORDER BY IntegrationCode"

        dt = GetDataTable(s)

        ' The sentinel is added after the sorted rows, so it always sits last. AcceptChanges marks
        ' it Unchanged, and the table reports no pending edits.
        If Include Then
            dr = dt.NewRow
            If dt.Rows.Count > 0 Then
                ' The copy runs only when a coded row exists. RecipeId, IntegrationCode and Name
                ' are then overwritten, so those columns hold the sentinel values either way.
                dr.ItemArray = dt.Rows(0).ItemArray
            End If
            dr("RecipeId") = "-1"
            dr("IntegrationCode") = "[Not Defined]"
            dr("Name") = "[Not Defined]"
            dt.Rows.Add(dr)
            dt.AcceptChanges()
        End If


        Return dt
    End Function
    ''' <summary>
    ''' Activated counterpart of GetIntegrationCode: both the uncoded count and the coded list are
    ''' limited to the requested IsActive state.
    ''' </summary>
    Public Function GetActivatedIntegrationCode(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes, ByVal IsActive As Boolean) As DataTable
        Dim s As String
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim Include As Boolean

        s = "SELECT  COUNT(*) AS Integrationcode FROM tblRecipes"
        s += " WHERE ProductId=" & CInt(ProductType).ToString & "  AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " AND (Integrationcode IS NULL OR IntegrationCode='')"

        s += " UNION ALL"

        s += " SELECT  COUNT(*) AS Integrationcode  FROM tblCombos"
        s += " WHERE ProductId=" & CInt(ProductType).ToString & "  AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " AND (Integrationcode IS NULL OR IntegrationCode='')"

        dt = GetDataTable(s)

        If CInt(dt.Rows(0)("Integrationcode")) + CInt(dt.Rows(1)("Integrationcode")) > 0 Then
            Include = True
        Else
            Include = False
        End If


        s = "  SELECT RecipeId, IntegrationCode, Name FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " AND Integrationcode IS NOT NULL AND IntegrationCode <> '' "

        s += " UNION ALL "

        s += " SELECT ComboId AS RecipeId, IntegrationCode, Name FROM tblCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " AND Integrationcode IS NOT NULL AND IntegrationCode <> '' "
        s += " ORDER BY IntegrationCode"

        dt = GetDataTable(s)

        ' Here the sentinel is appended only when at least one coded row came back. If every
        ' matching item lacks a code, the returned table is empty even though Include is True.
        If dt.Rows.Count > 0 Then
            If Include Then
                dr = dt.NewRow
                dr.ItemArray = dt.Rows(0).ItemArray
                dr("RecipeId") = "-1"
                dr("IntegrationCode") = "[Not Defined]"
                dr("Name") = "[Not Defined]"
                dt.Rows.Add(dr)
                dt.AcceptChanges()
            End If
        End If


        Return dt
    End Function


    ''' <summary>
    ''' Returns RecipeId and Pack for live recipes and combos in the requested IsActive state. The
    ''' combo half reads RecipeId from qryCombos rather than ComboId from tblCombos, and no ORDER BY
    ''' is applied.
    ''' </summary>
    Public Function GetActivatedRecipePacks(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes, ByVal IsActive As Boolean) As DataTable
        Dim s As String

        s = "SELECT RecipeId, Pack FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " UNION ALL "
        s += "SELECT RecipeId, Pack FROM qryCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Unfiltered by IsActive, otherwise identical to GetActivatedRecipePacks. Rows come back in
    ''' whatever order the server returns them.
    ''' </summary>
    Public Function GetRecipePacks(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes) As DataTable
        Dim s As String

        s = "SELECT RecipeId, Pack FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        s += " UNION ALL "
        s += "SELECT RecipeId, Pack FROM qryCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND LifeCycle = 0 "
        Return GetDataTable(s)
    End Function

    ''' <summary>
    ''' Returns RecipeId and BoxCode for recipes and combos of a product type. Unlike the pack
    ''' lists, no LifeCycle filter is applied, so all life-cycle states are included.
    ''' </summary>
    Public Function GetRecipeBoxCodes(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes) As DataTable
        Dim s As String

        s = "SELECT RecipeId, BoxCode FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString
        s += " UNION ALL "
        s += "SELECT RecipeId, BoxCode FROM qryCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Same as GetRecipeBoxCodes with both halves limited to the requested IsActive state, again
    ''' without a LifeCycle filter.
    ''' </summary>
    Public Function GetActivatedRecipeBoxCodes(ByVal CompanyId As Integer, ByVal ProductType As ProductTypes, ByVal IsActive As Boolean) As DataTable
        Dim s As String

        s = "SELECT RecipeId, BoxCode FROM tblRecipes WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        s += " UNION ALL "
        s += "SELECT RecipeId, BoxCode FROM qryCombos WHERE ProductId = " & CInt(ProductType).ToString
        s += " AND CompanyId = " & CompanyId.ToString & " AND IsActive = " & (Math.Abs(CInt(IsActive))).ToString
        Return GetDataTable(s)
    End Function

    Public Function GetFlowersSubstitutionRecipeMRP(ByVal PlanningId As Integer) As DataTable
        Dim s As String
        Dim _SqlParameters As New List(Of SqlParameter)
        _SqlParameters.Add(New SqlParameter("@PlanningId", PlanningId))
        s = "EXEC MRPGetFlowersSubstitutionRecipe @PlanningId"
        Return GetDataTableReader(s, _SqlParameters)
    End Function


    ''' <summary>
    ''' Returns all columns of qryFlowerRecipes for one flower recipe, ordered by Name.
    ''' </summary>
    Public Function GetFlowerRecipe(ByVal FlowerRecipeId As Integer) As DataTable
        Dim s As String
        s = "SELECT * FROM qryFlowerRecipes WHERE FlowerRecipeId = " & FlowerRecipeId.ToString
        s += " ORDER BY Name"
        Return GetDataTable(s)
    End Function
    ''' <summary>
    ''' Returns the flower lines of one production planning order line, with the highest IsPrimary
    ''' values first.
    ''' </summary>
    Public Function GetProductionPlanningFlowerRecipe(ByVal ProductionPlanningOrderLineId As Integer) As DataTable
        Dim s As String
        s = "SELECT * FROM qryProductionPlanningOrderLineProductsFlowers WHERE ProductionPlanningOrderLineId = " & ProductionPlanningOrderLineId.ToString
        s += " ORDER BY IsPrimary DESC "
        Return GetDataTable(s)
    End Function

    ''' <summary>
    ''' Lists the hardgood lines of one hardgood recipe with each item's code, name and vendor code.
    ''' </summary>
    Public Function GetHardgoodRecipe(ByVal HardgoodRecipeId As Integer) As DataTable
        Dim s As String
        s = "SELECT tblHardgoodRecipes.HardgoodRecipeId, tblHardgoodRecipes.Type, tblHardgoodRecipes.HardgoodId, tblHardgoodRecipes.Quantity,"
        s += " qryHardgoodItems.Code, qryHardgoodItems.Name, qryHardgoodItems.IntegrationCode, qryHardgoodItems.VendorCode "
        s += " FROM tblHardgoodRecipes INNER JOIN"
        ' Items are matched on both Type and HardgoodId. Because it is an INNER JOIN, a recipe
        ' line with no matching item is left out of the result.
        s += " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
        s += " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId"
        s += " WHERE HardgoodRecipeId = " & HardgoodRecipeId.ToString
        Return GetDataTable(s)
    End Function
    Public Function GetHardgoodSubstitutionRecipeMRP(ByVal PlanningId As Integer) As DataTable
        Dim s As String
        Dim _SqlParameters As New List(Of SqlParameter)
        _SqlParameters.Add(New SqlParameter("@PlanningId", PlanningId))
        s = "EXEC MRPGetHardgoodSubstitutionRecipe @PlanningId"
        Return GetDataTableReader(s, _SqlParameters)
    End Function
    ''' <summary>
    ''' The argument is compared with ProductionPlanningOrderLineid after passing through
    ''' FormatSQLString, and the matching hardgood rows are returned unsorted.
    ''' </summary>
    Public Function GetProductionPlanningHardgoodRecipe(ByVal ProductionPlanningOrderId As Integer) As DataTable
        Dim s As String
        s = "  SELECT * FROM qryProductionPlanningOrderLineProductsHardgoods"
        s += " WHERE ProductionPlanningOrderLineid=" & FormatSQLString(ProductionPlanningOrderId)
        Return GetDataTable(s)
    End Function

    ''' <summary>
    ''' Returns the total stem count for a recipe or combo id, reading the product model from the
    ''' ActiveProductModel products setting.
    ''' </summary>
    Public Function GetStems(ByVal RecipeId As Integer) As Integer
        Dim _Sql As String = ""
        Dim _Dt As New DataTable

        Dim Stems As Integer
        Dim r As DataRow
        Dim ActiveProductModel As Integer
        Dim oDBManagerSettings As New DBManagerSettings(Me.GetCnInsite)

        ActiveProductModel = oDBManagerSettings.GetProductsSettings("ActiveProductModel")

        ' Under model 0 the first SELECT sums the stems of the recipe's own flower recipe. The
        ' second treats the id as a combo, weighting each component recipe's stems by its
        ' quantity.
        If ActiveProductModel = 0 Then
            _Sql = "SELECT  ISNULL(SUM(tblFlowerRecipes.Stems),0) AS Stems"
            _Sql += " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            _Sql += " WHERE tblRecipes.RecipeId = " & RecipeId.ToString
            _Sql += " UNION ALL "
            ' ISNULL(SUM(...),0) with no GROUP BY always gives one non-null row per SELECT. A
            ' combo holding 2 of a 10-stem recipe and 1 of a 6-stem recipe gives 2×10 + 1×6 = 26.
            _Sql += "SELECT  ISNULL(SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems),0) AS Stems"
            _Sql += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
            _Sql += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            _Sql += " WHERE ComboId = " & RecipeId.ToString
        Else
            _Sql = "SELECT  ISNULL(SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems),0) AS Stems"
            _Sql += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
            _Sql += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            _Sql += " WHERE ComboId = " & RecipeId.ToString
        End If

        _Dt = GetDataTable(_Sql, 900)
        Stems = 0
        ' Adds the one or two rows. For a plain 12-stem recipe under model 0, this gives 12 + 0 =
        ' 12.
        For Each r In _Dt.Rows
            Stems += CInt(r("Stems"))
        Next
        Return Stems
    End Function
    ''' <summary>
    ''' Like GetStems, but counts only flower lines with TypeId 15. Each SELECT is grouped per
    ''' component recipe, so it may return zero, one or several rows.
    ''' </summary>
    Public Function GetRoseStems(ByVal RecipeId As Integer) As Integer
        Dim _Sql As String
        Dim _Dt As New DataTable
        Dim _Stems As Integer
        Dim r As DataRow
        Dim ActiveProductModel As Integer
        Dim oDBManagerSettings As New DBManagerSettings(Me.GetCnInsite)

        ActiveProductModel = oDBManagerSettings.GetProductsSettings("ActiveProductModel")
        If ActiveProductModel = 0 Then
            _Sql = "SELECT SUM(tblFlowerRecipes.Stems) AS Stems"
            _Sql += " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            _Sql += " WHERE tblRecipes.RecipeId = " & RecipeId.ToString
            _Sql += " AND tblFlowerRecipes.TypeId = 15"
            ' Because of the GROUP BY, a recipe with no matching lines returns no row rather than
            ' a 0 row. In the combo half, rows of 2×12 and 1×6 give 24 and 6, which the loop below
            ' adds to 30.
            _Sql += " GROUP BY tblRecipes.recipeId "
            _Sql += " UNION ALL "
            _Sql += "SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems"
            _Sql += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
            _Sql += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            _Sql += " WHERE ComboId = " & RecipeId.ToString
            _Sql += " AND tblFlowerRecipes.TypeId = 15"
            _Sql += " GROUP BY tblRecipes.recipeId "
        Else
            ' _Sql starts as Nothing in this branch. VB's += concatenation treats Nothing as an
            ' empty string, so the query text starts here.
            _Sql += "SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems"
            _Sql += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
            _Sql += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            _Sql += " WHERE ComboId = " & RecipeId.ToString
            _Sql += " AND tblFlowerRecipes.TypeId = 15"
            _Sql += " GROUP BY tblRecipes.recipeId "

        End If


        _Dt = GetDataTable(_Sql)
        Try

            ' All rows are added. No rows gives 0, and a NULL or unconvertible value
            ' throws inside the Try and also gives 0.
            _Stems = 0
            For Each r In _Dt.Rows
                _Stems += CInt(r("Stems"))
            Next
        Catch ex As Exception
            _Stems = 0
        End Try

        Return _Stems
    End Function

    ''' <summary>
    ''' Returns the components of one combo from qryComboRecipes and adds a readable product type
    ''' name and code prefix to each row, based on its ProductId.
    ''' </summary>
    Public Function GetComboRecipe(ByVal ComboId As Integer) As DataTable
        Dim _Sql As String
        Dim _Dt As DataTable

        Dim r As DataRow

        _Sql = "SELECT * FROM qryComboRecipes WHERE ComboId = " & ComboId.ToString

        _Dt = GetDataTable(_Sql, 900)

        ' The two columns are added after the fill, so every row starts with DBNull in them. Rows
        ' whose ProductId matches none of the five cases below keep DBNull.
        _Dt.Columns.Add("Type", Type.GetType("System.String"))
        _Dt.Columns.Add("Code", Type.GetType("System.String"))

        For Each r In _Dt.Rows
            ' For example, a component with ProductId equal to ProductTypes.Bouquet gets Type
            ' "Bouquet" and Code "BQ-".
            Select Case CType(CInt(r("ProductId")), ProductTypes)
                Case ProductTypes.Arrangement
                    r("Type") = "Arrangement"
                    r("Code") = "AR-"
                Case ProductTypes.Bouquet
                    r("Type") = "Bouquet"
                    r("Code") = "BQ-"
                Case ProductTypes.Bulk
                    r("Type") = "Bulk"
                    r("Code") = "BK-"
                Case ProductTypes.Consumer
                    r("Type") = "Consumer"
                    r("Code") = "CB-"
                Case ProductTypes.RoseBouquet
                    r("Type") = "Rose Bouquet"
                    r("Code") = "BR-"
            End Select
        Next
        Return _Dt
    End Function
#End Region

End Class
