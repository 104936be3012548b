' Rebuilds a production planning order line as a Product from the rows of
' tblProductionPlanningOrderLinesFlowers, and writes that object graph back to the table through a
' stored procedure. It also holds four independent stored-procedure savers for category and
' customer-category values. On the read side, LoadProductFromProductionPlanningOrderLine calls
' down a chain: recipe components, one recipe per component, then the flower rows of each recipe.
' Each query in that chain opens its own connection, so a caller's reader can stay open while the
' nested queries run. On the save side, the graph is flattened into a DataTable shaped by
' GetProductionPlanningOrderLinesFlowersDataTableStructure and sent in one call, on a command and
' transaction that the caller may share.
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports System.Text

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region "Public Methods"

    ''' <summary>
    ''' Fills a Product from the caller's current reader row. Id comes from the parameter rather
    ''' than the row, and the save path later reads it back as the order line id. Most lifecycle and
    ''' ownership fields are set to fixed placeholders (-1, empty string, today) because the order
    ''' line row does not carry them.
    ''' </summary>
    Private Function LoadProductFromProductionPlanningOrderLine(ByVal DataReader As IDataReader, ByVal ProductionPlanningOrderLineId As Integer) As Product
        Dim Product As New Product

        Product.Id = Me.FormatLoadEntitieInteger(ProductionPlanningOrderLineId)
        Product.Name = Me.FormatLoadEntitieString(DataReader("Name"))
        Product.IntegrationCode = Me.FormatLoadEntitieString(DataReader("IntegrationCode"))


        Product.Box.BoxCode = Me.FormatLoadEntitieString(DataReader("BoxCode"))
        Product.Pack = Me.FormatLoadEntitieInteger(DataReader("Pack"))
        Product.IsCombo = CBool(DataReader("IsCombo"))
        Product.ProductType = Me.GetProductType(DataReader("ProductId"))


        '''''''''''''''''''''LEGADO!!!!!!!!!!!!!!!!! '''''''''''''''''''''''''
        Product.Quantity = CInt(Me.FormatLoadEntitieString(DataReader("Stems")))
        Product.DefaultPackUnit = Me.FormatLoadEntitieInteger(DataReader("PackUnit"))
        Product.Season.Id = -1
        Product.Collection.Id = -1
        Product.Specifications = ""

        Product.ProductType = Me.GetProductType(DataReader("ProductId"))
        Product.OwnerId = -1
        Product.ForeignId = -1
        Product.DateModified = Now.Date
        Product.ModifiedBy = ""
        Product.LastDateSold = Now.Date
        Product.LastDateBought = Now.Date
        Product.LifeCycle = ProductLifeCycle.Production
        Product.ParentId = -1
        Product.ParentIsCombo = CBool(Me.Cast(0, TypeCode.Boolean, False))
        Product.DefaultManufacture = DefaultManufacture.NotDefined

        ' Takes the order line id from the row's own ProductionPlanningOrderLineId column. The
        ' nested query opens a separate connection, so this reader stays positioned on its row.
        Product.RecipeComponents = Me.GetRecipeComponentsFromProductionPlanningOrderLine(DataReader("ProductionPlanningOrderLineId"), Product)

        Return Product
    End Function

    ''' <summary>
    ''' Retorna recipe components.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRecipeComponentsFromProductionPlanningOrderLine(ByVal ProductionPlanningOrderLineId As Integer, ByVal Product As Product) As List(Of ThinRecipeComponent)


        ' Delegates entirely. Every order line is read as a combo recipe, even when only one
        ' sequence exists.
        Return GetComboRecipeFromProductionPlanningOrderLine(ProductionPlanningOrderLineId, Product)

    End Function

    ''' <summary>
    ''' Retrieve the combo recipe components(list of recipes that made up the combo product) for a product.
    ''' </summary>
    ''' <param name="ProductionPlanningOrderLineId">Production planning order line id.</param>
    ''' <returns>List of recipes.</returns>
    ''' <remarks>The query on table tblComboRecipes must be distinct because the component foreign key
    ''' dones,t works.</remarks>
    Public Function GetComboRecipeFromProductionPlanningOrderLine(ByVal ProductionPlanningOrderLineId As Integer, ByVal Product As Product) As List(Of ThinRecipeComponent)
        Dim RecipeComponents As List(Of ThinRecipeComponent)
        RecipeComponents = New List(Of ThinRecipeComponent)
        Dim RecipeComponent As ThinRecipeComponent

        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Sql As String = ""

        ' DISTINCT collapses the flower rows into one row per combination of product, sequence
        ' numbers and bunches. For example, two sequences with three flowers each, all sharing
        ' OrderLineProductId and Bunches, give two rows and therefore two recipe components.
        Sql = " SELECT DISTINCT OrderLineProductId, SequenceNumber, SubSequenceNumber, CASE WHEN SequenceNumber <> SubSequenceNumber THEN SubSequenceNumber ELSE SequenceNumber END AS CurrentSequenceNumber,"
        Sql &= " Bunches FROM  tblProductionPlanningOrderLinesFlowers WHERE ProductionPlanningOrderLineID  = @ProductionPlanningOrderLineId"
        ' Ordering by SequenceNumber keeps the components in sequence order. The save path
        ' renumbers them by position, so this order carries through a load-then-save round trip.
        Sql &= " ORDER BY SequenceNumber ASC"


        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandText = Sql
        dbCommand.Parameters.AddWithValue("@ProductionPlanningOrderLineId", ProductionPlanningOrderLineId)

        Try
            DataReader = dbCommand.ExecuteReader()
            While DataReader.Read

                ' Each row starts its own recipe query and flower query, and then one flower
                ' lookup per flower row. N components therefore cost at least N extra round trips.
                RecipeComponent = Me.LoadThinRecipeComponentFromProductionPlanningOrderLine(DataReader, ProductionPlanningOrderLineId, Product)

                RecipeComponents.Add(RecipeComponent)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            'Close de reader

            If DataReader IsNot Nothing Then
                ' The reader is closed before the connection closes, because a reader must not
                ' outlive the connection it reads from.
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                End If
            End If
            'Cerramos la conexión
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

        Return RecipeComponents
    End Function

    ''' <summary>
    ''' Loads recipecomponentinfo.
    ''' </summary>
    ''' <param name="DataReader">Datareader.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadThinRecipeComponentFromProductionPlanningOrderLine(ByVal DataReader As IDataReader, ByVal ProductionPlanningOrderLineId As Integer, ByVal Product As Product) As ThinRecipeComponent
        Dim RecipeComponent As New ThinRecipeComponent
        RecipeComponent.Recipe.Id = DataReader("SequenceNumber")

        Dim OrderLineProductId As Nullable(Of Integer)
        ' A DBNull OrderLineProductId leaves the nullable without a value. That steers the flower
        ' query onto its SequenceNumber filter instead of its OrderLineProductId filter.
        If Not DataReader("OrderLineProductId") Is DBNull.Value Then
            OrderLineProductId = CInt(DataReader("OrderLineProductId"))
        End If
        RecipeComponent.Recipe = Me.GetRecipeFromProductionPlanningOrderLine(ProductionPlanningOrderLineId, DataReader("SequenceNumber"), DataReader("SubSequenceNumber"), Product, OrderLineProductId)
        ' CInt rounds a fractional Bunches value to the nearest integer, with ties going to even.
        ' For example, 2.5 becomes 2 and 3.5 becomes 4.
        RecipeComponent.Quantity = CInt(DataReader("Bunches"))
        ' The sequence is kept as text on the component, while the recipe keeps it as its Id (see
        ' LoadRecipeFromProductionPlanningOrderLine).
        RecipeComponent.SequenceNumber = CStr(DataReader("SequenceNumber"))

        Return RecipeComponent
    End Function

