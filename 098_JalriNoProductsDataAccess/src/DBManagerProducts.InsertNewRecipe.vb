' Saves a recipe and the flower and hardgood recipes it points to, inside one transaction on a new
' connection. Existing flower and hardgood recipes with the same content are looked up first and
' reused, and new ids are taken only when none is found. Component rows are written only for newly
' added sub-recipes. The stem total is then read back and the main recipe row is inserted, so the
' whole sequence is committed or rolled back together.
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Exceptions
Imports JalriNo.Infra.Servicebus
Imports JalriNo.Enums

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region "Recipes"

    ''' <summary>
    ''' Fills in recipe.ID, recipe.FlowerRecipe.ID and recipe.HardgoodRecipe.ID on the passed object
    ''' and returns that same object. Any exception is rethrown after rollback.
    ''' </summary>
    Public Function InsertNewRecipe(ByVal recipe As Recipe, Optional ByVal ContextCommand As SqlCommand = Nothing) As Recipe

        ' Both helpers take the same connection string, but their lookups run through cmd, so they
        ' see rows inside this transaction.
        Dim DB As New DBManagerFlowers(ConnString)
        Dim DBHar As New DBManagerHardgoods(ConnString)

        Dim cn As New SqlConnection(ConnString)
        Dim tx As SqlTransaction
        Dim cmd As New SqlCommand

        Dim IsOwnConnection As Boolean = False
        Dim SQL As String
        Dim FlowerRecipeId, HardgoodRecipeId As Integer
        Dim AddedFlowerRecipe As Boolean = False
        Dim AddedHardgoodRecipe As Boolean = False
        Dim AddedProduct As Boolean = False
        Dim stems As Integer
        Dim ReturnValue As Boolean

        Try
            cn.Open()
            ' Every lookup, id allocation and insert below shares this transaction through cmd.
            tx = cn.BeginTransaction()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tx
            cmd.CommandTimeout = 300 'Five minutes.

            'Check if the entry exists already ... if it doesn't ... insert it, otherwise ... OK
            recipe.FlowerRecipe.ID = DB.FindFlowerRecipe(recipe.FlowerRecipe, cmd)

            'Check if we need to add a new Flower Recipe
            If recipe.FlowerRecipe.ID = -1 Then
                ' Only a recipe that was not found gets component rows. A reused one keeps its
                ' existing rows.
                AddedFlowerRecipe = True
                'Get a new flower recipe id
                FlowerRecipeId = CInt(GetNextID("tblFlowerRecipes", "FlowerRecipeId", cmd))
                ' The new id is set on the recipe so the component inserts and the tblRecipes row
                ' both use it.
                recipe.FlowerRecipe.ID = FlowerRecipeId
            End If

            ' As with flowers, a result of -1 means no matching hardgood recipe exists yet.
            recipe.HardgoodRecipe.ID = DBHar.FindHardgoodRecipe(recipe.HardgoodRecipe, cmd)

            'Check if we need to add a new Hardgood Recipe
            If recipe.HardgoodRecipe.ID = -1 Then
                AddedHardgoodRecipe = True
                'Get a new Hardgood recipe id
                HardgoodRecipeId = CInt(GetNextID("tblHardgoodRecipes", "HardgoodRecipeId", cmd))
                recipe.HardgoodRecipe.ID = HardgoodRecipeId
            End If

            If Not AddedProduct Then
                'Get a new Recipe Id
                recipe.ID = GetNextProductId(cmd)
                If AddedFlowerRecipe Then
                    If Not IsNothing(recipe.FlowerRecipe) Then
                        'Insert each individual item in the flower recipe
                        For Each item As ThinFlowerComponent In recipe.FlowerRecipe.FlowerComponents
                            ' Components with zero or negative quantity are skipped and never
                            ' stored.
                            If item.Quantity > 0 Then
                                SQL = "INSERT INTO tblFlowerRecipes (FlowerRecipeId, TypeId, GradeId, ColorId, VarietyId, Stems)"
                                SQL &= " VALUES "
                                SQL &= "(" & recipe.FlowerRecipe.ID.ToString & "," & item.Flower.Type.ID & "," & item.Flower.Grade.ID & ","
                                SQL &= item.Flower.Color.ID & ","
                                SQL &= item.Flower.Variety.ID & "," & item.Quantity & ")"
                                cmd.CommandText = SQL
                                cmd.ExecuteNonQuery()
                            End If
                        Next
                    End If
                End If

                If AddedHardgoodRecipe Then
                    If Not IsNothing(recipe.HardgoodRecipe) Then
                        'Insert each individual item in the hardgood recipe
                        For Each item As ThinHardgoodComponent In recipe.HardgoodRecipe.HardgoodComponents
                            If item.Quantity > 0 Then
                                SQL = "INSERT INTO tblHardgoodRecipes (HardgoodRecipeId, Type, HardgoodId, Quantity)"
                                SQL &= " VALUES "
                                ' Only the hardgood type name is passed as a parameter. The ids
                                ' and quantity are built into the text.
                                SQL &= "(" & recipe.HardgoodRecipe.ID.ToString & ",@HardgoodType,"
                                SQL &= item.Hardgood.ID & "," & item.Quantity & ")"
                                cmd.Parameters.Clear()
                                ' The type name is trimmed before storing, so "Vase " is saved as
                                ' "Vase".
                                cmd.Parameters.AddWithValue("@HardgoodType", item.Hardgood.HardgoodType.Name.Trim)
                                cmd.CommandText = SQL
                                cmd.ExecuteNonQuery()
                                ' Clearing here stops @HardgoodType from staying on cmd when it
                                ' runs the stems query and the recipe insert.
                                cmd.Parameters.Clear()
                            End If
                        Next
                    End If
                End If

                'Get the stems for the current recipe
                SQL = "SELECT Stems = ISNULL(SUM(Stems), 0) FROM tblFlowerRecipes WHERE FlowerRecipeId = " & recipe.FlowerRecipe.ID.ToString
                ' The sum is read from the table, so it also works for a reused flower recipe that
                ' had no rows inserted here. Example: stored rows of 10 and 5 stems give 15. With
                ' no rows, ISNULL makes it 0.
                cmd.CommandText = SQL
                stems = CType(cmd.ExecuteScalar(), Integer)

                'Insert the recipe
                cmd.Parameters.Clear()
                ' Column order must match the VALUES list built below, which has 22 entries with
                ' CompanyId fixed at 0.
                SQL = "INSERT INTO tblRecipes (CompanyId, RecipeId, FlowerRecipeId, HardgoodRecipeId, Name, "
                SQL &= " IntegrationCode, Stems, BoxCode, Pack, ProductId, SeasonId, CollectionId, Specifications, "
                SQL &= " OwnerCompanyId, DateTransferred, DateModified, ModifiedBy, ForeignId, PackUnit"
                SQL &= ",ParentRecipeId, ParentIsCombo, LifeCycle"
                SQL &= " ) VALUES ( "
                SQL &= "0,"
                SQL += FormatSQLString(recipe.ID) + ","
                SQL += FormatSQLString(recipe.FlowerRecipe.ID) + ","
                SQL += FormatSQLString(recipe.HardgoodRecipe.ID) + ","
                SQL &= "@Name,"
                cmd.Parameters.AddWithValue("@Name", ToDbValue(recipe.Name))
                SQL &= "@IntegrationCode,"
                cmd.Parameters.AddWithValue("@IntegrationCode", ToDbValue(recipe.IntegrationCode))
                SQL += FormatSQLString(stems) + ","
                ' A BoxCode of "-1" means no box and is stored as NULL.
                If recipe.Box.BoxCode <> "-1" Then
                    SQL &= "@BoxCode,"
                    cmd.Parameters.AddWithValue("@BoxCode", ToDbValue(recipe.Box.BoxCode))
                Else
                    SQL &= "NULL,"
                End If
                ' A Pack of -1 or less becomes NULL. A Pack of 12 is written as 12.
                SQL += IIf(recipe.Pack > -1, recipe.Pack.ToString, "NULL") + ","
                SQL += FormatSQLString(recipe.ProductType.ID) + ","
                SQL += FormatSQLString(recipe.Season.ID) + ","
                SQL += FormatSQLString(recipe.Collection.ID) + ","
                SQL &= "@Specifications,"
                cmd.Parameters.AddWithValue("@Specifications", ToDbValue(recipe.Specifications))
                ' OwnerId and ForeignId follow the same rule: -1 or less is stored as NULL.
                If recipe.OwnerId > -1 Then
                    SQL += FormatSQLString(recipe.OwnerId) + ","
                Else
                    SQL &= "NULL,"
                End If
                SQL += FormatSQLString(recipe.DateTransferred) + ","
                ' DateModified is set by the server clock, not by the recipe object.
                SQL &= "GETDATE(),"
                SQL += FormatSQLString(recipe.ModifiedBy) + ","
                If recipe.ForeignId > -1 Then
                    SQL += FormatSQLString(recipe.ForeignId) + ","
                Else
                    SQL &= "NULL,"
                End If
                SQL += FormatSQLString(recipe.DefaultPackUnit)
                ' Only a recipe in the Building life cycle stores its parent id, combo flag and
                ' life cycle. Any other recipe stores NULL, 0, 0 in those three columns.
                If recipe.LifeCycle = ProductLifeCycle.Building Then
                    SQL += "," + FormatSQLString(recipe.ParentId) + "," + FormatSQLString(recipe.ParentIsCombo) + "," + FormatSQLString(recipe.LifeCycle)
                Else
                    SQL &= ",NULL, 0, 0"
                End If
                SQL &= ")"
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

            End If

            ' Nothing is permanent until this commit. This includes the sub-recipe rows that used
            ' the reserved ids.
            tx.Commit()
            ReturnValue = True

        Catch ex As Exception
            ' Rollback undoes every insert above, and the exception is then passed on to the
            ' caller.
            If tx IsNot Nothing Then tx.Rollback()
            ReturnValue = False
            Throw ex
        Finally
            ' The connection, transaction and command are released whether or not the insert
            ' succeeded.
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cn.Dispose()
            cmd.Dispose()

        End Try

        Return recipe

    End Function

    ''' <summary>
    ''' A Nothing string becomes DBNull so that AddWithValue sends SQL NULL. Any other string, even
    ''' an empty one, is passed through unchanged.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As String) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

#End Region

End Class
