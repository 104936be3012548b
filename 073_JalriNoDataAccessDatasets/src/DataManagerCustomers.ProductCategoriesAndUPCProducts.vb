' Reads and writes customer-group product categories, their items, the UPC products under those
' items, and customer-group calendar weeks in a SQL Server database, using the connection string
' inherited from DataManagerCommon. Most reads either build a SQL string and hand it to the
' inherited GetDataTable, or run a stored procedure through a SqlDataAdapter into a new DataTable.
' Both UPC product save paths first call ValidateIntegrationCodeIsAssigned and then
' ValidateUPCIsNotAssigned, each of which opens its own connection, and only then write the row.
' Each method opens and closes its own connection, so no connection or transaction is shared
' between calls.
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.BusinessEntities
Imports JalriNo.Inventory.Library
Imports System.Data.SqlClient
Imports System.Exception
Imports System.Text
Imports JalriNo.DataAccess.Datasets.DataSetCustomers
Imports JalriNo.Products.DataAccess

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

#Region "Customer Products & Categories parts"


    ''' <summary>
    ''' Removes one UPC product row by its key; an id with no matching row deletes nothing and
    ''' raises no error.
    ''' </summary>
    Public Sub DeleteCustomerGroupUPCProduct(ByVal CustomerGroupUPCProductId As Integer)

        Dim sqlConn As New SqlConnection(Me.dbConnectionString)
        Dim sqlCmmd As New SqlCommand
        ' The connection is opened before the Try, so an open failure propagates without reaching
        ' the Finally block.
        sqlConn.Open()
        sqlCmmd.Connection = sqlConn
        Try
            ' The id is an Integer turned into text, so only a number can appear in this SQL
            ' string.
            sqlCmmd.CommandText = "DELETE FROM tblCustomerGroupUPCProducts " _
                & "WHERE CustomerGroupUPcProductId = " & CustomerGroupUPCProductId.ToString
            sqlCmmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlConn.Close()
            sqlCmmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Same checks and same box-code handling as SaveCustomerGroupUPCProduct, but the write is done
    ''' by the AFS SaveCustomerGroupUPCProduct stored procedure, and whatever rows it selects are
    ''' returned instead of an id.
    ''' </summary>
    Public Function SaveAndReturnCustomerGroupUPCProduct(ByVal CustomerGroupId As Integer, ByVal CustomerGroupProductCategoryItemId As Integer, _
                                  ByVal CustomerGroupUPCProductId As Integer, _
                                  ByVal UPC As String, ByVal Name As String, _
                                  ByVal Price As Single, ByVal ComboIds As String, ByVal DepotBoxCodeAndPack As KeyValuePair(Of String, Integer)?, ByVal RegularBoxCodeAndPack As KeyValuePair(Of String, Integer)?) As DataTable
        ' The duplicate-code check runs before the UPC check, so when both would fail the caller
        ' sees only the code message.
        If ValidateIntegrationCodeIsAssigned(CustomerGroupId, CustomerGroupUPCProductId, ComboIds) = False Then
            Throw New Exception("Error: Code Is already assigned.")
        End If
        If ValidateUPCIsNotAssigned(UPC, CustomerGroupUPCProductId) = False Then
            Throw New Exception("Error: UPC-" & UPC & " is already assigned for another Customer Group.")
        End If

        Using sqlConn As New SqlConnection(Me.dbConnectionString)
            Using sqlDAdp As New SqlDataAdapter
                Using sqlCmmd As New SqlCommand("[AFS].[SaveCustomerGroupUPCProduct]", sqlConn)
                    Using dt As New DataTable()
                        sqlCmmd.CommandType = CommandType.StoredProcedure
                        sqlCmmd.Parameters.AddWithValue("@CustomerGroupUPCProductId", CustomerGroupUPCProductId)
                        sqlCmmd.Parameters.AddWithValue("@CustomerGroupProductCategoryItemId", CustomerGroupProductCategoryItemId)
                        sqlCmmd.Parameters.AddWithValue("@UPC", UPC)
                        sqlCmmd.Parameters.AddWithValue("@Name", Name)
                        ' A Price of -1 means no price and is stored as NULL.
                        sqlCmmd.Parameters.AddWithValue("@Price", IIf(Price <> -1, Price, DBNull.Value))
                        sqlCmmd.Parameters.AddWithValue("@CustomerGroupId", CustomerGroupId)
                        sqlCmmd.Parameters.AddWithValue("@ComboId", IIf(ComboIds <> -1, ComboIds, DBNull.Value))
                        ' A depot box code and pack are sent only together: a missing pair or an
                        ' empty or Nothing code sends NULL for both, and the pack is dropped even
                        ' if it is set.
                        If DepotBoxCodeAndPack.HasValue AndAlso Not String.IsNullOrEmpty(DepotBoxCodeAndPack.Value.Key) Then
                            ' The code is trimmed, so " DB12 " is stored as "DB12".
                            sqlCmmd.Parameters.AddWithValue("@DepotBoxCode", DepotBoxCodeAndPack.Value.Key.Trim())
                            sqlCmmd.Parameters.AddWithValue("@DepotPack", DepotBoxCodeAndPack.Value.Value)
                        Else
                            sqlCmmd.Parameters.AddWithValue("@DepotBoxCode", DBNull.Value)
                            sqlCmmd.Parameters.AddWithValue("@DepotPack", DBNull.Value)
                        End If
                        If RegularBoxCodeAndPack.HasValue AndAlso Not String.IsNullOrEmpty(RegularBoxCodeAndPack.Value.Key) Then
                            sqlCmmd.Parameters.AddWithValue("@RegularBoxCode", RegularBoxCodeAndPack.Value.Key.Trim())
                            sqlCmmd.Parameters.AddWithValue("@RegularPack", RegularBoxCodeAndPack.Value.Value)
                        Else
                            sqlCmmd.Parameters.AddWithValue("@RegularBoxCode", DBNull.Value)
                            sqlCmmd.Parameters.AddWithValue("@RegularPack", DBNull.Value)
                        End If

                        ' The connection is opened here so the Fill runs on it, and the Using
                        ' block closes it afterwards.
                        If sqlCmmd.Connection.State = ConnectionState.Closed Then sqlCmmd.Connection.Open()
                        sqlDAdp.SelectCommand = sqlCmmd
                        sqlDAdp.Fill(dt)
                        Return dt

                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Passes Nothing for both box pairs, so through this overload the four box columns are always
    ''' written as NULL, which on an update clears any values saved earlier.
    ''' </summary>
    Public Function SaveCustomerGroupUPCProduct(ByVal CustomerGroupId As Integer, ByVal CustomerGroupProductCategoryItemId As Integer, _
                                  ByVal CustomerGroupUPCProductId As Integer, _
                                  ByVal UPC As String, ByVal Name As String, _
                                  ByVal Price As Single, ByVal ComboIds As String) As Integer
        Return SaveCustomerGroupUPCProduct(CustomerGroupId, CustomerGroupProductCategoryItemId, CustomerGroupUPCProductId, UPC, Name, Price, ComboIds, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Inserts when CustomerGroupUPCProductId is -1 and updates that row otherwise, then returns
    ''' the id that was used, which is the newly assigned one for an insert.
    ''' </summary>
    Public Function SaveCustomerGroupUPCProduct(ByVal CustomerGroupId As Integer, ByVal CustomerGroupProductCategoryItemId As Integer, _
                                  ByVal CustomerGroupUPCProductId As Integer, _
                                  ByVal UPC As String, ByVal Name As String, _
                                  ByVal Price As Single, ByVal ComboIds As String, ByVal DepotBoxCodeAndPack As KeyValuePair(Of String, Integer)?, ByVal RegularBoxCodeAndPack As KeyValuePair(Of String, Integer)?) As Integer

        Dim sqlConn As New SqlConnection(Me.dbConnectionString)
        Dim sqlCmmd As New SqlCommand
        sqlConn.Open()
        sqlCmmd.Connection = sqlConn
        ' The transaction covers only the id lookup and the write; the two validation calls run on
        ' their own connections outside it.
        Dim sqlTrans As SqlTransaction = sqlConn.BeginTransaction
        sqlCmmd.Transaction = sqlTrans
        Try
            ' True here means no other UPC product in the group uses this combo, so saving may go
            ' on; False ends in the "Code Is already assigned" exception below.
            If ValidateIntegrationCodeIsAssigned(CustomerGroupId, CustomerGroupUPCProductId, ComboIds) = True Then
                If ValidateUPCIsNotAssigned(UPC, CustomerGroupUPCProductId) = False Then
                    Throw New Exception("Error: UPC-" & UPC & " is already assigned for another Customer Group.")
                End If
                If CustomerGroupUPCProductId = -1 Then
                    ' The next id is fetched with the transactional command, so the lookup and the
                    ' insert share one transaction.
                    CustomerGroupUPCProductId = GetNextID("tblCustomerGroupUPCProducts", "CustomerGroupUPCProductId", sqlCmmd)
                    sqlCmmd.CommandText = "INSERT INTO tblCustomerGroupUPCProducts " _
                        & "(CustomerGroupUPCProductId, CustomerGroupProductCategoryItemId,UPC, Name, " _
                        & "Price, CustomerGroupId, ComboId, DepotBoxCode, DepotPack, RegularBoxCode, RegularPack)" _
                        & "VALUES (@CustomerGroupUPCProductId, @CustomerGroupProductCategoryItemId, " _
                        & "@UPC, @Name, @Price, @CustomerGroupId, @ComboId,@DepotBoxCode, @DepotPack, @RegularBoxCode, @RegularPack)"
                Else
                    ' The update rewrites every column, including the four box columns, so omitted
                    ' box data becomes NULL.
                    sqlCmmd.CommandText = "UPDATE tblCustomerGroupUPCProducts " _
                        & "SET CustomerGroupProductCategoryItemId = @CustomerGroupProductCategoryItemId, " _
                        & "UPC = @UPC,Name = @Name, " _
                        & "Price = @Price, " _
                        & "CustomerGroupId = @CustomerGroupId, ComboId = @ComboId," _
                        & "DepotBoxCode = @DepotBoxCode, DepotPack = @DepotPack, RegularBoxCode = @RegularBoxCode, RegularPack = @RegularPack " _
                        & "WHERE CustomerGroupUPCProductId = @CustomerGroupUPCProductId"
                End If

                ' Parameters are added after the command text is chosen; both the INSERT and the
                ' UPDATE use the same set of names.
                sqlCmmd.Parameters.AddWithValue("@CustomerGroupUPCProductId", CustomerGroupUPCProductId)
                sqlCmmd.Parameters.AddWithValue("@CustomerGroupProductCategoryItemId", CustomerGroupProductCategoryItemId)
                sqlCmmd.Parameters.AddWithValue("@UPC", UPC)
                sqlCmmd.Parameters.AddWithValue("@Name", Name)
                sqlCmmd.Parameters.AddWithValue("@Price", IIf(Price <> -1, Price, DBNull.Value))
                sqlCmmd.Parameters.AddWithValue("@CustomerGroupId", CustomerGroupId)
                ' A ComboIds value of -1 is sent as NULL.
                sqlCmmd.Parameters.AddWithValue("@ComboId", IIf(ComboIds <> -1, ComboIds, DBNull.Value))
                If DepotBoxCodeAndPack.HasValue AndAlso Not String.IsNullOrEmpty(DepotBoxCodeAndPack.Value.Key) Then
                    sqlCmmd.Parameters.AddWithValue("@DepotBoxCode", DepotBoxCodeAndPack.Value.Key.Trim())
                    sqlCmmd.Parameters.AddWithValue("@DepotPack", DepotBoxCodeAndPack.Value.Value)
                Else
                    sqlCmmd.Parameters.AddWithValue("@DepotBoxCode", DBNull.Value)
                    sqlCmmd.Parameters.AddWithValue("@DepotPack", DBNull.Value)
                End If
                If RegularBoxCodeAndPack.HasValue AndAlso Not String.IsNullOrEmpty(RegularBoxCodeAndPack.Value.Key) Then
                    sqlCmmd.Parameters.AddWithValue("@RegularBoxCode", RegularBoxCodeAndPack.Value.Key.Trim())
                    sqlCmmd.Parameters.AddWithValue("@RegularPack", RegularBoxCodeAndPack.Value.Value)
                Else
                    sqlCmmd.Parameters.AddWithValue("@RegularBoxCode", DBNull.Value)
                    sqlCmmd.Parameters.AddWithValue("@RegularPack", DBNull.Value)
                End If
                sqlCmmd.ExecuteNonQuery()
                ' The commit is reached only after the validations and the write have all
                ' succeeded.
                sqlTrans.Commit()
            Else
                Throw New Exception("Error: Code Is already assigned.")
            End If
        Catch ex As Exception
            CustomerGroupUPCProductId = -1
            ' Attempt to roll back the transaction.
            sqlTrans.Rollback()
            ' Every failure, including the validation exceptions thrown inside the Try, rolls back
            ' first and then reaches the caller.
            Throw ex
        Finally
            sqlConn.Close()
            sqlCmmd.Dispose()
            sqlConn.Dispose()
        End Try

        Return CustomerGroupUPCProductId
    End Function

    ''' <summary>
    ''' Returns True when no other UPC product row in the same customer group has the given combo,
    ''' and False when one does.
    ''' </summary>
    Public Function ValidateIntegrationCodeIsAssigned(ByVal CustomerGroupId As Integer, ByVal CustomerGroupUPCProductId As Integer, ByVal ComboIds As String) As Boolean
        Dim pValue As Boolean = False
        Dim sqlConn As New SqlConnection(Me.dbConnectionString)
        Dim sqlCmmd As New SqlCommand
        sqlConn.Open()
        sqlCmmd.Connection = sqlConn
        Try
            ' Excluding the row's own id lets an existing product be saved again with its current
            ' combo; a new product passes -1, so no row is excluded.
            sqlCmmd.CommandText = "SELECT * FROM tblCustomerGroupUPCProducts WHERE CustomerGroupId = @CustomerGroupId AND ComboId = @ComboId AND CustomerGroupUPCProductId <> @CustomerGroupUPCProductId"
            sqlCmmd.Parameters.Clear()
            sqlCmmd.Parameters.AddWithValue("@CustomerGroupId", CustomerGroupId)
            sqlCmmd.Parameters.AddWithValue("@CustomerGroupUPCProductId", CustomerGroupUPCProductId)
            ' When ComboIds is -1 the comparison becomes ComboId = NULL, which under the usual
            ' ANSI NULL setting matches no row, so the check returns True.
            sqlCmmd.Parameters.AddWithValue("@ComboId", IIf(ComboIds <> -1, ComboIds, DBNull.Value))

            ' ExecuteScalar gives Nothing only when the query returns no rows, so any matching row
            ' makes the result False.
            If sqlCmmd.ExecuteScalar Is Nothing Then
                pValue = True
            Else
                pValue = False
            End If
        Catch ex As Exception
            pValue = False
            Throw ex
        Finally
            sqlConn.Close()
            sqlCmmd.Dispose()
            sqlConn.Dispose()
        End Try

        Return pValue
    End Function

    ''' <summary>
    ''' True means it is NOT assigned for other CustomerGroupUPCProducts and it's ok to save it.
    ''' </summary>
    Public Function ValidateUPCIsNotAssigned(ByVal UPC As String, ByVal CustomerGroupUPCProductId As Integer) As Boolean
        Dim sqlConn As New SqlConnection(Me.dbConnectionString)
        Dim sqlCmmd As New SqlCommand
        Try
            sqlConn.Open()
            sqlCmmd.Connection = sqlConn
            ' The stored procedure receives the UPC and the row's own id and decides on its own
            ' which rows count as conflicts.
            sqlCmmd.CommandText = "ValidateUPCIsNotAssigned"
            sqlCmmd.CommandType = CommandType.StoredProcedure
            sqlCmmd.Parameters.AddWithValue("@UPC", UPC)
            sqlCmmd.Parameters.AddWithValue("@CustomerGroupUPCProductId", CustomerGroupUPCProductId)
            ' The scalar is converted to Boolean; a Nothing result, when no row comes back,
            ' converts to False, so the caller treats it as already assigned.
            Return CType(sqlCmmd.ExecuteScalar, Boolean)
        Finally
            ' The connection is opened inside the Try, so the state check avoids closing a
            ' connection that never opened.
            If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
            sqlCmmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the AFS stored procedure for one category and returns its result set as it is.
    ''' </summary>
    Public Function GetCustomerGroupUPCProductsByProductCategoryId(ByVal CustomerGroupProductCategoryId As Integer) As DataTable
        Using sqlConn As New SqlConnection(Me.dbConnectionString)
            Using sqlDAdp As New SqlDataAdapter
                Using sqlCmmd As New SqlCommand("[AFS].[GetCustomerGroupUPCProductsByProductCategoryId]", sqlConn)
                    Using dt As New DataTable()
                        sqlCmmd.CommandType = CommandType.StoredProcedure
                        sqlCmmd.Parameters.AddWithValue("@CustomerGroupProductCategoryId", CustomerGroupProductCategoryId)
                        If sqlCmmd.Connection.State = ConnectionState.Closed Then sqlCmmd.Connection.Open()
                        sqlDAdp.SelectCommand = sqlCmmd
                        sqlDAdp.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns every category of a customer group, each joined to its product type so that the
    ''' type's Code comes back as ProductType.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategories(ByVal CustomerGroupId As Integer) As DataTable
        Dim strSQL As New StringBuilder
        strSQL.AppendLine("SELECT [tblCustomerGroupProductCategories].[CustomerGroupProductCategoryId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[CustomerGroupId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[ProductId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Code],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Name],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Price],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[NonDepotPrice],")
        strSQL.AppendLine(" [tblProductTypes].Code AS ProductType")
        strSQL.AppendLine(" FROM tblCustomerGroupProductCategories")
        ' An INNER JOIN, so a category whose ProductId has no row in tblProductTypes is left out
        ' of the result.
        strSQL.AppendLine(" INNER JOIN [dbo].[tblProductTypes] ON tblCustomerGroupProductCategories.ProductId = tblProductTypes.ProductTypeId")
        strSQL.AppendLine("  WHERE tblCustomerGroupProductCategories.CustomerGroupId = ")
        strSQL.Append(CustomerGroupId.ToString)
        Return GetDataTable(strSQL.ToString)
    End Function

    ''' <summary>
    ''' Same query as the other overload, optionally narrowed to a comma-separated list of category
    ''' ids; "-1" means all categories of the group.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategories(ByVal CustomerGroupId As Integer, ByVal CustomerGroupProductCategoryIds As String) As DataTable
        Dim strSQL As New StringBuilder
        strSQL.AppendLine("SELECT [tblCustomerGroupProductCategories].[CustomerGroupProductCategoryId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[CustomerGroupId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[ProductId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Code],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Name],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Price],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[NonDepotPrice],")
        strSQL.AppendLine(" [tblProductTypes].Code AS ProductType")
        strSQL.AppendLine(" FROM tblCustomerGroupProductCategories")
        strSQL.AppendLine(" INNER JOIN [dbo].[tblProductTypes] ON tblCustomerGroupProductCategories.ProductId = tblProductTypes.ProductTypeId")
        strSQL.AppendLine("  WHERE tblCustomerGroupProductCategories.CustomerGroupId = " & CustomerGroupId.ToString)
        If CustomerGroupProductCategoryIds <> "-1" Then
            ' Each id is parsed as an Integer and written back, so "3, 7" becomes "IN( 3,7)" and
            ' any non-numeric or empty entry throws a FormatException before the query runs.
            strSQL.Append(" AND CustomerGroupProductCategoryId IN( " & String.Join(",", CustomerGroupProductCategoryIds.Split(","c).Select(Function(id) Integer.Parse(id.Trim()).ToString())) & ")")
        End If
        Return GetDataTable(strSQL.ToString)
    End Function

    ''' <summary>
    ''' Looks up one category by its key and returns its first row, or Nothing when it is missing or
    ''' its product type does not join.
    ''' </summary>
    Public Function GetCustomerGroupProductCategory(ByVal CustomerGroupProductCategoryId As Integer) As DataRow
        Dim strSQL As New StringBuilder
        strSQL.AppendLine("SELECT [tblCustomerGroupProductCategories].[CustomerGroupProductCategoryId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[CustomerGroupId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[ProductId],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Code],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Name],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[Price],")
        strSQL.AppendLine(" [tblCustomerGroupProductCategories].[NonDepotPrice],")
        strSQL.AppendLine(" [tblProductTypes].Code AS ProductType")
        strSQL.AppendLine(" FROM tblCustomerGroupProductCategories")
        strSQL.AppendLine(" INNER JOIN [dbo].[tblProductTypes] ON tblCustomerGroupProductCategories.ProductId = tblProductTypes.ProductTypeId")
        strSQL.AppendLine("  WHERE tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = ")
        strSQL.Append(CustomerGroupProductCategoryId.ToString)

        Dim CustomerGroupProductCategoriesTable As DataTable = GetDataTable(strSQL.ToString)
        If CustomerGroupProductCategoriesTable.Rows.Count > 0 Then
            Return CustomerGroupProductCategoriesTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the dbo stored procedure for the items of one category and returns its result set.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItems(ByVal CustomerGroupProductCategoryId As Integer) As DataTable

        Using sqlConn As New SqlConnection(Me.dbConnectionString)
            Using sqlDAdp As New SqlDataAdapter
                Using sqlCmmd As New SqlCommand("[dbo].[GetCustomerGroupsProductCategoryItems]", sqlConn)
                    Using dt As New DataTable()
                        sqlCmmd.CommandType = CommandType.StoredProcedure
                        sqlCmmd.Parameters.AddWithValue("@CustomerGroupProductCategoryId", CustomerGroupProductCategoryId)
                        If sqlCmmd.Connection.State = ConnectionState.Closed Then sqlCmmd.Connection.Open()
                        sqlDAdp.SelectCommand = sqlCmmd
                        sqlDAdp.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the items of one category with an added ItemCode column, optionally limited to a
    ''' list of item ids, where "-1" means no limit.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItems(ByVal CustomerGroupProductCategoryId As Integer, ByVal CustomerGroupProductCategoryItemIds As String) As DataTable
        ' ItemCode joins the right-trimmed Code and BuyerItemCode, so "A12  " and "S3" give "A12 -
        ' S3"; the id list is parsed to integers in the same way as in
        ' GetCustomerGroupsProductCategories.
        Dim strSQL As Object = "SELECT tblCustomerGroupProductCategoryItems.*, RTRIM(Code) + ' - ' + RTRIM(BuyerItemCode) AS ItemCode " _
            & " FROM tblCustomerGroupProductCategoryItems " _
            & " WHERE CustomerGroupProductCategoryId = " & CustomerGroupProductCategoryId.ToString _
            & IIf(CustomerGroupProductCategoryItemIds <> "-1", " AND CustomerGroupProductCategoryItemId IN(" & String.Join(",", CustomerGroupProductCategoryItemIds.Split(","c).Select(Function(id) Integer.Parse(id.Trim()).ToString())) & ")", "")
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Returns every item across all categories of one customer group, along with each category's
    ''' ProductId and prices.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItemsByGroupId(ByVal CustomerGroupId As Integer) As DataTable
        ' The category prices are given the aliases CategoryPrice and CategoryNonDepotPrice so
        ' they sit beside, rather than collide with, any price columns brought in by the items'
        ' asterisk.
        Dim strSQL As String = " SELECT tblCustomerGroupProductCategories.ProductId, tblCustomerGroupProductCategories.Price AS CategoryPrice, tblCustomerGroupProductCategories.NonDepotPrice AS CategoryNonDepotPrice, tblCustomerGroupProductCategoryItems.*, " _
            & " RTRIM(tblCustomerGroupProductCategoryItems.Code) + ' - ' + RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) AS ItemCode " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE tblCustomerGroupProductCategories.CustomerGroupId = " & CustomerGroupId.ToString
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Finds an item by its BuyerItemCode, trailing spaces ignored, and returns only the first
    ''' match, or Nothing.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItemBySlot(ByVal Slot As String) As DataRow
        Dim strSQL As String = " SELECT tblCustomerGroupProductCategories.ProductId, tblCustomerGroupProductCategories.Code AS CategoryCode, tblCustomerGroupProductCategoryItems.* " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) = " & FormatSQLString(Slot)
        Dim dt As DataTable = GetDataTable(strSQL)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Accepts a comma-separated list of slots, each of which may be wrapped in single quotes, and
    ''' returns every item whose trimmed BuyerItemCode is in that list.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItemBySlots(ByVal Slot As String) As DataTable
        Dim strSQL As String = " SELECT tblCustomerGroupProductCategories.ProductId, tblCustomerGroupProductCategories.Code AS CategoryCode, tblCustomerGroupProductCategoryItems.* " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) IN ("
        Dim slotValues As New List(Of String)
        ' The text is split on commas before any quotes are removed, so a comma inside a quoted
        ' slot still splits it in two.
        For Each part As String In Slot.Split(","c)
            Dim value As String = part.Trim()
            ' A quoted entry loses its outer quotes and has doubled quotes undone, so "'B''2'"
            ' becomes B'2; an unquoted entry is only trimmed.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            slotValues.Add(value)
        Next
        Using sqlConn As New SqlConnection(Me.dbConnectionString)
            Using sqlDAdp As New SqlDataAdapter
                Using sqlCmmd As New SqlCommand()
                    sqlCmmd.Connection = sqlConn
                    Dim paramNames As New List(Of String)
                    ' One parameter per slot, @Slot0, @Slot1 and so on, so a list of three gives
                    ' "IN (@Slot0,@Slot1,@Slot2)".
                    For i As Integer = 0 To slotValues.Count - 1
                        Dim paramName As String = "@Slot" & i.ToString()
                        paramNames.Add(paramName)
                        sqlCmmd.Parameters.AddWithValue(paramName, slotValues(i))
                    Next
                    ' The IN list is closed only after the parameter names are known.
                    sqlCmmd.CommandText = strSQL & String.Join(",", paramNames) & ")"
                    Dim dt As New DataTable()
                    If sqlCmmd.Connection.State = ConnectionState.Closed Then sqlCmmd.Connection.Open()
                    sqlDAdp.SelectCommand = sqlCmmd
                    sqlDAdp.Fill(dt)
                    Return dt
                End Using
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Runs the dbo stored procedure for the UPC products of one category item and returns its
    ''' result set.
    ''' </summary>
    Public Function GetCustomerGroupUPCProductsWithOptionsBoxSizes(ByVal CustomerGroupProductCategoryItemId As Integer) As DataTable
        Using sqlConn As New SqlConnection(Me.dbConnectionString)
            Using sqlDAdp As New SqlDataAdapter
                Using sqlCmmd As New SqlCommand("[dbo].[GetCustomerGroupUPCProductsWithOptionsBoxSizes]", sqlConn)
                    Using dt As New DataTable
                        sqlCmmd.CommandType = CommandType.StoredProcedure
                        sqlCmmd.Parameters.AddWithValue("@CustomerGroupProductCategoryItemId", CustomerGroupProductCategoryItemId)
                        If sqlCmmd.Connection.State = ConnectionState.Closed Then sqlCmmd.Connection.Open()
                        sqlDAdp.SelectCommand = sqlCmmd
                        sqlDAdp.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the UPC products of one item together with the IntegrationCode of each product's
    ''' combo.
    ''' </summary>
    Public Function GetCustomerGroupUPCProducts(ByVal CustomerGroupProductCategoryItemId As Integer) As DataTable
        Dim strSQL = "SELECT	tblCustomerGroupUPCProducts.*, tblCombos.IntegrationCode "
        strSQL &= " FROM	tblCustomerGroupUPCProducts "
        ' A LEFT join keeps products without a combo; their IntegrationCode is NULL.
        strSQL &= " LEFT OUTER JOIN tblCombos ON tblCustomerGroupUPCProducts.ComboId = tblCombos.ComboId  "
        strSQL &= " WHERE tblCustomerGroupUPCProducts.CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString
        Return GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' Returns all UPC product rows of one customer group, without joins.
    ''' </summary>
    Public Function GetCustomerGroupUPCProductsByCustomerGroupId(ByVal CustomerGroupId As Integer) As DataTable
        Dim strSQL = "SELECT * FROM tblCustomerGroupUPCProducts " _
            & " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Finds the category that holds a given UPC by going from the UPC product to its item and then
    ''' to the item's category.
    ''' </summary>
    Public Function GetCustomerGroupProductCategoryByUPCNumber(ByVal CustomerGroupUPCProductUPCNumber As String) As DataRow
        ' ProductId values 0 to 4 each map to a fixed two-letter ProductType; any other value
        ' gives NULL.
        Dim strSQL As Object = "SELECT *, " _
             & " CASE ProductId WHEN 0 THEN 'BQ' WHEN 1 THEN 'BR' WHEN 2 THEN 'AR' WHEN 3 THEN 'CB' WHEN 4 THEN 'BK' END AS ProductType " _
             & " FROM tblCustomerGroupProductCategories " _
             & " WHERE tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = ( " _
             & " SELECT TOP 1 tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId FROM tblCustomerGroupUPCProducts " _
             & " INNER JOIN tblCustomerGroupProductCategoryItems ON tblCustomerGroupUPCProducts.CustomerGroupProductCategoryItemId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId WHERE " _
             & " RTRIM(tblCustomerGroupUPCProducts.UPC) = " & FormatSQLString(CustomerGroupUPCProductUPCNumber.Trim) & ") "
        ' If no UPC matches, the subquery yields NULL, no category row comes back, and the method
        ' returns Nothing.
        Dim dt As DataTable = GetDataTable(strSQL)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Looks up a category by its Code, trailing spaces ignored, and returns the first match or
    ''' Nothing, with the same ProductType mapping as the UPC lookup.
    ''' </summary>
    Public Function GetCustomerGroupProductCategoryByCode(ByVal Code As String) As DataRow
        Dim strSQL As Object = "SELECT *, " _
             & " CASE ProductId WHEN 0 THEN 'BQ' WHEN 1 THEN 'BR' WHEN 2 THEN 'AR' WHEN 3 THEN 'CB' WHEN 4 THEN 'BK' END AS ProductType " _
             & " FROM tblCustomerGroupProductCategories WHERE RTRIM(Code) = " & FormatSQLString(Code)
        Dim dt As DataTable = GetDataTable(strSQL)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Looks up an item by its own Code, trailing spaces ignored, and returns the first match with
    ''' its category's ProductId and Code, or Nothing.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItemByCode(ByVal Code As String) As DataRow
        Dim strSQL As String = " SELECT tblCustomerGroupProductCategories.ProductId, tblCustomerGroupProductCategories.Code AS CategoryCode, tblCustomerGroupProductCategoryItems.* " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE RTRIM(tblCustomerGroupProductCategoryItems.Code) = " & FormatSQLString(Code)
        Dim dt As DataTable = GetDataTable(strSQL)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same as the Code lookup but matches on BuyerItemCode; it gives the same result as
    ''' GetCustomerGroupsProductCategoryItemBySlot.
    ''' </summary>
    Public Function GetCustomerGroupsProductCategoryItemByBuyerItemCode(ByVal BuyerItemCode As String) As DataRow
        Dim strSQL As String = " SELECT tblCustomerGroupProductCategories.ProductId, tblCustomerGroupProductCategories.Code AS CategoryCode, tblCustomerGroupProductCategoryItems.* " _
            & " FROM tblCustomerGroupProductCategories INNER JOIN " _
            & " tblCustomerGroupProductCategoryItems ON " _
            & " tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId " _
            & " WHERE RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) = " & FormatSQLString(BuyerItemCode)

        Dim dt As DataTable = GetDataTable(strSQL)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Customer Groups Calendar part"

    ''' <summary>
    ''' Inserts each row of the given table into tblCustomerGroupsCalendar; the table must have
    ''' CustomerGroupId, Year, YearWeek, PeriodWeek, Period, DateFrom and DateTo columns.
    ''' </summary>
    Public Sub SaveCustomerGroupsCalendar(ByVal dtCustomerGroupsCalendar As DataTable)
        Dim sqlConn As New SqlClient.SqlConnection(Me.dbConnectionString)
        Dim sqlCmmd As New SqlCommand
        sqlConn.Open()
        ' All rows share one transaction, so a failure on any row leaves none of them saved.
        Dim sqlTrans As SqlTransaction = sqlConn.BeginTransaction
        sqlCmmd.Connection = sqlConn
        sqlCmmd.Transaction = sqlTrans
        Try
            Dim strCommandText As String
            ' Rows are inserted as they stand, with no check for weeks already stored for the
            ' group.
            For Each RCG As DataRow In dtCustomerGroupsCalendar.Rows
                strCommandText = " INSERT INTO tblCustomerGroupsCalendar (CustomerGroupId,[Year],YearWeek,PeriodWeek,Period,DateFrom,DateTo) " _
                        & " VALUES(@CustomerGroupId,@Year,@YearWeek,@PeriodWeek,@Period,@DateFrom,@DateTo)"
                sqlCmmd.CommandText = strCommandText
                ' Parameters are cleared on each pass because the same command is reused for every
                ' row.
                sqlCmmd.Parameters.Clear()
                sqlCmmd.Parameters.AddWithValue("@CustomerGroupId", RCG.Item("CustomerGroupId"))
                sqlCmmd.Parameters.AddWithValue("@Year", RCG.Item("Year"))
                sqlCmmd.Parameters.AddWithValue("@YearWeek", RCG.Item("YearWeek"))
                sqlCmmd.Parameters.AddWithValue("@PeriodWeek", RCG.Item("PeriodWeek"))
                sqlCmmd.Parameters.AddWithValue("@Period", RCG.Item("Period"))
                ' Dates are sent as date values with the time part removed, so the server's
                ' date format setting does not change how they are read.
                sqlCmmd.Parameters.AddWithValue("@DateFrom", If(TypeOf RCG.Item("DateFrom") Is Date, CType(RCG.Item("DateFrom"), Date).Date, RCG.Item("DateFrom")))
                ' Values that are not Date, such as DBNull, are passed through unchanged.
                sqlCmmd.Parameters.AddWithValue("@DateTo", If(TypeOf RCG.Item("DateTo") Is Date, CType(RCG.Item("DateTo"), Date).Date, RCG.Item("DateTo")))
                sqlCmmd.ExecuteNonQuery()
            Next

            ' An empty table runs no inserts and commits an empty transaction.
            sqlTrans.Commit()
        Catch ex As Exception
            sqlTrans.Rollback()
            Throw ex
        Finally
            sqlConn.Close()
            sqlCmmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the calendar of one group, newest year first and then in period and week order.
    ''' </summary>
    Public Function GetCustomerGroupsCalendar(ByVal CustomerGroupId As Integer) As DataTable
        Dim strSQL As String = " SELECT * FROM tblCustomerGroupsCalendar"
        ' -1 means that no group was chosen, and it is rejected instead of returning every group's
        ' calendar.
        If CustomerGroupId <> -1 Then
            strSQL &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            Throw New Exception("Error: There is not defined a customer group.")
        End If
        strSQL &= " ORDER BY [Year] DESC, Period ASC, PeriodWeek ASC "
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Same group filter as the other overload, but sorted by caller-named columns and direction.
    ''' </summary>
    Public Function GetCustomerGroupsCalendar(ByVal CustomerGroupId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strSQL As String = " SELECT * FROM tblCustomerGroupsCalendar "
        If CustomerGroupId <> -1 Then
            strSQL &= " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        Else
            Throw New Exception("Error: There is not defined a customer group.")
        End If
        ' Only a SortMode of "DESC", in any case and with spaces trimmed, sorts descending;
        ' anything else, Nothing included, gives ASC.
        Dim sortDirection As String = If(String.Equals(If(SortMode, String.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
        ' The direction is placed after the last column only, so earlier columns in a list keep
        ' SQL's default ascending order.
        strSQL &= " ORDER BY " & QuoteSortColumns(SortBy) & " " & sortDirection
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Turns a comma-separated column list into bracketed names, so "Year, [Period]" becomes
    ''' "[Year], [Period]".
    ''' </summary>
    Private Shared Function QuoteSortColumns(ByVal SortBy As String) As String
        Dim columns As New List(Of String)
        ' An empty or Nothing SortBy still gives one empty entry, which becomes "[]".
        For Each part As String In If(SortBy, String.Empty).Split(","c)
            Dim name As String = part.Trim().TrimStart("["c).TrimEnd("]"c)
            ' A closing bracket inside a name is doubled, so the name stays inside its brackets.
            columns.Add("[" & name.Replace("]", "]]") & "]")
        Next
        Return String.Join(", ", columns)
    End Function

#End Region

End Class