#End Region


#Region "Recipe"

    ''' <summary>
    ''' Retorna Recipe.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRecipeFromProductionPlanningOrderLine(ByVal ProductionPlanningOrderLineId As Integer, ByVal SequenceNumber As Nullable(Of Integer), ByVal SubSequenceNumber As Integer, ByVal Product As Product, ByVal OrderLineProductId As Nullable(Of Integer)) As Recipe
        Dim Recipe As New Recipe

        ' A thin wrapper that returns the loaded recipe as is.
        Recipe = Me.LoadRecipeFromProductionPlanningOrderLine(ProductionPlanningOrderLineId, SequenceNumber, SubSequenceNumber, Product, OrderLineProductId)

        Return Recipe

    End Function


    ''' <summary>
    ''' Retrieve a recipe. 
    ''' </summary>
    ''' <param name="ProductionPlanningOrderLineId">Production planning order line id.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadRecipeFromProductionPlanningOrderLine(ByVal ProductionPlanningOrderLineId As Integer, ByVal SequenceNumber As Nullable(Of Integer), ByVal SubSequenceNumber As Integer, ByVal Product As Product, ByVal OrderLineProductId As Nullable(Of Integer)) As Recipe
        Dim Recipe As New Recipe
        ' Names the recipe after the product and its sequence: product "Rose Mix" with sequence 2
        ' gives "Rose Mix 2". A Nullable with no value converts to an empty string, which gives
        ' "Rose Mix " with a trailing space.
        Dim Name As String = Product.Name.ToString() & " " & SequenceNumber.ToString()

        ' The recipe Id is the order line's sequence number, not a key of a recipe table.
        Recipe.Id = Me.FormatLoadEntitieInteger(SequenceNumber)
        Recipe.Name = Name
        Recipe.IntegrationCode = Product.IntegrationCode
        Recipe.Box.BoxCode = Product.Box.BoxCode
        ' Marked as combo unconditionally, matching the combo-only read path above.
        Recipe.IsCombo = True
        Recipe.ProductType = GetProductType(Product.ProductType.Id)
        ' Code, box, type, quantity, pack unit and pack are copied from the parent product, so
        ' every recipe of one order line shares these values.
        Recipe.Quantity = CInt(Me.FormatLoadEntitieString(Product.Quantity))
        Recipe.DefaultPackUnit = Me.FormatLoadEntitieInteger(Product.DefaultPackUnit)

        '''''FLOWER RECIPE''''''
        Recipe.FlowerRecipe.Id = ProductionPlanningOrderLineId
        Recipe.Season.Id = -1
        Recipe.Collection.Id = -1
        Recipe.Specifications = ""
        Recipe.Pack = Me.FormatLoadEntitieInteger(Product.Pack)

        Recipe.OwnerId = -1
        Recipe.ForeignId = -1
        Recipe.DateModified = DateTime.Now
        Recipe.ModifiedBy = ""
        Recipe.LifeCycle = ProductLifeCycle.Production
        Recipe.ParentId = -1
        Recipe.ParentIsCombo = False
        Recipe.UPC = ""
        Recipe.UPCPrice = 0
        Recipe.DefaultManufacture = DefaultManufacture.NotDefined
        ' The flower query needs the same sequence, subsequence and product id that selected this
        ' recipe's row, so that it returns only this recipe's flowers.
        Recipe.FlowerRecipe.FlowerComponents = Me.GetFlowerRecipeFromProductionPlanningOrderLine(ProductionPlanningOrderLineId, SequenceNumber, SubSequenceNumber, OrderLineProductId)
        Recipe.HardgoodRecipe.HardgoodComponents = Me.GetHardgoodRecipe(1)
        Return Recipe
    End Function

#End Region

#Region "Flower Recipe"

    ''' <summary>
    ''' Retrieve the flower components for a recipe.
    ''' </summary>
    ''' <param name="ProductionPlanningOrderLineId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFlowerRecipeFromProductionPlanningOrderLine(ByVal ProductionPlanningOrderLineId As Integer, ByVal SequenceNumber As Nullable(Of Integer), ByVal SubSequenceNumber As Integer, ByVal OrderLineProductId As Nullable(Of Integer)) As List(Of ThinFlowerComponent)
        Dim FlowerComponents As List(Of ThinFlowerComponent)
        FlowerComponents = New List(Of ThinFlowerComponent)
        Dim FlowerComponent As ThinFlowerComponent
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim Sql As String = ""
        Sql = " SELECT  * FROM tblProductionPlanningOrderLinesFlowers"

        ' With an OrderLineProductId, rows are matched by that id and the subsequence. Without
        ' one, they are matched by the sequence and the subsequence. Only the parameter for the
        ' chosen filter is added.
        If OrderLineProductId.HasValue Then
            Sql &= " WHERE ProductionPlanningOrderLineId = @ProductionPlanningOrderLineId AND SubSequenceNumber = @SubSequenceNumber AND OrderLineProductId = @OrderLineProductId"
            dbCommand.Parameters.AddWithValue("@OrderLineProductId", OrderLineProductId.Value)
        Else
            Sql &= " WHERE ProductionPlanningOrderLineId = @ProductionPlanningOrderLineId AND SubSequenceNumber = @SubSequenceNumber AND SequenceNumber = @SequenceNumber"
            dbCommand.Parameters.AddWithValue("@SequenceNumber", SequenceNumber)
        End If
        ' Parameters are attached before CommandText is set. This is allowed because names are
        ' bound to the SQL only when the command executes.
        dbCommand.Parameters.AddWithValue("@ProductionPlanningOrderLineId", ProductionPlanningOrderLineId)
        dbCommand.Parameters.AddWithValue("@SubSequenceNumber", SubSequenceNumber)
        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandText = Sql


        Try
            DataReader = dbCommand.ExecuteReader()
            While DataReader.Read
                FlowerComponent = Me.LoadThinFlowerComponentFromProductionPlanningOrderLine(DataReader)


                FlowerComponents.Add(FlowerComponent)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            'Close de reader

            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                End If
            End If
            'Cerramos la conexión
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

        Return FlowerComponents

    End Function

    ''' <summary>
    ''' Loads the flower component info.
    ''' </summary>
    ''' <param name="DataReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadThinFlowerComponentFromProductionPlanningOrderLine(ByVal DataReader As IDataReader) As ThinFlowerComponent
        Dim FlowerComponent As New ThinFlowerComponent
        ' A new DBManagerFlowers is created for every flower row, on the same connection string,
        ' to resolve the flower.
        Dim FlowerDBM As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnString)
        Dim TypeId, ColorId, GradeId, VarietyId As Integer

        TypeId = Me.FormatLoadEntitieInteger(DataReader("FlowerTypeId"))
        ColorId = Me.FormatLoadEntitieInteger(DataReader("FlowerColorId"))
        GradeId = Me.FormatLoadEntitieInteger(DataReader("FlowerGradeId"))
        VarietyId = Me.FormatLoadEntitieInteger(DataReader("FlowerVarietyId"))

        ' If the row has no OrderLineProductionPlanningFlowerId or the value cannot be read, Id
        ' becomes -1. The save path treats -1 as no id and leaves that column null.
        Try
            FlowerComponent.Id = Me.FormatLoadEntitieInteger(DataReader("OrderLineProductionPlanningFlowerId"))
        Catch ex As Exception
            FlowerComponent.Id = -1
        End Try

        FlowerComponent.Flower.Id = Me.FormatLoadEntitieInteger(DataReader("OrderLineProductionPlanningFlowerId"))

        ' The flower is resolved from the type, variety, grade and color ids read above, in that
        ' argument order.
        FlowerComponent.Flower = FlowerDBM.GetThinFlowerForNewProductModel(TypeId, VarietyId, GradeId, ColorId)

        ' Stems become the component quantity, which the save path writes back to the Stems
        ' column.
        FlowerComponent.Quantity = Me.FormatLoadEntitieInteger(DataReader("Stems"))

        Return FlowerComponent

    End Function


    ''' <summary>
    ''' Save or update the flower recipe components for a product or recipe.
    ''' </summary>
    ''' <param name="Product">Product - Recipe</param>
    ''' <param name="Command">SqlCommand object to made the transaction.</param>
    ''' <returns>The product with the id asigned on the database from the insert/update.</returns>
    ''' <remarks></remarks>
    Public Function SaveOrderLineProductionPlanningFlowersFromProduct(ByVal Product As Product, Optional ByVal Command As SqlCommand = Nothing) As Product
        Dim dtProductionPlanningOrderLinesFlowers As DataTable
        Dim CreateNewCommand As Boolean
        Dim PrevSequenceNumber As Integer = 0

        ' Without a caller command, a private command and connection are created here and owned
        ' here. They are committed and disposed in this method only when CreateNewCommand is True.
        If Command Is Nothing Then
            Command = New SqlCommand
            Command.Connection = New SqlClient.SqlConnection(ConnString)
            CreateNewCommand = True
        Else
            CreateNewCommand = False
        End If

        If Command.Connection.State <> ConnectionState.Open Then
            Command.Connection.Open()
        End If

        If Command.Transaction Is Nothing Then
            ' A transaction is started only when none is attached. When the caller supplied the
            ' command, the commit is left to the caller, even for a transaction begun here.
            Command.Transaction = Command.Connection.BeginTransaction
        End If
        ' Any product with more than one recipe component is marked combo. That decides how
        ' Bunches is computed below.
        If Product.RecipeComponents.Count > 1 Then
            Product.IsCombo = True
        End If


        Dim da As New Data.SqlClient.SqlDataAdapter
        Dim dt As New DataTable("ProductionPlanningOrderLinesFlowers")
        dt = GetProductionPlanningOrderLinesFlowersDataTableStructure()

        Dim dtReturn As New DataTable
        ' Product.Id holds the order line id, as set by
        ' LoadProductFromProductionPlanningOrderLine.
        Dim ProductionPlanningOrderLineId As Integer = Product.Id

        Try

            ' Sequence numbers are reassigned from 1 by position in RecipeComponents, whatever Id
            ' each recipe was loaded with. Components loaded as sequences 3 and 7 are saved as 1
            ' and 2.
            Dim SequenceNumberPos As Integer = 1
            For Each RecipeComponent As ThinRecipeComponent In Product.RecipeComponents
                Dim Recipe As Recipe = RecipeComponent.Recipe

                '''FLOWER CODE''''
                For Each FlowerComponent As ThinFlowerComponent In Recipe.FlowerRecipe.FlowerComponents
                    Dim row As DataRow = dt.NewRow()

                    If Not Product.IsCombo Then

                        ' For a single-recipe product with pack unit 1, bunches are derived as
                        ' pack divided by quantity. For example, pack 24 and quantity 12 give 2,
                        ' and pack 10 and quantity 4 give 2.5, which the Decimal column keeps.
                        If RecipeComponent.Recipe.DefaultPackUnit = 1 Then
                            row("Bunches") = RecipeComponent.Recipe.Pack / RecipeComponent.Recipe.Quantity
                        Else
                            row("Bunches") = RecipeComponent.Quantity
                        End If
                    Else
                        ' For combos, or for other pack units, the component's own quantity is
                        ' written as Bunches.
                        row("Bunches") = RecipeComponent.Quantity
                    End If


                    ' Every flower row of one recipe shares the recipe's position number.
                    row("SequenceNumber") = SequenceNumberPos

                    row("ProductionPlanningOrderLineId") = Product.Id
                    ' An Id of -1 leaves OrderLineProductionPlanningFlowerId as DBNull on the row.
                    If Not FlowerComponent.Id = -1 Then
                        row("OrderLineProductionPlanningFlowerId") = FlowerComponent.Id
                    End If
                    row("FlowerTypeId") = FlowerComponent.Flower.Type.Id
                    row("FlowerGradeId") = FlowerComponent.Flower.Grade.Id
                    row("FlowerColorId") = FlowerComponent.Flower.Color.Id
                    row("FlowerVarietyId") = FlowerComponent.Flower.Variety.Id
                    row("Stems") = FlowerComponent.Quantity
                    row("CreatedBy") = Product.CreatedBy
                    dt.Rows.Add(row)

                    ' Rows are marked Unchanged. The table is sent whole as a parameter rather
                    ' than through an adapter Update, so row state does not pick the rows to send.
                    dt.AcceptChanges()
                Next

                ' The counter advances once per recipe, outside the flower loop. A recipe with no
                ' flowers still uses up a number, so in A (no flowers) followed by B, B's rows get
                ' 2.
                SequenceNumberPos += 1
            Next

            ' The shared command is reused. After this call its type is StoredProcedure, its text
            ' is empty and its parameters are cleared.
            dtReturn = SaveOrderLineProductionPlanningFlowers(dt, ProductionPlanningOrderLineId, Command, da)
            If CreateNewCommand Then
                Command.Transaction.Commit()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            'Si creamos el command, debemos cerrar la conexion, de lo contrario quien lo uso debe cerrarla.
            If CreateNewCommand Then
                ' Closing the connection before the transaction is disposed rolls back any
                ' transaction that was not committed, for example after an exception.
                Command.Connection.Close()
                If Command.Transaction IsNot Nothing Then
                    Command.Transaction.Dispose()
                End If
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try
        Return Product
    End Function


    ''' <summary>
    ''' Column names and types must match what the stored procedure reads. Stems and Bunches are
    ''' Decimal so that fractional bunches are kept.
    ''' </summary>
    Protected Function GetProductionPlanningOrderLinesFlowersDataTableStructure() As DataTable
        Dim dt As New DataTable("ProductionPlanningOrderLinesFlowers")
        dt.Columns.Add(New DataColumn("OrderLineProductionPlanningFlowerId", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("ProductionPlanningOrderLineId", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("FlowerTypeId", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("FlowerGradeId", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("FlowerColorId", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("FlowerVarietyId", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Stems", System.Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("CreatedBy", System.Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("SequenceNumber", System.Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Bunches", System.Type.GetType("System.Decimal")))

        Return dt
    End Function

    ''' <summary>
    ''' Save or update a set of flower recipes.
    ''' </summary>
    ''' <param name="dtProductionPlanningOrderLinesFlowers"></param>
    ''' <param name="ProductionPlanningOrderLineId"></param>
    ''' <param name="Command"></param>
    ''' <param name="Adapter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveOrderLineProductionPlanningFlowers(ByVal dtProductionPlanningOrderLinesFlowers As DataTable, ByVal ProductionPlanningOrderLineId As Integer, ByRef Command As SqlClient.SqlCommand, ByRef Adapter As SqlClient.SqlDataAdapter) As DataTable
        Dim sb As StringBuilder
        Dim sw As System.IO.StringWriter
        Dim dtReturn As New DataTable

        ' Clears whatever the caller left on a shared command before it is repurposed for the
        ' stored procedure.
        Command.Parameters.Clear()
        Command.CommandText = ""
        Command.CommandType = CommandType.StoredProcedure

        Command.CommandText = "SaveOrderLineProductionPlanningFlowers"

        ' Every build of major server version 09 takes the XML path. Every other version goes to
        ' the Else branch and sends the DataTable itself.
        If Command.Connection.ServerVersion.StartsWith("09.") Then
            For Each dc As DataColumn In dtProductionPlanningOrderLinesFlowers.Columns
                ' Attribute mapping makes WriteXml put each column as an attribute on its row
                ' element instead of as a child element.
                dc.ColumnMapping = MappingType.Attribute
            Next
            sb = New StringBuilder("")
            sw = New System.IO.StringWriter(sb)
            ' WriteSchema embeds the table schema in the XML, and the whole document goes as one
            ' string parameter.
            dtProductionPlanningOrderLinesFlowers.WriteXml(sw, XmlWriteMode.WriteSchema)

            Dim ProductionPlanningOrderLinesFlowers As SqlClient.SqlParameter = Command.CreateParameter()
            ProductionPlanningOrderLinesFlowers.ParameterName = "@datasetProductionPlanningOrderLinesFlowers"
            ProductionPlanningOrderLinesFlowers.DbType = DbType.String
            ProductionPlanningOrderLinesFlowers.Value = sb.ToString
            Command.Parameters.Add(ProductionPlanningOrderLinesFlowers)

            Dim ProductionPlanningOrderLineIdParameter As SqlClient.SqlParameter = Command.CreateParameter()
            ProductionPlanningOrderLineIdParameter.ParameterName = "@ProductionPlanningOrderLineId"
            ProductionPlanningOrderLineIdParameter.DbType = DbType.Int32
            ProductionPlanningOrderLineIdParameter.Value = ProductionPlanningOrderLineId
            Command.Parameters.Add(ProductionPlanningOrderLineIdParameter)
        Else
            ' A DataTable value makes AddWithValue send a table-valued parameter. This branch does
            ' not send the order line id separately, so the rows' ProductionPlanningOrderLineId
            ' column is the only source of it.
            Command.Parameters.AddWithValue("@ProductionPlanningOrderLinesFlowers", dtProductionPlanningOrderLinesFlowers)
        End If

        ' Fill runs the stored procedure on the command's open connection and transaction. Any
        ' result set it returns is loaded into dtReturn.
        Adapter.SelectCommand = Command
        Adapter.Fill(dtReturn)
        ' Clears the command again so the caller gets it back without this call's parameters.
        Command.Parameters.Clear()
        Command.CommandText = ""

        Return dtReturn
    End Function

#End Region

#Region "Product Category Custom Property Values"
    ''' <summary>
    ''' Save or update the list of custom property values for a product category.
    ''' </summary>
    ''' <param name="ProductCategoryCustomPropertyValues">DataTable with the values to save.</param>
    ''' <returns>Succes or Fail.</returns>
    ''' <remarks></remarks>
    Public Function SaveProductCategoryCustomPropertyValues(ByVal ProductCategoryCustomPropertyValues As DataTable) As Boolean
        ' This method and the three savers below share one pattern: a fresh connection, a stored
        ' procedure taking a DataTable, and a Boolean result.
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Sql As String = ""
        Dim Ok As Boolean = False


        ' Open runs before the Try, so a failed open throws to the caller instead of returning
        ' False.
        dbConnection.Open()
        dbCommand.Connection = dbConnection
        Try

            dbCommand.CommandType = CommandType.StoredProcedure
            dbCommand.CommandText = "SaveProductCategoryCustomPropertyValues"
            ' Passing the DataTable sends it as a table-valued parameter, so its columns must
            ' match the procedure's table type.
            dbCommand.Parameters.AddWithValue("@ProductCategoryCustomPropertyValues", ProductCategoryCustomPropertyValues)
            dbCommand.ExecuteNonQuery()
            Ok = True

        Catch ex As Exception
            ' Any failure during execution, including errors raised by the procedure, becomes
            ' False with no detail kept.
            Ok = False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
        End Try

        Return Ok
    End Function
#End Region

#Region "Product Category Box Sizes"
    ''' <summary>
    ''' Save or update the list of Box Sizes values for a product category.
    ''' </summary>
    ''' <param name="ProductCategoryBoxSizesValues">DataTable with the values to save.</param>
    ''' <returns>Succes or Fail.</returns>
    ''' <remarks></remarks>
    Public Function SaveProductCategoryBoxSizes(ByVal ProductCategoryBoxSizesValues As DataTable, ByVal ProductCategoryId As Integer) As Boolean
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Sql As String = ""
        Dim Ok As Boolean = False


        dbConnection.Open()
        dbCommand.Connection = dbConnection
        Try

            dbCommand.CommandType = CommandType.StoredProcedure
            dbCommand.CommandText = "SaveProductCategoryBoxSizes"
            dbCommand.Parameters.AddWithValue("@ProductCategoryBoxSizesValues", ProductCategoryBoxSizesValues)
            ' The category id travels alongside the table, unlike the other category savers, which
            ' take only the table.
            dbCommand.Parameters.AddWithValue("@ProductCategoryId", ProductCategoryId)
            dbCommand.ExecuteNonQuery()
            Ok = True

        Catch ex As Exception
            ' Errors are reduced to False here as well, and the connection is still closed in
            ' Finally.
            Ok = False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
        End Try

        Return Ok
    End Function
#End Region

#Region "Product Category Price Values"
    ''' <summary>
    ''' Save or update the list of price values for a product category.
    ''' </summary>
    ''' <param name="ProductCategoryPriceValues">DataTable with the values to save.</param>
    ''' <returns>Succes or Fail.</returns>
    ''' <remarks></remarks>
    Public Function SaveProductCategoryPriceValues(ByVal ProductCategoryPriceValues As DataTable) As Boolean
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Sql As String = ""
        Dim Ok As Boolean = False


        dbConnection.Open()
        dbCommand.Connection = dbConnection
        Try

            dbCommand.CommandType = CommandType.StoredProcedure
            dbCommand.CommandText = "SaveProductCategoryPriceValues"
            ' Same pattern as above: the values table is the only parameter, and success is known
            ' only through the Boolean.
            dbCommand.Parameters.AddWithValue("@ProductCategoryPriceValues", ProductCategoryPriceValues)
            dbCommand.ExecuteNonQuery()
            Ok = True

        Catch ex As Exception
            Ok = False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
        End Try

        Return Ok
    End Function
#End Region

#Region "Customer Product Category Date Values"
    ''' <summary>
    ''' Save or update a list of date values for a customer product category.
    ''' </summary>
    ''' <param name="CustomerProductCategoryDateValues">DataTable with the values to save.</param>
    ''' <returns>Success or Failure.</returns>
    ''' <remarks></remarks>
    Public Function SaveCustomerProductCategoryDateValues(ByVal CustomerProductCategoryDateValues As DataTable) As Boolean
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Sql As String = ""
        Dim Ok As Boolean = False


        dbConnection.Open()
        dbCommand.Connection = dbConnection
        Try

            dbCommand.CommandType = CommandType.StoredProcedure
            dbCommand.CommandText = "SaveCustomerProductCategoryDateValues"
            ' Customer date values use the same table-valued call, with failure reported only as
            ' False.
            dbCommand.Parameters.AddWithValue("@CustomerProductCategoryDateValues", CustomerProductCategoryDateValues)
            dbCommand.ExecuteNonQuery()
            Ok = True

        Catch ex As Exception
            Ok = False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
        End Try

        Return Ok
    End Function
#End Region

End Class
