Imports JalriNo.Products.BusinessEntities
Imports GalviNor.Core.Win.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Linq
Imports JalriNo.Infra
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon


#Region " Classes "

    ''' <summary>
    ''' Filter values for GetProductCategoriesSearchParam. A nullable field left as Nothing, or a
    ''' string left Nothing or empty, adds no condition to the WHERE clause. The inherited SortBy
    ''' and SortMode are pasted in as ORDER BY text.
    ''' </summary>
    Class SearchProductCategoryParams
        Inherits SearchParam

        Public _Level As Integer? = Nothing
        Public _Children As Integer? = Nothing
        Public ProductCategoryId As Integer? = Nothing
        Public _ParentId As Integer? = Nothing
        Public Code As String
        Public Name As String
        Public _FullCode As String
        Public _FullName As String

    End Class

     ''' <summary>
     ''' Filter values for box product packing searches, with each criterion nullable or a plain
     ''' string.
     ''' </summary>
     Class SearchBoxProductPackingsParam
        Inherits JalriNo.Common.DataAccess.DBManagerCommon.SearchParam

        Public BoxProductPackingId As Integer?
        Public FlowerTypeId As Integer?
        Public FlowerGradeId As Integer?
        Public FlowerVarietyId As Integer?
        Public StemsPerBunch As Integer?
        Public BoxSizeCode As String

    End Class

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets IsActive on every tblCombos row with this Identifier, building both values into the
    ''' text through FormatSQLString. It returns True once the statement runs, even when no row
    ''' matched. Any exception returns False instead of propagating.
    ''' </summary>
    Public Function ChangeProductsStatus(ByVal Identifier As String, ByVal IsActive As String) As Boolean

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim query As String

        Try
            connection.Open()
            command.Connection = connection

            query = " UPDATE tblCombos SET IsActive = " + FormatSQLString(IsActive)
            query += " WHERE Identifier = " + FormatSQLString(Identifier)

            command.CommandText = query
            command.ExecuteNonQuery()

            Return True

        Catch ex As Exception

            Return False

        Finally
            ' The connection and command are created before the Try, so this cleanup runs on both
            ' the success and the failure path.
            connection.Close()
            command.Dispose()
            connection.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Returns every column the table-valued function yields for one identifier, with the
    ''' identifier formatted into the query text. Errors reach the caller.
    ''' </summary>
    Public Function GetProductTransferLastEventLog(ByVal Identifier As String) As DataTable

        Dim query As String = ""

        Try
            query = String.Format(" SELECT * FROM [dbo].[GetProductTransferLastEventLog] ({0}) ", FormatSQLString(Identifier))
            ' Assigning to the function name sets the return value.
            GetProductTransferLastEventLog = GetDataTable(query)

        Catch ex As Exception
            Throw ex

        End Try


    End Function

    ''' <summary>
    ''' Runs the stored procedure and ignores any scalar it returns. The result is True on success,
    ''' and errors are rethrown after the Finally has released the connection and command.
    ''' </summary>
    Function UpdateOpenMarketUnitsPerBox(ByVal LineId As Integer, ByVal UnitsPerBox As Integer) As Boolean
        Dim comm As New SqlCommand

        comm.Connection = New SqlConnection(ConnString)
        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "UpdateOpenMarketUnitsPerBox"

        comm.Parameters.AddWithValue("@LineId", LineId)
        comm.Parameters.AddWithValue("@UnitsPerBox", UnitsPerBox)

        Try
            comm.Connection.Open()
            comm.ExecuteScalar()
            Return True
        Catch ex As Exception
            UpdateOpenMarketUnitsPerBox = False
            Throw ex
        Finally
            CloseConnection(comm.Connection)
            CloseCommand(comm)
        End Try
    End Function

    Public Function GetProductComments(ByVal ComboId As Integer, ByVal IncludeUpcInfo As Boolean) As String
        Dim comments As String = String.Empty

        Try
            Using cnnDB As New SqlConnection(Me.ConnString)
                Using cmdDB As New SqlCommand("GetProductComments", cnnDB)
                    cmdDB.CommandType = CommandType.StoredProcedure
                    cmdDB.Parameters.Add("@ComboId", SqlDbType.Int).Value = ComboId
                    cmdDB.Parameters.Add("@SetUpcInfo", SqlDbType.Bit).Value = IncludeUpcInfo

                    cnnDB.Open()
                    ' ExecuteScalar returns Object, which is converted to String here. When the
                    ' procedure returns no row the result is Nothing, and the method returns
                    ' Nothing. A NULL value cannot convert to String, so it lands in the Catch and
                    ' becomes empty.
                    comments = cmdDB.ExecuteScalar()
                End Using
            End Using
        Catch ex As Exception
            comments = String.Empty
        End Try

        Return comments
    End Function

    ''' <summary>
    ''' Queues one product per order line of the order, so a recipe on three lines is queued three
    ''' times. Lines whose GetProduct result is Nothing are skipped. If a later line fails, the
    ''' earlier products stay queued and the exception is rethrown.
    ''' </summary>
    Public Sub SendProductsOrderToCylaFen(ByVal OrderId As Integer)
        Try
            Dim query As String = String.Format("SELECT RecipeId FROM tblOrderLines WHERE OrderId = {0} ", OrderId.ToString)
            Dim table As DataTable = Me.GetDataTable(query)

            For Each row As DataRow In table.Rows
                ' The cell is converted to text and then parsed, so a NULL RecipeId throws and
                ' stops the loop.
                Dim recipeId As Integer = Integer.Parse(row(0))

                Dim orderProduct As Product = GetProduct(recipeId, Nothing, False)

                If orderProduct IsNot Nothing Then
                    SendProductToCylaFenIntegrationQueue(orderProduct)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' RecipeIds is passed to the procedure as a single string, unchanged. Fill opens and closes
    ''' the connection itself. No rows gives an empty table.
    ''' </summary>
    Public Function GetComboRecipeBoxSizesSinceParentRecipeId(ByVal RecipeIds As String) As DataTable
        Dim results As New DataTable()

        Try
            Using cnnDB As New SqlConnection(Me.ConnString)
                Using cmdDB As New SqlCommand("[dbo].[GetComboRecipeBoxSizesSinceParentRecipeId]")
                    cmdDB.Connection = cnnDB
                    cmdDB.CommandType = CommandType.StoredProcedure
                    cmdDB.Parameters.AddWithValue("RecipeIds", RecipeIds)

                    Using adpDB As New SqlDataAdapter(cmdDB)
                        adpDB.Fill(results)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return results
    End Function

    ''' <summary>
    ''' Looks the type up as a product category by Id and copies only Id, Name and Code into a new
    ''' ProductType. If several categories come back, only the first is used. Nothing is returned
    ''' when no category matches.
    ''' </summary>
    Public Function GetProductType(ByVal ProductTypeId As Integer) As JalriNo.Products.BusinessEntities.ProductType
        Dim resultProductType As New JalriNo.Products.BusinessEntities.ProductType()
        Dim resultProductCategories As New List(Of JalriNo.Products.BusinessEntities.ProductCategory)()

        Dim searchParams As New SearchProductCategoryParams()
        searchParams.ProductCategoryId = ProductTypeId
        resultProductCategories = GetProductCategoriesSearchParam(searchParams)

        If resultProductCategories.Count > 0 Then
            resultProductType.Id = resultProductCategories(0).Id
            resultProductType.Name = resultProductCategories(0).Name
            resultProductType.Code = resultProductCategories(0).Code
        Else
            resultProductType = Nothing
        End If

        Return resultProductType
    End Function


    ''' <summary>
    ''' Starts from WHERE 1=1 so each set filter can simply append an AND. With no filters set,
    ''' every row of tblProductCategories is returned.
    ''' </summary>
    Public Function GetProductCategoriesSearchParam(ByVal SearchParams As SearchProductCategoryParams) As List(Of JalriNo.Products.BusinessEntities.ProductCategory)

        Dim list As New List(Of JalriNo.Products.BusinessEntities.ProductCategory)
        Dim query As String
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim _dataread As IDataReader = Nothing

        query = "SELECT  * FROM tblProductCategories WHERE 1=1 "

        If SearchParams.ProductCategoryId.HasValue Then
            query += " AND ProductCategoryId = " + SearchParams.ProductCategoryId.ToString()
        End If

        ' In VB a Nothing string equals "", so a null Code skips this filter before Trim is ever
        ' called.
        If SearchParams.Code <> "" Then
            ' The parameter is trimmed on both sides, but only leading spaces are removed from the
            ' column. SQL Server equality already ignores trailing spaces.
            query += " AND LTRIM(Code) = @Code"
            command.Parameters.AddWithValue("@Code", SearchParams.Code.Trim)
        End If

        If SearchParams.Name <> "" Then
            query += " AND LTRIM(Name) = @Name"
            command.Parameters.AddWithValue("@Name", SearchParams.Name.Trim)
        End If

        If SearchParams._ParentId.HasValue Then
            query += " AND _ParentId = " + SearchParams._ParentId.ToString().Trim()
        End If

        If SearchParams._Children.HasValue Then
            query += " AND _Children = " + SearchParams._Children.ToString().Trim()
        End If

        If SearchParams._Level.HasValue Then
            query += " AND LTRIM(_Level) = " + SearchParams._Level.ToString.Trim
        End If

        ' For example, SortBy "Name" with SortMode "DESC" gives "ORDER BY Name DESC". SortMode is
        ' appended directly after whatever text precedes it.
        If SearchParams.SortBy IsNot Nothing Then
            query = query + " ORDER BY " + SearchParams.SortBy
        End If

        If SearchParams.SortMode IsNot Nothing Then
            query = query + " " + SearchParams.SortMode
        End If

        connection.Open()
        command.Connection = connection
        command.CommandText = query

        Try

            ' Each row is mapped by LoadProductCategories while the reader is open. The Finally
            ' closes the reader before the connection it reads from.
            _dataread = command.ExecuteReader()

            While _dataread.Read()
                list.Add(LoadProductCategories(_dataread))
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If Not _dataread Is Nothing Then
                If Not _dataread.IsClosed Then
                    _dataread.Close()
                End If
            End If
            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Code works as a prefix: "fl" becomes LIKE UPPER('fl%'), that is 'FL%', matched against the
    ''' code with leading spaces removed.
    ''' </summary>
    Public Function GetProductCategoriesByCode(ByVal Code As String, ByVal Children As String) As List(Of JalriNo.Products.BusinessEntities.ProductCategory)

        Dim list As New List(Of JalriNo.Products.BusinessEntities.ProductCategory)
        Dim query As String
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim _dataread As IDataReader = Nothing

        query = "SELECT  * FROM tblProductCategories WHERE 1=1 "

        If Code <> "" Then
            query += " AND LTRIM(CODE) LIKE UPPER(@Code + '%') "
            command.Parameters.AddWithValue("@Code", Code)
        End If

        ' Unlike Code, an empty Children string still filters. Only Nothing skips this condition.
        If Children IsNot Nothing Then
            query += " AND LTRIM(_Children) = @Children"
            command.Parameters.AddWithValue("@Children", Children)
        End If

        connection.Open()
        command.Connection = connection
        command.CommandText = query

        Try

            _dataread = command.ExecuteReader()

            While _dataread.Read()
                list.Add(LoadProductCategories(_dataread))
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If Not _dataread Is Nothing Then
                If Not _dataread.IsClosed Then
                    _dataread.Close()
                End If
            End If
            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Self-join that returns the direct children of every category whose Code equals the argument
    ''' exactly, ordered by the child's Name. Only seven child columns are selected, and no match
    ''' gives an empty list.
    ''' </summary>
    Public Function GetProductCategoryByParentCode(ByVal Code As String) As List(Of JalriNo.Products.BusinessEntities.ProductCategory)
        Dim query As String
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim _dataread As IDataReader = Nothing
        Dim list As New List(Of JalriNo.Products.BusinessEntities.ProductCategory)

        query = "SELECT  child.ProductCategoryId, child.Name, child.Code, child.ProductCategoryTypeId, child.IsBuiltIn, child.AllowEditChildren, child._ParentId "
        query += "FROM tblProductCategories parent inner join tblProductCategories child on parent.ProductCategoryId = child._ParentId "
        query += "WHERE parent.Code = @Code ORDER BY Name "

        SqlConnection1.Open()
        cmd.Connection = SqlConnection1
        cmd.Parameters.Add(New SqlParameter("@Code", Code))
        cmd.CommandText = query
        Try

            _dataread = cmd.ExecuteReader()
            While _dataread.Read

                list.Add(LoadProductCategories(_dataread))

            End While

        Catch ex As Exception
            Throw ex
        Finally
            If Not _dataread Is Nothing Then
                If Not _dataread.IsClosed Then
                    _dataread.Close()
                End If
            End If
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            cmd.Dispose()
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Returns the Text and Value of each option attached to the combo property with this Name. No
    ''' match gives an empty table that still has both columns.
    ''' </summary>
    Public Function GetComboPropertyOptions(ByVal comboPropertyName As String) As DataTable
        Dim result As New DataTable
        Dim _Sql As String
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim da1 As New SqlDataAdapter
        _Sql = "SELECT tblComboPropertyOptions.Text, tblComboPropertyOptions.Value FROM tblComboProperties INNER JOIN tblComboPropertyOptions ON tblComboProperties.ComboPropertyId = tblComboPropertyOptions.ComboPropertyId WHERE tblComboProperties.Name = @comboPropertyName"

        Try

            SqlConnection1.Open()
            da1.SelectCommand = New SqlCommand(_Sql, SqlConnection1)
            da1.SelectCommand.Parameters.Add(New SqlParameter("@comboPropertyName", comboPropertyName))
            da1.Fill(result)
            SqlConnection1.Close()

            SqlConnection1.Dispose()
            da1.Dispose()

        Catch
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            da1.Dispose()
            Throw
        End Try

        Return result
    End Function

#End Region

End Class
