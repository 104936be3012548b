' Stores combos, which are sets of recipes each with a quantity, in tblCombos and tblComboRecipes,
' and lists recipes and combos for browsing. InsertCombo first asks FindCombo whether an identical
' set of recipe and quantity pairs already exists. Only when none does, it writes the master row,
' the child rows and the derived BunchesPerBox and StemsPerBox totals in one transaction.
' UpdateCombo rewrites the master row, replaces the child rows, recomputes the totals and pushes
' stem counts onto order lines that store the combo id in their RecipeId column, also in one
' transaction. The lookups and both GetRecipes overloads build SQL text, run it through
' GetDataTable and fall back to 0 or False when no row comes back.
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Enums

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns True only when a new combo was written. When FindCombo matches an existing combo,
    ''' ComboId returns that id but the result is False and ProductId is not touched. After a failed
    ''' write, ComboId is -1. Each row of dtProducts must carry Id (the recipe id), Quantity and
    ''' ProductId.
    ''' </summary>
    Public Function InsertCombo(ByVal CompanyId As Integer, ByRef ComboId As Integer, ByRef ProductId As Integer, ByVal Name As String, ByVal BoxCode As String, ByVal SeasonId As Integer, ByVal dtProducts As DataTable, ByVal ModifiedBy As String, ByVal CollectionId As Integer, ByVal Specifications As String) As Boolean

        Dim mBln As Boolean = False
        Dim Q As String

        Dim dtRecipeIds As New DataTable()
        Dim dr As DataRow

        'Create the connection and the command
        Dim InsertCN As New SqlConnection(gBDConnectionString)
        Dim InsertCM As New SqlCommand

        'First, find if any combination of products exists using the dtProducts
        ComboId = FindCombo(dtProducts)

        ' The connection is opened in both branches, so the Else branch below must close and
        ' dispose it even though it runs no command.
        InsertCN.Open()

        ' FindCombo returns -1 when no stored combo has exactly these recipe and quantity pairs.
        If ComboId = -1 Then
            'Do not create the combo if the combo already exists

            'Create the transaction and assign it to the command
            Dim trans As SqlTransaction = InsertCN.BeginTransaction()
            InsertCM.Connection = InsertCN
            InsertCM.CommandType = CommandType.Text
            InsertCM.Transaction = trans

            'Check if we have to use an already given id for the recipe
            Dim RecipeId As Integer
            RecipeId = GetNextID("tblRecipes", "RecipeId")

            ComboId = GetNextID("tblCombos", "ComboId")

            'If the recipeid is greater than the comboid
            'use that
            If RecipeId > ComboId Then
                ' The larger of the two candidates becomes the combo id, because combo ids are
                ' also looked up as recipe ids elsewhere (IsCombo, tblOrderLines.RecipeId).
                ' Example: next recipe id 120 and next combo id 95 give ComboId 120.
                ComboId = RecipeId
            End If

            'We need to figure out if all the products in the combo
            'are of the same type
            ProductId = -1
            ' ProductId ends as the common ProductId when every row agrees, 0 when the rows are
            ' mixed, and stays -1 when the table has no rows. Example: rows with 3, 3, 5 give 3,
            ' then 0 on the third row.
            For Each dr In dtProducts.Rows
                If ProductId = -1 Then
                    ProductId = dr("ProductId")
                Else
                    If dr("ProductId") <> ProductId Then
                        ProductId = 0
                        Exit For
                    End If
                End If
            Next

            Try

                'Insert into the master table
                Q = "INSERT INTO tblCombos (CompanyId, ComboId, ProductId, Name, BoxCode, DateModified, SeasonId, ModifiedBy, CollectionId, Specifications)"
                ' Only the day is stored, passed as a date parameter.
                Q = Q & " VALUES (" & CompanyId.ToString & "," & ComboId.ToString & "," & ProductId.ToString & ",@Name,@BoxCode,@DateModified," & SeasonId.ToString & ",@ModifiedBy,"
                Q = Q & CollectionId.ToString & ",@Specifications"
                Q = Q & ")"

                ' Apostrophes are stored as backquotes even though the value travels as a
                ' parameter, so saved names never contain a single quote.
                InsertCM.Parameters.AddWithValue("@Name", Name.Replace("'", "`"))
                InsertCM.Parameters.AddWithValue("@DateModified", Date.Today)
                ' A parameter whose value is Nothing counts as not supplied and makes the command
                ' fail, so Nothing strings become empty strings.
                InsertCM.Parameters.AddWithValue("@BoxCode", If(BoxCode, ""))
                InsertCM.Parameters.AddWithValue("@ModifiedBy", If(ModifiedBy, ""))
                InsertCM.Parameters.AddWithValue("@Specifications", If(Specifications, ""))
                InsertCM.CommandText = Q
                InsertCM.ExecuteNonQuery()

                If Not dtProducts Is Nothing Then
                    ' Both parameters are added once and only their values change per row. The
                    ' master-row parameters stay on the command, and the child INSERT simply does
                    ' not reference them.
                    Dim pRecipeId As SqlParameter = InsertCM.Parameters.Add("@RecipeId", SqlDbType.Int)
                    Dim pQuantity As SqlParameter = InsertCM.Parameters.Add("@Quantity", SqlDbType.Int)
                    For Each dr In dtProducts.Rows
                        'Insert into the child table
                        Q = "INSERT INTO tblComboRecipes (ComboId, RecipeId, Quantity) VALUES "
                        Q = Q & "(" & ComboId.ToString & ",@RecipeId,@Quantity)"
                        pRecipeId.Value = dr("Id")
                        pQuantity.Value = dr("Quantity")
                        InsertCM.CommandText = Q
                        InsertCM.ExecuteNonQuery()
                    Next
                End If

                ' BunchesPerBox is the sum of the child quantities just inserted, so it must run
                ' after the loop. Example: quantities 4 and 6 give 10.
                Q = "UPDATE tblCombos SET "
                Q = Q & " BunchesPerBox = ( "
                Q = Q & " SELECT SUM(Quantity) FROM tblComboRecipes WHERE ComboId = " & ComboId.ToString & ")"
                Q = Q & " WHERE ComboId = " & ComboId.ToString
                InsertCM.CommandText = Q
                InsertCM.ExecuteNonQuery()

                ' StemsPerBox multiplies each recipe's Stems by its quantity in the combo.
                ' Example: 12 stems × 4 plus 25 stems × 6 gives 198. Because of the inner join,
                ' child rows whose recipe is missing from tblRecipes add nothing.
                Q = " UPDATE tblCombos SET StemsPerBox = "
                Q = Q & "  (SELECT SUM(tblRecipes.Stems * tblComboRecipes.Quantity) "
                Q = Q & "   FROM tblRecipes INNER JOIN "
                Q = Q & "        tblComboRecipes ON tblRecipes.RecipeId = tblComboRecipes.RecipeId "
                Q = Q & "   WHERE tblComboRecipes.ComboId = tblCombos.ComboId) "
                Q = Q & " WHERE ComboId = " & ComboId.ToString
                InsertCM.CommandText = Q
                InsertCM.ExecuteNonQuery()

                'Commit the transaction
                trans.Commit()

                mBln = True

            Catch ex As Exception
                ' Rolling back undoes the master row, the child rows and the totals together.
                ' ComboId is reset so the caller cannot mistake a half-written id for a saved one.
                trans.Rollback()
                ComboId = -1
                mBln = False
            Finally
                InsertCN.Close()
                trans.Dispose()
                InsertCM.Dispose()
                InsertCN.Dispose()
            End Try

        Else
            'The combo already exists, release the connection
            InsertCN.Close()
            ' Reached when an existing combo was found. No transaction was started, so only the
            ' connection and command need releasing.
            InsertCM.Dispose()
            InsertCN.Dispose()
        End If

        Return mBln

    End Function

    ''' <summary>
    ''' Returns True when every statement commits. ProductId returns the common product of the new
    ''' rows, 0 when the rows are mixed, or -1 when there are none. dtProducts uses the same columns
    ''' as in InsertCombo. Unlike InsertCombo, no duplicate check is made against other combos.
    ''' </summary>
    Public Function UpdateCombo(ByVal ComboId As Integer, ByRef ProductId As Integer, ByVal Name As String, ByVal BoxCode As String, ByVal SeasonId As Integer, ByVal dtProducts As DataTable, ByVal ModifiedBy As String, ByVal CollectionId As Integer, ByVal Specifications As String) As Boolean

        Dim mBln As Boolean = False
        Dim Q As String

        Dim dtRecipeIds As New DataTable()
        Dim dr As DataRow

        'Create the connection and the command
        Dim UpdateCN As New SqlConnection(gBDConnectionString)
        Dim UpdateCM As New SqlCommand

        'We need to figure out if all the products in the combo
        'are of the same type
        ProductId = -1
        For Each dr In dtProducts.Rows
            If ProductId = -1 Then
                ProductId = dr("ProductId")
            Else
                If dr("ProductId") <> ProductId Then
                    ProductId = 0
                    Exit For
                End If
            End If
        Next

        For Each dr In dtProducts.Rows
            If ProductId = -1 Then
                ProductId = dr("ProductId")
            Else
                If dr("ProductId") <> ProductId Then
                    ProductId = 0
                    Exit For
                End If
            End If
        Next

        UpdateCN.Open()
        Dim trans As SqlTransaction

        Try

            'Create the transaction and assign it to the command
            trans = UpdateCN.BeginTransaction()
            UpdateCM.Connection = UpdateCN
            UpdateCM.CommandType = CommandType.Text
            UpdateCM.Transaction = trans

            'We update the master record
            Q = "UPDATE tblCombos SET"
            Q = Q & " Name = @Name"
            Q = Q & ", BoxCode = @BoxCode"
            ' The date is written as an unseparated yyyyMMdd literal, which SQL Server reads the
            ' same way under any language setting. InsertCombo passes Date.Today as a parameter
            ' instead.
            Q = Q & ", DateModified = '" & Date.Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Q = Q & ", SeasonId = " & SeasonId.ToString
            Q = Q & ", ModifiedBy = @ModifiedBy"
            Q = Q & ", CollectionId = " & CollectionId.ToString
            ' ProductId comes from the new rows, so a combo that gains a recipe of another product
            ' switches to 0.
            Q = Q & ", ProductId = " & ProductId.ToString
            Q = Q & ", Specifications = @Specifications"
            Q = Q & " WHERE ComboId = " & ComboId.ToString
            UpdateCM.Parameters.AddWithValue("@Name", Name.Replace("'", "`"))
            UpdateCM.Parameters.AddWithValue("@BoxCode", If(BoxCode, ""))
            UpdateCM.Parameters.AddWithValue("@ModifiedBy", If(ModifiedBy, ""))
            UpdateCM.Parameters.AddWithValue("@Specifications", If(Specifications, ""))
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            'Delete the products from the combination
            Q = "DELETE FROM tblComboRecipes WHERE ComboId = " & ComboId.ToString
            ' The child set is replaced wholesale rather than diffed. Because this runs inside the
            ' transaction, a failure while re-inserting restores the old rows.
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            'Insert the products again
            If Not dtProducts Is Nothing Then
                Dim pRecipeId As SqlParameter = UpdateCM.Parameters.Add("@RecipeId", SqlDbType.Int)
                Dim pQuantity As SqlParameter = UpdateCM.Parameters.Add("@Quantity", SqlDbType.Int)
                For Each dr In dtProducts.Rows
                    'Insert into the child table
                    Q = "INSERT INTO tblComboRecipes (ComboId, RecipeId, Quantity) VALUES "
                    Q = Q & "(" & ComboId.ToString & ",@RecipeId,@Quantity)"
                    pRecipeId.Value = dr("Id")
                    pQuantity.Value = dr("Quantity")
                    UpdateCM.CommandText = Q
                    UpdateCM.ExecuteNonQuery()
                Next
            End If

            ' The totals are recomputed only after the children are replaced, so they reflect the
            ' new set. The formulas are the same as in InsertCombo.
            Q = "UPDATE tblCombos SET "
            Q = Q & " BunchesPerBox = ( "
            Q = Q & " SELECT SUM(Quantity) FROM tblComboRecipes WHERE ComboId = " & ComboId.ToString & ")"
            Q = Q & " WHERE ComboId = " & ComboId.ToString
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            Q = " UPDATE tblCombos SET StemsPerBox = "
            Q = Q & "  (SELECT SUM(tblRecipes.Stems * tblComboRecipes.Quantity) "
            Q = Q & "   FROM tblRecipes INNER JOIN "
            Q = Q & "        tblComboRecipes ON tblRecipes.RecipeId = tblComboRecipes.RecipeId "
            Q = Q & "   WHERE tblComboRecipes.ComboId = tblCombos.ComboId) "
            Q = Q & " WHERE ComboId = " & ComboId.ToString
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            'Update the stems
            Q = "UPDATE tblOrderLines SET "
            ' Order lines use stems taken from tblFlowerRecipes through each recipe's
            ' FlowerRecipeId, not tblRecipes.Stems as StemsPerBox does. If no row joins, the
            ' subquery yields nothing and Stems becomes NULL.
            Q = Q & " Stems = ("
            Q = Q & " SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
            Q = Q & " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
            Q = Q & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            Q = Q & " WHERE ComboId = " & ComboId.ToString
            Q = Q & " GROUP BY tblComboRecipes.ComboId ) "
            Q = Q & "WHERE tblOrderLines.RecipeId = " & ComboId.ToString
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            'Update the price and stems
            Q = " UPDATE tblProductOrderLines SET "
            ' StemsPerBunch is total flower stems divided by total quantity. Both are cast to
            ' Float so the division is not integer division. Example: 198 stems over 10 bunches
            ' gives 19.8 before any conversion to the column type. A total quantity of zero raises
            ' a divide-by-zero error and rolls back the whole update.
            Q = Q & " StemsPerBunch = "
            Q = Q & " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
            Q = Q & " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
            Q = Q & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            Q = Q & " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
            Q = Q & " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
            Q = Q & " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
            Q = Q & " WHERE RecipeId = " & ComboId.ToString
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            ' Roses uses the same calculation as Stems, counted only over flower recipes whose
            ' TypeId is 15. A combo with none of them gets NULL.
            Q = "UPDATE tblOrderLines SET "
            Q = Q & " Roses = ("
            Q = Q & " SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems"
            Q = Q & " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
            Q = Q & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            Q = Q & " WHERE ComboId = " & ComboId.ToString
            Q = Q & " AND tblFlowerRecipes.TypeId = 15"
            Q = Q & " GROUP BY tblComboRecipes.ComboId) "
            Q = Q & "WHERE tblOrderLines.RecipeId = " & ComboId.ToString
            UpdateCM.CommandText = Q
            UpdateCM.ExecuteNonQuery()

            'Commit the transaction
            trans.Commit()

            mBln = True

        Catch ex As Exception
            ' Every statement above shares the transaction, so one failure leaves the combo and
            ' its order lines as they were.
            trans.Rollback()
            mBln = False
        Finally
            UpdateCN.Close()
            trans.Dispose()
            UpdateCM.Dispose()
            UpdateCN.Dispose()
        End Try

        Return mBln

    End Function

    ''' <summary>
    ''' Returns the id of a stored combo whose rows match every (Id, Quantity) pair of dtProducts
    ''' and whose total quantity equals theirs, or -1. It first finds candidates sharing at least
    ''' one pair, checks each pair per candidate, then compares sums to reject combos with extra
    ''' rows. Example: for A×4 and B×6 (Total 10), a combo holding A×4, B×6, C×2 sums to 12 and is
    ''' rejected. dtProducts needs at least one row.
    ''' </summary>
    Private Function FindCombo(ByVal dtProducts As DataTable) As Integer

        'Given the recipeid and quantity in each product
        'of the dtProduct, try to find if any combination already
        'exists in the tblCombos
        Dim Q As String, Where As String
        Dim dtCombos As DataTable
        Dim dtCheck As New DataTable
        Dim dr As DataRow, dParam As DataRow

        Dim Total As Integer = 0
        Dim ComboId As Integer = -1
        Dim Found As Boolean = False

        Q = "SELECT ComboId FROM tblComboRecipes WHERE "
        For Each dr In dtProducts.Rows
            Total = Total + dr("Quantity")
            ' Where starts as Nothing, which concatenation treats as an empty string.
            Where = Where & "("
            ' CInt turns the cell values into plain integers before they are spliced into the SQL
            ' text.
            Where = Where & "RecipeId = " & CInt(dr("Id")).ToString
            Where = Where & " AND Quantity = " & CInt(dr("Quantity")).ToString
            Where = Where & ") OR "
        Next
        ' Strips the trailing "OR " (three characters), leaving e.g. "(RecipeId = 5 AND Quantity =
        ' 4) OR (RecipeId = 8 AND Quantity = 6) ".
        Where = Left(Where, Len(Where) - 3)
        ' GROUP BY makes each candidate combo appear once, however many pairs it matched.
        Q = Q & Where & " GROUP BY ComboId"

        dtCombos = GetDataTable(Q)
        For Each dr In dtCombos.Rows

            ComboId = dr("ComboId")
            Found = True

            For Each dParam In dtProducts.Rows
                Q = "SELECT Quantity FROM tblComboRecipes WHERE "
                Q = Q & "ComboId = " & ComboId.ToString
                Q = Q & " AND ("
                Q = Q & "RecipeId = " & CInt(dParam("Id")).ToString
                Q = Q & " AND Quantity = " & CInt(dParam("Quantity")).ToString
                Q = Q & ")"

                dtCheck.Clear()
                dtCheck = GetDataTable(Q)
                ' One missing pair disqualifies the candidate. A combo can reach the candidate
                ' list by matching only some of the pairs.
                If dtCheck.Rows.Count = 0 Then
                    'If do not find the combination because maybe
                    'the quantity of a different combination is equal to other combination
                    'then exit from the for loop
                    Found = False
                    Exit For
                End If
            Next

            'If the combination is found, then check if the number
            'of products is equal to the quantity with which we called
            'this function
            If Found Then
                Q = "SELECT SUM(Quantity) AS Quantity FROM tblComboRecipes WHERE ComboId = " & ComboId.ToString
                dtCheck.Clear()
                dtCheck = GetDataTable(Q)
                ' Matching every pair is not enough, because the candidate may hold extra recipes.
                ' Equal total quantity rules those out. Exit For keeps the matching ComboId.
                If dtCheck.Rows(0)("Quantity") = Total Then
                    Exit For
                Else
                    Found = False
                End If

            End If

        Next

        ' ComboId still holds the last candidate tried, so it is reset when no candidate passed.
        If Not Found Then
            ComboId = -1
        End If

        dtCombos.Dispose()
        dtCheck.Dispose()

        Return ComboId

    End Function

    ''' <summary>
    ''' Combo ids share the recipe id space, so a recipe id is checked against tblCombos. An empty
    ''' result makes Rows(0) throw, and that is turned into False.
    ''' </summary>
    Public Function IsCombo(ByVal RecipeId As Integer) As Boolean

        Dim Q As Object
        Dim ComboId As Integer
        Dim dtCombos As New DataTable

        Q = "SELECT ComboId FROM tblCombos WHERE ComboId = " & RecipeId.ToString
        dtCombos = GetDataTable(Q)

        Try

            ComboId = dtCombos.Rows(0)("ComboId")
            IsCombo = True

        Catch ex As Exception
            IsCombo = False
        End Try

        dtCombos.Dispose()

    End Function

    ''' <summary>
    ''' Counts child rows, meaning distinct recipe lines, not units. COUNT always returns one row,
    ''' so an unknown id yields 0.
    ''' </summary>
    Public Function GetProductsInCombo(ByVal RecipeId As Integer) As Integer

        Dim Q As String
        Dim dtCombo As New DataTable()

        Q = "SELECT COUNT(*) AS Quantity"
        Q = Q & " FROM tblComboRecipes"
        Q = Q & " WHERE ComboId = " & RecipeId.ToString
        dtCombo = GetDataTable(Q)

        Try
            GetProductsInCombo = dtCombo.Rows(0)("Quantity")
        Catch ex As Exception
            GetProductsInCombo = 0
        End Try

    End Function

    ''' <summary>
    ''' Returns how many units of one recipe the combo holds, or 0 when the recipe is not part of it
    ''' (Rows(0) throws on an empty result).
    ''' </summary>
    Public Function GetUnitsInCombo(ByVal ComboId As Integer, ByVal RecipeId As Integer) As Integer

        Dim Q As String
        Dim dtCombo As New DataTable()

        Q = "SELECT Quantity"
        Q = Q & " FROM tblComboRecipes"
        Q = Q & " WHERE ComboId = " & ComboId.ToString
        Q = Q & " AND RecipeId = " & RecipeId.ToString
        dtCombo = GetDataTable(Q)

        Try
            GetUnitsInCombo = dtCombo.Rows(0)("Quantity")
        Catch ex As Exception
            GetUnitsInCombo = 0
        End Try

    End Function

    ''' <summary>
    ''' Total units in the combo, the same figure stored as BunchesPerBox. SUM over no rows returns
    ''' DBNull, which fails the Integer conversion and becomes 0.
    ''' </summary>
    Public Function GetUnitsInCombo(ByVal ComboId As Integer) As Integer

        Dim Q As String
        Dim dtCombo As New DataTable()

        Q = "SELECT SUM(Quantity) AS Quantity"
        Q = Q & " FROM tblComboRecipes"
        Q = Q & " WHERE ComboId = " & ComboId.ToString
        dtCombo = GetDataTable(Q)

        Try
            GetUnitsInCombo = dtCombo.Rows(0)("Quantity")
        Catch ex As Exception
            GetUnitsInCombo = 0
        End Try

    End Function

    ''' <summary>
    ''' Stems selects the mode: above 0 lists only plain recipes with exactly that stem count, -1
    ''' lists recipes plus combos, and 0 lists only combos. Combos always report Stems -1. SeasonId
    ''' and CollectionId of -1 mean no filter.
    ''' </summary>
    Public Function GetRecipes(ByVal CompanyId As Integer, ByVal ProductId As ProductTypes, ByVal SeasonId As Integer, ByVal CollectionId As Integer, ByVal Stems As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim Q As String
        If Stems > 0 Then
            Q = "SELECT ProductId, RecipeId, Name, Pack, Stems, Season, Collection, IsActive FROM qryRecipes WHERE ProductId = " & ProductId
            Q = Q & " AND CompanyId = " & CompanyId.ToString
            Q = Q & " AND Stems = " & Stems.ToString

            If SeasonId <> -1 Then
                Q = Q & " AND SeasonId = " & SeasonId.ToString
            End If

            If CollectionId <> -1 Then
                Q = Q & " AND CollectionId = " & CollectionId.ToString
            End If

        ElseIf Stems = -1 Then

            Q = "SELECT ProductId, RecipeId, Name, Pack, Stems, Season, Collection, IsActive FROM qryRecipes WHERE ProductId = " & ProductId
            Q = Q & " AND CompanyId = " & CompanyId.ToString

            If SeasonId <> -1 Then
                Q = Q & " AND SeasonId = " & SeasonId.ToString
            End If

            If CollectionId <> -1 Then
                Q = Q & " AND CollectionId = " & CollectionId.ToString
            End If

            Q = Q & " UNION ALL "

            Q = Q & "SELECT ProductId, RecipeId, Name, Pack, -1 AS Stems, Season, Collection, IsActive FROM qryCombos WHERE ProductId = " & ProductId
            Q = Q & " AND CompanyId = " & CompanyId.ToString

            If SeasonId <> -1 Then
                Q = Q & " AND SeasonId = " & SeasonId.ToString
            End If

            If CollectionId <> -1 Then
                Q = Q & " AND CollectionId = " & CollectionId.ToString
            End If

        ElseIf Stems = 0 Then

            Q = "SELECT ProductId, RecipeId, Name, Pack, -1 AS Stems, Season, Collection, IsActive FROM qryCombos WHERE ProductId = " & ProductId
            Q = Q & " AND CompanyId = " & CompanyId.ToString

            If SeasonId <> -1 Then
                Q = Q & " AND SeasonId = " & SeasonId.ToString
            End If

            If CollectionId <> -1 Then
                Q = Q & " AND CollectionId = " & CollectionId.ToString
            End If

        End If

        'Only a column name and a sort direction are accepted
        If Not Regex.IsMatch(If(sortBy, ""), "^[\w\.\[\]]+$") Then sortBy = "Name"
        ' A sortMode other than ASC, DESC or blank becomes blank, which sorts ascending.
        If Not Regex.IsMatch(If(sortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then sortMode = ""

        'We order by the field passed to the function and then by name
        Q = Q & " ORDER BY " & sortBy & " " & sortMode
        ' With UNION ALL the ORDER BY applies to the combined result. Name is the tiebreaker
        ' unless it is already the primary key.
        If sortBy <> "Name" Then
            Q = Q & ", Name"
        End If

        'Get the products
        GetRecipes = GetDataTable(Q)

    End Function

    ''' <summary>
    ''' Returns one page of recipes and combos in a single SQL batch. Flower and hardgood filters
    ''' are first resolved to id lists, and matching combos to a combo id list. Both sources are
    ''' inserted into an unsorted temp table, then copied in sort order into a second temp table
    ''' whose identity column numbers the rows. The first row of the page carries the total count.
    ''' PageNumber counts from 1.
    ''' </summary>
    Public Function GetRecipes(ByVal CompanyId As Integer, ByVal ProductId As ProductTypes, ByVal Name As String, ByVal CollectionId As Integer, ByVal Seasons As String, ByVal Stems As Integer, ByVal dtFlowers As DataTable, ByVal dtHardgoods As DataTable, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable
        Dim Q As String

        Dim dt As DataTable, dr As DataRow

        Dim FlowerRecipes As String = ""
        Dim HardgoodRecipes As String = ""
        Dim ComboRecipes As String = ""
        Dim SeasonCollections As String

        If ((dtFlowers IsNot Nothing) AndAlso (dtFlowers.Rows.Count > 0)) Then

            ' The matching flower recipe ids become a comma list. When none match, "-1" keeps the
            ' IN list non-empty so the SQL stays valid.
            dt = GetFlowerRecipes(Stems, dtFlowers)
            For Each dr In dt.Rows
                FlowerRecipes = FlowerRecipes & dr("FlowerRecipeId") & ","
            Next
            If FlowerRecipes <> "" Then
                FlowerRecipes = Left(FlowerRecipes, FlowerRecipes.Length - 1)
            Else
                FlowerRecipes = "-1"
            End If
        End If

        If ((dtHardgoods IsNot Nothing) AndAlso (dtHardgoods.Rows.Count > 0)) Then
            dt = GetHardgoodRecipes(dtHardgoods)
            For Each dr In dt.Rows
                HardgoodRecipes = HardgoodRecipes & dr("HardgoodRecipeId") & ","
            Next
            If HardgoodRecipes <> "" Then
                HardgoodRecipes = Left(HardgoodRecipes, HardgoodRecipes.Length - 1)
            Else
                HardgoodRecipes = "-1"
            End If
        End If

        ' Combos are narrowed to those whose recipes use the chosen flower or hardgood recipes.
        ' ComboRecipes left empty means combos are not filtered by id.
        If FlowerRecipes <> "" Or HardgoodRecipes <> "" Then

            If FlowerRecipes <> "" And HardgoodRecipes <> "" Then
                Q = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                Q = Q & " WHERE FlowerRecipeId IN (" & FlowerRecipes & ")"
                Q = Q & " AND HardgoodRecipeId IN (" & HardgoodRecipes & ")"
            ElseIf FlowerRecipes <> "" Then
                Q = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE FlowerRecipeId IN (" & FlowerRecipes & ")"
            ElseIf HardgoodRecipes <> "" Then
                Q = "SELECT DISTINCT ComboId FROM qryComboRecipes WHERE HardgoodRecipeId IN (" & HardgoodRecipes & ")"
            End If

            ' Every branch above already has a WHERE, so the stem filter is joined with AND.
            If Stems > 0 Then
                Q = Q & " AND Stems = " & Stems.ToString
            End If

            dt = GetDataTable(Q)
            For Each dr In dt.Rows
                ComboRecipes = ComboRecipes & dr("ComboId") & ","
            Next
            If ComboRecipes <> "" Then
                ComboRecipes = Left(ComboRecipes, ComboRecipes.Length - 1)
            Else
                ComboRecipes = "-1"
            End If

        Else
            ' With no flower or hardgood filter, a stem count still restricts combos through
            ' qryComboRecipes.
            If Stems > 0 Then
                Q = "SELECT DISTINCT ComboId FROM qryComboRecipes"
                Q = Q & " WHERE Stems = " & Stems.ToString
                dt = GetDataTable(Q)
                For Each dr In dt.Rows
                    ComboRecipes = ComboRecipes & dr("ComboId") & ","
                Next
                If ComboRecipes <> "" Then
                    ComboRecipes = Left(ComboRecipes, ComboRecipes.Length - 1)
                Else
                    ComboRecipes = "-1"
                End If
            End If
        End If

        'Seasons must be a list of ids
        If Not Regex.IsMatch(If(Seasons, ""), "^[\d,\s-]+$") Then Seasons = "-1"

        ' A CollectionId of -2 means any collection, narrowed here to the collections linked to
        ' the given seasons. A season list that yields none becomes "-2" so the IN list stays
        ' valid. When Seasons was rejected and reset to "-1", no collection filter is applied.
        If CollectionId = -2 And Seasons <> "-1" Then

            Q = "SELECT DISTINCT CollectionId FROM tblCollectionsAndSeasons"
            Q = Q & " WHERE SeasonId IN (" & Seasons & ")"
            dt = GetDataTable(Q)
            SeasonCollections = ""
            For Each dr In dt.Rows
                SeasonCollections = SeasonCollections & dr("CollectionId") & ","
            Next
            If SeasonCollections <> "" Then
                SeasonCollections = Left(SeasonCollections, SeasonCollections.Length - 1)
            Else
                SeasonCollections = "-2"
            End If

        End If

        ' The statements from here on form one batch, so both temp tables live in the same session
        ' as the final SELECT.
        Q = " CREATE TABLE #tempUnsortedTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        Q = Q & "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, TotalItems int NULL) "
        Q = Q & " INSERT INTO #tempUnsortedTblProducts "
        Q = Q & "SELECT 0 AS IsCombo, qryRecipes.DateModified AS [DateModified], qryRecipes.ProductId,"
        Q = Q & " qryRecipes.RecipeId, qryRecipes.Name AS [Name], qryRecipes.Pack, qryRecipes.Stems,"
        Q = Q & " qryRecipes.Collection, qryRecipes.LastDateSold, NULL AS TotalItems"
        Q = Q & " FROM dbo.qryRecipes"
        ' Only rows with LifeCycle 0 are listed, in both the recipe and combo halves.
        Q = Q & " WHERE qryRecipes.ProductId = " & CInt(ProductId).ToString & " AND qryRecipes.LifeCycle = 0 "

        If Stems > 0 Then
            Q = Q & " AND qryRecipes.Stems = " & Stems.ToString
        End If

        If Name <> "" Then
            ' Quotes are doubled so the name stays inside the literal. Any % or _ in Name still
            ' act as LIKE wildcards.
            Q = Q & " AND qryRecipes.Name LIKE '%" & Name.Replace("'", "''") & "%'"
        End If

        ' Unlike the first overload, any value other than -2, including -1, filters on that exact
        ' collection.
        If CollectionId <> -2 Then
            Q = Q & " AND qryRecipes.CollectionId = " & CollectionId.ToString
        ElseIf CollectionId = -2 And Seasons <> "-1" Then
            Q = Q & " AND qryRecipes.CollectionId IN (" & SeasonCollections & ")"
        End If

        If FlowerRecipes <> "" Then
            Q = Q & " AND qryRecipes.FlowerRecipeId IN (" & FlowerRecipes & ")"
        End If

        If HardgoodRecipes <> "" Then
            Q = Q & " AND qryRecipes.HardgoodRecipeId IN (" & HardgoodRecipes & ")"
        End If

        Q = Q & " UNION ALL "

        Q = Q & "SELECT 1 AS IsCombo, qryCombos.DateModified AS [DateModified], qryCombos.ProductId AS ProductId, qryCombos.RecipeId AS RecipeId,"
        ' Combos have no stem count of their own, so they report -1 and a missing Pack becomes 0.
        ' The Stems filter reaches combos only through ComboRecipes.
        Q = Q & " qryCombos.Name AS [Name], ISNULL(qryCombos.Pack, 0) AS Pack, -1 AS Stems, qryCombos.Collection AS Collection,"
        Q = Q & " qryCombos.LastDateSold, NULL AS TotalItems "
        Q = Q & " FROM qryCombos"
        Q = Q & " WHERE qryCombos.ProductId = " & CInt(ProductId).ToString & " AND qryCombos.LifeCycle = 0 "

        If Name <> "" Then
            Q = Q & " AND qryCombos.Name LIKE '%" & Name.Replace("'", "''") & "%'"
        End If

        If CollectionId <> -2 Then
            Q = Q & " AND qryCombos.CollectionId = " & CollectionId.ToString
        ElseIf CollectionId = -2 And Seasons <> "-1" Then
            Q = Q & " AND qryCombos.CollectionId IN (" & SeasonCollections & ")"
        End If

        If ComboRecipes <> "" Then
            Q = Q & " AND qryCombos.RecipeId IN (" & ComboRecipes & ")"
        End If

        ' Rows are copied with ORDER BY, so SQL Server assigns IndexId in sort order, and IndexId
        ' then serves as the row position for paging.
        Q = Q & " CREATE TABLE #tempTblProducts (IndexId int IDENTITY (1, 1) NOT NULL, IsCombo bit, DateModified smalldatetime, ProductId int , RecipeId int, Name varchar(50), "
        Q = Q & "Pack int, Stems int, Collection varchar(50), LastDateSold smalldatetime, TotalItems int NULL) "
        Q = Q & " INSERT INTO #tempTblProducts "
        Q = Q & "SELECT IsCombo, [DateModified], ProductId, RecipeId, [Name], Pack, Stems,"
        Q = Q & " Collection, LastDateSold, TotalItems"
        Q = Q & " FROM #tempUnsortedTblProducts "

        'Only a column name and a sort direction are accepted
        If Not Regex.IsMatch(If(sortBy, ""), "^[\w\.\[\]]+$") Then sortBy = "Name"
        If Not Regex.IsMatch(If(sortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then sortMode = ""

        Q = Q & " ORDER BY " & sortBy & " " & sortMode
        ' The ElseIf runs only when sortBy is "Name", where the BoxesSold test is always true, so
        ' name sorting gets DateModified as a tiebreaker. Example: "Pack" adds ", Name", and
        ' "Name" adds ", DateModified".
        If sortBy <> "Name" Then
            Q = Q & ", Name"
        ElseIf sortBy <> "BoxesSold" Then
            Q = Q & ", DateModified"
        End If

        'Update TotalItems
        Q = Q & " UPDATE #tempTblProducts SET "
        ' MAX(IndexId) equals the total row count. It is stored only on the first row of the
        ' requested page, so the caller reads the count from that row. Example: PageNumber 3 with
        ' 20 per page stamps row 41.
        Q = Q & " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProducts) "
        Q = Q & " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage) + 1

        Q = Q & " SELECT * FROM #tempTblProducts "
        ' Example: PageNumber 3 with 20 per page returns IndexId 41 to 60. A last page may hold
        ' fewer rows.
        Q = Q & " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage) + 1 & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage) + ItemsPerPage

        ' Both temp tables are dropped within the same batch after the page rows are selected.
        Q = Q & " DROP TABLE #tempUnsortedTblProducts "
        Q = Q & " DROP TABLE #tempTblProducts "

        'Get the products
        GetRecipes = GetDataTable(Q, 60)

    End Function

End Class
