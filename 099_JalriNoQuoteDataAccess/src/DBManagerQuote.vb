Imports System.Data.SqlClient
Imports JalriNo.Quote.BussinesEntities
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Common.BusinessEntities

Partial Public Class DBManagerQuote
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Constructors"
    'Inicializa el constructor con una cadena de conexion definida
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub
#End Region

#Region "ProductQuote"
    ''' <summary>
    ''' Guardar Un ProductQuote
    ''' </summary>
    ''' <param name="ProductQuote"></param>
    ''' <remarks></remarks>
    Public Function SaveProductQuote(ByVal ProductQuote As ProductQuote, Optional ByVal ContextCommand As SqlCommand = Nothing) As ProductQuote
        'Definimos un query en blanco
        Dim Query As String = ""

        'Creando un objeto de conexion
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Declaracionde la transaccion
        Dim Transaction As SqlTransaction

        If ContextCommand IsNot Nothing Then
            Command = ContextCommand
        Else
            'Creando un objeto de conexion
            Conexion = New SqlConnection(ConnString)
            'Creando un comando para conectar a la BD
            Command = New SqlCommand
            'abriendo la conexion
            Conexion.Open()
            'Definimos la transaccion
            Transaction = Conexion.BeginTransaction()
            'Definimos la conexion del comando
            Command.Connection = Conexion
            'definimos que tipo de comando es
            Command.CommandType = CommandType.Text
            'Asociamos la transaction al comando
            Command.Transaction = Transaction
        End If

        Try
            'Si es nuevo se inserta si no se actualiza
            If ProductQuote.Id = -1 Then
                'Mensaje del query
                Query = " INSERT INTO tblProductQuotes ("

                Query &= "ProductCode,"
                Query &= " ProductName,"
                Query &= " Reference,"
                Query &= " PriceLevelId,"
                Query &= " OwnerUserId,"
                Query &= " RecipeId,"
                Query &= " IsCombo,"
                Query &= " DateCreated,"
                Query &= " FlowerShrink,"
                Query &= " HardgoodShrink,"
                Query &= " PackingShrink,"
                Query &= " Labor,"
                Query &= " Overhead,"
                Query &= " NetMargin,"
                Query &= " BoxesPerOrder,"
                Query &= " ProductBuildingModeId)"

                Query &= " VALUES ("
                Query &= FormatSQLString(ProductQuote.ProductCode) + ","
                Query &= FormatSQLString(ProductQuote.ProductName) + ","
                Query &= FormatSQLString(ProductQuote.Reference) + ","
                Query &= FormatSQLString(ProductQuote.PriceLevel.Id) + ","
                Query &= FormatSQLString(ProductQuote.OwnerUserId) + ","
                Query &= FormatSQLString(ProductQuote.ThinProduct.Id) + ","
                Query &= FormatSQLString(ProductQuote.ThinProduct.IsCombo) + ","
                Query &= "GETDATE()" + ","
                Query &= FormatSQLString(ProductQuote.FlowerShrink) + ","
                Query &= FormatSQLString(ProductQuote.HardgoodShrink) + ","
                Query &= FormatSQLString(ProductQuote.PackingShrink) + ","
                Query &= FormatSQLString(ProductQuote.Labor) + ","
                Query &= FormatSQLString(ProductQuote.Overhead) + ","
                Query &= FormatSQLString(ProductQuote.NetMargin) + ","
                Query &= FormatSQLString(ProductQuote.BoxesPerOrder) + ","
                Query &= FormatSQLString(ProductQuote.ProductBuildingModeId) + ")"

                Command.CommandText = Query
                Command.ExecuteNonQuery()

                'se obtiene el identity
                Command.CommandText = "SELECT @@IDENTITY"
                ProductQuote.Id = Command.ExecuteScalar

                ProductQuote = SaveProductQuoteBoxes(ProductQuote, Command)
                ProductQuote = SaveProductQuoteRecipes(ProductQuote, Command)
            Else
                Query = " UPDATE tblProductQuotes SET ProductCode = " + FormatSQLString(ProductQuote.ProductCode)
                Query &= " ,PriceLevelId = " + FormatSQLString(ProductQuote.PriceLevel.Id)
                Query &= " ,ProductName = " + FormatSQLString(ProductQuote.ProductName)
                Query &= " ,Reference = " + FormatSQLString(ProductQuote.Reference)
                Query &= " ,FlowerShrink = " + FormatSQLString(ProductQuote.FlowerShrink)
                Query &= " ,HardgoodShrink = " + FormatSQLString(ProductQuote.HardgoodShrink)
                Query &= " ,PackingShrink = " + FormatSQLString(ProductQuote.PackingShrink)
                Query &= " ,Labor = " + FormatSQLString(ProductQuote.Labor)
                Query &= " ,Overhead = " + FormatSQLString(ProductQuote.Overhead)
                Query &= " ,NetMargin = " + FormatSQLString(ProductQuote.NetMargin)
                Query &= " ,BoxesPerOrder = " + FormatSQLString(ProductQuote.BoxesPerOrder)
                Query &= " ,RecipeId = " + FormatSQLString(ProductQuote.ThinProduct.Id)
                Query &= " ,IsCombo = " + FormatSQLString(ProductQuote.IsCombo)
                Query &= " WHERE ProductQuoteId = " & ProductQuote.Id.ToString
                Command.CommandText = Query
                Command.ExecuteNonQuery()

                ProductQuote = SaveProductQuoteBoxes(ProductQuote, Command)
                ProductQuote = SaveProductQuoteRecipes(ProductQuote, Command)
            End If

            If ContextCommand Is Nothing Then
                Transaction.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                Transaction.Rollback()
            End If
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                Conexion.Close()
                Transaction.Dispose()
                Command.Dispose()
                Conexion.Dispose()
            End If
        End Try

        Return ProductQuote
    End Function

    Public Function UpdateProductQuote(ByVal ProductQuote As ProductQuote, ByRef Command As SqlCommand) As ProductQuote
        Dim Query As String = " UPDATE tblProductQuotes SET ProductCode = " + FormatSQLString(ProductQuote.ProductCode)
        Query &= " ,PriceLevelId = " + FormatSQLString(ProductQuote.PriceLevel.Id)
        Query &= " ,ProductName = " + FormatSQLString(ProductQuote.ProductName)
        Query &= " ,Reference = " + FormatSQLString(ProductQuote.Reference)
        Query &= " ,FlowerShrink = " + FormatSQLString(ProductQuote.FlowerShrink)
        Query &= " ,HardgoodShrink = " + FormatSQLString(ProductQuote.HardgoodShrink)
        Query &= " ,PackingShrink = " + FormatSQLString(ProductQuote.PackingShrink)
        Query &= " ,Labor = " + FormatSQLString(ProductQuote.Labor)
        Query &= " ,Overhead = " + FormatSQLString(ProductQuote.Overhead)
        Query &= " ,NetMargin = " + FormatSQLString(ProductQuote.NetMargin)
        Query &= " ,BoxesPerOrder = " + FormatSQLString(ProductQuote.BoxesPerOrder)
        Query &= " ,RecipeId = " + FormatSQLString(ProductQuote.ThinProduct.Id)
        Query &= " ,IsCombo = " + FormatSQLString(ProductQuote.IsCombo)
        Query &= " WHERE ProductQuoteId = " & ProductQuote.Id.ToString
        Command.CommandText = Query
        Command.ExecuteNonQuery()
        Return ProductQuote
    End Function

    Public Function SaveProductQuoteBoxes(ByVal ProductQuote As ProductQuote, ByRef Command As SqlCommand) As ProductQuote
        For Each ProductQuoteBox As ProductQuoteBox In ProductQuote.ProductQuoteBoxes
            If ProductQuoteBox.Id = -1 Then
                Dim Query As String = " INSERT INTO tblProductQuoteBoxes (ProductQuoteId,"
                Query &= " BoxCode, "
                Query &= " FlowersCost,"
                Query &= " FlowersShrinkCost, "
                Query &= " HardgoodsCost,"
                Query &= " HardgoodsShrinkCost,"
                Query &= " PackingCost,"
                Query &= " PackingShrinkCost,"
                Query &= " Labor,"
                Query &= " Overhead,"
                Query &= " NetMargin,"
                Query &= " TotalStems,"
                Query &= " TotalBunches)"
                Query &= "VALUES ("
                Query = Query + FormatSQLString(ProductQuote.Id) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.ThinBox.BoxCode) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.FlowersCost) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.FlowersShrinkCost) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.HardgoodsCost) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.HardgoodsShrinkCost) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.PackingCost) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.PackingShrinkCost) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.Labor) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.Overhead) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.NetMargin) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.TotalStems) + ","
                Query = Query + FormatSQLString(ProductQuoteBox.TotalBunches) + ")"
                Command.CommandText = Query
                Command.ExecuteNonQuery()

                Command.CommandText = "SELECT @@IDENTITY"
                ProductQuoteBox.Id = Command.ExecuteScalar

            Else
                Dim Query As String = " UPDATE tblProductQuoteBoxes SET FlowersCost = " + FormatSQLString(ProductQuoteBox.FlowersCost)
                Query &= " ,FlowersShrinkCost = " + FormatSQLString(ProductQuoteBox.FlowersShrinkCost)
                Query &= " ,HardgoodsCost = " + FormatSQLString(ProductQuoteBox.HardgoodsCost)
                Query &= " ,HardgoodsShrinkCost = " + FormatSQLString(ProductQuoteBox.HardgoodsShrinkCost)
                Query &= " ,PackingCost = " + FormatSQLString(ProductQuoteBox.PackingCost)
                Query &= " ,PackingShrinkCost = " + FormatSQLString(ProductQuoteBox.PackingShrinkCost)
                Query &= " ,Labor = " + FormatSQLString(ProductQuoteBox.Labor)
                Query &= " ,Overhead = " + FormatSQLString(ProductQuoteBox.Overhead)
                Query &= " ,NetMargin = " + FormatSQLString(ProductQuoteBox.NetMargin)
                Query &= " ,TotalStems = " + FormatSQLString(ProductQuoteBox.TotalStems)
                Query &= " ,TotalBunches = " + FormatSQLString(ProductQuoteBox.TotalBunches)
                Query &= " WHERE ProductQuoteBoxId = " & ProductQuoteBox.Id.ToString
                Command.CommandText = Query
                Command.ExecuteNonQuery()

            End If
        Next
        Return ProductQuote
    End Function

    Public Function SaveProductQuoteRecipes(ByVal ProductQuote As ProductQuote, ByRef Command As SqlCommand) As ProductQuote
        For Each ProductQuoteRecipe As ProductQuoteRecipe In ProductQuote.ProductQuoteRecipes

            Dim FlowerIds As String = ""
            Dim HardgoodIds As String = ""
            Dim Query As String

            If ProductQuoteRecipe.Id = -1 Then

                Query = " INSERT INTO tblProductQuoteRecipes (ProductQuoteId,"
                Query &= " RecipeId) VALUES ("
                Query = Query + FormatSQLString(ProductQuote.Id) + ","
                Query = Query + FormatSQLString(ProductQuoteRecipe.ThinProduct.Id) + ")"
                Command.CommandText = Query
                Command.ExecuteNonQuery()

                Command.CommandText = "SELECT @@IDENTITY"
                ProductQuoteRecipe.Id = Command.ExecuteScalar

                For Each ProductQuoteFlowerRecipe As ProductQuoteFlowerRecipe In ProductQuoteRecipe.ProductQuoteFlowerRecipes
                    ProductQuoteFlowerRecipe.ProductQuoteRecipeId = ProductQuoteRecipe.Id
                    ProductQuoteFlowerRecipe = SaveProductQuoteFlowerRecipe(ProductQuoteFlowerRecipe, Command)
                    FlowerIds += ProductQuoteFlowerRecipe.Id.ToString + ","
                Next

                For Each ProductQuoteRecipeBox As ProductQuoteRecipeBox In ProductQuoteRecipe.ProductQuoteRecipeBoxes
                    Dim ProductQuoteBoxId As Integer
                    ProductQuoteRecipeBox.ProductQuoteRecipeId = ProductQuoteRecipe.Id

                    ' Si el productQuoteBoxId es menor a cero Entonces asumo que viene un Box, ya que los id son positivos 
                    If ProductQuoteRecipeBox.ProductQuoteBoxId = -1 Then
                        ProductQuoteBoxId = FindProductQuoteBoxId(ProductQuote.ProductQuoteBoxes, ProductQuoteRecipeBox.Box.BoxCode)
                        ProductQuoteRecipeBox.ProductQuoteBoxId = ProductQuoteBoxId
                    End If

                    ProductQuoteRecipeBox = SaveProductQuoteRecipeBox(ProductQuoteRecipeBox, Command)
                Next

                For Each ProductQuoteHardgoodRecipe As ProductQuoteHardgoodRecipe In ProductQuoteRecipe.ProductQuoteHardgoodRecipes
                    ProductQuoteHardgoodRecipe.ProductQuoteRecipeId = ProductQuoteRecipe.Id
                    ProductQuoteHardgoodRecipe = SaveProductQuoteHardgoodRecipe(ProductQuoteHardgoodRecipe, Command)
                    HardgoodIds += ProductQuoteHardgoodRecipe.Id.ToString + ","
                Next

            Else

                For Each ProductQuoteFlowerRecipe As ProductQuoteFlowerRecipe In ProductQuoteRecipe.ProductQuoteFlowerRecipes
                    ProductQuoteFlowerRecipe.ProductQuoteRecipeId = ProductQuoteRecipe.Id
                    ProductQuoteFlowerRecipe = SaveProductQuoteFlowerRecipe(ProductQuoteFlowerRecipe, Command)
                    FlowerIds += ProductQuoteFlowerRecipe.Id.ToString + ","
                Next

                For Each ProductQuoteRecipeBox As ProductQuoteRecipeBox In ProductQuoteRecipe.ProductQuoteRecipeBoxes
                    Dim ProductQuoteBoxId As Integer
                    ProductQuoteRecipeBox.ProductQuoteRecipeId = ProductQuoteRecipe.Id

                    ' Si el productQuoteBoxId es menor a cero Entonces asumo que viene un Box, ya que los id son positivos 
                    If ProductQuoteRecipeBox.ProductQuoteBoxId = -1 Then
                        ProductQuoteBoxId = FindProductQuoteBoxId(ProductQuote.ProductQuoteBoxes, ProductQuoteRecipeBox.Box.BoxCode)
                        ProductQuoteRecipeBox.ProductQuoteBoxId = ProductQuoteBoxId
                    End If

                    ProductQuoteRecipeBox = SaveProductQuoteRecipeBox(ProductQuoteRecipeBox, Command)
                Next

                For Each ProductQuoteHardgoodRecipe As ProductQuoteHardgoodRecipe In ProductQuoteRecipe.ProductQuoteHardgoodRecipes
                    ProductQuoteHardgoodRecipe.ProductQuoteRecipeId = ProductQuoteRecipe.Id
                    ProductQuoteHardgoodRecipe = SaveProductQuoteHardgoodRecipe(ProductQuoteHardgoodRecipe, Command)
                    HardgoodIds += ProductQuoteHardgoodRecipe.Id.ToString + ","
                Next
            End If


            ' Procedemos a borrar las flores que no van
            FlowerIds = FlowerIds.TrimEnd(",")
            HardgoodIds = HardgoodIds.TrimEnd(",")

            ' Sin componentes la lista no puede quedar vacia
            If FlowerIds = "" Then FlowerIds = "-1"
            If HardgoodIds = "" Then HardgoodIds = "-1"

            Query = " DELETE FROM tblProductQuoteFlowerRecipes WHERE ProductQuoteRecipeId = " + ProductQuoteRecipe.Id.ToString + " AND ProductQuoteFlowerRecipeId NOT IN (" + FlowerIds + ")"
            Command.CommandText = Query
            Command.ExecuteNonQuery()

            ' Procedemos a borrar los hardgoods que no van
            Query = " DELETE FROM tblProductQuoteHardgoodRecipes WHERE ProductQuoteRecipeId = " + ProductQuoteRecipe.Id.ToString + " AND ProductQuoteHardgoodRecipeId NOT IN (" + HardgoodIds + ")"
            Command.CommandText = Query
            Command.ExecuteNonQuery()

        Next
        Return ProductQuote
    End Function

    Public Function FindProductQuoteBoxId(ByVal ProductQuoteBoxes As List(Of ProductQuoteBox), ByVal BoxCode As String) As Integer
        For Each Box As ProductQuoteBox In ProductQuoteBoxes
            If Box.ThinBox.BoxCode.Trim = BoxCode.Trim Then
                FindProductQuoteBoxId = Box.Id
            End If
        Next
    End Function

    Public Function SaveProductQuoteFlowerRecipe(ByVal ProductQuoteFlowerRecipe As ProductQuoteFlowerRecipe, ByRef Command As SqlCommand) As ProductQuoteFlowerRecipe
        'Definimos un query en blanco
        Dim Query As String

        'Si es nueva insertamos el ProductQuoteFlowerRecipe
        If ProductQuoteFlowerRecipe.Id = -1 Then
            'Mensaje del query
            Query = " INSERT INTO tblProductQuoteFlowerRecipes (ProductQuoteRecipeId,"
            Query &= " FlowerRecipeId,"
            Query &= " FlowerTypeId,"
            Query &= " FlowerColorId,"
            Query &= " FlowerGradeId,"
            Query &= " FlowerVarietyId,"
            Query &= " Cost,"
            Query &= " SuggestedCost) VALUES ("
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.ProductQuoteRecipeId) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.FlowerRecipeId) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.FlowerTypeId) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.FlowerColorId) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.FlowerGradeId) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.FlowerVarietyId) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.Cost) + ","
            Query = Query + FormatSQLString(ProductQuoteFlowerRecipe.SuggestedCost) + ")"

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            'se obtiene el identity
            Command.CommandText = "SELECT @@IDENTITY"
            ProductQuoteFlowerRecipe.Id = Command.ExecuteScalar

            ' Actualizar global de recipes
            Query = " UPDATE tblFlowerRecipes SET Stems = " + ProductQuoteFlowerRecipe.ThinFlower.Quantity.ToString
            Query &= " WHERE FlowerRecipeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerRecipeId)
            Query &= " AND TypeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerTypeId)
            Query &= " AND GradeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerGradeId)
            Query &= " AND ColorId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerColorId)
            Query &= " AND VarietyId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerVarietyId)

            Command.CommandText = Query
            Command.ExecuteNonQuery()

        Else
            'Si ya existe lo actualizamos
            Query = " UPDATE tblProductQuoteFlowerRecipes SET Cost = " + FormatSQLString(ProductQuoteFlowerRecipe.Cost)
            Query &= " ,SuggestedCost = " + FormatSQLString(ProductQuoteFlowerRecipe.SuggestedCost)
            Query &= " ,FlowerRecipeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerRecipeId)
            Query &= " ,FlowerTypeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerTypeId)
            Query &= " ,FlowerColorId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerColorId)
            Query &= " ,FlowerGradeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerGradeId)
            Query &= " ,FlowerVarietyId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerVarietyId)
            Query &= " WHERE ProductQuoteFlowerRecipeId = " & ProductQuoteFlowerRecipe.Id.ToString

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            ' Actualizando global de recipes
            Query = " UPDATE tblFlowerRecipes SET Stems = " + ProductQuoteFlowerRecipe.ThinFlower.Quantity.ToString
            Query &= " WHERE FlowerRecipeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerRecipeId)
            Query &= " AND TypeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerTypeId)
            Query &= " AND GradeId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerGradeId)
            Query &= " AND ColorId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerColorId)
            Query &= " AND VarietyId = " + FormatSQLString(ProductQuoteFlowerRecipe.FlowerVarietyId)
            Command.CommandText = Query
            Command.ExecuteNonQuery()
        End If

        Return ProductQuoteFlowerRecipe
    End Function

    Public Function SaveProductQuoteHardgoodRecipe(ByVal ProductQuoteHardgoodRecipe As ProductQuoteHardgoodRecipe, ByRef Command As SqlCommand) As ProductQuoteHardgoodRecipe
        'Definimos un query en blanco
        Dim Query As String

        'Si es nueva insertamos el ProductQuoteHardgoodRecipe
        If ProductQuoteHardgoodRecipe.Id = -1 Then
            'Mensaje del query
            Query = " INSERT INTO tblProductQuoteHardgoodRecipes (ProductQuoteRecipeId, HardgoodRecipeId,"
            Query &= " HardgoodType,"
            Query &= " HardgoodId,"
            Query &= " Cost,"
            Query &= " SuggestedCost) VALUES ("
            Query = Query + FormatSQLString(ProductQuoteHardgoodRecipe.ProductQuoteRecipeId) + ","
            Query = Query + FormatSQLString(ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Id) + ","
            Query = Query + FormatSQLString(ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.HardgoodType.Name) + ","
            Query = Query + FormatSQLString(ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.Id) + ","
            Query = Query + FormatSQLString(ProductQuoteHardgoodRecipe.Cost) + ","
            Query = Query + FormatSQLString(ProductQuoteHardgoodRecipe.SuggestedCost) + ")"

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            'se obtiene el identity
            Command.CommandText = "SELECT @@IDENTITY"
            ProductQuoteHardgoodRecipe.Id = Command.ExecuteScalar

            'Actualizamos la cantidad del Hardgood 
            Query = " UPDATE tblHardgoodRecipes SET Quantity = " & ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Quantity.ToString
            Query = Query & " WHERE HardgoodRecipeId = " & ProductQuoteHardgoodRecipe.HardgoodRecipeId.ToString
            Query = Query & " AND HardgoodId = " & ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.Id.ToString

            Command.CommandText = Query
            Command.ExecuteNonQuery()

        Else
            'Si ya existe lo actualizamos
            Query = " UPDATE tblProductQuoteHardgoodRecipes SET Cost = " & ProductQuoteHardgoodRecipe.Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Query = Query & " ,SuggestedCost = " & ProductQuoteHardgoodRecipe.SuggestedCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Query = Query & " ,HardgoodRecipeId = " & ProductQuoteHardgoodRecipe.HardgoodRecipeId.ToString
            Query = Query & " WHERE ProductQuoteHardgoodRecipeId = " & ProductQuoteHardgoodRecipe.Id.ToString

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            'Actualizamos la cantidad del Hardgood 
            Query = " UPDATE tblHardgoodRecipes SET Quantity = " & ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Quantity.ToString
            Query = Query & " WHERE HardgoodRecipeId = " & ProductQuoteHardgoodRecipe.HardgoodRecipeId.ToString
            Query = Query & " AND HardgoodId = " & ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.Id.ToString

            Command.CommandText = Query
            Command.ExecuteNonQuery()
        End If

        Return ProductQuoteHardgoodRecipe
    End Function

    Public Function SaveProductQuoteRecipeBox(ByVal ProductQuoteRecipeBox As ProductQuoteRecipeBox, ByRef Command As SqlCommand) As ProductQuoteRecipeBox
        'Definimos un query en blanco
        Dim Query As String

        'Si es nueva insertamos el ProductQuoteRecipeBox
        If ProductQuoteRecipeBox.Id = -1 Then
            'Mensaje del query
            Query = " INSERT INTO tblProductQuoteRecipesBoxes (ProductQuoteRecipeId,"
            Query &= " ProductQuoteBoxId,"
            Query &= " Pack) VALUES ("
            Query = Query + FormatSQLString(ProductQuoteRecipeBox.ProductQuoteRecipeId) + ","
            Query = Query + FormatSQLString(ProductQuoteRecipeBox.ProductQuoteBoxId) + ","
            Query = Query + FormatSQLString(ProductQuoteRecipeBox.Pack) + ")"

            Command.CommandText = Query
            Command.ExecuteNonQuery()

            'se obtiene el identity
            Command.CommandText = "SELECT @@IDENTITY"
            ProductQuoteRecipeBox.Id = Command.ExecuteScalar

        Else
            'Si ya existe lo actualizamos

            Query = " UPDATE tblProductQuoteRecipesBoxes SET Pack = " + FormatSQLString(ProductQuoteRecipeBox.Pack)
            Query &= " WHERE ProductQuoteRecipeBoxId = " & ProductQuoteRecipeBox.Id.ToString
            Command.CommandText = Query
            Command.ExecuteNonQuery()
        End If

        Return ProductQuoteRecipeBox
    End Function

    'Obtiene todos los ProductQuotes
    Public Function GetProductQuoteDataTable() As DataTable

        'Definimos un datatable en blanco
        Dim DT As New DataTable

        'Definimos un query en blanco
        Dim Query As String = " SELECT * FROM tblProductQuotes "

        'Llenamos el datatable desde la BD
        DT = GetDataTable(Query)

        'Retornamos el datatable
        Return DT
    End Function

    'Obtiene todos los ProductQuotes
    Public Function GetProductQuoteDataTable(ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        'Definimos un datatable en blanco
        Dim DT As New DataTable

        'Definimos un query en blanco
        Dim Query As String

        'Si el searchtext es ""
        If SearchText = "" Then
            'Definimos el query con el orden dado si no se definio la busqueda
            Query = " SELECT * FROM tblProductQuotes"
            Query = Query & FormatOrderBy(SortBy, SortMode)
        Else
            'Escapamos las comillas del texto de busqueda
            Dim SafeSearchText As String = SearchText.Replace("'", "''")

            'Definimos el query con la busqueda dada
            Query = " SELECT * FROM tblProductQuotes WHERE  "
            Query &= "("
            Query &= " ProductCode LIKE '%" & SafeSearchText & "%' OR "
            Query &= " ProductName LIKE '%" & SafeSearchText & "%' OR "
            Query &= " Reference LIKE '%" & SafeSearchText & "%'"
            Query &= ")"
            Query = Query & FormatOrderBy(SortBy, SortMode)
        End If

        'Llenamos el datatable desde la BD
        DT = GetDataTable(Query)

        'Retornamos el datatable
        Return DT
    End Function

    'Arma la clausula ORDER BY con la columna delimitada y la direccion ASC o DESC
    Private Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Column As String = "[" & If(SortBy, "").Trim().Replace("]", "]]") & "]"
        Dim Direction As String = If(SortMode IsNot Nothing AndAlso SortMode.Trim().ToUpperInvariant() = "DESC", "DESC", "ASC")
        Return " ORDER BY " & Column & " " & Direction
    End Function

    'Obtiene el ProductQuote dado su IDProductQuote
    Public Function GetProductQuote(ByVal ProductQuoteId As Integer) As ProductQuote
        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Defino un query para traer un solo objeto
        Dim Query As String = " SELECT * FROM tblProductQuotes WHERE ProductQuoteId = " & ProductQuoteId.ToString

        'Abriendo la conexion
        Conexion.Open()

        'Asociamos la conexion al comando
        Command.Connection = Conexion

        'Definir el commando
        Command.CommandText = Query

        'Definir el datareader para leer los resultados del query
        Dim DataReader As IDataReader = Command.ExecuteReader

        Dim ProductQuote As ProductQuote

        If DataReader.Read Then
            ProductQuote = LoadProductQuote(DataReader)
        Else
            ProductQuote = Nothing
        End If

        DataReader.Close()
        Conexion.Close()
        Conexion.Dispose()
        Command.Dispose()

        'Retornando el objeto
        Return ProductQuote
    End Function

    'Carga una ProductQuote de un DataReader
    Public Function LoadProductQuote(ByVal DataReader As IDataReader) As ProductQuote

        'Creando el objeto 
        Dim ProductQuote As New ProductQuote

        'Creando los objetos de las bases de datos relacionadas
        Dim DBManagerAccounting As New JalriNo.Accounting.DataAccess.DBManagerAccounting(ConnString)
        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        'Cargando los datos del productQuote
        ProductQuote.Id = FormatLoadEntitieInteger(DataReader("ProductQuoteId"))
        ProductQuote.ProductCode = FormatLoadEntitieString(DataReader("ProductCode"))
        ProductQuote.ProductName = FormatLoadEntitieString(DataReader("ProductName"))
        ProductQuote.Reference = FormatLoadEntitieString(DataReader("Reference"))
        ProductQuote.PriceLevel = DBManagerAccounting.GetPricelLevel(FormatLoadEntitieInteger(DataReader("PriceLevelId")))
        ProductQuote.OwnerUserId = FormatLoadEntitieInteger(DataReader("OwnerUserId"))
        ProductQuote.ThinProduct = DBManagerProducts.GetThinProduct(FormatLoadEntitieInteger(DataReader("RecipeId")))
        ProductQuote.IsCombo = FormatLoadEntitieBoolean(DataReader("IsCombo"))
        ProductQuote.DateCreated = FormatLoadEntitieDate(DataReader("DateCreated"))
        ProductQuote.FlowerShrink = FormatLoadEntitieDouble(DataReader("FlowerShrink"))
        ProductQuote.HardgoodShrink = FormatLoadEntitieDouble(DataReader("HardgoodShrink"))
        ProductQuote.PackingShrink = FormatLoadEntitieDouble(DataReader("PackingShrink"))
        ProductQuote.Labor = FormatLoadEntitieDouble(DataReader("Labor"))
        ProductQuote.Overhead = FormatLoadEntitieDouble(DataReader("Overhead"))
        ProductQuote.NetMargin = FormatLoadEntitieDouble(DataReader("NetMargin"))
        ProductQuote.BoxesPerOrder = FormatLoadEntitieInteger(DataReader("BoxesPerOrder"))
        ProductQuote.ProductBuildingModeId = FormatLoadEntitieInteger(DataReader("ProductBuildingModeId"))

        ProductQuote.ProductQuoteBoxes = GetProductQuoteBoxes(FormatLoadEntitieInteger(DataReader("ProductQuoteId")))
        ProductQuote.ProductQuoteRecipes = GetProductQuoteRecipes(FormatLoadEntitieInteger(DataReader("ProductQuoteId")))

        Dim Index As Integer = 0

        'Recorremos todos los productQuoteRecipes
        For Index = 0 To ProductQuote.ProductQuoteRecipes.Count - 1

            Dim BoxCount As Integer = ProductQuote.ProductQuoteRecipes(Index).ProductQuoteRecipeBoxes.Count
            Dim IndexBox As Integer = 0

            'Recorremos las cajas de la receta
            For IndexBox = 0 To BoxCount - 1

                Dim Box As New ThinBox
                Dim ProductQuoteBoxId As Integer = ProductQuote.ProductQuoteRecipes(Index).ProductQuoteRecipeBoxes(IndexBox).ProductQuoteBoxId
                Box = FindProductQuoteThinBox(ProductQuoteBoxId, ProductQuote.ProductQuoteBoxes)
                ProductQuote.ProductQuoteRecipes(Index).ProductQuoteRecipeBoxes(IndexBox).Box = Box

            Next

        Next

        Return ProductQuote
    End Function

    ''' <summary>
    ''' Dado el identificador de la cotizacion de un box encuentra el thinbox de acuerdo a los productquote boxes dados
    ''' </summary>Id de la caja cotizacion
    ''' <param name="ProductQuoteBoxId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindProductQuoteThinBox(ByVal ProductQuoteBoxId As Integer, ByVal ProductQuoteBoxes As List(Of ProductQuoteBox)) As ThinBox

        Dim ProductQuoteBox As New ThinBox

        'Realizo un ciclo en los boxes
        For Each Box As ProductQuoteBox In ProductQuoteBoxes
            If Box.Id = ProductQuoteBoxId Then
                ProductQuoteBox = Box.ThinBox
            End If
        Next

        Return ProductQuoteBox
    End Function

    Public Function GetProductQuoteBoxes(ByVal ProductQuoteId As Integer) As List(Of ProductQuoteBox)
        Dim Boxes As New List(Of ProductQuoteBox)

        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Declarando query
        Dim Query As String = ""

        Query = " SELECT  * FROM tblProductQuoteBoxes"
        'Si fuera una query con condiciones no se tomaria en cuenta
        Query = Query & " WHERE ProductQuoteId = " & ProductQuoteId.ToString & ""

        'Abriendo la conexion
        Conexion.Open()

        'Asociamos la conexion al comando
        Command.Connection = Conexion

        'Definir el commando
        Command.CommandText = Query

        'Definir el datareader para leer los resultados del query
        Dim DataReader As IDataReader = Command.ExecuteReader

        'Recorrer todos los boxes
        While DataReader.Read
            'Cargando un objeto
            Dim ProductQuoteBox As ProductQuoteBox = LoadProductQuoteBox(DataReader)

            'Agregamos el objeto a la lista
            Boxes.Add(ProductQuoteBox)
        End While

        'cerrando el datareader
        DataReader.Close()

        'Cerramos la conexion
        Conexion.Close()

        'Liberando Recursos del comando
        Command.Dispose()

        'Liberando Recursos de la conexion
        Conexion.Dispose()

        'Retorno la lista
        Return Boxes
    End Function

    'Carga una ProductQuoteBox de un DataReader
    Public Function LoadProductQuoteBox(ByVal DataReader As IDataReader) As ProductQuoteBox

        'Definiendo el objeto
        Dim ProductQuoteBox As New ProductQuoteBox

        Dim DBManagerHardgoods As New JalriNo.Hardgoods.DataAccess.DBManagerHardgoods(ConnString)

        ProductQuoteBox.Id = FormatLoadEntitieInteger(DataReader("ProductQuoteBoxId"))
        ProductQuoteBox.ProductQuoteId = FormatLoadEntitieInteger(DataReader("ProductQuoteId"))
        ProductQuoteBox.ThinBox = DBManagerHardgoods.GetBox(FormatLoadEntitieString(DataReader("BoxCode")))
        ProductQuoteBox.FlowersCost = FormatLoadEntitieDouble(DataReader("FlowersCost"))
        ProductQuoteBox.FlowersShrinkCost = FormatLoadEntitieDouble(DataReader("FlowersShrinkCost"))
        ProductQuoteBox.HardgoodsCost = FormatLoadEntitieDouble(DataReader("HardgoodsCost"))
        ProductQuoteBox.HardgoodsShrinkCost = FormatLoadEntitieDouble(DataReader("HardgoodsShrinkCost"))
        ProductQuoteBox.PackingCost = FormatLoadEntitieDouble(DataReader("PackingCost"))
        ProductQuoteBox.PackingShrinkCost = FormatLoadEntitieDouble(DataReader("PackingShrinkCost"))
        ProductQuoteBox.Labor = FormatLoadEntitieDouble(DataReader("Labor"))
        ProductQuoteBox.Overhead = FormatLoadEntitieDouble(DataReader("Overhead"))
        ProductQuoteBox.NetMargin = FormatLoadEntitieDouble(DataReader("NetMargin"))
        ProductQuoteBox.TotalStems = FormatLoadEntitieInteger(DataReader("TotalStems"))
        ProductQuoteBox.TotalBunches = FormatLoadEntitieInteger(DataReader("TotalBunches"))

        'Retornando el objeto
        Return ProductQuoteBox
    End Function

    Public Function GetProductQuoteRecipes(ByVal ProductQuoteId As Integer) As List(Of ProductQuoteRecipe)
        Dim Recipes As New List(Of ProductQuoteRecipe)

        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Declarando query
        Dim Query As String = ""

        Query = " SELECT  * FROM tblProductQuoteRecipes"
        'Si fuera una query con condiciones no se tomaria en cuenta
        Query = Query & " WHERE ProductQuoteId = " & ProductQuoteId.ToString & ""

        'Abriendo la conexion
        Conexion.Open()

        'Asociamos la conexion al comando
        Command.Connection = Conexion

        'Definir el commando
        Command.CommandText = Query

        'Definir el datareader para leer los resultados del query
        Dim DataReader As IDataReader = Command.ExecuteReader

        'Recorrer todos los RECIPES
        While DataReader.Read
            'Cargando un objeto
            Dim ProductQuoteRecipe As ProductQuoteRecipe = LoadProductQuoteRecipe(DataReader)

            'Agregamos el objeto a la lista
            Recipes.Add(ProductQuoteRecipe)
        End While

        'cerrando el datareader
        DataReader.Close()

        'Cerramos la conexion
        Conexion.Close()

        'Liberando Recursos del comando
        Command.Dispose()

        'Liberando Recursos de la conexion
        Conexion.Dispose()

        'Retorno la lista
        Return Recipes
    End Function

    'Carga una ProductQuoteRecipe de un DataReader
    Public Function LoadProductQuoteRecipe(ByVal DataReader As IDataReader) As ProductQuoteRecipe

        'Definiendo el objeto
        Dim ProductQuoteRecipe As New ProductQuoteRecipe

        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        ProductQuoteRecipe.Id = FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeId"))
        ProductQuoteRecipe.ProductQuoteId = FormatLoadEntitieInteger(DataReader("ProductQuoteId"))
        ProductQuoteRecipe.ThinProduct = DBManagerProducts.GetThinProduct(FormatLoadEntitieInteger(DataReader("RecipeId")))
        ProductQuoteRecipe.ProductQuoteFlowerRecipes = GetProductQuoteFlowerRecipes(FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeId")))
        ProductQuoteRecipe.ProductQuoteRecipeBoxes = GetProductQuoteRecipeBoxes(DataReader("ProductQuoteRecipeId"))
        ProductQuoteRecipe.ProductQuoteHardgoodRecipes = GetProductQuoteHardgoodRecipes(FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeId")))

        'Retornando el objeto
        Return ProductQuoteRecipe
    End Function

    Public Function GetProductQuoteFlowerRecipes(ByVal ProductQuoteRecipeId As Integer) As List(Of ProductQuoteFlowerRecipe)
        Dim FlowerRecipes As New List(Of ProductQuoteFlowerRecipe)

        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Declarando query
        Dim Query As String = ""

        Query = " SELECT  * FROM tblProductQuoteFlowerRecipes"
        'Si fuera una query con condiciones no se tomaria en cuenta
        Query = Query & " WHERE ProductQuoteRecipeId = " & ProductQuoteRecipeId.ToString & ""

        'Abriendo la conexion
        Conexion.Open()

        'Asociamos la conexion al comando
        Command.Connection = Conexion

        'Definir el commando
        Command.CommandText = Query

        'Definir el datareader para leer los resultados del query
        Dim DataReader As IDataReader = Command.ExecuteReader

        'Recorrer todos los FlowerRecipes
        While DataReader.Read
            'Cargando un objeto
            Dim ProductQuoteFlowerRecipe As ProductQuoteFlowerRecipe = LoadProductQuoteFlowerRecipe(DataReader)

            'Agregamos el objeto a la lista
            FlowerRecipes.Add(ProductQuoteFlowerRecipe)
        End While

        'cerrando el datareader
        DataReader.Close()

        'Cerramos la conexion
        Conexion.Close()

        'Liberando Recursos del comando
        Command.Dispose()

        'Liberando Recursos de la conexion
        Conexion.Dispose()

        'Retorno la lista
        Return FlowerRecipes
    End Function

    'Carga una ProductQuoteFlowerRecipe de un DataReader
    Public Function LoadProductQuoteFlowerRecipe(ByVal DataReader As IDataReader) As ProductQuoteFlowerRecipe

        'Definiendo el objeto
        Dim ProductQuoteFlowerRecipe As New ProductQuoteFlowerRecipe

        Dim DBManagerFlowers As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnString)

        ProductQuoteFlowerRecipe.Id = FormatLoadEntitieInteger(DataReader("ProductQuoteFlowerRecipeId"))
        ProductQuoteFlowerRecipe.ProductQuoteRecipeId = FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeId"))
        ProductQuoteFlowerRecipe.FlowerRecipeId = FormatLoadEntitieInteger(DataReader("FlowerRecipeId"))
        ProductQuoteFlowerRecipe.FlowerTypeId = FormatLoadEntitieInteger(DataReader("FlowerTypeId"))
        ProductQuoteFlowerRecipe.FlowerColorId = FormatLoadEntitieInteger(DataReader("FlowerColorId"))
        ProductQuoteFlowerRecipe.FlowerGradeId = FormatLoadEntitieInteger(DataReader("FlowerGradeId"))
        ProductQuoteFlowerRecipe.FlowerVarietyId = FormatLoadEntitieInteger(DataReader("FlowerVarietyId"))
        ProductQuoteFlowerRecipe.Cost = FormatLoadEntitieDouble(DataReader("Cost"))
        ProductQuoteFlowerRecipe.SuggestedCost = FormatLoadEntitieDouble(DataReader("SuggestedCost"))
        ProductQuoteFlowerRecipe.ThinFlower = DBManagerFlowers.GetFlowerRecipe(ProductQuoteFlowerRecipe.FlowerRecipeId, ProductQuoteFlowerRecipe.FlowerTypeId, ProductQuoteFlowerRecipe.FlowerGradeId, ProductQuoteFlowerRecipe.FlowerColorId, ProductQuoteFlowerRecipe.FlowerVarietyId)

        'Retornando el objeto
        Return ProductQuoteFlowerRecipe
    End Function

    Public Function GetProductQuoteHardgoodRecipes(ByVal ProductQuoteRecipeId As Integer) As List(Of ProductQuoteHardgoodRecipe)
        Dim HardgoodRecipes As New List(Of ProductQuoteHardgoodRecipe)

        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Declarando query
        Dim Query As String = ""

        Query = " SELECT  * FROM tblProductQuoteHardgoodRecipes"
        'Si fuera una query con condiciones no se tomaria en cuenta
        Query = Query & " WHERE ProductQuoteRecipeId = " & ProductQuoteRecipeId.ToString & ""

        'Abriendo la conexion
        Conexion.Open()

        'Asociamos la conexion al comando
        Command.Connection = Conexion

        'Definir el commando
        Command.CommandText = Query

        'Definir el datareader para leer los resultados del query
        Dim DataReader As IDataReader = Command.ExecuteReader

        'Recorrer todos los HardgoodRecipes
        While DataReader.Read
            'Cargando un objeto
            Dim ProductQuoteHardgoodRecipe As ProductQuoteHardgoodRecipe = LoadProductQuoteHardgoodRecipe(DataReader)

            'Agregamos el objeto a la lista
            HardgoodRecipes.Add(ProductQuoteHardgoodRecipe)
        End While

        'cerrando el datareader
        DataReader.Close()

        'Cerramos la conexion
        Conexion.Close()

        'Liberando Recursos del comando
        Command.Dispose()

        'Liberando Recursos de la conexion
        Conexion.Dispose()

        'Retorno la lista
        Return HardgoodRecipes
    End Function

    'Carga una ProductQuoteHardgoodRecipe de un DataReder
    Public Function LoadProductQuoteHardgoodRecipe(ByVal DataReader As IDataReader) As ProductQuoteHardgoodRecipe

        'Definiendo el objeto
        Dim ProductQuoteHardgoodRecipe As New ProductQuoteHardgoodRecipe

        'Definiendo un DBManager de Hardgoods
        Dim DBManagerHardgoods As New JalriNo.Hardgoods.DataAccess.DBManagerHardgoods(ConnString)

        ProductQuoteHardgoodRecipe.Id = FormatLoadEntitieInteger(DataReader("ProductQuoteHardgoodRecipeId"))
        ProductQuoteHardgoodRecipe.HardgoodRecipeId = FormatLoadEntitieInteger(DataReader("HardgoodRecipeId"))
        ProductQuoteHardgoodRecipe.ProductQuoteRecipeId = FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeId"))
        ProductQuoteHardgoodRecipe.Cost = FormatLoadEntitieDouble(DataReader("Cost"))
        ProductQuoteHardgoodRecipe.SuggestedCost = FormatLoadEntitieDouble(DataReader("SuggestedCost"))
        ProductQuoteHardgoodRecipe.ThinHardgoodComponent = DBManagerHardgoods.GetHardgoodRecipe(ProductQuoteHardgoodRecipe.HardgoodRecipeId, FormatLoadEntitieInteger(DataReader("HardgoodId")), FormatLoadEntitieString(DataReader("HardgoodType")))

        'Retornando el objeto
        Return ProductQuoteHardgoodRecipe
    End Function

    Public Function GetProductQuoteRecipeBoxes(ByVal ProductQuoteRecipeId As Integer) As List(Of ProductQuoteRecipeBox)
        Dim RecipeBoxes As New List(Of ProductQuoteRecipeBox)

        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Declarando query
        Dim Query As String = ""

        Query = " SELECT  * FROM tblProductQuoteRecipesBoxes"
        'Si fuera una query con condiciones no se tomaria en cuenta
        Query = Query & " WHERE ProductQuoteRecipeId = " & ProductQuoteRecipeId.ToString & ""

        'Abriendo la conexion
        Conexion.Open()

        'Asociamos la conexion al comando
        Command.Connection = Conexion

        'Definir el commando
        Command.CommandText = Query

        'Definir el datareader para leer los resultados del query
        Dim DataReader As IDataReader = Command.ExecuteReader

        'Recorrer todos los RecipeBoxes
        While DataReader.Read
            'Cargando un objeto
            Dim ProductQuoteRecipeBox As ProductQuoteRecipeBox = LoadProductQuoteRecipeBox(DataReader)

            'Agregamos el objeto a la lista
            RecipeBoxes.Add(ProductQuoteRecipeBox)
        End While

        'cerrando el datareader
        DataReader.Close()

        'Cerramos la conexion
        Conexion.Close()

        'Liberando Recursos del comando
        Command.Dispose()

        'Liberando Recursos de la conexion
        Conexion.Dispose()

        'Retorno la lista
        Return RecipeBoxes
    End Function

    'Carga una ProductQuoteRecipeBox de un DataReder
    Public Function LoadProductQuoteRecipeBox(ByVal DataReader As IDataReader) As ProductQuoteRecipeBox

        'Definiendo el objeto
        Dim ProductQuoteRecipeBox As New ProductQuoteRecipeBox

        'Definiendo un DBManager de Flowers
        Dim DBManagerFlowers As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnString)

        ProductQuoteRecipeBox.Id = FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeBoxId"))
        ProductQuoteRecipeBox.ProductQuoteRecipeId = FormatLoadEntitieInteger(DataReader("ProductQuoteRecipeId"))
        ProductQuoteRecipeBox.ProductQuoteBoxId = FormatLoadEntitieInteger(DataReader("ProductQuoteBoxId"))
        ProductQuoteRecipeBox.Pack = FormatLoadEntitieInteger(DataReader("Pack"))

        'Retornando el objeto
        Return ProductQuoteRecipeBox
    End Function

    Public Function SynchronizeProductQuote(ByVal ProductId As Integer, ByVal ProductQuote As ProductQuote) As ProductQuote

        'Definimos un Query en blanco
        Dim Query As String = ""

        'Creando un objeto de conexion
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        'Indica si no son combos
        Dim IsNotCombos As Boolean = False

        'Definiendo el product
        Dim Product As New Product

        'Definiendo el ProductManager
        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        'Cargando  el producto
        Product = DBManagerProducts.GetProduct(ProductId)

        'Crea el objeto conexion
        Conexion.Open()

        'Definimos la conexion del comando
        Command.Connection = Conexion

        'Declaracionde la transaccion
        Dim Transaction As SqlTransaction

        'Definimos la transaccion
        Transaction = Conexion.BeginTransaction()

        'Asociamos la transaction al comando
        Command.Transaction = Transaction

        'definimos que tipo de comando es
        Command.CommandType = CommandType.Text

        Try

            'Si el producto original no es combo y no es combo entonces:
            If Not Product.IsCombo And Not ProductQuote.ThinProduct.IsCombo Then

                ' Encontramos el id de product's quote flowers to add
                Dim Index As Integer
                Index = 0

                ' Sicronizamos los componentes de las flores 
                SynchronizeProductQuoteFlowerComponents(Product, ProductQuote.ProductQuoteRecipes(Index).ProductQuoteFlowerRecipes, Index, ProductQuote, Command)

                ' Nota alguna varaible requerida en el Insert puede ir aqui
                SynchronizeProductQuoteHardgoodComponents(Product, ProductQuote.ProductQuoteRecipes(Index).ProductQuoteHardgoodRecipes, ProductQuote, Index, Command)

            ElseIf Product.IsCombo And Not ProductQuote.ThinProduct.IsCombo Then

                ' Si el producto que se esta tratando de enlazar es combo, pero el producto de donde se jaló el recipe no 
                ' Entonces es posible que el recipe se haya roto, entonces hay que actualizar el recipe id de tal manera que quede igual 
                ' Al del nuevo producto, asegurandonos de que no esta booqueado. Para este caso la logica es facil, primero actualizamos el recipeId 
                ' Si el recipe ya existia con el id nuevo, lo que tenemos que hacer es igualar los precios. 
                ' Si el recipe id no existe hay que crearlo a partir de uno base.

                ProductQuote.ThinProduct.Id = Product.Id
                ProductQuote.IsCombo = Product.IsCombo

                ProductQuote = UpdateProductQuote(ProductQuote, Command)

                ' Hacemos propagación de cambios de recipes en combos. sincronizar el producto a combo
                SynchronizeProductQuoteRecipes(Product, ProductQuote, Command)

            ElseIf Product.IsCombo And ProductQuote.ThinProduct.IsCombo Then

                ' Si el nuevo producto es combo, y el original es combo, hay que sincronizar ya los recipes del combo con los que yaxisten en el sistema, podria ser que
                ' se haya cambiado su estructura. 

                ' Nota Hay que revisar que la sincronizacion de las flores en este caso tenga que ver con el recipe Id
                SynchronizeComboProductQuoteRecipes(Product, ProductQuote, Command)

            End If

            'Realizar los cambios
            Transaction.Commit()

        Catch ex As Exception

            'Deshacer los cambios
            Transaction.Rollback()

            'Regresando el ex
            Throw ex
        Finally

            'Cerramos la conexion
            Conexion.Close()

            'Liberando Recursos de la conexion
            Conexion.Dispose()

            'Liberando Recursos de la transaction
            Transaction.Dispose()

            'Liberando Recursos del comando
            Command.Dispose()
        End Try

        Return ProductQuote
    End Function

    Public Sub SynchronizeProductQuoteHardgoodComponents(ByVal Product As Product, ByVal ProductQuoteHardgoodRecipes As List(Of ProductQuoteHardgoodRecipe), ByVal ProductQuote As ProductQuote, ByVal Index As Integer, ByRef Command As SqlCommand)
        Dim HardgoodRecipes As IEnumerable(Of ProductQuoteHardgoodRecipe)

        ' Dependiendo de cuales sigan y cuales no, van a ser points
        For Each ThinHardgoodComponent As ThinHardgoodComponent In Product.RecipeComponents(Index).Recipe.HardgoodRecipe.HardgoodComponents
            Dim IdHardgood As Integer = ThinHardgoodComponent.Hardgood.Id
            Dim HardgoodType As String = ThinHardgoodComponent.Hardgood.HardgoodType.Name

            ' Encontrando Las components, que aun existen
            HardgoodRecipes = From item In ProductQuoteHardgoodRecipes Where item.ThinHardgoodComponent.Hardgood.Id = IdHardgood And item.ThinHardgoodComponent.Hardgood.HardgoodType.Name = HardgoodType Select item

            HardgoodRecipes = HardgoodRecipes.ToList

            ' Si hay un Hardgood La RecipeId se iguala
            If HardgoodRecipes.Count > 0 Then

                HardgoodRecipes(0).HardgoodRecipeId = ThinHardgoodComponent.Id
                HardgoodRecipes(0).ThinHardgoodComponent.Quantity = ThinHardgoodComponent.Quantity

                HardgoodRecipes(0).CopyRecipe = True

            Else ' Si no esta con el Id que sigue, se agrega 

                Dim HardgoodRecipe As New ProductQuoteHardgoodRecipe
                Dim HardgoodComponent As New ThinHardgoodComponent

                ' Sincronizacion del producto original con el producto quote 
                HardgoodRecipe.Id = -1
                HardgoodRecipe.ProductQuoteRecipeId = ProductQuote.ProductQuoteRecipes(Index).Id
                HardgoodRecipe.HardgoodRecipeId = ThinHardgoodComponent.Id

                ' Convertir el producto en hardgood
                HardgoodComponent.Id = ThinHardgoodComponent.Id
                HardgoodComponent.Hardgood.HardgoodType.Name = ThinHardgoodComponent.Hardgood.HardgoodType.Name
                HardgoodComponent.Hardgood.Id = ThinHardgoodComponent.Hardgood.Id
                HardgoodComponent.Quantity = ThinHardgoodComponent.Quantity
                HardgoodRecipe.ThinHardgoodComponent = HardgoodComponent

                HardgoodRecipe.Cost = 0
                HardgoodRecipe.SuggestedCost = 0
                HardgoodRecipe.CopyRecipe = True

                ' Agregar el nuevo hardgoodRecipe a la lista
                ProductQuote.ProductQuoteRecipes(Index).ProductQuoteHardgoodRecipes.Add(HardgoodRecipe)

            End If

        Next


        ' Revisar los que deban eliminarse, si no hay que eliminar, si hay hay que update
        For Each HardgoodRecipe As ProductQuoteHardgoodRecipe In ProductQuote.ProductQuoteRecipes(Index).ProductQuoteHardgoodRecipes

            If Not HardgoodRecipe.CopyRecipe Then

                Command.CommandText = " DELETE FROM tblproductQuoteHardgoodRecipes WHERE ProductQuoteHardgoodRecipeId = " + HardgoodRecipe.Id.ToString
                Command.ExecuteNonQuery()

            Else

                HardgoodRecipe = SaveProductQuoteHardgoodRecipe(HardgoodRecipe, Command)

            End If
        Next
    End Sub

    Public Function InsertNewRecipeInProductQuote(ByVal RecipeId As Integer, ByVal ProductQuoteRecipes As List(Of JalriNo.Quote.BussinesEntities.ProductQuoteRecipe)) As Boolean
        ' Si el recipe NO Existe en la lista de recipes del product quote, se continua, de otro modo se regresa falso 
        ' Siempre y cuando ya hubiera un elemento en la lista. Si no hay nada en la lista de recipes del product quote no es necesario buscar si el recipe existe en esa list
        Dim RecipeExistsInQuote As Integer = 0
        For Each ProductQuoteRecipe As JalriNo.Quote.BussinesEntities.ProductQuoteRecipe In ProductQuoteRecipes
            If RecipeId = ProductQuoteRecipe.ThinProduct.Id Then
                RecipeExistsInQuote += 1
            End If
        Next

        If RecipeExistsInQuote > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ValidateProductPriceLevelAndCommercialCode(ByVal ProductQuote As JalriNo.Quote.BussinesEntities.ProductQuote) As Boolean
        ' Esta funcion valida si ya existe un producto con la misma llave primaria old school
        ' Con CommmercialCode y Price level
        ' True si es valido, False si no es valido, o existe previamente ya en la base de datos

        Dim IsValid As Boolean = False

        Dim Command As New SqlCommand
        Command.Connection = New SqlConnection(ConnString)
        Command.Connection.Open()

        Dim ProductQuotesCount As Integer

        Try
            Dim Query As String

            'Buscando con el nombre
            If ProductQuote.Id = -1 Then
                Query = " SELECT COUNT(*) FROM tblproductQuotes WHERE PriceLevelId = " & ProductQuote.PriceLevel.Id.ToString
                Query += " AND ProductCode = " + FormatSQLString(ProductQuote.ProductCode)
                Command.CommandText = Query
            Else
                Query = " SELECT COUNT(*) FROM tblproductQuotes WHERE PriceLevelId = " & ProductQuote.PriceLevel.Id.ToString
                Query += " AND ProductCode = " + FormatSQLString(ProductQuote.ProductCode)
                Query += " AND ProductQuoteId <> " & ProductQuote.Id.ToString
                Command.CommandText = Query
            End If

            ProductQuotesCount = Command.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try

        If ProductQuotesCount = 0 Then
            IsValid = True
        Else
            IsValid = False
        End If
        Return IsValid
    End Function

    'Guarda un producto en base a una ProductQuote
    Public Function SaveProductAndProductQuote(ByVal ProductQuote As ProductQuote,
                                               ByVal CreatedBy As String) As ProductQuote
        ' Creando un objeto de ProductsManager
        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        'Creando di objeto product
        Dim Product As New Product
        Product = ConvertProductFromProductQuote(ProductQuote, Product, CreatedBy)
        Product = DBManagerProducts.SaveProduct(Product)

        'Definiendo una conexion a la BD
        Dim Conexion As New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Dim Command As New SqlCommand

        ' Abriendo la conexion
        Conexion = New SqlConnection(ConnString)

        'Creando un comando para conectar a la BD
        Command = New SqlCommand

        'abriendo la conexion
        Conexion.Open()

        'Definimos la transaccion
        Dim Transaction As SqlTransaction = Conexion.BeginTransaction()

        'Definimos la conexion del comando
        Command.Connection = Conexion

        'definimos que tipo de comando es
        Command.CommandType = CommandType.Text

        'Asociamos la transaction al comando
        Command.Transaction = Transaction

        Try

            'Convirtiendo el producto Quote
            ProductQuote = ConvertProductQuoteFromProduct(ProductQuote, Product)

            'Guardando el producto
            SaveProductQuote(ProductQuote, Command)

            'Realizar los cambios
            Transaction.Commit()
        Catch ex As Exception
            'Deshacer los cambios
            Transaction.Rollback()

            'Regresando el ex
            Throw ex
        Finally
            'Cerramos la conexion
            Conexion.Close()

            'Liberando Recursos de la transaction
            Transaction.Dispose()

            'Liberando Recursos del comando
            Command.Dispose()

            'Liberando Recursos de la conexion
            Conexion.Dispose()
        End Try

        Return ProductQuote
    End Function

    'Convierte un producto en products quote 
    Public Function ConvertProductFromProductQuote(ByVal ProductQuote As ProductQuote,
                                                   ByVal Product As Product,
                                                   ByVal CreatedBy As String)
        Dim RecipeComponents As New List(Of ThinRecipeComponent)

        'Estableciendo el Id, producto que ya existia si es el caso
        Product.Id = ProductQuote.ThinProduct.Id

        'Comenzamos a hacer configuracion del producto quote 
        If ProductQuote.ProductQuoteRecipes.Count > 1 Then
            Product.IsCombo = True
        Else
            Product.IsCombo = False
        End If

        'Propagamos los datos hacia el producto product
        Product.Season.Id = 0
        Product.Collection.Id = 0
        Product.ProductType = ProductQuote.ThinProduct.ProductType
        Product.CreatedBy = CreatedBy
        Product.Box = ProductQuote.ThinProduct.Box
        Product.Pack = 0
        Product.DefaultPackUnit = 0
        Product.Name = ProductQuote.ThinProduct.Name
        Product.ModifiedBy = CreatedBy
        Product.Specifications = ""
        Product.OwnerId = -1
        Product.ForeignId = -1
        Product.IntegrationCode = ProductQuote.ThinProduct.IntegrationCode
        Product.LifeCycle = ProductQuote.ThinProduct.LifeCycle
        Product.RecipeComponents = New List(Of ThinRecipeComponent)

        For Each ProductQuoteRecipe As ProductQuoteRecipe In ProductQuote.ProductQuoteRecipes

            'Propagando el recipe
            Dim ThinRecipeComponent As New ThinRecipeComponent
            Dim Recipe As New Recipe
            Dim HardgoodRecipe As New HardgoodRecipe
            Dim FlowerRecipe As New FlowerRecipe
            ThinRecipeComponent.Quantity = 0

            'Propagando las flores
            For Each ProductQuoteFlowerRecipe As ProductQuoteFlowerRecipe In ProductQuoteRecipe.ProductQuoteFlowerRecipes
                Dim ThinFlowerComponent As New ThinFlowerComponent
                ThinFlowerComponent.Id = -1
                ThinFlowerComponent.Quantity = ProductQuoteFlowerRecipe.ThinFlower.Quantity
                ThinFlowerComponent.Flower.Type = ProductQuoteFlowerRecipe.ThinFlower.Flower.Type
                ThinFlowerComponent.Flower.Grade = ProductQuoteFlowerRecipe.ThinFlower.Flower.Grade
                ThinFlowerComponent.Flower.Variety = ProductQuoteFlowerRecipe.ThinFlower.Flower.Variety
                ThinFlowerComponent.Flower.Color = ProductQuoteFlowerRecipe.ThinFlower.Flower.Color
                FlowerRecipe.FlowerComponents.Add(ThinFlowerComponent)
            Next


            'Propagando los hardgoods
            For Each ProductQuoteHardgoodRecipe As ProductQuoteHardgoodRecipe In ProductQuoteRecipe.ProductQuoteHardgoodRecipes
                Dim ThinHardgoodComponent As New ThinHardgoodComponent
                ThinHardgoodComponent.Id = -1
                ThinHardgoodComponent.Hardgood.Id = ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.Id
                ThinHardgoodComponent.Hardgood.Name = ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.Name
                ThinHardgoodComponent.Hardgood.HardgoodType.Code = ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.HardgoodType.Code
                ThinHardgoodComponent.Hardgood.HardgoodType.Name = ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Hardgood.HardgoodType.Name
                ThinHardgoodComponent.Quantity = ProductQuoteHardgoodRecipe.ThinHardgoodComponent.Quantity
                HardgoodRecipe.HardgoodComponents.Add(ThinHardgoodComponent)
            Next

            Recipe.Id = ProductQuoteRecipe.ThinProduct.Id
            Recipe.Pack = 0
            Recipe.DefaultPackUnit = 0
            Recipe.Name = ProductQuoteRecipe.ThinProduct.Name
            Recipe.Box = ProductQuote.ThinProduct.Box
            Recipe.ProductType = ProductQuoteRecipe.ThinProduct.ProductType
            Recipe.Season.Id = 0
            Recipe.Collection.Id = 0
            Recipe.Specifications = ""
            Recipe.HardgoodRecipe = HardgoodRecipe
            Recipe.FlowerRecipe = FlowerRecipe
            Recipe.LifeCycle = ProductLifeCycle.Cotizacion
            Recipe.IntegrationCode = ProductQuoteRecipe.ThinProduct.IntegrationCode

            ThinRecipeComponent.Recipe = Recipe
            Product.RecipeComponents.Add(ThinRecipeComponent)
        Next

        Return Product
    End Function

    'Convierte un producto en productQuote
    Public Function ConvertProductQuoteFromProduct(ByVal ProductQuote As ProductQuote, ByVal Product As Product) As ProductQuote
        'Propagando los datos del thinproduct de acuerdo al product
        ProductQuote.ThinProduct = Product

        Dim ProductQuoteRecipeIndex As Integer
        For Each ProductComponent As ThinRecipeComponent In Product.RecipeComponents

            Dim ProductQuoteRecipe As ProductQuoteRecipe = ProductQuote.ProductQuoteRecipes(ProductQuoteRecipeIndex)
            ProductQuoteRecipe.ThinProduct.Id = ProductComponent.Recipe.Id
            ProductQuoteRecipe.ThinProduct.Name = ProductComponent.Recipe.Name
            ProductQuoteRecipe.ThinProduct.ProductType = ProductComponent.Recipe.ProductType
            ProductQuoteRecipe.ThinProduct.Box = ProductComponent.Recipe.Box
            ProductQuoteRecipe.ThinProduct.Season = ProductComponent.Recipe.Season
            ProductQuoteRecipe.ThinProduct.Collection = ProductComponent.Recipe.Collection
            ProductQuoteRecipe.ThinProduct.IntegrationCode = ProductComponent.Recipe.IntegrationCode
            ProductQuoteRecipe.ThinProduct.Pack = ProductComponent.Recipe.Pack
            ProductQuoteRecipe.ThinProduct.Quantity = ProductComponent.Quantity
            ProductQuoteRecipe.ThinProduct.Stems = ProductComponent.Recipe.Stems
            ProductQuoteRecipe.ThinProduct.LifeCycle = ProductComponent.Recipe.LifeCycle
            ProductQuoteRecipe.ThinProduct.IsCombo = ProductComponent.Recipe.IsCombo
            ProductQuoteRecipe.ThinProduct.Specifications = ProductComponent.Recipe.Specifications
            ProductQuoteRecipe.ThinProduct.DefaultPackUnit = ProductComponent.Recipe.DefaultPackUnit
            ProductQuoteRecipe.ThinProduct.StemsPerBunch = ProductComponent.Recipe.StemsPerBunch
            ProductQuoteRecipe.ThinProduct.StemsPerBox = ProductComponent.Recipe.StemsPerBox
            ProductQuoteRecipe.ThinProduct.LastDateSold = ProductComponent.Recipe.LastDateSold
            ProductQuoteRecipe.ThinProduct.LastDateBought = ProductComponent.Recipe.LastDateBought
            ProductQuoteRecipe.ThinProduct.ParentId = ProductComponent.Recipe.ParentId
            ProductQuoteRecipe.ThinProduct.ParentIsCombo = ProductComponent.Recipe.ParentIsCombo
            ProductQuoteRecipe.ThinProduct.UPC = ProductComponent.Recipe.UPC
            ProductQuoteRecipe.ThinProduct.UPCPrice = ProductComponent.Recipe.UPCPrice
            ProductQuoteRecipe.ThinProduct.DefaultManufacture = ProductComponent.Recipe.DefaultManufacture

            'Propaganto las flores de acuerdo al recipe
            Dim FlowerIndex As Integer = 0
            Dim ProductQuoteFlowerRecipe As ProductQuoteFlowerRecipe
            For Each ThinFlowerComponent As JalriNo.Flowers.BusinessEntities.ThinFlowerComponent In ProductComponent.Recipe.FlowerRecipe.FlowerComponents

                ProductQuoteFlowerRecipe = ProductQuoteRecipe.ProductQuoteFlowerRecipes(FlowerIndex)
                ProductQuoteFlowerRecipe.ThinFlower = ThinFlowerComponent
                ProductQuoteFlowerRecipe.FlowerTypeId = ThinFlowerComponent.Flower.Type.Id
                ProductQuoteFlowerRecipe.FlowerGradeId = ThinFlowerComponent.Flower.Grade.Id
                ProductQuoteFlowerRecipe.FlowerColorId = ThinFlowerComponent.Flower.Color.Id
                ProductQuoteFlowerRecipe.FlowerVarietyId = ThinFlowerComponent.Flower.Variety.Id
                ProductQuoteFlowerRecipe.FlowerRecipeId = ThinFlowerComponent.Id
                FlowerIndex += 1
            Next

            'Propagando los hardgoods de acuerdo al recipe
            Dim HardgoodIndex As Integer = 0
            Dim ProductQuoteHardgoodRecipe As ProductQuoteHardgoodRecipe
            For Each ThinHardgoodRecipe As ThinHardgoodComponent In ProductComponent.Recipe.HardgoodRecipe.HardgoodComponents
                ProductQuoteHardgoodRecipe = ProductQuoteRecipe.ProductQuoteHardgoodRecipes(HardgoodIndex)
                ProductQuoteHardgoodRecipe.ThinHardgoodComponent = ThinHardgoodRecipe
                HardgoodIndex += 1
            Next

            ProductQuoteRecipeIndex += 1
        Next

        Return ProductQuote
    End Function

#End Region


End Class
