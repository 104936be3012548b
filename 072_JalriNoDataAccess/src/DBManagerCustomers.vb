#Region " Imports "

Imports System.Data
Imports System.Data.SqlClient

Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities

#End Region

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

    ''' <summary>
    ''' The connection string is passed to the base class, and UpdateCustomer later reads it back
    ''' through ConnString each time it opens a connection.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region " Customer Methods "

#Region " Save Queries "

    '// Save Customer
    Public Function UpdateCustomer(ByVal Customer As BusinessEntities.Customer) As Boolean

        ' Each call builds its own connection and command, and the Finally block releases both, so
        ' no database state is shared between calls.
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand

        Dim strQuery As String

        Try

            ' The connection is opened inside the Try, so if opening fails the Finally block still
            ' runs to close and dispose the objects.
            objConnection.Open()

            objCommand.Connection = objConnection
            objCommand.CommandType = CommandType.Text

            ' The whole UPDATE is built as one text statement that rewrites every listed column of
            ' the row. Each value from the entity goes through FormatSQLString before it is
            ' appended, except the Id in the WHERE clause.
            strQuery = "UPDATE tblCustomers SET "
            strQuery += " AccountNumber = " + DBManagerCommon.FormatSQLString(Customer.AccountNumber)
            strQuery += ", Name = " + DBManagerCommon.FormatSQLString(Customer.Name)
            ' Customer.Location, BillLocation, Contact and Contact.HomeLocation are read without
            ' any Nothing check, so all of them must be set before this method is called.
            strQuery += ", Address = " + DBManagerCommon.FormatSQLString(Customer.Location.Address)
            strQuery += ", Alias = " + DBManagerCommon.FormatSQLString(Customer.Alias)
            strQuery += ", City = " + DBManagerCommon.FormatSQLString(Customer.Location.City)

            ' A missing State and a State whose Id is -1 both mean "no state" and write NULL.
            ' OrElse skips the Id check when State is Nothing, so Id is never read from a Nothing
            ' object. For example, a State with Id 5 appends ", StateId = " followed by the
            ' formatted 5.
            If Customer.Location.State Is Nothing OrElse Customer.Location.State.Id = -1 Then
                strQuery += ", StateId = NULL"
            Else
                strQuery += ", StateId = " + DBManagerCommon.FormatSQLString(Customer.Location.State.Id)
            End If

            strQuery += ", ZipCode = " + DBManagerCommon.FormatSQLString(Customer.Location.ZipCode)
            strQuery += ", Phone = " + DBManagerCommon.FormatSQLString(Customer.Phone)
            strQuery += ", Fax = " + DBManagerCommon.FormatSQLString(Customer.Fax)
            strQuery += ", SalesPersonId = " + DBManagerCommon.FormatSQLString(Customer.SalespersonId)
            strQuery += ", PaymentConditionId = " + DBManagerCommon.FormatSQLString(Customer.PaymentConditionId)
            strQuery += ", SaleTypeId = " + DBManagerCommon.FormatSQLString(Customer.SaleTypeId)
            strQuery += ", StatusId = " + DBManagerCommon.FormatSQLString(Customer.StatusId)
            strQuery += ", Comments = " + DBManagerCommon.FormatSQLString(Customer.Comments)
            strQuery += ", BillToId = " + DBManagerCommon.FormatSQLString(Customer.BillToId)
            strQuery += ", BillAddress = " + DBManagerCommon.FormatSQLString(Customer.BillLocation.Address)
            strQuery += ", BillCity = " + DBManagerCommon.FormatSQLString(Customer.BillLocation.City)

            ' The billing state uses the same rule: Nothing or Id -1 writes BillStateId = NULL.
            If Customer.BillLocation.State Is Nothing OrElse Customer.BillLocation.State.Id = -1 Then
                strQuery += ", BillStateId = NULL"
            Else
                strQuery += ", BillStateId = " + DBManagerCommon.FormatSQLString(Customer.BillLocation.State.Id)
            End If

            strQuery += ", BillZipCode = " + DBManagerCommon.FormatSQLString(Customer.BillLocation.ZipCode)
            strQuery += ", BillName = " + DBManagerCommon.FormatSQLString(Customer.BillName)
            strQuery += ", ContactName = " + DBManagerCommon.FormatSQLString(Customer.Contact.Name)
            strQuery += ", ContactJobTitle = " + DBManagerCommon.FormatSQLString(Customer.Contact.JobTitle)
            strQuery += ", ContactHomeAddress = " + DBManagerCommon.FormatSQLString(Customer.Contact.HomeLocation.Address)
            strQuery += ", ContactCity = " + DBManagerCommon.FormatSQLString(Customer.Contact.HomeLocation.City)

            ' The contact's home state uses the same rule again and writes ContactStateId.
            If Customer.Contact.HomeLocation.State Is Nothing OrElse Customer.Contact.HomeLocation.State.Id = -1 Then
                strQuery += ", ContactStateId = NULL"
            Else
                strQuery += ", ContactStateId = " + DBManagerCommon.FormatSQLString(Customer.Contact.HomeLocation.State.Id)
            End If

            strQuery += ", ContactZipCode = " + DBManagerCommon.FormatSQLString(Customer.Contact.HomeLocation.ZipCode)
            strQuery += ", ContactPhone = " + DBManagerCommon.FormatSQLString(Customer.Contact.Phone)
            strQuery += ", ContactMobile = " + DBManagerCommon.FormatSQLString(Customer.Contact.Mobile)
            strQuery += ", ContactFax = " + DBManagerCommon.FormatSQLString(Customer.Contact.Fax)
            strQuery += ", ContactEmail = " + DBManagerCommon.FormatSQLString(Customer.Contact.Email)
            strQuery += ", ContactComments = " + DBManagerCommon.FormatSQLString(Customer.Contact.Comments)
            strQuery += ", ContactBirthDate = " + DBManagerCommon.FormatSQLString(Customer.Contact.BirthDate)
            strQuery += ", ContactEspouseName = " + DBManagerCommon.FormatSQLString(Customer.Contact.EspouseName)
            strQuery += ", ContactEspouseBirthDate = " + DBManagerCommon.FormatSQLString(Customer.Contact.EspouseBirthDate)
            strQuery += ", ContactAnniversary = " + DBManagerCommon.FormatSQLString(Customer.Contact.Anniversary)
            strQuery += ", ShippingLabelTypeId = " + DBManagerCommon.FormatSQLString(Customer.ShippingLabelTypeId)
            strQuery += ", UpcLabelTypeId = " + DBManagerCommon.FormatSQLString(Customer.UpcLabelTypeId)
            strQuery += ", TransitTime1 = " + DBManagerCommon.FormatSQLString(Customer.TransitTime1)
            strQuery += ", TransitTime2 = " + DBManagerCommon.FormatSQLString(Customer.TransitTime2)
            strQuery += ", ProductionPlantId = " + DBManagerCommon.FormatSQLString(Customer.ProductionPlantId)
            strQuery += ", ShipmentMethodOfPayment = " + DBManagerCommon.FormatSQLString(Customer.ShipmentMethodOfPayment)
            strQuery += ", OrderTypeId = " + DBManagerCommon.FormatSQLString(Customer.OrderTypeId)
            strQuery += ", ConsolidationPointId = " + DBManagerCommon.FormatSQLString(Customer.ConsolidationPointId)
            strQuery += ", EDIAllowances = " + DBManagerCommon.FormatSQLString(Customer.EDIAllowances)
            strQuery += ", AllowMixPallets = " + DBManagerCommon.FormatSQLString(Customer.AllowMixPallets)
            strQuery += ", DateModified = " + DBManagerCommon.FormatSQLString(Customer.DateModified)
            strQuery += ", ModifiedBy = " + DBManagerCommon.FormatSQLString(Customer.ModifiedBy)

            ' DateTransferred is set from the database server's clock by GETDATE(), while
            ' DateModified above comes from the entity.
            strQuery += ", DateTransferred = GETDATE()"

            strQuery += ", GlobalID = " + DBManagerCommon.FormatSQLString(Customer.GlobalID)

            'Add financial charges
            If Customer.FinancialCharges Is Nothing = True Then
                strQuery += ", FinancialCharges = 0"
            Else
                strQuery += ", FinancialCharges = " + DBManagerCommon.FormatSQLString(Customer.FinancialCharges)
            End If

            ' Only values of 0 or more are written. For example, 0 is stored as 0, while -1 or any
            ' other negative value becomes NULL.
            If Customer.CustomerGroupId > -1 Then
                strQuery += ", CustomerGroupId = " + DBManagerCommon.FormatSQLString(Customer.CustomerGroupId)
            Else
                strQuery += ", CustomerGroupId = NULL"
            End If

            ' FacilityDefaultId follows the same rule: 0 or more is written, and a negative value
            ' becomes NULL.
            If Customer.FacilityDefaultId > -1 Then
                strQuery += ", FacilityDefaultId = " + DBManagerCommon.FormatSQLString(Customer.FacilityDefaultId)
            Else
                strQuery += ", FacilityDefaultId = NULL"
            End If

            ' The same rule applies here, but the property CarrierDefaultId is written to a column
            ' named DefaultCarrierId.
            If Customer.CarrierDefaultId > -1 Then
                strQuery += ", DefaultCarrierId = " + DBManagerCommon.FormatSQLString(Customer.CarrierDefaultId)
            Else
                strQuery += ", DefaultCarrierId = NULL"
            End If

            ' Only Nothing becomes NULL. An empty string is not Nothing, so it goes through
            ' FormatSQLString like any other value.
            If Customer.SalesPersonCode Is Nothing = True Then
                strQuery += ", SalespersonCode = NULL"
            Else
                strQuery += ", SalespersonCode = " + DBManagerCommon.FormatSQLString(Customer.SalesPersonCode)
            End If

            ' SalesPersonName is written to a column named SalesPerson, and Nothing becomes NULL.
            If Customer.SalesPersonName Is Nothing = True Then
                strQuery += ", SalesPerson = NULL"
            Else
                strQuery += ", SalesPerson = " + DBManagerCommon.FormatSQLString(Customer.SalesPersonName)
            End If

            ' The row is chosen by Customer.Id. If no row has that Id, the statement changes
            ' nothing and raises no error.
            strQuery += " WHERE CustomerId = " & Customer.Id.ToString

            'execute query
            objCommand.CommandText = strQuery
            ' The number of affected rows is not checked, so the method returns True even when no
            ' customer row matched.
            objCommand.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            UpdateCustomer = False
            ' Any failure while opening the connection or running the statement is passed on to
            ' the caller, and the Finally block still releases the resources.
            Throw ex
        Finally
            ' The connection is closed first, then the command and the connection are disposed.
            ' This runs on both the success path and the failure path.
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

#End Region

#End Region

End Class
