' Reads and updates box data and product recipes for one company, building SQL text by
' concatenation and running reads through GetDataTable. Writes open their own SqlConnection from
' mstrConnectionString. Every box query filters by CompanyId, and per-product work picks a flag or
' overhead column from the ProductTypes value. A recipe pairs a flower recipe (rows of type,
' grade, color, variety and stems) with a hardgood recipe (rows of type, hardgood and quantity).
' InsertRecipe and UpdateRecipe first ask FindFlowerRecipe and FindHardgoodRecipe for stored
' sub-recipes with identical rows and reuse them when found; otherwise they take ids from
' GetNextID and insert new rows inside one transaction that is rolled back on error.
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.Text
Imports JalriNo.Enums
Imports JalriNo.GS1.Controller

Partial Public Class DataManagerProducts
  Inherits DataManagerCommon

#Region " Boxes "

  ''' <summary>
  ''' Returns every column of the company's boxes, optionally narrowed to one box type, sorted by a
  ''' column the caller names. SortBy is wrapped in brackets with any "]" doubled, so it is read as
  ''' a single column name; a name that is not a column makes the query fail.
  ''' </summary>
  Public Function GetBoxes(CompanyId As Integer, BoxTypeId As Integer, SortBy As String,
                           SortMode As String) As DataTable
    Dim dtBoxes As DataTable
    Dim strSql As String

    strSql = "SELECT * FROM tblBoxes"
    strSql = strSql & " WHERE CompanyId = " & CompanyId.ToString
    ' -1 is the "all box types" value; any other number, including 0, adds an exact BoxTypeId
    ' filter.
    If BoxTypeId <> -1 Then
      strSql = strSql & " AND BoxTypeId = " & BoxTypeId.ToString
    End If
    ' Only a SortMode equal to "DESC" after trimming and upper-casing sorts descending: " desc "
    ' gives DESC, while "descending", empty text or Nothing give ASC.
    strSql = strSql & " ORDER BY [" & Replace(SortBy, "]", "]]") & "] " & If(UCase(Trim(SortMode)) = "DESC", "DESC", "ASC")
    dtBoxes = GetDataTable(strSql)

    Return dtBoxes
  End Function

  ''' <summary>
  ''' Lists the code, name and dimensions of the company's boxes usable for one product type,
  ''' optionally limited to one box type (-1 meaning any), ordered by name.
  ''' </summary>
  Public Function GetBoxes(CompanyId As Integer, ProductId As ProductTypes, BoxTypeId As Integer) As DataTable
    Dim strSql As String

    strSql = "SELECT BoxCode, Name, Length, Width, Height "
    strSql = strSql & " FROM tblBoxes WHERE CompanyId = " & CompanyId.ToString

    ' Each listed product type adds a filter on its own flag column equal to 1. A ProductTypes
    ' value not listed here adds no flag filter, so all of the company's boxes qualify. Bulk is
    ' bracketed because BULK is a reserved word in T-SQL.
    Select Case ProductId
      Case ProductTypes.Arrangement
        strSql = strSql & " AND Arrangement = 1"
      Case ProductTypes.Bouquet
        strSql = strSql & " AND Bouquet = 1"
      Case ProductTypes.Bulk
        strSql = strSql & " AND [Bulk] = 1"
      Case ProductTypes.Consumer
        strSql = strSql & " AND Consumer = 1"
      Case ProductTypes.RoseBouquet
        strSql = strSql & " AND RoseBouquet = 1"
    End Select

    If BoxTypeId <> -1 Then
      strSql = strSql & " AND BoxTypeId = " & BoxTypeId.ToString
    End If

    strSql = strSql & " ORDER BY Name"
    Return GetDataTable(strSql)
  End Function
  ''' <summary>
  ''' Uses the same product-type filtering as the overload above, but has no box-type filter.
  ''' </summary>
  Public Function GetBoxes(CompanyId As Integer, ProductId As ProductTypes) As DataTable
    Dim strSql As String

    strSql = "SELECT BoxCode, Name, BoxCode, Length, Width, Height "
    strSql = strSql & " FROM tblBoxes WHERE CompanyId = " & CompanyId.ToString

    Select Case ProductId
      Case ProductTypes.Arrangement
        strSql = strSql & " AND Arrangement = 1"
      Case ProductTypes.Bouquet
        strSql = strSql & " AND Bouquet = 1"
      Case ProductTypes.Bulk
        strSql = strSql & " AND [Bulk] = 1"
      Case ProductTypes.Consumer
        strSql = strSql & " AND Consumer = 1"
      Case ProductTypes.RoseBouquet
        strSql = strSql & " AND RoseBouquet = 1"
    End Select

    strSql = strSql & " ORDER BY Name"
    Return GetDataTable(strSql)
  End Function

  ' Retrieves boxes
  Public Function GetBoxCodes(CompanyId As Integer) As DataTable
    Dim strSql As String

    ' Trailing spaces are stripped from each code in the result, and rows come back sorted by
    ' code.
    strSql = "SELECT RTRIM(BoxCode) AS BoxCode FROM tblBoxes"
    strSql = strSql & " WHERE CompanyId = " & CompanyId.ToString
    strSql = strSql & " ORDER BY BoxCode"
    Return GetDataTable(strSql)
  End Function

  Public Function GetBox(CompanyId As Integer, BoxCode As String) As DataTable
    Dim strSql As String

    ' Single quotes in BoxCode are doubled so the code is matched as a literal; for example, A'1
    ' becomes 'A''1'. The result has zero rows when the company has no such box.
    strSql = "SELECT * FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
    strSql = strSql & " AND CompanyId = " & CompanyId.ToString
    Return GetDataTable(strSql)
  End Function

  ' Retrieve Boxes BoxCode with their Sizes.
  Public Function GetBoxSizes(CompanyId As Integer) As DataTable
    Dim strSql As String

    strSql = "SELECT BoxCode, Length, Width, Height FROM tblBoxes"
    strSql = strSql & " WHERE CompanyId = " & CompanyId.ToString
    ' Sorted with the smallest length first, and ties broken by width and then height.
    strSql = strSql & " ORDER BY [Length], [Width], [Height]"
    Return GetDataTable(strSql)
  End Function

  ''' <summary>
  ''' Writes one per-product overhead cost onto a single box of the company. ProductId is compared
  ''' with the ProductTypes values to pick the column.
  ''' </summary>
  Public Sub SetOverhead(CompanyId As Integer, BoxCode As String, ProductId As Integer,
                         Cost As Single)
    Dim conSql As New SqlConnection(mstrConnectionString)
    Dim cmdSql As New SqlCommand
    Dim strSql As String

    conSql.Open()

    Try

      With cmdSql
        .Connection = conSql
        .CommandType = CommandType.Text

        Select Case ProductId
          Case ProductTypes.Arrangement
            ' InvariantCulture keeps a dot as the decimal separator so SQL reads the number
            ' correctly; for example, 1.5 is written as 1.5 rather than 1,5 under a comma-decimal
            ' culture.
            strSql = "UPDATE tblBoxes SET ArrangementOverhead = " & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
          Case ProductTypes.Bouquet
            strSql = "UPDATE tblBoxes SET BouquetOverhead = " & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
          Case ProductTypes.Bulk
            strSql = "UPDATE tblBoxes SET BulkOverhead = " & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
          Case ProductTypes.Consumer
            strSql = "UPDATE tblBoxes SET ConsumerOverhead = " & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
          Case ProductTypes.RoseBouquet
            strSql = "UPDATE tblBoxes SET RoseBouquetOverhead = " & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Select

        ' Both the box code and the company id must match, so only that company's box changes. A
        ' code that matches nothing updates zero rows without an error.
        strSql = strSql & " WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "' AND CompanyId = " & CompanyId.ToString

        .CommandText = strSql
        .ExecuteNonQuery()
      End With
    Catch ex As Exception
      ' Rethrows to the caller, and the Finally still closes and disposes the connection and
      ' command.
      Throw ex
    Finally
      conSql.Close()
      cmdSql.Dispose()
      conSql.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Reads the overhead column for the given product type from one box. Returns 0 when the company
  ''' has no box with that code.
  ''' </summary>
  Public Function GetOverhead(CompanyId As Integer, BoxCode As String,
                              ProductId As ProductTypes) As Single
    Dim intOverhead As Single = 0
    Dim dtOverhead As New DataTable
    Dim strSql As String

    Select Case ProductId
      Case ProductTypes.Arrangement
        strSql = "SELECT ArrangementOverhead FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
      Case ProductTypes.Bouquet
        strSql = "SELECT BouquetOverhead FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
      Case ProductTypes.Bulk
        strSql = "SELECT BulkOverhead FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
      Case ProductTypes.Consumer
        strSql = "SELECT ConsumerOverhead FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
      Case ProductTypes.RoseBouquet
        strSql = "SELECT RoseBouquetOverhead FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
    End Select

    strSql = strSql & " AND CompanyId = " & CompanyId.ToString

    dtOverhead = GetDataTable(strSql)
    ' Rows(0)(0) is the single selected overhead column, and it is converted to Single on
    ' assignment.
    If dtOverhead.Rows.Count > 0 Then
      intOverhead = dtOverhead.Rows(0)(0)
    End If

    Return intOverhead
  End Function

  ''' <summary>
  ''' The box cost is the sum of Cost times Quantity over the box's cardboard lines plus the same
  ''' sum over its hardgood lines, read by two separate queries.
  ''' </summary>
  Public Function GetBoxCost(CompanyId As Integer, BoxCode As String) As Single
    Dim intCost As Single = 0
    Dim dt As DataTable

    ' Materials Cost
    Dim strSql As String
    strSql = "SELECT SUM(Cost * Quantity) AS Cost FROM qryBoxesAndCardboards WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
    strSql = strSql & " AND CompanyId = " & CompanyId.ToString

    dt = GetDataTable(strSql)
    ' SUM with no matching rows still returns one row whose value is NULL, so Rows(0) exists and
    ' the DBNull check skips the add. For example, cardboards at 2.50 and no hardgoods give 2.50.
    If dt.Rows(0)("Cost") IsNot DBNull.Value Then intCost += dt.Rows(0)("Cost")

    dt.Clear()
    ' dt is replaced by the second query's table, so the Clear above only empties the first
    ' result.
    strSql = "SELECT SUM(Cost * Quantity) AS Cost FROM qryBoxesAndHardgoods WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
    strSql = strSql & " AND CompanyId = " & CompanyId.ToString

    dt = GetDataTable(strSql)

    ' Make sure that that is not NULL or Nothing
    If dt.Rows(0)("Cost") IsNot DBNull.Value Then intCost += dt.Rows(0)("Cost")
    dt.Dispose()

    Return intCost
  End Function

