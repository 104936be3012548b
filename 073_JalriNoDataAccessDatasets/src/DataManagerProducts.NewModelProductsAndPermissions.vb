Imports System.Data.SqlClient
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

#Region "SELECT --> Datasets"
#Region "AddProduct"

    ''' <summary>
    ''' Narrows the combo list in stages and then runs one SQL batch for the requested page. Flower
    ''' and hardgood filters become recipe ids, recipe ids and stems become combo ids, and seasons
    ''' become collection ids. The final batch inserts matching rows into a temp table, copies them
    ''' in sort order so IDENTITY numbers follow that order, writes the total count onto the page's
    ''' first row and returns that page.
    ''' </summary>
    Public Function GetActiveComboProducts(ByVal CompanyId As Integer, ByVal ProductId As ProductTypes, ByVal Name As String, ByVal CollectionId As Integer, ByVal Seasons As String, ByVal Stems As Integer, ByVal dtFlowers As DataTable, ByVal dtHardgoods As DataTable, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal IsActive As Nullable(Of Boolean), ByVal DefaultManufacture As Nullable(Of Integer), ByVal sortBy As String, ByVal sortMode As String, Optional IsRaibow As Boolean = False) As DataTable
        Dim sqlQuery As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim strCollectionsId As String
        Dim strFlowerRecipes, strHardgoodRecipes, strCombos As String
        ' An empty string means the filter was not used. "-1" means the filter was used but found
        ' nothing, which keeps the later IN list valid while still marking the filter as applied.
        strFlowerRecipes = ""
        strHardgoodRecipes = ""
        strCombos = ""
        If (Not dtFlowers Is Nothing) AndAlso dtFlowers.Rows.Count > 0 Then
            ' Stems goes to GetFlowerRecipes here and is also applied again on qryComboRecipes
            ' below. Only the FlowerRecipeId column of the result is used.
            dt = GetFlowerRecipes(Stems, dtFlowers)
            For Each dr In dt.Rows
                strFlowerRecipes = strFlowerRecipes & dr("FlowerRecipeId") & ","
            Next
            If strFlowerRecipes <> "" Then
                ' Drops the trailing comma; for example, recipe rows 4 and 7 build "4,7," and end
                ' as "4,7".
                strFlowerRecipes = Left(strFlowerRecipes, strFlowerRecipes.Length - 1)
            Else
                strFlowerRecipes = "-1"
            End If
        End If
        If (Not dtHardgoods Is Nothing) AndAlso dtHardgoods.Rows.Count > 0 Then
            dt = GetHardgoodRecipes(dtHardgoods)
            For Each dr In dt.Rows
                strHardgoodRecipes = strHardgoodRecipes & dr("HardgoodRecipeId") & ","
            Next
            ' Same comma-trim and "-1" fallback as the flower list, written on one line.
            If strHardgoodRecipes <> "" Then strHardgoodRecipes = Left(strHardgoodRecipes, strHardgoodRecipes.Length - 1) Else strHardgoodRecipes = "-1"
        End If
        ' Combo ids are looked up only when a recipe filter or a stem count was given. Otherwise
        ' strCombos stays empty and the main query does not filter on RecipeId.
        If strFlowerRecipes <> "" Or strHardgoodRecipes <> "" Then
            ' With both filters, a single qryComboRecipes row must match a flower recipe and a
            ' hardgood recipe at the same time.
            If strFlowerRecipes <> "" And strHardgoodRecipes <> "" Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sqlQuery = sqlQuery & " WHERE FlowerRecipeId IN (" & strFlowerRecipes & ")"
                sqlQuery = sqlQuery & " AND HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
            ElseIf strFlowerRecipes <> "" Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE FlowerRecipeId IN (" & strFlowerRecipes & ")"
            ElseIf strHardgoodRecipes <> "" Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
            End If
            ' Appended with AND, which relies on each of the three branches above already having a
            ' WHERE clause.
            If Stems > 0 Then
                sqlQuery = sqlQuery & " AND Stems = " & Stems.ToString
            End If
            dt = GetDataTable(sqlQuery)
            For Each dr In dt.Rows
                strCombos = strCombos & dr("ComboId") & ","
            Next
            ' No matching combos gives "-1", so the main query's RecipeId filter is still applied
            ' rather than dropped.
            If strCombos <> "" Then strCombos = Left(strCombos, strCombos.Length - 1) Else strCombos = "-1"
        Else
            ' Stems alone, with no flower or hardgood rows, still restricts the combos to those
            ' whose recipes have that stem count.
            If Stems > 0 Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sqlQuery = sqlQuery & " WHERE Stems = " & Stems.ToString
                dt = GetDataTable(sqlQuery)
                For Each dr In dt.Rows
                    strCombos = strCombos & dr("ComboId") & ","
                Next
                If strCombos <> "" Then strCombos = Left(strCombos, strCombos.Length - 1) Else strCombos = "-1"
            End If
        End If
        'Look for collections according to CollectionId and Seasons
        If CollectionId = -2 And Seasons <> "-1" Then
            ' Season ids pass through ToIntegerList, so "3, x,5" becomes "3,5". Input with no
            ' valid number becomes "-1".
            sqlQuery = "SELECT DISTINCT CollectionId FROM tblCollectionsAndSeasons"
            sqlQuery = sqlQuery & " WHERE SeasonId IN (" & ToIntegerList(Seasons) & ")"
            dt = GetDataTable(sqlQuery)
            strCollectionsId = ""
            For Each dr In dt.Rows
                strCollectionsId = strCollectionsId & dr("CollectionId") & ","
            Next
            If strCollectionsId <> "" Then
                strCollectionsId = Left(strCollectionsId, strCollectionsId.Length - 1)
            Else
                ' "-2" is used when the chosen seasons belong to no collection, so the IN filter
                ' below still runs with this value.
                strCollectionsId = "-2"
            End If
        End If

#Region "Query"
        ' IDENTITY(1,1) numbers rows 1..n as they are inserted. This first table is filled without
        ' ORDER BY, so its IndexId is not used for paging.
        sqlQuery = " CREATE TABLE #tempComboProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        sqlQuery &= "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL) "
        sqlQuery &= " INSERT INTO #tempComboProducts "
        sqlQuery &= "SELECT 1 AS IsCombo, qryCombos.DateModified AS [DateModified], qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        sqlQuery &= " qryCombos.Name AS [Name], ISNULL(qryCombos.Pack, 0) AS Pack, qryCombos.Stems AS Stems, qryCombos.Collection AS Collection,"
        sqlQuery &= " qryCombos.LastDateSold, qryCombos.IsActive, qryCombos.DefaultManufacture, NULL AS TotalItems,qryCombos.IsRainbow "
        sqlQuery &= " FROM qryCombos"
        ' The enum is cast to its integer value. Only rows with LifeCycle = 0 are listed.
        sqlQuery = sqlQuery & " WHERE qryCombos.ProductId = " & CInt(ProductId).ToString & " AND qryCombos.LifeCycle = 0 "
        ' Apostrophes are doubled inside the LIKE literal; for example, "O'Hara" becomes
        ' '%O''Hara%'.
        If Name <> "" Then sqlQuery = sqlQuery & " AND qryCombos.Name LIKE '%" & Name.Replace("'", "''") & "%'"
        ' CollectionId -2 means no single collection. If seasons were given, the collection list
        ' built above is used instead.
        If CollectionId <> -2 Then
            sqlQuery = sqlQuery & " AND qryCombos.CollectionId = " & CollectionId.ToString
        ElseIf (CollectionId = -2) And (Seasons <> "-1") Then
            sqlQuery = sqlQuery & " AND qryCombos.CollectionId IN (" & strCollectionsId & ")"
        End If
        If strCombos <> "" Then
            sqlQuery = sqlQuery & " AND qryCombos.RecipeId IN (" & strCombos & ")"
        End If

        If IsActive.HasValue Then
            ' In VB, CInt(True) is -1, so Math.Abs turns True into 1; False stays 0.
            sqlQuery = sqlQuery & " AND qryCombos.IsActive = " & Math.Abs(CInt(IsActive.Value)).ToString
        End If
        ' When the flag is False, only rows whose IsRainbow IS NULL are returned, so rows holding
        ' 0 match neither branch.
        If IsRaibow Then
            sqlQuery = sqlQuery + " AND qryCombos.IsRainbow = " + FormatSQLString(IsRaibow)
        Else
            sqlQuery &= " AND qryCombos.IsRainbow IS NULL "
        End If

        ' The ORDER BY on this INSERT…SELECT makes the second table's IDENTITY values follow the
        ' requested sort. IndexId then equals the row's position in the sorted list.
        sqlQuery &= " CREATE TABLE #tempTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        sqlQuery &= "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL) "
        sqlQuery &= " INSERT INTO #tempTblProducts "
        sqlQuery &= "SELECT IsCombo, [DateModified], ProductId, RecipeId, [Name], Pack, Stems,"
        sqlQuery &= " Collection, LastDateSold, IsActive, DefaultManufacture, TotalItems,IsRainbow"
        sqlQuery &= " FROM #tempComboProducts "
        ' SortColumn and SortOrder accept only an identifier and ASC/DESC. For example, sortBy
        ' "Stems DESC" fails the pattern and sorts by Name.
        sqlQuery = sqlQuery + " ORDER BY " & SortColumn(sortBy) + " " + SortOrder(sortMode)
        ' Adds a tie-breaker: Name when sorting by another column, and DateModified when the
        ' column resolves to Name.
        If SortColumn(sortBy) <> "Name" Then
            sqlQuery &= ", Name"
        ElseIf sortBy <> "BoxesSold" Then
            sqlQuery = sqlQuery + ", DateModified"
        End If

        ' The table starts empty with IDENTITY(1,1), so MAX(IndexId) equals the row count. Only
        ' the first row of the page carries it, and the page's other rows keep TotalItems NULL.
        sqlQuery &= " UPDATE #tempTblProducts SET "
        sqlQuery &= " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProducts) "
        ' Example: PageNumber 3 with ItemsPerPage 20 stamps IndexId 41.
        sqlQuery = sqlQuery + " WHERE IndexId = " + CStr((PageNumber - 1) * ItemsPerPage + 1)

        sqlQuery &= " SELECT * FROM #tempTblProducts "
        ' For the same example the window is 41..60. PageNumber 0 gives -19..0, which matches no
        ' row because IndexId starts at 1.
        sqlQuery = sqlQuery & " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage)
        ' Both temp tables are dropped at the end of the same batch that created them.
        sqlQuery &= " DROP TABLE #tempComboProducts "
        sqlQuery &= " DROP TABLE #tempTblProducts "
#End Region

        dt = GetDataTable(sqlQuery, 60)
        Return dt
    End Function

    ''' <summary>
    ''' ExecuteScalar reads the first column of the first row, so no matching combo yields Nothing.
    ''' Any exception, including failing to open the connection, yields "".
    ''' </summary>
    Public Function GetComboIntegrationCode(ByVal ComboId As Integer) As String
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand()
        Try
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = "  SELECT IntegrationCode FROM tblCombos WHERE ComboId = " & ComboId.ToString
            GetComboIntegrationCode = cmd.ExecuteScalar()
        Catch
            GetComboIntegrationCode = ""
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetComboIntegrationCode, but for tblRecipes: no row gives Nothing, and an
    ''' exception gives "".
    ''' </summary>
    Public Function GetRecipeIntegrationCode(ByVal RecipeId As Integer) As String
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand()
        Try
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = "  SELECT IntegrationCode FROM tblRecipes WHERE RecipeId = " & RecipeId.ToString
            GetRecipeIntegrationCode = cmd.ExecuteScalar()
        Catch
            GetRecipeIntegrationCode = ""
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs three deletes in one transaction. The order-line link and the combo link to the recipe
    ''' go first, then the recipe row itself. Returns True after commit; any exception rolls back
    ''' all three and returns False.
    ''' </summary>
    Public Function DeleteProductFromProductBox(ByVal OrderLineId As Integer, ByVal RecipeId As Integer, ByVal ComboId As Integer) As Boolean
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand()
        Dim tran As SqlTransaction
        ' Open and BeginTransaction sit outside the Try, so a failure here reaches the caller as
        ' an exception instead of returning False.
        conn.Open()
        tran = conn.BeginTransaction()

        cmd.Connection = conn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = tran
        Try
            cmd.CommandText = "DELETE FROM tblorderLinesProducts WHERE Lineid =" & OrderLineId & " AND RecipeId = " & RecipeId
            cmd.ExecuteNonQuery()

            cmd.CommandText = "DELETE FROM tblComboRecipes WHERE ComboId =" & ComboId & " AND RecipeId = " & RecipeId
            cmd.ExecuteNonQuery()

            cmd.CommandText = "DELETE FROM tblrecipes WHERE RecipeId = " & RecipeId
            cmd.ExecuteNonQuery()

            tran.Commit()
            DeleteProductFromProductBox = True
        Catch ex As Exception
            tran.Rollback()
            DeleteProductFromProductBox = False
        Finally
            conn.Close()
            tran.Dispose()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The return type is undeclared, so the result is an Object. Indexes 0 to 4 are valid and
    ''' anything else throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetProductCategoryCode(Index As Integer)
        Dim categories() As String = {"BQ", "BR", "AR", "CB", "BK"}

        Return categories(Index)
    End Function

    ''' <summary>
    ''' Uses the same order as GetProductCategoryCode, so one index gives a matching pair; for
    ''' example, 2 gives "AR" and "Arrangement".
    ''' </summary>
    Public Function GetProductCategoryName(Index As Integer)
        Dim categories() As String = {"Mixed Bouquet", "Rose Bouquet", "Arrangement", "Consumer Bunch", "Bulk"}

        Return categories(Index)
    End Function

    ''' <summary>
    ''' Returns one product's detail columns from qryCombos for a company and recipe. The constant
    ''' -1 columns keep the shape of the listing queries. The GROUP BY over every non-constant
    ''' column collapses identical rows into one.
    ''' </summary>
    Public Function GetNewModelRecipeForViewProduct(ByVal CompanyId As Integer, ByVal RecipeId As Integer) As DataTable
        Dim sqlQuery As String
        sqlQuery = " SELECT 1 AS IsCombo, qryCombos.DateModified AS DateModified, qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        sqlQuery &= " qryCombos.Name AS Name, qryCombos.IntegrationCode AS IntegrationCode, ISNULL(qryCombos.Pack, 0) AS Pack, -1 AS Stems, qryCombos.Collection AS Collection,"
        sqlQuery &= " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId, qryCombos.ModifiedBy,"
        sqlQuery &= " qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season,"
        sqlQuery &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight,"
        sqlQuery &= " qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought"
        sqlQuery &= " FROM qryCombos "
        sqlQuery = sqlQuery & " WHERE(qryCombos.CompanyId = " & CompanyId.ToString() & ") "
        sqlQuery = sqlQuery & " AND qryCombos.RecipeId = " & RecipeId.ToString()
        sqlQuery &= " GROUP BY qryCombos.DateModified, qryCombos.ProductId, qryCombos.RecipeId, qryCombos.Name, qryCombos.IntegrationCode, qryCombos.Pack, qryCombos.Collection, qryCombos.ModifiedBy, qryCombos.CollectionId, qryCombos.SeasonId, qryCombos.Season, "
        sqlQuery &= " qryCombos.BoxCode, qryCombos.BoxLength, qryCombos.BoxWidth, qryCombos.BoxHeight, qryCombos.Specifications, qryCombos.LastDateSold, qryCombos.LastDateBought"
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Lists combos straight from tblCombos, with ComboId exposed as the RecipeId column. It has
    ''' the same flower, hardgood, stems, name, active and rainbow filters as
    ''' GetActiveComboProducts, but no collection or season filter. A single temp table is enough
    ''' because the insert itself is ordered.
    ''' </summary>
    Public Function GetNewModelProducts(ByVal CompanyId As Integer, ByVal ProductId As Nullable(Of ProductTypes), ByVal Name As String, ByVal Stems As Integer, ByVal dtFlowers As DataTable, ByVal dtHardgoods As DataTable, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal IsActive As Nullable(Of Boolean), ByVal sortBy As String, ByVal sortMode As String, Optional IsRainbow As Boolean = False) As DataTable
        Dim sqlQuery As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dtFlowerRecipes As New DataTable
        Dim dtHardgoodRecipes As New DataTable
        Dim dbManagerFlowers As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnectionString)
        Dim dbManagerHardgoods As New JalriNo.Hardgoods.DataAccess.DBManagerHardgoods(ConnectionString)
        Dim strFlowerRecipes, strHardgoodRecipes, strCombos As String

        strFlowerRecipes = ""
        strHardgoodRecipes = ""
        strCombos = ""

        If (Not dtFlowers Is Nothing) AndAlso dtFlowers.Rows.Count > 0 Then
            ' Recipe lookup goes through the flowers data manager with Nothing as its second
            ' argument. Stems is not passed here and is only applied on qryComboRecipes below.
            dtFlowerRecipes = dbManagerFlowers.FindFlowerRecipes(dtFlowers, Nothing)
            For Each dr In dtFlowerRecipes.Rows
                strFlowerRecipes = strFlowerRecipes & dr("FlowerRecipeId") & ","
            Next
            If strFlowerRecipes <> "" Then
                strFlowerRecipes = Left(strFlowerRecipes, strFlowerRecipes.Length - 1)
            Else
                strFlowerRecipes = "-1"
            End If
        End If
        If (Not dtHardgoods Is Nothing) AndAlso dtHardgoods.Rows.Count > 0 Then
            dtHardgoodRecipes = dbManagerHardgoods.FindHardgoodRecipes(dtHardgoods, Nothing)
            For Each dr In dtHardgoodRecipes.Rows
                strHardgoodRecipes = strHardgoodRecipes & dr("HardgoodRecipeId") & ","
            Next
            If strHardgoodRecipes <> "" Then
                strHardgoodRecipes = Left(strHardgoodRecipes, strHardgoodRecipes.Length - 1)
            Else
                strHardgoodRecipes = "-1"
            End If
        End If
        ' Builds the combo-id list with the same rules as GetActiveComboProducts: empty means no
        ' filter and "-1" means no match.
        If strFlowerRecipes <> "" Or strHardgoodRecipes <> "" Then
            If strFlowerRecipes <> "" And strHardgoodRecipes <> "" Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sqlQuery = sqlQuery & " WHERE FlowerRecipeId IN (" & strFlowerRecipes & ")"
                sqlQuery = sqlQuery & " AND HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
            ElseIf strFlowerRecipes <> "" Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE FlowerRecipeId IN (" & strFlowerRecipes & ")"
            ElseIf strHardgoodRecipes <> "" Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE HardgoodRecipeId IN (" & strHardgoodRecipes & ")"
            End If
            If Stems > 0 Then sqlQuery = sqlQuery & " AND Stems = " & Stems.ToString
            dt = GetDataTable(sqlQuery)
            For Each dr In dt.Rows
                strCombos = strCombos & dr("ComboId") & ","
            Next
            If strCombos <> "" Then
                strCombos = Left(strCombos, strCombos.Length - 1)
            Else
                strCombos = "-1"
            End If
        Else
            If Stems > 0 Then
                sqlQuery = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sqlQuery = sqlQuery & " WHERE Stems = " & Stems.ToString
                dt = GetDataTable(sqlQuery)
                For Each dr In dt.Rows
                    strCombos = strCombos & dr("ComboId") & ","
                Next
                If strCombos <> "" Then
                    strCombos = Left(strCombos, strCombos.Length - 1)
                Else
                    strCombos = "-1"
                End If
            End If
        End If
