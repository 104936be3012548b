' Saves a batch of customer recipe identifiers to tblCustomerRecipeIdentifiers inside one SQL
' Server transaction. Entries whose Id is -1 are inserted, the others are updated, and then the
' rows whose keys the caller passed in a comma-separated list are deleted. Before each write,
' helper counts run on the same command and transaction. They reject duplicate identifiers and,
' for updates, clashing date ranges in the same slot. Any exception rolls back every insert,
' update and delete of the call. A separate method deletes one identifier together with the rows
' that name it as parent, outside any transaction.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.General.BusinessEntities

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon
#Region "Customer Recipe Identifier"
    ''' <summary>
    ''' Returns the same list instance it was given, with the new database keys written into Id of
    ''' the inserted entries. SelectedIds lists keys to delete once all entries are saved; an empty
    ''' string means nothing is deleted.
    ''' </summary>
    Public Function SaveCustomerRecipeIdentifiers(ByVal CustomerRecipeIdentifiers As List(Of CustomerRecipeIdentifier), ByVal SelectedIds As String) As List(Of CustomerRecipeIdentifier)
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction

        Dim Count As Integer
        Dim SQL As String
        Dim CustomerRecipeIdentifier As New CustomerRecipeIdentifier

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        ' Binding the transaction to the shared command means every helper that receives Command
        ' runs its queries inside this transaction and sees its uncommitted writes.
        Command.Transaction = Transaction
        Try
            ' The last character is dropped whatever it is, so the caller must send a trailing
            ' separator, e.g. "12,7," becomes "12,7".
            If SelectedIds <> "" Then
                SelectedIds = SelectedIds.Remove(SelectedIds.Length - 1, 1)
            End If
            If SelectedIds <> "" Then
                ' Each piece is parsed as an integer and re-joined, so only numeric keys reach the
                ' NOT IN and IN clauses built later. " 7" becomes "7", while a non-numeric piece
                ' throws and rolls back the whole save.
                SelectedIds = String.Join(",", SelectedIds.Split(","c).Select(Function(Id) Integer.Parse(Id).ToString))
            End If
            For Each CustomerRecipeIdentifier In CustomerRecipeIdentifiers
                ' A slot is required for both inserted and updated entries.
                If String.IsNullOrEmpty(CustomerRecipeIdentifier.Slot) Then
                    Throw New Exception(String.Format("Error: The product {0} cannot have the slot empty", CustomerRecipeIdentifier.Name))
                End If

                If CustomerRecipeIdentifier.Id = -1 Then 'NEW CustomerRecipeIdentifier
                    ' The keys queued for deletion are excluded, so a new entry may replace an
                    ' identical row removed in the same save. Since the new row isn't stored yet,
                    ' any match at all is a duplicate.
                    Count = CountSavedCustomerRecipeIdentifier(CustomerRecipeIdentifier, Command, SelectedIds)
                    If Count >= 1 Then
                        If CustomerRecipeIdentifier.Product IsNot Nothing Then
                            Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Product.ProductType.Code.ToString & " " & CustomerRecipeIdentifier.Product.Id.ToString & ".")
                        Else
                            Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Name & " " & CustomerRecipeIdentifier.ItemNumber & ".")
                        End If
                    End If

                    ' The value list appended below must follow this exact 20-column order, each
                    ' value ending with a comma except the last, which closes the parenthesis.
                    SQL = "INSERT INTO tblCustomerRecipeIdentifiers (CustomerId, CustomerGroupId, RecipeId, IsCombo, ParentCustomerRecipeIdentifierId, ComboId, " &
                    "Slot, UPC, RetailPrice, Price, VarianceDays, UPCComments, CustomerGroupUPCProductId, DefaultPack, FinalPrice, Name, ItemNumber, EdiInternalVendorAccountId, Weight, Stock) VALUES("

                    If CustomerRecipeIdentifier.Customer IsNot Nothing Then
                        SQL &= CustomerRecipeIdentifier.Customer.Id.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If

                    If CustomerRecipeIdentifier.CustomerGroup IsNot Nothing Then
                        SQL &= CustomerRecipeIdentifier.CustomerGroup.Id.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If

                    ' These locals have no initializer, so VB keeps their values from earlier loop
                    ' iterations. ComboId holds the key of the last combo row inserted in this
                    ' call, and ComboMainRecipeId holds that combo's recipe Id; both are 0 until a
                    ' combo is inserted.
                    Dim ComboId As Integer
                    Dim ComboMainRecipeId As Integer
                    ' RecipeId comes from Product.Id, so a new entry must have a Product. IsCombo
                    ' becomes a bit: CInt(True) is -1 and Math.Abs gives 1, while False gives 0.
                    SQL &= CustomerRecipeIdentifier.Product.Id.ToString & "," & Math.Abs(CInt(CustomerRecipeIdentifier.IsCombo)).ToString & ","

                    If CustomerRecipeIdentifier.IsCombo Then
                        ComboMainRecipeId = CInt(CustomerRecipeIdentifier.Product.Id.ToString)
                    End If

                    ' A non-combo entry whose ComboId equals the recipe Id of the combo inserted
                    ' earlier in the list gets that combo row's new key as its parent. The combo
                    ' must therefore come before its components in the list. Otherwise the entry's
                    ' own parent key is used, or NULL for -1.
                    If ComboMainRecipeId = CustomerRecipeIdentifier.ComboId Then
                        SQL &= ComboId.ToString & ","
                    Else
                        If CustomerRecipeIdentifier.ParentCustomerRecipeIdentifierId <> -1 Then
                            SQL &= CustomerRecipeIdentifier.ParentCustomerRecipeIdentifierId.ToString & ","
                        Else
                            SQL &= "NULL,"
                        End If
                    End If

                    If CustomerRecipeIdentifier.ComboId <> -1 Then
                        SQL &= CustomerRecipeIdentifier.ComboId.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If

                    ' Slot, UPC and RetailPrice have no NULL sentinel and are always written
                    ' through FormatSQLString.
                    SQL += FormatSQLString(CustomerRecipeIdentifier.Slot) + ","

                    SQL += FormatSQLString(CustomerRecipeIdentifier.UPC) + ","
                    SQL += FormatSQLString(CustomerRecipeIdentifier.RetailPrice) + ","

                    ' Here and below, -1 in a numeric field stands for "no value" and is stored as
                    ' NULL.
                    If CustomerRecipeIdentifier.Price <> -1 Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.Price) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    If CustomerRecipeIdentifier.VarianceDays <> -1 Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.VarianceDays) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    SQL += FormatSQLString(CustomerRecipeIdentifier.UPCComments) + ","

                    If CustomerRecipeIdentifier.UPCProduct IsNot Nothing Then
                        SQL &= CustomerRecipeIdentifier.UPCProduct.Id.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If

                    If CustomerRecipeIdentifier.DefaultPack <> -1 Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.DefaultPack) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    If CustomerRecipeIdentifier.FinalPrice <> -1 Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.FinalPrice) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    ' An empty Name or ItemNumber is stored as NULL; otherwise the value is
                    ' trimmed first.
                    If CustomerRecipeIdentifier.Name <> "" Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.Name.Trim) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    If CustomerRecipeIdentifier.ItemNumber <> "" Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.ItemNumber.Trim) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    ' Any negative vendor account Id, not just -1, is stored as NULL.
                    If CustomerRecipeIdentifier.EdiInternalVendorAccountId >= 0 Then
                        SQL += FormatSQLString(CustomerRecipeIdentifier.EdiInternalVendorAccountId) + ","
                    Else
                        SQL &= "NULL,"
                    End If

                    ' Weight and Stock are stored as NULL when missing or -1, else as their
                    ' trimmed text.
                    If IsNothing(CustomerRecipeIdentifier.Weight) OrElse CustomerRecipeIdentifier.Weight = -1 Then
                        SQL &= "NULL,"
                    Else
                        SQL += FormatSQLString(CustomerRecipeIdentifier.Weight.ToString.Trim) + ","
                    End If

                    If IsNothing(CustomerRecipeIdentifier.Stock) OrElse CustomerRecipeIdentifier.Stock = -1 Then
                        SQL &= "NULL)"
                    Else
                        SQL += FormatSQLString(CustomerRecipeIdentifier.Stock.ToString.Trim) + ")"
                    End If

                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()

                    ' @@IDENTITY runs on the same connection and transaction right after the
                    ' INSERT, so it yields the key just generated. It is written back so the
                    ' caller gets the new key.
                    Command.CommandText = "SELECT @@IDENTITY"
                    CustomerRecipeIdentifier.Id = Integer.Parse(Command.ExecuteScalar())

                    ' This key becomes the parent for the later components of this combo in the
                    ' list.
                    If CustomerRecipeIdentifier.IsCombo Then
                        ComboId = CInt(CustomerRecipeIdentifier.Id.ToString)
                    End If
                Else
                    ' The date check runs before the UPDATE, against stored rows with the entry's
                    ' group and new slot. It reads CustomerGroup.Id, so updated entries need a
                    ' CustomerGroup. It leaves its parameters on the shared command, which the
                    ' later statements don't reference.
                    Count = CountCustomerSlotDates(CustomerRecipeIdentifier, Command)
                    If Count >= 1 Then
                        Throw New Exception(String.Format("Cannot save, there is already a slot {0} set up with that range of data", CustomerRecipeIdentifier.Slot.ToString))
                    End If

                    SQL = "UPDATE tblCustomerRecipeIdentifiers SET "

                    If CustomerRecipeIdentifier.Customer IsNot Nothing Then
                        SQL &= "CustomerId = " & CustomerRecipeIdentifier.Customer.Id.ToString & ","
                    Else
                        SQL &= "CustomerId = NULL,"
                    End If

                    If CustomerRecipeIdentifier.CustomerGroup IsNot Nothing Then
                        SQL &= "CustomerGroupId = " & CustomerRecipeIdentifier.CustomerGroup.Id.ToString & ","
                    Else
                        SQL &= "CustomerGroupId = NULL,"
                    End If

                    ' Without a Product, RecipeId and IsCombo keep their stored values. Unlike the
                    ' insert, IsCombo here comes from Product.IsCombo, not from the entry.
                    ' ParentCustomerRecipeIdentifierId is never changed by an update.
                    If CustomerRecipeIdentifier.Product IsNot Nothing Then
                        SQL &= "RecipeId = " & CustomerRecipeIdentifier.Product.Id.ToString & ",IsCombo = " & Math.Abs(CInt(CustomerRecipeIdentifier.Product.IsCombo)).ToString & ","
                    End If

                    If CustomerRecipeIdentifier.ComboId <> -1 Then
                        SQL &= "ComboId = " & CustomerRecipeIdentifier.ComboId.ToString & ","
                    Else
                        SQL &= "ComboId = NULL,"

                    End If

                    SQL += "Slot = " + FormatSQLString(CustomerRecipeIdentifier.Slot) + ","
                    SQL += "UPC = " + FormatSQLString(CustomerRecipeIdentifier.UPC) + ","
                    SQL += "RetailPrice = " + FormatSQLString(CustomerRecipeIdentifier.RetailPrice) + ","

                    If CustomerRecipeIdentifier.Price <> -1 Then
                        SQL += "Price = " + FormatSQLString(CustomerRecipeIdentifier.Price) + ","
                    Else
                        SQL &= "Price = NULL,"
                    End If

                    If CustomerRecipeIdentifier.FinalPrice <> -1 Then
                        SQL += "FinalPrice = " + FormatSQLString(CustomerRecipeIdentifier.FinalPrice) + ","
                    Else
                        SQL &= "FinalPrice = NULL,"
                    End If

                    If CustomerRecipeIdentifier.VarianceDays <> -1 Then
                        SQL += " VarianceDays = " + FormatSQLString(CustomerRecipeIdentifier.VarianceDays) + ","
                    Else
                        SQL &= " VarianceDays = NULL,"
                    End If

                    SQL += " UPCComments = " + FormatSQLString(CustomerRecipeIdentifier.UPCComments) + ","

                    If CustomerRecipeIdentifier.UPCProduct IsNot Nothing Then
                        SQL &= "CustomerGroupUPCProductId = " & CustomerRecipeIdentifier.UPCProduct.Id.ToString & ","
                    Else
                        SQL &= "CustomerGroupUPCProductId = NULL,"
                    End If

                    If CustomerRecipeIdentifier.DefaultPack <> -1 Then
                        SQL += " DefaultPack = " + FormatSQLString(CustomerRecipeIdentifier.DefaultPack) + ","
                    Else
                        SQL &= " DefaultPack = NULL,"
                    End If

                    If CustomerRecipeIdentifier.Name <> "" Then
                        SQL += " Name = " + FormatSQLString(CustomerRecipeIdentifier.Name.Trim) + ","
                    Else
                        SQL &= " Name = NULL, "
                    End If

                    If CustomerRecipeIdentifier.ItemNumber <> "" Then
                        SQL += " ItemNumber = " + FormatSQLString(CustomerRecipeIdentifier.ItemNumber.Trim) + ","
                    Else
                        SQL &= " ItemNumber = NULL,"
                    End If

                    If CustomerRecipeIdentifier.EdiInternalVendorAccountId >= 0 Then
                        SQL += " EdiInternalVendorAccountId = " + FormatSQLString(CustomerRecipeIdentifier.EdiInternalVendorAccountId) + ","
                    Else
                        SQL &= " EdiInternalVendorAccountId = NULL,"
                    End If

                    If CustomerRecipeIdentifier.Weight <> -1 Then
                        SQL += " Weight = " + FormatSQLString(CustomerRecipeIdentifier.Weight) + ","
                    Else
                        SQL &= " Weight = NULL,"
                    End If

                    ' Stock is the last assignment, so it has no trailing comma before the WHERE
                    ' clause.
                    If CustomerRecipeIdentifier.Stock <> -1 Then
                        SQL += " Stock = " + FormatSQLString(CustomerRecipeIdentifier.Stock)
                    Else
                        SQL &= " Stock = NULL"
                    End If

                    SQL &= " WHERE CustomerRecipeIdentifierId = " & CustomerRecipeIdentifier.Id.ToString

                    Command.CommandText = SQL
                    Command.ExecuteNonQuery()

                    ' The count runs after the UPDATE and without exclusions, so the updated row
                    ' matches itself. Only a count above 1 means another row has the same values.
                    ' Throwing then rolls back this update and everything before it.
                    Count = CountSavedCustomerRecipeIdentifier(CustomerRecipeIdentifier, Command)
                    If Count > 1 Then
                        If CustomerRecipeIdentifier.Product IsNot Nothing Then
                            Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Product.ProductType.Code.ToString & " " & CustomerRecipeIdentifier.Product.Id.ToString & ".")
                        Else
                            Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Name & " " & CustomerRecipeIdentifier.ItemNumber & ".")
                        End If
                    End If
                End If
            Next
            ' Deletion happens last, after every insert and update has passed its checks. An
            ' updated row that matches a row queued for deletion still counts as a duplicate
            ' above.
            If SelectedIds <> "" Then
                RemoveCustomerRecipeIdentifiers(SelectedIds, Command)
            End If
            Transaction.Commit()
        Catch ex As Exception
            ' Rolling back undoes every statement of the batch. The exception is then rethrown to
            ' the caller.
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
            Transaction.Dispose()

        End Try

        ' The entries inserted in this call now carry their database keys.
        Return CustomerRecipeIdentifiers
    End Function
    ''' <summary>
    ''' Counts stored rows with the same group, customer, vendor account, recipe and combo flag,
    ''' slot and UPC as the entry. A missing group, customer or account matches only NULL columns.
    ''' The optional key list names rows to leave out of the count. The shared command is reused, so
    ''' its CommandText is overwritten.
    ''' </summary>
    Private Function CountSavedCustomerRecipeIdentifier(ByVal CustomerRecipeIdentifier As CustomerRecipeIdentifier, ByRef Command As SqlClient.SqlCommand, Optional CustomerRecipeIdentifiersId As String = Nothing) As Integer

        Dim SQL As String = " SELECT COUNT(*) FROM tblCustomerRecipeIdentifiers WHERE "

        If CustomerRecipeIdentifier.CustomerGroup IsNot Nothing Then
            SQL &= " CustomerGroupId = " & CustomerRecipeIdentifier.CustomerGroup.Id.ToString & " AND "
        Else
            SQL &= " CustomerGroupId IS NULL AND "
        End If

        If CustomerRecipeIdentifier.Customer IsNot Nothing Then
            SQL &= " CustomerId = " & CustomerRecipeIdentifier.Customer.Id.ToString & " AND "
        Else
            ' Each fragment starts with a space, so fragments that lack a trailing space still
            ' join into valid SQL.
            SQL &= " CustomerId IS NULL AND"
        End If

        If CustomerRecipeIdentifier.EdiInternalVendorAccountId >= 0 Then
            SQL &= " EdiInternalVendorAccountId = " & CustomerRecipeIdentifier.EdiInternalVendorAccountId.ToString & " AND "
        Else
            SQL &= " EdiInternalVendorAccountId IS NULL AND"
        End If

        ' Without a Product, the recipe and combo flag are not compared, so rows with any recipe
        ' can match.
        If CustomerRecipeIdentifier.Product IsNot Nothing Then
            SQL += " RecipeId = " + FormatSQLString(CustomerRecipeIdentifier.Product.Id) + " AND " +
                   " IsCombo = " + Math.Abs(CInt(CustomerRecipeIdentifier.Product.IsCombo)).ToString + " AND "
        End If


        SQL += " Slot = " + FormatSQLString(CustomerRecipeIdentifier.Slot) + " AND " +
               " UPC = " + FormatSQLString(CustomerRecipeIdentifier.UPC)

        ' The key list is inserted verbatim into NOT IN. The caller passes the integer-normalized
        ' SelectedIds.
        If Not IsNothing(CustomerRecipeIdentifiersId) AndAlso Not String.IsNullOrEmpty(CustomerRecipeIdentifiersId) Then
            SQL &= String.Format(" AND CustomerRecipeIdentifierId NOT IN ({0})", CustomerRecipeIdentifiersId)
        End If

        ' When the entry has a parent key of 0 or more, or a positive ComboId, only rows without a
        ' parent are counted. Combo component rows are then ignored.
        If CustomerRecipeIdentifier.ParentCustomerRecipeIdentifierId >= 0 OrElse CustomerRecipeIdentifier.ComboId > 0 Then
            SQL &= " AND ParentCustomerRecipeIdentifierId IS NULL "
        End If

        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function


    ''' <summary>
    ''' Returns a number above zero when the stored identifiers for the entry's group and slot have
    ''' date ranges that repeat or overlap. When the entry has a Customer with a non-empty Id, the
    ''' check is limited to rows of that customer.
    ''' </summary>
    Private Function CountCustomerSlotDates(ByVal CustomerRecipeIdentifier As CustomerRecipeIdentifier, ByRef Command As SqlClient.SqlCommand) As Integer
        Dim CustomerCondition As String = If(CustomerRecipeIdentifier.Customer IsNot Nothing AndAlso Not String.IsNullOrEmpty(CustomerRecipeIdentifier.Customer.Id), "AND Customer.CustomerId = @CustomerId", "")
        ' The first part counts every row in a group of identical StartDate/EndDate pairs, e.g.
        ' two rows both with one range give 2. The second counts ordered pairs whose ranges
        ' overlap without being identical, so each such pair adds 2. Ranges that only touch, with
        ' one ending where the other starts, don't count. The second COUNT(*) has no GROUP BY and
        ' always returns a row, so SUM gives 0 rather than NULL when nothing clashes.
        Dim SQL As String = String.Format(";WITH #Dates AS (
                                    SELECT DISTINCT Customer.CustomerRecipeIdentifierId, Customer.Slot, Dates.StartDate, Dates.EndDate
                                    FROM tblCustomerRecipeIdentifiers AS Customer
                                    INNER JOIN tblCustomerRecipeIdentifierDates AS Dates ON Dates.CustomerRecipeIdentifierId = Customer.CustomerRecipeIdentifierId 
                                    WHERE Customer.CustomerGroupId = @CustomerGroupId AND Customer.Slot = @Slot {0} 
                                )
                                SELECT SUM(nRows)
                                FROM (
                                    SELECT COUNT(*) AS nRows
                                    FROM #Dates
                                    GROUP BY StartDate, EndDate
                                    HAVING COUNT(*) > 1
                                    UNION ALL
                                    SELECT COUNT(*) AS nRows
                                    FROM #Dates AS D1
                                    INNER JOIN #Dates AS D2 ON D1.Slot = D2.Slot
                                    WHERE D1.StartDate < D2.EndDate AND D1.EndDate > D2.StartDate
                                    AND (D1.StartDate != D2.StartDate OR D1.EndDate != D2.EndDate)
                                ) AS A", CustomerCondition)

        Command.CommandText = SQL
        ' Clearing removes parameters left from any earlier call on the shared command.
        ' @CustomerId is added only when the query text includes the customer condition.
        Command.Parameters.Clear()

        If (CustomerRecipeIdentifier.Customer IsNot Nothing AndAlso Not String.IsNullOrEmpty(CustomerRecipeIdentifier.Customer.Id)) Then
            Command.Parameters.AddWithValue("@CustomerId", CustomerRecipeIdentifier.Customer.Id)
        End If
        Command.Parameters.AddWithValue("@CustomerGroupId", CustomerRecipeIdentifier.CustomerGroup.Id)
        Command.Parameters.AddWithValue("@Slot", CustomerRecipeIdentifier.Slot.ToString)
        Return Integer.Parse(Command.ExecuteScalar())
    End Function


    ''' <summary>
    ''' Deletes inside the caller's transaction. It expects SelectedIds to be the
    ''' integer-normalized, comma-separated key list.
    ''' </summary>
    Private Sub RemoveCustomerRecipeIdentifiers(ByVal SelectedIds As String, ByRef Command As SqlClient.SqlCommand)
        Dim SQL As String = " DELETE FROM tblCustomerRecipeIdentifiers WHERE CustomerRecipeIdentifierId  IN (" + SelectedIds.ToString + ")"
        Command.CommandText = SQL
        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Deletes one identifier on its own connection without a transaction. Errors are rethrown
    ''' after the connection and command are released.
    ''' </summary>
    Public Sub DeleteCustomerRecipeIdentifier(ByVal CustomerRecipeIdentifierId As Integer)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Connection.Open()
        Command.Connection = Connection

        ' Rows that name this identifier as their parent, such as combo components, are removed in
        ' the same statement. Rows further down the chain are not.
        Command.CommandText = "DELETE FROM tblCustomerRecipeIdentifiers WHERE CustomerRecipeIdentifierId = " & CustomerRecipeIdentifierId.ToString & " OR ParentCustomerRecipeIdentifierId = " & CustomerRecipeIdentifierId.ToString

        Try
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try
    End Sub
#End Region

End Class
