' Reads and updates the product tables for several jobs: thin-product searches by integration
' code, active flags, customer item-number mappings, box codes, box packings, product saves and
' queue dispatch. GetActiveProductModel decides whether plain recipe rows from tblRecipes join the
' integration-code search, and SaveProduct uses the same setting to pick the old or new save
' routine. Most methods open their own connection from ConnString or CreateCommand and close it in
' a Finally block, while the overloads that take a SqlCommand run on the caller's command. Every
' customer item-number lookup tries the customer-specific row first, then falls back to the
' group-wide row whose CustomerId is NULL. Queue dispatch starts one foreground thread per
' product, and RequeueProducts sends the combos it finds by identifier back through
' SendProductToCylaFenIntegrationQueue, reporting one line per combo found.
Imports System.Threading
Imports JalriNo.Exceptions
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.Businessentities

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Tools

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon
#Region "ThinProductRegion"

    ''' <summary>
    ''' Works in two passes. The first query collects the ids of active rows with LifeCycle 0 whose
    ''' integration code contains the given text. The second query loads full rows for exactly those
    ''' ids, with their stem totals, and LoadThinProduct maps each one. Nothing is returned when the
    ''' first pass finds no id. An empty list is returned when ids exist but the inner joins of the
    ''' second pass drop every row.
    ''' </summary>
    Public Function GetActivatedThinProductsByIntegrationCode(ByVal IntegrationCode As String, ByVal IsActive As Boolean, _
                                             ByVal SortParemetersString As String) As List(Of ThinProduct)

        Dim ThinProducts As New List(Of ThinProduct)
        Dim SqlQuery As String = ""
        Dim SqlConn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing

        Dim ResultTable As DataTable
        Dim ThinProductIdentifier As String = ""
        If GetActiveProductModel() = 0 Then
            ' The recipe half is added only when the model setting is 0, and its trailing UNION
            ' joins it to the combo half. Single quotes are doubled, and the % on both sides turns
            ' the LIKE into a substring match, so "12" also matches "A120".
            SqlQuery = " SELECT RecipeId FROM tblRecipes WHERE (IntegrationCode LIKE '%" & IntegrationCode.Trim.Replace("'", "''") & "%')AND IsActive =  1  AND LifeCycle = 0 UNION "
        End If

        ' A combo only appears here when it has at least one component in tblComboRecipes that
        ' also joins to tblRecipes, because both joins are inner joins.
        SqlQuery &= "SELECT tblCombos.ComboId AS RecipeId FROM tblCombos INNER JOIN " & _
                     " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN " & _
                     " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId  WHERE (tblCombos.IntegrationCode LIKE '%" & IntegrationCode.Trim.Replace("'", "''") & "%') AND tblCombos.IsActive = 1 AND tblCombos.LifeCycle = 0 "

        ' GetDataTable from the base class runs the query on its own connection, so this first
        ' pass needs no open SqlConn.
        ResultTable = GetDataTable(SqlQuery)
        If ResultTable IsNot Nothing AndAlso ResultTable.Rows.Count > 0 Then
            For Each Row As DataRow In ResultTable.Rows
                ' Builds a comma list of ids. Rows with ids 12 and 40 give "12,40,".
                ThinProductIdentifier &= Row("RecipeId").ToString.Trim & ","
            Next
            ' Drops the trailing comma, so "12,40," becomes "12,40". This is only reached when at
            ' least one row exists, so Length - 1 is never negative.
            ThinProductIdentifier = Left(ThinProductIdentifier, ThinProductIdentifier.Length - 1)

            If GetActiveProductModel() = 0 Then
                ' Stems sums every tblFlowerRecipes row of the recipe's flower recipe. IsCombo 0
                ' marks recipe rows for LoadThinProduct. The GROUP BY has to name every
                ' non-aggregated column for the SUM to be accepted.
                SqlQuery = " SELECT tblRecipes.ProductId, tblRecipes.Name, tblRecipes.IntegrationCode, tblRecipes.Pack, tblRecipes.RecipeId, SUM(tblFlowerRecipes.Stems) AS Stems, 0 AS IsCombo,"
                SqlQuery &= " tblRecipes.BoxCode, tblRecipes.SeasonId, tblRecipes.CollectionId, tblRecipes.Specifications, "
                SqlQuery &= " tblRecipes.OwnerCompanyId, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, "
                SqlQuery &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "
                SqlQuery &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                SqlQuery &= " WHERE tblRecipes.RecipeId IN (" & ThinProductIdentifier.Trim & ") "
                SqlQuery &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblRecipes.Pack, tblRecipes.RecipeId "
                SqlQuery &= " , tblRecipes.SeasonId,tblRecipes.CollectionId, tblRecipes.Specifications, "
                SqlQuery &= " tblRecipes.OwnerCompanyId, tblRecipes.BoxCode, tblRecipes.ForeignId, tblRecipes.DateModified, tblRecipes.ModifiedBy, tblRecipes.PackUnit, tblRecipes.LastDateBought, tblRecipes.LastDateSold, tblRecipes.IntegrationCode, "
                SqlQuery &= " tblRecipes.ParentRecipeId, tblRecipes.ParentIsCombo, tblRecipes.LifeCycle, tblRecipes.IsActive "
                SqlQuery &= " UNION "

            End If

            ' Pack comes from a correlated subquery, so the fan-out of the joins does not multiply
            ' it. Stems weights each component by its quantity. Take 2 of a recipe with 10 stems
            ' and 1 of a recipe with 5 stems: Pack is 3 and Stems is 2*10 + 1*5 = 25.
            SqlQuery &= " SELECT tblCombos.ProductId, tblCombos.Name, tblCombos.IntegrationCode, (SELECT SUM (Quantity) FROM tblComboRecipes WHERE ComboId = tblCombos.ComboId) AS Pack , tblCombos.ComboId AS RecipeId,"
            SqlQuery &= " SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems, 1 AS IsCombo, "
            SqlQuery &= " tblCombos.BoxCode, tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
            SqlQuery &= " tblCombos.OwnerCompanyId, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold,  "
            SqlQuery &= " tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.LifeCycle, tblCombos.IsActive "
            SqlQuery &= " FROM tblCombos INNER JOIN "
            SqlQuery &= " tblComboRecipes ON tblCombos.ComboId = tblComboRecipes.ComboId INNER JOIN "
            SqlQuery &= " tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
            SqlQuery &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
            ' The same id list filters both halves, so the recipe half and the combo half each
            ' keep only the ids that exist in their own table.
            SqlQuery &= " WHERE tblCombos.ComboId IN (" & ThinProductIdentifier.Trim & ")"
            SqlQuery &= " GROUP BY tblCombos.ComboId, tblCombos.Name, tblCombos.ProductId "
            SqlQuery &= " ,tblCombos.SeasonId, tblCombos.CollectionId, tblCombos.Specifications, "
            SqlQuery &= " tblCombos.OwnerCompanyId, tblCombos.BoxCode, tblCombos.ForeignId, tblCombos.DateModified, tblCombos.ModifiedBy, tblCombos.PackUnit, tblCombos.LastDateBought, tblCombos.LastDateSold, tblCombos.IntegrationCode, "
            SqlQuery &= " tblCombos.LifeCycle, tblCombos.ParentRecipeId, tblCombos.ParentIsCombo, tblCombos.IsActive "

            ' In VB, Nothing compares equal to "", so a null sort string also gives the default
            ' Name ascending. Any other value must pass IsOrderByList before it is appended
            ' verbatim after ORDER BY.
            If SortParemetersString = "" Then
                SqlQuery &= " ORDER BY Name ASC"
            Else
                If Not IsOrderByList(SortParemetersString) Then
                    Throw New ArgumentException("Invalid sort parameters.", "SortParemetersString")
                End If
                SqlQuery &= " ORDER BY " & SortParemetersString
            End If

            ' The connection is opened only in this branch, because the Nothing branch below never
            ' touches SqlConn.
            SqlConn.Open()
            Command.Connection = SqlConn
            Command.CommandText = SqlQuery

            Try
                DataReader = Command.ExecuteReader

                While DataReader.Read
                    ' LoadThinProduct reads columns by the aliases above, such as Stems, IsCombo
                    ' and RecipeId, so renaming an alias here means changing it there too.
                    ThinProducts.Add(LoadThinProduct(DataReader))

                End While
            Catch ex As Exception
                Throw ex
            Finally
                ' The reader is closed before the connection is closed and disposed. The IsClosed
                ' check keeps the close from running twice.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                    DataReader.Close()
                End If

                SqlConn.Close()
                SqlConn.Dispose()
                Command.Dispose()
            End Try


        Else
            ' Callers have to tell this Nothing, which means no id matched, apart from an empty
            ' list.
            Return Nothing
        End If
        Return ThinProducts
    End Function

    ''' <summary>
    ''' Checks each comma-separated term on its own. A term must be either a column ordinal made of
    ''' digits, or a dotted name in which every part is a bracketed name or a plain identifier,
    ''' optionally followed by ASC or DESC in any case. "Name DESC, 2" and "[Pack Size] asc" pass.
    ''' "Name," fails because the empty last term matches nothing, and "Name)" fails because ")" is
    ''' not allowed.
    ''' </summary>
    Private Shared Function IsOrderByList(ByVal OrderBy As String) As Boolean
        Const NamePart As String = "(\[[^\[\]]+\]|[A-Za-z_][A-Za-z0-9_@#$]*)"
        Dim TermPattern As String = "^\s*(\d+|" & NamePart & "(\." & NamePart & ")*)(\s+(ASC|DESC))?\s*$"
        For Each Term As String In OrderBy.Split(","c)
            If Not Regex.IsMatch(Term, TermPattern, RegexOptions.IgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sets the IsActive flag on a single row. Only the exact, case-sensitive value "tblRecipes"
    ''' updates the recipe table keyed by RecipeId. Every other TableName updates tblCombos keyed by
    ''' ComboId.
    ''' </summary>
    Public Sub ActiveProducts(ByVal Id As Integer, ByVal IsActive As Boolean, ByVal TableName As String)

        Dim SqlConn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim sql As String = ""

        Try
            SqlConn.Open()

            Command.Connection = SqlConn

            If TableName = "tblRecipes" Then

                sql = " UPDATE tblrecipes SET "
                ' CInt(True) is -1 in VB, so Math.Abs turns True into 1, and False stays 0.
                sql &= " IsActive = " & Math.Abs(CInt(IsActive)).ToString
                sql &= " WHERE RecipeId = " & Id.ToString
            Else

                sql = " UPDATE tblCombos SET "
                sql &= " IsActive = " & Math.Abs(CInt(IsActive)).ToString
                sql &= " WHERE ComboId = " & Id.ToString

            End If

            Command.CommandText = sql
            Command.ExecuteNonQuery()


        Catch ex As Exception
            Throw ex
        Finally
            SqlConn.Close()
            SqlConn.Dispose()
            Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the recipe's FlowerRecipeId, or -1 when no tblRecipes row has this RecipeId, because
    ''' ExecuteScalar yields Nothing when there is no row.
    ''' </summary>
    Public Function GetFlowerRecipeId(ByVal RecipeId As Integer) As Integer

        Dim Identifier As Integer = -1
        Dim SqlConn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SqlString As String = "  SELECT FlowerRecipeId FROM tblRecipes "
        SqlString &= " WHERE RecipeId = " & RecipeId.ToString


        SqlConn.Open()
        Command.Connection = SqlConn
        Command.CommandText = SqlString

        Try

            Dim Result As Object = Command.ExecuteScalar

            If Result IsNot Nothing Then
                Identifier = CInt(Result)
            Else
                Identifier = -1
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SqlConn.Close()
            SqlConn.Dispose()
            Command.Dispose()
        End Try

        Return Identifier

    End Function

    ''' <summary>
    ''' The argument is used as a ComboId. The function returns the RecipeId of one component of
    ''' that combo, or -1 when the combo has no components. TOP(1) has no ORDER BY, so the query
    ''' does not fix which component is returned.
    ''' </summary>
    Public Function GetComboRecipeId(ByVal RecipeId As Integer) As Integer

        Dim Identifier As Integer = -1
        Dim SqlConn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SqlString As String = "  SELECT TOP(1) RecipeId FROM tblComboRecipes "
        SqlString &= " WHERE ComboId = " & RecipeId.ToString


        SqlConn.Open()
        Command.Connection = SqlConn
        Command.CommandText = SqlString

        Try

            Dim Result As Object = Command.ExecuteScalar

            If Result IsNot Nothing Then
                Identifier = CInt(Result)
            Else
                Identifier = -1
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SqlConn.Close()
            SqlConn.Dispose()
            Command.Dispose()
        End Try

        Return Identifier

    End Function

    ''' <summary>
    ''' Returns True when the trimmed item number is mapped for this customer. If not, it checks the
    ''' group-wide mapping, whose CustomerId is NULL. Trailing spaces are ignored on both sides
    ''' through Trim and RTRIM. A matching row whose RecipeId is NULL still counts, because
    ''' ExecuteScalar then returns DBNull rather than Nothing.
    ''' </summary>
    Public Function IsProductRegisteredOnRecipeIdentifiers(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal ItemNumber As String) As Boolean
        Dim Command As IDbCommand = MyBase.CreateCommand()

        Dim Result As Boolean = False
        Dim Script As String

        ' CreateCommand may hand back a connection that is already open, so Open is called only
        ' when it is needed. CloseCommand in the Finally block releases it either way.
        If Command.Connection.State <> ConnectionState.Open Then
            Command.Connection.Open()
        End If

        Try
            Script = "SELECT RecipeId FROM tblCustomerRecipeIdentifiers WHERE RTRIM(ItemNumber) = " & DBManagerCommon.FormatSQLString(ItemNumber.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId = " & CustomerId.ToString

            Command.CommandText = Script
            Dim vob As Object = Command.ExecuteScalar()

            If vob Is Nothing Then
                Script = "SELECT RecipeId FROM tblCustomerRecipeIdentifiers WHERE RTRIM(ItemNumber) = " & DBManagerCommon.FormatSQLString(ItemNumber.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"
                Command.CommandText = Script
                Dim Obj As Object = Command.ExecuteScalar()
                If Obj Is Nothing Then
                    Result = False
                Else
                    Result = True

                End If
            Else
                Result = True
            End If

        Catch ex As Exception
            Throw ex

        Finally
            CloseCommand(Command)
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Same two-step lookup as IsProductRegisteredOnRecipeIdentifiers, but it returns the product
    ''' code that dbo.GetProductFormat builds from the RecipeId. It returns Nothing when neither the
    ''' customer row nor the group-wide row exists.
    ''' </summary>
    Public Function GetJalriNoProductCodeByItemNumber(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal ItemNumber As String) As String
        Dim Command As IDbCommand = MyBase.CreateCommand()
        If Command.Connection.State <> ConnectionState.Open Then
            Command.Connection.Open()
        End If

        Dim Result As String
        Try
            Dim Script As String
            Script = "SELECT TOP 1 dbo.GetProductFormat(RecipeId, 5) AS RecipeId FROM tblCustomerRecipeIdentifiers WHERE RTRIM(ItemNumber) = " & DBManagerCommon.FormatSQLString(ItemNumber.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId = " & CustomerId.ToString
            Command.CommandText = Script

            ' CStr(Nothing) is Nothing in VB, so an empty result reaches the fallback test below
            ' instead of turning into "".
            Result = CStr(Command.ExecuteScalar())


            If Result Is Nothing Then
                Script = "SELECT  TOP 1 dbo.GetProductFormat(RecipeId, 5) AS RecipeId FROM tblCustomerRecipeIdentifiers WHERE RTRIM(ItemNumber) = " & DBManagerCommon.FormatSQLString(ItemNumber.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"
                Command.CommandText = Script

                Result = CStr(Command.ExecuteScalar())
            End If

        Catch ex As Exception
            Throw ex
        Finally
            CloseCommand(Command)
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Resolves the item number to a RecipeId with the customer-first, group-wide-second rule, then
    ''' loads that product through GetThinProduct. It returns Nothing when no mapping exists.
    ''' </summary>
    Public Function GetThinProductByItemNumber(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal ItemNumber As String) As ThinProduct
        Dim Command As IDbCommand = MyBase.CreateCommand()

        Dim Result As Nullable(Of Integer)
        If Command.Connection.State <> ConnectionState.Open Then
            Command.Connection.Open()
        End If

        Try
            Dim Script As String
            Script = "SELECT TOP 1 RecipeId FROM tblCustomerRecipeIdentifiers WHERE RTRIM(ItemNumber) = " & DBManagerCommon.FormatSQLString(ItemNumber.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId = " & CustomerId.ToString

            Command.CommandText = Script

            ' DirectCast unboxes the Integer scalar into a Nullable. When there is no row, Nothing
            ' becomes a Nullable without a value, which triggers the fallback.
            Result = DirectCast(Command.ExecuteScalar(), Nullable(Of Integer))

            If Not Result.HasValue Then
                Script = "SELECT  TOP 1 RecipeId FROM tblCustomerRecipeIdentifiers WHERE RTRIM(ItemNumber) = " & DBManagerCommon.FormatSQLString(ItemNumber.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"
                Command.CommandText = Script

                Result = DirectCast(Command.ExecuteScalar(), Nullable(Of Integer))
            End If

        Catch ex As Exception
            Throw ex
        Finally
            CloseCommand(Command)
        End Try

        ' The product is loaded only after CloseCommand has released this command's connection.
        ' MyClass calls this class's own GetThinProduct even if a subclass overrides it.
        If Result.HasValue Then
            Return MyClass.GetThinProduct(Result.Value)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Reverse mapping from a RecipeId to the customer's item number. It uses the same
    ''' customer-first, group-wide-second order, and the RecipeId is passed as text and compared
    ''' against RTRIM of the column.
    ''' </summary>
    Public Function GetItemNumberByProduct(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal RecipeId As String) As String
        Dim Command As IDbCommand = MyBase.CreateCommand()
        If Command.Connection.State <> ConnectionState.Open Then
            Command.Connection.Open()
        End If

        Dim Result As Object
        Try
            Dim Script As String
            Script = "SELECT TOP 1 ItemNumber FROM tblCustomerRecipeIdentifiers WHERE RTRIM(RecipeId) = " & DBManagerCommon.FormatSQLString(RecipeId.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId = " & CustomerId.ToString
            Command.CommandText = Script

            Result = Command.ExecuteScalar()


            If Result Is Nothing Then
                Script = "SELECT  TOP 1 ItemNumber FROM tblCustomerRecipeIdentifiers WHERE RTRIM(RecipeId) = " & DBManagerCommon.FormatSQLString(RecipeId.Trim) & " AND CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"
                Command.CommandText = Script

                Result = Command.ExecuteScalar()
            End If

        Catch ex As Exception
            Throw ex
        Finally
            CloseCommand(Command)
        End Try

        ' A missing row and an empty or NULL ItemNumber both give Nothing, because DBNull.ToString
        ' is "".
        If Result IsNot Nothing AndAlso Result.ToString <> "" Then
            Return CStr(Result)
        Else
            Return Nothing
        End If
    End Function

    'Get the box size code for selected box code
    Public Function GetBoxSizeCode(ByVal BoxCode As String, ByVal Command As SqlCommand) As String
        ' Runs on the caller's command, so the lookup can share that command's connection. It
        ' returns "" when the box code is unknown.
        Dim DataTable As DataTable
        Dim SqlString As String = "SELECT BoxSizeCode FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
        DataTable = GetDataTable(SqlString, Command)
        Dim BoxSizeCode As String

        If DataTable.Rows.Count > 0 Then
            BoxSizeCode = DataTable.Rows(0).Item("BoxSizeCode").ToString
        Else
            BoxSizeCode = ""
        End If
        Return BoxSizeCode
    End Function

    'Get the box size code for selected box code
    Public Function GetBoxSizeCode(ByVal BoxCode As String) As String
        ' Same lookup as the overload above, but GetDataTable opens its own connection. It returns
        ' "" when no tblBoxes row matches.
        Dim DataTable As DataTable
        Dim SqlString As String = "SELECT BoxSizeCode FROM tblBoxes WHERE BoxCode = '" & Replace(BoxCode, "'", "''") & "'"
        DataTable = GetDataTable(SqlString)
        Dim BoxSizeCode As String

        If DataTable.Rows.Count > 0 Then
            BoxSizeCode = DataTable.Rows(0).Item("BoxSizeCode").ToString
        Else
            BoxSizeCode = ""
        End If
        Return BoxSizeCode
    End Function

    ''' <summary>
    ''' Reuses the caller's command and overwrites its CommandText, so the caller must set its own
    ''' text again before running anything else on it. Any failure of the count query is treated as
    ''' 0 and gives False.
    ''' </summary>
    Public Function IsBoxCodeDefined(ByVal BoxCode As String, ByVal Command As SqlCommand) As Boolean
        Dim Response As Boolean = False
        Dim Number As Integer = 0


        Command.CommandText = "SELECT Count (*) FROM tblBoxes WHERE BoxCode = " & DBManagerCommon.FormatSQLString(BoxCode)

        Try
            Number = CInt(Command.ExecuteScalar())
        Catch ex As Exception
            Number = 0
        End Try

        If Number = 0 Then
            Response = False
        Else
            Response = True
        End If

        Return Response
    End Function

    ''' <summary>
    ''' Fills the search parameters and returns the box packings only when the recipe's flower
    ''' recipe has exactly one row. Rows are grouped by type, grade and variety. A flower recipe
    ''' with two rows of the same variety forms one group with a count of 2 and gives Nothing, and
    ''' two different varieties form two groups and also give Nothing.
    ''' </summary>
    Public Function GetBoxProductPackinByRecipeId(ByVal RecipeId As Integer, ByVal SearchBoxProductPackingsParam As SearchBoxProductPackingsParam) As List(Of BoxProductPacking)
        Dim SqlQuery As String = ""
        Dim ResultTable As DataTable
        Dim BoxProductPackings As New List(Of BoxProductPacking)

        SqlQuery = " SELECT  FlowerRecipeId, TypeId, GradeId, VarietyId, COUNT(FlowerRecipeId) AS CountFlowerRecipe FROM tblFlowerRecipes " & _
                    " GROUP BY FlowerRecipeId, TypeId, GradeId, VarietyId " & _
                    " HAVING FlowerRecipeId = (SELECT FlowerRecipeId FROM tblRecipes WHERE RecipeId =" & RecipeId.ToString & ")" & _
                    " ORDER BY FlowerRecipeId"

        ResultTable = GetDataTable(SqlQuery)

        If ResultTable.Rows.Count = 1 AndAlso CInt(ResultTable.Rows(0)("CountFlowerRecipe")) = 1 Then
            ' The BoxSizeCode property arrives holding a box code. It is replaced by that box's
            ' size code, or by "" when the box is unknown, so the caller's parameter object is
            ' changed in place.
            SearchBoxProductPackingsParam.BoxSizeCode = GetBoxSizeCode(SearchBoxProductPackingsParam.BoxSizeCode).ToString
            SearchBoxProductPackingsParam.FlowerTypeId = ResultTable.Rows(0).Item("TypeId")
            SearchBoxProductPackingsParam.FlowerGradeId = ResultTable.Rows(0).Item("GradeId")
            SearchBoxProductPackingsParam.FlowerVarietyId = ResultTable.Rows(0).Item("VarietyId")
            BoxProductPackings = GetBoxProductPacking(SearchBoxProductPackingsParam)
        Else
            BoxProductPackings = Nothing
        End If
        Return BoxProductPackings

    End Function

    ''' <summary>
    ''' Returns whatever product the chosen save routine returns, not necessarily the object that
    ''' was passed in.
    ''' </summary>
    Public Function SaveProduct(product As Product) As Product

        '###########################################################################################################################
        '  Metodo dinâmico para trabalhar o novo modelo de produtos ou o modelo antigo, dependendo da configuração no banco de dados
        ' Existe um método para salvar o producmodel antigo e outro para o novo, sendo decidido na decisão abaixo:
        ' Código dinâmico, trabalha usando as novas tabelas de produtos, caso a configuração esteja dizendo que foi ativado o novo modelo de produtos
        '###########################################################################################################################

        'Define qual forma de produto será utilizada: ActiveProductModel = 0 Formato Antigo, outros valores formato Novo
        Dim ModoProduto As ActiveProductModel = GetActiveProductModel()

        ' The old model uses the old recipe tables. Every other model saves through the new product
        ' tables.
        If ModoProduto = ActiveProductModel.ByRecipe Then
            product = SaveProductOldModel(product)

        Else
            product = SaveProductNewModel(product, Nothing)
        End If

        Return product

    End Function

    ''##############################################################################################
    ''Metodo usado para enviar um produto na fila para ser calculado o custo
    ''##############################################################################################
    Private Sub SendProductToCalculateCost(ByVal Product As Product)
        ' ExecuteScalar takes the Code column of the first tblCompanies row. Only the company
        ' codes "RQ" and "IB" go on to queue anything.
        Dim CompanyCode As Object = ExecuteScalar("SELECT Code FROM tblCompanies").ToString

        Dim SqlConn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        If CompanyCode.ToString.Trim = "RQ" Or CompanyCode.ToString.Trim = "IB" Then
            ' A Completed product is queued only when its IntegrationCode is longer than 4
            ' characters. A product in any other lifecycle is queued with no check on its code.
            If Product.LifeCycle = CInt(ProductLifeCycle.Completed) Then

                If Product.IntegrationCode.Length > 4 Then

                    Dim IntegrationCode As String = String.Empty
                    Dim IntegrationCodePrefix As String = String.Empty
                    Dim IntegrationCodeNumbers As String = String.Empty
                    Dim PrefixControl As String = String.Empty
                    Dim CompanycodeCurrent As String = String.Empty

                    ' Each call starts its own thread with IsBackground False, so the process will
                    ' not exit until QueueProductCatalogForCalculateCost finishes. Exceptions
                    ' raised on that thread never reach this caller.
                    Dim StartQueue As New ParameterizedThreadStart(Sub(data As Object) QueueProductCatalogForCalculateCost(CType(data, Product)))
                    Dim WorkerThread As New Thread(StartQueue)
                    WorkerThread.IsBackground = False
                    WorkerThread.Start(Product)
                End If
            Else
                'Aqui entrou quando o produto está ativo, porém o cálculo do custo é feito somente na CylaFen
                Dim StartQueue As New ParameterizedThreadStart(Sub(data As Object) QueueProductCatalogForCalculateCost(CType(data, Product)))
                Dim WorkerThread As New Thread(StartQueue)
                WorkerThread.IsBackground = False
                WorkerThread.Start(Product)
            End If
        End If
    End Sub
    ''##############################################################################################
    ''Metodo usado para enviar um produto na fila para ser enviado para a CylaFen
    ''##############################################################################################
    Public Sub SendProductToCylaFenIntegrationQueue(ByVal Product As Product)

        ' When the CylaFenContinuousIntegrationEnabled setting is false, nothing is queued and the
        ' method returns without error.
        Dim CylaFenContinuousIntegrationEnabled As Boolean = Convert.ToBoolean(ExecuteScalar("SELECT CylaFenContinuousIntegrationEnabled FROM [Settings.Sales]"))

        Dim SqlConn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        ''Integrations wil allow only products for companies that did not started the parallel period with new CylaFen Integration


        ''Se a integração contínua com a CylaFen estiver habilitada, deve enviar o sku à fila
        If CylaFenContinuousIntegrationEnabled Then
            If Product.LifeCycle = CInt(ProductLifeCycle.Completed) Then

                ' For a Completed product, queuing also needs a code longer than 4 characters that
                ' contains a "-" with at least one character after it. The first character after
                ' the "-" is the product prefix, so "AB-7123" gives "7".
                If Product.IntegrationCode.Length > 4 Then

                    SqlConn.Open()
                    Try
                    Command.Connection = SqlConn


                    Dim IntegrationCode As String = String.Empty
                    IntegrationCode = Product.IntegrationCode

                    Dim IntegrationCodePart() As String
                    Dim IntegrationCodePrefix As String = String.Empty
                    Dim IntegrationCodeNumbers As String = String.Empty
                    Dim ProductPrefix As String = String.Empty
                    Dim SqlCompanyPrefix As String = String.Empty
                    Dim CompanyCode As String = String.Empty
                    Dim CompanyPrefix As String = String.Empty

                    IntegrationCodePart = IntegrationCode.Split("-"c)
                    IntegrationCodePrefix = IntegrationCodePart(0)
                    IntegrationCodeNumbers = IntegrationCodePart(1)

                    ProductPrefix = IntegrationCodeNumbers.Substring(0, 1)

                    SqlCompanyPrefix = " SELECT Code FROM tblCompanies "
                    Command.CommandText = SqlCompanyPrefix
                    CompanyCode = Command.ExecuteScalar.ToString


                    ' A company with no prefix row makes ExecuteScalar return Nothing, so ToString
                    ' fails. That failure is raised again as a general "Prefix not defined"
                    ' exception, which RequeueProducts records as the message.
                    SqlCompanyPrefix = " SELECT ISNULL(Prefix,'') FROM tblCompaniesProductPrefix WHERE CompanyCode = " & DBManagerCommon.FormatSQLString(CompanyCode)
                    Command.CommandText = SqlCompanyPrefix
                    Try
                        CompanyPrefix = Command.ExecuteScalar.ToString.Trim
                    Catch ex As Exception
                        Throw New Exception("Error: Prefix not defined for company ")
                    End Try

                    ''Send to queue only for companies that active the new product structure
                    If CompanyPrefix = ProductPrefix Then
                        ' The product is queued only when the company prefix equals the product
                        ' prefix. With company prefix "7", "AB-7123" is queued and "AB-5123" is
                        ' skipped silently.
                        Dim StartQueue As New ParameterizedThreadStart(Sub(data As Object) QueueProduct(CType(data, Product)))
                        Dim WorkerThread As New Thread(StartQueue)
                        WorkerThread.IsBackground = False
                        WorkerThread.Start(Product)
                    End If

                    Finally
                    ' Runs even when the prefix lookup throws, so the connection opened above is
                    ' always released.
                    SqlConn.Close()
                    Command.Dispose()
                    SqlConn.Dispose()
                    End Try
                End If
            Else
                'Aqui entrou quando o produto está ativo, porém o cálculo do custo é feito somente na CylaFen
                Dim StartQueue As New ParameterizedThreadStart(Sub(data As Object) QueueProduct(CType(data, Product)))
                ' Non-Completed products are queued here without the length check or the prefix
                ' comparison.
                Dim WorkerThread As New Thread(StartQueue)
                WorkerThread.IsBackground = False
                WorkerThread.Start(Product)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Takes a comma-separated list of combo identifiers and returns one report line for each
    ''' tblCombos row found. Identifiers with no row get no line. An empty input returns Nothing.
    ''' "OK" means only that the send call did not throw, and the send can still skip queuing when
    ''' the setting is off or the prefixes differ.
    ''' </summary>
    Public Function RequeueProducts(ByVal ProductIdentifiers As String) As List(Of String)

        If ProductIdentifiers.Length = 0 Then
            Return Nothing
        End If

        Dim SqlString As String = String.Empty
        Dim ResultTable As DataTable
        Dim Identifiers As String = String.Empty
        Dim Product As Product = Nothing
        Dim RequeueReport As New List(Of String)

        SqlString = "SELECT ComboId, Identifier FROM tblCombos WHERE Identifier IN(<Identifiers>) "

        Dim Identifier() As String = ProductIdentifiers.Split(","c)
        For ItemNumber = 0 To Identifier.Length - 1
            Dim ProductIdentifier As String = Identifier(ItemNumber)
            If Not String.IsNullOrEmpty(ProductIdentifier) Then
                ' Quotes each non-empty entry and doubles any single quotes inside it. "A1,,B2"
                ' gives "'A1','B2',", and the TrimEnd below removes the last comma.
                Identifiers &= "'" & ProductIdentifier.Replace("'", "''") & "',"

            End If
        Next

        Identifiers = Identifiers.TrimEnd(","c)

        SqlString = SqlString.Replace("<Identifiers>", Identifiers)
        ResultTable = GetDataTable(SqlString)

        If ResultTable IsNot Nothing Then
            For Each Row As DataRow In ResultTable.Rows()
                ' GetProduct is called with the ComboId. A Nothing result is reported as "Product
                ' Not Found" rather than sent to the queue.
                Product = MyClass.GetProduct(CInt(Row("ComboId")))

                If Product IsNot Nothing Then
                    Try
                        ' A failure on one combo is caught and written into that combo's line, so
                        ' the loop still processes the remaining rows.
                        SendProductToCylaFenIntegrationQueue(Product)
                        RequeueReport.Add(Row("Identifier").ToString & ": OK ")
                    Catch ex As Exception
                        RequeueReport.Add(Row("Identifier").ToString & ":" & ex.Message)
                    End Try
                Else
                    RequeueReport.Add(Row("Identifier").ToString & ": Product Not Found ")
                End If
            Next
        End If

        Return RequeueReport

    End Function

#End Region

End Class
