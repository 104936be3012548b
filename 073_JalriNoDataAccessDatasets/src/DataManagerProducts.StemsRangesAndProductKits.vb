' Reads and writes per-box stem ranges for flower types and product types, and builds the SQL
' behind the recipe, combo, kit, all-products and shipped-flower listings. The stem range methods
' open their own SqlConnection from the inherited ConnectionString. Most listing methods instead
' concatenate a query and pass it to the inherited GetDataTable. Caller-supplied id lists, column
' names and sort modes go through ValidateIdList, ValidateColumnList and ValidateSortMode before
' they are pasted into SQL, so those checks must stay ahead of any concatenation. Kit listings
' page their results on the server through a temporary table whose identity column numbers the
' sorted rows.
#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities

#End Region

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

#Region "Recipe Box Stems Range"

#Region "Get Stems Range"
    ''' <summary>
    ''' Returns the minimum and maximum stems stored for one box code and flower type; the box code
    ''' is sent trimmed as a parameter, and the integer type id is appended as text.
    ''' </summary>
    Public Function GetStemsRangeByFlowerBox(BoxCode As String, FlowerTypeId As Integer) As Range
        Dim sqlConnection As New SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlCommand
        Dim sqlDataReader As SqlDataReader
        Dim sql As String
        Dim stemsRange As New Range

        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection

            sql = "SELECT MaxStems, MinStems FROM tblFlowerBoxesAndStemsRanges"
            sql &= " WHERE BoxCode=@BoxCode"
            sql &= " AND FlowerTypeId=" & FlowerTypeId.ToString

            sqlCommand.CommandText = sql
            sqlCommand.Parameters.AddWithValue("@BoxCode", BoxCode.Trim)

            sqlDataReader = sqlCommand.ExecuteReader()
            ' If several rows match, each pass overwrites the range, so the last row read wins; if
            ' none match, the freshly constructed Range is returned unchanged.
            While sqlDataReader.Read
                Try
                    ' A NULL column makes CInt throw on DBNull, so the inner Try maps a NULL
                    ' MinStems to Nothing instead of failing the whole read; MaxStems below is
                    ' handled the same way.
                    stemsRange.Min = CInt(sqlDataReader.Item("MinStems"))
                Catch ex As Exception
                    stemsRange.Min = Nothing
                End Try
                Try
                    stemsRange.Max = CInt(sqlDataReader.Item("MaxStems"))
                Catch ex As Exception
                    stemsRange.Max = Nothing
                End Try

            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is only closed when it exists and is still open, and the connection is
            ' closed and disposed whether the query succeeded or the exception was rethrown.
            If sqlDataReader IsNot Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
        Return stemsRange
    End Function
#End Region