#Region "Query"
        ' The ORDER BY at the end of this INSERT…SELECT sets the IDENTITY order, so IndexId is the
        ' sorted position without a second copy.
        sqlQuery = " CREATE TABLE #tempComboProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        sqlQuery &= "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL, IntegrationCode varchar(15), CreatedBy varchar(50), ModifiedBy varchar(50),UserId int) "
        sqlQuery &= " INSERT INTO #tempComboProducts " _
                 & " SELECT 1 AS IsCombo, tblCombos.DateModified AS [DateModified], tblCombos.ProductId AS ProductId, tblCombos.ComboId AS RecipeId, tblCombos.Name AS [Name],  " _
                 & " ISNULL(tblCombos.BunchesPerBox, 0) AS Pack, tblCombos.StemsPerBox AS Stems, NULL AS [Collection], tblCombos.LastDateSold, tblCombos.IsActive, " _
                 & " tblCombos.DefaultManufacture, NULL AS TotalItems,tblCombos.IsRainbow, tblCombos.IntegrationCode, tblCombos.CreatedBy, tblCombos.ModifiedBy, tblCombos.UserId " _
                 & " FROM tblCombos " _
                 & " WHERE  tblCombos.LifeCycle = 0  "


        ' The columns can be unqualified because tblCombos is the only table in the FROM clause.
        If ProductId.HasValue Then sqlQuery = sqlQuery & " AND ProductId = " & CInt(ProductId.Value).ToString
        If Name <> "" Then sqlQuery = sqlQuery & " AND Name LIKE '%" & Name.Replace("'", "''") & "%'"
        If strCombos <> "" Then sqlQuery = sqlQuery & " AND ComboId IN (" & strCombos & ")"
        If IsActive.HasValue Then sqlQuery = sqlQuery & " AND IsActive = " & Math.Abs(CInt(IsActive.Value)).ToString
        If IsRainbow Then
            sqlQuery = sqlQuery + " AND tblCombos.IsRainbow = " + FormatSQLString(IsRainbow)
        Else
            sqlQuery &= " AND tblCombos.IsRainbow IS NULL "
        End If
        ' These defaults match what SortColumn and SortOrder already return for an empty string:
        ' Name, ASC.
        If sortBy = "" Then
            sortBy = "Name"
        End If
        If sortMode = "" Then
            sortMode = "ASC"
        End If

        ' The output column is named RecipeId, but ORDER BY here works on tblCombos, whose column
        ' is ComboId. Replace maps it, including inside brackets, as in "[RecipeId]".
        sqlQuery = sqlQuery + " ORDER BY " & SortColumn(sortBy.Replace("RecipeId", "ComboId")) + " " + SortOrder(sortMode)

        ' Same total-count stamp as in GetActiveComboProducts: the page's first row receives the
        ' row count.
        sqlQuery &= " UPDATE #tempComboProducts SET "
        sqlQuery &= " TotalItems = (SELECT MAX(IndexId) FROM #tempComboProducts) "
        sqlQuery = sqlQuery & " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)

        sqlQuery &= " SELECT * FROM #tempComboProducts "
        ' Example: page 2 of 10 returns IndexId 11..20.
        sqlQuery = sqlQuery & " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage)
        sqlQuery &= " DROP TABLE #tempComboProducts "
