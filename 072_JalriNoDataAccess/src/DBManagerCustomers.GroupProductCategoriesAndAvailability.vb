' Loads and saves the customer-group tables for product categories, category items, UPC products
' and special-order product availability through ADO.NET SqlClient. Each Get function opens its
' own connection on ConnString, builds a SELECT from an integer key, and passes each row to a Load
' function that copies the columns into a thin entity. Load functions resolve foreign keys by
' calling other Get functions, so a UPC product pulls its category item and that item pulls its
' category, each on a fresh connection while the outer reader stays open. Saving availability runs
' the duplicate check and the insert or update inside one transaction, and delete removes one row
' by id.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.DataAccess

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region "ThinCustomerGroupProductCategory"

    ''' <summary>
    ''' Returns the category whose id matches, or Nothing when no row matches, because the function
    ''' then ends without reaching a Return. The Return expression is evaluated before the Finally
    ''' runs, so the Load call reads the row while the reader is still open.
    ''' </summary>
    Public Function GetThinCustomerGroupProductCategory(CustomerGroupProductCategoryId As Integer) As ThinCustomerGroupProductCategory

        ' The reader is declared without a value so the Finally can tell whether ExecuteReader
        ' ever assigned it; if ExecuteReader throws, the reader is still Nothing and only the
        ' connection and command are released.
        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        ' The key is an Integer, so its text form is a plain number and the WHERE clause compares
        ' against a numeric literal.
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupProductCategories WHERE CustomerGroupProductCategoryId = " & CustomerGroupProductCategoryId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            If SqlDataReader.Read Then

                Return LoadThinCustomerGroupProductCategory(SqlDataReader)
            End If
        Catch err As Exception
            ' The Catch only passes the exception on to the caller; all cleanup happens in the
            ' Finally, which runs on success, on an early Return and on error.
            Throw err
        Finally
            ' IsClosed is checked so a reader that has already been closed is not closed twice.
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps the current reader row into a ThinCustomerGroupProductCategory. It creates new
    ''' DBManagerCustomers and DBManagerProducts on the same connection string to resolve the group
    ''' and product columns, and these lookups run while the caller's reader is still positioned on
    ''' this row.
    ''' </summary>
    Private Function LoadThinCustomerGroupProductCategory(DataReader As IDataReader) As ThinCustomerGroupProductCategory

        Dim DBManagerCustomers As New DBManagerCustomers(ConnString), DbManagerProducts As New Products.DataAccess.DBManagerProducts(ConnString)

        Dim ThinCustomerGroupProductCategory As New ThinCustomerGroupProductCategory

        With ThinCustomerGroupProductCategory
            .Id = Cast(DataReader("CustomerGroupProductCategoryId"), TypeCode.Int32, False)
            ' The raw column Object is handed straight to GetThinCustomerGroup, which resolves the
            ' full group with a separate lookup.
            .CustomerGroup = DBManagerCustomers.GetThinCustomerGroup(DataReader("CustomerGroupId"))
            ' The ProductId column is what gets passed to GetProductType, and the result is stored
            ' on ProductType.
            .ProductType = DbManagerProducts.GetProductType(DataReader("ProductId"))
            .Code = Cast(DataReader("Code"), TypeCode.String, False)
            .Name = Cast(DataReader("Name"), TypeCode.String, False)
            ' Price is read as a Single, so fractional prices keep single-precision accuracy only.
            .Price = Cast(DataReader("Price"), TypeCode.Single, False)
        End With

        Return ThinCustomerGroupProductCategory

    End Function

#End Region

#Region "ThinCustomerGroupProductCategoryItem"

    ''' <summary>
    ''' Same single-row pattern as GetThinCustomerGroupProductCategory: Nothing when the id is not
    ''' found, otherwise one loaded item.
    ''' </summary>
    Public Function GetThinCustomerGroupProductCategoryItem(CustomerGroupProductCategoryItemId As Integer) As ThinCustomerGroupProductCategoryItem

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupProductCategoryItems WHERE CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            If SqlDataReader.Read Then

                ' The Load call opens a second connection through
                ' GetThinCustomerGroupProductCategory while this reader is still open on its own
                ' connection.
                Return LoadThinCustomerGroupProductCategoryItem(SqlDataReader)
            End If
        Catch err As Exception
            Throw err
        Finally
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every item of the group in reader order. When no rows match, the list comes back
    ''' empty rather than Nothing.
    ''' </summary>
    Public Function GetThinCustomerGroupProductCategoryItemsByCustomerGroup(CustomerGroupId As Integer) As List(Of ThinCustomerGroupProductCategoryItem)

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        Dim ThinCustomerGroupProductCategoryItems As New List(Of ThinCustomerGroupProductCategoryItem)

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupProductCategoryItems WHERE CustomerGroupId = " & CustomerGroupId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            While SqlDataReader.Read
                ThinCustomerGroupProductCategoryItems.Add(LoadThinCustomerGroupProductCategoryItem(SqlDataReader))
            End While
        Catch err As Exception
            Throw err
        Finally
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try

        Return ThinCustomerGroupProductCategoryItems
    End Function

    ''' <summary>
    ''' Shared by both item Get functions. Each call runs one more query to resolve the parent
    ''' category, so loading n items makes n extra category queries.
    ''' </summary>
    Public Function LoadThinCustomerGroupProductCategoryItem(DataReader As IDataReader) As ThinCustomerGroupProductCategoryItem

        Dim ThinCustomerGroupProductCategoryItem As New ThinCustomerGroupProductCategoryItem

        With ThinCustomerGroupProductCategoryItem
            .Id = Cast(DataReader("CustomerGroupProductCategoryItemId"), TypeCode.Int32, False)
            ' The column value is an Object that is converted implicitly to the Integer parameter,
            ' so a DBNull in CustomerGroupProductCategoryId would make that conversion throw.
            .CustomerGroupProductCategory = GetThinCustomerGroupProductCategory(DataReader("CustomerGroupProductCategoryId"))
            .BuyerItemCode = Cast(DataReader("BuyerItemCode"), TypeCode.String, False)
            .Code = Cast(DataReader("Code"), TypeCode.String, False)
            .Name = Cast(DataReader("Name"), TypeCode.String, False)
            .Price = Cast(DataReader("Price"), TypeCode.Single, False)
        End With

        Return ThinCustomerGroupProductCategoryItem
    End Function

#End Region

#Region "ThinCustomerGroupUPCProduct"

    ''' <summary>
    ''' Returns Nothing when no row has this id, because the function then ends without a Return.
    ''' </summary>
    Public Function GetThinCustomerGroupUPCProduct(CustomerGroupUPCProductId As Integer) As ThinCustomerGroupUPCProduct

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupUPCProducts WHERE CustomerGroupUPCProductId = " & CustomerGroupUPCProductId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            If SqlDataReader.Read Then

                Return LoadThinCustomerGroupUPCProduct(SqlDataReader)
            End If
        Catch err As Exception
            Throw err
        Finally
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every UPC product of one customer group, or an empty list when the group has none.
    ''' </summary>
    Public Function GetThinCustomerGroupUPCProducts(CustomerGroupId As Integer) As List(Of ThinCustomerGroupUPCProduct)

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        Dim ThinCustomerGroupUPCProducts As New List(Of ThinCustomerGroupUPCProduct)

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupUPCProducts WHERE CustomerGroupId = " & CustomerGroupId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            While SqlDataReader.Read
                ThinCustomerGroupUPCProducts.Add(LoadThinCustomerGroupUPCProduct(SqlDataReader))
            End While
        Catch err As Exception
            Throw err
        Finally
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try

        Return ThinCustomerGroupUPCProducts
    End Function

    ''' <summary>
    ''' Same as GetThinCustomerGroupUPCProducts but filtered by the parent category item instead of
    ''' the group.
    ''' </summary>
    Public Function GetThinCustomerGroupUPCProductsByCategoryItem(CustomerGroupProductCategoryItemId As Integer) As List(Of ThinCustomerGroupUPCProduct)

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        Dim ThinCustomerGroupUPCProducts As New List(Of ThinCustomerGroupUPCProduct)

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupUPCProducts WHERE CustomerGroupProductCategoryItemId = " & CustomerGroupProductCategoryItemId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            While SqlDataReader.Read
                ThinCustomerGroupUPCProducts.Add(LoadThinCustomerGroupUPCProduct(SqlDataReader))
            End While
        Catch err As Exception
            Throw err
        Finally
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try

        Return ThinCustomerGroupUPCProducts
    End Function

    ''' <summary>
    ''' Each UPC row resolves its category item, that item resolves its category, and the category
    ''' resolves its group and product type. For a list of 10 UPC products this class alone
    ''' therefore opens 20 extra connections, besides those of the other managers.
    ''' </summary>
    Protected Function LoadThinCustomerGroupUPCProduct(DataReader As IDataReader) As ThinCustomerGroupUPCProduct

        Dim ThinCustomerGroupUPCProduct As New ThinCustomerGroupUPCProduct

        With ThinCustomerGroupUPCProduct
            .Id = Cast(DataReader("CustomerGroupUPCProductId"), TypeCode.Int32, False)
            ' As with the item loader, the column Object is converted implicitly to the Integer
            ' parameter of GetThinCustomerGroupProductCategoryItem.
            .CustomerGroupProductCategoryItem = GetThinCustomerGroupProductCategoryItem(DataReader("CustomerGroupProductCategoryItemId"))
            .UPC = Cast(DataReader("UPC"), TypeCode.String, False)
            .Name = Cast(DataReader("Name"), TypeCode.String, False)
            .Price = Cast(DataReader("Price"), TypeCode.Single, False)
        End With

        Return ThinCustomerGroupUPCProduct
    End Function