#Region "Insert Stems Range"
    ''' <summary>
    ''' Replaces the stem range for a box code and product type by deleting any existing row and
    ''' inserting a new one in a single transaction; it returns True on commit and False after
    ''' rolling back on any error, without rethrowing.
    ''' </summary>
    Public Function InsertStemsRangeByProductBox(BoxCode As String, ProductTypeId As Integer, StemsRange As Range) As Boolean
        Dim sqlConnection As New SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlCommand
        Dim sqlTransaction As SqlTransaction
        Dim sql As String

        Try
            sqlConnection.Open()

            sqlTransaction = sqlConnection.BeginTransaction()

            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.[Text]
            sqlCommand.Transaction = sqlTransaction
            ' The @BoxCode parameter is added once and reused, because the same command object
            ' runs both the DELETE and the INSERT.
            sqlCommand.Parameters.AddWithValue("@BoxCode", BoxCode.Trim)

            sql = "DELETE FROM tblProductBoxesAndStemsRanges "
            sql &= " WHERE BoxCode = @BoxCode"
            sql &= " AND ProductTypeId = " & ProductTypeId.ToString

            sqlCommand.CommandText = sql
            sqlCommand.ExecuteNonQuery()

            ' A new row is inserted when either bound differs from Nothing; when both equal
            ' Nothing, the delete alone clears the range.
            If Not StemsRange.Min = Nothing Or Not StemsRange.Max = Nothing Then
                sql = "INSERT INTO tblProductBoxesAndStemsRanges (BoxCode, ProductTypeId, MinStems, MaxStems) VALUES "
                sql &= "(@BoxCode"
                sql &= "," & ProductTypeId.ToString & "," & FormatToSQL(StemsRange.Min)
                sql &= "," & FormatToSQL(StemsRange.Max) & ")"

                sqlCommand.CommandText = sql

                sqlCommand.ExecuteNonQuery()
            End If

            ' Committing only after both statements succeed means a failed insert also undoes the
            ' delete, so the old range is never lost on its own.
            sqlTransaction.Commit()

            Return True
        Catch
            ' sqlTransaction is still unassigned if Open or BeginTransaction failed, hence the
            ' check before Rollback and before Dispose in Finally.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Return False
        Finally
            sqlConnection.Close()
            If sqlTransaction IsNot Nothing Then sqlTransaction.Dispose()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Flower-type counterpart of InsertStemsRangeByProductBox, working against
    ''' tblFlowerBoxesAndStemsRanges keyed by BoxCode and FlowerTypeId, with the same True/False
    ''' result and rollback behaviour.
    ''' </summary>
    Public Function InsertStemsRangeByFlowerBox(BoxCode As String, FlowerTypeId As Integer, StemsRange As Range) As Boolean
        Dim sqlConnection As New SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlCommand
        Dim sqlTransaction As SqlTransaction
        Dim sql As String
        Try
            sqlConnection.Open()

            sqlTransaction = sqlConnection.BeginTransaction()
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.[Text]
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.Parameters.AddWithValue("@BoxCode", BoxCode.Trim)

            ' The delete runs first so that at most one range row per box code and flower type
            ' exists after a successful call.
            sql = "DELETE FROM tblFlowerBoxesAndStemsRanges "
            sql &= " WHERE BoxCode = @BoxCode"
            sql &= " AND FlowerTypeId = " & FlowerTypeId.ToString

            sqlCommand.CommandText = sql
            sqlCommand.ExecuteNonQuery()
            If Not StemsRange.Min = Nothing Or Not StemsRange.Max = Nothing Then

                sql = "INSERT INTO tblFlowerBoxesAndStemsRanges (BoxCode, FlowerTypeId, MinStems, MaxStems) VALUES "
                sql &= "(@BoxCode"
                sql &= "," & FlowerTypeId.ToString & "," & FormatToSQL(StemsRange.Min)
                sql &= "," & FormatToSQL(StemsRange.Max) & ")"
            End If
            sqlCommand.CommandText = sql
            sqlCommand.ExecuteNonQuery()
            sqlTransaction.Commit()

            Return True
        Catch
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Return False
        Finally
            sqlConnection.Close()
            If sqlTransaction IsNot Nothing Then sqlTransaction.Dispose()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
#End Region
#End Region


