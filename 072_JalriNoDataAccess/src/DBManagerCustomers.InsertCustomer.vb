Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.BusinessEntities

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region "Customers"

    ''' <summary>
    ''' Inserts one customer row on its own connection and returns the CustomerId it was given. The
    ''' id is fetched first, written into the VALUES list and then returned. Unlike the overload
    ''' that takes a SqlCommand, this one does not check whether the account number already exists.
    ''' Any failure is passed on to the caller, so a return value always means the INSERT ran.
    ''' </summary>
    Public Function InsertCustomer(ByVal Customer As Customer) As Integer
        'Crea una conexión con la base de datos
        Dim DBCn As New SqlConnection(ConnString)
        Dim dbcmd As New SqlCommand()
        Dim strSql As String
        Dim blnresult As Boolean
        Dim intIDCustomer As Integer

        Try
            DBCn.Open()
            dbcmd.Connection = DBCn
            dbcmd.CommandType = CommandType.Text

            ' The id is taken before the INSERT runs, and this call gets no command. It is used
            ' both as the CustomerId value and as the method's result.
            intIDCustomer = GetNextID("tblCustomers", "CustomerId")

            ' Each value appended below must stay in the same position as its column in this list.
            ' CompanyId is always written as 0.
            strSql = "INSERT INTO tblCustomers (CompanyId, CustomerId, AccountNumber, Name, Alias, Address, City"
            strSql &= ", StateId, ZipCode, Phone, Fax, ContactName, ContactJobTitle, ContactPhone"
            strSql &= ", ContactMobile, ContactFax, ContactEmail, ContactBirthDate, ContactEspouseName"
            strSql &= ", ContactEspouseBirthDate, ContactAnniversary, ContactHomeAddress, ContactCity, ContactStateId"
            strSql &= ", ContactZipCode, Comments, ContactComments, SalesPersonId, PaymentConditionId"
            strSql &= ", CreditLimit, SaleTypeId, StatusId, BillToId, BillAddress, BillCity, BillStateId, BillZipCode, BillName, ShippingLabelTypeId, UpcLabelTypeId"
            strSql &= ", TransitTime1, TransitTime2, ProductionPlantId, ShipmentMethodOfPayment, OrderTypeId, ConsolidationPointId, EDIAllowances "
            strSql &= ", AllowMixPallets, DateTransferred,ForeignId, OwnerCompanyId, CustomerType, GlobalID, CustomerGroupId, FinancialCharges, SalespersonCode, SalesPerson, AccountStatusCode) VALUES "

            ' Properties
            strSql += "(0 ," + intIDCustomer.ToString() + "," + FormatSQLString(Customer.AccountNumber)

            ' Names longer than 150 characters are cut to their first 150. For example, a
            ' 200-character name stores characters 0 to 149. Name must not be Nothing, because its
            ' Length is read here.
            If Customer.Name.Length > 150 Then
                strSql += "," + FormatSQLString(Customer.Name.Substring(0, 150))
            Else
                strSql += "," + FormatSQLString(Customer.Name)
            End If

            strSql += "," + FormatSQLString(Customer.Alias)
            strSql += "," + FormatSQLString(Customer.Location.Address)
            strSql += "," + FormatSQLString(Customer.Location.City)

            ' A missing state, or a state id of -1, is stored as NULL. The contact's home state
            ' and the billing state follow the same rule.
            If Customer.Location.State Is Nothing OrElse Customer.Location.State.Id = -1 Then
                strSql &= ", NULL"
            Else
                strSql += "," + FormatSQLString(Customer.Location.State.Id)
            End If

            strSql += "," + FormatSQLString(Customer.Location.ZipCode)
            strSql += "," + FormatSQLString(Customer.Phone)
            strSql += "," + FormatSQLString(Customer.Fax)
            strSql += "," + FormatSQLString(Customer.Contact.Name)
            strSql += "," + FormatSQLString(Customer.Contact.JobTitle)
            strSql += "," + FormatSQLString(Customer.Contact.Phone)
            strSql += "," + FormatSQLString(Customer.Contact.Mobile)
            strSql += "," + FormatSQLString(Customer.Contact.Fax)
            strSql += "," + FormatSQLString(Customer.Contact.Email)
            strSql += "," + FormatSQLString(Customer.Contact.BirthDate)
            strSql += "," + FormatSQLString(Customer.Contact.EspouseName)
            strSql += "," + FormatSQLString(Customer.Contact.EspouseBirthDate)
            strSql += "," + FormatSQLString(Customer.Contact.Anniversary)
            strSql += "," + FormatSQLString(Customer.Contact.HomeLocation.Address)
            strSql += "," + FormatSQLString(Customer.Contact.HomeLocation.City)

            If Customer.Contact.HomeLocation.State Is Nothing OrElse Customer.Contact.HomeLocation.State.Id = -1 Then
                strSql &= ", NULL"
            Else
                strSql += "," + FormatSQLString(Customer.Contact.HomeLocation.State.Id)
            End If

            strSql += "," + FormatSQLString(Customer.Contact.HomeLocation.ZipCode)
            strSql += "," + FormatSQLString(Customer.Comments)
            strSql += "," + FormatSQLString(Customer.Contact.Comments)
            strSql += "," + FormatSQLString(Customer.SalespersonId)
            strSql += "," + FormatSQLString(Customer.PaymentConditionId)
            strSql += "," + FormatSQLString(Customer.CreditLimit)
            strSql += "," + FormatSQLString(Customer.SaleTypeId)
            ' A StatusId or BillToId of -1 means unset and becomes NULL. IIf evaluates both
            ' branches, so FormatSQLString runs even when NULL is chosen.
            strSql += "," + IIf(Customer.StatusId <> -1, FormatSQLString(Customer.StatusId), "NULL")
            strSql += "," + IIf(Customer.BillToId <> -1, FormatSQLString(Customer.BillToId), "NULL")
            strSql += "," + FormatSQLString(Customer.BillLocation.Address)
            strSql += "," + FormatSQLString(Customer.BillLocation.City)

            If Customer.BillLocation.State Is Nothing OrElse Customer.BillLocation.State.Id = -1 Then
                strSql &= ", NULL"
            Else
                strSql += "," + FormatSQLString(Customer.BillLocation.State.Id)
            End If

            strSql += "," + FormatSQLString(Customer.BillLocation.ZipCode)
            strSql += "," + FormatSQLString(Customer.BillName)
            strSql += "," + FormatSQLString(Customer.ShippingLabelTypeId)
            strSql += "," + FormatSQLString(Customer.UpcLabelTypeId)
            strSql += "," + FormatSQLString(Customer.TransitTime1)
            strSql += "," + FormatSQLString(Customer.TransitTime2)
            strSql += "," + FormatSQLString(Customer.ProductionPlantId)
            strSql += "," + FormatSQLString(Customer.ShipmentMethodOfPayment)
            strSql += "," + FormatSQLString(Customer.OrderTypeId)
            strSql += "," + FormatSQLString(Customer.ConsolidationPointId)
            strSql += "," + FormatSQLString(Customer.EDIAllowances)
            strSql += "," + FormatSQLString(Customer.AllowMixPallets)
            ' DateTransferred takes the database server's clock at insert time, not a value from
            ' the entity.
            strSql &= ", GETDATE()"
            ' A negative ForeignId or OwnerId is stored as NULL. Other values are written with
            ' ToString rather than FormatSQLString.
            strSql += "," + IIf(Customer.ForeignId >= 0, Customer.ForeignId.ToString(), "NULL")
            strSql += "," + IIf(Customer.OwnerId >= 0, Customer.OwnerId.ToString(), "NULL")
            ' Only CustomerType.Enterprise is stored as 1, and every other type as 0.
            strSql = strSql & "," & IIf(Customer.Type = CustomerType.Enterprise, "1", "0").ToString()
            strSql += "," + FormatSQLString(Customer.GlobalID)
            ' This check is > -1, so a group id of 0 is stored and not treated as unset.
            If Customer.CustomerGroupId > -1 Then
                strSql += "," + FormatSQLString(Customer.CustomerGroupId)
            Else
                strSql &= ", NULL"
            End If

            ' A FinancialCharges with no value is stored as 0, not NULL.
            If Not Customer.FinancialCharges.HasValue Then
                strSql &= ", 0"
            Else
                strSql += "," + FormatSQLString(Customer.FinancialCharges)
            End If

            ' A SalesPersonCode of Nothing becomes NULL. An empty string is not treated the same
            ' way and goes through FormatSQLString. SalesPersonName and AccountStatusCode below
            ' use the same rule, and SalesPersonName fills the SalesPerson column.
            If Customer.SalesPersonCode Is Nothing Then
                strSql &= ", NULL"
            Else
                strSql += "," + FormatSQLString(Customer.SalesPersonCode)
            End If

            If Customer.SalesPersonName Is Nothing Then
                strSql &= ", NULL"
            Else
                strSql += "," + FormatSQLString(Customer.SalesPersonName)
            End If

            If Customer.AccountStatusCode Is Nothing Then
                strSql &= ", NULL"
            Else
                strSql += "," + FormatSQLString(Customer.AccountStatusCode)
            End If

            ' This closes the VALUES list, which now holds one value for each column named above.
            strSql &= ")"

            dbcmd.CommandText = strSql
            ' The whole row is written by this single statement, so nothing is stored if it fails.
            dbcmd.ExecuteNonQuery()
            blnresult = True
        Catch ex As Exception
            ' The exception is thrown again, so the caller sees the failure only after the Finally
            ' block has run.
            blnresult = False
            Throw ex
        Finally
            ' This runs on success and on failure, so the connection opened above is always closed
            ' and both objects are disposed.
            DBCn.Close()
            dbcmd.Dispose()
            DBCn.Dispose()
        End Try

        ' This line is reached only when the INSERT succeeded, so the id returned is the one now
        ' stored.
        Return intIDCustomer
    End Function

#End Region

End Class
