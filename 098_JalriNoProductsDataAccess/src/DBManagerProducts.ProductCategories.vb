' Reads and writes product category, product model, combo and production-planning data in SQL
' Server for a partial class that builds on a common base. Most methods open their own
' SqlConnection from an inherited connection string, run a stored procedure, inline SQL or a SQL
' function, and close the connection in a Finally block. The rest go through inherited helpers
' such as GetDataTable and ExecuteScalar. The two multi-step save methods each start a transaction
' and call SaveProductNewModel first on the transactional command, then reuse that command for
' their follow-up writes before one commit. SanitizeIdList filters comma-separated id strings
' before they are concatenated into IN lists.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Enums
Imports JalriNo.Exceptions
Imports JalriNo.Infra.ServiceBus
Imports Microsoft.ServiceBus.Messaging

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region "Methods"

#Region "Hardgoods"

#Region "Products Hardgoods DefaultProduct"

    ''' <summary>
    ''' Sends the whole DataTable in one call as the procedure's table argument. Any exception
    ''' raised while executing is swallowed and reported as False, so callers see only the Boolean.
    ''' Connection.Open runs before the Try, so a failure to open still propagates as an exception.
    ''' </summary>
    Public Function SaveProductCategoryDefaultHardgoods(
        ByVal ProductCategoryCustomPropertyValues As DataTable,
        ByVal ProductCategoryId As Integer) As Boolean

        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand()
        Dim Result As Boolean = False

        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "SaveProductCategoryDefaultHardgoods"

            ' AddWithValue with a DataTable produces a structured (table-valued) parameter, so the
            ' table's columns must match the procedure's table type.
            Command.Parameters.AddWithValue("@productCategoryDefaultHardgoods", ProductCategoryCustomPropertyValues)
            Command.Parameters.AddWithValue("@productCategoryId", ProductCategoryId)
            Command.ExecuteNonQuery()

            Result = True
        Catch ex As Exception
            Result = False
        Finally
            Connection.Close()
            Command.Dispose()
        End Try

        Return Result
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Unlike the hardgoods save, this rethrows on failure, so callers get either True or an
    ''' exception and never receive False.
    ''' </summary>
    Public Function AddProductCategoryNode(ByVal ProductCategory As DataTable) As Boolean
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand()
        Dim AuxResult As Boolean = False

        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "AddProductCategoryNode"
            Command.Parameters.AddWithValue("@ProductCategory", ProductCategory)
            Command.ExecuteNonQuery()

            AuxResult = True
        Catch ex As Exception
            AuxResult = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try
        Return AuxResult
    End Function

    ''' <summary>
    ''' The id travels as a string parameter. Because failures are rethrown, the only value returned
    ''' is "True", produced by Boolean.ToString.
    ''' </summary>
    Public Function DeleteProductCategoryNode(ByVal ProductCategoryId As String) As String
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand()
        Dim AuxResult As Boolean = False

        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "DeleteProductCategoryNode"
            Command.Parameters.AddWithValue("@ProductCategoryId", ProductCategoryId)
            Command.ExecuteNonQuery()

            AuxResult = True
        Catch ex As Exception
            AuxResult = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try
        Return AuxResult.ToString()
    End Function

    ''' <summary>
    ''' Reads the single settings row with Id 0 through a plain text command, the default
    ''' CommandType. If no row exists, ExecuteScalar returns Nothing and CInt turns it into 0, which
    ''' selects the old model. A NULL column value cannot be converted and throws.
    ''' </summary>
    Public Function GetActiveProductModel() As ActiveProductModel

        Dim Result As ActiveProductModel
        Dim ModelValue As Integer
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand()

        Connection.Open()
        Command.Connection = Connection
        Try

            Command.CommandText = " SELECT ActiveProductModel FROM [dbo].[Settings.Products] WHERE Id = 0 "
            ModelValue = CInt(Command.ExecuteScalar())

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try

        ' Only the exact value 0 means the old model. For example, a stored 1 or 2 both yield
        ' NewProductModel.
        If ModelValue = 0 Then
            Result = ActiveProductModel.OldProductModel
        Else
            Result = ActiveProductModel.NewProductModel
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Runs the same query and mapping as the parameterless overload, but against the database
    ''' named by the caller's connection string instead of the inherited one.
    ''' </summary>
    Public Function GetActiveProductModel(ByVal DbConnection As String) As ActiveProductModel

        Dim Result As ActiveProductModel
        Dim ModelValue As Integer
        Dim Connection As New SqlClient.SqlConnection(DbConnection)
        Dim Command As New SqlClient.SqlCommand()

        Connection.Open()
        Command.Connection = Connection
        Try

            Command.CommandText = " SELECT ActiveProductModel FROM [dbo].[Settings.Products] WHERE Id = 0 "
            ModelValue = CInt(Command.ExecuteScalar())

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try

        If ModelValue = 0 Then
            Result = ActiveProductModel.OldProductModel
        Else
            Result = ActiveProductModel.NewProductModel
        End If

        Return Result
    End Function

