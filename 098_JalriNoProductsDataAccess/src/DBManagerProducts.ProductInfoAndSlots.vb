' Reads product, combo and recipe data from SQL Server, updates single product property values
' through stored procedures, and attaches a per-customer "Slot" value to loaded products. Products
' are loaded by other loaders in the class, and then the slot lookup runs once per product against
' the GetCustomerProductSlot procedure. Flower dictionary codes are found with a two-step query
' that falls back from an exact variety match to a match that ignores variety. Most reads build
' SQL text and go through the inherited GetDataTable. The others open their own connection and
' close and dispose it in a Finally block.
Imports System.Data.SqlClient
Imports System.Dynamic
Imports GalviNor.Core.DAF
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.BusinessEntities.FilterBusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities.FilterBusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities.FilterBusinessEntities
Imports JalriNo.Flowers.BusinessEntities.FilterBusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities.FilterBusinessEntities
Imports JalriNo.Tools

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region "Public Methods"

    ''' <summary>
    ''' Returns the first row for the combo only when it is active (IsActive = 1) and at life cycle
    ''' 0; an inactive or missing combo gives Nothing, so callers must check before reading columns.
    ''' </summary>
    Public Function GetProductInfoById(ByVal ComboId As Integer) As DataRow
        Dim sql As String
        Dim dt As New DataTable
        sql = "SELECT ComboId, Name, BoxCode, PackUnit, BunchesPerBox FROM tblCombos WHERE LifeCycle= 0 AND IsActive = 1 AND ComboId = " & ComboId.ToString & ""
        dt = MyBase.GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

