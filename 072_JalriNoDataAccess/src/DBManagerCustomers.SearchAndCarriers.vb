' Customer data access for searches, customer-carrier links, customer groups and a few
' single-value lookups, all on one partial DBManagerCustomers class that inherits DBManagerCommon.
' Each method opens its own SqlConnection from ConnString, builds SQL text, runs it, and in a
' Finally block closes the reader where there is one, then the connection and the command. No
' state is kept between calls beyond ConnString. Turning rows into entities is left to
' LoadCustomer, LoadCustomerAndCarrier and LoadThinCustomer, and to DBManagerCarriers and
' DBManagerGeneral instances built on the same connection string.
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region "Get Queries"

#Region "CR05"
    ''' <summary>
    ''' Builds one of two query shapes. With a group id and no search text, it returns the group's
    ''' centers and stores. Otherwise it returns every customer, optionally filtered by text. Both
    ''' shapes share the same sort handling and the same row mapping through LoadCustomer. The
    ''' result is an empty list, not Nothing, when no rows match.
    ''' </summary>
    Public Function GetCustomers(ByVal SearchParam As SearchCustomersParam) As List(Of Customer)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim lst As New List(Of Customer)

        cnn.Open()
        cmd.Connection = cnn
        ' The timeout is in seconds, so 900 allows the query up to fifteen minutes.
        cmd.CommandTimeout = 900

        ' The group path is taken only when both conditions hold. With CustomerGroupId 5 and
        ' SearchText "", the centers and stores of group 5 are returned. With CustomerGroupId 5
        ' and SearchText "ab", the group is ignored and all customers matching "%ab%" are
        ' returned.
        If (SearchParam.CustomerGroupId <> -1 AndAlso SearchParam.SearchText = "") Then
            ' A new SqlCommand starts with empty CommandText, so appending builds the query from
            ' scratch. This column list must match the store select below column for column,
            ' because UNION pairs columns by position. Both lists repeat StateId and
            ' ContactStateId at the same places.
            cmd.CommandText &= " SELECT  dbo.tblCustomerGroups.Name AS CustomerGroup, dbo.tblCustomerGroups.GroupId, 0 AS RoleId, 'Center' AS CustomerRole, "
            cmd.CommandText &= " dbo.tblCustomers.Name AS Name, dbo.tblCustomers.CustomerId,  dbo.tblCustomers.CompanyId, dbo.tblCustomers.AccountNumber, "
            cmd.CommandText &= " dbo.tblCustomers.Address, dbo.tblCustomers.City, dbo.tblCustomers.StateId, dbo.tblCustomers.ZipCode, dbo.tblCustomers.Phone, "
            cmd.CommandText &= " dbo.tblCustomers.Fax, dbo.tblCustomers.ContactName, dbo.tblCustomers.ContactJobTitle, dbo.tblCustomers.ContactPhone , dbo.tblCustomers.ContactFax,"
            cmd.CommandText &= " dbo.tblCustomers.ContactEmail, dbo.tblCustomers.ContactBirthDate, dbo.tblCustomers.ContactEspouseName, dbo.tblCustomers.ContactEspouseBirthDate, "
            cmd.CommandText &= " dbo.tblCustomers.ContactAnniversary, dbo.tblCustomers.ContactHomeAddress, dbo.tblCustomers.ContactCity, dbo.tblCustomers.ContactStateId, dbo.tblCustomers.ContactZipCode,"
            cmd.CommandText &= " dbo.tblCustomers.Comments, dbo.tblCustomers.ContactComments, dbo.tblCustomers.SalesPersonId, dbo.tblCustomers.PaymentConditionId, dbo.tblCustomers.CreditLimit, "
            cmd.CommandText &= " dbo.tblCustomers.SaleTypeId, dbo.tblCustomers.ContactMobile, dbo.tblCustomers.StatusId, dbo.tblCustomers.BillToId, dbo.tblCustomers.BillName, dbo.tblCustomers.BillAddress,"
            cmd.CommandText &= " dbo.tblCustomers.BillCity, dbo.tblCustomers.BillStateId, dbo.tblCustomers.BillZipCode, dbo.tblCustomers.UserId, dbo.tblCustomers.OpenCredit, dbo.tblCustomers.ShippingLabelTypeId,"
            cmd.CommandText &= " dbo.tblCustomers.UpcLabelTypeId, dbo.tblCustomers.TransitTime1, dbo.tblCustomers.TransitTime2, dbo.tblCustomers.ShipmentMethodOfPayment, dbo.tblCustomers.ProductionPlantId,"
            cmd.CommandText &= " dbo.tblCustomers.OrderTypeId, dbo.tblCustomers.ConsolidationPointId, dbo.tblCustomers.EDIAllowances, dbo.tblCustomers.AllowMixPallets, dbo.tblCustomers.Alias, "
            cmd.CommandText &= " dbo.tblCustomers.OwnerCompanyId, dbo.tblCustomers.ForeignId, dbo.tblCustomers.DateModified, dbo.tblCustomers.DateTransferred, dbo.tblCustomers.ModifiedBy, dbo.tblCustomers.ShippingMode,"
            cmd.CommandText &= " dbo.tblCustomers.InvoicingMode, dbo.tblCustomers.HasVendorManagement, dbo.tblCustomers.StateId, dbo.tblCustomers.ContactStateId, dbo.tblCustomers.ShippingLabelsQuantity, "
            cmd.CommandText &= " dbo.tblCustomers.DateCreated, dbo.tblCustomers.CustomerType, dbo.tblCustomers.GlobalID, dbo.tblCustomers.iSPartner"
            cmd.CommandText &= " FROM dbo.tblCustomerGroupsAndCenters INNER JOIN"
            cmd.CommandText &= " dbo.tblCustomerGroups ON dbo.tblCustomerGroupsAndCenters.GroupId = dbo.tblCustomerGroups.GroupId INNER JOIN"
            cmd.CommandText &= " dbo.tblCustomers ON dbo.tblCustomerGroupsAndCenters.CenterId = dbo.tblCustomers.CustomerId"
            ' The group id is an Integer, so its text is digits with an optional minus sign.
            cmd.CommandText &= " WHERE dbo.tblCustomerGroups.GroupId = " & SearchParam.CustomerGroupId.ToString

            ' UNION drops fully identical rows. The literal RoleId differs between the two halves,
            ' so a customer that is both a center and a store of the group comes back once per
            ' role.
            cmd.CommandText &= " UNION "

            ' Stores are reached through tblCustomerCentersAndStores.StoreId and are tagged RoleId
            ' 1 and 'Store'. Centers above use RoleId 0 and 'Center', which lets callers tell the
            ' two roles apart.
            cmd.CommandText &= " SELECT tblCustomerGroups_1.Name AS CustomerGroup, tblCustomerGroups_1.GroupId, 1 AS RoleId, 'Store' AS CustomerRole, "
            cmd.CommandText &= " tblCustomers_1.Name AS Name, tblCustomers_1.CustomerId, tblCustomers_1.CompanyId, "
            cmd.CommandText &= " tblCustomers_1.AccountNumber, tblCustomers_1.Address, tblCustomers_1.City, tblCustomers_1.StateId, tblCustomers_1.ZipCode, "
            cmd.CommandText &= " tblCustomers_1.Phone, tblCustomers_1.Fax, tblCustomers_1.ContactName, tblCustomers_1.ContactJobTitle, tblCustomers_1.ContactPhone, tblCustomers_1.ContactFax, "
            cmd.CommandText &= " tblCustomers_1.ContactEmail, tblCustomers_1.ContactBirthDate, tblCustomers_1.ContactEspouseName, tblCustomers_1.ContactEspouseBirthDate, tblCustomers_1.ContactAnniversary, "
            cmd.CommandText &= " tblCustomers_1.ContactHomeAddress, tblCustomers_1.ContactCity, tblCustomers_1.ContactStateId, tblCustomers_1.ContactZipCode, tblCustomers_1.Comments, tblCustomers_1.ContactComments, "
            cmd.CommandText &= " tblCustomers_1.SalesPersonId, tblCustomers_1.PaymentConditionId, tblCustomers_1.CreditLimit, tblCustomers_1.SaleTypeId, tblCustomers_1.ContactMobile, tblCustomers_1.StatusId, tblCustomers_1.BillToId,"
            cmd.CommandText &= " tblCustomers_1.BillName, tblCustomers_1.BillAddress, tblCustomers_1.BillCity, tblCustomers_1.BillStateId, tblCustomers_1.BillZipCode, tblCustomers_1.UserId, tblCustomers_1.OpenCredit, tblCustomers_1.ShippingLabelTypeId, "
            cmd.CommandText &= " tblCustomers_1.UpcLabelTypeId, tblCustomers_1.TransitTime1, tblCustomers_1.TransitTime2, tblCustomers_1.ShipmentMethodOfPayment, tblCustomers_1.ProductionPlantId, tblCustomers_1.OrderTypeId, tblCustomers_1.ConsolidationPointId, "
            cmd.CommandText &= " tblCustomers_1.EDIAllowances, tblCustomers_1.AllowMixPallets, tblCustomers_1.Alias, tblCustomers_1.OwnerCompanyId, tblCustomers_1.ForeignId, tblCustomers_1.DateModified, tblCustomers_1.DateTransferred, tblCustomers_1.ModifiedBy, "
            cmd.CommandText &= " tblCustomers_1.ShippingMode,tblCustomers_1.InvoicingMode, tblCustomers_1.HasVendorManagement, tblCustomers_1.StateId, tblCustomers_1.ContactStateId, tblCustomers_1.ShippingLabelsQuantity, tblCustomers_1.DateCreated, tblCustomers_1.CustomerType, "
            cmd.CommandText &= " tblCustomers_1.GlobalID, tblCustomers_1.iSPartner"
            cmd.CommandText &= " FROM dbo.tblCustomerCentersAndStores INNER JOIN "
            cmd.CommandText &= " dbo.tblCustomerGroups AS tblCustomerGroups_1 ON dbo.tblCustomerCentersAndStores.GroupId = tblCustomerGroups_1.GroupId INNER JOIN "
            cmd.CommandText &= " dbo.tblCustomers AS tblCustomers_1 ON dbo.tblCustomerCentersAndStores.StoreId = tblCustomers_1.CustomerId "
            cmd.CommandText &= " WHERE tblCustomerGroups_1.GroupId = " & SearchParam.CustomerGroupId.ToString

        Else
            ' The fixed CustomerId >= 0 predicate excludes negative ids. It also gives the
            ' optional text filter a WHERE clause to join with AND.
            cmd.CommandText = " SELECT * FROM tblCustomers WHERE CustomerId >= 0"
            If SearchParam.SearchText <> "" Then
                ' A single parameter is reused against six columns, so a row matches when any one
                ' of them contains the text.
                cmd.CommandText &= " AND (Name LIKE @SearchText " & _
                " OR AccountNumber LIKE @SearchText " & _
                " OR Alias LIKE @SearchText " & _
                " OR City LIKE @SearchText " & _
                " OR ZipCode LIKE @SearchText " & _
                " OR Phone LIKE @SearchText) "
                ' Wrapping the text in % makes LIKE a substring match. For example, "Mia" becomes
                ' "%Mia%", which matches the City "Miami".
                cmd.Parameters.AddWithValue("@SearchText", "%" & SearchParam.SearchText & "%")
            End If
        End If

        Dim orderColumn As String = SearchParam.SortBy
        ' SortBy is used only if it consists of word characters, dots, square brackets, commas and
        ' spaces. So "City, Name" and "[Name] DESC" pass, while "Name;" or Nothing fall back to
        ' Name. The column must exist in the chosen result shape: CustomerGroup and RoleId exist
        ' only on the group path.
        If orderColumn Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(orderColumn, "^[\w\.\[\], ]+$") Then
            orderColumn = "Name"
        End If
        Dim orderMode As String = SearchParam.SortMode
        ' The check is case-insensitive and ignores surrounding spaces, but the original string is
        ' kept when it passes, so " desc " is appended as written. Nothing trims to "" and is
        ' accepted, and any other value becomes blank, leaving SQL's default ascending order.
        Select Case UCase(Trim(orderMode))
            Case "", "ASC", "DESC"
            Case Else
                orderMode = ""
        End Select

        ' On the group path, the ORDER BY sorts the combined UNION result, not only the store
        ' half.
        cmd.CommandText &= " ORDER BY " & orderColumn & " " & orderMode

        Try
            dr = cmd.ExecuteReader()

            While (dr.Read())
                ' Rows are mapped one by one while the reader advances, so the list follows the
                ' ORDER BY.
                lst.Add(LoadCustomer(dr))
            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection, because a reader must be finished before
            ' its connection is closed.
            If (Not dr Is Nothing) Then
                If (Not dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        Return lst
    End Function
#End Region

#Region "CR04"
    ''' <summary>
    ''' Returns the first tblCustomersAndCarriers row for the customer and carrier pair, or Nothing
    ''' when there is none. Any further rows for the same pair are not read.
    ''' </summary>
    Public Function GetCustomerAndCarrier(ByVal CustomerId As Integer, ByVal CarrierId As Integer) As CustomerAndCarrier
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim dr As SqlDataReader

        strSQL = "Select * from tblCustomersAndCarriers WHERE CustomerId = " & CustomerId.ToString
        strSQL &= " AND CarrierId = " & CarrierId.ToString

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = strSQL

        Try
            dr = cmd.ExecuteReader()

            If (dr.Read()) Then
                Return (LoadCustomerAndCarrier(dr))
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' This Finally block also runs after the Return inside Try, so the reader, connection
            ' and command are released on every path.
            If (Not dr Is Nothing AndAlso Not dr.IsClosed) Then
                dr.Close()
            End If

            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the carriers that qryCustomerCarriers links to the customer. Each row is mapped by
    ''' DBManagerCarriers.LoadThinCarrier from the open reader, in the order the query yields rows,
    ''' because there is no ORDER BY.
    ''' </summary>
    Public Function GetCustomerCarriers(ByVal CustomerId As Integer) As List(Of JalriNo.BusinessEntities.ThinCarrier)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim lst As New List(Of ThinCarrier)
        Dim strSQL As String
        Dim dr As SqlDataReader

        strSQL = "SELECT * FROM qryCustomerCarriers WHERE CustomerId = " & CustomerId.ToString

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = strSQL

        Try
            dr = cmd.ExecuteReader()

            While dr.Read()
                ' LoadThinCarrier reads the current row of this reader. Each iteration creates its
                ' own DBManagerCarriers on the same connection string.
                Dim oDBManagerCarriers As New DBManagerCarriers(ConnString)

                lst.Add(oDBManagerCarriers.LoadThinCarrier(dr))

            End While
        Catch ex As Exception
            Throw ex
        Finally
            If (Not dr Is Nothing AndAlso Not dr.IsClosed) Then
                dr.Close()
            End If

            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        Return lst
    End Function

#End Region

#Region "CR06"
    ''' <summary>
    ''' The Id is assigned by GetNextID before the connection opens. The same object is returned
    ''' with that Id set, and it keeps the Id even if the INSERT then throws.
    ''' </summary>
    Public Function InsertCustomerAndCarrier(ByVal CustomerAndCarrier As CustomerAndCarrier) As CustomerAndCarrier
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        CustomerAndCarrier.Id = GetNextID("tblCustomersAndCarriers", "Id")

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            ' Thirteen columns are listed here. The thirteen values appended below must follow
            ' exactly this order, from Id through Sunday.
            Dim query As String = "INSERT INTO tblCustomersAndCarriers (Id, CustomerId, CarrierId, AccountNumber,"
            query &= "CubicRate, TruckLoadedRate, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Sunday) VALUES "
            query &= "("

            ' Each value passes through FormatSQLString before being placed between the commas of
            ' the VALUES list.
            query += FormatSQLString(CustomerAndCarrier.Id)
            query += "," + FormatSQLString(CustomerAndCarrier.CustomerId)
            query += "," + FormatSQLString(CustomerAndCarrier.CarrierId)
            query += "," + FormatSQLString(CustomerAndCarrier.AccountNumber)
            query += "," + FormatSQLString(CustomerAndCarrier.CubicRate)
            query += "," + FormatSQLString(CustomerAndCarrier.TruckLoadedRate)
            query += "," + FormatSQLString(CustomerAndCarrier.Monday)
            query += "," + FormatSQLString(CustomerAndCarrier.Tuesday)
            query += "," + FormatSQLString(CustomerAndCarrier.Wednesday)
            query += "," + FormatSQLString(CustomerAndCarrier.Thursday)
            query += "," + FormatSQLString(CustomerAndCarrier.Friday)
            query += "," + FormatSQLString(CustomerAndCarrier.Saturday)
            query += "," + FormatSQLString(CustomerAndCarrier.Sunday)

            query &= ")"

            cmd.CommandText = query
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try

        Return CustomerAndCarrier
    End Function
#End Region

    ''' <summary>
    ''' Returns the carrier groups linked to a customer group, ordered by PreferenceOrder ascending.
    ''' Each id is expanded by DBManagerCarriers.GetThinCarrierGroup while this reader is still
    ''' open.
    ''' </summary>
    Public Function GetCustomerGroupCarrierGroups(ByVal CustomerGroupId As Integer) As List(Of ThinCarrierGroup)
        Dim oDBManagerCarriers As New DBManagerCarriers(ConnString)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim lst As New List(Of ThinCarrierGroup)
        Dim strSQL As String
        Dim dr As SqlDataReader
        Dim oThinCarrierGroup As ThinCarrierGroup

        strSQL = "SELECT CarrierGroupId FROM tblCustomerGroupsAndCarrierGroups WHERE CustomerGroupId = " & CustomerGroupId.ToString
        strSQL &= " ORDER BY PreferenceOrder ASC "

        cnn.Open()
        cmd.CommandText = strSQL
        cmd.Connection = cnn

        Try
            dr = cmd.ExecuteReader()

            While dr.Read()
                ' The CarrierGroupId column is cast to Integer. A DBNull in that column would make
                ' the cast throw, and the exception is rethrown to the caller.
                oThinCarrierGroup = oDBManagerCarriers.GetThinCarrierGroup(CType(dr.Item("CarrierGroupId"), Integer))
                lst.Add(oThinCarrierGroup)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If (Not dr Is Nothing AndAlso Not dr.IsClosed) Then
                dr.Close()
            End If
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try
        Return lst
    End Function
#End Region

#Region "Inserts"

    ''' <summary>
    ''' Adds the customer as a center of the group in tblCustomerGroupsAndCenters. Errors during the
    ''' INSERT are caught and reported only as False. The connection opens before the Try, so a
    ''' failure to open still throws.
    ''' </summary>
    Public Function InsertCustomerInCustomerGroup(ByVal CustomerGroupId As Integer, ByVal CustomerId As Integer) As Boolean
        Dim result As Boolean = False
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String

        strSQL = "INSERT INTO tblCustomerGroupsAndCenters (GroupId, CenterId) VALUES (" & CustomerGroupId.ToString & "," _
            & CustomerId.ToString & ")"

        cnn.Open()
        cmd.CommandText = strSQL
        cmd.Connection = cnn

        Try
            cmd.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            result = False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
        Return result
    End Function

#End Region

#Region "Updates"

#End Region

#Region "Deletes"

#End Region

#Region "Others"

    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row. A DBNull ZipCode leaves result as
    ''' Nothing. When no row exists, ExecuteScalar returns Nothing rather than DBNull, and
    ''' converting that to String also gives Nothing.
    ''' </summary>
    Public Function GetCustomerZipCode(ByVal CustomerId As Integer) As String
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim result As String

        strSQL = "SELECT ZipCode FROM qryCustomers "
        strSQL &= " WHERE CustomerId = " & CustomerId.ToString

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = strSQL

        Try
            Dim value As Object = cmd.ExecuteScalar
            If Not value Is DBNull.Value Then result = CType(value, String)
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps the customer's id and name into an ItemList through DBManagerGeneral.LoadItemList,
    ''' naming the key and text columns. The result stays Nothing when the customer id has no row.
    ''' </summary>
    Public Function GetCustomerItemList(ByVal CustomerId As Integer) As ItemList
        Dim oDBManagerGeneral As New DBManagerGeneral(ConnString)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim result As ItemList
        Dim strSQL As String

        strSQL = "SELECT CustomerId, Name FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

        cnn.Open()
        cmd.CommandText = strSQL
        cmd.Connection = cnn

        Try
            dr = cmd.ExecuteReader()

            If dr.Read() Then
                result = oDBManagerGeneral.LoadItemList(dr, "CustomerId", "Name")
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If (Not dr Is Nothing AndAlso Not dr.IsClosed) Then
                dr.Close()
            End If
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reports the StoreAllocationEnabled flag of the customer's group, found through
    ''' qryGroupsAndCustomers. ISNULL turns a null flag into 0.
    ''' </summary>
    Public Function HasStoreAllocationEnabled(ByVal CustomerId As Integer) As Boolean
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim result As Boolean = False
        Dim strSQL As String

        strSQL = " SELECT ISNULL(StoreAllocationEnabled, 0) AS StoreAllocationEnabled "
        strSQL &= " FROM tblCustomerGroups INNER JOIN qryGroupsAndCustomers ON "
        strSQL &= " tblCustomerGroups.GroupId = qryGroupsAndCustomers.GroupId "
        strSQL &= " WHERE qryGroupsAndCustomers.CustomerId = " & CustomerId.ToString

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = strSQL

        Try
            ' With no matching group row, ExecuteScalar returns Nothing, which is not DBNull.
            ' Converting Nothing to Boolean gives False. When the customer appears in several
            ' groups, the first row returned decides the answer.
            If Not cmd.ExecuteScalar Is DBNull.Value Then
                result = cmd.ExecuteScalar
            Else
                result = False
            End If
        Catch ex As Exception
            ' Any database error is reported as False rather than thrown.
            result = False
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Takes a customer id, not a group id. It looks up that customer's group and returns every
    ''' thin customer in it. When the customer's CustomerGroupId is -1, the result is Nothing rather
    ''' than an empty list.
    ''' </summary>
    Public Function GetCustomersByCustomerGroup(ByVal CustomerId As Integer) As List(Of ThinCustomer)
        Dim result As List(Of ThinCustomer) = Nothing
        Dim oCustomer As ThinCustomer = Me.GetThinCustomer(CustomerId)

        If oCustomer.CustomerGroupId <> -1 Then
            result = Me.GetThinCustomers(oCustomer.CustomerGroupId)
        End If

        Return result
    End Function

    ''' <summary>
    ''' newid() generates a new GUID. The IS NULL condition makes repeated calls keep an existing
    ''' GlobalId, so only the first call for a customer changes the row.
    ''' </summary>
    Public Function SetCustomerGlobalID(ByVal CustomerId As Integer) As Object
        Dim result As Object

        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = "UPDATE tblCustomers SET GlobalId = newid() WHERE CustomerId = " & CustomerId.ToString & " AND GlobalId IS NULL "

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' A GlobalCompanyId of -1 means no filter, so every row of qryCustomers is returned. Otherwise
    ''' only rows owned by that company are kept. For example, 3 produces "SELECT * FROM
    ''' qryCustomers WHERE OwnerCompanyId = 3 ORDER BY Name ASC".
    ''' </summary>
    Public Function GetThinCustomersFromGlobalCompany(ByVal GlobalCompanyId As Integer) As List(Of ThinCustomer)

        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim strSQL As String
        Dim lst As New List(Of ThinCustomer)

        strSQL = " SELECT * FROM qryCustomers "

        If GlobalCompanyId <> -1 Then
            strSQL &= " WHERE OwnerCompanyId = " & GlobalCompanyId.ToString
        End If

        strSQL &= " ORDER BY Name ASC "

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = strSQL

        Try
            dr = cmd.ExecuteReader()

            While dr.Read()
                ' Each row is mapped by LoadThinCustomer, so the list keeps the name order set by
                ' the query.
                lst.Add(LoadThinCustomer(dr))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If (Not dr Is Nothing AndAlso Not dr.IsClosed) Then
                dr.Close()
            End If

            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try


        Return lst
    End Function

#End Region

End Class