#Region "Get Recipes"
    ''' <summary>
    ''' Lists the recipes and combos whose ids are in a comma-separated list, tagging each row with
    ''' IsCombo 0 for qryRecipes and 1 for qryCombos, sorted by the caller's column list and
    ''' direction.
    ''' </summary>
    Public Function GetRecipes(RecipeIds As String, SortBy As String, SortMode As String) As DataTable
        Dim sql As String

        ' The list is validated before ToIntegerList rewrites it, and the rewritten value is what
        ' gets pasted into both IN clauses below.
        ValidateIdList(RecipeIds)
        RecipeIds = ToIntegerList(RecipeIds)
        ValidateColumnList(SortBy)
        ValidateSortMode(SortMode)

        sql = "SELECT 0 AS IsCombo, RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode"
        sql &= " FROM qryRecipes"
        sql &= " WHERE RecipeId IN (" & RecipeIds & ")"

        ' UNION ALL keeps every row from both views; the ORDER BY that follows sorts the combined
        ' result, not just the combo half.
        sql &= " UNION ALL "

        'Add Combo Products
        sql &= " SELECT 1 AS IsCombo, RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode"
        sql &= " FROM qryCombos"
        sql &= " WHERE RecipeId IN (" & RecipeIds & ")"

        sql &= " ORDER BY " & SortBy & " " & SortMode

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Searches recipes and combos by a modified-date window plus optional filters, applying
    ''' identical WHERE clauses to qryRecipes and qryCombos and sorting the union.
    ''' </summary>
    Public Function GetRecipes(ProductName As String, CollectionId As Integer, SeasonId As Integer, Pack As Integer, Stems As Integer, DateCreatedFrom As DateTime, DateCreatedTo As DateTime, SortBy As String, SortMode As String) As DataTable
        Dim sql As String

        ValidateColumnList(SortBy)
        ValidateSortMode(SortMode)

        sql = "SELECT RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode"
        sql &= " FROM qryRecipes"
        ' The date literal is yyyyMMdd, which SQL Server reads the same under any culture or
        ' date format. Both ends are inclusive, from 00:00 of the first day to 23:59 of the
        ' last.
        sql &= " WHERE DateModified >= '" & DateCreatedFrom.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 00:00'"
        sql &= " AND DateModified <= '" & DateCreatedTo.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 23:59'"
        ' An empty name skips the filter; otherwise single quotes are doubled so the trimmed text
        ' stays inside the LIKE literal, and wrapping it in % matches the text anywhere in Name.
        If Not ProductName = "" Then
            sql &= " AND Name LIKE '%" & ProductName.Trim.Replace("'", "''") & "%'"
        End If
        ' Each optional filter has a sentinel that switches it off: -2 for CollectionId, -1 for
        ' SeasonId, Pack and Stems. For example, CollectionId -1 still filters on CollectionId =
        ' -1.
        If CollectionId <> -2 Then
            sql &= " AND CollectionId = " & CollectionId.ToString
        End If
        If SeasonId <> -1 Then
            sql &= " AND SeasonId = " & SeasonId.ToString
        End If

        If Pack <> -1 Then
            sql &= " AND Pack = " & Pack.ToString
        End If
        If Stems <> -1 Then
            sql &= " AND Stems = " & Stems.ToString
        End If

        ' The combo half repeats every filter from the recipe half, so a change to one block must
        ' be mirrored in the other to keep the two result sets consistent.
        sql &= " UNION ALL "

        'Add Combo Products
        sql &= " SELECT RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode"
        sql &= " FROM qryCombos"
        sql &= " WHERE DateModified >= '" & DateCreatedFrom.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 00:00'"
        sql &= " AND DateModified <= '" & DateCreatedTo.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 23:59'"
        If Not ProductName = "" Then
            sql &= " AND Name LIKE '%" & ProductName.Trim.Replace("'", "''") & "%'"
        End If
        If CollectionId <> -2 Then
            sql &= " AND CollectionId = " & CollectionId.ToString
        End If
        If SeasonId <> -1 Then
            sql &= " AND SeasonId = " & SeasonId.ToString
        End If

        If Pack <> -1 Then
            sql &= " AND Pack = " & Pack.ToString
        End If
        If Stems <> -1 Then
            sql &= " AND Stems = " & Stems.ToString
        End If
        sql &= " ORDER BY " & SortBy & " " & SortMode

        Return GetDataTable(sql)
    End Function
#End Region

#Region "Get All Products"

    ''' <summary>
    ''' Lists every recipe and combo of a company with a ProductType label such as a two-letter
    ''' prefix, a hyphen and the id, plus total stems, ordered by RecipeId.
    ''' </summary>
    Public Function GetAllProducts(CompanyId As Integer) As DataTable
        Dim sql As String
        ' ProductId 0 to 4 each map to a fixed prefix; any other id leaves the CASE NULL, which
        ' makes the concatenated label NULL under SQL Server's default null concatenation. Stems
        ' sums the flower rows of the recipe's FlowerRecipeId, e.g. rows of 5 and 7 stems give 12.
        sql = " SELECT CASE dbo.tblRecipes.ProductId WHEN 0 THEN 'BQ' WHEN 1 THEN 'BR' WHEN 2 THEN 'AR' WHEN 3 THEN 'CB' WHEN 4 THEN 'BK' END + '-' + CAST(tblRecipes.RecipeId AS varchar) AS ProductType, tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo"
        sql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        sql &= " WHERE tblRecipes.CompanyId = " & CompanyId.ToString
        sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "

        ' UNION drops duplicate rows, but a recipe row and a combo row cannot collide because
        ' IsCombo is 0 in one half and 1 in the other.
        sql &= " UNION "

        ' Pack comes from a correlated subquery summing all component quantities of the combo,
        ' while Stems weights each component's flower stems by its quantity; two of a 12-stem
        ' recipe plus one of a 10-stem recipe give Pack 3 and Stems 34.
        sql &= " SELECT CASE dbo.tblCombos.ProductId WHEN 0 THEN 'BQ' WHEN 1 THEN 'BR' WHEN 2 THEN 'AR' WHEN 3 THEN 'CB' WHEN 4 THEN 'BK' END + '-' + CAST(tblCombos.ComboId AS varchar) AS ProductType, tblCombos.ProductId, tblCombos.Name, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,   "
        sql &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo "
        sql &= " FROM tblCombos INNER JOIN "
        sql &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
        sql &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        sql &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        sql &= " WHERE tblCombos.CompanyId = " & CompanyId.ToString
        sql &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
        sql &= " ORDER BY RecipeId"
        Return GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Returns only the combo half of the product list with the same label, pack and stem
    ''' calculations, restricted by the LifeCycle filter below.
    ''' </summary>
    Public Function GetAllProductsForCustomerIdentifiers(CompanyId As Integer) As DataTable
        Dim sql As String

        sql &= " SELECT CASE dbo.tblCombos.ProductId WHEN 0 THEN 'BQ' WHEN 1 THEN 'BR' WHEN 2 THEN 'AR' WHEN 3 THEN 'CB' WHEN 4 THEN 'BK' END + '-' + CAST(tblCombos.ComboId AS varchar) AS ProductType, tblCombos.ProductId, tblCombos.Name, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,   "
        sql &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo "
        sql &= " FROM tblCombos INNER JOIN "
        sql &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
        sql &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        sql &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        sql &= " WHERE tblCombos.LifeCycle = 0"
        sql &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
        sql &= " ORDER BY RecipeId"
        Return GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Same recipe and combo union as the one-argument GetAllProducts, without the ProductType
    ''' label, sorted by the caller's validated column list and direction instead of RecipeId.
    ''' </summary>
    Public Function GetAllProducts(CompanyId As Integer, SortBy As String, SortMode As String) As DataTable
        Dim sql As String
        ValidateColumnList(SortBy)
        ValidateSortMode(SortMode)
        sql = " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo"
        sql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        sql &= " WHERE tblRecipes.CompanyId = " & CompanyId.ToString
        sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "

        sql &= " UNION "

        sql &= " SELECT tblCombos.ProductId, tblCombos.Name, (SELECT SUM(Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,"
        sql &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo "
        sql &= " FROM tblCombos INNER JOIN "
        sql &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
        sql &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
        sql &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        sql &= " WHERE tblCombos.CompanyId = " & CompanyId.ToString
        sql &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
        sql &= " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(sql)
    End Function
#End Region

#Region "Product Kits"

    ''' <summary>
    ''' Like the id-list GetRecipes but also includes kits from qryKits, tagging each row with a
    ''' ProductCategory text of Single, Combo or Kit; the same validated id list filters all three
    ''' views.
    ''' </summary>
    Public Function GetRecipes(ProductIds As String, SortBy As String, SortMode As String, ProductCategory As Integer) As DataTable
        Dim sql As String

        ValidateIdList(ProductIds)
        ProductIds = ToIntegerList(ProductIds)
        ValidateColumnList(SortBy)
        ValidateSortMode(SortMode)

        sql = "  SELECT RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode, 'Single' AS ProductCategory "
        sql &= " FROM qryRecipes"
        sql &= " WHERE RecipeId IN (" & ProductIds & ")"

        sql &= " UNION ALL "

        'Add Combo Products
        sql &= " SELECT RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode, 'Combo' AS ProductCategory "
        sql &= " FROM qryCombos"
        sql &= " WHERE RecipeId IN (" & ProductIds & ")"

        sql &= " UNION ALL"

        'Add Kit Products
        sql &= " SELECT RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode, 'Kit' AS ProductCategory  "
        sql &= " FROM qryKits "
        sql &= " WHERE RecipeId IN (" & ProductIds & ")"
        sql &= " ORDER BY " & SortBy & " " & SortMode

        Dim dataTable = GetDataTable(sql)
        Return dataTable
    End Function

    ''' <summary>
    ''' Searches singles, combos, kits or all three by a date window on a caller-chosen date column
    ''' plus optional filters; the shared filter text is built once and appended to every SELECT
    ''' that the category needs.
    ''' </summary>
    Public Function GetRecipes(ProductCategory As ProductCategory, ProductName As String, CollectionId As Integer, SeasonId As Integer, Pack As Integer, Stems As Integer, FieldDate As String, DateFrom As DateTime, DateTo As DateTime, SortBy As String, SortMode As String) As DataTable
        Dim sql As String = ""
        Dim fields As String = ""
        Dim filters As String = ""
        ' FieldDate is pasted into the WHERE clause as a column name, so it goes through the same
        ' column check as the sort list.
        ValidateColumnList(FieldDate)
        ValidateColumnList(SortBy)
        ValidateSortMode(SortMode)
        fields = " RecipeId, ProductId, Name, SeasonId, Season, DateCreated, CreatedBy, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, BoxCode "
        ' The date window uses the same yyyyMMdd literals as the other search, inclusive from
        ' 00:00 on DateFrom to 23:59 on DateTo.
        filters &= " " & FieldDate & " >= '" & DateFrom.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 00:00'"
        filters &= " AND " & FieldDate & " <= '" & DateTo.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 23:59'"
        If Not ProductName = "" Then
            filters &= " AND Name LIKE '%" & ProductName.Trim.Replace("'", "''") & "%'"
        End If
        If CollectionId <> -2 Then
            filters &= " AND CollectionId = " & CollectionId.ToString
        End If
        If SeasonId <> -1 Then
            filters &= " AND SeasonId = " & SeasonId.ToString
        End If

        If Pack <> -1 Then
            filters &= " AND Pack = " & Pack.ToString
        End If
        If Stems <> -1 Then
            filters &= " AND Stems = " & Stems.ToString
        End If

        ' A Single, Combo or Kit category queries just its own view; any other enum value falls
        ' through to Case Else and returns all three.
        Select Case ProductCategory
            Case ProductCategory.Single
                sql = "SELECT " & fields & ", 'Single' AS ProductCategory FROM qryRecipes WHERE " & filters
            Case ProductCategory.Combo
                sql = "SELECT " & fields & ", 'Combo' AS ProductCategory FROM qryCombos WHERE " & filters
            Case ProductCategory.Kit
                sql = "SELECT " & fields & ", 'Kit' AS ProductCategory FROM qryKits WHERE " & filters
            ' All three SELECTs repeat the same filters, so the ORDER BY added afterwards sorts
            ' the combined rows.
            Case Else
                'From Recipes
                sql = "SELECT " & fields & ", 'Single' AS ProductCategory FROM qryRecipes WHERE " & filters
                sql &= " UNION ALL "
                sql &= "SELECT " & fields & ", 'Combo' AS ProductCategory FROM qryCombos WHERE " & filters
                sql &= " UNION ALL "
                sql &= "SELECT " & fields & ", 'Kit' AS ProductCategory FROM qryKits WHERE " & filters
        End Select
        sql &= " ORDER BY " & SortBy & " " & SortMode

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns one page of kits whose RecipeId is in a comma-separated list, sorted by the caller's
    ''' column and direction; the first row of the page also carries TotalItems.
    ''' </summary>
    Public Function GetProductKits(ProductKitIds As String, ItemsPerPage As Integer, PageNumber As Integer, sortBy As String, sortMode As String) As DataTable

        Dim sql As String

        ValidateIdList(ProductKitIds)
        ValidateColumnList(sortBy)
        ValidateSortMode(sortMode)

        ' Items are validated as integers first, so each non-empty piece can be appended to the OR
        ' chain without quoting.
        Dim elements() As String = ProductKitIds.Trim.Split(","c)
        Dim filter As String
        Dim flagfilter As Boolean = False

        ' IndexId is an identity starting at 1 and rows are inserted in ORDER BY order, so IndexId
        ' becomes the row's position in the sorted result; the create, insert, update, select and
        ' drop all run as one batch.
        sql = " CREATE TABLE #tempProducts (IndexId int IDENTITY (1, 1) NOT NULL, Season varchar(100), RecipeId int,ProductId int, Name varchar(100), "
        sql &= " SeasonId int, CollectionId int, DateCreated smalldatetime,CreatedBy varchar(100),DateModified smalldatetime,ModifiedBy varchar(100), "
        sql &= " OwnerCompanyId int,ForeignId int,DateTransferred smalldatetime,TotalQuantity int,TotalPrice float,LastDateSold dateTime, LastDateBought smalldatetime, Collection varchar(100), "
        sql &= " TotalItems int NULL)  "
        sql &= " INSERT INTO #tempProducts"
        sql &= " ( Season, RecipeId, ProductId, Name, SeasonId, CollectionId, DateCreated, CreatedBy, DateModified, ModifiedBy,"
        sql &= " OwnerCompanyId, ForeignId, DateTransferred, TotalQuantity, TotalPrice, LastDateSold, LastDateBought, Collection, "
        sql &= " TotalItems) "
        sql &= " SELECT Season , RecipeId, ProductId, Name, SeasonId, CollectionId, DateCreated, CreatedBy, DateModified, ModifiedBy, "
        sql &= " OwnerCompanyId, ForeignId, DateTransferred, TotalQuantity, TotalPrice, LastDateSold, LastDateBought, Collection, "
        sql &= " NULL AS TotalItems "
        sql &= " FROM qryKits  "
        ' The first non-empty id opens the WHERE clause and every later id is ORed onto it, e.g.
        ' "3,,8" gives WHERE RecipeId = 3 OR RecipeId = 8.
        For Each filter In elements
            If filter.Trim = "" Then Continue For
            If Not flagfilter Then
                sql &= " WHERE RecipeId = " & filter
                flagfilter = True
            Else
                sql &= " OR RecipeId = " & filter
            End If
        Next
        ' With no usable ids, WHERE 1 = 0 returns no rows instead of every kit in the view.
        If Not flagfilter Then sql &= " WHERE 1 = 0"

        'group by para quitar duplicados
        sql &= " GROUP BY RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, "
        sql &= " BoxCode, DateCreated, CreatedBy, OwnerCompanyId, ForeignId, DateTransferred, TotalQuantity, TotalPrice, LastDateSold, "
        sql &= " LastDateBought"

        sql &= " ORDER BY " & sortBy & " " & sortMode

        ' TotalItems is written only on the page's first row, set to the highest IndexId, which
        ' equals the number of rows inserted; with no rows, MAX is NULL and nothing is updated.
        sql &= " UPDATE #tempProducts SET "
        sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempProducts) "
        ' The first index of a page is (PageNumber - 1) * ItemsPerPage + 1; for page 3 of 20
        ' items, that is 41.
        sql &= " WHERE IndexId = " & CStr(((PageNumber - 1) * ItemsPerPage + 1))
        sql &= " SELECT * FROM #tempProducts "
        ' The last index adds ItemsPerPage - 1 to the first, so page 3 of 20 items returns IndexId
        ' 41 through 60 inclusive.
        sql &= " WHERE IndexId >= " & CStr(((PageNumber - 1) * ItemsPerPage + 1)) & " AND IndexId <= " & CStr((((PageNumber - 1) * ItemsPerPage) + ItemsPerPage))
        ' The temporary table is dropped inside the same batch, so a repeated call on the same
        ' connection can create it again.
        sql &= " DROP TABLE #tempProducts "
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns one page of kits filtered by optional name, product type, collection, season list
    ''' and box count, using the same temp-table paging and TotalItems row as the id-list overload.
    ''' </summary>
    Public Function GetProductKits(ProductType As Integer, Name As String, CollectionId As Integer, Boxes As Integer, SeasonIds As String, ItemsPerPage As Integer, PageNumber As Integer, sortBy As String, sortMode As String) As DataTable
        Dim sql As String
        Dim flagfilter As Boolean = False
        Dim elements() As String
        Dim filter As String
        Dim flagseason As Boolean = False

        ValidateIdList(SeasonIds)
        ValidateColumnList(sortBy)
        ValidateSortMode(sortMode)

        ' A Nothing season list compares equal to "" in Visual Basic, so elements stays Nothing
        ' and the season block below is skipped.
        If SeasonIds <> "" Then
            elements = SeasonIds.Trim.Split(","c)
        End If

        sql = " CREATE TABLE #tempProducts (IndexId int IDENTITY (1, 1) NOT NULL, Season varchar(100), RecipeId int,ProductId int, Name varchar(100), "
        sql &= " SeasonId int, CollectionId int, DateCreated smalldatetime, CreatedBy varchar(100),DateModified smalldatetime,ModifiedBy varchar(100), "
        sql &= " OwnerCompanyId int,ForeignId int,DateTransferred smalldatetime,TotalQuantity int,TotalPrice float,LastDateSold dateTime, LastDateBought smalldatetime,Collection varchar(100), "
        sql &= " TotalItems int NULL)  "
        sql &= " INSERT INTO #tempProducts "
        sql &= " (Season, RecipeId,ProductId, Name,SeasonId, CollectionId, DateCreated, CreatedBy,DateModified,ModifiedBy, "
        sql &= " OwnerCompanyId, ForeignId,DateTransferred, TotalQuantity,TotalPrice, LastDateSold, LastDateBought, Collection,"
        sql &= " TotalItems) "
        sql &= " SELECT "
        sql &= " Season, RecipeId, ProductId, Name, SeasonId, CollectionId, DateCreated, CreatedBy, DateModified, ModifiedBy, "
        sql &= " OwnerCompanyId, ForeignId, DateTransferred, TotalQuantity, TotalPrice, LastDateSold, LastDateBought, Collection, "
        sql &= " NULL AS TotalItems  "
        sql &= " FROM qryKits  "

        ' flagfilter records whether a WHERE has been written, so each later filter chooses
        ' between starting the clause and appending with AND.
        If Name <> Nothing Then
            flagfilter = True
            sql &= " WHERE Name LIKE '%" & Name.Trim.Replace("'", "''") & "%'"
        End If
        If ProductType <> -1 Then
            If Not flagfilter Then
                sql &= " WHERE ProductId = " & ProductType.ToString
                flagfilter = True
            Else
                sql &= " AND ProductId = " & ProductType.ToString
            End If
        End If
        If CollectionId <> -1 Then
            If Not flagfilter Then
                sql &= " WHERE CollectionId = " & CollectionId.ToString
                flagfilter = True
            Else
                sql &= " AND CollectionId = " & CollectionId.ToString
            End If
        End If
        ' All season ids are ORed inside one pair of parentheses, so they act as a single
        ' condition next to the other ANDed filters.
        If elements IsNot Nothing Then
            If Not flagfilter Then
                For Each filter In elements
                    If filter <> "" Then
                        If Not flagseason Then
                            sql &= " WHERE (SeasonId = " & filter
                            flagfilter = True
                            flagseason = True
                        Else
                            sql &= " OR SeasonId = " & filter
                        End If
                    End If
                Next
            Else
                For Each filter In elements
                    ' Only when another filter already opened the WHERE are -1 entries skipped; a
                    ' list like "-1,4" then adds only SeasonId = 4, and a list of just -1 adds no
                    ' season condition.
                    If filter <> "" AndAlso CDbl(filter) <> -1 Then
                        If Not flagseason Then
                            sql &= " AND (SeasonId = " & filter
                            flagseason = True
                        Else
                            sql &= " OR  SeasonId = " & filter
                        End If
                    End If
                Next
            End If
            ' The closing parenthesis is added only if an opening one was written, keeping the
            ' clause balanced when every season id was skipped.
            If flagseason Then sql &= ")"
        End If
        ' Boxes filters on TotalQuantity, with -1 meaning no filter.
        If Boxes <> -1 Then
            If Not flagfilter Then
                sql &= " WHERE TotalQuantity = " & Boxes.ToString
                flagfilter = True
            Else
                sql &= " AND TotalQuantity = " & Boxes.ToString
            End If
        End If
        'group by para quitar duplicados

        sql &= " GROUP BY RecipeId, ProductId, Name, SeasonId, Season, DateModified, ModifiedBy, CollectionId, Collection, Pack, Stems, "
        sql &= " BoxCode, DateCreated, CreatedBy, OwnerCompanyId, ForeignId, DateTransferred, TotalQuantity, TotalPrice, LastDateSold, "
        sql &= " LastDateBought"

        sql &= " ORDER BY " & sortBy & " " & sortMode

        sql &= " UPDATE #tempProducts SET "
        sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempProducts) "
        sql &= " WHERE IndexId = " & CStr(((PageNumber - 1) * ItemsPerPage + 1))
        sql &= " SELECT * FROM #tempProducts "
        sql &= " WHERE IndexId >= " & CStr(((PageNumber - 1) * ItemsPerPage + 1)) & " AND IndexId <= " & CStr((((PageNumber - 1) * ItemsPerPage) + ItemsPerPage))
        sql &= " DROP TABLE #tempProducts "
        Return GetDataTable(sql)
    End Function
#End Region

#Region "Get IsCombo"
    ''' <summary>
    ''' Returns 0 when the id is found in tblRecipes and 1 when it is found in tblCombos, using the
    ''' first column of the first row of the union.
    ''' </summary>
    Public Function GetIsCombo(RecipeId As Integer) As Integer
        Dim sql As String
        Dim sqlConnection As SqlConnection = New SqlConnection(ConnectionString)
        Dim sqlCommand As SqlCommand = New SqlCommand()
        Dim result As Integer
        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = CommandType.Text
            ' The query has no ORDER BY, so when the id exists in both tables it does not fix
            ' which of the two rows is read first.
            sql = " SELECT 0 FROM tblRecipes WHERE RecipeId = " & RecipeId.ToString
            sql &= " UNION "
            sql &= " SELECT 1 FROM tblCombos WHERE ComboId = " & RecipeId.ToString
            sqlCommand.CommandText = sql
            ' ExecuteScalar returns Nothing when neither table has the id, and CInt(Nothing)
            ' yields 0.
            result = CInt(sqlCommand.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection.Close()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
        Return result
    End Function

#End Region

#Region "Reports of Products Shipped"
    ''' <summary>
    ''' Returns the distinct flower grouping values used by single products sold in a date window,
    ''' for the given recipes and either customer groups or customers, sorted by the grouping
    ''' columns.
    ''' </summary>
    Public Function GetDistinctUsedFlowers(DateColumn As String, DateFrom As String, DateTo As String, CustomerIds As String, CustomerGroupIds As String, RecipeIds As List(Of Integer), FlowerGroupingFields As List(Of String)) As DataTable
        Dim sql As String
        Dim filterIds As String = ""
        Dim fields As String
        Dim groupingFields As String
        Dim hasNull As Boolean = False
        Dim fieldRemovedId As String
        ValidateColumnList(DateColumn)
        ValidateIdList(CustomerIds)
        ValidateIdList(CustomerGroupIds, True)
        ' Each field is validated and added twice: once as given, and once renamed for the
        ' grouping list; fields keeps its trailing comma because groupingFields follows it
        ' directly in the SELECT.
        For Each field As String In FlowerGroupingFields
            ValidateColumnList(field)
            ' TypeId becomes Flower and any remaining Id is removed, e.g. ColorId becomes Color
            ' and GradeTypeId becomes GradeFlower.
            fieldRemovedId = field.Replace("TypeId", "Flower").Replace("Id", "")
            fields &= field & ","
            groupingFields &= fieldRemovedId & ","
        Next
        'removes last comma
        If groupingFields.Length > 0 Then
            ' Dropping the last comma lets the list serve in both the SELECT and the ORDER BY.
            groupingFields = groupingFields.Substring(0, groupingFields.Length - 1)
        End If
        For Each recipeId As Integer In RecipeIds
            filterIds &= recipeId.ToString & ","
        Next
        'removes last comma
        If filterIds.Length > 0 Then
            filterIds = filterIds.Substring(0, filterIds.Length - 1)
        Else
            ' An empty recipe list becomes IN(NULL), which matches no row, so the report comes
            ' back empty rather than unfiltered.
            filterIds = "NULL"
        End If
        sql = " SELECT DISTINCT " & fields
        sql &= groupingFields
        sql &= " FROM qrySingleProductSoldStems "
        ' The date strings are used as given, with quotes doubled and Nothing treated as empty,
        ' and are bounded from 00:00 to 23:59 like the other date filters.
        sql &= " WHERE " & DateColumn & ">='" & If(DateFrom, "").Replace("'", "''") & " 00:00' AND " & DateColumn & " <='" & If(DateTo, "").Replace("'", "''") & " 23:59' "
        sql &= " AND RecipeId IN(" & filterIds & ") "
        ' A group list of "-1" means no group filter, and only then is the customer list used,
        ' itself skipped when it is "-1".
        If Not CustomerGroupIds = "-1" Then
            If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                hasNull = True
            End If
            sql &= " AND "
            ' NULL inside IN never matches a NULL GroupId, so a list containing NULL adds an OR
            ' GroupId IS NULL, wrapped in parentheses so the OR does not escape the preceding
            ' ANDs.
            If hasNull Then
                sql &= "("
            End If
            sql &= "GroupId IN(" & CustomerGroupIds & ") "
            If hasNull Then
                sql &= " OR GroupId IS NULL )"
            End If
        Else
            If CustomerIds <> "-1" Then
                sql &= " AND CustomerId IN(" & CustomerIds & ") "
            End If
        End If
        ' The result is sorted by the renamed grouping columns in ascending order; 900 is passed
        ' to GetDataTable as its second argument.
        sql &= " ORDER BY " & groupingFields & " ASC"
        Return GetDataTable(sql, 900)
    End Function
