' Reads recipe products, their sale status and default hardgood components from SQL Server, and
' writes a recipe's specification text, as one part of the products data manager. Each public
' method opens its own connection from ConnString, runs its command, maps reader rows through
' LoadThinProduct or LoadThinHardgoodComponent, and closes the connection in a Finally block. The
' two recipe list methods pass caller sort text through CheckedSortBy and CheckedSortMode before
' it is spliced into SQL. They then stage rows in a session temp table and read them back sorted.
' Errors are rethrown to the caller, except in the specification save, which reports them as
' False.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Hardgoods.BusinessEntities

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region " Methods "

    ''' <summary>
    ''' Returns a page of active recipes (LifeCycle 0) starting at RecipeId. If that recipe exists,
    ''' the page holds it plus up to ItemsPerPage - 1 recipes with a higher id; otherwise it holds
    ''' up to ItemsPerPage higher-id recipes. For example, RecipeId 10 with ItemsPerPage 20 gives
    ''' recipe 10 and the next 19 by sort order, while an unknown 10 gives the next 20. Only recipes
    ''' with at least one tblFlowerRecipes row appear, since the join is inner, and Stems is their
    ''' summed stem count.
    ''' </summary>
    Public Function GetSetOfSingleRecipeProductsById(ByVal RecipeId As Integer, ByVal ItemsPerPage As Integer, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinProduct)
        Dim Recipes As New List(Of ThinProduct)
        Dim ReturnRecipe As ThinProduct
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        Dim Dr As IDataReader = Nothing

        ' Both values are checked here because they are later concatenated into the SQL text; bad
        ' input throws ArgumentException before any connection opens.
        SortBy = CheckedSortBy(SortBy)
        SortMode = CheckedSortMode(SortMode)

        ' The temp table lets the two branches below fill one result set, which is then sorted
        ' once at the end; its identity IndexId numbers rows in insert order.
        Sql = " CREATE TABLE #tempTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, ProductId int, Name varchar(60), Pack int , RecipeId int, Stems int, IsCombo bit) "
        ' The existence test looks only at tblRecipes and ignores LifeCycle, so an existing but
        ' inactive recipe adds no row of its own yet still limits the following rows to
        ' ItemsPerPage - 1.
        Sql &= " IF (SELECT COUNT(RecipeId) FROM tblRecipes WHERE RecipeId = " & RecipeId.ToString().Trim() & ") >0 BEGIN "

        Sql &= " INSERT INTO #tempTblProducts "
        Sql &= " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo"
        Sql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        Sql &= " WHERE tblRecipes.LifeCycle = 0 " & " AND tblRecipes.RecipeId = " & RecipeId.ToString().Trim() & " "
        Sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "

        Sql &= " UNION ALL "

        ' The inner ORDER BY decides which rows TOP keeps; wrapping it in the NextRecipes derived
        ' table lets that ordered TOP sit as the second member of the UNION ALL.
        Sql &= " SELECT * FROM (SELECT TOP (" & ItemsPerPage.ToString().Trim() & " -1) tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo"
        Sql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        Sql &= " WHERE tblRecipes.LifeCycle = 0 " & " AND tblRecipes.RecipeId > " & RecipeId.ToString().Trim() & " "
        Sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
        ' CheckedSortBy leaves Nothing as is, and in Visual Basic Nothing compares equal to "", so
        ' a null sort falls back to RecipeId here and in the branches below.
        Sql &= " ORDER BY " & CStr(IIf(SortBy <> "", SortBy, "RecipeId")) & ") AS NextRecipes "
        Sql &= " ORDER BY "
        If SortBy <> "" Then
            Sql &= SortBy.ToString()
        Else
            Sql &= "RecipeId "
        End If
        Sql &= " END "
        Sql &= " ELSE BEGIN"

        Sql &= " INSERT INTO #tempTblProducts "
        ' With no matching start recipe, the page starts just after RecipeId, so RecipeId 0
        ' returns the first ItemsPerPage active recipes.
        Sql &= " SELECT TOP " & ItemsPerPage.ToString().Trim() & " tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo"
        Sql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        Sql &= " WHERE tblRecipes.LifeCycle = 0 " & " AND tblRecipes.RecipeId > " & RecipeId.ToString().Trim() & " "
        Sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
        Sql &= " ORDER BY "
        If SortBy <> "" Then
            Sql &= SortBy.ToString()
        Else
            Sql &= "RecipeId "
        End If
        Sql &= " END "
        ' The order of the returned rows comes only from this final ORDER BY. SortMode is appended
        ' after the whole SortBy text, so with several columns it applies to the last one, and an
        ' empty or null mode becomes ASC.
        Sql &= " SELECT * FROM #tempTblProducts "
        Sql &= " ORDER BY "
        If SortBy <> "" Then
            Sql &= SortBy.ToString()
        Else
            Sql &= "RecipeId "
        End If
        Sql &= " " & CStr(IIf(SortMode <> String.Empty, SortMode, "ASC"))
        ' Dropping the table in the same batch frees the name, so the CREATE at the start can
        ' succeed when the same session runs the batch again.
        Sql &= " DROP TABLE #tempTblProducts "

        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandText = Sql

        Try

            ' The reader returns the rows of the final SELECT; the CREATE, INSERT and DROP
            ' statements produce no result set.
            Dr = Cmd.ExecuteReader()
            While Dr.Read()

                ' set data
                ReturnRecipe = LoadThinProduct(Dr, True)

                ' add object to list
                Recipes.Add(ReturnRecipe)

            End While

        Catch Ex As Exception

            Throw Ex

        Finally

            ' close data reader object
            If Dr IsNot Nothing Then
                If Not Dr.IsClosed Then
                    Dr.Close()
                End If
            End If

            ' close and dispose connection
            Conn.Close()
            Conn.Dispose()

            ' dispose other objects
            Cmd.Dispose()

        End Try

        ' return list
        Return Recipes

    End Function


    ''' <summary>
    ''' Returns up to ItemsPerPage active recipes whose name contains the given text anywhere. Rows
    ''' are chosen by SortBy (RecipeId when empty), and SortMode is applied only when the final list
    ''' is sorted. The search text is sent as a parameter, so a % or _ inside it still acts as a
    ''' LIKE wildcard.
    ''' </summary>
    Public Function GetSetOfSingleRecipeProductsByName(ByVal Name As String, ByVal ItemsPerPage As Integer, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinProduct)
        Dim Recipes As New List(Of ThinProduct)
        Dim ReturnRecipe As ThinProduct
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        Dim Dr As IDataReader = Nothing

        SortBy = CheckedSortBy(SortBy)
        SortMode = CheckedSortMode(SortMode)

        Sql = " CREATE TABLE #tempTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, ProductId int, Name varchar(60) , Pack int , RecipeId int, Stems int, IsCombo bit) "
        Sql &= " INSERT INTO #tempTblProducts "
        Sql &= " SELECT TOP (" & ItemsPerPage.ToString() & ") tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo"
        Sql &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        Sql &= " WHERE Name LIKE '%' + @Name + '%'" & " AND LifeCycle = 0 "
        Sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
        Sql &= " ORDER BY "
        If SortBy <> "" Then
            Sql &= SortBy.ToString()
        Else
            Sql &= "RecipeId "
        End If
        Sql &= " SELECT * FROM #tempTblProducts "
        Sql &= " ORDER BY "
        If SortBy <> "" Then
            Sql &= SortBy.ToString()
        Else
            Sql &= "RecipeId "
        End If
        Sql &= " " & CStr(IIf(SortMode <> String.Empty, SortMode, "ASC"))
        Sql &= " DROP TABLE #tempTblProducts "


        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandText = Sql
        ' A null name becomes "", which turns the pattern into '%%' and matches every row with a
        ' non-null name, so the call then returns the first page of all active recipes.
        Cmd.Parameters.AddWithValue("@Name", If(Name, String.Empty))

        Try

            Dr = Cmd.ExecuteReader()
            While Dr.Read()

                ' set data
                ReturnRecipe = LoadThinProduct(Dr, True)

                ' add object to list
                Recipes.Add(ReturnRecipe)

            End While

        Catch Ex As Exception

            Throw Ex

        Finally

            ' close data reader object
            If Dr IsNot Nothing Then
                If Not Dr.IsClosed Then
                    Dr.Close()
                End If
            End If

            ' close and dispose connection
            Conn.Close()
            Conn.Dispose()

            ' dispose other objects
            Cmd.Dispose()

        End Try

        ' return list
        Return Recipes

    End Function

    ''' <summary>
    ''' Classifies a recipe by whether it appears in sales and purchase order lines. A priced
    ''' tblOrderLines row and a costed tblProductOrderLines row, each with Boxes above zero,
    ''' together give New_; exactly one of them gives Staged; neither gives None.
    ''' </summary>
    Public Function GetProductStatus(ByVal RecipeId As Integer) As ProductStatus
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""

        Conn.Open()
        Cmd.Connection = Conn

        Try
            Sql = "SELECT TOP 1 RecipeId FROM tblOrderLines WHERE RecipeId = " & RecipeId.ToString
            Sql &= " AND Price > 0 AND Boxes > 0"
            Cmd.CommandText = Sql
            ' ExecuteScalar returns Nothing when TOP 1 finds no row, which is what the checks
            ' below test; the same command object is reused for the second query.
            Dim ColRecipeIdPA As Object = Cmd.ExecuteScalar()
            Sql = "SELECT TOP 1 RecipeId FROM tblProductOrderLines WHERE recipeId = " & RecipeId.ToString
            Sql &= " AND Cost > 0 AND Boxes > 0"
            Cmd.CommandText = Sql
            Dim ColRecipeIdPO As Object = Cmd.ExecuteScalar()
            If ColRecipeIdPO IsNot Nothing And ColRecipeIdPA IsNot Nothing Then
                Return ProductStatus.New_
            ElseIf ColRecipeIdPO IsNot Nothing And ColRecipeIdPA Is Nothing Then
                Return ProductStatus.Staged
            ElseIf ColRecipeIdPO Is Nothing And ColRecipeIdPA IsNot Nothing Then
                Return ProductStatus.Staged
            Else
                Return ProductStatus.None
            End If
        Catch Ex As Exception
            Throw Ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the default hardgood components stored for a product type and customer pair,
    ''' matching ProductType.Id against the ProductId column.
    ''' </summary>
    Public Function GetDefaultHardgoods(ByVal ProductType As ProductType, ByVal CustomerId As Integer) As List(Of ThinHardgoodComponent)
        Dim ReturnHardgoodComponents As New List(Of ThinHardgoodComponent)
        Dim ReturnHardgoodComponent As ThinHardgoodComponent
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        Dim Dr As IDataReader = Nothing

        Sql = " SELECT tblDefaultHardgoods.*, "
        ' TypeCode adds a two-letter code column derived from Type; a Type value not listed in the
        ' CASE yields NULL.
        Sql &= " TypeCode = CASE Type WHEN 'Sleeve' THEN 'SL' WHEN 'Container' THEN 'CN' WHEN 'Pick' THEN 'PK' WHEN 'CANDLE' THEN 'CD' WHEN 'Other' THEN 'HG' END "
        Sql &= " FROM tblDefaultHardgoods "
        Sql &= " WHERE ProductId = " & ProductType.Id.ToString()
        Sql &= " AND CustomerId = " & CustomerId.ToString()

        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandText = Sql

        Try

            Dr = Cmd.ExecuteReader()
            While Dr.Read()

                ' set data
                ReturnHardgoodComponent = LoadThinHardgoodComponent(Dr)

                ' add object to list
                ReturnHardgoodComponents.Add(ReturnHardgoodComponent)

            End While

        Catch Ex As Exception

            Throw Ex

        Finally

            ' close data reader object
            If Dr IsNot Nothing Then
                If Not Dr.IsClosed Then
                    Dr.Close()
                End If
            End If

            ' close and dispose connection
            Conn.Close()
            Conn.Dispose()

            ' dispose other objects
            Cmd.Dispose()

        End Try

        ' return list
        Return ReturnHardgoodComponents

    End Function

    ''' <summary>
    ''' Returns the default hardgood components of a product category, as produced by the
    ''' GetProductCategoryDefaultHardgoods stored procedure.
    ''' </summary>
    Public Function GetDefaultProductCategoryHardgoods(ByVal ProductCategoryId As Integer) As List(Of ThinHardgoodComponent)
        Dim ReturnHardgoodComponents As New List(Of ThinHardgoodComponent)
        Dim ReturnHardgoodComponent As ThinHardgoodComponent
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        Dim Dr As IDataReader = Nothing

        Conn.Open()
        Cmd.Connection = Conn

        Try

            ' execute stored procedure
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = "GetProductCategoryDefaultHardgoods"
            Cmd.Parameters.AddWithValue("@ProductCategoryId", ProductCategoryId)
            Cmd.ExecuteNonQuery()

            ' The reader comes from a second run of the same procedure with the same parameter,
            ' and its rows are the ones mapped below.
            Dr = Cmd.ExecuteReader()

            While Dr.Read()

                'set data
                ReturnHardgoodComponent = LoadThinHardgoodComponent(Dr)

                ' add object to list
                ReturnHardgoodComponents.Add(ReturnHardgoodComponent)

            End While

        Catch Ex As Exception

            Throw Ex

        Finally

            ' close data reader object
            If Dr IsNot Nothing Then
                If Not Dr.IsClosed Then
                    Dr.Close()
                End If
            End If

            ' close and dispose connection
            Conn.Close()
            Conn.Dispose()

            ' dispose other objects
            Cmd.Dispose()

        End Try

        ' return list
        Return ReturnHardgoodComponents

    End Function

    ''' <summary>
    ''' Writes only the Specifications column of the recipe whose id is Recipe.Id. It reports True
    ''' only when exactly one row changed, so a missing recipe returns False.
    ''' </summary>
    Public Function SaveSingleRecipeProductSpec(ByVal Recipe As Recipe) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        Dim Success As Boolean = False

        Sql = " UPDATE tblRecipes SET "
        Sql &= " Specifications = @Specifications"
        Sql &= " WHERE RecipeId = " & Recipe.Id.ToString()

        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandText = Sql
        ' A null specification is stored as an empty string rather than NULL.
        Cmd.Parameters.AddWithValue("@Specifications", If(Recipe.Specifications, String.Empty))

        Try
            Dim TotalRecords As Integer = Cmd.ExecuteNonQuery()
            If TotalRecords = 1 Then Success = True Else Success = False
        Catch ex As Exception
            ' Any database error becomes False instead of reaching the caller, so the caller
            ' cannot tell a failure from a missing recipe.
            Success = False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' Looks up a hardgood's Name in the table chosen by its type name, returning "" when no row
    ''' matches or the Name is NULL.
    ''' </summary>
    Public Function GetHardgoodName(ByVal Id As Integer, ByVal HardgoodType As HardgoodType) As String
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        ' Table and key are built from the type name: "Sleeve" maps to tblSleeves and SleeveId,
        ' while "Other" maps to tblHardgoods and HardgoodId.
        Dim HardGoodTableName As String = CStr(IIf(HardgoodType.Name <> "Other", "tbl" & HardgoodType.Name & "s", "tblHardgoods"))
        Dim HardGoodTableKey As String = CStr(IIf(HardgoodType.Name <> "Other", HardgoodType.Name & "Id", "HardgoodId"))

        Conn.Open()
        Cmd.Connection = Conn
        Sql = "SELECT Name FROM " & HardGoodTableName & " WHERE " & HardGoodTableKey & "=" & Id.ToString()
        Cmd.CommandText = Sql

        Try
            Dim ColHardgoodName As Object = Cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches; a NULL column comes back as DBNull,
            ' whose ToString is also "".
            If ColHardgoodName Is Nothing Then ColHardgoodName = ""
            ' return name
            Return ColHardgoodName.ToString()
        Catch Ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Does the same lookup as GetHardgoodName for the IntegrationCode column, with the same table
    ''' mapping and the same "" result for a missing row or NULL value.
    ''' </summary>
    Public Function GetHardgoodIntegrationCode(ByVal Id As Integer, ByVal HardgoodType As HardgoodType) As String
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Sql As String = ""
        Dim HardGoodTableName As String = CStr(IIf(HardgoodType.Name <> "Other", "tbl" & HardgoodType.Name & "s", "tblHardgoods"))
        Dim HardGoodTableKey As String = CStr(IIf(HardgoodType.Name <> "Other", HardgoodType.Name & "Id", "HardgoodId"))

        Conn.Open()
        Cmd.Connection = Conn
        Sql = "SELECT IntegrationCode FROM " & HardGoodTableName & " WHERE " & HardGoodTableKey & "=" & Id.ToString()
        Cmd.CommandText = Sql

        Try
            Dim ColIntegrationCode As Object = Cmd.ExecuteScalar()
            If ColIntegrationCode Is Nothing Then ColIntegrationCode = ""
            ' return integration code
            Return ColIntegrationCode.ToString()
        Catch Ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Accepts a comma-separated sort list in which each item is one known temp-table column,
    ''' optionally followed by ASC or DESC, in any letter case, and returns the text unchanged. For
    ''' example, "name desc, Stems" passes, while "Price" or "Name DESC X" throws ArgumentException.
    ''' Null or empty text is returned as is, so the callers fall back to RecipeId.
    ''' </summary>
    Private Shared Function CheckedSortBy(ByVal SortBy As String) As String
        If String.IsNullOrEmpty(SortBy) Then Return SortBy
        Dim Columns As String() = {"ProductId", "Name", "Pack", "RecipeId", "Stems", "IsCombo"}
        For Each Part As String In SortBy.Split(","c)
            ' Spaces and tabs both separate words and empty entries are dropped, so extra
            ' whitespace around a column name is allowed.
            Dim Words As String() = Part.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            ' An empty item, such as the one after the trailing comma in "Name,", has zero words
            ' and is rejected.
            If Words.Length = 0 OrElse Words.Length > 2 _
                OrElse Not Array.Exists(Columns, Function(Column As String) String.Equals(Column, Words(0), StringComparison.OrdinalIgnoreCase)) _
                OrElse (Words.Length = 2 AndAlso Not IsSortDirection(Words(1))) Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
        Next
        Return SortBy
    End Function

    ''' <summary>
    ''' Allows null, empty, or ASC/DESC after trimming, but returns the untrimmed original, which
    ''' the callers then append to the SQL text.
    ''' </summary>
    Private Shared Function CheckedSortMode(ByVal SortMode As String) As String
        If String.IsNullOrEmpty(SortMode) OrElse IsSortDirection(SortMode.Trim()) Then Return SortMode
        Throw New ArgumentException("Invalid sort mode.", "SortMode")
    End Function

    ''' <summary>
    ''' The comparison is ordinal and ignores case, so "asc" and "Desc" both count as directions.
    ''' </summary>
    Private Shared Function IsSortDirection(ByVal Value As String) As Boolean
        Return String.Equals(Value, "ASC", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Value, "DESC", StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

End Class
