' Writes the boxes of a sales order request line, and the hardgoods in each box, to the database;
' maps recipe rows to Recipe objects; and declares parameter classes for order searches. Saving
' runs SaveSORLineBox, then InsertSORLineBox or UpdateSORLineBox, then SaveSORLineBoxHardgood for
' each hardgood, then InsertSORLineBoxHardgood or UpdateSORLineBoxHardgood. All of these share one
' SqlCommand, and each step clears its parameters and replaces its text, so the calls must run one
' after another. An Id of -1 marks a box or hardgood that has no row yet.
' DeleteSORLineBoxHardgoods starts its own transaction on the command's connection and closes that
' connection when it ends.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities.Extensions
Imports Newtonsoft.Json
Imports LZCompressorCS
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Integration.DataAccess
Imports GalviNor.Core.Win.DataAccess

Partial Public Class DBManagerSales : Inherits DBManagerCommon


#Region "SORLineBoxes"

    ''' <summary>
    ''' A null box, or a box whose hardgood list is null or empty, is returned as given and nothing
    ''' is written, so a box row is never stored without hardgoods. Insert or update runs on the
    ''' value DeepClone returns, and that value is what comes back, so callers should read the new
    ''' Id from the result rather than from the argument.
    ''' </summary>
    Private Function SaveSORLineBox(RequestLineId As Integer, SORLineBox As SORLineBox, UserName As String, Command As SqlCommand) As SORLineBox

        If SORLineBox Is Nothing OrElse SORLineBox.SORLineBoxHardgoods Is Nothing OrElse SORLineBox.SORLineBoxHardgoods.Count = 0 Then Return SORLineBox

        Dim SORLineBoxDeepCopy As SORLineBox
        SORLineBoxDeepCopy = SORLineBox.DeepClone

        ' -1 means the box has no row yet; any other Id is treated as an existing SORLineBoxId.
        If SORLineBoxDeepCopy.Id = -1 Then
            SORLineBoxDeepCopy = InsertSORLineBox(RequestLineId, SORLineBoxDeepCopy, UserName, Command)
        Else
            SORLineBoxDeepCopy = UpdateSORLineBox(RequestLineId, SORLineBoxDeepCopy, UserName, Command)
        End If

        Return SORLineBoxDeepCopy

    End Function
    Private Function InsertSORLineBox(RequestLineId As Integer, SORLineBox As SORLineBox, UserName As String, Command As SqlCommand) As SORLineBox

        ' The command is shared across the whole save, so parameters left by the previous
        ' statement must be removed before new ones are added.
        Command.Parameters.Clear()

        ' SCOPE_IDENTITY returns the identity created by this INSERT in the same batch, and
        ' ExecuteScalar reads it as a decimal, hence the Convert.ToInt32 that follows.
        Command.CommandText = "INSERT INTO tblSORLinesBoxes " &
                "(RequestLineId, BoxCode, BoxSizeCode, CreatedBy) " &
                "VALUES " &
                "(@RequestLineId, @BoxCode, @BoxSizeCode, @CreatedBy); SELECT SCOPE_IDENTITY();"

        With Command.Parameters
            .AddWithValue("@RequestLineId", RequestLineId)
            .AddWithValue("@BoxCode", SORLineBox.BoxCode)
            ' AddWithValue with Nothing leaves the parameter without a value and the command
            ' fails, so a missing size code is sent as DBNull to store SQL NULL.
            .AddWithValue("@BoxSizeCode", If(SORLineBox.BoxSizeCode Is Nothing, DBNull.Value, SORLineBox.BoxSizeCode))
            .AddWithValue("@CreatedBy", UserName)
        End With

        Dim SORLineBoxId As Integer
        SORLineBoxId = System.Convert.ToInt32(Command.ExecuteScalar())

        ' The new Id must be set before the loop, because each hardgood insert uses it as its
        ' SORLineBoxId foreign key.
        SORLineBox.Id = SORLineBoxId

        If SORLineBox.SORLineBoxHardgoods IsNot Nothing Then

            ' Each hardgood is saved through the same Command, which overwrites the box statement,
            ' so the box row must already be written at this point.
            For Each item In SORLineBox.SORLineBoxHardgoods

                Dim tmpItem As New SORLineBoxHardgood
                tmpItem = SaveSORLineBoxHardgood(SORLineBox.Id, item, UserName, Command)
                ' SaveSORLineBoxHardgood works on a clone, so the Id it assigns is copied back
                ' onto the item held in this box's list.
                item.Id = tmpItem.Id

            Next

        End If


        Return SORLineBox

    End Function
    Private Function UpdateSORLineBox(RequestLineId As Integer, SORLineBox As SORLineBox, UserName As String, Command As SqlCommand) As SORLineBox

        Command.Parameters.Clear()

        ' The row is matched only by SORLineBoxId; if no row has that Id, ExecuteNonQuery affects
        ' zero rows without an error and the hardgoods below are still saved.
        Command.CommandText = "UPDATE tblSORLinesBoxes SET " &
                "BoxCode = @BoxCode, " &
                "BoxSizeCode = @BoxSizeCode, " &
                "DateModified = GETUTCDATE(), " &
                "ModifiedBy = @ModifiedBy WHERE " &
                "SORLineBoxId = @SORLineBoxId"

        With Command.Parameters
            .AddWithValue("@BoxCode", SORLineBox.BoxCode)
            .AddWithValue("@BoxSizeCode", If(SORLineBox.BoxSizeCode Is Nothing, DBNull.Value, SORLineBox.BoxSizeCode))
            .AddWithValue("@SORLineBoxId", SORLineBox.Id)
            .AddWithValue("@ModifiedBy", UserName)
        End With

        Command.ExecuteNonQuery()

        If SORLineBox.SORLineBoxHardgoods IsNot Nothing Then

            For Each item In SORLineBox.SORLineBoxHardgoods

                Dim tmpItem As New SORLineBoxHardgood
                tmpItem = SaveSORLineBoxHardgood(SORLineBox.Id, item, UserName, Command)
                item.Id = tmpItem.Id

            Next

        End If


        Return SORLineBox

    End Function

    ''' <summary>
    ''' Chooses insert when the hardgood's Id is -1 and update otherwise, working on a DeepClone of
    ''' the argument and returning that clone, whose Id the box methods copy back.
    ''' </summary>
    Private Function SaveSORLineBoxHardgood(SORLineBoxId As Integer, SORLineBoxHardgood As SORLineBoxHardgood, UserName As String, Command As SqlCommand)


        Dim SORLineBoxHardgoodDeepCopy = SORLineBoxHardgood.DeepClone

        If SORLineBoxHardgoodDeepCopy.Id = -1 Then
            SORLineBoxHardgoodDeepCopy = InsertSORLineBoxHardgood(SORLineBoxId, SORLineBoxHardgoodDeepCopy, UserName, Command)
        Else
            SORLineBoxHardgoodDeepCopy = UpdateSORLineBoxHardgood(SORLineBoxId, SORLineBoxHardgoodDeepCopy, UserName, Command)
        End If

        Return SORLineBoxHardgoodDeepCopy

    End Function
    Private Function InsertSORLineBoxHardgood(SORLineBoxId As Integer, SORLineBoxHardgood As SORLineBoxHardgood, UserName As String, Command As SqlCommand) As SORLineBoxHardgood

        ' With no Hardgood attached nothing is written and the object comes back with its Id
        ' unchanged, so a new item keeps Id -1.
        If SORLineBoxHardgood.Hardgood Is Nothing Then Return SORLineBoxHardgood

        ' This call receives the shared Command before the parameters are cleared below, and the
        ' INSERT reads Hardgood.Id only after it returns, so any Id it sets on the hardgood is the
        ' one stored.
        If SORLineBoxHardgood.Hardgood.Id = -1 Then
            'If we have an hardgood that we cant find, check if we have some deviation saved so we dont create it again
            SaveOrderLineBoxHardgood(SORLineBoxHardgood.Hardgood, Command)
        End If

        Command.Parameters.Clear()

        Command.CommandText = "INSERT INTO tblSORLinesBoxHardgoods " &
                "(SORLineBoxId, HardgoodId, HardgoodType, Quantity, AdditionalText, CreatedBy) " &
                "VALUES " &
                "(@SORLineBoxId, @HardgoodId, @HardgoodType, @Quantity, @AdditionalText, @CreatedBy); SELECT SCOPE_IDENTITY()"

        With Command.Parameters
            .AddWithValue("@SORLineBoxId", SORLineBoxId)
            .AddWithValue("@HardgoodId", SORLineBoxHardgood.Hardgood.Id)
            ' The hardgood type is stored by its Name string, not by a numeric key.
            .AddWithValue("@HardgoodType", SORLineBoxHardgood.Hardgood.HardgoodType.Name)
            .AddWithValue("@Quantity", SORLineBoxHardgood.Quantity)
            .AddWithValue("@AdditionalText", If(SORLineBoxHardgood.AdditionalText Is Nothing, DBNull.Value, SORLineBoxHardgood.AdditionalText))
            .AddWithValue("@CreatedBy", UserName)
        End With

        Dim SORLineBoxHardgoodId As Integer
        SORLineBoxHardgoodId = System.Convert.ToInt32(Command.ExecuteScalar())

        SORLineBoxHardgood.Id = SORLineBoxHardgoodId

        Return SORLineBoxHardgood

    End Function
    ''' <summary>
    ''' The row is matched by the hardgood's own Id; the box it belongs to is not changed by this
    ''' UPDATE.
    ''' </summary>
    Private Function UpdateSORLineBoxHardgood(SaleOrderLineBoxId As Integer, SORLineBoxHardgood As SORLineBoxHardgood, UserName As String, Command As SqlCommand) As SORLineBoxHardgood

        If SORLineBoxHardgood.Hardgood Is Nothing Then Return SORLineBoxHardgood

        If SORLineBoxHardgood.Hardgood.Id = -1 Then
            'If we have an hardgood that we cant find, check if we have some deviation saved so we dont create it again
            SaveOrderLineBoxHardgood(SORLineBoxHardgood.Hardgood, Command)
        End If

        Command.Parameters.Clear()

        Command.CommandText = "UPDATE tblSORLinesBoxHardgoods SET " &
                "HardgoodId = @HardgoodId, " &
                "    HardgoodType = @HardgoodType, " &
                "    Quantity = @Quantity, " &
                "    AdditionalText = @AdditionalText, " &
                "    DateModified = GETUTCDATE(), " &
                "    ModifiedBy = @ModifiedBy " &
                "WHERE SORLineBoxHardgoodId = @SORLineBoxHardgoodId"

        With Command.Parameters
            .AddWithValue("@HardgoodId", SORLineBoxHardgood.Hardgood.Id)
            .AddWithValue("@HardgoodType", SORLineBoxHardgood.Hardgood.HardgoodType.Name)
            .AddWithValue("@Quantity", SORLineBoxHardgood.Quantity)
            .AddWithValue("@AdditionalText", If(SORLineBoxHardgood.AdditionalText Is Nothing, DBNull.Value, SORLineBoxHardgood.AdditionalText))
            .AddWithValue("@SORLineBoxHardgoodId", SORLineBoxHardgood.Id)
            .AddWithValue("@ModifiedBy", UserName)
        End With

        Command.ExecuteNonQuery()

        Return SORLineBoxHardgood

    End Function
    Private Sub DeleteSORLineBoxHardgoods(SORLineBox As SORLineBox, Command As SqlCommand, Optional TypeDelete As Integer = 0)

        If SORLineBox.SORLineBoxHardgoods Is Nothing OrElse SORLineBox.SORLineBoxHardgoods.Count <= 0 Then Exit Sub

        Dim Hardgoods As List(Of Integer)
        ' Unsaved items contribute "-1" to the list, which matches no row and so changes nothing.
        Hardgoods = SORLineBox.SORLineBoxHardgoods.Select(Function(h) h.Id).ToList

        Dim SQLTrans As SqlTransaction
        ' BeginTransaction needs the connection to be open already, and SqlConnection allows only
        ' one open transaction, so the caller must not have one pending on this connection.
        SQLTrans = Command.Connection.BeginTransaction
        Command.Transaction = SQLTrans

        Try
            Command.Parameters.Clear()

            If TypeDelete = 1 Then
                Command.CommandText = "DELETE FROM tblSORLinesBoxHardgoods WHERE SORLineBoxId = @SORLineBoxId "
            Else
                ' STRING_SPLIT turns the comma-joined Id string into rows, so the whole keep list
                ' travels as one parameter whatever its length.
                Command.CommandText = "DELETE FROM tblSORLinesBoxHardgoods WHERE SORLineBoxId = @SORLineBoxId AND SORLineBoxHardgoodId NOT IN (SELECT value FROM STRING_SPLIT(@HardgoodIds, ','))"
            End If


            With Command.Parameters
                .AddWithValue("@SORLineBoxId", SORLineBox.Id)
                ' This parameter is also added in mode 1, where the SQL does not reference it; SQL
                ' Server ignores extra parameters.
                .AddWithValue("@HardgoodIds", String.Join(",", Hardgoods))
            End With

            Dim DeletedItemsCount As Integer
            DeletedItemsCount = Command.ExecuteNonQuery
            SQLTrans.Commit()

            ' The box row is removed only when the first delete hit at least one hardgood row; if
            ' the count is 0, the box row stays.
            If TypeDelete = 1 AndAlso DeletedItemsCount > 0 Then
                Command.Parameters.Clear()
                Command.CommandText = "DELETE FROM tblSORLinesBoxes WHERE SORLineBoxId = @SORLineBoxId"
                With Command.Parameters
                    .AddWithValue("@SORLineBoxId", SORLineBox.Id)
                End With
                Command.ExecuteNonQuery()
            End If

        Catch ex As Exception
            SQLTrans.Rollback()
            Throw
        Finally
            SQLTrans.Dispose()
            ' The connection is closed on every path, success or failure, so the caller must
            ' reopen it before using Command again.
            Command.Connection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Uses its own connection and no transaction, and deletes one hardgood row by its Id; an
    ''' unknown Id simply affects no rows.
    ''' </summary>
    Public Sub DeleteSORLineBoxHardgood(SORLineBoxHardgoodId As Integer)

        Using Conn = New SqlConnection(ConnString)
            Using Command = New SqlCommand("DELETE FROM tblSORLinesBoxHardgoods WHERE SORLineBoxHardgoodId = @SORLineBoxHardgoodId", Conn)
                Command.Parameters.AddWithValue("@SORLineBoxHardgoodId", SORLineBoxHardgoodId)

                Conn.Open()
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Builds a Recipe from one row; every column named here must exist in the row, or the DataRow
    ''' indexer throws. Flower and hardgood component lists are set to Nothing, so this method does
    ''' not load components.
    ''' </summary>
    Private Function LoadRecipe(recipe As DataRow) As Recipe

        Dim Result As New Recipe
        Result.Id = MyBase.FormatLoadEntitieInteger(recipe("RecipeId"))
        Result.Name = MyBase.FormatLoadEntitieString(recipe("Name"))
        Result.IntegrationCode = MyBase.FormatLoadEntitieString(recipe("IntegrationCode"))
        Result.Box.BoxCode = MyBase.FormatLoadEntitieString(recipe("BoxCode"))
        Result.Season.Id = MyBase.FormatLoadEntitieInteger(recipe("SeasonId"))
        Result.Collection.Id = MyBase.FormatLoadEntitieInteger(recipe("CollectionId"))
        Result.Specifications = MyBase.FormatLoadEntitieString(recipe("Specifications"))
        ' IsCombo, ProductId and LifeCycle are converted directly with no DBNull check, so these
        ' columns must be non-null or the conversion throws.
        Result.IsCombo = CBool(recipe("IsCombo"))
        Result.ProductType = GetProductType(CInt(recipe("ProductId")))
        Result.DefaultPackUnit = MyBase.FormatLoadEntitieInteger(recipe("PackUnit"))

        ' A NULL Stems value becomes -1 instead of 0, so callers can tell a missing stem count
        ' apart from zero; Pack below follows the same rule.
        If recipe("Stems") Is DBNull.Value Then
            Result.Quantity = -1
        Else
            Result.Quantity = MyBase.FormatLoadEntitieInteger(recipe("Stems"))
        End If

        If recipe("Pack") Is DBNull.Value Then
            Result.Pack = -1
        Else
            Result.Pack = MyBase.FormatLoadEntitieInteger(recipe("Pack"))
        End If

        Result.OwnerId = MyBase.FormatLoadEntitieInteger(recipe("OwnerCompanyId"))
        Result.ForeignId = MyBase.FormatLoadEntitieInteger(recipe("ForeignId"))
        Result.DateModified = MyBase.FormatLoadEntitieDate(recipe("DateModified"))
        Result.ModifiedBy = MyBase.FormatLoadEntitieString(recipe("ModifiedBy"))
        Result.FlowerRecipe.FlowerComponents = Nothing
        Result.HardgoodRecipe.HardgoodComponents = Nothing
        Result.LifeCycle = CType(recipe("LifeCycle"), ProductLifeCycle)
        Result.ParentId = CInt(Cast(recipe("ParentRecipeId"), TypeCode.Int32, False))
        Result.ParentIsCombo = CBool(Cast(recipe("ParentIsCombo"), TypeCode.Boolean, False))
        Result.UPC = CStr(Cast(recipe("UPC"), TypeCode.String, False))
        Result.UPCPrice = CType(Cast(recipe("UPCPrice"), TypeCode.Decimal, True), Decimal?)

        ' Any failure here is swallowed, so a missing DefaultManufacture column or a value that
        ' cannot be converted leaves the property at its default and the load still succeeds.
        Try
            Result.DefaultManufacture = CInt(Cast(recipe("DefaultManufacture"), TypeCode.Int32, False))
        Catch ex As Exception
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Reads the same columns with the same conversions as LoadRecipe, so a change to one mapping
    ''' needs the same change here to keep both loads alike.
    ''' </summary>
    Private Function LoadOrderRecipe(recipe As DataRow) As Recipe

        Dim Result As New Recipe
        Result.Id = MyBase.FormatLoadEntitieInteger(recipe("RecipeId"))
        Result.Name = MyBase.FormatLoadEntitieString(recipe("Name"))
        Result.IntegrationCode = MyBase.FormatLoadEntitieString(recipe("IntegrationCode"))
        Result.Box.BoxCode = MyBase.FormatLoadEntitieString(recipe("BoxCode"))
        Result.Season.Id = MyBase.FormatLoadEntitieInteger(recipe("SeasonId"))
        Result.Collection.Id = MyBase.FormatLoadEntitieInteger(recipe("CollectionId"))
        Result.Specifications = MyBase.FormatLoadEntitieString(recipe("Specifications"))
        Result.IsCombo = CBool(recipe("IsCombo"))
        Result.ProductType = GetProductType(CInt(recipe("ProductId")))
        Result.DefaultPackUnit = MyBase.FormatLoadEntitieInteger(recipe("PackUnit"))

        If recipe("Stems") Is DBNull.Value Then
            Result.Quantity = -1
        Else
            Result.Quantity = MyBase.FormatLoadEntitieInteger(recipe("Stems"))
        End If

        If recipe("Pack") Is DBNull.Value Then
            Result.Pack = -1
        Else
            Result.Pack = MyBase.FormatLoadEntitieInteger(recipe("Pack"))
        End If

        Result.OwnerId = MyBase.FormatLoadEntitieInteger(recipe("OwnerCompanyId"))
        Result.ForeignId = MyBase.FormatLoadEntitieInteger(recipe("ForeignId"))
        Result.DateModified = MyBase.FormatLoadEntitieDate(recipe("DateModified"))
        Result.ModifiedBy = MyBase.FormatLoadEntitieString(recipe("ModifiedBy"))
        Result.FlowerRecipe.FlowerComponents = Nothing
        Result.HardgoodRecipe.HardgoodComponents = Nothing
        Result.LifeCycle = CType(recipe("LifeCycle"), ProductLifeCycle)
        Result.ParentId = CInt(Cast(recipe("ParentRecipeId"), TypeCode.Int32, False))
        Result.ParentIsCombo = CBool(Cast(recipe("ParentIsCombo"), TypeCode.Boolean, False))
        Result.UPC = CStr(Cast(recipe("UPC"), TypeCode.String, False))
        Result.UPCPrice = CType(Cast(recipe("UPCPrice"), TypeCode.Decimal, True), Decimal?)

        Try
            Result.DefaultManufacture = CInt(Cast(recipe("DefaultManufacture"), TypeCode.Int32, False))
        Catch ex As Exception
        End Try

        Return Result

    End Function

    Public Class SearchSpecialOrdersParam : Inherits SearchParam
        Public DateFrom As DateTime
        Public DateTo As DateTime

        Public SearchText As String
    End Class

    ''' <summary>
    ''' Both date bounds default to today, so a search with no dates set covers only today's orders
    ''' on the column named by DateColumnName.
    ''' </summary>
    Public Class SearchStoreOrdersParam : Inherits SearchParam
        Public CustomerIds As List(Of Object)
        ''' <summary>
        ''' Holds a table-qualified column name as text; changing it changes which date column the
        ''' search filters on.
        ''' </summary>
        Public DateColumnName As String = "tblStoreOrders.EstimatedDelivery"
        Public DateFrom As DateTime = Date.Today
        Public DateTo As DateTime = Date.Today

        Public WithTemporary As Boolean = False
        Public SearchText As String = Nothing ' Used for return a specific order 
    End Class

    ''' <summary>
    ''' Unlike SearchStoreOrdersParam, customer Ids are kept as a single string here, and both date
    ''' bounds default to today.
    ''' </summary>
    Public Class SearchOrderLinesParam : Inherits SearchParam
        Public CompanyId As Integer
        Public CustomerIds As String
        Public FinalCustomerIds As String
        Public DateFrom As Date = Date.Today
        Public DateTo As Date = Date.Today
        Public PONumber As String
        Public OrderNumber As String
        Public ItemNumber As String
        Public DateFilter As String
        Public Status As String
        ''' <summary>
        ''' The nullable fields use Nothing to mean that no value was given, as distinct from False
        ''' or 0.
        ''' </summary>
        Public PendingApproval As Boolean?
        Public SalesPersonId As Integer?
        Public CustomerGroupId As Integer?
        Public ItemsPerPage As Integer?
        Public PageNumber As Integer?
        Public TotalItems As Integer?
        Public SalesProgramArg As SalesProgram

    End Class

End Class
