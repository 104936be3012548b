Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports GeneralBE = JalriNo.General.BusinessEntities


Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

#Region "Add, Update & Delete Customers"



    ''' <summary>
    ''' Actualiza la informacion de un cliente
    ''' </summary>
    ''' <param name="Customer">Cliente a actualizar</param>
    Public Function UpdateCustomer(ByVal Customer As Customer, ByVal contextCommand As SqlCommand) As Integer
        ' Runs on the caller's command. Its connection, and any transaction on it, are neither
        ' opened nor closed here, and CommandText is overwritten, so text the caller set earlier
        ' is lost. The return is ExecuteNonQuery's row count, which is 0 when no row has
        ' Customer.Id.
        Try

            Dim strSQL As String
            contextCommand.CommandType = CommandType.Text

            strSQL = "UPDATE tblCustomers SET "
            ' Every value is turned into SQL text by FormatSQLString and concatenated, so the
            ' update runs as one literal statement with no parameters.
            strSQL += " AccountNumber = " + FormatSQLString(Customer.AccountNumber)
            ' A Name over 150 characters is cut to its first 150, so a 200-character name stores
            ' characters 0 to 149. A Nothing Name throws NullReferenceException here, before any
            ' SQL runs.
            If Customer.Name.Length > 150 Then
                strSQL += ", Name = " + FormatSQLString(Customer.Name.Substring(0, 150))
            Else
                strSQL += ", Name = " + FormatSQLString(Customer.Name)
            End If
            strSQL += ", Address = " + FormatSQLString(Customer.Location.Address)
            strSQL += ", Alias = " + FormatSQLString(Customer.Alias)
            strSQL += ", City = " + FormatSQLString(Customer.Location.City)
            ' Nothing or -1 means no state and writes NULL, and OrElse keeps State.Id from being
            ' read on a Nothing state. The bill and contact states below follow the same rule.
            If Customer.Location.State Is Nothing OrElse Customer.Location.State.Id = -1 Then
                strSQL += ", StateId = NULL"
            Else
                strSQL += ", StateId = " + FormatSQLString(Customer.Location.State.Id)
            End If
            strSQL += ", ZipCode = " + FormatSQLString(Customer.Location.ZipCode)

            strSQL += ", Phone = " + FormatSQLString(Customer.Phone)
            strSQL += ", Fax = " + FormatSQLString(Customer.Fax)


            strSQL += ", SalesPersonId = " + FormatSQLString(Customer.SalespersonId)
            strSQL += ", PaymentConditionId = " + FormatSQLString(Customer.PaymentConditionId)
            strSQL += ", CreditLimit = " + FormatSQLString(Customer.CreditLimit)

            strSQL += ", SaleTypeId = " + FormatSQLString(Customer.SaleTypeId)
            strSQL += ", Comments = " + FormatSQLString(Customer.Comments)

            ' StatusId and BillToId treat only -1 as empty. CustomerGroupId, FacilityDefaultId and
            ' CarrierDefaultId below test > -1 instead, so a value of -5 is written as -5 here but
            ' as NULL there.
            strSQL += ", StatusId = " + IIf(Customer.StatusId <> -1, FormatSQLString(Customer.StatusId), "NULL")

            strSQL += ", BillToId =" + IIf(Customer.BillToId <> -1, FormatSQLString(Customer.BillToId), "NULL")
            strSQL += ", BillAddress = " + FormatSQLString(Customer.BillLocation.Address)
            strSQL += ", BillCity = " + FormatSQLString(Customer.BillLocation.City)
            If Customer.BillLocation.State Is Nothing OrElse Customer.BillLocation.State.Id = -1 Then
                strSQL += ", BillStateId = NULL"
            Else
                strSQL += ", BillStateId = " + FormatSQLString(Customer.BillLocation.State.Id)
            End If
            strSQL += ", BillZipCode = " + FormatSQLString(Customer.BillLocation.ZipCode)
            strSQL += ", BillName = " + FormatSQLString(Customer.BillName)

            strSQL += ", ContactName = " + FormatSQLString(Customer.Contact.Name)
            strSQL += ", ContactJobTitle = " + FormatSQLString(Customer.Contact.JobTitle)
            strSQL += ", ContactHomeAddress = " + FormatSQLString(Customer.Contact.HomeLocation.Address)
            strSQL += ", ContactCity = " + FormatSQLString(Customer.Contact.HomeLocation.City)
            If Customer.Contact.HomeLocation.State Is Nothing OrElse Customer.Contact.HomeLocation.State.Id = -1 Then
                strSQL += ", ContactStateId = NULL"
            Else
                strSQL += ", ContactStateId = " + FormatSQLString(Customer.Contact.HomeLocation.State.Id)
            End If


            strSQL += ", ContactZipCode = " + FormatSQLString(Customer.Contact.HomeLocation.ZipCode)
            strSQL += ", ContactPhone = " + FormatSQLString(Customer.Contact.Phone)
            strSQL += ", ContactMobile = " + FormatSQLString(Customer.Contact.Mobile)
            strSQL += ", ContactFax = " + FormatSQLString(Customer.Contact.Fax)
            strSQL += ", ContactEmail = " + FormatSQLString(Customer.Contact.Email)
            strSQL += ", ContactComments = " + FormatSQLString(Customer.Contact.Comments)


            ' The three dates go through FormatSQLString as given, and this method applies no NULL
            ' rule of its own to them, unlike the ids.
            strSQL += ", ContactBirthDate = " + FormatSQLString(Customer.Contact.BirthDate)
            strSQL += ", ContactEspouseName = " + FormatSQLString(Customer.Contact.EspouseName)
            strSQL += ", ContactEspouseBirthDate = " + FormatSQLString(Customer.Contact.EspouseBirthDate)
            strSQL += ", ContactAnniversary = " + FormatSQLString(Customer.Contact.Anniversary)

            strSQL += ", ShippingLabelTypeId = " + FormatSQLString(Customer.ShippingLabelTypeId)
            strSQL += ", UpcLabelTypeId = " + FormatSQLString(Customer.UpcLabelTypeId)

            strSQL += ", TransitTime1 = " + FormatSQLString(Customer.TransitTime1)
            strSQL += ", TransitTime2 = " + FormatSQLString(Customer.TransitTime2)

            strSQL += ", ProductionPlantId = " + FormatSQLString(Customer.ProductionPlantId)
            strSQL += ", ShipmentMethodOfPayment = " + FormatSQLString(Customer.ShipmentMethodOfPayment)
            strSQL += ", OrderTypeId = " + FormatSQLString(Customer.OrderTypeId)
            strSQL += ", ConsolidationPointId = " + FormatSQLString(Customer.ConsolidationPointId)

            strSQL += ", EDIAllowances = " + FormatSQLString(Customer.EDIAllowances)
            strSQL += ", AllowMixPallets = " + FormatSQLString(Customer.AllowMixPallets)

            ' DateModified and ModifiedBy come from the Customer as supplied, so whatever the
            ' caller left in them is written. DateTransferred below ignores the Customer and takes
            ' the server clock.
            strSQL += ", DateModified = " + FormatSQLString(Customer.DateModified)
            strSQL += ", ModifiedBy = " + FormatSQLString(Customer.ModifiedBy)

            strSQL += ", DateTransferred = GETDATE()"
            strSQL += ", GlobalID = " + FormatSQLString(Customer.GlobalID)
            If (Customer.CustomerGroupId > -1) Then
                strSQL += ", CustomerGroupId = " + FormatSQLString(Customer.CustomerGroupId)
            Else
                strSQL += ", CustomerGroupId = NULL"
            End If
            If (Customer.FacilityDefaultId > -1) Then
                strSQL += ", FacilityDefaultId = " + FormatSQLString(Customer.FacilityDefaultId)
            Else
                strSQL += ", FacilityDefaultId = NULL"
            End If
            If (Customer.CarrierDefaultId > -1) Then
                ' The property CarrierDefaultId is stored in the DefaultCarrierId column, the same
                ' column LoadCustomer reads it from.
                strSQL += ", DefaultCarrierId = " + FormatSQLString(Customer.CarrierDefaultId)
            Else
                strSQL += ", DefaultCarrierId = NULL"
            End If
            strSQL += ", FinancialCharges = " + FormatSQLString(Customer.FinancialCharges)
            ' AccountStatusCode is written although LoadCustomer does not read it, so a customer
            ' that is loaded and then saved writes back whatever that property holds.
            strSQL += ", AccountStatusCode = " + FormatSQLString(Customer.AccountStatusCode)

            ' Columns not listed above, such as CompanyId, OpenCredit and UserId, keep their
            ' stored values. Customer.Id is an integer, so its text needs no quoting.
            strSQL += " WHERE CustomerId = " + Customer.Id.ToString()

            contextCommand.CommandText = strSQL
            Dim intRes As Integer = contextCommand.ExecuteNonQuery()

            Return intRes

        Catch exp As Exception
            Throw exp
        End Try

    End Function



    ''' <summary>
    ''' Actualiza la informacion de un cliente (solo la localizacion)
    ''' </summary>
    ''' <param name="CustomerId">Id del cliente a actualizar</param>
    ''' <param name="Phone">Nuevo telefono del cliente</param>
    ''' <param name="Location">Nueva localizacion del cliente</param>
    Public Function UpdateCustomerLocation(ByVal CustomerId As Integer, ByVal Phone As String, ByVal Location As GeneralBE.Location) As Boolean
        ' Resolves the state and country by code, inserting either one when it is missing. It then
        ' updates the address columns and phone of one customer on its own connection.
        Dim objConn As New SqlConnection(ConnString)
        Dim objCmd As New SqlCommand
        Dim strSQL As String
        Dim intStateId As Integer
        Dim intCountryId As Integer
        Dim blnReturn As Boolean

        ' Going by the tests below, GetStateId and GetCountryId return -1 for an unknown code. A
        ' state or country still at -1 after the insert attempt makes the method return False
        ' before the connection is opened.
        intStateId = GetStateId((Location.State.Code))
        intCountryId = GetCountryId(Location.State.Country.Code)

        If intCountryId = -1 Then intCountryId = InsertCountry(DirectCast(Location.State.Country, Country)).Id

        If intStateId = -1 Then intStateId = InsertState(Location.State).Id

        If intStateId = -1 OrElse intCountryId = -1 Then Return False

        ' The resolved ids are written back into the caller's Location object, so after the call
        ' its State.Id and Country.Id hold database ids. The DirectCast needs State.Country to be
        ' a Country, or it throws InvalidCastException.
        Location.State.Id = intStateId
        DirectCast(Location.State.Country, Country).Id = intCountryId

        objConn.Open()

        Try
            objCmd.Connection = objConn
            objCmd.CommandType = CommandType.Text

            strSQL = "UPDATE tblCustomers SET "
            strSQL += "  Address = " + FormatSQLString(Location.Address)
            strSQL += ", City = " + FormatSQLString(Location.City)
            ' Unlike UpdateCustomer, this also writes the State text column from State.Name
            ' alongside StateId.
            strSQL += ", State = " + FormatSQLString(Location.State.Name)
            strSQL += ", StateId = " + FormatSQLString(Location.State.Id)
            strSQL += ", ZipCode = " + FormatSQLString(Location.ZipCode)

            strSQL += ", Phone = " + FormatSQLString(Phone)

            strSQL += " WHERE CustomerId = " + CustomerId.ToString()

            objCmd.CommandText = strSQL

            ' The affected-row count is discarded, so an unknown CustomerId still returns True.
            objCmd.ExecuteNonQuery()

            blnReturn = True

        Catch exp As Exception
            ' The exception is rethrown, so this False never reaches the caller. The only False
            ' result comes from the id check above.
            blnReturn = False
            Throw exp
        Finally
            objConn.Close()
            objCmd.Dispose()
            objConn.Dispose()
        End Try

        Return blnReturn

    End Function


#End Region

End Class
