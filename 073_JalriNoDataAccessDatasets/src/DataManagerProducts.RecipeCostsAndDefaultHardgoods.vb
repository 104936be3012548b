' Provides recipe data access: combo recipe rows, recipe property values and specifications,
' searches for flower and hardgood recipes, material cost and labor of a recipe, default hardgoods
' per company, product and customer, and UPC details for combo components. Each cost method first
' finds the recipe's FlowerRecipeId and HardgoodRecipeId through GetRecipe in the Design life
' cycle. It then prices each line through DataManagerFlowers or DataManagerHardgoods, which are
' built on the same msAppConnStr. Both search methods start from every candidate recipe id, delete
' each id that fails any criterion row, and accept the changes at the end. GetComboComponentUPC
' depends on the combo recipe rows coming back in the same order as the ¦-separated values stored
' on the combo.
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess.Datasets.DataManagerHardgoods
Imports JalriNo.DataAccess.Datasets.DataManagerFlowers
Imports JalriNo.Tools.StringConversions
Imports JalriNo.Tools.Enumerations
Imports System.Data.SqlClient
Imports System.Math

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

#Region "Combos"

    ''' <summary>
    ''' Loads the combo's rows from qryComboRecipes through the supplied command, then labels each
    ''' row from its ProductId. For example, a ProductId equal to ProductTypes.Bouquet gets Type
    ''' "Bouquet" and Code "BQ-". A ProductId matching none of the five cases leaves both new
    ''' columns DBNull.
    ''' </summary>
    Public Function GetComboRecipe(ByVal ComboId As Integer, _
            ByRef Command As SqlClient.SqlCommand) As DataTable

        Dim Sql As String = "SELECT * FROM qryComboRecipes" & _
                " WHERE ComboId = " & _
                ComboId.ToString()
        Dim dt As DataTable = _
            Me.GetDataTable(Sql, Command)
        ' The columns are added after the fill, so they stay empty until the loop below sets them.
        dt.Columns.Add("Type", _
            Type.GetType("System.String"))
        dt.Columns.Add("Code", _
            Type.GetType("System.String"))
        Dim dr As DataRow
        For Each dr In dt.Rows
            ' The cast to ProductTypes needs a non-null numeric ProductId; a DBNull value makes
            ' the cast throw.
            Select Case CType(dr("ProductId"), ProductTypes)
                Case ProductTypes.Arrangement
                    dr("Type") = "Arrangement"
                    dr("Code") = "AR-"
                Case ProductTypes.Bouquet
                    dr("Type") = "Bouquet"
                    dr("Code") = "BQ-"
                Case ProductTypes.Bulk
                    dr("Type") = "Bulk"
                    dr("Code") = "BK-"
                Case ProductTypes.Consumer
                    dr("Type") = "Consumer"
                    dr("Code") = "CB-"
                Case ProductTypes.RoseBouquet
                    dr("Type") = "Rose Bouquet"
                    dr("Code") = "BR-"
            End Select
        Next
        Return dt
    End Function

    Public Function GetRecipePropertyValues( _
            ByVal RecipeId As Integer) As DataTable

        Dim query As String = "SELECT * FROM tblRecipePropertyValues" & _
                                        " WHERE RecipeId = " & RecipeId.ToString()

        Return Me.GetDataTable(query, 900)


    End Function

    ''' <summary>
    ''' When IsCombo is True, RecipeId is used as the ComboId in tblCombos. The method returns True
    ''' whenever ExecuteNonQuery finishes without an exception, even if no row matched. Any
    ''' exception, including a failed Open, gives False.
    ''' </summary>
    Public Function UpdateProductSpecs( _
            ByVal RecipeId As Integer, _
            ByVal Specifications As String, _
            ByVal IsCombo As Boolean) As Boolean

        Dim cnSpecs As New SqlClient.SqlConnection(msAppConnStr)
        Dim sql As String
        Dim cmdSpecs As SqlClient.SqlCommand = Nothing

        ' Specifications is concatenated after "SET Specifications =" with no quotes added, so at
        ' that point it has to form a valid SQL value on its own.
        FormatToSQL(Specifications)

        If IsCombo Then
            sql = "UPDATE tblCombos" & _
                " SET Specifications = " & Specifications
            sql &= " WHERE ComboId = " & _
                RecipeId.ToString()
        Else
            sql = "UPDATE tblRecipes" & _
                " SET Specifications = " & Specifications
            sql &= " WHERE RecipeId = " & _
                RecipeId.ToString()
        End If

        Try
            cnSpecs.Open()
            cmdSpecs = New SqlClient.SqlCommand(sql, cnSpecs)
            cmdSpecs.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            cnSpecs.Close()
            ' cmdSpecs is still Nothing if Open threw before the command was created, hence the
            ' check before disposing it.
            If cmdSpecs IsNot Nothing Then cmdSpecs.Dispose()
            cnSpecs.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Keeps a FlowerRecipeId only when every row of dtFlowers matches at least one line of that
    ''' flower recipe. Each criteria row must supply TypeId, GradeId, ColorId, VarietyId, Condition
    ''' and Quantity. One query runs per recipe and criterion pair, and checking stops at the first
    ''' criterion that fails. An empty dtFlowers deletes nothing and returns every candidate.
    ''' </summary>
    Public Function GetFlowerRecipes( _
                ByVal Stems As Integer, _
                ByVal dtFlowers As DataTable) As DataTable

        Dim sql As String
        Dim dt As DataTable
        Dim ds As DataTable
        Dim drR, drF As DataRow
        Dim recipeId As Integer

        sql = "SELECT DISTINCT FlowerRecipeId" & _
            " FROM tblRecipes"
        ' A Stems value of zero or less applies no stem filter, so every distinct FlowerRecipeId
        ' in tblRecipes is a candidate.
        If Stems > 0 Then
            sql &= " WHERE Stems = " & _
                Stems.ToString()
        End If
        dt = Me.GetDataTable(sql)

        'Screening the recipes which has all the flowers (Stems - Condition - Quantity)
        'Deleting the rows which does not contain same the flowers like the search
        For Each drR In dt.Rows

            ' Delete below only marks a loaded row. The rows stay in the collection until
            ' AcceptChanges, which keeps this For Each valid while rows are being deleted.
            recipeId = CType(drR("FlowerRecipeId"), Integer)
            For Each drF In dtFlowers.Rows

                Using cmd As New SqlClient.SqlCommand()
                    sql = "SELECT Stems" & _
                        " FROM tblFlowerRecipes" & _
                        " WHERE "
                    sql &= "FlowerRecipeId = @FlowerRecipeId"
                    cmd.Parameters.AddWithValue("@FlowerRecipeId", recipeId)

                    sql &= " AND ("
                    sql &= "TypeId = @TypeId"
                    cmd.Parameters.AddWithValue("@TypeId", drF("TypeId"))
                    ' A GradeId of -1, a ColorId of -100 or a VarietyId of -1 leaves that
                    ' attribute unfiltered, so the criterion matches any grade, color or variety.
                    If drF("GradeId") <> -1 Then
                        sql &= " AND GradeId = @GradeId"
                        cmd.Parameters.AddWithValue("@GradeId", drF("GradeId"))
                    End If
                    If drF("ColorId") <> -100 Then
                        sql &= " AND ColorId = @ColorId"
                        cmd.Parameters.AddWithValue("@ColorId", drF("ColorId"))
                    End If
                    If drF("VarietyId") <> -1 Then
                        sql &= " AND VarietyId = @VarietyId"
                        cmd.Parameters.AddWithValue("@VarietyId", drF("VarietyId"))
                    End If
                    ' Condition passes through ComparisonOperator before being placed into the SQL
                    ' text, while Quantity goes in as a parameter. For example, Condition ">="
                    ' with Quantity 12 produces "AND Stems >= @Quantity", which matches lines of
                    ' that flower having at least 12 stems.
                    sql &= " AND Stems " & ComparisonOperator(drF("Condition")) & " @Quantity"
                    cmd.Parameters.AddWithValue("@Quantity", drF("Quantity"))
                    sql &= ")"
                    cmd.CommandText = sql
                    ds = GetSearchTable(cmd)
                End Using
                ' No matching line means this recipe cannot satisfy the search, so it is marked
                ' deleted and its remaining criteria are skipped.
                If ds.Rows.Count = 0 Then
                    drR.Delete()
                    Exit For
                End If
            Next
        Next

        ' Removes the rows marked deleted, so the caller sees only the surviving recipe ids.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Works like GetFlowerRecipes but over hardgood recipes. The candidates are every
    ''' HardgoodRecipeId, collapsed to one row each by GROUP BY. Each criteria row must supply Type,
    ''' Id, Condition and Quantity, and all criteria must be met for a recipe to be kept.
    ''' </summary>
    Public Function GetHardgoodRecipes( _
                ByVal dtHardgoods As DataTable) As DataTable
        Dim sql As String
        Dim dt As DataTable
        Dim ds As DataTable
        Dim drR, drH As DataRow
        Dim recipeId As Integer

        sql = "SELECT HardgoodRecipeId" & _
            " FROM tblHardgoodRecipes"
        sql &= " GROUP BY HardgoodRecipeId"
        dt = Me.GetDataTable(sql)

        'Screening the recipes which has all the hardgoods (Type - HardgoodId - Condition - Quantity)
        'Deleting the rows which does not contain same the hardgood like the search
        For Each drR In dt.Rows

            recipeId = CType(drR("HardgoodRecipeId"), Integer)
            For Each drH In dtHardgoods.Rows

                Using cmd As New SqlClient.SqlCommand()
                    sql = "SELECT Quantity" & _
                        " FROM tblHardgoodRecipes" & _
                        " WHERE "
                    sql &= "HardgoodRecipeId = @HardgoodRecipeId"
                    cmd.Parameters.AddWithValue("@HardgoodRecipeId", recipeId)

                    sql &= " AND ("
                    sql &= "Type = @Type"
                    ' Type is trimmed before matching, and a DBNull Type makes the cast throw.
                    cmd.Parameters.AddWithValue("@Type", CType(drH("Type"), String).Trim)
                    sql &= " AND HardgoodId = @HardgoodId"
                    cmd.Parameters.AddWithValue("@HardgoodId", drH("Id"))
                    sql &= " AND Quantity " & ComparisonOperator(drH("Condition")) & " @Quantity"
                    cmd.Parameters.AddWithValue("@Quantity", drH("Quantity"))
                    sql &= ")"
                    cmd.CommandText = sql
                    ds = GetSearchTable(cmd)
                End Using
                If ds.Rows.Count = 0 Then
                    drR.Delete()
                    Exit For
                End If
            Next
        Next

        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Attaches the caller's command to a new connection and fills a new table from it. The adapter
    ''' opens and closes the connection itself, and the Using blocks dispose it afterwards. The
    ''' command stays owned by the caller, which disposes it in its own Using block.
    ''' </summary>
    Private Function GetSearchTable(ByVal cmd As SqlClient.SqlCommand) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlClient.SqlConnection(msAppConnStr)
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            Using da As New SqlClient.SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Trims Condition and returns it only if it is one of the seven listed comparison operators;
    ''' anything else throws ArgumentException. This limits what can be placed into the search SQL.
    ''' A DBNull Condition fails in the cast before the check.
    ''' </summary>
    Private Shared Function ComparisonOperator(ByVal Condition As Object) As String
        Dim op As String = CType(Condition, String).Trim
        Select Case op
            Case "=", "<>", "!=", "<", ">", "<=", ">="
                Return op
        End Select
        Throw New ArgumentException("Unsupported comparison operator.", "Condition")
    End Function

    ''' <summary>
    ''' Sums Stems times the flower unit cost for company, type, grade, color and season over the
    ''' flower recipe. It then adds Quantity times the hardgood cost for each hardgood line. For
    ''' example, 10 stems at 0.50 plus 2 containers at 1.25 gives 5.00 + 2.50 = 7.50. Only the first
    ''' recipe row is read, and an empty result makes Rows(0) throw.
    ''' </summary>
    Public Function GetRecipeCost( _
            ByVal CompanyId As Integer, _
            ByVal RecipeId As Integer, _
            ByVal SeasonId As Integer) As Single
        Dim dtFlowerRecipe As DataTable
        Dim dtHardgoodRecipe As DataTable
        Dim dmFlowers As DataManagerFlowers = _
            New DataManagerFlowers(msAppConnStr)
        Dim dmHardgoods As DataManagerHardgoods = _
            New DataManagerHardgoods(msAppConnStr)
        Dim dr As DataRow
        Dim flowerRecipeId As Integer
        Dim hardgoodRecipeId As Integer
        ' HardgoodType is declared outside the loop. A row whose Type matches none of the five
        ' cases reuses the value from the previous row, or the zero default on the first row.
        Dim HardgoodType As DataManagerHardgoods.HardgoodTypes
        Dim recipeCost As Single = 0.0

        'Getting the Recipe
        dtFlowerRecipe = GetRecipe(CompanyId, RecipeId, DataManagerProducts.ProductLifeCycle.Design)
        flowerRecipeId = CType(dtFlowerRecipe.Rows(0)("FlowerRecipeId"), Integer)
        hardgoodRecipeId = CType(dtFlowerRecipe.Rows(0)("HardgoodRecipeId"), Integer)

        'Getting the Flower Cost
        dtFlowerRecipe = GetFlowerRecipe(flowerRecipeId)
        For Each dr In dtFlowerRecipe.Rows
            ' dr("Stems") is an Object, so the multiplication is late bound; its result is added
            ' into the Single total.
            recipeCost += _
                (dr("Stems") * _
                 dmFlowers.GetFlowerCost( _
                    CompanyId, _
                    CType(dr("TypeId"), Integer), _
                    CType(dr("GradeId"), Integer), _
                    CType(dr("ColorId"), Integer), _
                    SeasonId))
        Next

        'Getting the Hardgood Cost
        dtHardgoodRecipe = GetHardgoodRecipe(hardgoodRecipeId)
        For Each dr In dtHardgoodRecipe.Rows

            Select Case CType(dr("Type"), String).Trim
                Case "Sleeve"
                    HardgoodType = HardgoodTypes.Sleeve
                Case "Candle"
                    HardgoodType = HardgoodTypes.Candle
                Case "Other"
                    HardgoodType = HardgoodTypes.Other
                Case "Container"
                    HardgoodType = HardgoodTypes.Container
                Case "Pick"
                    HardgoodType = HardgoodTypes.Pick
            End Select

            recipeCost += _
                (dr("Quantity") * _
                 dmHardgoods.GetHardgoodCost( _
                 HardgoodType, _
                 CType(dr("HardgoodId"), Integer)))
        Next

        dtHardgoodRecipe.Dispose()
        Return recipeCost
    End Function

    ''' <summary>
    ''' Same flower-cost formula as GetRecipeCost, but hardgood lines are left out.
    ''' </summary>
    Public Function GetFlowerRecipeCost( _
            ByVal CompanyId As Integer, _
            ByVal RecipeId As Integer, _
            ByVal SeasonId As Integer) As Single
        Dim dtFlowerRecipe As DataTable
        Dim dmFlowers As DataManagerFlowers = _
            New DataManagerFlowers(msAppConnStr)
        Dim dr As DataRow
        Dim flowerRecipeId As Integer
        Dim recipeCost As Single = 0.0

        'Getting the Recipe
        dtFlowerRecipe = GetRecipe(CompanyId, RecipeId, DataManagerProducts.ProductLifeCycle.Design)
        flowerRecipeId = CType(dtFlowerRecipe.Rows(0)("FlowerRecipeId"), Integer)

        'Getting the Flower Cost
        dtFlowerRecipe = GetFlowerRecipe(flowerRecipeId)
        For Each dr In dtFlowerRecipe.Rows
            recipeCost += _
                (dr("Stems") * _
                 dmFlowers.GetFlowerCost( _
                    CompanyId, _
                    CType(dr("TypeId"), Integer), _
                    CType(dr("GradeId"), Integer), _
                    CType(dr("ColorId"), Integer), _
                    SeasonId))
        Next

        dtFlowerRecipe.Dispose()
        Return recipeCost
    End Function

    ''' <summary>
    ''' Hardgood part of GetRecipeCost only. CompanyId is used just to find the recipe and is not
    ''' passed to GetHardgoodCost.
    ''' </summary>
    Public Function GetHardgoodRecipeCost( _
            ByVal CompanyId As Integer, _
            ByVal RecipeId As Integer) As Single
        Dim dtHardgoodRecipe As DataTable
        Dim dmHardgoods As DataManagerHardgoods = _
            New DataManagerHardgoods(msAppConnStr)
        Dim dr As DataRow
        Dim hardgoodRecipeId As Integer
        Dim HardgoodType As DataManagerHardgoods.HardgoodTypes
        Dim recipeCost As Single = 0.0

        'Getting the Recipe
        dtHardgoodRecipe = GetRecipe(CompanyId, RecipeId, DataManagerProducts.ProductLifeCycle.Design)
        hardgoodRecipeId = CType(dtHardgoodRecipe.Rows(0)("HardgoodRecipeId"), Integer)

        'Getting the Hardgood Cost
        dtHardgoodRecipe = GetHardgoodRecipe(hardgoodRecipeId)
        For Each dr In dtHardgoodRecipe.Rows

            Select Case CType(dr("Type"), String).Trim
                Case "Sleeve"
                    HardgoodType = HardgoodTypes.Sleeve
                Case "Candle"
                    HardgoodType = HardgoodTypes.Candle
                Case "Other"
                    HardgoodType = HardgoodTypes.Other
                Case "Container"
                    HardgoodType = HardgoodTypes.Container
                Case "Pick"
                    HardgoodType = HardgoodTypes.Pick
            End Select

            recipeCost += _
                (dr("Quantity") * _
                 dmHardgoods.GetHardgoodCost( _
                 HardgoodType, _
                 CType(dr("HardgoodId"), Integer)))
        Next

        dtHardgoodRecipe.Dispose()
        Return recipeCost
    End Function

    ''' <summary>
    ''' Runs all queries through one connection and one command, closing each reader before the next
    ''' ExecuteReader. By default SqlClient allows only one open reader per connection. Arrangements
    ''' get labor from a table keyed by container category and total stems. Other products get a
    ''' per-line sum of flower labor plus hardgood labor.
    ''' </summary>
    Public Function GetRecipeLabor( _
            ByVal CompanyId As Integer, _
            ByVal RecipeId As Integer) As Single
        Dim cn As New SqlClient.SqlConnection(msAppConnStr)
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim sql As String
        Dim FlowerRecipeId, HardgoodRecipeId As Integer
        Dim RecipeLabor As Single = 0.0
        Dim Product As DataManagerProducts.ProductTypes
        Dim CategoryId, TotalStems As Integer

        cn.Open()
        Try
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            sql = "SELECT ProductId, FlowerRecipeId, HardgoodRecipeId, Stems"
            sql &= " FROM qryRecipes WHERE CompanyId = " & CompanyId.ToString
            sql &= " AND RecipeId = " & RecipeId.ToString
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' If no recipe row is found, both recipe ids and TotalStems stay 0 and Product keeps
            ' its zero default. The queries below still run with those values.
            If dr.Read Then
                FlowerRecipeId = CType(dr("FlowerRecipeId"), Integer)
                HardgoodRecipeId = CType(dr("HardgoodRecipeId"), Integer)
                Product = CType(dr("ProductId"), DataManagerProducts.ProductTypes)
                TotalStems = CType(dr("Stems"), Integer)
            End If
            dr.Close()

            ' Arrangement labor is a single table value, not a per-item sum. For example, a
            ' container in category 3 and 24 stems selects the Labor row for category 3, 24 stems
            ' and this company. Without a container line CategoryId stays 0, and a missing or NULL
            ' labor value leaves 0.
            If Product = DataManagerProducts.ProductTypes.Arrangement Then
                'Getting the Labor for Arrangements
                sql = "SELECT tblHardgoodRecipes.HardgoodId, tblContainers.CategoryId"
                sql &= " FROM tblContainers INNER JOIN"
                sql &= " tblHardgoodRecipes ON tblContainers.ContainerId = tblHardgoodRecipes.HardgoodId"
                sql &= " WHERE tblHardgoodRecipes.Type = 'Container'"
                sql &= " AND HardgoodRecipeId = " & HardgoodRecipeId.ToString
                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                ' Only the first container line is read, so its category alone decides the
                ' arrangement labor.
                If dr.Read Then
                    CategoryId = CType(dr("CategoryId"), Integer)
                End If
                dr.Close()

                sql = "SELECT Labor FROM tblArrangementLabor WHERE CategoryId = " & CategoryId.ToString
                sql &= " AND Stems = " & TotalStems.ToString
                sql &= " AND CompanyId = " & CompanyId.ToString
                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                If dr.Read Then
                    If dr("Labor") IsNot DBNull.Value Then _
                        RecipeLabor = CType(dr("Labor"), Single)
                End If
                dr.Close()
            Else
                'Getting the Labor for Flower Recipes
                sql = "SELECT SUM(tblFlowerRecipes.Stems * ISNULL(tblFlowerLabor.Labor, 0.01)) AS Labor"
                sql &= " FROM tblFlowerRecipes INNER JOIN"
                sql &= " tblFlowerLabor ON tblFlowerRecipes.TypeId = tblFlowerLabor.TypeId"
                sql &= " WHERE FlowerRecipeId = " & FlowerRecipeId.ToString
                sql &= " AND CompanyId = " & CompanyId.ToString
                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                If dr.Read Then
                    ' SUM over no rows returns NULL, so this check leaves the labor unchanged when
                    ' nothing joined.
                    If dr("Labor") IsNot DBNull.Value Then
                        RecipeLabor += dr("Labor")
                    End If
                End If
                dr.Close()

                'Getting the Labor for Hardgood Recipes
                sql = "SELECT SUM(tblHardgoodRecipes.Quantity * tblHardgoodLabor.Labor) AS Labor"
                sql &= " FROM tblHardgoodRecipes INNER JOIN"
                sql &= " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
                sql &= " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId INNER JOIN"
                sql &= " tblHardgoodLabor ON qryHardgoodItems.TypeId = tblHardgoodLabor.TypeId AND"
                sql &= " qryHardgoodItems.CompanyId = tblHardgoodLabor.CompanyId"
                sql &= " WHERE HardgoodRecipeId = " & HardgoodRecipeId.ToString
                sql &= " AND tblHardgoodLabor.CompanyId = " & CompanyId.ToString
                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                If dr.Read Then
                    If dr("Labor") IsNot DBNull.Value Then _
                        RecipeLabor += dr("Labor")
                End If
                dr.Close()
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Closing an already closed reader has no effect, so this only matters when an
            ' exception left a reader open.
            If dr IsNot Nothing Then dr.Close()
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return RecipeLabor
    End Function

#Region "Default Hardgoods"

    ''' <summary>
    ''' Numeric values are written straight into the SQL text, and Type goes in as a parameter, with
    ''' Nothing stored as an empty string. Quantity is formatted with the invariant culture so its
    ''' decimal separator is always a period. For example, 1.5 becomes "1.5", never "1,5", which
    ''' would read as two values. Returns False on any exception.
    ''' </summary>
    Public Function InsertDefaultHardgood( _
        ByVal CompanyId As Integer, _
        ByVal ProductId As DataManagerProducts.ProductTypes, _
        ByVal CustomerId As Integer, _
        ByVal HardgoodId As Integer, _
        ByVal HardgoodType As String, _
        ByVal Quantity As Single) As Boolean
        Dim cn As New SqlClient.SqlConnection(msAppConnStr)
        Dim cmd As New SqlClient.SqlCommand
        Dim sql As String

        sql = "INSERT INTO tblDefaultHardgoods"
        sql &= " (CompanyId, CustomerId, ProductId, HardgoodId, Type, Quantity)"
        sql &= " VALUES ("

        sql &= CompanyId.ToString & ","
        sql &= CustomerId.ToString & ","
        sql &= CType(ProductId, Integer).ToString & ","
        sql &= HardgoodId.ToString & ","
        sql &= "@Type,"
        sql &= Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@Type", If(HardgoodType, String.Empty))

            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the default hardgood rows for one company, product and customer, then fills Name, Item
    ''' and Code from the item table matching each row's Type. For example, Type "Container" with
    ''' HardgoodId 42 gives Item "CN-42", Code "CN-" and Name taken from tblContainers.
    ''' </summary>
    Public Function GetDefaultHardgoods( _
            ByVal CompanyId As Integer, _
            ByVal ProductId As DataManagerProducts.ProductTypes, _
            ByVal CustomerId As Integer) As DataTable
        Dim dt As DataTable
        Dim dtName As New DataTable
        Dim dr As DataRow
        Dim sql As String
        Dim typeName As String
        Dim code As String


        sql = "SELECT * FROM tblDefaultHardgoods WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND ProductId = " & CType(ProductId, Integer).ToString
        sql &= " AND CustomerId = " & CustomerId.ToString
        dt = GetDataTable(sql)
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("Item", Type.GetType("System.String"))
        dt.Columns.Add("Code", Type.GetType("System.String"))

        For Each dr In dt.Rows
            ' A DBNull Type makes this cast throw. A Type that matches no case skips the row,
            ' leaving its three new columns DBNull.
            typeName = CType(dr("Type"), String)
            Select Case typeName.Trim
                Case "Sleeve"
                    sql = "SELECT Name FROM tblSleeves WHERE SleeveId = " & _
                        CType(dr("HardgoodId"), String)
                    code = "SL"
                Case "Pick"
                    sql = "SELECT Name FROM tblPicks WHERE PickId = " & _
                        CType(dr("HardgoodId"), String)
                    code = "PK"
                Case "Other"
                    sql = "SELECT Name FROM tblHardgoods WHERE HardgoodId = " & _
                        CType(dr("HardgoodId"), String)
                    code = "HG"
                Case "Container"
                    sql = "SELECT Name FROM tblContainers WHERE ContainerId = " & _
                        CType(dr("HardgoodId"), String)
                    code = "CN"
                Case "Candle"
                    sql = "SELECT Name FROM tblCandles WHERE CandleId = " & _
                        CType(dr("HardgoodId"), String)
                    code = "CD"
                Case Else
                    Continue For
            End Select
            ' Each lookup replaces dtName, and Rows(0) throws if the referenced item has no row in
            ' its table.
            dtName = GetDataTable(sql)
            dr("Item") = code & "-" & CType(dr("HardgoodId"), String)
            dr("Code") = code & "-"
            dr("Name") = dtName.Rows(0)("Name")
        Next

        dtName.Dispose()
        Return dt
    End Function

    ''' <summary>
    ''' Deletes only rows matching all five keys, with Type passed as a parameter and Nothing
    ''' treated as an empty string. It returns True even when no row was deleted, and False on any
    ''' exception.
    ''' </summary>
    Public Function DeleteDefaultHardgood( _
                                ByVal CompanyId As Integer, _
                                ByVal ProductId As DataManagerProducts.ProductTypes, _
                                ByVal CustomerId As Integer, _
                                ByVal HardgoodId As Integer, _
                                ByVal HardgoodType As String) As Boolean
        Dim cn As New SqlClient.SqlConnection(msAppConnStr)
        Dim cmd As New SqlClient.SqlCommand
        Dim sql As String

        sql = "DELETE FROM tblDefaultHardgoods WHERE"
        sql &= " CompanyId = " & CompanyId.ToString
        sql &= " AND CustomerId = " & CustomerId.ToString
        sql &= " AND ProductId = " & CType(ProductId, Integer).ToString
        sql &= " AND HardgoodId = " & HardgoodId.ToString
        sql &= " AND Type = @Type"

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@Type", If(HardgoodType, String.Empty))

            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The combo stores each field as one string holding a value per component, separated by ¦.
    ''' This finds the component's position among the combo recipe rows and returns the values at
    ''' that position through the ByRef arguments. For example, ComboUPC "111¦¦333" gives UPC "333"
    ''' for the third row and "-" for the second. Only the first row whose RecipeId equals
    ''' ComponentId is used.
    ''' </summary>
    Public Sub GetComboComponentUPC( _
            ByVal ComponentId As Integer, _
            ByRef UPCName As String, _
            ByRef UPC As String, _
            ByRef PullDate As String, _
            ByRef RetailPrice As String, _
            ByVal ComboId As Integer, _
            ByVal ComboUPCName As String, _
            ByVal ComboUPC As String, _
            ByVal ComboPullDate As String, _
            ByVal ComboRetailPrice As String)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim i As Integer
        ' Trim applies to the whole string before splitting, so spaces around individual entries
        ' are kept.
        Dim arrUpcName As String() = ComboUPCName.Trim.Split("¦")
        Dim arrUpc As String() = ComboUPC.Trim.Split("¦")
        Dim arrRetailPrice As String() = ComboRetailPrice.Trim.Split("¦")
        Dim arrPullDate As String() = ComboPullDate.Trim.Split("¦")

        ' These defaults make every output "-" when ComponentId matches no row.
        UPCName = "-"
        UPC = "-"
        RetailPrice = "-"
        PullDate = "-"
        dt = GetComboRecipe(ComboId)
        'The order is the same when is saved the UPCs, so the index must be the same in Products table
        i = 0
        For Each dr In dt.Rows
            If dr("RecipeId") = ComponentId Then
                ' An index past the end of an array, or an empty entry, yields "-". A shorter
                ' field string therefore never throws here.
                If i >= arrUpcName.Length OrElse arrUpcName(i) = "" Then
                    UPCName = "-"
                Else
                    UPCName = arrUpcName(i)
                End If
                If i >= arrUpc.Length OrElse arrUpc(i) = "" Then
                    UPC = "-"
                Else
                    UPC = arrUpc(i)
                End If
                If i >= arrRetailPrice.Length OrElse arrRetailPrice(i) = "" Then
                    RetailPrice = "-"
                Else
                    RetailPrice = arrRetailPrice(i)
                End If
                If i >= arrPullDate.Length OrElse arrPullDate(i) = "" Then
                    PullDate = "-"
                Else
                    PullDate = arrPullDate(i)
                End If
                Exit For
            End If
            ' i counts every row passed, not only matches, so it stays aligned with the position
            ' of each value in the split arrays.
            i += 1
        Next

        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Reads UPC, Name, pull date and price fields for one component from the table-valued function
    ''' dbo.GetPropertyOrders, one row per record it returns. ComponentId is an Integer, so the
    ''' concatenated argument is always digits with an optional sign.
    ''' </summary>
    Public Function GetComboComponentUPCNewProductModel( _
            ByVal ComponentId As Integer) As DataTable
        Dim dt As DataTable
        Dim sql As String

        sql = "select UPC, Name, PullDateTitle, PullDate, RetailPrice, AdditionalText from dbo.GetPropertyOrders(" & ComponentId.ToString & ")"
        dt = GetDataTable(sql, 3600)

        Return dt
    End Function

End Class
