' Builds a paged list of combo products and offers a few small lookups against the same database.
' The report first turns flower and hardgoods filter tables into recipe ids, then into combo ids.
' It then builds one SQL batch that fills a temp table in sort order, marks the total row count
' and returns only the requested page. The other methods read property options, the active product
' model setting, a combo row and combo properties. All of them use the connection string and data
' helpers inherited from DataManagerCommon.
Option Strict Off
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.GS1.Controller
Imports JalriNo.Inventory.BusinessEntities
Imports GalviNor.Core
Imports System.Text.RegularExpressions
Imports JalriNo.Products.BusinessEntities

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

    Public Structure Bulk
        Dim TypeId As Integer
        Dim Flower As String
        Dim GradeId As Integer
        Dim Grade As String
        Dim ColorId As Integer
        Dim Color As String
        Dim VarietyId As Integer
        Dim Variety As String
    End Structure

    Public Enum ProductTypes
        Bouquet
        RoseBouquet
        Arrangement
        Consumer
        Bulk
    End Enum

    ''' <summary>
    ''' Both bounds are typed Object, so either end can hold any value, including Nothing.
    ''' </summary>
    Public Structure Range
        Dim Max As Object
        Dim Min As Object
    End Structure

    Public Structure Product
        Dim RecipeId As Integer
        Dim ProductType As String
    End Structure

    Public Structure ProductType
        Dim Id As Integer
        Dim VarianceTime As Integer
    End Structure

    Public Enum BoxType
        Importer
        SuperMarket
    End Enum

    ''' <summary>
    ''' All is pinned to -1 so it stays apart from the real categories, which take 0, 1 and 2 in
    ''' declared order.
    ''' </summary>
    Public Enum ProductCategory
        All = -1
        [Single]
        Combo
        Kit
    End Enum

    Public Structure OrderLineSpecification
        ''' <summary>
        ''' Every field is declared as Object on this one line, so each can hold a value of any type
        ''' or Nothing.
        ''' </summary>
        Dim Name, UPC, PullDate, RetailPrice, Slot, UPCName, UPCBox, PullDateBox, RetailPriceBox As Object
    End Structure

    Public Enum ProductLifeCycle
        Design
        Sale
    End Enum

    Public Structure DBObject
        Public Id As Integer
        Public Name As String
    End Structure

    ''' <summary>
    ''' TypeOfDate -1 skips the date filter, 0 filters on creation date and any other value on
    ''' modified date. CreatedBy and ModifiedBy of "-1" skip their filters. ComboPropertyId 0 or
    ''' DefaultManufacture "-1" skips the property filter. PageNumber is 1-based.
    ''' </summary>
    Public Function GetReportNewModelProducts(ByVal CompanyId As Integer, ByVal ProductId As ProductTypes?, ByVal Name As String, ByVal Stems As Integer, ByVal dtFlowers As DataTable, ByVal dtHardgoods As DataTable, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal IsActive As Boolean?, ByVal sortBy As String, ByVal sortMode As String, ByVal TypeOfDate As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal CreatedBy As String, ByVal ModifiedBy As String, Optional ByVal IsRainbow As Boolean = False, Optional ByVal ComboPropertyId As Integer = 0, Optional ByVal DefaultManufacture As String = "-1") As DataTable
        Dim sql As String
        Dim dtCombos, dtFlowerRecipes, dtHardgoodRecipes As DataTable
        Dim r As DataRow
        Dim ComboIds As String
        Dim FlowerRecipeIds, HardgoodRecipeIds As String
        Dim DBMFlowers As DBManagerFlowers = New DBManagerFlowers(ConnectionString)
        Dim DBMHardgoods As DBManagerHardgoods = New DBManagerHardgoods(ConnectionString)
        dtFlowerRecipes = New DataTable
        dtHardgoodRecipes = New DataTable

        FlowerRecipeIds = ""
        HardgoodRecipeIds = ""
        ComboIds = ""
        ' An empty or missing flower table leaves FlowerRecipeIds as "", meaning no flower filter.
        ' If the lookup finds no recipes, the list becomes "-1", so the filter still applies
        ' instead of being dropped.
        If ((dtFlowers IsNot Nothing) AndAlso (dtFlowers.Rows.Count > 0)) Then
            dtFlowerRecipes = DBMFlowers.FindFlowerRecipes(dtFlowers, Nothing)
            For Each r In dtFlowerRecipes.Rows
                FlowerRecipeIds = FlowerRecipeIds & CStr(r("FlowerRecipeId")) & ","
            Next
            If (FlowerRecipeIds <> "") Then
                FlowerRecipeIds = Left(FlowerRecipeIds, FlowerRecipeIds.Length - 1)
            Else
                FlowerRecipeIds = "-1"
            End If
        End If

        If ((dtHardgoods IsNot Nothing) AndAlso (dtHardgoods.Rows.Count > 0)) Then
            dtHardgoodRecipes = DBMHardgoods.FindHardgoodRecipes(dtHardgoods, Nothing)
            For Each r In dtHardgoodRecipes.Rows
                HardgoodRecipeIds = HardgoodRecipeIds & CStr(r("HardgoodRecipeId")) & ","
            Next
            If (HardgoodRecipeIds <> "") Then
                HardgoodRecipeIds = Left(HardgoodRecipeIds, HardgoodRecipeIds.Length - 1)
            Else
                HardgoodRecipeIds = "-1"
            End If
        End If

        ' When both lists are set, a combo must match on both. For example, flower recipes 4 and 9
        ' give "4,9", and that list is combined with the hardgoods list.
        If ((FlowerRecipeIds <> "") Or (HardgoodRecipeIds <> "")) Then
            If ((FlowerRecipeIds <> "") And (HardgoodRecipeIds <> "")) Then
                sql = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                sql = sql & " WHERE FlowerRecipeId IN (" & FlowerRecipeIds & ")"
                sql = sql & " AND HardgoodRecipeId IN (" & HardgoodRecipeIds & ")"
            ElseIf FlowerRecipeIds <> "" Then
                sql = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE FlowerRecipeId IN (" & FlowerRecipeIds & ")"
            ElseIf HardgoodRecipeIds <> "" Then
                sql = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE HardgoodRecipeId IN (" & HardgoodRecipeIds & ")"
            End If
            ' Appending with AND works because each branch above already opened a WHERE clause.
            If Stems > 0 Then
                sql = sql & " AND Stems = " & Stems.ToString
            End If
            dtCombos = Me.GetDataTable(sql)
            For Each r In dtCombos.Rows
                ComboIds = ComboIds & CStr(r("ComboId")) & ","
            Next
            If (ComboIds <> "") Then
                ComboIds = Left(ComboIds, ComboIds.Length - 1)
            Else
                ComboIds = "-1"
            End If
        ElseIf (Stems > 0) Then
            sql = "SELECT DISTINCT ComboId FROM qryComboRecipes"
            sql = sql & " WHERE Stems = " & Stems.ToString
            dtCombos = Me.GetDataTable(sql)
            For Each r In dtCombos.Rows
                ComboIds = ComboIds & CStr(r("ComboId")) & ","
            Next
            If (ComboIds <> "") Then
                ComboIds = Left(ComboIds, ComboIds.Length - 1)
            Else
                ComboIds = "-1"
            End If
        End If

        ' Note - "Collection" column is just a placeholder
        ' Note - "TotalItems" contains an actual number of total items and will populated using an update command
        sql = " CREATE TABLE #tempComboProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified datetime, ProductId int , RecipeId int, Name varchar(50), "
        ' IndexId is an identity column, so rows are numbered in insert order. The ORDER BY below
        ' fixes that order, and paging then works on these numbers.
        sql += "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, IsActive bit, DefaultManufacture int, TotalItems int NULL,IsRainbow bit NULL, IntegrationCode varchar(15), CreatedBy varchar(50), ModifiedBy varchar(50),UserId int, LifeCycle int, Identifier VARCHAR(MAX), BoxCode char(4), CompanyCode char(5)) "
        ' The company code comes from the first row of tblCompanies and is copied onto every row.
        sql += " DECLARE @CompanyCode CHAR(5) =( SELECT TOP 1 CODE FROM tblCompanies) "
        sql += " INSERT INTO #tempComboProducts " &
            " SELECT 1 AS IsCombo, tblCombos.DateModified AS [DateModified], tblCombos.ProductId AS ProductId, tblCombos.ComboId AS RecipeId, tblCombos.Name AS [Name], " &
            "  ISNULL(tblCombos.BunchesPerBox, 0) AS Pack, tblCombos.StemsPerBox AS Stems, NULL AS [Collection], tblCombos.LastDateSold, tblCombos.IsActive, " &
            " tblCombos.DefaultManufacture, NULL AS TotalItems,tblCombos.IsRainbow, tblCombos.IntegrationCode, tblCombos.CreatedBy, tblCombos.ModifiedBy, tblCombos.UserId, tblCombos.LifeCycle, tblCombos.Identifier, tblCombos.BoxCode, @CompanyCode as CompanyCode " &
            " FROM tblCombos  "

        ' The property values join is added under the same condition as the CPV filter further
        ' down, so CPV is defined whenever it is referenced.
        If (ComboPropertyId <> 0 And DefaultManufacture <> "-1") Then
            sql += " LEFT JOIN tblComboPropertyValues AS CPV ON (CPV.ComboPropertyId=" & ComboPropertyId & " And CPV.ComboId=tblCombos.ComboId) "
        End If
        sql += " WHERE  tblCombos.LifeCycle = 0  "
        If ProductId IsNot Nothing Then
            sql = sql & " And ProductId = " & CInt(ProductId.Value).ToString
        End If

        If Name <> "" Then
            sql = sql & " And Name Like '%" & Replace(Name, "'", "''") & "%'"
        End If

        ' ComboIds is "" only when no recipe or stem filter was given. "-1" means filters ran and
        ' found no combos.
        If ComboIds <> "" Then sql = sql & " AND tblCombos.ComboId IN (" & ComboIds & ")"

        If IsActive IsNot Nothing Then
            ' CInt(True) is -1 in VB, so Math.Abs turns it into 1, while False stays 0.
            sql = sql & " AND IsActive = " & Math.Abs(CInt(IsActive.Value)).ToString
        End If

        ' When IsRainbow is False, only rows whose IsRainbow is NULL are listed, so rows storing 0
        ' are left out as well.
        If IsRainbow Then
            sql = sql & " AND tblCombos.IsRainbow = " & FormatSQLString(IsRainbow)
        Else
            sql += " AND tblCombos.IsRainbow IS NULL "
        End If

        ' DateFrom and DateTo are inserted as quoted strings, and the cast to Date makes the range
        ' inclusive of whole days.
        If TypeOfDate <> -1 Then
            If TypeOfDate = 0 Then
                'Search by created date
                sql = sql & " AND CAST(DateCreated AS Date) BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "' "
            Else
                'Search by modified date
                sql = sql & " AND CAST(DateModified AS Date) BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "' "
            End If
        End If

        If CreatedBy <> "-1" Then
            sql = sql & " AND tblCombos.CreatedBy Like ('%" & Replace(CreatedBy, "'", "''") & "%') "
        End If

        If ModifiedBy <> "-1" Then
            sql = sql & " AND tblCombos.ModifiedBy Like ('%" & Replace(ModifiedBy, "'", "''") & "%') "
        End If

        If ComboPropertyId <> 0 And DefaultManufacture <> "-1" Then
            ' A value of "0" also accepts combos with no property value row, which the LEFT JOIN
            ' yields as NULL. A non-numeric value makes CDbl throw.
            If CDbl(DefaultManufacture) = 0 Then
                sql = sql & " AND (CPV.Value=" & DefaultManufacture & " OR CPV.Value IS NULL)"
            Else
                sql = sql & " AND CPV.Value=" & DefaultManufacture
            End If
        End If

        If sortBy = "" Then sortBy = "Name"
        ' Sort text is limited to word characters, dots, brackets and commas; anything else falls
        ' back to Name.
        If Not Regex.IsMatch(sortBy, "^[\w\.\[\],]+$") Then sortBy = "Name"

        If (sortMode = "") Then sortMode = "ASC"
        If UCase(sortMode) <> "ASC" AndAlso UCase(sortMode) <> "DESC" Then sortMode = "ASC"

        ' RecipeId exists only in the temp table, so it is mapped to the source column
        ' tblCombos.ComboId for the insert's ORDER BY.
        sql = sql & " ORDER BY " & sortBy.Replace("RecipeId", "tblCombos.ComboId") & " " & sortMode

        ' Update total items
        sql += " UPDATE #tempComboProducts SET "
        ' MAX(IndexId) equals the number of inserted rows. Only the first row of the requested
        ' page carries it; for page 3 of 20 items, that is row 41.
        sql += " TotalItems = (SELECT MAX(IndexId) FROM #tempComboProducts) "
        sql = sql & " WHERE IndexId = " & CStr(((PageNumber - 1) * ItemsPerPage) + 1)

        ' Display viewable content
        sql += " SELECT * FROM #tempComboProducts "

        ' For page 3 with 20 items per page, this returns IndexId 41 through 60.
        sql = sql &
        " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage) + 1 &
        " And IndexId <= " & (((PageNumber - 1) * ItemsPerPage) + ItemsPerPage)
        sql += " DROP TABLE #tempComboProducts "
        ' The temp table is created, filled, read and dropped in this one call, so it exists only
        ' for the duration of this batch.
        GetReportNewModelProducts = Me.GetDataTable(sql, 60)

    End Function

    Public Function GetPropertyOptions() As DataTable
        Dim sql As String

        ' Options come back ordered by their id.
        sql = "SELECT * FROM tblComboPropertyOptions Order BY ComboPropertyOptionId ASC"

        GetPropertyOptions = Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Reads the settings row with Id 0. A stored 0 maps to Recipe and any other number to
    ''' Products.
    ''' </summary>
    Public Function GetActiveProductModel() As ActiveProductModel
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim retVal As Integer

        conn = New SqlConnection(Me.ConnectionString)
        cmd = New SqlCommand

        ' The connection is opened before the Try, and the Finally block closes it whether or not
        ' the query succeeds.
        conn.Open()
        cmd.Connection = conn

        Try

            cmd.CommandText = " SELECT ActiveProductModel FROM [dbo].[Settings.Products] WHERE Id = 0 "
            ' If no row exists, ExecuteScalar returns Nothing, which CInt turns into 0, giving
            ' Recipe.
            retVal = CInt(cmd.ExecuteScalar())

        Catch e As Exception
            ' Rethrows to the caller after the Finally block has closed the connection.
            Throw e
        Finally
            conn.Close()
            cmd.Dispose()
        End Try

        If retVal = 0 Then
            Return ActiveProductModel.Recipe
        Else
            Return ActiveProductModel.Products
        End If
    End Function

    ''' <summary>
    ''' Returns the tblCombos rows whose ComboId matches; the table is empty when there is no match.
    ''' </summary>
    Public Function GetParentCombo(ByVal ComboId As Integer) As DataTable
        Dim sql As String

        sql = " SELECT * from tblCombos "
        sql = sql & " WHERE ComboId = " & ComboId.ToString

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' The whole ComboIds string is passed as one parameter, and whatever result sets the procedure
    ''' returns come back as a DataSet.
    ''' </summary>
    Public Function GetComboProperties(ByVal ComboIds As String) As DataSet
        Dim storedProcedure As String = "[GetComboProperties]"

        'parameters
        Dim parameters() As SqlParameter = {
            New SqlParameter("@ComboIds", ComboIds)
        }

        'execute
        Return GetDataSetInStoredProcedure(storedProcedure, parameters)
    End Function

End Class