#End Region

    ''' <summary>
    ''' Throws ArgumentException unless every comma-separated item is blank or a whole number with
    ''' an optional sign, such as "3, -1,,12"; NULL in any letter case is also accepted when
    ''' AllowNull is set; a Nothing list passes.
    ''' </summary>
    Private Shared Sub ValidateIdList(Ids As String, Optional AllowNull As Boolean = False)
        If Ids Is Nothing Then Return
        Dim number As Long
        For Each item As String In Ids.Split(","c)
            Dim value As String = item.Trim()
            If value = "" OrElse (AllowNull AndAlso value.Equals("NULL", StringComparison.OrdinalIgnoreCase)) Then Continue For
            ' Long.TryParse under the invariant culture rejects decimals, thousands separators and
            ' inner spaces, so an accepted item can be concatenated into SQL as a bare number.
            If Not Long.TryParse(value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, number) Then
                Throw New ArgumentException("Invalid id list.", NameOf(Ids))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Accepts a comma-separated list of column names, each optionally dotted or bracketed and
    ''' optionally followed by ASC or DESC, e.g. "tblRecipes.Name DESC, RecipeId"; blank input
    ''' passes without error.
    ''' </summary>
    Private Shared Sub ValidateColumnList(Columns As String)
        If String.IsNullOrWhiteSpace(Columns) Then Return
        ' Only word characters, square brackets, dots, commas, whitespace and the ASC or DESC
        ' keywords can match, so text with quotes, semicolons, parentheses or operators throws
        ' ArgumentException.
        If Not Regex.IsMatch(Columns, "^\s*[\w\[\]]+(\.[\w\[\]]+)*(\s+(ASC|DESC))?\s*(,\s*[\w\[\]]+(\.[\w\[\]]+)*(\s+(ASC|DESC))?\s*)*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid column list.", NameOf(Columns))
        End If
    End Sub

    ''' <summary>
    ''' Accepts ASC or DESC in any letter case, with surrounding spaces trimmed, and lets blank
    ''' input through.
    ''' </summary>
    Private Shared Sub ValidateSortMode(SortMode As String)
        If String.IsNullOrWhiteSpace(SortMode) Then Return
        Dim mode As String = SortMode.Trim()
        If Not (mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) OrElse mode.Equals("DESC", StringComparison.OrdinalIgnoreCase)) Then
            Throw New ArgumentException("Invalid sort mode.", NameOf(SortMode))
        End If
    End Sub

End Class
