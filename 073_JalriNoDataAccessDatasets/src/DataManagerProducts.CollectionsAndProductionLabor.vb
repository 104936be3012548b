' Reads and writes product data on SQL Server: collections and their season links,
' per-product-type labor, the extra and repair labor lists, hardgood type names, per-product labor
' extras, recomputed flower costs per product box, and stem ranges. Each method builds its SQL
' text and then either reads through the inherited GetDataTable or opens, uses and disposes its
' own SqlConnection. Writes that span several statements run in one transaction, so they either
' all commit or all roll back. The Boolean writers turn any exception into False. The readers that
' open their own connection pass errors on to the caller. Caller-supplied sort input always goes
' through OrderByClause before it reaches an ORDER BY.
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

    ''' <summary>
    ''' Builds the text that follows ORDER BY from caller input. Only a comma-separated list of
    ''' names made of word characters, dots and brackets passes, each name optionally followed by
    ''' ASC or DESC. Anything else, including Nothing or an empty string, becomes "1", which orders
    ''' by the first selected column. For example, SortBy "Name DESC, Id" with SortMode "asc" gives
    ''' "Name DESC, Id asc", and SortBy "Name; x" gives "1 asc".
    ''' </summary>
    Private Shared Function OrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim column As String = If(SortBy, "").Trim
        Dim mode As String = If(SortMode, "").Trim
        If Not Regex.IsMatch(column, "^[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*$", RegexOptions.IgnoreCase) Then column = "1"
        ' A SortMode other than ASC, DESC or empty is dropped rather than rejecting the whole
        ' clause.
        If Not Regex.IsMatch(mode, "^(ASC|DESC)?$", RegexOptions.IgnoreCase) Then mode = ""
        ' When the list already ends in a direction, the separate mode is cleared so the clause
        ' never ends with two directions. For example, "Name DESC" with mode "ASC" yields "Name
        ' DESC ".
        If Regex.IsMatch(column, "\s(ASC|DESC)$", RegexOptions.IgnoreCase) Then mode = ""
        Return column & " " & mode
    End Function

#Region "Collections"

    ''' <summary>
    ''' Removes a collection, its season links and its hold on recipes in one transaction. Returns
    ''' True on commit and False on any error, after rolling back.
    ''' </summary>
    Public Function DeleteCollection(ByVal CollectionId As Integer) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim trans As SqlTransaction

        Try
            cn.Open()
            ' All three statements share this transaction, so recipes are never left detached from
            ' a collection row that still exists, or the reverse.
            trans = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = trans
            'Set in recipes that are using this value to nothing. Collection Id to -1
            strSQL = "UPDATE tblRecipes SET CollectionId = -1"
            ' Recipes are moved to CollectionId -1 rather than deleted, so they survive the
            ' removal of their collection.
            strSQL = strSQL & " WHERE CollectionId = " & CollectionId.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            strSQL = "DELETE FROM tblProductCollections WHERE CollectionId=" & CollectionId.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            strSQL = "DELETE FROM tblCollectionsAndSeasons WHERE CollectionId=" & CollectionId.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            trans.Commit()
            DeleteCollection = True

        Catch
            ' trans is still Nothing when cn.Open fails, so there is nothing to roll back in that
            ' case.
            If trans IsNot Nothing Then trans.Rollback()
            DeleteCollection = False
        Finally
            If trans IsNot Nothing Then trans.Dispose()
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' CollectionId -2 is a special value: it ignores collections and lists every season from
    ''' tblSeasons, with the name exposed as Season. Any other id lists the season rows joined to
    ''' that collection.
    ''' </summary>
    Public Function GetCollectionSeasons(ByVal CollectionId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String
        Dim dtb As New DataTable

        If CollectionId <> -2 Then
            strSQL = "SELECT * FROM qryCollectionsAndSeasons "
            strSQL = strSQL & " WHERE CollectionId = " & CollectionId.ToString
            strSQL = strSQL & " ORDER BY " & OrderByClause(SortBy, SortMode)
        Else
            strSQL = "SELECT SeasonId, Name AS Season FROM tblSeasons "
            strSQL = strSQL & " ORDER BY " & OrderByClause(SortBy, SortMode)
        End If
        dtb = Me.GetDataTable(strSQL)
        GetCollectionSeasons = dtb

    End Function

    ''' <summary>
    ''' Writes NewStatus into Active exactly as given. The statement filters only by CollectionId,
    ''' so an unknown id updates no row and still returns True.
    ''' </summary>
    Public Function ActivateCollection(ByVal CollectionId As Integer, ByVal NewStatus As Int32) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand

        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text

            strSQL = "UPDATE tblProductCollections SET Active = " & NewStatus.ToString
            strSQL = strSQL & " WHERE CollectionId = " & CollectionId.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            ActivateCollection = True

        Catch
            ActivateCollection = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Creates a collection row and one link row per season in a single transaction. On success the
    ''' new id is in CollectionId.
    ''' </summary>
    Public Function InsertCollection(ByVal CompanyId As Integer, ByRef CollectionId As Integer, ByVal Name As String, ByVal CreatedBy As String, ByVal Seasons() As Integer, ByVal Comments As String) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim trans As SqlTransaction
        Dim i As Int32
        ' yyyyMMdd is read the same by SQL Server under any culture or date format.
        Dim CreatedDate As String = Date.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        ' The id is taken and assigned to the ByRef argument before the transaction opens, so the
        ' caller's variable changes even when the method later returns False.
        CollectionId = Me.GetNextID("tblProductCollections", "CollectionId")
        ' The statement below puts no quotes around these values, so each one is passed through
        ' FormatToSQL before it is spliced in as a literal. This includes the formatted date.
        FormatToSQL(Name)
        FormatToSQL(CreatedDate)
        FormatToSQL(CreatedBy)
        FormatToSQL(Comments)
        Try
            cn.Open()
            trans = cn.BeginTransaction
            cm.Connection = cn
            cm.Transaction = trans
            cm.CommandType = CommandType.Text

            strSQL = "INSERT INTO tblProductCollections (CompanyId, CollectionId, Name, CreatedBy, DateCreated, Comments) VALUES "
            strSQL = strSQL & "(" & CompanyId.ToString & "," & CollectionId.ToString & "," & Name & "," & CreatedBy
            strSQL = strSQL & "," & CreatedDate & "," & Comments & ")"
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            ' A Nothing or empty Seasons array creates a collection with no links. Each element
            ' becomes its own INSERT, in array order, with repeats inserted as given.
            If Seasons IsNot Nothing Then
                For i = 0 To Seasons.Length - 1
                    strSQL = "INSERT INTO tblCollectionsAndSeasons (CollectionId, SeasonId) VALUES "
                    strSQL = strSQL & "(" & CollectionId.ToString & "," & Seasons(i).ToString & ")"
                    cm.CommandText = strSQL
                    cm.ExecuteNonQuery()
                Next
            End If
            trans.Commit()
            InsertCollection = True

        Catch
            ' Any failed statement rolls back the collection row together with every link already
            ' inserted.
            If trans IsNot Nothing Then trans.Rollback()
            InsertCollection = False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates the name and comments of a collection that must also match CompanyId. It then
    ''' replaces the season links wholesale, all inside one transaction.
    ''' </summary>
    Public Function UpdateCollection(ByVal CompanyId As Integer, ByVal CollectionId As Integer, ByVal Name As String, ByVal Seasons() As Integer, ByVal Comments As String) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim trans As SqlTransaction
        Dim i As Integer

        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cm.Connection = cn
            cm.Transaction = trans
            cm.CommandType = CommandType.Text

            strSQL = "UPDATE tblProductCollections SET"
            strSQL = strSQL & " Name = " & Name
            strSQL = strSQL & ", Comments = " & Comments
            strSQL = strSQL & " WHERE CollectionId = " & CollectionId.ToString
            strSQL = strSQL & " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            ' Links are deleted and rebuilt rather than compared, so Seasons must hold the full
            ' new set. Passing Nothing leaves the collection with no seasons.
            strSQL = "DELETE FROM tblCollectionsAndSeasons WHERE CollectionId=" & CollectionId.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()

            If Seasons IsNot Nothing Then
                For i = 0 To Seasons.Length - 1
                    strSQL = "INSERT INTO tblCollectionsAndSeasons (CollectionId, SeasonId) VALUES "
                    strSQL = strSQL & "(" & CollectionId.ToString & "," & Seasons(i).ToString & ")"
                    cm.CommandText = strSQL
                    cm.ExecuteNonQuery()
                Next
            End If
            trans.Commit()
            UpdateCollection = True

        Catch

            If trans IsNot Nothing Then trans.Rollback()
            UpdateCollection = False

        Finally

            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists every column of every collection for one company, in the order given by OrderByClause.
    ''' </summary>
    Public Function GetCollections(ByVal CompanyId As Int32, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim dtb As New DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM tblProductCollections"
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " ORDER BY " & OrderByClause(SortBy, SortMode)
        dtb = Me.GetDataTable(strSQL)
        GetCollections = dtb

    End Function

    ''' <summary>
    ''' Summarises one company's collections with a count of season rows each. Passing -1 for
    ''' SeasonId or Active turns that filter off.
    ''' </summary>
    Public Function GetCollections(ByVal CompanyId As Int32, ByVal SeasonId As Int32, ByVal Active As Int32, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim dtb As New DataTable
        Dim strSQL As String

        strSQL = "SELECT CollectionId, Collection, CreatedBy, DateCreated, Active, COUNT(SeasonId) AS Seasons"
        strSQL = strSQL & " FROM qryCollectionsAndSeasons"
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString
        ' With a season filter, the WHERE clause runs before GROUP BY, so Seasons counts only the
        ' matching rows. For example, SeasonId 5 gives 1 for each collection linked to season 5,
        ' not that collection's full season count.
        If SeasonId <> -1 Then strSQL = strSQL & " AND SeasonId = " & SeasonId.ToString
        If Active <> -1 Then strSQL = strSQL & " AND Active = " & Active.ToString
        strSQL = strSQL & " GROUP BY CollectionId, Collection, CreatedBy, DateCreated, Active"
        strSQL = strSQL & " ORDER BY " & OrderByClause(SortBy, SortMode)
        dtb = Me.GetDataTable(strSQL)
        GetCollections = dtb

    End Function

    ''' <summary>
    ''' Returns a table that holds the collection's row when the id exists and no rows otherwise.
    ''' </summary>
    Public Function GetCollection(ByVal CollectionId As Int32) As DataTable
        Dim dtb As New DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM tblProductCollections WHERE CollectionId = " & CollectionId.ToString
        dtb = Me.GetDataTable(strSQL)
        GetCollection = dtb

    End Function

    ''' <summary>
    ''' Counts the recipes plus the combos of one product type that belong to a collection.
    ''' ProductId is the ProductTypes enum cast to its integer value.
    ''' </summary>
    Public Function GetProductsInCollection(ByVal CollectionId As Int32, ByVal ProductId As ProductTypes) As Int32
        Dim strSQL As String
        Dim dtb As DataTable
        Dim dr As DataRow
        Dim iCount As Int32 = 0
        'From Recipes tblRecipes
        strSQL = "SELECT COUNT(*) AS Quantity FROM tblRecipes"
        strSQL = strSQL & " WHERE CollectionId = " & CollectionId.ToString
        strSQL = strSQL & " AND ProductId = " & CType(ProductId, Int32).ToString
        ' UNION ALL keeps both count rows even when they are equal. With plain UNION, counts 3 and
        ' 3 would merge into one row and the total would be 3 instead of 6.
        strSQL = strSQL & " UNION ALL "
        'From Combos tblCombos
        strSQL = strSQL & "SELECT COUNT(*) AS Quantity FROM tblCombos"
        strSQL = strSQL & " WHERE CollectionId = " & CollectionId.ToString
        strSQL = strSQL & " AND ProductId = " & CType(ProductId, Int32).ToString
        dtb = Me.GetDataTable(strSQL)
        ' Each row holds one COUNT, so the loop adds exactly the two partial counts.
        For Each dr In dtb.Rows
            iCount += dr("Quantity")
        Next
        GetProductsInCollection = iCount

    End Function

#End Region

#Region "Hard Goods"

    ''' <summary>
    ''' Maps a hardgood type name to the DataManagerHardgoods.HardgoodTypes value. Matching is exact
    ''' and case-sensitive after trimming. Text matching no case falls through, and the function
    ''' returns the enum's default value. A Nothing argument throws on Trim.
    ''' </summary>
    Public Shared Function GetHardgoodType(ByVal strHardgoodType As String) As DataManagerHardgoods.HardgoodTypes

        Select Case strHardgoodType.Trim
            Case "Sleeve"
                Return DataManagerHardgoods.HardgoodTypes.Sleeve
            Case "Pick"
                Return DataManagerHardgoods.HardgoodTypes.Pick
            Case "Other"
                Return DataManagerHardgoods.HardgoodTypes.Other
            Case "Container"
                Return DataManagerHardgoods.HardgoodTypes.Container
            Case "Candle"
                Return DataManagerHardgoods.HardgoodTypes.Candle
            Case "Cardboard"
                Return DataManagerHardgoods.HardgoodTypes.Cardboard
        End Select

    End Function

#End Region

#Region "Product Types"

    ''' <summary>
    ''' A recipe counts as sold as soon as any order line references it. The number of lines does
    ''' not matter.
    ''' </summary>
    Public Function IsProductSold(ByVal RecipeId As Int32) As Boolean
        Dim strSQL As String
        Dim dtb As DataTable

        strSQL = "SELECT RecipeId FROM tblOrderLines WHERE RecipeId = " & RecipeId.ToString
        dtb = Me.GetDataTable(strSQL)
        If dtb.Rows.Count = 0 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Returns every product type row unfiltered and in the order the database gives.
    ''' </summary>
    Public Function GetProductTypes() As DataTable
        Dim strSQL As String
        Dim dtb As New DataTable

        strSQL = "SELECT * FROM tblProductTypes"
        dtb = Me.GetDataTable(strSQL)
        GetProductTypes = dtb

    End Function

    ''' <summary>
    ''' Returns every production labor task row unfiltered and in the order the database gives.
    ''' </summary>
    Public Function GetProductionTasks() As DataTable

        Dim strSQL As String
        Dim dtb As New DataTable

        strSQL = "SELECT * FROM tblProductionLaborTasks"
        dtb = Me.GetDataTable(strSQL)
        GetProductionTasks = dtb

    End Function

    ''' <summary>
    ''' The return type is not declared, so the result is ExecuteScalar's Object. ISNULL turns a
    ''' stored NULL into 0. When no row matches the task, type and stem count, ExecuteScalar returns
    ''' Nothing instead.
    ''' </summary>
    Public Function GetProductTypeLaborTask(ByVal TaskId As Integer, ByVal ProductTypeId As Integer, ByVal Stems As Integer)
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand

        Try
            cn.Open()
            cm.Connection = cn
            strSQL = "SELECT ISNULL(Labor,0) AS Labor FROM tblProductTypesAndLaborTasks WHERE TaskId = " & TaskId
            strSQL += " AND ProductTypeId = " & ProductTypeId & " AND Stems = " & Stems
            cm.CommandText = strSQL
            GetProductTypeLaborTask = cm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves the labor for one task, product type and stem count by deleting any existing row and
    ''' then inserting the new one, inside one transaction.
    ''' </summary>
    Public Function InsertProductLabor(ByVal TaskId As Integer, ByVal ProductTypeId As Integer, ByVal Stems As Integer, ByVal Labor As Single) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim trans As SqlTransaction

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = trans
            'Delete record before insert.
            strSQL = "DELETE FROM tblProductTypesAndLaborTasks WHERE TaskId = " & TaskId.ToString
            strSQL = strSQL & " AND ProductTypeId = " & ProductTypeId.ToString
            strSQL = strSQL & " AND Stems = " & Stems.ToString
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            ' When Labor is zero or less, strSQL still holds the DELETE, so the second execute
            ' repeats it and no row is written. A non-positive labor therefore removes the entry.
            If Labor > 0 Then
                strSQL = "INSERT INTO tblProductTypesAndLaborTasks (TaskId, ProductTypeId, Stems, Labor) VALUES "
                strSQL = strSQL & "(" & TaskId.ToString
                strSQL = strSQL & "," & ProductTypeId.ToString & "," & Stems.ToString
                ' Formatting with the invariant culture always writes a dot as the decimal mark.
                ' Under a comma culture, 1.5 would otherwise become "1,5" and be read as two
                ' values.
                strSQL = strSQL & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
            End If
            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            trans.Commit()
            InsertProductLabor = True

        Catch
            If trans IsNot Nothing Then trans.Rollback()
            InsertProductLabor = False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

#Region "Production Labor Tasks"

#Region "Extras"

    ''' <summary>
    ''' Returns every labor extra, ordered by Name.
    ''' </summary>
    Public Function GetProductionLaborExtras() As DataTable
        Dim strSQL As String
        Dim dtb As New DataTable

        strSQL = "SELECT * FROM tblProductionLaborExtras"
        strSQL += " ORDER BY Name"
        dtb = Me.GetDataTable(strSQL)
        GetProductionLaborExtras = dtb

    End Function

    ''' <summary>
    ''' Adds one labor extra. The name goes through FormatToSQL to become a literal, and the labor
    ''' is written with the invariant culture so the decimal mark is a dot. Returns False on any
    ''' error.
    ''' </summary>
    Public Function InsertProductionLaborExtra(ByVal Name As String, ByVal Labor As Single) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand

        FormatToSQL(Name)

        Try

            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text

            strSQL = "INSERT INTO tblProductionLaborExtras (Name, Labor) VALUES "
            strSQL = strSQL & "(" & Name & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            InsertProductionLaborExtra = True

        Catch
            InsertProductionLaborExtra = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the name and labor of the extra with this TaskId. An unknown id changes nothing
    ''' and still returns True.
    ''' </summary>
    Public Function UpdateProductionLaborExtra(ByVal TaskId As Integer, ByVal Name As String, ByVal Labor As Single) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand

        FormatToSQL(Name)

        Try

            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text

            strSQL = "UPDATE tblProductionLaborExtras SET "
            strSQL = strSQL & "Name = " & Name
            strSQL = strSQL & ", Labor = " & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & " WHERE TaskId = " & TaskId.ToString

            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            UpdateProductionLaborExtra = True

        Catch
            UpdateProductionLaborExtra = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' cm is only created after the connection opens. If Open fails, cm is still Nothing, which is
    ''' why Finally checks it before disposing.
    ''' </summary>
    Public Function DeleteProductionLaborExtra(ByVal TaskId As Integer) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As SqlCommand

        strSQL = "DELETE FROM tblProductionLaborExtras WHERE TaskId = " & TaskId.ToString

        Try
            cn.Open()
            cm = New SqlCommand(strSQL, cn)

            cm.ExecuteNonQuery()
            DeleteProductionLaborExtra = True

        Catch
            DeleteProductionLaborExtra = False
        Finally
            cn.Close()
            If cm IsNot Nothing Then cm.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

#Region "Repairs"

    ''' <summary>
    ''' Returns every labor repair, ordered by Name.
    ''' </summary>
    Public Function GetProductionLaborRepairs() As DataTable
        Dim strSQL As String
        Dim dtb As New DataTable

        strSQL = "SELECT * FROM tblProductionLaborRepairs"
        strSQL += " ORDER BY Name"
        dtb = Me.GetDataTable(strSQL)
        GetProductionLaborRepairs = dtb

    End Function

    ''' <summary>
    ''' Adds one labor repair, following the same rules as InsertProductionLaborExtra. Returns False
    ''' on any error.
    ''' </summary>
    Public Function InsertProductionLaborRepair(ByVal Name As String, ByVal Labor As Single) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand

        FormatToSQL(Name)

        Try

            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text

            strSQL = "INSERT INTO tblProductionLaborRepairs (Name, Labor) VALUES "
            strSQL = strSQL & "(" & Name & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            InsertProductionLaborRepair = True

        Catch
            InsertProductionLaborRepair = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the name and labor of the repair with this TaskId. An unknown id changes nothing
    ''' and still returns True.
    ''' </summary>
    Public Function UpdateProductionLaborRepair(ByVal TaskId As Integer, ByVal Name As String, ByVal Labor As Single) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand

        FormatToSQL(Name)

        Try

            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text

            strSQL = "UPDATE tblProductionLaborRepairs SET "
            strSQL = strSQL & "Name = " & Name
            strSQL = strSQL & ", Labor = " & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & " WHERE TaskId = " & TaskId.ToString

            cm.CommandText = strSQL
            cm.ExecuteNonQuery()
            UpdateProductionLaborRepair = True

        Catch
            UpdateProductionLaborRepair = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' cm stays Nothing when Open fails, so Finally disposes it only when it exists.
    ''' </summary>
    Public Function DeleteProductionLaborRepair(ByVal TaskId As Integer) As Boolean
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As SqlCommand

        strSQL = "DELETE FROM tblProductionLaborRepairs WHERE TaskId = " & TaskId.ToString

        Try
            cn.Open()
            cm = New SqlCommand(strSQL, cn)

            cm.ExecuteNonQuery()
            DeleteProductionLaborRepair = True

        Catch
            DeleteProductionLaborRepair = False
        Finally
            cn.Close()
            If cm IsNot Nothing Then cm.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

#End Region

#Region "Products"

    ''' <summary>
    ''' Joins the distinct recipe ids used by a product into a comma-separated list. For example,
    ''' rows 4 and 9 give "4,9,", which is trimmed to "4,9". No rows give an empty string.
    ''' </summary>
    Private Function GetStringRecipeIds(ByVal ProductId As Integer) As String
        Dim strSQL As String
        Dim strRtn As String = ""
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader

        Try
            cn.Open()
            cm.Connection = cn
            strSQL = "SELECT DISTINCT RecipeId FROM tblProductRecipesAndBoxes WHERE ProductId=" & ProductId.ToString
            cm.CommandText = strSQL
            dr = cm.ExecuteReader
            While dr.Read
                strRtn += dr("RecipeId") & ","
            End While
            ' Only removes the trailing comma when at least one id was appended; otherwise
            ' Substring would receive a negative length.
            If strRtn <> "" Then
                strRtn = strRtn.Substring(0, strRtn.Length - 1)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If (dr IsNot Nothing) AndAlso (Not dr.IsClosed) Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return strRtn

    End Function

    ''' <summary>
    ''' Returns all rows of qryProducts, sorted through OrderByClause.
    ''' </summary>
    Public Function GetProducts(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String
        Dim dtb As DataTable

        strSQL = "SELECT * FROM qryProducts ORDER BY " & OrderByClause(SortBy, SortMode)
        dtb = Me.GetDataTable(strSQL)
        GetProducts = dtb

    End Function

    ''' <summary>
    ''' Returns the product's extra labors keyed by TaskId as a string, with the labor as a Single.
    ''' Hashtable.Add throws on a repeated key, so two rows with the same TaskId make the whole call
    ''' fail.
    ''' </summary>
    Public Function GetProductExtraLabors(ByVal ProductId As Integer) As Hashtable
        Dim retVal As New Hashtable
        Dim strSQL As String
        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader
        Dim iTaskId As Integer
        Dim fLabor As Single

        Try
            cn.Open()
            cm.Connection = cn
            strSQL = "SELECT * FROM tblProductsAndLaborExtras WHERE ProductId=" & ProductId.ToString
            cm.CommandText = strSQL
            dr = cm.ExecuteReader
            While dr.Read
                iTaskId = dr("TaskId")
                fLabor = dr("Labor")
                retVal.Add(CStr(iTaskId), fLabor)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If (dr IsNot Nothing) AndAlso (Not dr.IsClosed) Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return retVal

    End Function

#Region "Flower Costs per production"

    ''' <summary>
    ''' Recomputes the stored flower cost for every box of every product that uses this flower,
    ''' grade and color, for one season. It then returns True. Errors are not caught and reach the
    ''' caller.
    ''' </summary>
    Public Function UpdateFlowerProductCosts(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal SeasonId As Integer) As Boolean
        Dim manFlower As New DataManagerFlowers(Me.DBConnectionString)
        Dim strSQL As String
        Dim dtbProducts As DataTable
        Dim dtbBoxes As DataTable
        Dim dtbFlowerItems As DataTable
        Dim drpd As DataRow 'datarow prouctid
        Dim drpb As DataRow 'datarow product box
        Dim drf As DataRow 'datarow flower item flower
        Dim matchinFlower As Single
        Dim prodFlowerCost As Single

        'Get all productid where use the flower
        strSQL = "SELECT ProductId"
        strSQL += " FROM qryProductRecipeFlowerItems"
        strSQL += " WHERE FlowerId = " & FlowerId.ToString & " AND"
        strSQL += " GradeId = " & GradeId.ToString & " And ColorId = " & ColorId.ToString
        strSQL += " GROUP BY ProductId"
        strSQL += " ORDER BY ProductId"
        dtbProducts = Me.GetDataTable(strSQL)
        For Each drpd In dtbProducts.Rows
            'Get all boxes that are pertain to the product
            strSQL = "SELECT BoxCode"
            strSQL += " FROM tblProductsAndBoxes"
            strSQL += " WHERE ProductId = " & drpd("ProductId")
            dtbBoxes = Me.GetDataTable(strSQL)
            ' The cost of a box is rebuilt from all of its flowers, not just the changed one. For
            ' example, 10 stems at 0.5 plus 5 stems at 0.2 gives 6.
            For Each drpb In dtbBoxes.Rows
                'Get all flowers that are in the box
                strSQL = "SELECT FlowerId, GradeId, ColorId, Stems*Units AS TotalStems"
                strSQL += " FROM qryProductRecipeFlowerItems"
                strSQL += " WHERE BoxCode = '" & CStr(drpb("BoxCode")).Trim.Replace("'", "''") & "'"
                dtbFlowerItems = Me.GetDataTable(strSQL)
                prodFlowerCost = 0
                For Each drf In dtbFlowerItems.Rows
                    'Calculates the percentage of the price that can be matching with the flower
                    matchinFlower = manFlower.GetFlowerCost(CompanyId, drf("FlowerId"), drf("GradeId"), drf("ColorId"), SeasonId)
                    prodFlowerCost += drf("TotalStems") * matchinFlower
                Next
                'Update table
                strSQL = "UPDATE tblProductFlowerCosts SET FlowerCost = " & prodFlowerCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += " WHERE BoxCode = '" & CStr(drpb("BoxCode")).Trim.Replace("'", "''") & "'"
                strSQL += " AND ProductId = " & drpd("ProductId")
                strSQL += " AND SeasonId = " & SeasonId
                ' Each update commits on its own short-lived connection. If a later box fails, the
                ' boxes already updated keep their new costs.
                Using cn As New SqlConnection(Me.DBConnectionString), cm As New SqlCommand(strSQL, cn)
                    cn.Open()
                    cm.ExecuteNonQuery()
                End Using
            Next
        Next

        dtbProducts.Dispose()
        ' Only the tables from the last loop pass are still referenced here. A product list with
        ' no rows leaves these variables Nothing, hence the checks.
        If dtbBoxes IsNot Nothing Then dtbBoxes.Dispose()
        If dtbFlowerItems IsNot Nothing Then dtbFlowerItems.Dispose()

        Return True

    End Function

#End Region

#Region "Stems Ranges"

    ''' <summary>
    ''' Reads the minimum and maximum stems allowed for a box and product type. BoxCode is trimmed
    ''' and sent as a parameter, while the type id is spliced in as a number.
    ''' </summary>
    Public Function GetStemsRangeByProductBox(ByVal BoxCode As String, ByVal ProductTypeId As Integer) As Range

        Dim cn As New SqlConnection(Me.DBConnectionString)
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader
        Dim strSQL As String
        Dim rg As Range

        Try
            cn.Open()
            cm.Connection = cn
            strSQL = "SELECT MaxStems, MinStems FROM tblProductBoxesAndStemsRanges"
            strSQL = strSQL & " WHERE BoxCode=@BoxCode"
            strSQL = strSQL & " AND ProductTypeId=" & ProductTypeId.ToString

            cm.CommandText = strSQL
            cm.Parameters.AddWithValue("@BoxCode", BoxCode.Trim)
            dr = cm.ExecuteReader
            ' If several rows match, each one overwrites rg, so the last row read wins. No
            ' matching row returns rg as it was declared.
            While dr.Read
                ' A value that cannot be converted, such as a database NULL, makes the assignment
                ' throw. The bound is then set to Nothing instead of failing the whole read.
                Try
                    rg.Min = dr("MinStems")
                Catch ex As Exception
                    rg.Min = Nothing
                End Try
                Try
                    rg.Max = dr("MaxStems")
                Catch ex As Exception
                    rg.Max = Nothing
                End Try
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If (dr IsNot Nothing) AndAlso (Not dr.IsClosed) Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try

        Return rg

    End Function

#End Region

#End Region

End Class
