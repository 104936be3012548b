' Looks up and saves rows of tblCustomerRecipeIdentifiers, each linking a customer group,
' optionally a customer, an EDI internal vendor account and a UPC to a product. The two UPC
' lookups run count queries to pick the narrowest filter that finds rows, then reuse the chosen
' command text as a row query. The vendor-account lookup filters directly and allows only one
' top-level row. Every read passes its rows through LoadCustomerRecipeIdentifier, which fills the
' entity and calls further lookups for related objects, children and the product. Each public
' method opens its own connection and releases it in a Finally block.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports System.Collections.Generic
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports System.Linq

Partial Public Class DBManagerCustomers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Returns one identifier for the group and trimmed UPC, or Nothing when no row matches at any
    ''' level; CustomerId and EdiInternalVendorAccountId take -1 to mean no filter on that column.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifierByUPC(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal EdiInternalVendorAccountId As Integer, ByVal UPC As String) As CustomerRecipeIdentifier
        Dim Cmd As New SqlClient.SqlCommand
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim returnValue As CustomerRecipeIdentifier = Nothing

        ' Each call opens its own connection, which the Finally block closes and disposes.
        Cmd.Connection = New SqlClient.SqlConnection(ConnString)
        Cmd.Connection.Open()

        Try
            Dim SQL As String

            ' This count expression is later swapped for * to turn the chosen count query into a
            ' row query, so its text must match the string in the Replace call exactly.
            SQL = " SELECT IsNull(Count(*),0) FROM tblCustomerRecipeIdentifiers  WHERE CustomerGroupId = " & CustomerGroupId.ToString
            SQL &= " AND RTrim(UPC) = @UPC "
            ' The one @UPC parameter stays on Cmd and serves every count query and the final read.
            ' The argument is trimmed on both sides but the column only on the right, so " 0123 "
            ' matches a stored "0123  " but not a stored " 0123".
            Cmd.Parameters.AddWithValue("@UPC", UPC.Trim())

            Cmd.CommandText = SQL
            ' The first count uses every filter whose id is above -1, the tightest possible match.
            Cmd.CommandText += IIf(CustomerId > -1, " AND CustomerId = " & CustomerId.ToString, "")
            Cmd.CommandText += IIf(EdiInternalVendorAccountId > -1, " AND EDIInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString, "")
            Dim cnt As Object = Cmd.ExecuteScalar

            ' When neither id is given the first count already used group and UPC alone, so no
            ' branch below runs, and a zero count leads to a read that finds nothing.
            If Integer.Parse(cnt) = 0 Then
                ' With both ids set the fallback order is vendor account alone, then customer
                ' alone, then group and UPC alone, and the first filter with a nonzero count stays
                ' in CommandText. Example: CustomerId 12 and vendor 5, with no row for both but
                ' one row for vendor 5: the vendor-only count is 1, so the final read filters by
                ' vendor 5 and ignores the customer.
                If CustomerId > -1 AndAlso EdiInternalVendorAccountId > -1 Then
                    Cmd.CommandText = SQL
                    Cmd.CommandText += " AND EDIInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString
                    cnt = Cmd.ExecuteScalar

                    If Integer.Parse(cnt) = 0 Then
                        Cmd.CommandText = SQL
                        Cmd.CommandText += " AND CustomerId = " & CustomerId.ToString
                        cnt = Cmd.ExecuteScalar

                        If Integer.Parse(cnt) = 0 Then
                            ' No narrower filter matched, so the read falls back to group and UPC
                            ' alone and may still find no row.
                            Cmd.CommandText = SQL
                        End If
                    End If
                ElseIf EdiInternalVendorAccountId > -1 Then
                    ' The first count already used this vendor filter, so this repeats it before
                    ' falling back to group and UPC alone.
                    Cmd.CommandText = SQL
                    Cmd.CommandText += " AND EDIInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString
                    cnt = Cmd.ExecuteScalar

                    If Integer.Parse(cnt) = 0 Then
                        Cmd.CommandText = SQL
                    End If
                ElseIf CustomerId > -1 Then
                    ' Same pattern as the vendor branch, keyed on the customer.
                    Cmd.CommandText = SQL
                    Cmd.CommandText += " AND CustomerId = " & CustomerId.ToString
                    cnt = Cmd.ExecuteScalar

                    If Integer.Parse(cnt) = 0 Then
                        Cmd.CommandText = SQL
                    End If
                End If
            End If

            ' Replacing the count expression gives SELECT * with the same WHERE clause and
            ' parameter as the last count that ran.
            Cmd.CommandText = Cmd.CommandText.Replace("IsNull(Count(*),0)", "*")
            Reader = Cmd.ExecuteReader
            ' Only the first row the reader yields is loaded; with no ORDER BY the query does not
            ' fix which of several matching rows that is.
            If Reader.Read Then
                returnValue = LoadCustomerRecipeIdentifier(Reader)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection it reads from.
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Cmd.Connection.Close()
            Cmd.Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Uses the same filter selection as GetCustomerRecipeIdentifierByUPC but loads every row of
    ''' the chosen filter, returning an empty list, never Nothing, when nothing matches.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiersByUPC(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer, ByVal EdiInternalVendorAccountId As Integer, ByVal UPC As String) As List(Of CustomerRecipeIdentifier)
        Dim Cmd As New SqlClient.SqlCommand
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim returnValue As List(Of CustomerRecipeIdentifier) = New List(Of CustomerRecipeIdentifier)

        Cmd.Connection = New SqlClient.SqlConnection(ConnString)
        Cmd.Connection.Open()

        Try
            Dim SQL As String

            SQL = " SELECT IsNull(Count(*),0) FROM tblCustomerRecipeIdentifiers  WHERE CustomerGroupId = " & CustomerGroupId.ToString
            SQL &= " AND RTrim(UPC) = @UPC "
            Cmd.Parameters.AddWithValue("@UPC", UPC.Trim())

            Cmd.CommandText = SQL
            Cmd.CommandText += IIf(CustomerId > -1, " AND CustomerId = " & CustomerId.ToString, "")
            Cmd.CommandText += IIf(EdiInternalVendorAccountId > -1, " AND EDIInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString, "")
            Dim cnt As Object = Cmd.ExecuteScalar

            If Integer.Parse(cnt) = 0 Then
                If CustomerId > -1 AndAlso EdiInternalVendorAccountId > -1 Then
                    Cmd.CommandText = SQL
                    Cmd.CommandText += " AND EDIInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString
                    cnt = Cmd.ExecuteScalar

                    If Integer.Parse(cnt) = 0 Then
                        Cmd.CommandText = SQL
                        Cmd.CommandText += " AND CustomerId = " & CustomerId.ToString
                        cnt = Cmd.ExecuteScalar

                        If Integer.Parse(cnt) = 0 Then
                            Cmd.CommandText = SQL
                        End If
                    End If
                ElseIf EdiInternalVendorAccountId > -1 Then
                    Cmd.CommandText = SQL
                    Cmd.CommandText += " AND EDIInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString
                    cnt = Cmd.ExecuteScalar

                    If Integer.Parse(cnt) = 0 Then
                        Cmd.CommandText = SQL
                    End If
                ElseIf CustomerId > -1 Then
                    Cmd.CommandText = SQL
                    Cmd.CommandText += " AND CustomerId = " & CustomerId.ToString
                    cnt = Cmd.ExecuteScalar

                    If Integer.Parse(cnt) = 0 Then
                        Cmd.CommandText = SQL
                    End If
                End If
            End If

            Cmd.CommandText = Cmd.CommandText.Replace("IsNull(Count(*),0)", "*")
            Reader = Cmd.ExecuteReader
            ' Each row triggers further lookups inside LoadCustomerRecipeIdentifier, including its
            ' children.
            While Reader.Read
                returnValue.Add(LoadCustomerRecipeIdentifier(Reader))
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Cmd.Connection.Close()
            Cmd.Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Finds the top-level identifier for a group, vendor account and UPC, with no fallback to
    ''' wider filters.
    ''' </summary>
    Public Function GetMainCustomerRecipeIdentifierByVendorAccountAndUpc(ByVal CustomerGroupId As Integer, ByVal EdiInternalVendorAccountId As Integer, ByVal UPC As String) As CustomerRecipeIdentifier
        Dim Cmd As New SqlClient.SqlCommand
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim returnValue As CustomerRecipeIdentifier = Nothing

        Cmd.Connection = New SqlClient.SqlConnection(ConnString)
        Cmd.Connection.Open()

        Try
            Dim SQL As String

            SQL = " SELECT * FROM tblCustomerRecipeIdentifiers  WHERE CustomerGroupId = " & CustomerGroupId.ToString
            ' The vendor account is always filtered, so -1 does not mean any account here and
            ' matches only rows stored with that value.
            SQL &= " AND EdiInternalVendorAccountId = " & EdiInternalVendorAccountId.ToString
            SQL &= " AND RTrim(UPC) = @UPC "
            ' Rows with a parent are children; only rows with no parent count as main.
            SQL &= " AND ParentCustomerRecipeIdentifierId Is Null "
            Cmd.Parameters.AddWithValue("@UPC", UPC.Trim())

            Cmd.CommandText = SQL
            Reader = Cmd.ExecuteReader
            ' Returns Nothing when no row matches; otherwise the first row is loaded, and a second matching row throws.
            If Reader.Read Then
                returnValue = LoadCustomerRecipeIdentifier(Reader)
            End If
            If Reader.Read Then
                Throw New Exception("There are more than one recipe identifier. [GetMainCustomerRecipeIdentifierByVendroAccountAndUPC(" & UPC.Trim & ")]")
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Cmd.Connection.Close()
            Cmd.Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Builds one entity from the current reader row. The row must carry every column read here by
    ''' name except Weight and Stock, since reading a missing column by name throws.
    ''' </summary>
    Protected Function LoadCustomerRecipeIdentifier(ByVal DataReader As IDataReader) As CustomerRecipeIdentifier
        ' A products manager on the same connection string serves both the product model check and
        ' the product lookup.
        Dim DBManagerProducts As New DBManagerProducts(ConnString)
        Dim returnValue As New CustomerRecipeIdentifier

        returnValue.Id = CInt(Cast(DataReader("CustomerRecipeIdentifierId"), TypeCode.Int32, False))

        ' Nullable foreign keys are checked for DBNull first, so the related object keeps its
        ' default when the column is null.
        If Not DataReader("CustomerId") Is DBNull.Value Then
            returnValue.Customer = CType(GetThinCustomer(DataReader("CustomerId")), ThinCustomer)
        End If

        If Not DataReader("CustomerGroupId") Is DBNull.Value Then
            returnValue.CustomerGroup = GetThinCustomerGroup(CInt(DataReader("CustomerGroupId")))
        End If

        If Not DataReader("CustomerGroupUPCProductId") Is DBNull.Value Then
            returnValue.UPCProduct = GetThinCustomerGroupUPCProduct(CInt(DataReader("CustomerGroupUPCProductId")))
        End If

        ' Under the New product model RecipeId is always loaded as a thin product; under any other
        ' model combo rows load a thin product and the rest load a recipe cast to ThinProduct.
        Select Case DBManagerProducts.GetActiveProductModel()
            Case ActiveProductModel.New
                returnValue.Product = DBManagerProducts.GetThinProduct(DataReader("RecipeId"))
            Case Else
                ' IsCombo is read raw here, before the Cast applied to it further down.
                If DataReader("IsCombo") = True Then
                    returnValue.Product = DBManagerProducts.GetThinProduct(DataReader("RecipeId"))
                Else
                    returnValue.Product = CType(DBManagerProducts.GetRecipe(CInt(DataReader("RecipeId")), False), ThinProduct)
                End If
        End Select

        returnValue.Slot = CStr(Cast(DataReader("Slot"), TypeCode.String, False))
        returnValue.UPC = CStr(Cast(DataReader("UPC"), TypeCode.String, False))
        returnValue.Name = CStr(Cast(DataReader("Name"), TypeCode.String, False))
        returnValue.RetailPrice = CStr(Cast(DataReader("RetailPrice"), TypeCode.String, False))
        returnValue.DefaultPack = CInt(Cast(DataReader("DefaultPack"), TypeCode.Int32, False))
        returnValue.DefaultBoxCode = CStr(Cast(DataReader("DefaultBoxCode"), TypeCode.String, False))
        returnValue.FinalPrice = CDec(Cast(DataReader("FinalPrice"), TypeCode.Decimal, False))
        returnValue.UPCComments = CStr(Cast(DataReader("UPCComments"), TypeCode.String, False))
        returnValue.VarianceDays = CInt(Cast(DataReader("VarianceDays"), TypeCode.Int32, False))
        returnValue.Price = CDec(Cast(DataReader("Price"), TypeCode.Decimal, False))
        returnValue.ParentCustomerRecipeIdentifierId = CInt(Cast(DataReader("ParentCustomerRecipeIdentifierId"), TypeCode.Int32, False))
        returnValue.ComboId = CInt(Cast(DataReader("ComboId"), TypeCode.Int32, False))
        returnValue.IsCombo = CBool(Cast(DataReader("IsCombo"), TypeCode.Boolean, False))

        If Not DataReader("CustomerGroupProductCategoryItemId") Is DBNull.Value Then
            returnValue.CategoryItem = GetThinCustomerGroupProductCategoryItem(CInt(DataReader("CustomerGroupProductCategoryItemId")))
        End If

        returnValue.EdiInternalVendorAccountId = CInt(Cast(DataReader("EDIInternalVendorAccountId"), TypeCode.Int32, False))
        ' Children are fetched by this row's Id, adding a lookup for every row loaded.
        returnValue.Children = GetCustomerRecipeIdentifiersChildren(returnValue.Id)
        returnValue.ItemNumber = CStr(Cast(DataReader("ItemNumber"), TypeCode.String, False))

        'The Weight and Stock columns are only read when the source returns them.
        If DataReader.GetSchemaTable().Select("ColumnName='Weight'").Length > 0 Then
            returnValue.Weight = Cast(DataReader("Weight"), TypeCode.Decimal, True)
        End If

        If DataReader.GetSchemaTable().Select("ColumnName='Stock'").Length > 0 Then
            returnValue.Stock = Cast(DataReader("Stock"), TypeCode.Int32, True)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Inserts when Id is -1, otherwise updates the row with that Id, and returns the same object,
    ''' with Id set after an insert. Only the columns named in the INSERT and UPDATE are written, so
    ''' fields such as Name, Price, ComboId and EdiInternalVendorAccountId are not saved here.
    ''' </summary>
    Public Function SaveCustomerRecipeIdentifier(ByVal CustomerRecipeIdentifier As CustomerRecipeIdentifier) As CustomerRecipeIdentifier
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim found As Integer
        Dim SQL As String
        Conn.Open()
        Cmd.Connection = Conn
        Try
            ' The duplicate count runs on the same command before either branch; only the insert
            ' path uses this first count.
            found = CountSavedCustomerRecipeIdentifier(CustomerRecipeIdentifier, Cmd, Nothing)
            If CustomerRecipeIdentifier.Id = -1 Then
                If found >= 1 Then
                    ' Any existing match blocks an insert, and the message reads the product type
                    ' code and product Id, so Product and its ProductType must be set.
                    Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Product.ProductType.Code.ToString & " " & CustomerRecipeIdentifier.Product.Id.ToString & ".")
                Else
                    SQL = "INSERT INTO tblCustomerRecipeIdentifiers (CustomerId, CustomerGroupId, RecipeId, IsCombo, Slot, UPC, RetailPrice, CustomerGroupUPCProductId, UPCComments, VarianceDays) VALUES("
                    ' A Customer, CustomerGroup or UPCProduct of Nothing is stored as NULL.
                    If Not CustomerRecipeIdentifier.Customer Is Nothing Then
                        SQL &= CustomerRecipeIdentifier.Customer.Id.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If
                    If Not CustomerRecipeIdentifier.CustomerGroup Is Nothing Then
                        SQL &= CustomerRecipeIdentifier.CustomerGroup.Id.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If
                    ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and False
                    ' into 0.
                    SQL &= CustomerRecipeIdentifier.Product.Id.ToString & "," & Math.Abs(CInt(CustomerRecipeIdentifier.Product.IsCombo)).ToString & ","
                    SQL &= FormatSQLString(CustomerRecipeIdentifier.Slot) & ","
                    SQL &= FormatSQLString(CustomerRecipeIdentifier.UPC) & ","
                    SQL &= FormatSQLString(CustomerRecipeIdentifier.RetailPrice) & ","
                    If Not CustomerRecipeIdentifier.UPCProduct Is Nothing Then
                        SQL &= CustomerRecipeIdentifier.UPCProduct.Id.ToString & ","
                    Else
                        SQL &= "NULL,"
                    End If
                    SQL &= FormatSQLString(CustomerRecipeIdentifier.UPCComments) & ","
                    ' A VarianceDays of -1 marks no value and is stored as NULL.
                    If CustomerRecipeIdentifier.VarianceDays <> -1 Then
                        SQL &= FormatSQLString(CustomerRecipeIdentifier.VarianceDays) & ")"
                    Else
                        SQL &= "NULL)"
                    End If
                    Cmd.CommandText = SQL
                    Cmd.ExecuteNonQuery()
                    ' @@IDENTITY is read on the same connection right after the insert, giving the
                    ' identity value just generated there, which becomes the object's Id.
                    Cmd.CommandText = "SELECT @@IDENTITY"
                    CustomerRecipeIdentifier.Id = Integer.Parse(Cmd.ExecuteScalar)
                End If
            Else
                SQL = "UPDATE tblCustomerRecipeIdentifiers SET "
                If Not CustomerRecipeIdentifier.Customer Is Nothing Then
                    SQL &= "CustomerId = " & CustomerRecipeIdentifier.Customer.Id.ToString & ","
                Else
                    SQL &= "CustomerId = NULL,"
                End If
                If Not CustomerRecipeIdentifier.CustomerGroup Is Nothing Then
                    SQL &= "CustomerGroupId = " & CustomerRecipeIdentifier.CustomerGroup.Id.ToString & ","
                Else
                    SQL &= "CustomerGroupId = NULL,"
                End If
                SQL &= "RecipeId = " & CustomerRecipeIdentifier.Product.Id.ToString & ","
                SQL &= "IsCombo = " & Math.Abs(CInt(CustomerRecipeIdentifier.Product.IsCombo)).ToString & ","
                SQL &= "Slot = " & FormatSQLString(CustomerRecipeIdentifier.Slot) & ","
                SQL &= "UPC = " & FormatSQLString(CustomerRecipeIdentifier.UPC) & ","
                SQL &= "RetailPrice = " & FormatSQLString(CustomerRecipeIdentifier.RetailPrice) & ","
                If Not CustomerRecipeIdentifier.UPCProduct Is Nothing Then
                    SQL &= "CustomerGroupUPCProductId = " & CustomerRecipeIdentifier.UPCProduct.Id.ToString & ","
                Else
                    SQL &= "CustomerGroupUPCProductId = NULL,"
                End If
                SQL &= " UPCComments = " & FormatSQLString(CustomerRecipeIdentifier.UPCComments) & ","
                If CustomerRecipeIdentifier.VarianceDays <> -1 Then
                    SQL &= " VarianceDays = " & FormatSQLString(CustomerRecipeIdentifier.VarianceDays) & ""
                Else
                    SQL &= " VarianceDays = NULL"
                End If
                SQL &= " WHERE CustomerRecipeIdentifierId = " & CustomerRecipeIdentifier.Id.ToString
                Cmd.CommandText = SQL
                Cmd.ExecuteNonQuery()
                ' The count is taken again after the UPDATE, when the updated row itself counts as
                ' one match, so only a count above 1 means another row matches.
                found = CountSavedCustomerRecipeIdentifier(CustomerRecipeIdentifier, Cmd, Nothing)
                If found > 1 Then
                    Throw New Exception("Error: Recipe Identifier already exists for " & CustomerRecipeIdentifier.Product.ProductType.Code.ToString & " " & CustomerRecipeIdentifier.Product.Id.ToString & ".")
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Conn and Cmd are released whether the save succeeded or threw.
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try
        Return CustomerRecipeIdentifier
    End Function

End Class