#End Region

#Region "CustomerGroupSpecialOrderProductAvailability"

    ''' <summary>
    ''' Returns every availability row stored for the group, each fully resolved by
    ''' LoadCustomerGroupSpecialOrderProductAvailability, or an empty list when there are none.
    ''' </summary>
    Public Function GetCustomerGroupSpecialOrderProductsAvailability(CustomerGroupId As Integer) As List(Of CustomerGroupSpecialOrderProductAvailability)

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand, SqlDataReader As SqlDataReader

        Dim CustomerGroupSpecialOrderProductsAvailability As New List(Of CustomerGroupSpecialOrderProductAvailability)

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "SELECT * FROM tblCustomerGroupSpecialOrderProductsAvailability WHERE CustomerGroupId = " & CustomerGroupId.ToString

        Try
            SqlDataReader = SqlCommand.ExecuteReader()

            While SqlDataReader.Read
                CustomerGroupSpecialOrderProductsAvailability.Add(LoadCustomerGroupSpecialOrderProductAvailability(SqlDataReader))
            End While
        Catch err As Exception
            Throw err
        Finally
            If SqlDataReader IsNot Nothing AndAlso SqlDataReader.IsClosed = False Then
                SqlDataReader.Close()
                SqlDataReader.Dispose()
            End If

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try

        Return CustomerGroupSpecialOrderProductsAvailability
    End Function

    ''' <summary>
    ''' Reads from qryCustomerGroupSpecialOrderProductsAvailability rather than the table and keeps
    ''' only rows whose CustomerId is NULL. The result comes back as an untyped DataTable from the
    ''' base class GetDataTable, not as entities.
    ''' </summary>
    Public Function GetCustomerGroupSpecialOrderProductsAvailabilityDataTable(CustomerGroupId As Integer) As DataTable
        Dim qry As String = ""

        qry = "SELECT * FROM qryCustomerGroupSpecialOrderProductsAvailability WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND CustomerId IS NULL"

        Return MyBase.GetDataTable(qry)
    End Function

    ''' <summary>
    ''' Builds one availability entity from the current row. The group and recipe identifier come
    ''' through a new DBManagerCustomers, and the flower color comes through a new DBManagerFlowers.
    ''' </summary>
    Protected Function LoadCustomerGroupSpecialOrderProductAvailability(DataReader As IDataReader) As CustomerGroupSpecialOrderProductAvailability

        Dim DBManagerCustomers As New DBManagerCustomers(ConnString), DBManagerFlowers As New DBManagerFlowers(ConnString)

        Dim CustomerGroupSpecialOrderProductAvailability As New CustomerGroupSpecialOrderProductAvailability

        With CustomerGroupSpecialOrderProductAvailability
            .Id = Cast(DataReader("CustomerGroupSpecialOrderProductAvailabilityId"), TypeCode.Int32, False)
            .CustomerGroup = DBManagerCustomers.GetThinCustomerGroup(DataReader("CustomerGroupId"))
            ' The recipe identifier is found from the group id and the trimmed UPC text. The two
            ' -1 arguments are passed as they stand.
            .CustomerRecipeIdentifier = DBManagerCustomers.GetCustomerRecipeIdentifierByUPC(DataReader("CustomerGroupId"), -1, -1, DataReader("UPC").ToString.Trim)
            ' FlowerColor is set only when the column holds a value, so a NULL column leaves it
            ' Nothing. SaveCustomerGroupSpecialOrderProductAvailability reads Nothing back as
            ' FlowerColorId NULL, so a loaded row saves back to the same color state.
            If Not DataReader("FlowerColorId") Is DBNull.Value Then .FlowerColor = DBManagerFlowers.GetThinFlowerColor(DataReader("FlowerColorId"))
            .DateFrom = Cast(DataReader("DateFrom"), TypeCode.DateTime, False)
            .DateTo = Cast(DataReader("DateTo"), TypeCode.DateTime, False)

        End With

        Return CustomerGroupSpecialOrderProductAvailability
    End Function


    ''' <summary>
    ''' Inserts when Id is -1 and updates otherwise, all inside one transaction. No two rows may
    ''' share the same group, UPC, DateFrom, DateTo and flower color, where a missing color matches
    ''' only other missing colors. On success it returns the same instance passed in, with Id filled
    ''' after an insert.
    ''' </summary>
    Public Function SaveCustomerGroupSpecialOrderProductAvailability(CustomerGroupSpecialOrderProductAvailability As CustomerGroupSpecialOrderProductAvailability) As CustomerGroupSpecialOrderProductAvailability

        Dim SqlConnection As New SqlConnection(ConnString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction

        'Open Connection 
        SqlConnection.Open()

        'Begin transaction 
        SqlTransaction = SqlConnection.BeginTransaction

        SqlCommand.Connection = SqlConnection
        ' The command must be enlisted in the transaction opened on its connection, or SqlClient
        ' refuses to run it.
        SqlCommand.Transaction = SqlTransaction

        Try
            ' UPC is the one parameterised value. The parameter stays in the collection while
            ' CommandText changes, so the COUNT, the INSERT or UPDATE and the second COUNT all
            ' reuse it.
            SqlCommand.Parameters.AddWithValue("@UPC", CustomerGroupSpecialOrderProductAvailability.CustomerRecipeIdentifier.UPC)

            SqlCommand.CommandText = " SELECT COUNT(*) FROM tblCustomerGroupSpecialOrderProductsAvailability WHERE " &
                                     " CustomerGroupId = " & CustomerGroupSpecialOrderProductAvailability.CustomerGroup.Id.ToString & " AND " &
                                     " UPC = @UPC AND " &
                                     " DateFrom = " & FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateFrom) & " AND " &
                                     " DateTo = " & FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateTo)
            ' A missing color is matched with IS NULL, because an equality test against NULL
            ' matches no rows in SQL comparisons.
            If CustomerGroupSpecialOrderProductAvailability.FlowerColor IsNot Nothing Then
                SqlCommand.CommandText &= " AND FlowerColorId = " & CustomerGroupSpecialOrderProductAvailability.FlowerColor.Id.ToString
            Else
                SqlCommand.CommandText &= " AND FlowerColorId IS NULL"
            End If

            ' ExecuteScalar returns the COUNT as an Object, which is converted implicitly to
            ' Integer.
            Dim Exists As Integer = SqlCommand.ExecuteScalar()

            ' An Id of -1 marks an entity that has not been stored yet.
            If CustomerGroupSpecialOrderProductAvailability.Id = -1 Then
                ' Throwing inside the Try lands in the Catch, which rolls back before rethrowing,
                ' so nothing is written.
                If Exists >= 1 Then Throw New Exception("Error: Availability already exists.")

                ' Formatting with "yyyyMMdd" keeps only year, month and day, so any time of
                ' day on DateFrom or DateTo is not stored.
                SqlCommand.CommandText = "INSERT INTO tblCustomerGroupSpecialOrderProductsAvailability (CustomerGroupId, UPC, DateFrom, DateTo, FlowerColorId) " &
                                         "VALUES(" & CustomerGroupSpecialOrderProductAvailability.CustomerGroup.Id.ToString & "," &
                                                     "@UPC," &
                                                     FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & "," &
                                                     FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","
                If CustomerGroupSpecialOrderProductAvailability.FlowerColor IsNot Nothing Then
                    SqlCommand.CommandText &= CustomerGroupSpecialOrderProductAvailability.FlowerColor.Id.ToString & ")"
                Else
                    SqlCommand.CommandText &= "NULL)"
                End If

                SqlCommand.ExecuteNonQuery()

                ' @@IDENTITY is read on the same connection and transaction right after the
                ' INSERT, and the new key is written back onto the passed entity.
                SqlCommand.CommandText = "SELECT @@IDENTITY"
                CustomerGroupSpecialOrderProductAvailability.Id = Integer.Parse(SqlCommand.ExecuteScalar())

            Else
                ' Every column is rewritten, including CustomerGroupId, so moving a row to another
                ' group goes through this branch.
                SqlCommand.CommandText = "UPDATE tblCustomerGroupSpecialOrderProductsAvailability SET " &
                                         " CustomerGroupId = " & CustomerGroupSpecialOrderProductAvailability.CustomerGroup.Id.ToString & "," &
                                         " UPC = @UPC," &
                                         " DateFrom = " & FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & "," &
                                         " DateTo = " & FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & ","

                If CustomerGroupSpecialOrderProductAvailability.FlowerColor IsNot Nothing Then
                    SqlCommand.CommandText &= "FlowerColorId = " & CustomerGroupSpecialOrderProductAvailability.FlowerColor.Id.ToString
                Else
                    ' Inside SET, "= NULL" assigns NULL, unlike the IS NULL test needed in the
                    ' WHERE clauses.
                    SqlCommand.CommandText &= "FlowerColorId = NULL"
                End If

                SqlCommand.CommandText &= " WHERE CustomerGroupSpecialOrderProductAvailabilityId = " & CustomerGroupSpecialOrderProductAvailability.Id.ToString

                SqlCommand.ExecuteNonQuery()

                ' This duplicate check runs after the UPDATE, so the updated row counts itself. A
                ' count of 1 means only this row has the combination. For example, editing a row
                ' so it matches another existing row gives a count of 2, which throws and rolls
                ' back the update.
                SqlCommand.CommandText = " SELECT COUNT(*) FROM tblCustomerGroupSpecialOrderProductsAvailability WHERE " &
                                           " CustomerGroupId = " & CustomerGroupSpecialOrderProductAvailability.CustomerGroup.Id.ToString & " AND " &
                                           " UPC = @UPC AND " &
                                           " DateFrom = " & FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateFrom) & " AND " &
                                           " DateTo = " & FormatSQLString(CustomerGroupSpecialOrderProductAvailability.DateTo)
                If CustomerGroupSpecialOrderProductAvailability.FlowerColor IsNot Nothing Then
                    SqlCommand.CommandText &= " AND FlowerColorId = " & CustomerGroupSpecialOrderProductAvailability.FlowerColor.Id.ToString
                Else
                    SqlCommand.CommandText &= " AND FlowerColorId IS NULL"
                End If
                Exists = SqlCommand.ExecuteScalar()
                If Exists > 1 Then Throw New Exception("Error: Availability already exists.")

            End If

            ' Commit is reached only after the duplicate checks pass, so either the write and its
            ' check both persist or neither does.
            SqlTransaction.Commit()

        Catch err As Exception
            ' Rollback undoes the INSERT or UPDATE. The exception is then rethrown, so the caller
            ' never gets back a half-saved entity.
            SqlTransaction.Rollback()
            Throw err
        Finally

            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
            ' The transaction is disposed in the Finally on both the commit and the rollback
            ' paths.
            SqlTransaction.Dispose()
        End Try

        Return CustomerGroupSpecialOrderProductAvailability
    End Function

    ''' <summary>
    ''' Deletes one availability row by id. The affected-row count is ignored, so an id that matches
    ''' no row completes without error.
    ''' </summary>
    Public Sub DeleteCustomerGroupSpecialOrderProductsAvailability(CustomerGroupSpecialOrderProductsAvailabilityId As Integer)

        Dim SqlConnection As New SqlConnection(ConnString), SqlCommand As New SqlCommand

        SqlConnection.Open()

        SqlCommand.Connection = SqlConnection
        SqlCommand.CommandText = "DELETE FROM tblCustomerGroupSpecialOrderProductsAvailability WHERE CustomerGroupSpecialOrderProductAvailabilityId = " & CustomerGroupSpecialOrderProductsAvailabilityId.ToString

        Try
            SqlCommand.ExecuteNonQuery()
        Catch err As Exception
            Throw err
        Finally
            SqlConnection.Close()
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Sub

#End Region

End Class
