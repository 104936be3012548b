' Partial DBManagerCustomers methods that build SQL text by concatenation and run it against the
' customer recipe identifier, daily contribution, customer group, box and code tables.
' AutoFillCustomerRecipeIdentifiers writes an UPDATE holding only the non-empty field arguments,
' runs it in a local transaction, then hands the same command to
' CountRecordsInCustomerRecipeIdentifiers, so the count sees the uncommitted update before the
' commit. SaveMultilineAutoFillCustomerRecipeIdentifiers builds CustomerRecipeIdentifier objects
' for each listed customer, plus one per component when the product is a combo, and saves the
' whole list through SaveCurrentCustomerRecipeIdentifiers in a single call. Customer id lists go
' through ToSafeSqlIdList, which keeps only the integer parts. The other methods each open and
' dispose their own connection per call or go through the base class helpers.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text
Imports JalriNo.Common.DataAccess
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports GalviNor.Core.Win.DataAccess.AzureBaseDbManager
Imports GalviNor.Core.Win.DataAccess
Imports LZStringCSharp
Imports Newtonsoft.Json


Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region " Methods "
    ''' <summary>
    ''' Autofill identifiers for the customer
    ''' </summary>
    ''' <returns>number of records matching the given parameters after the update</returns>
    Public Function AutoFillCustomerRecipeIdentifiers(ByVal CustomerGroupId As Integer, ByVal CustomerIds As String,
                                                           ByVal Slot As String, ByVal UPC As String, ByVal Price As String,
                                                           ByVal RetailPrice As String,
                                                           ByVal Pack As String, ByVal RecipeName As String, ByVal EDIVendorAccountNumber As Integer,
                                                           ByVal UPCComments As String,
                                                           ByVal ItemNumber As String, VarDays As String) As Integer
        ' This connection owns the transaction that both the update and the later count run in, so
        ' it stays open until the Finally block.
        Dim DBConnection As New SqlConnection(Me.ConnString) 'use it to set connection for transaction use
        Dim Command As New SqlCommand
        Dim DBTransaction As SqlTransaction
        Dim RetVal As Integer
        Dim QueryString As String, FieldsString As String, ConditionString As String
        ' DBCustomerId gets a value only when CustomerIds is exactly "-1"; it then filters on
        ' CustomerId IS NULL instead of building an IN list.
        Dim DBCustomerId As Integer? = Nothing 'I use nullable type to tell is the customer is not set
        Dim FinalPrice As Decimal

        If CustomerIds = "-1" Then
            DBCustomerId = -1
        End If

        Try
            DBConnection.Open()
            ' The transaction starts before any SQL runs, so a failed update or count can be
            ' rolled back as a whole.
            DBTransaction = DBConnection.BeginTransaction()
            'set the transaction and connection to command
            Command.Connection = DBConnection
            ' SqlClient requires a command on a connection with a pending local transaction to
            ' carry that transaction, otherwise ExecuteNonQuery throws.
            Command.Transaction = DBTransaction

            'generate Fields String
            FieldsString = " UPDATE tblCustomerRecipeIdentifiers SET "

            ' Each non-empty argument appends "column = value," so blank arguments leave their
            ' columns unchanged. CType to Decimal throws on text that is not a number, and the
            ' Catch then rolls back and rethrows.
            If Price <> "" Then
                FinalPrice = CType(Price, Decimal)
                FieldsString = FieldsString +
                               " Price = " + Me.FormatSQLString(Price) + ","
            End If
            ' RetailPrice is written to both the RetailPrice and FinalPrice columns; when Price
            ' and RetailPrice are both given, the local FinalPrice ends up holding the RetailPrice
            ' value.
            If RetailPrice <> "" Then
                FinalPrice = CType(RetailPrice, Decimal)
                FieldsString = FieldsString +
                               " RetailPrice = " + Me.FormatSQLString(RetailPrice) + ","
                FieldsString = FieldsString +
                               " FinalPrice = " + Me.FormatSQLString(RetailPrice) + ","
            End If

            If RecipeName <> "" Then
                FieldsString = FieldsString +
                               " Name = " + Me.FormatSQLString(RecipeName) + ","
            End If
            ' Pack is converted to Integer and written unquoted via ToString, so only integer text
            ' reaches the query, e.g. "12" gives " DefaultPack = 12,".
            If Pack <> "" Then
                Dim packs As Integer = CType(Pack, Integer)
                FieldsString = FieldsString +
                               " DefaultPack = " + packs.ToString() + ","
            End If

            If UPCComments <> "" Then
                FieldsString = FieldsString +
                               " UPCComments = " + Me.FormatSQLString(UPCComments) + ","
            End If

            If ItemNumber <> "" Then
                FieldsString = FieldsString +
                               " ItemNumber = " + Me.FormatSQLString(ItemNumber) + ","
            End If

            ' VarDays follows the same rule as Pack and is written to the VarianceDays column as
            ' an unquoted integer.
            If VarDays <> "" Then
                Dim days As Integer = CType(VarDays, Integer)
                FieldsString = FieldsString +
                               " VarianceDays = " + days.ToString() + ","
            End If

            ' remove the last comma in the query
            FieldsString = FieldsString.Substring(0, FieldsString.Length - 1)
            'generate condition string
            ConditionString = " WHERE CustomerGroupId = " +
                              Me.FormatSQLString(CustomerGroupId)
            ' The customer filter takes one of three forms: "-1" gives "AND CustomerId IS NULL",
            ' "3,7" gives "AND CustomerId IN (3,7)", and "3,-1" gives "AND (CustomerId IN (3,-1)
            ' or CustomerId IS NULL )", which matches customer 3 and the rows with no customer.
            If DBCustomerId IsNot Nothing Then
                ConditionString += " AND CustomerId IS NULL "
            Else
                If CustomerIds.Contains("-1") Then
                    ConditionString = ConditionString + " AND (CustomerId IN (" + ToSafeSqlIdList(CustomerIds) + ")"
                    ConditionString = ConditionString + " or  CustomerId IS NULL )"
                Else
                    ConditionString = ConditionString +
                                             " AND CustomerId IN (" + ToSafeSqlIdList(CustomerIds) + ")"
                End If

            End If

            ' Slot and UPC each narrow the match when non-empty; the If chain gives the same
            ' result as two separate checks.
            If Slot <> "" AndAlso UPC <> "" Then
                ConditionString += " AND Slot = " + Me.FormatSQLString(Slot) +
                                              " AND UPC = " + Me.FormatSQLString(UPC)
            ElseIf Slot <> "" Then
                ConditionString += " AND Slot = " + Me.FormatSQLString(Slot)
            ElseIf UPC <> "" Then
                ConditionString += " AND UPC = " + Me.FormatSQLString(UPC)
            End If

            ' EDIVendorAccountNumber -2 selects rows with no vendor account, -1 adds no vendor
            ' filter, and any other value must match EDIInternalVendorAccountId exactly.
            If EDIVendorAccountNumber = -2 Then
                ConditionString += " AND EDIInternalVendorAccountId IS NULL "
            ElseIf EDIVendorAccountNumber <> -2 AndAlso EDIVendorAccountNumber <> -1 Then
                ConditionString += " AND EDIInternalVendorAccountId = " + EDIVendorAccountNumber.ToString()
            End If

            ' When a pack is being set, only rows with IsCombo = 0 and no
            ' ParentCustomerRecipeIdentifierId are updated, so combo rows keep their own packs.
            If Pack <> "" Then
                ConditionString += " AND IsCombo = 0 AND ParentCustomerRecipeIdentifierId IS NULL"
            End If

            'create query
            QueryString = FieldsString + ConditionString

            'execute query
            Command.CommandText = QueryString
            ' The affected-row count from ExecuteNonQuery is not used; the returned number comes
            ' from the count query below.
            Command.ExecuteNonQuery()

            'get number of records have changed
            RetVal = CountRecordsInCustomerRecipeIdentifiers(CustomerGroupId, CustomerIds, Slot, UPC, Price,
                                                                 RetailPrice, Pack, RecipeName,
                                                                 EDIVendorAccountNumber, Command)
            ' The count builds the same WHERE clause from the same group, customer, Slot, UPC,
            ' vendor and Pack values and runs on this transactional command, so it reports the
            ' rows the update's filter covers. The commit happens only after both statements
            ' succeed.
            DBTransaction.Commit()
        Catch ex As Exception
            ' Any failure while opening, building or running the statements lands here; the
            ' transaction is rolled back and the exception goes on to the caller.
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()
            Throw ex
        Finally
            ' The connection and command are closed and disposed on both the success and failure
            ' paths, after the commit or rollback.
            DBConnection.Close()
            DBConnection.Dispose()
            Command.Dispose()
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Autofill identifiers for the customer
    ''' </summary>
    ''' <returns>empty if successful, otherwise the error messages of the save</returns>
    Public Function SaveMultilineAutoFillCustomerRecipeIdentifiers(ByVal CustomerGroupId As Integer,
                                                              ByVal CustomerIds As String,
                                                              ByVal CustomerNames As String,
                                                              ByVal EDIVendorAccountNumber As String,
                                                              ByVal Slot As String, ByVal UPC As String,
                                                              ByVal Recipe As String,
                                                              ByVal RecipeName As String,
                                                              ByVal UPCComments As String,
                                                              ByVal ItemNumber As String,
                                                              ByVal RetailPrice As String,
                                                              ByVal Price As String,
                                                              ByVal FinalPrice As String, Pack As String, VarianceDays As String) As String
        ' The result is "" on success or "Error saving." plus the exception message when the save
        ' fails; a save failure is returned, not thrown.
        Dim RetVal As String = ""

        Try
            If CustomerIds.Split(",").Length = 0 Then
                CustomerIds = CustomerIds + ","
            End If
            ' Example: "3,7" splits into "3" and "7"; "3," gives a trailing empty entry that the
            ' blank check below skips.
            Dim CustomerIdAsArray() As String = CustomerIds.Split(",")
            Dim MultilineRecipeIdentifiers As New List(Of CustomerRecipeIdentifier)()
            Dim ErrorMessages As String = ""
            For i As Integer = 0 To CustomerIdAsArray.Length - 1
                ' Blank entries and "-2" entries are skipped; each other entry produces one
                ' identifier, plus its component rows when the product is a combo.
                If CustomerIdAsArray(i).Trim() <> "" AndAlso CustomerIdAsArray(i).Trim() <> "-2" AndAlso CustomerIdAsArray(i).Trim() <> -2 Then
                    Dim Identifiers As New StringBuilder()
                    Dim OtherFields As New StringBuilder()
                    Dim PropertiesCriteria As New StringBuilder()
                    ' A products manager is created for each customer entry on the same connection
                    ' string, and GetProduct is called again for each entry with the same Recipe.
                    Dim dbManager As New Products.DataAccess.DBManagerProducts(Me.ConnString)
                    Dim recipeIdentifier As New CustomerRecipeIdentifier()
                    Dim newRecipe As New Product()
                    Dim strPack As String = ""
                    recipeIdentifier.Id = -1
                    ' A negative CustomerGroupId leaves the identifier without a customer group;
                    ' otherwise a ThinCustomerGroup carrying only the Id is attached.
                    If CustomerGroupId < "0" Then
                        recipeIdentifier.CustomerGroup = Nothing
                    Else
                        recipeIdentifier.CustomerGroup = New ThinCustomerGroup()
                        recipeIdentifier.CustomerGroup.Id = CustomerGroupId
                    End If

                    ' The loaded product decides whether this is a combo and supplies the
                    ' component list used further down.
                    newRecipe = dbManager.GetProduct(Recipe)

                    recipeIdentifier.Product = newRecipe
                    recipeIdentifier.Id = -1
                    recipeIdentifier.IsCombo = newRecipe.IsCombo
                    ' The top-level row gets -1 for ParentCustomerRecipeIdentifierId and ComboId;
                    ' only component rows get a real ComboId.
                    recipeIdentifier.ParentCustomerRecipeIdentifierId = -1
                    recipeIdentifier.ComboId = -1
                    ' IIf evaluates both branches and returns Object, so a blank Slot or Name
                    ' becomes DBNull.Value rather than an empty string.
                    recipeIdentifier.Slot = IIf(Slot = "", DBNull.Value, Slot)
                    recipeIdentifier.Name = IIf(RecipeName = "", DBNull.Value, RecipeName)
                    recipeIdentifier.ItemNumber = ItemNumber
                    ' A vendor account that is not numeric, such as "", becomes -1; "42" becomes
                    ' 42.
                    If Not IsNumeric(EDIVendorAccountNumber) Then
                        recipeIdentifier.EdiInternalVendorAccountId = -1
                    Else
                        recipeIdentifier.EdiInternalVendorAccountId = CType(EDIVendorAccountNumber, Integer)
                    End If
                    recipeIdentifier.UPC = UPC
                    If FinalPrice = "" Then
                    End If
                    recipeIdentifier.FinalPrice = IIf(FinalPrice = "", DBNull.Value, FinalPrice)
                    ' A blank RetailPrice becomes -1, while blank VarianceDays, Pack and Price
                    ' below pass Nothing to their properties.
                    recipeIdentifier.RetailPrice = IIf(RetailPrice = "", -1, RetailPrice)
                    recipeIdentifier.UPCComments = UPCComments
                    recipeIdentifier.VarianceDays = IIf(VarianceDays = "", Nothing, VarianceDays)
                    ' For a combo product the pack always comes from the product, and the Pack
                    ' argument is ignored.
                    If (recipeIdentifier.Product.IsCombo) Then
                        recipeIdentifier.DefaultPack = newRecipe.Pack
                    Else
                        recipeIdentifier.DefaultPack = IIf(Pack = "", Nothing, Pack)
                    End If

                    recipeIdentifier.Price = IIf(Price = "", Nothing, Price)

                    Dim newCustomer As New ThinCustomer()
                    ' This is a text comparison, so the entry "-1" itself fails it and gets no
                    ' customer, while "3" gets customer 3.
                    If CustomerIdAsArray(i) > "-1" Then
                        newCustomer.Id = CType(CustomerIdAsArray(i), Integer)
                        ' Every customer in the list receives the whole CustomerNames string as
                        ' its name.
                        newCustomer.Name = CustomerNames
                    Else
                        newCustomer = Nothing
                    End If
                    recipeIdentifier.Customer = newCustomer
                    MultilineRecipeIdentifiers.Add(recipeIdentifier)
                    ' For a combo, one extra identifier per recipe component is added straight
                    ' after its parent, so the list holds each customer's combo row followed by
                    ' its components.
                    If newRecipe.IsCombo Then
                        For comp As Integer = 0 To newRecipe.RecipeComponents.Count - 1
                            Dim RecipeIdentifierComponent = New CustomerRecipeIdentifier()
                            Dim TempCustomer As New ThinCustomer()
                            Dim TempCustomerGroup As New ThinCustomerGroup()
                            If CustomerIdAsArray(i) > "-1" Then
                                TempCustomer.Id = CType(CustomerIdAsArray(i), Integer)
                                TempCustomer.Name = CustomerNames
                            Else
                                TempCustomer = Nothing
                            End If
                            TempCustomerGroup.Id = CustomerGroupId
                            ' As with the parent row, a negative CustomerGroupId leaves the
                            ' component without a group.
                            If CustomerGroupId < 0 Then TempCustomerGroup = Nothing
                            RecipeIdentifierComponent.Id = -1
                            RecipeIdentifierComponent.Customer = TempCustomer
                            RecipeIdentifierComponent.CustomerGroup = TempCustomerGroup
                            RecipeIdentifierComponent.Product = New ThinProduct()
                            RecipeIdentifierComponent.Product.Id = newRecipe.RecipeComponents(comp).Recipe.Id
                            RecipeIdentifierComponent.Product.Name = newRecipe.RecipeComponents(comp).Recipe.Name
                            RecipeIdentifierComponent.Product.ProductType = newRecipe.RecipeComponents(comp).Recipe.ProductType
                            RecipeIdentifierComponent.Product.Season = newRecipe.RecipeComponents(comp).Recipe.Season
                            ' The component's Quantity sets both its product Pack and its
                            ' DefaultPack, e.g. a component quantity of 4 gives DefaultPack 4.
                            RecipeIdentifierComponent.Product.Pack = newRecipe.RecipeComponents(comp).Quantity
                            RecipeIdentifierComponent.IsCombo = False
                            RecipeIdentifierComponent.ParentCustomerRecipeIdentifierId = -1
                            ' ComboId links the component to the combo product by product Id;
                            ' ParentCustomerRecipeIdentifierId stays -1 as on the parent.
                            RecipeIdentifierComponent.ComboId = newRecipe.Id
                            RecipeIdentifierComponent.Slot = IIf(Slot = "", DBNull.Value, Slot)
                            ' Component rows get -1 for VarianceDays and Price, and FinalPrice
                            ' takes the raw argument string, blank included.
                            RecipeIdentifierComponent.VarianceDays = -1
                            RecipeIdentifierComponent.DefaultPack = newRecipe.RecipeComponents(comp).Quantity
                            RecipeIdentifierComponent.Price = -1
                            RecipeIdentifierComponent.Name = newRecipe.RecipeComponents(comp).Recipe.Name
                            ' The vendor account is copied from the parent row, so the components
                            ' follow the same -1 or numeric rule.
                            RecipeIdentifierComponent.EdiInternalVendorAccountId = recipeIdentifier.EdiInternalVendorAccountId
                            RecipeIdentifierComponent.FinalPrice = FinalPrice
                            MultilineRecipeIdentifiers.Add(RecipeIdentifierComponent)
                        Next
                    End If
                End If
            Next
            Try
                ' The whole list, across all customers and components, goes to the save in a
                ' single call; its failure becomes message text, so callers must check the
                ' returned string.
                Me.SaveCurrentCustomerRecipeIdentifiers(MultilineRecipeIdentifiers)
            Catch ex As Exception
                ErrorMessages += "Error saving." + vbCrLf
                ErrorMessages += ex.Message
            End Try

            RetVal = ErrorMessages
            ErrorMessages = ""
        Catch ex As Exception
            ' Exceptions raised while building the list, such as a failed product load or a
            ' non-numeric customer id, go to the caller.
            Throw ex
        Finally

        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Count the records in tblCustomerRecipeIdentifiers using given parameters
    ''' </summary>
    ''' <returns>number of records</returns>
    Public Function CountRecordsInCustomerRecipeIdentifiers(ByVal CustomerGroupId As Integer,
                                                                ByVal CustomerIds As String,
                                                                ByVal Slot As String, ByVal UPC As String,
                                                                ByVal Price As String,
                                                                ByVal RetailPrice As String,
                                                                ByVal Pack As String, ByVal RecipeName As String,
                                                                ByVal EDIVendorAccountNumber As Integer,
                                                                ByRef Command As SqlCommand) As Integer
        ' The count follows the same filter rules as the update. It runs on the caller's command,
        ' so it shares that command's connection and transaction, and its CommandText replaces the
        ' update text.
        Dim RetVal As Integer
        Dim QueryString As String, CountRowsString As String, ConditionString As String
        Dim DBCustomerId As Integer? = Nothing 'I use nullable type to tell is the customer is not set

        If CustomerIds = "-1" Then
            DBCustomerId = -1
        End If

        ' ConditionString starts as Nothing; VB string concatenation treats Nothing as "", so the
        ' first append gives just the appended text.
        CountRowsString = " SELECT COUNT(*) AS Count" +
                          " FROM tblCustomerRecipeIdentifiers" +
                          " WHERE" +
                          " CustomerGroupId = " + Me.FormatSQLString(CustomerGroupId)
        If DBCustomerId IsNot Nothing Then
            ConditionString += " AND CustomerId IS NULL "
        Else
            If CustomerIds.Contains("-1") Then
                ConditionString = ConditionString + " AND (CustomerId IN (" + ToSafeSqlIdList(CustomerIds) + ")"
                ConditionString = ConditionString + " or  CustomerId IS NULL )"
            Else
                ConditionString = ConditionString +
                                  " AND CustomerId IN (" + ToSafeSqlIdList(CustomerIds) + ")"
            End If

        End If

        If Slot <> "" AndAlso UPC <> "" Then
            ConditionString += " AND Slot = " + Me.FormatSQLString(Slot) +
                               " AND UPC = " + Me.FormatSQLString(UPC)
        ElseIf Slot <> "" Then
            ConditionString += " AND Slot = " + Me.FormatSQLString(Slot)
        ElseIf UPC <> "" Then
            ConditionString += " AND UPC = " + Me.FormatSQLString(UPC)
        End If

        If EDIVendorAccountNumber = -2 Then
            ConditionString += " AND EDIInternalVendorAccountId IS NULL "
        ElseIf EDIVendorAccountNumber <> -2 AndAlso EDIVendorAccountNumber <> -1 Then
            ConditionString += " AND EDIInternalVendorAccountId = " + EDIVendorAccountNumber.ToString()
        End If
        If Pack <> "" Then
            ConditionString += " AND IsCombo = 0 AND ParentCustomerRecipeIdentifierId IS NULL"
        End If


        ' Example: group 5 with customers "3,7" and no other filters gives "... WHERE
        ' CustomerGroupId = <group> AND CustomerId IN (3,7)", with the group formatted by
        ' FormatSQLString.
        QueryString = CountRowsString + ConditionString
        Command.CommandText = QueryString
        ' COUNT(*) without GROUP BY always returns one row, so the scalar holds a count, 0 when
        ' nothing matches.
        RetVal = Integer.Parse(Command.ExecuteScalar())

        Return RetVal
    End Function
    ''' <summary>
    ''' Get daily contributions for each product type for an especific customer
    ''' </summary>
    ''' <param name="CustomerGroupId">Nullable of Integer, used to tell if the procedure gets
    ''' Special Customer daily contribution or customer products generic daily contributions</param>
    ''' <param name="CustomerId">Nullable of Integer, used to tell if the procedure gets
    ''' Special Customer daily contribution or customer products generic daily contributions</param>
    ''' <returns>a DataTable with the results</returns>
    Public Function GetCustomerProductCategoryDailyContribution(ByVal CustomerGroupId As Integer?,
                                                                ByVal CustomerId As Integer?) As DataTable
        Dim Query As String
        Dim RetVal As DataTable

        ' The WHERE 1=1 lets each optional filter below start with AND.
        Query = " SELECT tblProductTypes.ProductTypeId, tblProductTypes.Code, "
        Query += " tblCustomersProductCategoriesDailyContribution.CustomerProductCategoryDailyContributionId,"
        Query += " tblCustomersProductCategoriesDailyContribution.CustomerGroupId, tblCustomersProductCategoriesDailyContribution.CustomerId,"
        Query += " tblCustomersProductCategoriesDailyContribution.DayOfWeek, tblCustomersProductCategoriesDailyContribution.PercentageOfContribution "
        Query += " FROM  tblProductTypes LEFT OUTER JOIN "
        Query += " tblCustomersProductCategoriesDailyContribution ON "
        Query += "tblProductTypes.ProductTypeId = tblCustomersProductCategoriesDailyContribution.ProductTypeId WHERE 1=1"

        ' The group filter is added only when a value is passed, while a missing CustomerId adds
        ' "CustomerId IS NULL", so Nothing selects group-level rows instead of all customers.
        If CustomerGroupId.HasValue Then
            Query += " AND tblCustomersProductCategoriesDailyContribution.CustomerGroupId = " + CustomerGroupId.ToString()
        End If
        If CustomerId.HasValue Then
            Query += " AND tblCustomersProductCategoriesDailyContribution.CustomerId = " + CustomerId.ToString()
        Else
            Query += " AND tblCustomersProductCategoriesDailyContribution.CustomerId IS NULL "
        End If

        ' Rows come back ordered by product type, one row for each matching type and day
        ' combination.
        Query += " ORDER BY tblProductTypes.ProductTypeId ASC"

        RetVal = GetDataTable(Query)

        Return RetVal
    End Function
    ''' <summary>
    ''' return a list of customer groups types =1
    ''' </summary>
    Public Function GetFinalCustomerGroups(ByVal CustomerId As Integer) As List(Of ThinCustomerGroup)
        Dim DBConnection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim RetVal As New List(Of ThinCustomerGroup)
        Dim SQLQuery As String

        ' Only groups of GroupType 1 whose ParentCustomerId is the given customer are returned.
        SQLQuery = "SELECT * FROM tblCustomerGroups WHERE ParentCustomerId = " + CustomerId.ToString() + " AND GroupType = 1 "

        ' Each row is mapped by LoadThinCustomerGroup in reader order; no matching rows gives an
        ' empty list.
        DBConnection.Open()
        Command.Connection = DBConnection
        Command.CommandText = SQLQuery

        Try
            Reader = Command.ExecuteReader()
            While Reader.Read()
                RetVal.Add(Me.LoadThinCustomerGroup(Reader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before its connection when it was opened and is still open.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
            DBConnection.Close()
            DBConnection.Dispose()
            Command.Dispose()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Get the customer subgroup
    ''' </summary>
    Public Function GetCustomerSubGroup(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer) As Integer?
        Dim DBConnection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand()
        Dim QueryString As String
        Dim RetVal As Integer?
        DBConnection.Open()
        Command.Connection = DBConnection
        ' The first lookup checks whether the customer is a center of the group; a match returns
        ' the same CenterId as the CustomerId passed in.
        Command.CommandText = "SELECT CenterId FROM tblCustomerGroupsAndCenters" +
                              " WHERE GroupId = " + CustomerGroupId.ToString() +
                              " AND CenterId = " + CustomerId.ToString()

        Try
            ' The scalar is converted to Boolean first: no row gives Nothing, which is False, and
            ' a CenterId of 0 also counts as not found. The query then runs a second time to read
            ' the value.
            If CType(Command.ExecuteScalar(), Boolean) Then
                RetVal = System.Convert.ToInt32(Command.ExecuteScalar())
            End If
            ' When the customer is not a center of the group, it is looked up as a store, and the
            ' store's CenterId within the group is returned.
            If RetVal Is Nothing Then
                Command.CommandText = "SELECT CenterId FROM tblCustomerCentersAndStores" +
                                      " WHERE GroupId = " + CustomerGroupId.ToString() +
                                      " AND StoreId = " + CustomerId.ToString()
                If CType(Command.ExecuteScalar(), Boolean) Then
                    RetVal = System.Convert.ToInt32(Command.ExecuteScalar())
                End If
            End If
        Catch ex As InvalidCastException
            ' A NULL CenterId gives the same Nothing as a missing row; query failures and a
            ' failed Open still throw.
            RetVal = Nothing
        Finally
            ' The connection and command are released whether a value was found or not.
            DBConnection.Close()
            Command.Dispose()
            DBConnection.Dispose()
        End Try

        Return RetVal
    End Function

    Public Function GetCustomerBoxCode(ByVal CustomerId As Integer,
                                       ByVal BoxSizeCode As String) As String
        Dim DBConnection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand()
        Dim QueryString As String
        Dim RetVal As String
        Dim Finder As Boolean = False
        DBConnection.Open()
        Command.Connection = DBConnection
        ' CustomerId goes in as an integer and BoxSizeCode is quoted through FormatSQLString; a
        ' match on both returns that customer's BoxCode.
        Command.CommandText = " SELECT BoxCode FROM tblCustomersBoxes" +
                              " WHERE CustomerId = " + CustomerId.ToString() +
                              " AND " +
                              " BoxSizeCode = " + Me.FormatSQLString(BoxSizeCode)


        Try
            ' No matching row gives Nothing; a NULL BoxCode also ends as Nothing through the
            ' Catch, while query errors are thrown.
            RetVal = CType(Command.ExecuteScalar(), String)

        Catch ex As InvalidCastException
            RetVal = Nothing
        Finally
            ' The connection is closed and disposed even when the query throws.
            DBConnection.Close()
            DBConnection.Dispose()
            Command.Dispose()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Get the customer standard code
    ''' </summary>
    ''' <param name="CustomerId">The Customer's Id</param>
    ''' <param name="StandardCode">The standard code identifier</param>
    ''' <param name="CodeTypeCode">The code type code identifier</param>
    ''' <returns>A String with the Code from the setup Standard and CodeType for the given Tag</returns>
    Public Function GetCustomerStandardCode(ByVal CustomerId As Integer,
                                            ByVal StandardCode As String,
                                            ByVal CodeTypeCode As String) As String
        ' All three arguments are checked before any SQL is built: a negative id or an empty code
        ' throws.
        Dim QueryString As String = ""
        Dim RetVal As Object

        'Conditionals
        If CustomerId < 0 Then Throw New Exception("CustomerId cannot be a value lesser than zero.")
        If String.IsNullOrEmpty(StandardCode) Then Throw New Exception("StandardCode cannot be a null or empty value.")
        If String.IsNullOrEmpty(CodeTypeCode) Then Throw New Exception("CodeTypeCode cannot be a null or empty value.")

        ' Header
        QueryString += " SELECT RTRIM(Code) FROM tblCustomerCodes"

        ' Condition
        QueryString += " WHERE CustomerId = " + Me.ValueToSqlCommandText(CustomerId)
        ' The nested subqueries resolve StandardCode to a StandardId, then CodeTypeCode within
        ' that standard to a CodeTypeId; in SQL Server such an "=" subquery fails if it returns
        ' more than one row.
        QueryString += " AND CodeTypeId = "
        QueryString += "     (SELECT CodeTypeId FROM tblCodeTypes WHERE Code = " + Me.ValueToSqlCommandText(CodeTypeCode) + " AND StandardId = "
        QueryString += "          (SELECT StandardId FROM tblStandards WHERE Code = " + Me.ValueToSqlCommandText(StandardCode) + ")"
        QueryString += "     )"

        ' Get Value
        RetVal = Me.ExecuteScalar(QueryString)

        ' Returns
        If RetVal Is Nothing OrElse RetVal Is DBNull.Value Then
            ' No matching row or a NULL code both give Nothing; otherwise RTRIM has removed
            ' trailing spaces, so a stored "AB  " returns "AB".
            Return Nothing
        Else
            Return RetVal.ToString()
        End If
    End Function

    ''' <summary>
    ''' Get the customer group standard code
    ''' </summary>
    ''' <param name="CustomerGroupId">The Customer Group's Id</param>
    ''' <param name="StandardCode">The standard code identifier</param>
    ''' <param name="CodeTypeCode">The code type code identifier</param>
    ''' <returns>A String with the Code from the setup Standard and CodeType for the given Tag</returns>
    Public Function GetCustomerGroupStandardCode(ByVal CustomerGroupId As Integer,
                                            ByVal StandardCode As String,
                                            ByVal CodeTypeCode As String) As String
        ' This method works like GetCustomerStandardCode but reads tblCustomerGroupCodes keyed by
        ' CustomerGroupId, with the same argument checks before any SQL.
        Dim QueryString As String = ""
        Dim RetVal As Object

        'Conditionals
        If CustomerGroupId < 0 Then Throw New Exception("CustomerId cannot be a value lesser than zero.")
        If String.IsNullOrEmpty(StandardCode) Then Throw New Exception("StandardCode cannot be a null or empty value.")
        If String.IsNullOrEmpty(CodeTypeCode) Then Throw New Exception("CodeTypeCode cannot be a null or empty value.")

        ' Header
        QueryString += " SELECT RTRIM(Code) FROM tblCustomerGroupCodes"

        ' Condition
        QueryString += " WHERE CustomerGroupId = " + Me.ValueToSqlCommandText(CustomerGroupId)
        QueryString += " AND CodeTypeId = "
        ' The code type is resolved within the standard named by StandardCode, as in the customer
        ' version.
        QueryString += "     (SELECT CodeTypeId FROM tblCodeTypes WHERE Code = " + Me.ValueToSqlCommandText(CodeTypeCode) + " AND StandardId = "
        QueryString += "          (SELECT StandardId FROM tblStandards WHERE Code = " + Me.ValueToSqlCommandText(StandardCode) + ")"
        QueryString += "     )"

        ' Get Value
        RetVal = Me.ExecuteScalar(QueryString)

        ' Returns
        If RetVal Is Nothing OrElse RetVal Is DBNull.Value Then
            ' Nothing is returned when the group has no code of that type or the code is NULL.
            Return Nothing
        Else
            Return RetVal.ToString()
        End If
    End Function

    ''' <summary>
    ''' Rebuilds a comma separated list of ids keeping only integer values
    ''' </summary>
    Private Shared Function ToSafeSqlIdList(ByVal Ids As String) As String
        ' Example: " 3, x,-1,07" gives "3,-1,7"; the non-integer part is dropped and each kept
        ' part is rewritten from its parsed value.
        Dim SafeIds As New List(Of String)
        Dim Id As Integer
        For Each IdPart As String In Ids.Split(","c)
            ' Trim before TryParse lets spaces around the commas pass, and rewriting from the
            ' parsed Integer puts only digits and a minus sign into the query.
            If Integer.TryParse(IdPart.Trim(), Id) Then SafeIds.Add(Id.ToString())
        Next
        Return String.Join(",", SafeIds)
    End Function

#End Region

End Class
