' Saves a batch of customer recipe identifiers in one SQL transaction. Each entry with Id -1 is
' inserted and every other entry updates its row by Id. The uniqueness count from
' CountSavedCustomerRecipeIdentifier is checked before an insert and again after an update, and a
' failure anywhere rolls back the whole batch. Combo state carries across loop iterations: after a
' combo row is inserted, its new Id becomes the parent of the following components whose ComboId
' matches the combo's product Id, so a combo must come before its components in the list.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports GalviNorAzure.CrossCutting.Tracking.BusinessEntities
Imports GalviNor.Core.Tools
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports System.Data.SqlClient
Imports System
Imports System.Net.Mail
Imports GalviNor.Core
Imports GalviNor.Core.BusinessEntities
Imports JalriNo.Infra.BusinessEntities

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region "Catalog Product - Recipe Identifiers"
    ''' <summary>
    ''' Returns the last entry inserted, with its new Id filled in, or a fresh empty
    ''' CustomerRecipeIdentifier when the batch held only updates. Inserted entries in the caller's
    ''' list also get their Id set. A Nothing list fails inside the Try, so it rolls back and
    ''' rethrows.
    ''' </summary>
    Public Function SaveCurrentCustomerRecipeIdentifiers(ByVal CustomerRecipeIdentifiers As List(Of CustomerRecipeIdentifier)) As CustomerRecipeIdentifier
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim intNumRecipeIdentifiers As Integer
        Dim strSQL As String
        ' Used as the loop variable, so this initial instance is replaced on the first iteration.
        Dim CustomerRecipeIdentifier As New CustomerRecipeIdentifier
        Dim boolComboRecipeIdentifierId As Boolean
        ' Both of these start at 0 and keep their values from one iteration to the next, which
        ' links combo components to the combo inserted before them.
        Dim intComboId As Integer
        Dim intParentCustomerRecipeIdentifierId As Integer
        Dim strKitUPC As String
        Dim RecipeIdentifier As New CustomerRecipeIdentifier

        'Open connection
        cnn.Open()

        'Begin transaction
        tran = cnn.BeginTransaction

        'Build Command
        cmd.Connection = cnn
        ' CountSavedCustomerRecipeIdentifier gets this same command, so its counts run inside the
        ' transaction and include rows written earlier in this batch.
        cmd.Transaction = tran

        Try
            For Each CustomerRecipeIdentifier In CustomerRecipeIdentifiers
                ' This count is used only by the insert branch. Updates count again after writing,
                ' because the row being updated already counts itself.
                intNumRecipeIdentifiers = CountSavedCustomerRecipeIdentifier(CustomerRecipeIdentifier, cmd, Nothing)

                ' An Id of -1 marks a record that has not been saved yet.
                If CustomerRecipeIdentifier.Id = -1 Then
                    'This customer-product-UPC combination must be unique before a new record is added.
                    If intNumRecipeIdentifiers >= 1 Then
                        Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Product.ProductType.Code.ToString & " " & CustomerRecipeIdentifier.Product.Id.ToString & ".")
                    End If

                    strSQL = "INSERT INTO tblCustomerRecipeIdentifiers " &
                    "(CustomerId, CustomerGroupId, RecipeId, IsCombo, ParentCustomerRecipeIdentifierId, " &
                    "ComboId, Slot, UPC, RetailPrice, Price, VarianceDays, UPCComments, CustomerGroupUPCProductId, DefaultPack, FinalPrice, Name, ItemNumber, EDIInternalVendorAccountId) " &
                    "VALUES("

                    'CustomerId
                    If CustomerRecipeIdentifier.Customer IsNot Nothing Then
                        strSQL += CustomerRecipeIdentifier.Customer.Id.ToString & ","
                    Else
                        strSQL += "NULL,"
                    End If

                    'CustomerGroupId
                    If CustomerRecipeIdentifier.CustomerGroup IsNot Nothing Then
                        strSQL += CustomerRecipeIdentifier.CustomerGroup.Id.ToString & ","
                    Else
                        strSQL += "NULL,"
                    End If

                    'RecipeId, IsCombo
                    strSQL += CustomerRecipeIdentifier.Product.Id.ToString & "," &
                        Math.Abs(CInt(CustomerRecipeIdentifier.IsCombo)).ToString & ","

                    'Keep Track of the current component's corresponding ComboId
                    If CustomerRecipeIdentifier.IsCombo Then
                        ' Records the product Id of the combo currently being saved. The implicit
                        ' String-to-Integer conversion gives back the same number.
                        intComboId = CustomerRecipeIdentifier.Product.Id.ToString
                    End If

                    'Determination of whether this is a combo recipeIdentifierId or a regular RecipeInentifierId.
                    If intComboId = CustomerRecipeIdentifier.ComboId Then
                        strSQL += intParentCustomerRecipeIdentifierId.ToString & ","
                    Else
                        'Make sure to only insert a value for the ParentCustomerRecipeIdentifierId if we are saving a component of a Combo 
                        If CustomerRecipeIdentifier.ParentCustomerRecipeIdentifierId <> -1 Then
                            strSQL += CustomerRecipeIdentifier.ParentCustomerRecipeIdentifierId.ToString & ","
                        Else
                            strSQL += "NULL,"
                        End If
                    End If

                    'Add the Combo Id if "RecipeIdentifier" is part of an Assorted Flowers.
                    If CustomerRecipeIdentifier.ComboId <> -1 Then
                        ' The values must stay in the same order as the column list above. Each
                        ' optional value adds exactly one item, either a parameter or NULL, so the
                        ' positions stay aligned.
                        strSQL += CustomerRecipeIdentifier.ComboId.ToString & ","
                    Else
                        strSQL += "NULL,"
                    End If

                    'Slot, UPC, RetailPrice, Price, VarianceDays, UPCComments
                    cmd.Parameters.Clear()
                    ' Slot, UPC and RetailPrice are always sent as parameters. A Nothing value
                    ' becomes a database NULL through AddRecipeIdentifierParameter.
                    strSQL += "@Slot,"
                    AddRecipeIdentifierParameter(cmd, "@Slot", CustomerRecipeIdentifier.Slot)
                    strSQL += "@UPC,"
                    AddRecipeIdentifierParameter(cmd, "@UPC", CustomerRecipeIdentifier.UPC)
                    strSQL += "@RetailPrice,"
                    AddRecipeIdentifierParameter(cmd, "@RetailPrice", CustomerRecipeIdentifier.RetailPrice)

                    ' For the numeric columns below, -1 means no value and is stored as NULL
                    ' instead of being sent as a parameter.
                    If CustomerRecipeIdentifier.Price <> -1 Then
                        strSQL += "@Price,"
                        AddRecipeIdentifierParameter(cmd, "@Price", CustomerRecipeIdentifier.Price)
                    Else
                        strSQL += "NULL,"
                    End If

                    If CustomerRecipeIdentifier.VarianceDays <> -1 Then
                        strSQL += "@VarianceDays,"
                        AddRecipeIdentifierParameter(cmd, "@VarianceDays", CustomerRecipeIdentifier.VarianceDays)
                    Else
                        strSQL += "NULL,"
                    End If

                    strSQL += "@UPCComments,"
                    AddRecipeIdentifierParameter(cmd, "@UPCComments", CustomerRecipeIdentifier.UPCComments)

                    If CustomerRecipeIdentifier.UPCProduct IsNot Nothing Then
                        strSQL += CustomerRecipeIdentifier.UPCProduct.Id.ToString & ","
                    Else
                        strSQL += "NULL,"
                    End If


                    If CustomerRecipeIdentifier.DefaultPack <> -1 Then
                        strSQL += "@DefaultPack,"
                        AddRecipeIdentifierParameter(cmd, "@DefaultPack", CustomerRecipeIdentifier.DefaultPack)
                    Else
                        strSQL += "NULL,"
                    End If

                    If CustomerRecipeIdentifier.FinalPrice <> -1 Then
                        strSQL += "@FinalPrice,"
                        AddRecipeIdentifierParameter(cmd, "@FinalPrice", CustomerRecipeIdentifier.FinalPrice)
                    Else
                        strSQL += "NULL,"
                    End If

                    ' In Visual Basic a Nothing string compares equal to "", so both cases write
                    ' NULL. The value is trimmed only after this test, so a name made only of
                    ' spaces is stored as an empty string.
                    If CustomerRecipeIdentifier.Name <> "" Then
                        strSQL += "@Name,"
                        AddRecipeIdentifierParameter(cmd, "@Name", CustomerRecipeIdentifier.Name.Trim)
                    Else
                        strSQL += "NULL,"
                    End If

                    If CustomerRecipeIdentifier.ItemNumber <> "" Then
                        strSQL += "@ItemNumber,"
                        AddRecipeIdentifierParameter(cmd, "@ItemNumber", CustomerRecipeIdentifier.ItemNumber.Trim)
                    Else
                        strSQL += "NULL,"
                    End If

                    ' This column treats any negative value as no value, not just -1. Its item
                    ' closes the VALUES list, so it has no trailing comma.
                    If CustomerRecipeIdentifier.EdiInternalVendorAccountId >= 0 Then
                        strSQL += "@EdiInternalVendorAccountId)"
                        AddRecipeIdentifierParameter(cmd, "@EdiInternalVendorAccountId", CustomerRecipeIdentifier.EdiInternalVendorAccountId)
                    Else
                        strSQL += "NULL)"
                    End If

                    'Run the insert
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    ' Parameters are removed before reusing the command for the identity query.
                    cmd.Parameters.Clear()

                    'Grab the RecipeIdentifierId
                    cmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY runs on the same connection and transaction and returns the
                    ' identity generated by the insert above. The new Id is written back into the
                    ' entry itself.
                    CustomerRecipeIdentifier.Id = Integer.Parse(cmd.ExecuteScalar())

                    'Update the RecipeIdentifier to be returned.
                    RecipeIdentifier = CustomerRecipeIdentifier

                    'Keep track of the combo's RecipeIdentifierId as parent of the following components
                    If CustomerRecipeIdentifier.IsCombo Then
                        ' Remembered as the parent for the following components whose ComboId
                        ' equals this combo's product Id.
                        intParentCustomerRecipeIdentifierId = CustomerRecipeIdentifier.Id.ToString
                    End If
                Else
                    ' The update sets the same columns as the insert except
                    ' ParentCustomerRecipeIdentifierId, which is left as stored.
                    strSQL = "UPDATE tblCustomerRecipeIdentifiers SET "

                    'Check for changes in CustomerId and CustomerGroupId
                    If CustomerRecipeIdentifier.Customer IsNot Nothing Then
                        strSQL += "CustomerId = " & CustomerRecipeIdentifier.Customer.Id.ToString & ","
                    Else
                        strSQL += "CustomerId = NULL,"
                    End If

                    If CustomerRecipeIdentifier.CustomerGroup IsNot Nothing Then
                        strSQL += "CustomerGroupId = " & CustomerRecipeIdentifier.CustomerGroup.Id.ToString & ","
                    Else
                        strSQL += "CustomerGroupId = NULL,"
                    End If

                    ' IsCombo here is taken from Product.IsCombo, while the insert uses the
                    ' entry's own IsCombo. The Math.Abs call turns the Boolean's -1 into 1.
                    strSQL += "RecipeId = " & CustomerRecipeIdentifier.Product.Id.ToString & "," &
                        "IsCombo = " & Math.Abs(CInt(CustomerRecipeIdentifier.Product.IsCombo)).ToString & ","

                    If CustomerRecipeIdentifier.ComboId <> -1 Then
                        strSQL += "ComboId = " & CustomerRecipeIdentifier.ComboId.ToString & ","
                    Else
                        strSQL += "ComboId = NULL,"
                    End If

                    ' Clears parameters left over from the count call or the previous iteration
                    ' before building this statement's parameters.
                    cmd.Parameters.Clear()
                    strSQL += "Slot = @Slot,"
                    AddRecipeIdentifierParameter(cmd, "@Slot", CustomerRecipeIdentifier.Slot)
                    strSQL += "UPC = @UPC,"
                    AddRecipeIdentifierParameter(cmd, "@UPC", CustomerRecipeIdentifier.UPC)
                    strSQL += "RetailPrice = @RetailPrice,"
                    AddRecipeIdentifierParameter(cmd, "@RetailPrice", CustomerRecipeIdentifier.RetailPrice)

                    If CustomerRecipeIdentifier.Price <> -1 Then
                        strSQL += "Price = @Price,"
                        AddRecipeIdentifierParameter(cmd, "@Price", CustomerRecipeIdentifier.Price)
                    Else
                        strSQL += "Price = NULL,"
                    End If

                    If CustomerRecipeIdentifier.FinalPrice <> -1 Then
                        strSQL += "FinalPrice = @FinalPrice,"
                        AddRecipeIdentifierParameter(cmd, "@FinalPrice", CustomerRecipeIdentifier.FinalPrice)
                    Else
                        strSQL += "FinalPrice = NULL,"
                    End If

                    If CustomerRecipeIdentifier.VarianceDays <> -1 Then
                        strSQL += " VarianceDays = @VarianceDays,"
                        AddRecipeIdentifierParameter(cmd, "@VarianceDays", CustomerRecipeIdentifier.VarianceDays)
                    Else
                        strSQL += " VarianceDays = NULL,"
                    End If

                    strSQL += " UPCComments = @UPCComments,"
                    AddRecipeIdentifierParameter(cmd, "@UPCComments", CustomerRecipeIdentifier.UPCComments)

                    If CustomerRecipeIdentifier.UPCProduct IsNot Nothing Then
                        strSQL += "CustomerGroupUPCProductId = " & CustomerRecipeIdentifier.UPCProduct.Id.ToString & ","
                    Else
                        strSQL += "CustomerGroupUPCProductId = NULL,"
                    End If

                    If CustomerRecipeIdentifier.DefaultPack <> -1 Then
                        strSQL += " DefaultPack = @DefaultPack,"
                        AddRecipeIdentifierParameter(cmd, "@DefaultPack", CustomerRecipeIdentifier.DefaultPack)
                    Else
                        strSQL += " DefaultPack = NULL,"
                    End If

                    If CustomerRecipeIdentifier.Name <> "" Then
                        strSQL += " Name = @Name,"
                        AddRecipeIdentifierParameter(cmd, "@Name", CustomerRecipeIdentifier.Name.Trim)
                    Else
                        strSQL += " Name = NULL, "
                    End If

                    If CustomerRecipeIdentifier.ItemNumber <> "" Then
                        strSQL += " ItemNumber = @ItemNumber,"
                        AddRecipeIdentifierParameter(cmd, "@ItemNumber", CustomerRecipeIdentifier.ItemNumber.Trim)
                    Else
                        strSQL += "ItemNumber = NULL,"
                    End If

                    ' This is the last SET item, so it has no trailing comma before the WHERE
                    ' clause is appended.
                    If CustomerRecipeIdentifier.EdiInternalVendorAccountId >= 0 Then
                        strSQL += "EdiInternalVendorAccountId = @EdiInternalVendorAccountId"
                        AddRecipeIdentifierParameter(cmd, "@EdiInternalVendorAccountId", CustomerRecipeIdentifier.EdiInternalVendorAccountId)
                    Else
                        strSQL += "EdiInternalVendorAccountId =  NULL"
                    End If

                    strSQL += " WHERE CustomerRecipeIdentifierId = " & CustomerRecipeIdentifier.Id.ToString

                    'Run the update
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    ' The count is taken after the write, so it sees the updated values. More than
                    ' one matching row means the change created a duplicate, and throwing here
                    ' rolls back this update along with the rest of the batch.
                    intNumRecipeIdentifiers = CountSavedCustomerRecipeIdentifier(CustomerRecipeIdentifier, cmd, Nothing)
                    If intNumRecipeIdentifiers > 1 Then
                        Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Product.ProductType.Code.ToString & " " & CustomerRecipeIdentifier.Product.Id.ToString & ".")
                    End If
                End If
            Next

            'Commit the transasction if ok
            tran.Commit()
        Catch ex As Exception
            'Rollback if it goes wrong
            tran.Rollback()
            ' After the rollback, nothing from this batch remains in the database, including rows
            ' that had already succeeded. The exception is passed to the caller.
            Throw ex
        Finally
            ' Runs after either a commit or a rollback, so the connection, command and transaction
            ' are released in both cases.
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
            tran.Dispose()
        End Try

        'Return the new RecipeIdentifier
        Return RecipeIdentifier
    End Function

    ''' <summary>
    ''' Passes Nothing as DBNull.Value because ADO.NET treats a parameter whose Value is Nothing as
    ''' not supplied. AddWithValue infers the SQL type from the runtime type of the value.
    ''' </summary>
    Private Shared Sub AddRecipeIdentifierParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As Object)
        cmd.Parameters.AddWithValue(name, If(value Is Nothing, DBNull.Value, value))
    End Sub

#End Region

End Class
