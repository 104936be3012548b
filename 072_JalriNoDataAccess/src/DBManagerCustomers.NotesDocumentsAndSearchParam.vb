' Stores and reads customer data: the date range of a customer recipe identifier, customer notes
' and documents, and lookups for stores, centers, transfer methods, customers and payment
' conditions. Each method opens its own SqlConnection from the inherited ConnString or
' connectionString, runs one or two commands, and closes it before returning, so calls share no
' state besides those strings. Queries built as plain SQL text go through MyBase.GetDataTable.
' Errors are passed back to the caller, and the recipe date save runs its overlap check before its
' write, on the same connection.
#Region "Imports"

Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.DTO
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports Newtonsoft.Json
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports GalviNor.Core.Win.DataAccess
Imports GalviNor.Core

#End Region

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region " Methods "

#Region " Select "

#Region " Get "

    ''' <summary>
    ''' Saves the one date range kept per recipe identifier, but first rejects a range that collides
    ''' with another identifier of the same customer and slot. It returns True when it returns at
    ''' all, because every failure, including a collision, raises an exception.
    ''' </summary>
    Public Function SaveCustomerRecipeIdentifierDates(CustomerRecipeIdentifierId As Integer, DateFrom As String, DateTo As String) As Boolean
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim result As Boolean = True
        Dim sqlCommand As String

        Try

            With cmd
                .Connection = conn
                .CommandType = CommandType.Text

                '---Search if there is already a recipe set up with that date range
                sqlCommand = ";WITH TempRecipeIdentifier AS( "
                sqlCommand &= "  SELECT Slot, CustomerId "
                sqlCommand &= "  FROM tblCustomerRecipeIdentifiers "
                ' The CTE picks up the Slot and CustomerId of the identifier being saved. The id
                ' is an Integer, so only digits enter the SQL text.
                sqlCommand &= String.Format(" WHERE CustomerRecipeIdentifierId = {0} ) ", CustomerRecipeIdentifierId.ToString)
                sqlCommand &= "SELECT COUNT(DISTINCT tblCustomerRecipeIdentifierDates.CustomerRecipeIdentifierId) "
                sqlCommand &= "FROM tblCustomerRecipeIdentifierDates "
                sqlCommand &= "INNER JOIN tblCustomerRecipeIdentifiers ON tblCustomerRecipeIdentifierDates.CustomerRecipeIdentifierId = tblCustomerRecipeIdentifiers.CustomerRecipeIdentifierId "
                sqlCommand &= "INNER JOIN TempRecipeIdentifier ON tblCustomerRecipeIdentifiers.CustomerId = TempRecipeIdentifier.CustomerId "
                ' ISNULL maps a NULL slot to an empty string so that two identifiers without a
                ' slot count as the same slot; a plain equality would never match NULL to NULL.
                sqlCommand &= "           AND ISNULL(tblCustomerRecipeIdentifiers.Slot, '') = ISNULL(TempRecipeIdentifier.Slot, '') "
                ' The identifier's own row is excluded, so re-saving or moving its range never
                ' collides with itself.
                sqlCommand &= String.Format("WHERE tblCustomerRecipeIdentifiers.CustomerRecipeIdentifierId <> {0} ", CustomerRecipeIdentifierId.ToString)
                ' A collision is another range whose start or end lies inside the new range. For
                ' example, an existing 1 to 10 March against a new 5 to 20 March is found because
                ' 10 March falls between the bounds.
                sqlCommand &= "AND (tblCustomerRecipeIdentifierDates.StartDate BETWEEN @DateFrom AND @DateTo "
                sqlCommand &= "OR tblCustomerRecipeIdentifierDates.EndDate BETWEEN @DateFrom AND @DateTo)"

                .Parameters.AddWithValue("@DateFrom", DateFrom)
                .Parameters.AddWithValue("@DateTo", DateTo)
                .CommandText = sqlCommand

                conn.Open()

                ' COUNT always returns exactly one row, so the scalar is never Nothing here and
                ' Integer.Parse receives a number.
                Dim recipeId As Integer = Integer.Parse(CStr(.ExecuteScalar))
                ' The second statement adds @DateFrom and @DateTo again, so the first set is
                ' cleared to avoid duplicate parameter names on the same command.
                .Parameters.Clear()

                If recipeId > 0 Then Throw New Exception("Cannot save, there is already a recipe set up with that range of data")

                '---Update or insert the record
                sqlCommand = "IF EXISTS (SELECT CustomerRecipeIdentifierId FROM tblCustomerRecipeIdentifierDates WHERE CustomerRecipeIdentifierId = @CustomerRecipeIdentifierId) "
                ' One statement either updates the existing date row or inserts the first one, so
                ' an identifier keeps a single date row.
                sqlCommand &= "UPDATE tblCustomerRecipeIdentifierDates SET StartDate = @DateFrom, EndDate = @DateTo WHERE CustomerRecipeIdentifierId = @CustomerRecipeIdentifierId "
                sqlCommand &= "ELSE "
                sqlCommand &= "INSERT INTO tblCustomerRecipeIdentifierDates (CustomerRecipeIdentifierId, StartDate, EndDate) "
                sqlCommand &= "VALUES(@CustomerRecipeIdentifierId, @DateFrom, @DateTo)"

                .Parameters.AddWithValue("@CustomerRecipeIdentifierId", CustomerRecipeIdentifierId)
                .Parameters.AddWithValue("@DateTo", DateTo)
                .Parameters.AddWithValue("@DateFrom", DateFrom)
                .CommandText = sqlCommand
                .ExecuteNonQuery()

            End With

        Catch ex As Exception
            ' Setting False has no effect on the caller because the exception is raised again, and
            ' the Return below is skipped.
            result = False
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Removes every date row of the identifier. If no row exists, nothing is deleted and no error
    ''' is raised, so it still returns True.
    ''' </summary>
    Public Function DeleteCustomerRecipeIdentifierDates(CustomerRecipeIdentifierId As Integer) As Boolean
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim result As Boolean = True
        Dim sqlCommand As String

        Try

            With cmd
                .Connection = conn
                .CommandType = CommandType.Text

                sqlCommand = "DELETE FROM tblCustomerRecipeIdentifierDates WHERE CustomerRecipeIdentifierId = @CustomerRecipeIdentifierId "

                .Parameters.AddWithValue("@CustomerRecipeIdentifierId", CustomerRecipeIdentifierId)
                .CommandText = sqlCommand

                conn.Open()

                .ExecuteNonQuery()

            End With

        Catch ex As Exception
            result = False
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    Public Function GetStoreAndMarchandisers(UserId As Integer) As DataTable
        ' DISTINCT removes duplicate rows the view can yield for the same store and merchandiser.
        Dim sqlCommand = "SELECT DISTINCT * FROM [vwStoreAndMarchandisersDSD]"
        ' The Integer is converted to a string for this check and is never empty, so the filter is
        ' added on every call. For example, UserId 0 yields "WHERE UserId = 0".
        If Not String.IsNullOrEmpty(UserId) Then
            sqlCommand += " WHERE UserId = " + UserId.ToString
        End If
        sqlCommand += " ORDER BY CustomerName "
        Return MyBase.GetDataTable(sqlCommand)
    End Function


    ''' <summary>
    ''' Entries that do not parse as Long are dropped, so only digits, or NULL for an empty list,
    ''' reach the SQL text. For example, "12, x,7" becomes "12,7". Null input is treated as an
    ''' empty list.
    ''' </summary>
    Public Function CustomerCentersAndStores(CustomersId As String) As DataTable
        Dim storeIds As New List(Of String)
        For Each storeId As String In If(CustomersId, String.Empty).Split(","c)
            Dim parsedId As Long
            If Long.TryParse(storeId.Trim(), parsedId) Then storeIds.Add(parsedId.ToString())
        Next
        ' StoreId IN (NULL) is never true, so an empty list returns no rows instead of failing
        ' with the invalid syntax IN ().
        If storeIds.Count = 0 Then storeIds.Add("NULL")
        Dim sqlCommand = "SELECT DISTINCT CenterId, DistributionCenter, GroupId FROM [qryCustomerCentersAndStores] WHERE StoreId in(" & String.Join(",", storeIds) & ")"
        Return MyBase.GetDataTable(sqlCommand)
    End Function

    ''' <summary>
    ''' Sends all notes in one round trip as a JSON array, so the stored procedure decides per note
    ''' whether to insert or update. A Nothing list serializes to the text null.
    ''' </summary>
    Public Sub SaveCustomerNotes(listCustomerNotes As List(Of CustomerNote), CurrentUserId As Integer)

        Dim sqlCommand As String
        Dim cmd As New SqlCommand
        Dim conn As New SqlConnection
        conn.ConnectionString = connectionString

        Try
            conn.Open()

            With cmd
                .Connection = conn
                .CommandText = "SaveOrUpdateCustomerNotes"
                .CommandTimeout = 30
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@JsonData", JsonConvert.SerializeObject(listCustomerNotes)))
                .Parameters.Add(New SqlParameter("@UserId", CurrentUserId))
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    Public Sub DeleteCustomerNote(customerNoteId As Int32, customerId As Int32)

        Dim sqlCommand As String
        Dim cmd As New SqlCommand
        Dim conn As New SqlConnection
        conn.ConnectionString = connectionString

        Try
            conn.Open()
            cmd.Connection = conn

            ' Both ids must match, so a note id that belongs to another customer deletes nothing.
            sqlCommand = "DELETE FROM tblCustomerNotes WHERE CustomerNoteId = @CustomerNoteId AND CustomerId = @CustomerId"
            cmd.Parameters.Add("@CustomerNoteId", customerNoteId)
            cmd.Parameters.Add("@CustomerId", customerId)
            cmd.CommandText = sqlCommand
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Records a document that is stored as a blob. The creation time is taken from the server
    ''' clock in UTC, not from the caller.
    ''' </summary>
    Public Sub InsertCustomerDocument(customerId As Integer, documentReference As String, blobIdentifier As String, fileName As String, createdBy As String)

        Dim sqlCommand As String
        Dim cmd As New SqlCommand
        Dim conn As New SqlConnection
        conn.ConnectionString = connectionString

        Try
            conn.Open()
            cmd.Connection = conn

            sqlCommand = "INSERT INTO tblCustomerDocuments(CustomerId, Reference, BlobIdentifier, FileName, CreatedBy, CreationUTCDate) VALUES "
            sqlCommand &= "(@CustomerId,@Reference,@BlobIdentifier,@FileName,@CreatedBy,GETUTCDATE())"

            cmd.Parameters.Add("@CustomerId", customerId)
            cmd.Parameters.Add("@Reference", documentReference)
            ' Guid.Parse raises a FormatException for text that is not a GUID, so the insert never
            ' runs and no row is written.
            cmd.Parameters.Add("@BlobIdentifier", Guid.Parse(blobIdentifier))
            cmd.Parameters.Add("@FileName", fileName)
            cmd.Parameters.Add("@CreatedBy", createdBy)
            cmd.CommandText = sqlCommand
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Fills the table from a stored procedure with a 30 second timeout. The Finally block closes
    ''' the connection even after the Return.
    ''' </summary>
    Public Function GetElectronicTransferMethods() As DataTable

        Dim conn As New SqlConnection(ConnString)
        Dim dt As New DataTable
        Dim cmd As New SqlCommand
        Dim adapter As New SqlDataAdapter

        Try
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = "GetElectronicTransferMethods"
            cmd.CommandTimeout = 30
            cmd.CommandType = CommandType.StoredProcedure

            adapter.SelectCommand = cmd
            adapter.Fill(dt)
            adapter.Dispose()

            Return dt
        Catch ex As Exception
            conn.Close()
            ' The error is replaced by a new Exception that keeps only the message text.
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns whatever rows the stored procedure yields for the id. The connection is opened
    ''' before the Try block.
    ''' </summary>
    Public Function GetCustomerById(CustomerId As Integer) As DataTable
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter

        conn.Open()
        cmd.Connection = conn

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[dbo].[GetCustomerById]"
            cmd.Parameters.AddWithValue("@CustomerId", CustomerId)
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return dt

    End Function

    Public Function GetPaymentConditionIdByCode(Code As String) As Integer

        Dim sqlCommand As String
        Dim cmd As New SqlCommand
        Dim conn As New SqlConnection
        Dim paymentConditionId As Integer
        conn.ConnectionString = connectionString

        Try
            conn.Open()
            cmd.Connection = conn

            sqlCommand = "SELECT PaymentConditionId FROM tblPaymentConditions WHERE Code =  @Code"
            cmd.Parameters.Add("@Code", Code)
            cmd.CommandText = sqlCommand
            ' When no payment condition has the code, ExecuteScalar returns Nothing and CType
            ' turns it into 0, so callers get 0 rather than an error. A DBNull value would raise
            ' InvalidCastException instead.
            paymentConditionId = CType(cmd.ExecuteScalar(), Integer)

            cmd.Parameters.Clear()
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return paymentConditionId

    End Function

    ''' <summary>
    ''' The Using blocks dispose the command and connection even when the call fails. A scalar of
    ''' Nothing also converts to 0, so a customer with no match yields False.
    ''' </summary>
    Public Function IsLocalMarketCustomer(CustomerId As Integer) As Boolean
        Using connection As New SqlConnection(connectionString)
            Using command As New SqlCommand("[dbo].[IsLocalMarketCustomer]", connection)
                command.Connection.Open()
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@CustomerId", CustomerId)
                Dim count As Integer = CType(command.ExecuteScalar(), Integer)
                Return count > 0
            End Using
        End Using
    End Function

#End Region

#End Region


#End Region

    ''' <summary>
    ''' Search criteria for customers. Inherits the common search fields and adds the free text and
    ''' the customer group filter.
    ''' </summary>
    <Serializable()>
    Public Class SearchCustomersParam
        Inherits DBManagerCommon.SearchParam

        Public SearchText As String
        Public CustomerGroupId As Integer

    End Class

End Class
