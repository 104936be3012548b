' Loads combo property definitions and recipe structures from SQL Server tables into business
' entities. GetRecipeComponentsNewModel is the entry point: it reads the recipe, flower and
' hardgood property catalogs, then runs either the combo query or the single-recipe query. Each
' row it returns becomes a ThinRecipeComponent through LoadThinRecipeComponentNewModel, which
' calls GetRecipeNewModel and then LoadRecipeNewModel to fill the recipe, its property values and
' its flower and hardgood components. Every Get method opens its own connection and reader and
' closes them in Finally. Nested loads therefore open further connections while the outer reader
' is still iterating.
Imports JalriNo.Products.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Exceptions
Imports GalviNor.Core.Win.DataAccess


Partial Public Class DBManagerProducts
    Inherits DBManagerCommon


#Region "Combos Properties"
    ''' <summary>
    ''' Returns a new, empty ComboProperty when no row matches, because the loop body never runs. If
    ''' several rows matched, each would overwrite the last, so the final row read wins.
    ''' </summary>
    Public Function GetComboProperty(ByVal ComboPropertyId As Integer) As ComboProperty
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        Dim oComboProperty As New ComboProperty
        ' The id is an Integer, so ToString yields only digits and an optional minus sign. The
        ' WHERE clause therefore compares against a numeric literal.
        sSQL = " SELECT  * FROM tblComboProperties WHERE ComboPropertyId = " + ComboPropertyId.ToString
        SqlConnection.Open()
        oSqlCommand.Connection = SqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                oComboProperty = LoadComboProperty(oDataReader)
            End While
            Return oComboProperty
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If (Not oDataReader.IsClosed) Then
                    oDataReader.Close()
                End If
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Maps the reader's current row and does not advance it. The caller must already have called
    ''' Read, and each named column must be in the result set or the indexer throws. MaxLength goes
    ''' through Cast, while the other fields use the FormatLoadEntitie helpers.
    ''' </summary>
    Public Function LoadComboProperty(ByVal DataReader As IDataReader) As ComboProperty
        Dim oComboProperty As ComboProperty
        oComboProperty = New ComboProperty()
        oComboProperty.Id = FormatLoadEntitieInteger(DataReader("ComboPropertyId"))
        oComboProperty.Name = FormatLoadEntitieString(DataReader("Name"))
        oComboProperty.DataType = FormatLoadEntitieString(DataReader("DataType"))
        oComboProperty.MaxLength = Cast(DataReader("MaxLength"), TypeCode.Int32, False)
        Return oComboProperty
    End Function
#End Region

#Region " Recipe Global New Model"

    ''' <summary>
    ''' All three property catalogs are read once here and handed down the call chain, so every
    ''' component built in this call receives the same lists. Example: with IsCombo True and
    ''' RecipeId 5, rows come from tblComboRecipes where ComboId = 5. With IsCombo False, the rows
    ''' are tblRecipes rows where RecipeId = 5. AvoidFlowersAndHardgoodsComposition is passed
    ''' unchanged down to LoadRecipeNewModel.
    ''' </summary>
    Public Function GetRecipeComponentsNewModel(ByVal RecipeId As Integer, ByVal IsCombo As Boolean, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As List(Of ThinRecipeComponent)

        Dim RecipeProperties As New List(Of RecipeProperty)
        Dim FlowerRecipeProperties As New List(Of FlowerRecipeProperty)
        Dim HardgoodRecipeProperties As New List(Of HardgoodRecipeProperty)

        ' The catalogs are fetched before either branch runs, because both branches need all three
        ' lists as arguments.
        RecipeProperties = GetRecipeProperties()
        FlowerRecipeProperties = GetFlowerRecipeProperties()
        HardgoodRecipeProperties = GetHardgoodRecipeProperties()

        Dim ThinRecipeComponent As New List(Of ThinRecipeComponent)

        ' The flag only selects which table is queried; both paths end in the same
        ' LoadThinRecipeComponentNewModel mapping.
        If IsCombo Then
            ThinRecipeComponent = GetComboRecipeNewModel(RecipeId, RecipeProperties, FlowerRecipeProperties, HardgoodRecipeProperties, AvoidFlowersAndHardgoodsComposition)
        Else
            ThinRecipeComponent = GetThinRecipeComponentNewModel(RecipeId, RecipeProperties, FlowerRecipeProperties, HardgoodRecipeProperties, AvoidFlowersAndHardgoodsComposition)
        End If

        Return ThinRecipeComponent

    End Function

    ''' <summary>
    ''' Returns the flower property catalog in FlowerRecipePropertyId order; an empty table yields
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Function GetFlowerRecipeProperties() As List(Of FlowerRecipeProperty)
        Dim oSqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        Dim oRecipeProperty As FlowerRecipeProperty
        Dim oRecipeProperties As New List(Of FlowerRecipeProperty)
        Dim i As Integer = 1
        sSQL = " SELECT * FROM tblFlowerRecipeProperties ORDER BY FlowerRecipePropertyId"
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                oRecipeProperty = LoadFlowerRecipeProperty(oDataReader)
                oRecipeProperties.Add(oRecipeProperty)
                i = i + 1
            End While
            Return oRecipeProperties
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If (Not oDataReader.IsClosed) Then
                    oDataReader.Close()
                End If
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetFlowerRecipeProperties but over tblHardgoodRecipeProperties, ordered by
    ''' HardgoodRecipePropertyId; no rows gives an empty list.
    ''' </summary>
    Public Function GetHardgoodRecipeProperties() As List(Of HardgoodRecipeProperty)
        Dim oSqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        Dim oRecipeProperty As HardgoodRecipeProperty
        Dim oRecipeProperties As New List(Of HardgoodRecipeProperty)
        Dim i As Integer = 1
        sSQL = " SELECT * FROM tblHardgoodRecipeProperties ORDER BY HardgoodRecipePropertyId"
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                oRecipeProperty = LoadHardgoodRecipeProperty(oDataReader)
                oRecipeProperties.Add(oRecipeProperty)
                i = i + 1
            End While
            Return oRecipeProperties
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If (Not oDataReader.IsClosed) Then
                    oDataReader.Close()
                End If
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one component for each tblComboRecipes row of the combo. The list order follows
    ''' SequenceNumber ascending. LoadThinRecipeComponentNewModel reads RecipeId, Quantity and
    ''' SequenceNumber from each row.
    ''' </summary>
    Public Function GetComboRecipeNewModel(ByVal ComboId As Integer, _
                                    ByVal RecipeProperties As List(Of RecipeProperty), _
                                    ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty), _
                                    ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty), _
                                    Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As List(Of ThinRecipeComponent)
        Dim RecipeComponents As New List(Of ThinRecipeComponent)
        Dim RecipeComponent As ThinRecipeComponent
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        ' ComboId is also exposed under the name RecipeId, and a constant IsCombo of 1 is added,
        ' so combo rows reach the shared loader with the same column names as recipe rows.
        sSQL = " SELECT  *, ComboId as RecipeId, 1 AS IsCombo FROM tblComboRecipes"
        sSQL += " WHERE ComboId = " + ComboId.ToString + " ORDER BY SequenceNumber ASC "
        SqlConnection.Open()
        oSqlCommand.Connection = SqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                RecipeComponent = LoadThinRecipeComponentNewModel(oDataReader, RecipeProperties, FlowerRecipeProperties, HardgoodRecipeProperties, AvoidFlowersAndHardgoodsComposition)
                RecipeComponents.Add(RecipeComponent)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return RecipeComponents
    End Function

    ''' <summary>
    ''' Builds components from the tblRecipes row or rows for RecipeId. Quantity is aliased from
    ''' Stems here, so this path always has a Quantity column for the shared loader.
    ''' </summary>
    Public Function GetThinRecipeComponentNewModel(ByVal RecipeId As Integer, _
                                       ByVal RecipeProperties As List(Of RecipeProperty), _
                                       ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty), _
                                       ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty), _
                                       Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As List(Of ThinRecipeComponent)

        Dim RecipeComponents As New List(Of ThinRecipeComponent)
        Dim RecipeComponent As ThinRecipeComponent
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        ' ISNULL turns a null Stems into a component Quantity of 0. LoadRecipeNewModel maps the
        ' same null Stems to Recipe.Quantity of -1, so the two quantities differ for such rows.
        sSQL = " SELECT  *, ISNULL(Stems, 0) AS Quantity  from tblRecipes"
        sSQL += " WHERE RecipeId = " + RecipeId.ToString()
        SqlConnection.Open()
        oSqlCommand.Connection = SqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                RecipeComponent = LoadThinRecipeComponentNewModel(oDataReader, RecipeProperties, FlowerRecipeProperties, HardgoodRecipeProperties, AvoidFlowersAndHardgoodsComposition)
                RecipeComponents.Add(RecipeComponent)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return RecipeComponents
    End Function

    ''' <summary>
    ''' Turns one query row into a ThinRecipeComponent: it loads the full recipe by id, copies
    ''' Quantity and SequenceNumber, supplies a fallback name and attaches box sizes. It only reads
    ''' the current row, so the caller owns Read and the reader's lifetime.
    ''' </summary>
    Public Function LoadThinRecipeComponentNewModel(ByVal DataReader As IDataReader, _
                                                    ByVal RecipeProperties As List(Of RecipeProperty), _
                                                    ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty), _
                                                    ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty), _
                                                    Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As ThinRecipeComponent
        Dim oRecipeComponent As New ThinRecipeComponent

        Dim ComboRecipeBoxSizes As New List(Of ComboRecipeBoxSize)

        ' The id set here is replaced on the next line, which assigns a whole new Recipe returned
        ' by GetRecipeNewModel. That call returns Nothing when tblRecipes has no row for the id.
        oRecipeComponent.Recipe.Id = CInt(DataReader("RecipeId"))
        ' For combo rows, the RecipeId column is the value aliased from ComboId in
        ' GetComboRecipeNewModel. That value is then looked up in tblRecipes.
        oRecipeComponent.Recipe = GetRecipeNewModel(DataReader("RecipeId"), RecipeProperties, FlowerRecipeProperties, HardgoodRecipeProperties, AvoidFlowersAndHardgoodsComposition)
        oRecipeComponent.Quantity = FormatLoadEntitieString(DataReader("Quantity"))
        ' The Catch swallows every failure in this block. That includes a missing SequenceNumber
        ' column and a Nothing recipe, whose Name access throws. In those cases SequenceNumber and
        ' the fallback name keep their defaults and loading continues.
        Try
            oRecipeComponent.SequenceNumber = FormatLoadEntitieString(DataReader("SequenceNumber"))
            ' A blank recipe name is replaced by the sequence number padded to three characters.
            ' Example: "7" becomes "007", "12" becomes "012", and "123" or longer stays as is. An
            ' empty sequence number leaves the name empty.
            If oRecipeComponent.Recipe.Name.Trim = "" Then
                Dim ceros As String = FormatLoadEntitieString(DataReader("SequenceNumber")).Trim
                If (ceros.Length = 1) Then
                    ceros = "00" + ceros
                ElseIf (ceros.Length = 2) Then
                    ceros = "0" + ceros
                End If
                oRecipeComponent.Recipe.Name = ceros
            End If
        Catch ex As Exception

        End Try

        ' Recipe BoxSize

        oRecipeComponent.ComboRecipeBoxSizes = GetComboRecipeBoxSizes(FormatLoadEntitieInteger(DataReader("RecipeId")))

        ' The box-size lookup above runs outside the Try, so an error there propagates to the
        ' caller, unlike the sequence-number handling.
        Return oRecipeComponent

    End Function

    ''' <summary>
    ''' Reads only the first matching row, because it uses If rather than While. It returns Nothing
    ''' when RecipeId has no row, so callers must allow for a Nothing recipe.
    ''' </summary>
    Public Function GetRecipeNewModel(ByVal RecipeId As Integer, _
                                 ByVal RecipeProperties As List(Of RecipeProperty), _
                                 ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty), _
                                 ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty), _
                                 Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As Recipe
        Dim oRecipe As New Recipe
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        ' The constant IsCombo of 0 supplies the IsCombo column that LoadRecipeNewModel reads. A
        ' recipe loaded through this path therefore gets IsCombo from 0, even when it is reached
        ' from a combo row.
        sSQL = " SELECT  * , 0 AS IsCombo from tblRecipes"
        sSQL += " WHERE RecipeId = " + RecipeId.ToString
        SqlConnection.Open()
        oSqlCommand.Connection = SqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            If oDataReader.Read Then
                oRecipe = LoadRecipeNewModel(oDataReader, RecipeProperties, FlowerRecipeProperties, HardgoodRecipeProperties, AvoidFlowersAndHardgoodsComposition)
            Else
                oRecipe = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If (Not oDataReader.IsClosed) Then
                    oDataReader.Close()
                End If
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return oRecipe
    End Function

    ''' <summary>
    ''' Maps one tblRecipes row to a Recipe. It also issues follow-up queries for product type,
    ''' property values, and flower and hardgood components. Those queries open their own
    ''' connections while the caller's reader stays open.
    ''' </summary>
    Public Function LoadRecipeNewModel(ByVal DataReader As IDataReader, ByVal RecipeProperties As List(Of RecipeProperty), _
                               ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty), _
                               ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty), _
                               Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As Recipe
        Dim oRecipe As New Recipe
        oRecipe.Id = FormatLoadEntitieInteger(DataReader("RecipeId"))
        oRecipe.Name = FormatLoadEntitieString(DataReader("Name"))
        oRecipe.IntegrationCode = FormatLoadEntitieString(DataReader("IntegrationCode"))
        oRecipe.Box.BoxCode = FormatLoadEntitieString(DataReader("BoxCode"))
        oRecipe.Season.Id = FormatLoadEntitieInteger(DataReader("SeasonId"))
        oRecipe.Collection.Id = FormatLoadEntitieInteger(DataReader("CollectionId"))
        oRecipe.Specifications = FormatLoadEntitieString(DataReader("Specifications"))
        ' Takes the query's constant column rather than a stored one, so its value depends on
        ' which Get method built the reader.
        oRecipe.IsCombo = DataReader("IsCombo")


        ' CInt on a DBNull ProductId throws InvalidCastException, so this line requires ProductId
        ' to be non-null.
        oRecipe.ProductType = GetProductType(CInt(DataReader("ProductId")))

        oRecipe.DefaultPackUnit = FormatLoadEntitieInteger(DataReader("PackUnit"))

        ' Quantity uses -1 to mark a null Stems, keeping it distinct from a stored 0.
        If DataReader("Stems") Is DBNull.Value Then
            oRecipe.Quantity = -1
        Else
            oRecipe.Quantity = FormatLoadEntitieInteger(DataReader("Stems"))
        End If

        ' Pack is set to -1 when Pack is null.
        If DataReader("Pack") Is DBNull.Value Then
            oRecipe.Pack = -1
        Else
            oRecipe.Pack = FormatLoadEntitieInteger(DataReader("Pack"))
        End If
        ' OwnerId is read from the OwnerCompanyId column; the property and column names differ.
        oRecipe.OwnerId = FormatLoadEntitieInteger(DataReader("OwnerCompanyId"))
        oRecipe.ForeignId = FormatLoadEntitieInteger(DataReader("ForeignId"))
        oRecipe.DateModified = FormatLoadEntitieDate(DataReader("DateModified"))
        oRecipe.ModifiedBy = FormatLoadEntitieString(DataReader("ModifiedBy"))

        'Recipe Property
        RecipeProperties = GetRecipeProperties()
        ' Property values are looked up by this row's RecipeId and matched against the catalog
        ' list assigned just above.
        oRecipe.RecipePropertyValues = GetRecipePropertyValues(DataReader("RecipeId"), RecipeProperties)

        ' With the flag set, both component lists are set to Nothing rather than to empty lists.
        ' Code reading FlowerComponents or HardgoodComponents must therefore test for Nothing, and
        ' no component queries run.
        If AvoidFlowersAndHardgoodsComposition Then
            oRecipe.FlowerRecipe.FlowerComponents = Nothing
            oRecipe.HardgoodRecipe.HardgoodComponents = Nothing
        Else
            'Recipe Flowers
            ' A DBNull FlowerRecipeId or HardgoodRecipeId skips the matching reads, leaving those
            ' members at their defaults.
            If Not DataReader("FlowerRecipeId") Is DBNull.Value Then
                ' FlowerRecipe.Id is assigned directly from the reader value, before the
                ' components are loaded for the same id.
                oRecipe.FlowerRecipe.Id = DataReader("FlowerRecipeId")
                ' The flower components come from GetFlowerRecipeNewModel, which receives the
                ' flower property catalog passed in from the entry point.
                oRecipe.FlowerRecipe.FlowerComponents = GetFlowerRecipeNewModel(DataReader("FlowerRecipeId"), FlowerRecipeProperties)
            End If

            'Recipe Hardgood
            If Not DataReader("HardgoodRecipeId") Is DBNull.Value Then
                ' Loads the hardgood components through GetHardgoodRecipeNewModel below, using a
                ' separate connection.
                oRecipe.HardgoodRecipe.HardgoodComponents = GetHardgoodRecipeNewModel(DataReader("HardgoodRecipeId"), HardgoodRecipeProperties)
            End If
        End If

        ' LifeCycle is assigned from the reader without a DBNull check, unlike Stems and Pack
        ' above.
        oRecipe.LifeCycle = DataReader("LifeCycle")

        ' ParentId and ParentIsCombo go through the shared Cast helper with an explicit TypeCode,
        ' as do UPC and UPCPrice below.
        oRecipe.ParentId = Cast(DataReader("ParentRecipeId"), TypeCode.Int32, False)
        oRecipe.ParentIsCombo = Cast(DataReader("ParentIsCombo"), TypeCode.Boolean, False)

        oRecipe.UPC = Cast(DataReader("UPC"), TypeCode.String, False)
        oRecipe.UPCPrice = Cast(DataReader("UPCPrice"), TypeCode.Decimal, True)
        ' DefaultManufacture is wrapped in its own Try, so a missing column or a failed conversion
        ' leaves the property at its default and does not abort the load.
        Try
            oRecipe.DefaultManufacture = Cast(DataReader("DefaultManufacture"), TypeCode.Int32, False)
        Catch ex As Exception
        End Try

        Return oRecipe
    End Function

    ''' <summary>
    ''' Returns the recipe property catalog ordered by RecipePropertyId. An empty table gives an
    ''' empty list. LoadRecipeNewModel also calls it for every recipe it maps.
    ''' </summary>
    Public Function GetRecipeProperties() As List(Of RecipeProperty)
        Dim oSqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        Dim oRecipeProperty As RecipeProperty
        Dim oRecipeProperties As New List(Of RecipeProperty)
        Dim i As Integer = 1
        sSQL = " SELECT * FROM tblRecipeProperties ORDER BY RecipePropertyId"
        oSqlConnection.Open()
        oSqlCommand.Connection = oSqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                oRecipeProperty = LoadRecipeProperty(oDataReader)
                oRecipeProperties.Add(oRecipeProperty)
                i = i + 1
            End While
            Return oRecipeProperties
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If (Not oDataReader.IsClosed) Then
                    oDataReader.Close()
                End If
            End If
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the hardgood lines of one hardgood recipe in SequenceNumber order, as
    ''' ThinHardgoodComponent objects. No matching rows gives an empty list.
    ''' </summary>
    Public Function GetHardgoodRecipeNewModel(ByVal HardgoodRecipeId As Integer, ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty)) As List(Of ThinHardgoodComponent)
        Dim RecipeComponents As New List(Of ThinHardgoodComponent)
        Dim RecipeComponent As ThinHardgoodComponent
        Dim SqlConnection As New SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String = ""
        sSQL = " SELECT tblHardgoodRecipes.*, "
        ' The CASE adds a two-letter TypeCode column derived from Type: Sleeve gives SL, Container
        ' CN, Pick PK, CANDLE CD and Other HG. It has no ELSE, so any other Type value yields
        ' NULL. Whether matching ignores case depends on the column's collation.
        sSQL += " TypeCode = CASE Type WHEN 'Sleeve' THEN 'SL' WHEN 'Container' THEN 'CN' WHEN 'Pick' THEN 'PK' WHEN "
        sSQL += " 'CANDLE' THEN 'CD' WHEN 'Other' THEN 'HG' END "
        sSQL += " FROM tblHardgoodRecipes WHERE HardgoodRecipeId = " + HardgoodRecipeId.ToString
        sSQL += " ORDER BY SequenceNumber ASC "
        SqlConnection.Open()

        oSqlCommand.Connection = SqlConnection
        oSqlCommand.CommandText = sSQL
        Try
            oDataReader = oSqlCommand.ExecuteReader
            While oDataReader.Read
                ' Each row, together with the computed TypeCode column, is mapped by
                ' LoadThinHardgoodComponentNewModel using the hardgood property catalog passed in.
                RecipeComponent = LoadThinHardgoodComponentNewModel(oDataReader, HardgoodRecipeProperties)
                RecipeComponents.Add(RecipeComponent)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDataReader Is Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            SqlConnection.Close()
            SqlConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return RecipeComponents
    End Function


#End Region

End Class
