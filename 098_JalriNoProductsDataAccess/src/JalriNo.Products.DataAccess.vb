' Reads recipe, combo, flower and hardgood rows from SQL Server tables into the product business
' entities of DBManagerProducts. GetRecipe passes a tblRecipes row to LoadRecipe. Unless
' composition is skipped, LoadRecipe calls GetFlowerRecipe and GetHardgoodRecipe, which query
' their own tables and build thin components row by row through the Load methods.
' GetRecipeComponents chooses between combo rows and one recipe row, and every ThinRecipeComponent
' it loads calls GetRecipe again, so one call can open several nested connections. FindCombo runs
' a temp-table batch that looks for a stored combo whose component list exactly matches a given
' one.
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities


Partial Public Class DBManagerProducts
    Inherits DBManagerCommon


#Region "LOADS"

    ''' <summary>
    ''' Builds a Recipe from the reader's current row; the caller must already have called Read, and
    ''' the row must carry an IsCombo column, which the queries in this class add as a constant.
    ''' </summary>
    Public Function LoadRecipe(ByVal DataReader As IDataReader, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As Recipe
        ' Asumes the DataReader has only one Recipe and is ready to Read
        Dim Item As New Recipe

        Item.Id = FormatLoadEntitieInteger(DataReader("RecipeId"))
        Item.Name = FormatLoadEntitieString(DataReader("Name"))
        Item.IntegrationCode = FormatLoadEntitieString(DataReader("IntegrationCode"))
        Item.Box.BoxCode = FormatLoadEntitieString(DataReader("BoxCode"))
        Item.Season.Id = FormatLoadEntitieInteger(DataReader("SeasonId"))
        Item.Collection.Id = FormatLoadEntitieInteger(DataReader("CollectionId"))
        Item.Specifications = FormatLoadEntitieString(DataReader("Specifications"))
        Item.IsCombo = DataReader("IsCombo")
        Item.ProductType = GetProductType(DataReader("ProductId"))
        Item.DefaultPackUnit = FormatLoadEntitieInteger(DataReader("PackUnit"))
        ' A DBNull Stems or Pack is stored as -1 rather than passed through
        ' FormatLoadEntitieInteger, so callers can tell an absent value from a read one.
        If DataReader("Stems") Is DBNull.Value Then Item.Quantity = -1 Else Item.Quantity = FormatLoadEntitieInteger(DataReader("Stems"))
        If DataReader("Pack") Is DBNull.Value Then Item.Pack = -1 Else Item.Pack = FormatLoadEntitieInteger(DataReader("Pack"))
        Item.OwnerId = FormatLoadEntitieInteger(DataReader("OwnerCompanyId"))
        Item.ForeignId = FormatLoadEntitieInteger(DataReader("ForeignId"))
        Item.DateModified = FormatLoadEntitieDate(DataReader("DateModified"))
        Item.ModifiedBy = FormatLoadEntitieString(DataReader("ModifiedBy"))
        ' With the flag set, both component lists become Nothing rather than empty lists and no
        ' further queries run, so callers must check for Nothing before iterating.
        If AvoidFlowersAndHardgoodsComposition Then
            Item.FlowerRecipe.FlowerComponents = Nothing
            Item.HardgoodRecipe.HardgoodComponents = Nothing
        Else
            ' A DBNull FlowerRecipeId or HardgoodRecipeId skips the matching reads, leaving those
            ' members at their defaults.
            If Not DataReader("FlowerRecipeId") Is DBNull.Value Then
                Item.FlowerRecipe.Id = DataReader("FlowerRecipeId")
                ' GetFlowerRecipe opens its own connection while this reader is still open on the
                ' caller's connection.
                Item.FlowerRecipe.FlowerComponents = GetFlowerRecipe(DataReader("FlowerRecipeId"))
            End If
            If Not DataReader("HardgoodRecipeId") Is DBNull.Value Then
                Item.HardgoodRecipe.HardgoodComponents = GetHardgoodRecipe(DataReader("HardgoodRecipeId"))
            End If
        End If
        Item.LifeCycle = DataReader("LifeCycle")
        Item.ParentId = Cast(DataReader("ParentRecipeId"), TypeCode.Int32, False)
        Item.ParentIsCombo = Cast(DataReader("ParentIsCombo"), TypeCode.Boolean, False)
        Item.UPC = Cast(DataReader("UPC"), TypeCode.String, False)
        Item.UPCPrice = Cast(DataReader("UPCPrice"), TypeCode.Decimal, True)
        ' Any failure reading DefaultManufacture, including a reader that lacks that column, is
        ' swallowed and leaves the property at its default.
        Try
            Item.DefaultManufacture = Cast(DataReader("DefaultManufacture"), TypeCode.Int32, False)
        Catch ex As Exception

        End Try
        Return Item

    End Function

    ''' <summary>
    ''' Builds a hardgood component from the current row, then fills its integration code, vendor
    ''' code, name and cost through further lookups keyed on the hardgood id and type.
    ''' </summary>
    Public Function LoadThinHardgoodComponent(ByVal DataReader As IDataReader) As ThinHardgoodComponent
        ' DataReader is ready to Read
        Dim Item As New ThinHardgoodComponent

        Dim DbHard As New DBManagerHardgoods(Me.ConnString)
        ' A reader without a usable HardgoodRecipeId value gives the component an Id of -1 instead
        ' of failing.
        Try
            Item.Id = FormatLoadEntitieInteger(DataReader("HardgoodRecipeId"))
        Catch ex As Exception
            Item.Id = -1
        End Try
        Item.Hardgood.Id = FormatLoadEntitieInteger(DataReader("HardgoodId"))
        Item.Hardgood.HardgoodType.Name = FormatLoadEntitieString(DataReader("Type"))
        Item.Hardgood.HardgoodType.Code = FormatLoadEntitieString(DataReader("TypeCode"))
        Item.Quantity = (DataReader("Quantity"))

        ' Only the type named exactly "Other" gets a subtype lookup through DBManagerHardgoods;
        ' every other type gets a Nothing subtype. The three lookups below receive the type
        ' object, so they see that subtype.
        If Item.Hardgood.HardgoodType.Name = "Other" Then

            Dim HardgoodSubType As New HardgoodSubType

            HardgoodSubType = DbHard.GetHardgoodSubType(Item.Hardgood.Id)

            Item.Hardgood.HardgoodType.HardgoodSubType = HardgoodSubType

        Else
            Item.Hardgood.HardgoodType.HardgoodSubType = Nothing
        End If

        Item.Hardgood.IntegrationCode = GetHardgoodIntegrationCode(Item.Hardgood.Id, Item.Hardgood.HardgoodType)
        Item.Hardgood.VendorCode = GetHardgoodVendorCode(Item.Hardgood.Id, Item.Hardgood.HardgoodType)
        Item.Hardgood.Name = GetHardgoodName(Item.Hardgood.Id, Item.Hardgood.HardgoodType)
        ' The suggested cost is looked up by type name and hardgood id, then converted to Double.
        Item.Hardgood.Cost = Convert.ToDouble(DbHard.GetHardgoodSuggestedCost(Item.Hardgood.HardgoodType.Name, Item.Hardgood.Id))
        Return Item

    End Function

    ''' <summary>
    ''' Builds a flower component from the current row; the flower itself comes from
    ''' DBManagerFlowers using the type, variety, grade and color ids read here.
    ''' </summary>
    Public Function LoadThinFlowerComponent(ByVal DataReader As IDataReader) As ThinFlowerComponent
        ' DataReader is ready to Read
        Dim Item As New ThinFlowerComponent
        Dim DbFlower As New DBManagerFlowers(Me.ConnString)
        Dim TypeId As Integer = FormatLoadEntitieInteger(DataReader("TypeId"))
        Dim ColorId As Integer = FormatLoadEntitieInteger(DataReader("ColorId"))
        Dim GradeId As Integer = FormatLoadEntitieInteger(DataReader("GradeId"))
        Dim VarietyId As Integer = FormatLoadEntitieInteger(DataReader("VarietyId"))

        ' The schema table is checked so that readers with no Id column still load; their
        ' components get Id -1.
        If DataReader.GetSchemaTable.Select("ColumnName='Id'").Length > 0 Then
            Item.Id = FormatLoadEntitieInteger(DataReader("Id"))
        Else
            Item.Id = -1
        End If
        Item.Flower.Id = FormatLoadEntitieInteger(DataReader("FlowerRecipeId"))
        ' The lookup takes its ids in the order type, variety, grade, color, which differs from
        ' the order they are read above.
        Item.Flower = DbFlower.GetThinFlowerForNewProductModel(TypeId, VarietyId, GradeId, ColorId)
        Item.Quantity = FormatLoadEntitieInteger(DataReader("Stems")) 'QUANTITY MUST BE = STEMS
        Item.SequenceNumber = FormatLoadEntitieInteger(DataReader("SequenceNumber"))

        ' The GramsPerBunch column feeds GramsPerStem; a DBNull value leaves GramsPerStem at its
        ' default.
        If Not DataReader("GramsPerBunch") Is DBNull.Value Then Item.GramsPerStem = FormatLoadEntitieDouble(DataReader("GramsPerBunch"))

        Return Item

    End Function
    ''' <summary>
    ''' Wraps one row in a ThinRecipeComponent whose Recipe is loaded again through GetRecipe, which
    ''' returns Nothing when RecipeId matches no tblRecipes row.
    ''' </summary>
    Public Function LoadThinRecipeComponent(ByVal DataReader As IDataReader, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As ThinRecipeComponent
        ' Asumes the DataReader has at least one ThinRecipeComponent to Read
        Dim Item As New ThinRecipeComponent

        item.Recipe.Id = DataReader("RecipeId")
        Item.Recipe = GetRecipe(DataReader("RecipeId"), AvoidFlowersAndHardgoodsComposition)
        Item.Quantity = FormatLoadEntitieString(DataReader("Quantity")) 'QUANTITY MUST BE = STEMS
        ' SequenceNumber is optional, so it is read only when the reader's schema includes that
        ' column.
        If DataReader.GetSchemaTable.Select("ColumnName='SequenceNumber'").Length > 0 Then
            Item.SequenceNumber = FormatLoadEntitieString(DataReader("SequenceNumber"))
        End If
        Return Item
    End Function


#End Region

#Region "GETS"

    ''' <summary>
    ''' Returns one hardgood component for each tblHardgoodRecipes row with the given id, or an
    ''' empty list when there are none.
    ''' </summary>
    Public Function GetHardgoodRecipe(ByVal HardgoodRecipeId As Integer) As List(Of ThinHardgoodComponent)


        Dim lista As New List(Of ThinHardgoodComponent)
        Dim Item As ThinHardgoodComponent
        Dim Conn As New SqlConnection(ConnString)
        Dim Comm As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim strSQL As String = ""
        strSQL = " SELECT tblHardgoodRecipes.*, "
        ' TypeCode is derived in SQL. For example, a Type of 'Sleeve' becomes 'SL' and 'Other'
        ' becomes 'HG'. Any Type not listed yields NULL.
        strSQL &= " TypeCode = CASE Type WHEN 'Sleeve' THEN 'SL' WHEN 'Container' THEN 'CN' WHEN 'Pick' THEN 'PK' WHEN "
        strSQL &= " 'CANDLE' THEN 'CD' WHEN 'Other' THEN 'HG' END "
        strSQL &= " FROM tblHardgoodRecipes WHERE HardgoodRecipeId = @HardgoodRecipeId"


        Conn.Open()
        Comm.Connection = Conn
        Comm.CommandText = strSQL
        Comm.Parameters.AddWithValue("@HardgoodRecipeId", HardgoodRecipeId)
        Try
            DataReader = Comm.ExecuteReader()
            Do While DataReader.Read
                ' Each row triggers the further lookups inside LoadThinHardgoodComponent while
                ' this reader stays open.
                Item = LoadThinHardgoodComponent(DataReader)
                lista.Add(Item)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            DataReader.Close()
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try

        Return lista

    End Function
    ''' <summary>
    ''' Returns one flower component for each tblFlowerRecipes row with the given id, or an empty
    ''' list when there are none.
    ''' </summary>
    Public Function GetFlowerRecipe(ByVal FlowerRecipeId As Integer) As List(Of ThinFlowerComponent)
        Dim lista As New List(Of ThinFlowerComponent)
        Dim Item As ThinFlowerComponent
        Dim Conn As New SqlConnection(ConnString)
        Dim Comm As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim strSQL As String = ""
        strSQL = " SELECT  * FROM tblFlowerRecipes"
        strSQL &= " WHERE FlowerRecipeId = @FlowerRecipeId"

        Conn.Open()
        Comm.Connection = Conn
        Comm.CommandText = strSQL
        Comm.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
        Try
            DataReader = Comm.ExecuteReader()

            Do While DataReader.Read
                Item = LoadThinFlowerComponent(DataReader)
                lista.Add(Item)
            Loop

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader may still be Nothing if ExecuteReader threw, so it is checked before
            ' closing.
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Conn.Close()
            Conn.Dispose()
            Comm.Dispose()
        End Try

        Return lista
    End Function

    ''' <summary>
    ''' Combos read their member rows from tblComboRecipes; plain recipes read their own tblRecipes
    ''' row as a single component.
    ''' </summary>
    Public Function GetRecipeComponents(ByVal RecipeId As Integer, ByVal IsCombo As Boolean, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As List(Of ThinRecipeComponent)
        Dim List As List(Of ThinRecipeComponent)
        If IsCombo Then
            List = GetComboRecipe(RecipeId, AvoidFlowersAndHardgoodsComposition)
        Else
            List = GetThinRecipeComponent(RecipeId, AvoidFlowersAndHardgoodsComposition)
        End If
        Return List
    End Function

    ''' <summary>
    ''' Wraps the tblRecipes row for RecipeId as thin components, usually a list of one, or an empty
    ''' list when no row matches.
    ''' </summary>
    Public Function GetThinRecipeComponent(ByVal RecipeId As Integer, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As List(Of ThinRecipeComponent)
        Dim lista As New List(Of ThinRecipeComponent)
        Dim Item As ThinRecipeComponent
        Dim Conn As New SqlConnection(ConnString)
        Dim Comm As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim strSQL As String = ""
        ' ISNULL supplies the Quantity column that LoadThinRecipeComponent reads, so a recipe with
        ' NULL Stems gets quantity 0.
        strSQL = " SELECT  *, ISNULL(Stems, 0) AS Quantity  from tblRecipes"
        strSQL &= " WHERE RecipeId = @RecipeId"

        Conn.Open()
        Comm.Connection = Conn
        Comm.CommandText = strSQL
        Comm.Parameters.AddWithValue("@RecipeId", RecipeId)
        Try
            DataReader = Comm.ExecuteReader()
            Do While DataReader.Read
                Item = LoadThinRecipeComponent(DataReader, AvoidFlowersAndHardgoodsComposition)
                lista.Add(Item)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Conn.Close()
            Conn.Dispose()
            Comm.Dispose()
        End Try

        Return lista
    End Function

    ''' <summary>
    ''' Returns one thin component for each tblComboRecipes row of the combo. Each component's
    ''' recipe is then loaded through GetRecipe.
    ''' </summary>
    Public Function GetComboRecipe(ByVal ComboId As Integer, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As List(Of ThinRecipeComponent)
        Dim Lista As New List(Of ThinRecipeComponent)
        Dim Item As ThinRecipeComponent
        Dim Conn As New SqlConnection(ConnString)
        Dim Comm As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim strSQL As String = ""
        ' The constant IsCombo column and the aliased RecipeId column sit alongside every table
        ' column returned by the star.
        strSQL = " SELECT  *, ComboId as RecipeId, 1 AS IsCombo FROM tblComboRecipes"
        strSQL &= " WHERE ComboId = @ComboId"

        Conn.Open()
        Comm.Connection = Conn
        Comm.CommandText = strSQL
        Comm.Parameters.AddWithValue("@ComboId", ComboId)
        Try
            DataReader = Comm.ExecuteReader()
            Do While DataReader.Read
                Item = LoadThinRecipeComponent(DataReader, AvoidFlowersAndHardgoodsComposition)
                Lista.Add(Item)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Conn.Close()
            Conn.Dispose()
            Comm.Dispose()
        End Try
        Return Lista
    End Function

    ''' <summary>
    ''' Only the first matching row is read; Nothing is returned when no row matches.
    ''' </summary>
    Public Function GetRecipe(ByVal RecipeId As Integer, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As Recipe
        ' Returns nothing if not found
        Dim Item As New Recipe

        Dim Conn As New SqlConnection(ConnString)
        Dim Comm As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim strSQL As String = ""
        ' The constant 0 AS IsCombo supplies the IsCombo column that LoadRecipe requires, so a
        ' recipe loaded here is always marked as not a combo.
        strSQL = " SELECT  * , 0 AS IsCombo from tblRecipes"
        strSQL &= " WHERE RecipeId = @RecipeId"

        Conn.Open()
        Comm.Connection = Conn
        Comm.CommandText = strSQL
        Comm.Parameters.AddWithValue("@RecipeId", RecipeId)
        Try
            DataReader = Comm.ExecuteReader()
            If DataReader.Read Then
                Item = LoadRecipe(DataReader, AvoidFlowersAndHardgoodsComposition)
            Else
                Item = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Conn.Close()
            Conn.Dispose()
            Comm.Dispose()
        End Try

        Return Item

    End Function

    ''' <summary>
    ''' Finds the local recipe that matches another company's recipe by OwnerId and ForeignId.
    ''' Composition is always loaded, and Nothing is returned when no row matches.
    ''' </summary>
    Public Function GetExternalRecipe(ByVal Recipe As Recipe) As Recipe
        Dim Item As Recipe
        Dim Conn As New SqlConnection(ConnString)
        Dim Comm As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim strSQL As String = "Select * , 0 AS IsCombo from tblRecipes WHERE OwnerCompanyId = @OwnerCompanyId"
        strSQL &= " AND ForeignId = @ForeignId"

        Conn.Open()
        Comm.Connection = Conn
        Comm.CommandText = strSQL
        Comm.Parameters.AddWithValue("@OwnerCompanyId", Recipe.OwnerId)
        Comm.Parameters.AddWithValue("@ForeignId", Recipe.ForeignId)
        Try
            DataReader = Comm.ExecuteReader()
            If DataReader.Read Then
                Item = LoadRecipe(DataReader)
            Else
                Item = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Conn.Close()
            Conn.Dispose()
            Comm.Dispose()
        End Try
        Return Item
    End Function
    ''' <summary>
    ''' Returns the id of a stored combo whose components exactly match the given recipe ids and
    ''' quantities, or -1 when none matches.
    ''' </summary>
    Public Function FindCombo(ByVal ThinComboRecipes As List(Of ThinRecipeComponent), Optional ByVal ContextCommand As SqlCommand = Nothing) As Integer
        Dim Conn As SqlConnection = Nothing
        Dim Comm As SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim strSQL As String
        Dim strSQLWhere As String = ""
        Dim RecipeListCount As Integer = 0
        Dim ComboId As Integer = -1
        Dim MustCloseConnection As Boolean = False
        strSQL = "CREATE TABLE #tempComboRecipes(ComboId int, rows int)"
        strSQL &= " INSERT INTO #tempComboRecipes"
        strSQL &= " SELECT ComboId, 0 from tblComboRecipes WHERE"
        ' Ids and quantities are concatenated into the SQL text as their ToString values rather
        ' than passed as parameters.
        For Each Item In ThinComboRecipes
            strSQLWhere &= " ("
            strSQLWhere &= " RecipeId = " & Item.Recipe.Id.ToString
            strSQLWhere &= " AND Quantity = " & Item.Quantity.ToString
            strSQLWhere &= ") OR"
            RecipeListCount += 1
        Next
        ' Left drops the trailing " OR". For example, two items give " ( RecipeId = 5 AND Quantity
        ' = 2) OR ( RecipeId = 7 AND Quantity = 1)". An empty list makes the length -3, and Left
        ' throws.
        strSQLWhere = Left(strSQLWhere, Len(strSQLWhere) - 3)
        strSQL &= strSQLWhere
        ' Each temp row's count is set to that combo's total number of rows in tblComboRecipes,
        ' matched or not.
        strSQL &= " UPDATE #tempComboRecipes SET"
        strSQL &= " rows = (SELECT COUNT(*) FROM tblComboRecipes WHERE #tempComboRecipes.ComboId = tblComboRecipes.ComboId " & _
        "GROUP BY ComboId)"
        strSQL &= " FROM tblComboRecipes"
        ' A combo qualifies only if its total rows and its matched rows both equal the list count.
        ' With two items, a combo with two rows that both match passes, while a combo with three
        ' rows, two of them matching, fails on its total.
        strSQL &= " SELECT ComboId,COUNT(*) FROM #tempComboRecipes WHERE rows = " & RecipeListCount.ToString
        strSQL &= " GROUP BY ComboId HAVING COUNT(*) = " & RecipeListCount.ToString
        strSQL &= " DROP TABLE #tempComboRecipes"
        ' With a ContextCommand, the caller's command and its connection are reused and left open,
        ' but its CommandType and CommandText are overwritten.
        If ContextCommand Is Nothing Then
            Conn = New SqlConnection(ConnString)
            Comm = New SqlCommand
            Conn.Open()
            Comm.Connection = Conn
        Else
            Comm = ContextCommand
        End If
        Comm.CommandType = CommandType.Text
        Comm.CommandText = strSQL
        Try
            DataReader = Comm.ExecuteReader()
            ' Only the first qualifying ComboId is returned.
            If DataReader.Read Then
                ComboId = DataReader("ComboId")
            Else
                ComboId = -1
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            If ContextCommand Is Nothing Then
                Conn.Close()
                Comm.Dispose()
                Conn.Dispose()
            End If
        End Try
        Return ComboId
    End Function

#End Region

End Class