#Region "ProductCategory methods"

    ''' <summary>
    ''' Code passes through FormatSQLString before it is concatenated into the WHERE clause.
    ''' </summary>
    Public Function GetProductCategoryByCode(ByVal Code As String) As JalriNo.Products.BusinessEntities.ProductCategory
        Dim SQL As String
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand()
        Dim DR As IDataReader = Nothing
        Dim Result As JalriNo.Products.BusinessEntities.ProductCategory = New JalriNo.Products.BusinessEntities.ProductCategory()

        SQL = "SELECT  ProductCategoryId, Name, Code, ProductCategoryTypeId, IsBuiltIn, AllowEditChildren, _ParentId  FROM tblProductCategories" + _
              " WHERE Code= " + FormatSQLString(Code) + " ORDER BY Name"

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SQL

        Try
            DR = Command.ExecuteReader()
            ' Every matching row overwrites Result, so with duplicate codes the row that sorts
            ' last by Name wins. With no match, the freshly constructed empty ProductCategory is
            ' returned, not Nothing.
            While DR.Read()
                Result = LoadProductCategories(DR)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' DR is still Nothing when ExecuteReader itself threw, so the reader is closed only if
            ' it was actually opened.
            If DR IsNot Nothing Then
                If Not DR.IsClosed Then
                    DR.Close()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return Result
    End Function
#End Region


    ''' <summary>
    ''' Calls the scalar SQL function with a typed parameter, using the connectionString member
    ''' rather than ConnString.
    ''' </summary>
    Public Function GetClosestBuiltInProductCategory(ByVal ProductCategoryId As Integer) As Nullable(Of Integer)

        Dim Connection As New SqlClient.SqlConnection(connectionString)
        Dim Command As New SqlClient.SqlCommand()

        Connection.Open()
        Command.Connection = Connection

        Dim parameter As SqlParameter
        Dim Result As Nullable(Of Integer)

        Try

            Command.CommandText = "SELECT dbo.GetClosestBuiltInProductCategory(@ProductCategoryId)"
            Command.CommandType = CommandType.Text

            parameter = New SqlParameter("@ProductCategoryId", ProductCategoryId)
            Command.Parameters.Add(parameter)

            ' A NULL result comes back as DBNull and maps to Nothing. Otherwise ExecuteScalar
            ' returns a boxed Integer, which unboxes to Nullable(Of Integer).
            Dim Scalar As Object = Command.ExecuteScalar()
            If Scalar Is Nothing OrElse Scalar Is DBNull.Value Then
                Result = Nothing
            Else
                ' DirectCast succeeds only because the boxed value is an Integer. A function
                ' result of another numeric type would make this cast throw.
                Result = DirectCast(Scalar, Nullable(Of Integer))
            End If

        Catch ex As Exception

            Throw ex
        Finally

            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' The function is queried with both arguments sent as Int parameters. Fill opens the closed
    ''' connection itself and closes it again afterwards. With no matching rows, the table still
    ''' gets the function's columns but has zero rows.
    ''' </summary>
    Public Function GetProductFormat(ByVal RecipeId As Integer, ByVal Lenght As Integer) As DataTable
        Dim resultTable As New DataTable()
        Dim connection As New SqlConnection()
        connection.ConnectionString = connectionString
        Dim command As New SqlCommand()
        Dim adapter As New SqlDataAdapter()

        Try
            Dim query As String = "SELECT * FROM dbo.GetProductFormat(@RecipeId,@Lenght)"
            command = New SqlCommand(query, connection)
            command.Parameters.Add("@RecipeId", SqlDbType.Int).Value = RecipeId
            command.Parameters.Add("@Lenght", SqlDbType.Int).Value = Lenght
            command.CommandType = CommandType.Text
            adapter.SelectCommand = command
            adapter.Fill(resultTable)

        Catch ex As Exception
            Throw ex
        Finally

            command.Dispose()
            connection.Close()

        End Try
        Return resultTable

    End Function

    ''' <summary>
    ''' Same pattern as GetProductFormat, except that IsCombo is sent as a bit parameter to the
    ''' product-explosion function.
    ''' </summary>
    Public Function GetProductExplosion(ByVal RecipeId As Integer, ByVal IsCombo As Boolean) As DataTable
        Dim resultTable As New DataTable()
        Dim connection As New SqlConnection()
        connection.ConnectionString = connectionString
        Dim command As New SqlCommand()
        Dim adapter As New SqlDataAdapter()

        Try
            Dim query As String = "select * from dbo.GetProductExplosion(@RecipeId,@IsCombo)"
            command = New SqlCommand(query, connection)
            command.Parameters.Add("@RecipeId", SqlDbType.Int).Value = RecipeId
            command.Parameters.Add("@IsCombo", SqlDbType.Bit).Value = IsCombo
            command.CommandType = CommandType.Text
            adapter.SelectCommand = command
            adapter.Fill(resultTable)

        Catch ex As Exception
            Throw ex
        Finally

            command.Dispose()
            connection.Close()

        End Try
        Return resultTable

    End Function


    ''' <summary>
    ''' LifeCycle is an Integer, so it is concatenated without quoting. Each matching combo
    ''' contributes its Identifier as a string, in whatever order the query returns the rows.
    ''' </summary>
    Public Function GetProductsByLifeCycle(ByVal LifeCycle As Integer) As List(Of String)
        Dim Result As New List(Of String)
        Dim Combos As DataTable
        Dim Sql = "SELECT Identifier FROM tblCombos WHERE LifeCycle = " + LifeCycle.ToString()
        Combos = GetDataTable(Sql)

        For Each Row As DataRow In Combos.Rows
            Result.Add(Row("Identifier").ToString())
        Next
        Return Result
    End Function

    Public Function GetComboComponentUPCNewProductModel(ByVal ComponentId As Integer) As DataTable
        ' ComponentId is concatenated into the function call as an integer, and six columns are
        ' selected from what dbo.GetPropertyOrders returns.
        Dim SQL As String = "select UPC, Name, PullDateTitle, PullDate, RetailPrice, AdditionalText from dbo.GetPropertyOrders(" + ComponentId.ToString() + ")"
        Return GetDataTable(SQL, 3600)
    End Function

    ''' <summary>
    ''' Without a command, the query goes through the GetDataTable overload that takes 60. A caller
    ''' that already holds a command hands it on to the command-taking overload instead.
    ''' </summary>
    Public Function GetUpcProductInfo(ByVal ComboId As Integer, Optional ByVal Command As SqlClient.SqlCommand = Nothing) As DataTable

        Dim SQL As String = String.Format("SELECT ComboId, RecipeId, Quantity, SequenceNumber, Name, Value FROM dbo.GetUpcProductInfo({0})", ComboId)
        Dim Result As DataTable

        If Command Is Nothing Then
            Result = GetDataTable(SQL, 60)
        Else
            Result = GetDataTable(SQL, Command)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns customer-specific date rows together with rows defined for the customer's group that
    ''' have no CustomerId. CompanyTypeId 0 also widens the category list to include every ancestor
    ''' of each requested category.
    ''' </summary>
    Public Function GetCustomerProductCategoryDateValuesByFilters(ByVal CustomerId As Integer, ByVal ProductCategoryIds As String) As DataTable
        Dim SQL As String
        Dim Result2 As String = ""
        Dim CompanyTypeId As Integer = Integer.Parse(ExecuteScalar("SELECT CompanyTypeId FROM [dbo].[Settings.General]").ToString())

        ' The sanitized list is concatenated into the SQL text in both branches and into the
        ' parent lookups, so only integers reach those strings.
        ProductCategoryIds = SanitizeIdList(ProductCategoryIds)

        If CompanyTypeId = 0 Then

            Dim prodcat As String()
            prodcat = ProductCategoryIds.Split(","c)

            For Each value In prodcat
                If Not String.IsNullOrEmpty(value) Then
                    Result2 += value.ToString() & ","
                    ' ISNULL turns a root category's NULL parent into -1, which is the stop value
                    ' for the walk below.
                    Dim idParent As Integer = Integer.Parse(ExecuteScalar("SELECT ISNULL(_ParentId,-1) FROM tblProductCategories WHERE ProductCategoryId = " & value.ToString()).ToString())
                    Dim parentId As Integer = idParent

                    ' Climbs _ParentId until a root is reached, so the parent chain must end at a
                    ' NULL parent. Example: input "5,7", where 5's parent is 2 and 2 is a root,
                    ' while 7 is a root; Result2 becomes "5,2,7,". A shared ancestor is added once
                    ' per descendant, which IN tolerates.
                    Do While (parentId <> -1)
                        Result2 += parentId.ToString() & ","
                        parentId = Integer.Parse(ExecuteScalar("SELECT ISNULL(_ParentId,-1) FROM tblProductCategories WHERE ProductCategoryId = " & parentId.ToString()).ToString())
                    Loop
                End If
            Next

            ' Each id was appended with a trailing comma, so only the final one is removed.
            Result2 = Result2.TrimEnd(","c)
            ' UNION removes rows that match both the customer and its group. The results are
            ' sorted by ProductCategoryId descending in this branch only.
            SQL = "SELECT * FROM tblcustomerproductCategoryDates WHERE ProductCategoryId IN(" & Result2 & ") AND CustomerId = " & CustomerId.ToString() & _
                "
                    UNION 
                    SELECT * FROM tblcustomerproductCategoryDates WHERE ProductCategoryId IN(" & Result2 & ")
                    AND CustomerGroupId = (SELECT CustomerGroupId  FROM tblcustomers WHERE CustomerId = " & CustomerId.ToString() & ") 
                    AND CustomerId IS NULL ORDER BY  ProductCategoryId DESC"
        Else
            ' For other company types the requested ids are used as given, with no ancestor
            ' expansion and no ORDER BY.
            SQL = "SELECT * FROM tblcustomerproductCategoryDates WHERE ProductCategoryId IN(" & ProductCategoryIds & ") AND CustomerId = " & CustomerId.ToString() & _
                    "
                    UNION 
                    SELECT * FROM tblcustomerproductCategoryDates WHERE ProductCategoryId IN(" & ProductCategoryIds & ")
                    AND CustomerGroupId = (SELECT CustomerGroupId  FROM tblcustomers WHERE CustomerId = " & CustomerId.ToString() & ") 
                    AND CustomerId IS NULL"
        End If

        Return GetDataTable(SQL, 3600)
    End Function

    ''' <summary>
    ''' LEFT JOIN keeps combos that have no order lines, with BoxCodeDefualtLine then NULL. DISTINCT
    ''' collapses the duplicates that several order lines or box sizes would otherwise produce.
    ''' RTRIM removes trailing spaces from all three codes.
    ''' </summary>
    Public Function GetBoxSizesbyComboIds(ByVal ComboIds As String) As DataTable
        Dim SQL As String = " SELECT DISTINCT "
        SQL += " tblCombos.ComboId,RTRIM(tblCombos.Boxcode) As BoxCodeDefaultProduct , RTRIM(tblComboRecipeBoxSizes.BoxsizeCode) AS BoxsizeCode ,RTRIM(tblOrderLines.BoxCode) As BoxCodeDefualtLine "
        SQL += " FROM tblcombos "
        SQL += " INNER JOIN tblComboRecipes On tblCombos.ComboId = tblComboRecipes.ComboId "
        SQL += " INNER JOIN tblComboRecipeBoxSizes on tblComboRecipes.RecipeId = tblComboRecipeBoxSizes.ComboRecipeId "
        SQL += " LEFT JOIN tblOrderLines On tblOrderlines.OriginalRecipeId = tblCombos.ComboId "
        SQL += " WHERE tblCombos.comboId IN(" & SanitizeIdList(ComboIds) & ")"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Keeps only the items that Integer.TryParse accepts after trimming, re-emitted in canonical
    ''' form. Example: " 12, abc,007,-3" becomes "12,7,-3", and an out-of-range item such as
    ''' "99999999999" is dropped. Nothing, or a string with no valid items, yields an empty string.
    ''' </summary>
    Private Shared Function SanitizeIdList(ByVal Ids As String) As String
        If Ids Is Nothing Then
            Return ""
        End If

        Dim Values As New List(Of String)
        Dim Id As Integer
        For Each Item As String In Ids.Split(","c)
            If Integer.TryParse(Item.Trim(), Id) Then
                Values.Add(Id.ToString())
            End If
        Next
        Return String.Join(",", Values)
    End Function

    Public Function SaveOrderLineProductionPlanningFlowersForPPM(ByVal product As Product, ByVal productionPlanningOrderLineId As Integer) As Product

        Dim hasTransaction As Boolean
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand()

        ' The caller's product is marked as a combo before it is saved. That flag decides which
        ' branch below fills the Bunches column.
        product.IsCombo = True

        Dim transaction As SqlTransaction
        Dim dataAdapter As New SqlDataAdapter
        Dim productionPlanningOrderLinesFlowers As New DataTable("ProductionPlanningOrderLinesFlowers")
        productionPlanningOrderLinesFlowers = GetProductionPlanningOrderLinesFlowersDataTableStructure()
        Dim dtOrderLinesProductionPlanningFlowers As New DataTable

        Try
            connection.Open()
            ' The transaction is attached to the single command that SaveProductNewModel,
            ' SaveOrderLineProductionPlanningFlowers and both deletes all use, so those writes
            ' commit or roll back together.
            transaction = connection.BeginTransaction()
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction
            hasTransaction = True

            'Save product, recipes, flowers(components and properties)
            Dim response As New Product
            ' The saved product returned here supplies RecipeComponents and CreatedBy for the
            ' flower rows. The method itself returns the caller's product object.
            response = SaveProductNewModel(product, command)

            ' SequenceNumber is 1-based per recipe component, not per flower. For example, a first
            ' component with three flowers yields three rows numbered 1, and the next component's
            ' rows get 2.
            Dim index As Integer = 1

            For Each component In response.RecipeComponents

                For Each flowerComponent As ThinFlowerComponent In component.Recipe.FlowerRecipe.FlowerComponents
                    Dim productionPlanningOrderLinesFlowerDataRow As DataRow = productionPlanningOrderLinesFlowers.NewRow()
                    If Not product.IsCombo Then

                        If component.Recipe.DefaultPackUnit = 1 Then
                            'Quantity = (Pack quantity (10) / Pack Value inside FlowerComponent (10))
                            productionPlanningOrderLinesFlowerDataRow("Bunches") = CInt(component.Recipe.Pack) / CInt(component.Recipe.Quantity)
                        Else
                            'Quantity = component amount (20 bunches example) 
                            productionPlanningOrderLinesFlowerDataRow("Bunches") = component.Quantity
                        End If

                    Else

                        ' For combos, Bunches is taken directly from the recipe component's
                        ' quantity.
                        productionPlanningOrderLinesFlowerDataRow("Bunches") = component.Quantity

                    End If

                    productionPlanningOrderLinesFlowerDataRow("SequenceNumber") = index
                    productionPlanningOrderLinesFlowerDataRow("ProductionPlanningOrderLineId") = productionPlanningOrderLineId
                    ' An Id of -1 leaves the OrderLineProductionPlanningFlowerId column unset for
                    ' that row, and any other Id is copied in.
                    If Not flowerComponent.Id = -1 Then
                        productionPlanningOrderLinesFlowerDataRow("OrderLineProductionPlanningFlowerId") = flowerComponent.Id
                    End If
                    productionPlanningOrderLinesFlowerDataRow("FlowerTypeId") = flowerComponent.Flower.Type.Id
                    productionPlanningOrderLinesFlowerDataRow("FlowerGradeId") = flowerComponent.Flower.Grade.Id
                    productionPlanningOrderLinesFlowerDataRow("FlowerColorId") = flowerComponent.Flower.Color.Id
                    productionPlanningOrderLinesFlowerDataRow("FlowerVarietyId") = flowerComponent.Flower.Variety.Id
                    productionPlanningOrderLinesFlowerDataRow("Stems") = flowerComponent.Quantity
                    productionPlanningOrderLinesFlowerDataRow("CreatedBy") = response.CreatedBy
                    productionPlanningOrderLinesFlowers.Rows.Add(productionPlanningOrderLinesFlowerDataRow)
                    productionPlanningOrderLinesFlowers.AcceptChanges()
                Next
                index += 1
            Next

            ' The same transactional command and data adapter are handed on, so the flower save
            ' runs inside this transaction.
            dtOrderLinesProductionPlanningFlowers = SaveOrderLineProductionPlanningFlowers(productionPlanningOrderLinesFlowers, productionPlanningOrderLineId, command, dataAdapter)

            Dim transactionId As Integer = -1
            command.CommandText = ""
            command.CommandType = CommandType.Text
            ' Manufacture components are found only by joining to their manufacture rows for this
            ' order line. They must be deleted first, because once the parent rows are gone the
            ' join would match nothing.
            command.CommandText = " DELETE PMGC
			                        FROM tblProductionPlanningOrderLinesManufactureComponents AS PMGC INNER JOIN 
			                        tblProductionPlanningOrderLinesManufacture AS PMG
			                        ON PMGC.ProductionPlanningOrderLineManufactureId =
			                        PMG.ProductionPlanningOrderLineManufactureId
			                        WHERE PMG.ProductionPlanningOrderLineId = " + FormatSQLString(productionPlanningOrderLineId)
            command.ExecuteNonQuery()

            command.CommandText = "DELETE FROM tblProductionPlanningOrderLinesManufacture WHERE ProductionPlanningOrderLineId = " + FormatSQLString(productionPlanningOrderLineId)
            command.ExecuteNonQuery()
            ' The commit happens only after the product save, the flower save and both deletes
            ' have succeeded.
            command.Transaction.Commit()

        Catch ex As Exception
            ' If Open or BeginTransaction threw, no transaction is attached to the command, so the
            ' exception is only rethrown.
            If command.Transaction IsNot Nothing Then
                command.Transaction.Rollback()
            End If
            Throw ex
        Finally
            ' hasTransaction becomes True only after the command holds both the open connection
            ' and the transaction, so cleanup through command.Connection runs only in that state.
            If hasTransaction Then
                command.Connection.Close()
                If command.Transaction IsNot Nothing Then
                    command.Transaction.Dispose()
                End If
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try

        Return product
    End Function

    Public Function GetProductCategoriesByLevel(ByVal LevelId As Integer) As DataTable
        ' Returns the children of the single root category (NULL parent, at least one child) that
        ' sit at the given _Level. The subquery must yield one row; more than one such root makes
        ' SQL Server raise an error.
        Dim SQL As String = " SELECT ProductCategoryId,Code,Name,_ParentId,_Children,_Level FROM tblProductCategories where _ParentId = (SELECT ProductCategoryId FROM tblProductCategories WHERE _ParentId is null AND _Children > 0) AND _Level =  " & LevelId.ToString()
        Return GetDataTable(SQL)
    End Function

    Public Function SaveProductAndUpdateInstances(ByVal Product As Product, ByVal UserId As Integer, ByVal ProductInstances As String) As Product

        ' The active model is read on its own connection, before this method's transaction begins.
        Dim productModel As ActiveProductModel = GetActiveProductModel()
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand()
        Dim Transaction As SqlClient.SqlTransaction = Nothing
        Dim ProductsInstances As New DataTable()

        Dim delimiter As Char
        Dim substrings() As String

        Dim ComboRecipes As New DataTable("ComboRecipes")
        Dim myDataAdapter As New SqlClient.SqlDataAdapter()
        Dim ComboRecipesDataRow As DataRow

        ComboRecipes = GetComboRecipeDataTableStructure()

        Try

            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.Transaction = Transaction
            ' The product is saved inside the transaction first, so Product.Id is read only after
            ' SaveProductNewModel has run on it.
            SaveProductNewModel(Product, Command)

            delimiter = ","c
            ' Each non-empty comma-separated entry becomes one ComboId row, with no trimming. For
            ' example, "5,,8," produces two rows, 5 and 8.
            substrings = ProductInstances.Split(delimiter)

            For Each substring As String In substrings
                If substring = "" Then
                    Continue For
                End If

                ComboRecipesDataRow = ComboRecipes.NewRow()
                ComboRecipesDataRow("ComboId") = substring
                ComboRecipes.Rows.Add(ComboRecipesDataRow)
                ComboRecipes.AcceptChanges()
            Next

            ' With no instance ids, the procedure is skipped, but the product save is still
            ' committed.
            If ComboRecipes.Rows.Count > 0 Then
                Command.CommandType = CommandType.StoredProcedure
                Command.CommandText = "UpdateProductInstances"
                Command.Parameters.AddWithValue("@UserId", UserId)
                Command.Parameters.AddWithValue("@TemplateProductId", Product.Id)
                Command.Parameters.AddWithValue("@OverrideProductInstances", True)
                ' ComboRecipes goes to the procedure as a table-valued parameter, so its layout
                ' comes from GetComboRecipeDataTableStructure and must match the procedure's table
                ' type.
                Command.Parameters.AddWithValue("@Products", ComboRecipes)
                Command.Parameters.AddWithValue("@IsUpdated", False)
                myDataAdapter.SelectCommand = Command
                Command.ExecuteNonQuery()
            End If

            Command.Parameters.Clear()
            Command.CommandText = ""
            Transaction.Commit()

        Catch ex As Exception
            ' Rolling back undoes the product save as well as any instance update, because both
            ' ran on this transaction.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Product
    End Function

#End Region

End Class