#End Region
    Public Function UpdateRecipeUPCLabelsPropertyValue(ByVal ProductId As Integer, ByVal PropertyName As String, ByVal Value As String) As Boolean
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 100
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateRecipeUPCLabelsPropertyValue"
            cmd.Parameters.AddWithValue("@ProductBoxId", ProductId)
            cmd.Parameters.AddWithValue("@PropertyName", PropertyName)
            cmd.Parameters.AddWithValue("@value", Value)
            ProductId = cmd.ExecuteScalar()
            cmd.Parameters.Clear()
            cmd.CommandText = ""
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The connection and command are closed and disposed here so that both the success and
            ' the failure paths release them.
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as UpdateRecipeUPCLabelsPropertyValue but against the
    ''' UpdateProductPropertyValue procedure; True means only that no exception was raised.
    ''' </summary>
    Public Function UpdateProductPropertyValue(ByVal ProductId As Integer, ByVal PropertyName As String, ByVal Value As String) As Boolean
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 100
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateProductPropertyValue"
            cmd.Parameters.AddWithValue("@ProductBoxId", ProductId)
            cmd.Parameters.AddWithValue("@PropertyName", PropertyName)
            cmd.Parameters.AddWithValue("@Value", Value)
            ProductId = cmd.ExecuteScalar()
            cmd.Parameters.Clear()
            cmd.CommandText = ""
            Return True
        Catch ex As Exception
            Return False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads products through GetProductInstancesWithBoxSize, then makes sure each one carries
    ''' exactly one "Slot" property value, creating it when absent. This costs one database round
    ''' trip per product unless CustomerId is -1.
    ''' </summary>
    Public Function GetProductInstancesWithBoxSizeAndCustomer(ByVal ProductTemplates As List(Of ExpandoObject), UserName As String, ByVal CustomerId As Integer) As List(Of Product)
        Dim FallbackProducts As New List(Of Product)
        FallbackProducts = GetProductInstancesWithBoxSize(ProductTemplates, UserName)
        Dim SlotProp As ComboPropertyValue
        For Each item As Product In FallbackProducts
            If item.ComboPropertyValues Is Nothing Then
                item.ComboPropertyValues = New List(Of ComboPropertyValue)
            End If
            ' Matches on ComboProperty.Name, so every existing value in the list must have its
            ' ComboProperty set or this query throws.
            SlotProp = (From p In item.ComboPropertyValues Where p.ComboProperty.Name = "Slot" Select p).FirstOrDefault()
            If SlotProp Is Nothing Then
                SlotProp = New ComboPropertyValue
                SlotProp.ComboProperty = New ComboProperty With {.Name = "Slot"}
                item.ComboPropertyValues.Add(SlotProp)
            End If
            ' A CustomerId of -1 means no customer: the slot is set to an empty string and no
            ' database call is made.
            If CustomerId = -1 Then
                SlotProp.Value = ""
            Else
                ' The slot is looked up by the product's ParentId and its box code, so Box must be
                ' set on every product.
                SlotProp.Value = GetCustomerProductSlot(CustomerId, item.ParentId, item.Box.BoxCode)
            End If
        Next
        Return FallbackProducts
    End Function
    ''' <summary>
    ''' Calls GetCustomerProductSlot and turns a DBNull result into an empty string. When the
    ''' procedure returns no row at all, ExecuteScalar gives Nothing, which is not DBNull, so the
    ''' function returns Nothing rather than "". Errors are rethrown to the caller.
    ''' </summary>
    Private Function GetCustomerProductSlot(ByVal CustomerId As Integer, ByVal ProductId As Integer, ByVal BoxSize As String) As String
        Dim cmd As New SqlCommand
        Dim ReturnValue As String = ""
        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "GetCustomerProductSlot"
        cmd.Parameters.AddWithValue("@CustomerId", CustomerId)
        cmd.Parameters.AddWithValue("@ProductId", ProductId)
        cmd.Parameters.AddWithValue("@BoxSize", BoxSize)
        Try
            cmd.Connection.Open()
            Dim returnedvalue As Object = cmd.ExecuteScalar()
            If IsDBNull(returnedvalue) Then
                ReturnValue = ""
            Else
                ReturnValue = returnedvalue
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Cleanup runs in Finally so the connection is released whether the procedure succeeds
            ' or throws.
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Shortcut for GetProductWithSlot with no life cycle filter and flower and hardgood
    ''' composition included.
    ''' </summary>
    Public Function GetProductWithSlotProperty(ByVal RecipeId As Integer, ByVal CustomerId As Integer) As Product
        Return GetProductWithSlot(RecipeId, CustomerId, Nothing, False)
    End Function
    ''' <summary>
    ''' Chooses the old-model or new-model loader from GetActiveProductModel, then attaches the
    ''' "Slot" value the same way as GetProductInstancesWithBoxSizeAndCustomer. The loader must
    ''' return a product, because p is dereferenced straight away.
    ''' </summary>
    Public Function GetProductWithSlot(ByVal RecipeId As Integer, ByVal CustomerId As Integer, ByVal LifeCycle As ProductLifeCycle?, Optional ByVal AvoidFlowersAndHardgoodsComposition As Boolean = False) As Product
        Dim p As Product
        Dim ActiveProductModel As ActiveProductModel = GetActiveProductModel()
        If ActiveProductModel = JalriNo.Enums.ActiveProductModel.OldModel Then
            p = GetProductOldModel(RecipeId, LifeCycle, AvoidFlowersAndHardgoodsComposition)
        Else
            p = GetProductNewModel(RecipeId, LifeCycle, AvoidFlowersAndHardgoodsComposition)
        End If

        Dim SlotProp As ComboPropertyValue
        If p.ComboPropertyValues Is Nothing Then
            p.ComboPropertyValues = New List(Of ComboPropertyValue)
        End If
        SlotProp = (From k In p.ComboPropertyValues Where k.ComboProperty.Name = "Slot" Select k).FirstOrDefault()
        If SlotProp Is Nothing Then
            SlotProp = New ComboPropertyValue
            SlotProp.ComboProperty = New ComboProperty With {.Name = "Slot"}
            p.ComboPropertyValues.Add(SlotProp)
        End If
        If CustomerId = -1 Then
            SlotProp.Value = ""
        Else
            SlotProp.Value = GetCustomerProductSlot(CustomerId, p.ParentId, p.Box.BoxCode)
        End If
        Return p
    End Function
    ''' <summary>
    ''' Lists the box sizes of every recipe in the combo, one row per recipe box size, with PackUnit
    ''' taken from tblCombos. BunchesPerBox is table-qualified because tblCombos also has a
    ''' BunchesPerBox column. The parameter is compared with tblComboRecipes.ComboId.
    ''' </summary>
    Public Function GetComboRecipeBoxSizesDataTable(ByVal ParentRecipeId As Integer) As DataTable
        Dim Query As String
        Query = "SELECT SequenceNumber, BoxSizeCode, tblComboRecipeBoxSizes.BunchesPerBox, PackUnit "
        Query = Query & "FROM tblComboRecipeBoxSizes INNER JOIN tblComboRecipes ON "
        Query = Query & "tblComboRecipeBoxSizes.ComboRecipeId = tblComboRecipes.RecipeId "
        Query = Query & "INNER JOIN tblCombos ON tblComboRecipes.ComboId = tblCombos.ComboId "
        Query = Query & "WHERE tblComboRecipes.ComboId = " & ParentRecipeId.ToString()
        Return MyBase.GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Same joins and filter as GetComboRecipeBoxSizesDataTable but returns each box size code
    ''' once. The closing parenthesis is what separates the column name from the following FROM,
    ''' which has no leading space.
    ''' </summary>
    Public Function GetDistinctComboRecipeBoxSizesDataTable(ByVal ParentRecipeId As Integer) As DataTable
        Dim Query As String
        Query = "SELECT DISTINCT(BoxSizeCode)"
        Query = Query & "FROM tblComboRecipeBoxSizes INNER JOIN tblComboRecipes ON "
        Query = Query & "tblComboRecipeBoxSizes.ComboRecipeId = tblComboRecipes.RecipeId "
        Query = Query & "INNER JOIN tblCombos ON tblComboRecipes.ComboId = tblCombos.ComboId "
        Query = Query & "WHERE tblComboRecipes.ComboId = " & ParentRecipeId.ToString()
        Return MyBase.GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Looks up a flower code by type, grade, color and variety for the given standard and code
    ''' type. If that finds nothing, it repeats the lookup without variety. Any exception yields an
    ''' empty string, so "" means both no match and failure.
    ''' </summary>
    Public Function GetJalreRiaFlowerCodeForQueens(ByVal FlowerTypeId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerVarietyId As Integer, ByVal StandarCode As String, ByVal CodeType As String) As String

        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sql As String
        Dim retValue As String

        Try

            ' Open the connection
            cnn.Open()
            cmd.Connection = cnn

            ' first try with variety
            sql = " SELECT Code FROM qryJalreRiaFlowersDictionary "
            sql = sql & " WHERE TypeId = " & FlowerTypeId.ToString & " AND "
            sql = sql & " GradeId = " & FlowerGradeId.ToString & " AND "
            sql = sql & " ColorId = " & FlowerColorId.ToString & " AND"
            ' String criteria go through FormatSQLString, while the integer ids are concatenated
            ' with ToString.
            sql = sql & " VarietyId = " & FlowerVarietyId.ToString & " AND Standard = " & DBManagerCommon.FormatSQLString(StandarCode) & " AND CodeType = " & DBManagerCommon.FormatSQLString(CodeType) & ""
            cmd.CommandText = sql

            ' A missing row (Nothing) or a NULL Code both count as no match. With no ORDER BY, the
            ' database decides which Code is returned when several rows match.
            If Not cmd.ExecuteScalar Is Nothing AndAlso Not cmd.ExecuteScalar Is DBNull.Value Then
                retValue = cmd.ExecuteScalar
            Else
                retValue = ""
            End If

            ' The fallback also runs when the exact match exists but its Code is an empty string.
            ' For example, if variety 12 has no entry, any entry with the same type, grade and
            ' color is used.
            If retValue = "" Then ' try with  no variety
                sql = " SELECT Code FROM qryJalreRiaFlowersDictionary "
                sql = sql & " WHERE TypeId = " & FlowerTypeId.ToString & " AND "
                sql = sql & " GradeId = " & FlowerGradeId.ToString & " AND "
                sql = sql & " ColorId = " & FlowerColorId.ToString
                sql = sql & " And Standard = " & DBManagerCommon.FormatSQLString(StandarCode) & " And CodeType = " & DBManagerCommon.FormatSQLString(CodeType) & ""
                cmd.CommandText = sql
                If Not cmd.ExecuteScalar Is Nothing AndAlso Not cmd.ExecuteScalar Is DBNull.Value Then
                    retValue = cmd.ExecuteScalar
                Else
                    retValue = ""
                End If
            End If

        Catch ex As Exception
            retValue = ""
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try

        Return retValue

    End Function
    ''' <summary>
    ''' For each recipe in the combo, returns its sequence number and the value of the named
    ''' hardgood recipe property. The join chain runs from combo recipes through recipes and
    ''' hardgood recipes to property values and property definitions. Single quotes in PropertyName
    ''' are doubled so the name stays inside the string literal.
    ''' </summary>
    Public Function GetHardgoodsRecipePropertyValues(ByVal ProductId As Integer, ByVal PropertyName As String) As DataTable
        Dim Query As String
        Query = "SELECT tblComboRecipes.SequenceNumber,tblHardgoodRecipePropertyValues.Value FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId " & _
                "INNER JOIN tblhardgoodrecipes On tblRecipes.HardgoodRecipeId = tblhardgoodrecipes.HardgoodRecipeId " & _
                "INNER JOIN tblHardgoodRecipePropertyValues ON tblhardgoodrecipes.Id = tblHardgoodRecipePropertyValues.HardgoodRecipeId " & _
                "INNER JOIN tblHardgoodRecipeProperties On tblHardgoodRecipePropertyValues.HardgoodRecipePropertyId = tblHardgoodRecipeProperties.HardgoodRecipePropertyId " & _
                "WHERE tblHardgoodRecipeProperties.Name = '" & Replace(PropertyName, "'", "''") & "' AND " & _
                "tblComboRecipes.ComboId = " & ProductId.ToString
        Return MyBase.GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Acts as an existence check: because of TOP 1, the list holds at most one element, the
    ''' ComboId itself, when any customer product row references it, and is empty otherwise.
    ''' </summary>
    Public Function GetCustomerProduct(ByVal ComboId As Integer) As List(Of Integer)
        Dim CustomerProduct As New List(Of Integer)
        Dim Query As String
        Query = "SELECT TOP 1 ComboId FROM tblCustomersProducts WHERE ComboId = " & ComboId.ToString()
        Dim dt As DataTable = MyBase.GetDataTable(Query)
        For Each dr As DataRow In dt.Rows
            CustomerProduct.Add(dr("ComboId"))
        Next
        Return CustomerProduct
    End Function
    ''' <summary>
    ''' Loads one recipe row into a thin Recipe through LoadThinParentRecipeNewModel and returns
    ''' Nothing when no row has that RecipeId. Exceptions during reading are rethrown after the
    ''' reader and connection are closed.
    ''' </summary>
    Public Function GetThinParentRecipeNewModel(ByVal RecipeId As Integer) As Recipe
        Dim p As New Recipe
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim sql As String = ""
        ' The constant IsCombo column is added because tblRecipes does not supply it and the
        ' loader reads it from the reader.
        sql = " SELECT  * , 0 AS IsCombo from tblRecipes"
        sql = sql & " WHERE RecipeId = " & RecipeId.ToString

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = sql
        Try
            DataReader = cmd.ExecuteReader()
            If DataReader.Read() Then
                p = LoadThinParentRecipeNewModel(DataReader)
            Else
                p = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                End If
            End If
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        Return p
    End Function
    ''' <summary>
    ''' Maps the reader's current row to a Recipe, so the reader must already be positioned on a row
    ''' that has every column named here. It relies on a new Recipe already having Box, Season and
    ''' Collection objects, because their members are set directly.
    ''' </summary>
    Public Function LoadThinParentRecipeNewModel(ByVal DataReader As IDataReader) As Recipe
        Dim p As New Recipe
        p.Id = FormatLoadEntitieInteger(DataReader("RecipeId"))
        p.Name = FormatLoadEntitieString(DataReader("Name"))
        p.IntegrationCode = FormatLoadEntitieString(DataReader("IntegrationCode"))
        p.Box.BoxCode = FormatLoadEntitieString(DataReader("BoxCode"))
        p.Season.Id = FormatLoadEntitieInteger(DataReader("SeasonId"))
        p.Collection.Id = FormatLoadEntitieInteger(DataReader("CollectionId"))
        p.Specifications = FormatLoadEntitieString(DataReader("Specifications"))
        p.IsCombo = DataReader("IsCombo")
        ' ProductId is converted with CInt, so a NULL ProductId makes loading fail. GetProductType
        ' is called while this reader is still open.
        p.ProductType = GetProductType(CInt(DataReader("ProductId")))
        p.DefaultPackUnit = FormatLoadEntitieInteger(DataReader("PackUnit"))
        ' A NULL Stems becomes -1 so callers can tell "not set" apart from a real quantity of 0.
        If DataReader("Stems") Is DBNull.Value Then
            p.Quantity = -1
        Else
            p.Quantity = FormatLoadEntitieInteger(DataReader("Stems"))
        End If

        ' Pack uses the same -1 convention for NULL as Quantity.
        If DataReader("Pack") Is DBNull.Value Then
            p.Pack = -1
        Else
            p.Pack = FormatLoadEntitieInteger(DataReader("Pack"))
        End If

        p.OwnerId = FormatLoadEntitieInteger(DataReader("OwnerCompanyId"))
        p.ForeignId = FormatLoadEntitieInteger(DataReader("ForeignId"))
        p.DateModified = FormatLoadEntitieDate(DataReader("DateModified"))
        p.ModifiedBy = FormatLoadEntitieString(DataReader("ModifiedBy"))
        p.LifeCycle = DataReader("LifeCycle")
        p.ParentId = DBManagerCommon.Cast(DataReader("ParentRecipeId"), TypeCode.Int32, False)
        p.ParentIsCombo = DBManagerCommon.Cast(DataReader("ParentIsCombo"), TypeCode.Boolean, False)
        p.UPC = DBManagerCommon.Cast(DataReader("UPC"), TypeCode.String, False)
        p.UPCPrice = DBManagerCommon.Cast(DataReader("UPCPrice"), TypeCode.Decimal, True)
        ' If the DefaultManufacture column is absent, reading it throws and the property keeps
        ' whatever value the new Recipe had.
        Try
            p.DefaultManufacture = DBManagerCommon.Cast(DataReader("DefaultManufacture"), TypeCode.Int32, False)
        Catch ex As Exception
            'Do not throw exception since the database must update
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Delegates to FillProductNewModelDocumentDB with Nothing as its second argument and returns
    ''' the product it produces.
    ''' </summary>
    Public Function FillProductDocumentDB(ByVal product As Product) As Product
        product = FillProductNewModelDocumentDB(product, Nothing)
        Return product
    End Function


End Class