#End Region


#Region " Recipe "

  ''' <summary>
  ''' Saves a recipe for the company, reusing stored flower and hardgood sub-recipes that have
  ''' identical rows. RecipeId is ByRef: on success it holds the new id and on a failed write it
  ''' holds -1. When a recipe with the same pair of sub-recipes already exists, it holds that
  ''' recipe's id and nothing is written.
  ''' </summary>
  Public Function InsertRecipe(CompanyId As Integer, ByRef RecipeId As Integer, ByRef ProductId As Integer, Name As String,
                               BoxCode As String, Pack As Integer, SeasonId As Integer,
                               dtFlowers As DataTable, dtHardgoods As DataTable,
                               ModifiedBy As String, CollectionId As Integer, Specifications As String) As Boolean
    Dim bolResult = False
    Dim strSql As String
    Dim intFlowerRecipeId, intHardgoodRecipeId As Integer
    Dim dt As New DataTable

    Dim drRecipe As DataRow
    Dim bolNewFlowerRecipe As Boolean = False
    Dim bolNewHardgoodRecipe As Boolean = False
    Dim RecipeExists As Boolean = False
    Dim NewId As Integer

    Dim conSql As New SqlConnection(mstrConnectionString)
    Dim cmdSql As New SqlCommand
    conSql.Open()

    ' Find Flower Recipes
    intFlowerRecipeId = FindFlowerRecipe(dtFlowers)
    ' -1 from FindFlowerRecipe means there is no stored match, so a fresh id is taken and the flag
    ' makes the insert below write the rows.
    If intFlowerRecipeId = -1 Then
      bolNewFlowerRecipe = True
      intFlowerRecipeId = GetNextID("tblFlowerRecipes", "FlowerRecipeId")
    End If

    ' Find Hardgoods Recipes
    intHardgoodRecipeId = FindHardgoodRecipe(dtHardgoods)
    If intHardgoodRecipeId = -1 Then
      bolNewHardgoodRecipe = True
      intHardgoodRecipeId = GetNextID("tblHardgoodRecipes", "HardgoodRecipeId")
    End If

    ' A stored recipe can only exist when both sub-recipes were reused, because a newly allocated
    ' sub-recipe id has no tblRecipes row referencing it.
    If bolNewFlowerRecipe = False And bolNewHardgoodRecipe = False Then
      strSql = "SELECT RecipeId, ProductId FROM tblRecipes"
      strSql = strSql & " WHERE FlowerRecipeId = " & intFlowerRecipeId.ToString
      strSql = strSql & " AND HardgoodRecipeId = " & intHardgoodRecipeId.ToString
      dt = GetDataTable(strSql)
      ' When no recipe uses the pair, Rows(0) throws and the Catch turns that into RecipeExists =
      ' False, so a new recipe row is inserted over the existing sub-recipes.
      Try
        RecipeId = dt.Rows(0)("RecipeId")
        RecipeExists = True
      Catch
        RecipeExists = False
      End Try
      dt.Dispose()
    End If

    If Not RecipeExists Then
      Dim trans As SqlTransaction

      trans = conSql.BeginTransaction
      cmdSql.Connection = conSql
      cmdSql.CommandType = CommandType.Text
      cmdSql.Transaction = trans

      ' The recipe id is the larger of GetNextID's values for tblRecipes and tblCombos, so a new
      ' recipe id is never below the next combo id. For example, 120 and 135 give 135.
      RecipeId = GetNextID("tblRecipes", "RecipeId")
      NewId = GetNextID("tblCombos", "ComboId")

      If NewId > RecipeId Then RecipeId = NewId

      Try
        ' Insert in tblFlowerRecipes
        If bolNewFlowerRecipe Then
          If dtFlowers IsNot Nothing Then
            For Each drRecipe In dtFlowers.Rows
              ' Rows with zero or negative Stems are not stored, so they are not part of the saved
              ' flower recipe.
              If drRecipe("Stems") > 0 Then
                strSql = "INSERT INTO tblFlowerRecipes (FlowerRecipeId, TypeId, GradeId, ColorId, VarietyId, Stems) VALUES "
                strSql = strSql & "(" & intFlowerRecipeId.ToString & "," & drRecipe("TypeId") & "," & drRecipe("GradeId") & "," &
                         drRecipe("ColorId") & "," & drRecipe("VarietyId") & "," & drRecipe("Stems") & ")"
                cmdSql.CommandText = strSql
                cmdSql.ExecuteNonQuery()
              End If
            Next
          End If
        End If

        ' Insert Hardgoods Recipe in tblHardgoodRecipes
        If bolNewHardgoodRecipe Then
          If dtHardgoods IsNot Nothing Then
            For Each drRecipe In dtHardgoods.Rows
              ' Hardgood rows with a Quantity of zero or less are likewise skipped. Type is text,
              ' so its quotes are doubled.
              If drRecipe("Quantity") > 0 Then
                strSql = "INSERT INTO tblHardgoodRecipes (HardgoodRecipeId, Type, HardgoodId, Quantity) VALUES "
                strSql = strSql & "(" & intHardgoodRecipeId.ToString & ",'" & Replace(drRecipe("Type").ToString, "'", "''") & "'," & drRecipe("HardgoodId") &
                         "," & drRecipe("Quantity") & ")"
                cmdSql.CommandText = strSql
                cmdSql.ExecuteNonQuery()
              End If
            Next
          End If
        End If


        ' This query runs on the same transaction, so it counts the rows just inserted. ISNULL
        ' makes an empty flower recipe total 0 rather than NULL; for example, rows of 10 and 5
        ' stems give 15, which is stored in tblRecipes.Stems.
        strSql = "SELECT Stems = ISNULL(SUM(Stems), 0) FROM tblFlowerRecipes WHERE FlowerRecipeId = " & intFlowerRecipeId.ToString
        cmdSql.CommandText = strSql
        Dim flowerRecipeStems As Integer = cmdSql.ExecuteScalar

        ' Insert in tblRecipes
        strSql = "INSERT INTO tblRecipes (CompanyId, RecipeId, FlowerRecipeId, HardgoodRecipeId, Name, BoxCode, Pack," &
                 " ProductId, DateModified, SeasonId, ModifiedBy, CollectionId, Specifications, Stems)"
        ' Quotes in Name are replaced by a backtick rather than doubled, so Rose's Mix is stored
        ' as Rose`s Mix. BoxCode, ModifiedBy and Specifications keep their quotes by doubling.
        ' DateModified is written as eight-digit yyyyMMdd text.
        strSql = strSql & " VALUES (" & CompanyId.ToString & "," & RecipeId.ToString & "," & intFlowerRecipeId.ToString & "," &
                 intHardgoodRecipeId.ToString & ",'" & Name.Replace("'", "`") & "','"
        strSql = strSql & Replace(BoxCode, "'", "''") & "'," & Pack.ToString & "," & ProductId.ToString & ", '" &
                 DateTime.Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'," & SeasonId.ToString & ",'" & Replace(ModifiedBy, "'", "''") & "',"
        strSql = strSql & CollectionId.ToString & ",'" & Replace(Specifications, "'", "''") & "'"
        strSql = strSql & "," & flowerRecipeStems.ToString
        strSql = strSql & ")"

        cmdSql.CommandText = strSql
        cmdSql.ExecuteNonQuery()

        trans.Commit()
        bolResult = True
      Catch ex As Exception
        ' rollback the transaction
        trans.Rollback()
        ' Any failure undoes the whole transaction, so no partial sub-recipe rows remain, and
        ' RecipeId is set to -1.
        RecipeId = -1
        bolResult = False
      Finally
        conSql.Close()
        trans.Dispose()
        cmdSql.Dispose()
        conSql.Dispose()
      End Try

      Return bolResult
    Else        ' recipe already exits
      conSql.Close()
      cmdSql.Dispose()
      conSql.Dispose()
    End If

  End Function

  ''' <summary>
  ''' Points an existing recipe at matching or new sub-recipes, rewrites its fields, and then
  ''' refreshes the stem counts on order lines that use it. If a different recipe already holds the
  ''' same pair of sub-recipes, RecipeId is switched to it (ByRef, so the caller sees this), nothing
  ''' is written, and the result is False.
  ''' </summary>
  Public Function UpdateRecipe(ByRef RecipeId As Integer, ProductId As ProductTypes, Name As String,
                               BoxCode As String, Pack As Integer, SeasonId As Integer,
                               dtFlowers As DataTable, dtHardgoods As DataTable,
                               ModifiedBy As String, CollectionId As Integer, Specifications As String) As Boolean
    Dim ok As Boolean = False
    Dim strSql As String
    Dim intFlowerRecipeId, intHardgoodRecipeId As Integer
    Dim dt As New DataTable

    Dim drRecipe As DataRow
    Dim bolNewFlowerRecipe As Boolean = False
    Dim bolNewHardgoodRecipe As Boolean = False
    Dim recipeExists As Boolean = False

    Dim conSql As New SqlConnection(mstrConnectionString)
    Dim cmdSql As New SqlCommand

    conSql.Open()

    ' Find Flower Recipes
    intFlowerRecipeId = FindFlowerRecipe(dtFlowers)
    If intFlowerRecipeId = -1 Then
      bolNewFlowerRecipe = True
      intFlowerRecipeId = GetNextID("tblFlowerRecipes", "FlowerRecipeId")
    End If

    ' Find Hardgoods Recipes
    intHardgoodRecipeId = FindHardgoodRecipe(dtHardgoods)
    If intHardgoodRecipeId = -1 Then
      bolNewHardgoodRecipe = True
      intHardgoodRecipeId = GetNextID("tblHardgoodRecipes", "HardgoodRecipeId")
    End If

    ' As in InsertRecipe, a duplicate is only possible when both sub-recipes were reused.
    If Not bolNewFlowerRecipe And Not bolNewHardgoodRecipe Then
      strSql = "SELECT RecipeId, ProductId FROM tblRecipes"
      strSql = strSql & " WHERE FlowerRecipeId = " & intFlowerRecipeId.ToString
      strSql = strSql & " AND HardgoodRecipeId = " & intHardgoodRecipeId.ToString

      dt = GetDataTable(strSql)
      recipeExists = False

      If dt IsNot Nothing Then
        If dt.Rows.Count > 0 Then
          ' The pair counts as a duplicate only when it belongs to a different recipe. If it is
          ' already this recipe's pair, the update still runs and rewrites the other fields.
          If RecipeId <> dt.Rows(0)("RecipeId") Then
            RecipeId = dt.Rows(0)("RecipeId")
            ProductId = dt.Rows(0)("ProductId")
            recipeExists = True
          End If
        End If
      End If

      dt.Dispose()
    End If

    If Not recipeExists Then
      Dim trans As SqlTransaction

      Try

        trans = conSql.BeginTransaction
        cmdSql.Connection = conSql
        cmdSql.CommandType = CommandType.Text
        cmdSql.Transaction = trans

        ' Insert in tblFlowerRecipes
        If bolNewFlowerRecipe Then
          If dtFlowers IsNot Nothing Then
            ' Unlike in InsertRecipe, every row is inserted here, including rows with zero Stems
            ' or Quantity.
            For Each drRecipe In dtFlowers.Rows
              strSql = "INSERT INTO tblFlowerRecipes (FlowerRecipeId, TypeId, GradeId, ColorId, VarietyId, Stems) VALUES "
              strSql = strSql & "(" & intFlowerRecipeId.ToString & "," & drRecipe("TypeId") & "," & drRecipe("GradeId") & "," &
                       drRecipe("ColorId") & "," & drRecipe("VarietyId") & "," & drRecipe("Stems") & ")"
              cmdSql.CommandText = strSql
              cmdSql.ExecuteNonQuery()
            Next
          End If
        End If

        ' Insert Hardgoods Recipe in tblHardgoodRecipes
        If bolNewHardgoodRecipe Then
          If dtHardgoods IsNot Nothing Then
            For Each drRecipe In dtHardgoods.Rows
              strSql = "INSERT INTO tblHardgoodRecipes (HardgoodRecipeId, Type, HardgoodId, Quantity) VALUES "
              strSql = strSql & "(" & intHardgoodRecipeId.ToString & ",'" & Replace(drRecipe("Type").ToString, "'", "''") & "'," & drRecipe("HardgoodId") &
                       "," & drRecipe("Quantity") & ")"

              cmdSql.CommandText = strSql
              cmdSql.ExecuteNonQuery()
            Next
          End If
        End If

        ' The total stems of the chosen flower recipe becomes the recipe's Stems. When the flower
        ' recipe was reused, this total includes the rows already stored.
        strSql = "SELECT Stems = ISNULL(SUM(Stems), 0) FROM tblFlowerRecipes WHERE FlowerRecipeId = " & intFlowerRecipeId.ToString
        cmdSql.CommandText = strSql
        Dim flowerRecipeStems As Integer = cmdSql.ExecuteScalar

        strSql = "UPDATE tblRecipes SET"
        strSql = strSql & " FlowerRecipeId = " & intFlowerRecipeId.ToString
        strSql = strSql & ", HardgoodRecipeId = " & intHardgoodRecipeId.ToString
        strSql = strSql & ", ProductId = " & CInt(ProductId).ToString
        strSql = strSql & ", Name = '" & Name.Replace("'", "`") & "'"
        strSql = strSql & ", BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
        strSql = strSql & ", Pack = " & Pack.ToString
        strSql = strSql & ", DateModified = '" & DateTime.Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        strSql = strSql & ", SeasonId = " & SeasonId.ToString
        strSql = strSql & ", ModifiedBy = '" & Replace(ModifiedBy, "'", "''") & "'"
        strSql = strSql & ", CollectionId = " & CollectionId.ToString
        strSql = strSql & ", Specifications = '" & Replace(Specifications, "'", "''") & "'"
        strSql = strSql & ", Stems = " & flowerRecipeStems.ToString
        strSql = strSql & " WHERE RecipeId = " & RecipeId.ToString

        cmdSql.CommandText = strSql
        cmdSql.ExecuteNonQuery()

        ' Sets StemsPerBunch on each product order line of this recipe to the total stems of the
        ' recipe's flower recipe, using a subquery correlated on the line's RecipeId.
        strSql = " UPDATE tblProductOrderLines SET "
        strSql = strSql & " StemsPerBunch = ("
        strSql = strSql & " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
        strSql = strSql & " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
        strSql = strSql & " WHERE RecipeId = tblProductOrderLines.RecipeId) "
        strSql = strSql & " WHERE RecipeId = " & RecipeId.ToString

        cmdSql.CommandText = strSql
        cmdSql.ExecuteNonQuery()

        ' Sets Roses on this recipe's order lines to the stems of its TypeId 15 flower rows only.
        ' When there are no such rows, the grouped subquery returns no row and Roses becomes NULL.
        strSql = "UPDATE tblOrderLines SET "
        strSql = strSql & " Roses = ("
        strSql = strSql & " SELECT SUM(tblFlowerRecipes.Stems) AS Stems"
        strSql = strSql & " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
        strSql = strSql & " WHERE RecipeId = " & RecipeId.ToString
        strSql = strSql & " AND tblFlowerRecipes.TypeId = 15"
        strSql = strSql & " GROUP BY tblRecipes.recipeId) "
        strSql = strSql & " WHERE tblOrderLines.RecipeId = " & RecipeId.ToString

        cmdSql.CommandText = strSql
        cmdSql.ExecuteNonQuery()

        ' Committing here makes the recipe row and both order-line updates visible together, while
        ' a failure in any of them rolls all of them back.
        trans.Commit()
        ok = True
      Catch ex As Exception
        ' rollback the transaction
        ProductId = -1
        trans.Rollback()
        ok = False
      Finally
        conSql.Close()
        trans.Dispose()
        cmdSql.Dispose()
        conSql.Dispose()
      End Try
    Else
      conSql.Close()
      cmdSql.Dispose()
      conSql.Dispose()
    End If
    Return ok

  End Function

  ''' <summary>
  ''' Returns the id of a stored flower recipe whose rows equal dtFlowers, or -1. dtFlowers needs
  ''' TypeId, GradeId, ColorId, VarietyId and Stems columns.
  ''' </summary>
  Private Function FindFlowerRecipe(dtFlowers As DataTable) As Integer
    Dim strSql As String
    Dim strSqlWhere As String
    Dim dtCombos As DataTable
    Dim dtSearchRecipe As New DataTable
    Dim drRecipe, drCombo As DataRow
    Dim intStems As Integer = 0
    Dim intFlowerRecipeId As Integer = -1
    Dim bolFound As Boolean = False

    ' Query to search for the recipe.
    strSql = "SELECT FlowerRecipeId FROM tblFlowerRecipes WHERE "

    ' Sums the input stems for the total check below and ORs together one exact-match clause per
    ' input row.
    For Each drRecipe In dtFlowers.Rows
      intStems += drRecipe("Stems")
      strSqlWhere &= "("
      strSqlWhere &= "TypeId = " & drRecipe("TypeId")
      strSqlWhere &= " AND GradeId = " & drRecipe("GradeId")
      strSqlWhere &= " AND ColorId = " & drRecipe("ColorId")
      strSqlWhere &= " AND VarietyId = " & drRecipe("VarietyId")
      strSqlWhere &= " AND Stems = " & drRecipe("Stems")
      strSqlWhere &= ") OR "
    Next

    ' Cuts the trailing "OR" the loop leaves, so "(...) OR " becomes "(...) ". An empty
    ' dtFlowers matches no stored recipe.
    If dtFlowers.Rows.Count = 0 Then Return -1
    ' The early return must come first, because with no rows strSqlWhere is still Nothing. Len
    ' would then give 0 and Left would be asked for -3 characters, which throws.
    strSqlWhere = Microsoft.VisualBasic.Left(strSqlWhere, Len(strSqlWhere) - 3)
    strSql &= strSqlWhere
    strSql &= " GROUP BY FlowerRecipeId"

    ' GROUP BY yields each flower recipe id that shares at least one row with the input, and these
    ' ids are the candidates.
    dtCombos = GetDataTable(strSql)

    ' Each candidate must contain every input row. The first candidate that does, and whose stem
    ' total also matches, is kept by Exit For.
    For Each drCombo In dtCombos.Rows
      intFlowerRecipeId = drCombo("FlowerRecipeId")
      bolFound = True
      For Each drRecipe In dtFlowers.Rows

        strSql = "SELECT Stems FROM tblFlowerRecipes WHERE "
        strSql = strSql & "FlowerRecipeId = " & intFlowerRecipeId.ToString
        strSql = strSql & " AND ("
        strSql = strSql & "TypeId = " & drRecipe("TypeId")
        strSql = strSql & " AND GradeId = " & drRecipe("GradeId")
        strSql = strSql & " AND ColorId = " & drRecipe("ColorId")
        strSql = strSql & " AND VarietyId = " & drRecipe("VarietyId")
        strSql = strSql & " AND Stems = " & drRecipe("Stems")
        strSql = strSql & ")"

        dtSearchRecipe.Clear()
        dtSearchRecipe = GetDataTable(strSql)

        ' One missing row disqualifies the candidate, and the remaining input rows are not queried
        ' for it.
        If dtSearchRecipe.Rows.Count = 0 Then
          bolFound = False
          Exit For
        End If
      Next

      ' Found all recipes in the DB
      If bolFound Then

        ' Check Total Stems
        strSql = "SELECT SUM(Stems) AS Stems FROM tblFlowerRecipes WHERE FlowerRecipeId = " & intFlowerRecipeId.ToString
        dtSearchRecipe.Clear()
        dtSearchRecipe = GetDataTable(strSql)

        ' Comparing totals rules out candidates with extra rows. For example, input rows of 10 + 5
        ' = 15 stems are rejected against a candidate holding those rows plus a 3-stem row (18).
        If dtSearchRecipe.Rows(0)("Stems") = intStems Then
          Exit For
        Else
          bolFound = False
        End If
      End If
    Next

    ' bolFound is False here when there were no candidates or every candidate failed. -1 then
    ' replaces the last candidate id left in intFlowerRecipeId.
    If bolFound = False Then intFlowerRecipeId = -1

    dtCombos.Dispose()
    dtSearchRecipe.Dispose()

    Return intFlowerRecipeId
  End Function


  ''' <summary>
  ''' Works like FindFlowerRecipe for hardgoods: every input row must match on Type, HardgoodId and
  ''' Quantity, and the total Quantity must match. Returns the stored id, or -1.
  ''' </summary>
  Private Function FindHardgoodRecipe(dtHardgoods As DataTable) As Integer
    Dim strSql As String
    Dim strSqlWhere As String
    Dim dtCombos As DataTable
    Dim dtSearchRecipe As New DataTable
    Dim drRecipe, drCombo As DataRow
    Dim intQty As Integer = 0
    Dim intHardgoodRecipeId As Integer = -1
    Dim bolFound As Boolean = False

    ' Query to search for the recipe.
    strSql = "SELECT HardgoodRecipeId FROM tblHardgoodRecipes WHERE "

    For Each drRecipe In dtHardgoods.Rows
      intQty += drRecipe("Quantity")
      strSqlWhere &= "("
      ' Type is text, so it is quoted with doubled single quotes, as in the inserts.
      strSqlWhere &= "Type = '" & Replace(drRecipe("Type").ToString, "'", "''") & "'"
      strSqlWhere &= " AND HardgoodId = " & drRecipe("HardgoodId")
      strSqlWhere &= " AND Quantity = " & drRecipe("Quantity")
      strSqlWhere &= ") OR "
    Next

    ' Cuts the trailing "OR" the same way. An empty dtHardgoods matches no stored recipe.
    If dtHardgoods.Rows.Count = 0 Then Return -1
    ' Trims three characters the same way, and the early return again keeps Left from receiving a
    ' negative length.
    strSqlWhere = Microsoft.VisualBasic.Left(strSqlWhere, Len(strSqlWhere) - 3)
    strSql &= strSqlWhere
    strSql &= " GROUP BY HardgoodRecipeId"

    dtCombos = GetDataTable(strSql)

    For Each drCombo In dtCombos.Rows
      intHardgoodRecipeId = drCombo("HardgoodRecipeId")
      bolFound = True

      For Each drRecipe In dtHardgoods.Rows

        strSql = "SELECT Quantity FROM tblHardgoodRecipes WHERE "
        strSql = strSql & "HardgoodRecipeId = " & intHardgoodRecipeId.ToString
        strSql = strSql & " AND ("
        strSql = strSql & "Type = '" & Replace(drRecipe("Type").ToString, "'", "''") & "'"
        strSql = strSql & " AND HardgoodId = " & drRecipe("HardgoodId")
        strSql = strSql & " AND Quantity = " & drRecipe("Quantity")
        strSql = strSql & ")"

        dtSearchRecipe.Clear()
        dtSearchRecipe = GetDataTable(strSql)

        If dtSearchRecipe.Rows.Count = 0 Then
          bolFound = False
          Exit For
        End If
      Next

      ' Found all recipes in the DB
      If bolFound Then
        ' Check Total Quantity
        strSql = "SELECT SUM(Quantity) AS Quantity FROM tblHardgoodRecipes WHERE HardgoodRecipeId = " & intHardgoodRecipeId.ToString
        dtSearchRecipe.Clear()
        dtSearchRecipe = GetDataTable(strSql)

        ' The total quantity must equal the input sum, so a stored recipe with extra items is not
        ' reused. For example, input quantities of 2 + 1 = 3 are rejected against a stored total
        ' of 4.
        If dtSearchRecipe.Rows(0)("Quantity") = intQty Then
          Exit For
        Else
          bolFound = False
        End If
      End If
    Next

    ' -1 is returned when no candidate passed both checks.
    If bolFound = False Then intHardgoodRecipeId = -1

    dtCombos.Dispose()
    dtSearchRecipe.Dispose()

    Return intHardgoodRecipeId
  End Function

#End Region

End Class