#End Region

        dt = GetDataTable(sqlQuery, 60)
        Return dt
    End Function

    ''' <summary>
    ''' Sums stems per flower attribute for each product box id given. An empty list becomes "-1",
    ''' so the IN clause stays valid. UnitsPerProduct is grouped but not selected, so one flower
    ''' with two UnitsPerProduct values comes back as two rows.
    ''' </summary>
    Public Function GetRecipeFlowersByNewProductModel(ByVal RecipeIds As List(Of Integer)) As DataTable
        Dim sqlQuery As String
        Dim strRecipeIds As String = ""
        For Each strRecipeId As Integer In RecipeIds
            strRecipeIds = strRecipeIds + strRecipeId.ToString + ","
        Next
        If strRecipeIds.Length > 0 Then strRecipeIds = strRecipeIds.Substring(0, strRecipeIds.Length - 1) Else strRecipeIds = "-1"
        sqlQuery = " SELECT ProductBoxId,ProductId,TypeId,ColorId,"
        sqlQuery += " GradeId,VarietyId,FlowerType AS Flower,FlowerGrade AS Grade,FlowerVariety AS Variety,"
        sqlQuery += " FlowerColor AS Color, SUM(Stems) AS Stems FROM qryProductBoxesExplosion"
        sqlQuery += " WHERE ProductBoxId IN(" & strRecipeIds & ") "
        sqlQuery += " GROUP BY ProductBoxId,ProductId,UnitsPerProduct,TypeId,ColorId,"
        sqlQuery += " GradeId,VarietyId,FlowerType,FlowerGrade,FlowerVariety,FlowerColor"
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Sets UserId on every combo with LifeCycle = 0 in one transaction. A null or empty UserId
    ''' writes DBNull and clears the field. On error the transaction is rolled back if one was
    ''' started, and the exception is rethrown.
    ''' </summary>
    Public Sub UpdateCatalogProductPermission(ByVal UserId As String)
        Dim conn As New SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlCommand()
        Dim tran As SqlTransaction
        Dim sentence As String

        Try
            conn.Open()
            tran = conn.BeginTransaction()

            cmd.Connection = conn
            cmd.Transaction = tran
            cmd.CommandType = CommandType.Text

            ' The value goes in as a parameter, so UserId is not concatenated into the SQL text.
            sentence = "UPDATE tblCombos SET UserId = @UserId WHERE LifeCycle=0"
            If String.IsNullOrEmpty(UserId) Then
                cmd.Parameters.AddWithValue("@UserId", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("@UserId", UserId)
            End If
            cmd.CommandText = sentence
            cmd.ExecuteNonQuery()

            tran.Commit()
        Catch
            If tran IsNot Nothing Then tran.Rollback()
            Throw
        Finally
            conn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Gathers user ids tied to customer products, both through customer groups and through
    ''' customers. The LEFT JOIN can leave UserCustomers NULL, so each column is checked for DBNull.
    ''' Distinct removes repeats across both columns; for example, rows (5,9) and (5,NULL) give
    ''' [5,9].
    ''' </summary>
    Public Function GetPermissionByCustomersGroups() As List(Of Integer)
        Dim UserCustomers As New List(Of Integer)
        Dim dt As Object

        Dim sqlQuery As String

        sqlQuery = "  SELECT DISTINCT  "
        sqlQuery = sqlQuery & " tblCustomerGroupsUsers.UserId As UserCustomerGroups"
        sqlQuery = sqlQuery & " ,[tblCustomersAndUsers].UserId AS UserCustomers"
        sqlQuery = sqlQuery & " FROM tblCustomersProducts"
        sqlQuery = sqlQuery & " INNER JOIN [tblCustomerGroupsUsers] ON tblCustomersProducts.CustomerGroupId = tblCustomerGroupsUsers.CustomerGroupId"
        sqlQuery = sqlQuery & " LEFT JOIN [tblCustomersAndUsers] On tblCustomersProducts.CustomerId = tblCustomersAndUsers.CustomerId "

        dt = GetDataTable(sqlQuery)

        For Each row As DataRow In dt.Rows
            If Not row("UserCustomerGroups") Is DBNull.Value Then
                UserCustomers.Add(System.Convert.ToInt32(row("UserCustomerGroups")))
            End If
            If Not row("UserCustomers") Is DBNull.Value Then
                UserCustomers.Add(System.Convert.ToInt32(row("UserCustomers")))
            End If
        Next

        Return UserCustomers.Distinct().ToList()


    End Function

    ''' <summary>
    ''' TOP 1 returns at most one row, or an empty table when no customer product has this combo.
    ''' </summary>
    Public Function GetCustomerProduct(ComboId As Integer) As DataTable
        Dim sqlQuery As String
        sqlQuery = "Select TOP 1 * FROM tblCustomersProducts WHERE ComboId = " & ComboId.ToString
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Returns the Name and Comments of one order line, or an empty table for an unknown id.
    ''' </summary>
    Public Function GetProductLine(ByVal LineId As Integer) As DataTable
        Dim sqlQuery As String
        sqlQuery = "Select Name,Comments FROM tblorderlines WHERE lineid = " & LineId.ToString

        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Lists each creator name once, sorted. NULL is left out too, because NULL &lt;&gt; '' is not
    ''' true in SQL.
    ''' </summary>
    Public Function GetUsersByCreatedProducts() As DataTable
        Dim sqlQuery As String

        sqlQuery = " SELECT CreatedBy FROM tblCombos "
        sqlQuery = sqlQuery & " WHERE CreatedBy <> '' GROUP BY CreatedBy ORDER BY CreatedBy ASC "
        Return GetDataTable(sqlQuery)
    End Function


    Public Function GetDefaultManufactureOptions(ByVal ComboPropertyName As String) As DataTable
        ' Property options are found by the property's name, with apostrophes doubled, and ordered
        ' by option id.
        Dim sqlQuery As String = "SELECT CPO.* FROM tblComboPropertyOptions AS CPO INNER JOIN tblComboProperties AS CP ON (CP.ComboPropertyId=CPO.ComboPropertyId) WHERE CP.Name='" & Replace(ComboPropertyName, "'", "''") & "' Order BY CPO.ComboPropertyOptionId ASC"
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Same as GetUsersByCreatedProducts, using ModifiedBy.
    ''' </summary>
    Public Function GetUsersByModifiedProducts() As DataTable
        Dim sqlQuery As String

        sqlQuery = " SELECT ModifiedBy from tblCombos "
        sqlQuery = sqlQuery & " WHERE ModifiedBy <> '' GROUP BY ModifiedBy ORDER BY ModifiedBy ASC "
        Return GetDataTable(sqlQuery)
    End Function

    ''' <summary>
    ''' Accepts a bare identifier or a bracketed name, optionally qualified once with a dot, such as
    ''' "qryCombos.Name" or "[Date Modified]". Nothing, an empty string, commas or a trailing
    ''' direction such as "Name DESC" fall back to "Name". Accepted input is trimmed.
    ''' </summary>
    Private Shared Function SortColumn(ByVal column As String) As String
        If column IsNot Nothing AndAlso Regex.IsMatch(column.Trim(), "^(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)(\.(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))?$") Then
            Return column.Trim()
        End If
        Return "Name"
    End Function

    ''' <summary>
    ''' Only "DESC", ignoring case and surrounding spaces, gives DESC. Anything else, including
    ''' Nothing, gives ASC.
    ''' </summary>
    Private Shared Function SortOrder(ByVal mode As String) As String
        If mode IsNot Nothing AndAlso mode.Trim().Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

    ''' <summary>
    ''' Keeps only the comma-separated parts that parse as integers and rewrites them in normal
    ''' form; for example, "3, 05,x" becomes "3,5". Nothing or no valid part returns "-1".
    ''' </summary>
    Private Shared Function ToIntegerList(ByVal values As String) As String
        Dim ids As New List(Of String)
        If values IsNot Nothing Then
            For Each part As String In values.Split(","c)
                Dim id As Integer
                If Integer.TryParse(part.Trim(), id) Then ids.Add(id.ToString())
            Next
        End If
        If ids.Count = 0 Then Return "-1"
        Return String.Join(",", ids)
    End Function
#End Region
#End Region
End Class
