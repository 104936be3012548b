Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities

' Loaders and lookups that the other DBManagerCustomers pieces call: customers, thin customers
' and thin groups mapped from a reader over tblCustomers / qryCustomers / tblCustomerGroups, and
' the child identifiers of a customer recipe identifier.
Partial Public Class DBManagerCustomers

    ''' <summary>
    ''' The value of a column, or Nothing when the reader has no such column (the callers' queries
    ''' differ: tblCustomers has CustomerGroupId, the group listings give GroupId).
    ''' </summary>
    Private Shared Function ColumnValue(ByVal DataReader As IDataReader, ByVal ColumnName As String) As Object
        For i As Integer = 0 To DataReader.FieldCount - 1
            If String.Equals(DataReader.GetName(i), ColumnName, StringComparison.OrdinalIgnoreCase) Then
                Return DataReader.GetValue(i)
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function LoadState(ByVal DataReader As IDataReader, ByVal ColumnName As String) As ThinState
        Dim State As New ThinState
        State.Id = CInt(Cast(ColumnValue(DataReader, ColumnName), TypeCode.Int32, False))
        Return State
    End Function

    Protected Function LoadThinCustomer(ByVal DataReader As IDataReader) As ThinCustomer
        Dim Result As New ThinCustomer
        Result.Id = CInt(Cast(ColumnValue(DataReader, "CustomerId"), TypeCode.Int32, False))
        Result.Name = CStr(Cast(ColumnValue(DataReader, "Name"), TypeCode.String, False))
        Result.AccountNumber = CStr(Cast(ColumnValue(DataReader, "AccountNumber"), TypeCode.String, False))
        Result.Alias = CStr(Cast(ColumnValue(DataReader, "Alias"), TypeCode.String, False))
        Result.CustomerGroupId = CInt(Cast(If(ColumnValue(DataReader, "CustomerGroupId"), ColumnValue(DataReader, "GroupId")), TypeCode.Int32, False))
        Result.TransitTime1 = CInt(Cast(ColumnValue(DataReader, "TransitTime1"), TypeCode.Int32, False))
        Result.TransitTime2 = CInt(Cast(ColumnValue(DataReader, "TransitTime2"), TypeCode.Int32, False))
        Result.CreatedBy = CStr(Cast(ColumnValue(DataReader, "CreatedBy"), TypeCode.String, False))
        Result.CreationDate = CDate(Cast(ColumnValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        Result.ModifiedBy = CStr(Cast(ColumnValue(DataReader, "ModifiedBy"), TypeCode.String, False))
        Result.DateModified = CDate(Cast(ColumnValue(DataReader, "DateModified"), TypeCode.DateTime, False))
        Result.GlobalID = CStr(Cast(ColumnValue(DataReader, "GlobalID"), TypeCode.String, False))
        Return Result
    End Function

    ''' <summary>
    ''' Maps the tblCustomers columns that UpdateCustomer writes back onto a Customer.
    ''' </summary>
    Protected Function LoadCustomer(ByVal DataReader As IDataReader) As Customer
        Dim Result As New Customer
        Result.Id = CInt(Cast(ColumnValue(DataReader, "CustomerId"), TypeCode.Int32, False))
        Result.CompanyId = CInt(Cast(ColumnValue(DataReader, "CompanyId"), TypeCode.Int32, False))
        Result.AccountNumber = CStr(Cast(ColumnValue(DataReader, "AccountNumber"), TypeCode.String, False))
        Result.Name = CStr(Cast(ColumnValue(DataReader, "Name"), TypeCode.String, False))
        Result.Alias = CStr(Cast(ColumnValue(DataReader, "Alias"), TypeCode.String, False))
        Result.Phone = CStr(Cast(ColumnValue(DataReader, "Phone"), TypeCode.String, False))
        Result.Fax = CStr(Cast(ColumnValue(DataReader, "Fax"), TypeCode.String, False))
        Result.CustomerGroupId = CInt(Cast(If(ColumnValue(DataReader, "CustomerGroupId"), ColumnValue(DataReader, "GroupId")), TypeCode.Int32, False))

        Result.Address = CStr(Cast(ColumnValue(DataReader, "Address"), TypeCode.String, False))
        Result.StateId = CInt(Cast(ColumnValue(DataReader, "StateId"), TypeCode.Int32, False))
        Result.ZipCode = CStr(Cast(ColumnValue(DataReader, "ZipCode"), TypeCode.String, False))
        Result.Location.Address = Result.Address
        Result.Location.City = CStr(Cast(ColumnValue(DataReader, "City"), TypeCode.String, False))
        Result.Location.State = LoadState(DataReader, "StateId")
        Result.Location.ZipCode = Result.ZipCode

        Result.SalespersonId = CInt(Cast(ColumnValue(DataReader, "SalesPersonId"), TypeCode.Int32, False))
        Result.PaymentConditionId = CInt(Cast(ColumnValue(DataReader, "PaymentConditionId"), TypeCode.Int32, False))
        Result.SaleTypeId = CInt(Cast(ColumnValue(DataReader, "SaleTypeId"), TypeCode.Int32, False))
        Result.StatusId = CInt(Cast(ColumnValue(DataReader, "StatusId"), TypeCode.Int32, False))
        Result.CreditLimit = CDbl(Cast(ColumnValue(DataReader, "CreditLimit"), TypeCode.Double, False))
        Result.OpenCredit = CDbl(Cast(ColumnValue(DataReader, "OpenCredit"), TypeCode.Double, False))
        Result.Comments = CStr(Cast(ColumnValue(DataReader, "Comments"), TypeCode.String, False))
        Result.UserId = CInt(Cast(ColumnValue(DataReader, "UserId"), TypeCode.Int32, False))

        Result.BillToId = CInt(Cast(ColumnValue(DataReader, "BillToId"), TypeCode.Int32, False))
        Result.BillName = CStr(Cast(ColumnValue(DataReader, "BillName"), TypeCode.String, False))
        Result.BillLocation.Address = CStr(Cast(ColumnValue(DataReader, "BillAddress"), TypeCode.String, False))
        Result.BillLocation.City = CStr(Cast(ColumnValue(DataReader, "BillCity"), TypeCode.String, False))
        Result.BillLocation.State = LoadState(DataReader, "BillStateId")
        Result.BillLocation.ZipCode = CStr(Cast(ColumnValue(DataReader, "BillZipCode"), TypeCode.String, False))

        Result.ContactName = CStr(Cast(ColumnValue(DataReader, "ContactName"), TypeCode.String, False))
        Result.ContactPhone = CStr(Cast(ColumnValue(DataReader, "ContactPhone"), TypeCode.String, False))
        Result.ContactEmail = CStr(Cast(ColumnValue(DataReader, "ContactEmail"), TypeCode.String, False))
        Result.Contact.Name = Result.ContactName
        Result.Contact.JobTitle = CStr(Cast(ColumnValue(DataReader, "ContactJobTitle"), TypeCode.String, False))
        Result.Contact.HomeLocation.Address = CStr(Cast(ColumnValue(DataReader, "ContactHomeAddress"), TypeCode.String, False))
        Result.Contact.HomeLocation.City = CStr(Cast(ColumnValue(DataReader, "ContactCity"), TypeCode.String, False))
        Result.Contact.HomeLocation.State = LoadState(DataReader, "ContactStateId")
        Result.Contact.HomeLocation.ZipCode = CStr(Cast(ColumnValue(DataReader, "ContactZipCode"), TypeCode.String, False))
        Result.Contact.Phone = Result.ContactPhone
        Result.Contact.Mobile = CStr(Cast(ColumnValue(DataReader, "ContactMobile"), TypeCode.String, False))
        Result.Contact.Fax = CStr(Cast(ColumnValue(DataReader, "ContactFax"), TypeCode.String, False))
        Result.Contact.Email = Result.ContactEmail
        Result.Contact.Comments = CStr(Cast(ColumnValue(DataReader, "ContactComments"), TypeCode.String, False))
        Result.Contact.BirthDate = CDate(Cast(ColumnValue(DataReader, "ContactBirthDate"), TypeCode.DateTime, False))
        Result.Contact.EspouseName = CStr(Cast(ColumnValue(DataReader, "ContactEspouseName"), TypeCode.String, False))
        Result.Contact.EspouseBirthDate = CDate(Cast(ColumnValue(DataReader, "ContactEspouseBirthDate"), TypeCode.DateTime, False))
        Result.Contact.Anniversary = CDate(Cast(ColumnValue(DataReader, "ContactAnniversary"), TypeCode.DateTime, False))

        Result.ShippingLabelTypeId = CInt(Cast(ColumnValue(DataReader, "ShippingLabelTypeId"), TypeCode.Int32, False))
        Result.UpcLabelTypeId = CInt(Cast(ColumnValue(DataReader, "UpcLabelTypeId"), TypeCode.Int32, False))
        Result.TransitTime1 = CInt(Cast(ColumnValue(DataReader, "TransitTime1"), TypeCode.Int32, False))
        Result.TransitTime2 = CInt(Cast(ColumnValue(DataReader, "TransitTime2"), TypeCode.Int32, False))
        Result.ShipmentMethodOfPayment = CStr(Cast(ColumnValue(DataReader, "ShipmentMethodOfPayment"), TypeCode.String, False))
        Result.ProductionPlantId = CInt(Cast(ColumnValue(DataReader, "ProductionPlantId"), TypeCode.Int32, False))
        Result.OrderTypeId = CInt(Cast(ColumnValue(DataReader, "OrderTypeId"), TypeCode.Int32, False))
        Result.ConsolidationPointId = CInt(Cast(ColumnValue(DataReader, "ConsolidationPointId"), TypeCode.Int32, False))
        Result.EDIAllowances = CInt(Cast(ColumnValue(DataReader, "EDIAllowances"), TypeCode.Int32, False))
        Result.AllowMixPallets = CInt(Cast(ColumnValue(DataReader, "AllowMixPallets"), TypeCode.Int32, False))
        Result.Type = CInt(Cast(ColumnValue(DataReader, "CustomerType"), TypeCode.Int32, False))
        Result.InvoicingMode = CInt(Cast(ColumnValue(DataReader, "InvoicingMode"), TypeCode.Int32, False))
        Result.ShippingMode = CInt(Cast(ColumnValue(DataReader, "ShippingMode"), TypeCode.Int32, False))
        Result.FacilityDefaultId = CInt(Cast(ColumnValue(DataReader, "FacilityDefaultId"), TypeCode.Int32, False))
        Result.CarrierDefaultId = CInt(Cast(ColumnValue(DataReader, "DefaultCarrierId"), TypeCode.Int32, False))
        Result.FinancialCharges = Cast(ColumnValue(DataReader, "FinancialCharges"), TypeCode.Int32, True)
        Result.SalesPersonCode = Cast(ColumnValue(DataReader, "SalespersonCode"), TypeCode.String, True)
        Result.SalesPersonName = Cast(ColumnValue(DataReader, "SalesPerson"), TypeCode.String, True)

        Result.ForeignId = CInt(Cast(ColumnValue(DataReader, "ForeignId"), TypeCode.Int32, False))
        Result.GlobalID = CStr(Cast(ColumnValue(DataReader, "GlobalID"), TypeCode.String, False))
        Result.DateTransferred = CDate(Cast(ColumnValue(DataReader, "DateTransferred"), TypeCode.DateTime, False))
        Result.CreationDate = CDate(Cast(ColumnValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        Result.DateModified = CDate(Cast(ColumnValue(DataReader, "DateModified"), TypeCode.DateTime, False))
        Result.ModifiedBy = CStr(Cast(ColumnValue(DataReader, "ModifiedBy"), TypeCode.String, False))
        Return Result
    End Function

    Protected Function LoadThinCustomerGroup(ByVal DataReader As IDataReader) As ThinCustomerGroup
        Dim Result As New ThinCustomerGroup
        Result.Id = CInt(Cast(ColumnValue(DataReader, "GroupId"), TypeCode.Int32, False))
        Result.Name = CStr(Cast(ColumnValue(DataReader, "Name"), TypeCode.String, False))
        Result.AccountNumber = CStr(Cast(ColumnValue(DataReader, "AccountNumber"), TypeCode.String, False))
        Result.PullDateType = CInt(Cast(ColumnValue(DataReader, "PullDateType"), TypeCode.Int32, False))
        Result.PullDateTitle = CStr(Cast(ColumnValue(DataReader, "PullDateTitle"), TypeCode.String, False))
        Result.PullDateFormat = CStr(Cast(ColumnValue(DataReader, "PullDateFormat"), TypeCode.String, False))
        Result.ProductGettingMode = CInt(Cast(ColumnValue(DataReader, "ProductGettingMode"), TypeCode.Int32, False))
        Result.AllocationManagerId = Cast(ColumnValue(DataReader, "AllocationManagerId"), TypeCode.Int32, True)
        Result.VarianceDays = New List(Of Integer)
        Result.CreatedBy = CStr(Cast(ColumnValue(DataReader, "CreatedBy"), TypeCode.String, False))
        Result.CreationDate = CDate(Cast(ColumnValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        Return Result
    End Function

    ''' <summary>
    ''' The group with this id from tblCustomerGroups, or Nothing when there is none.
    ''' </summary>
    Public Function GetThinCustomerGroup(ByVal CustomerGroupId As Integer) As ThinCustomerGroup
        Dim Result As ThinCustomerGroup = Nothing
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblCustomerGroups WHERE GroupId = @GroupId", cn)
            cmd.Parameters.AddWithValue("@GroupId", CustomerGroupId)
            cn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    Result = LoadThinCustomerGroup(dr)
                End If
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' The identifiers whose ParentCustomerRecipeIdentifierId is the given one, each loaded with
    ''' its own children.
    ''' </summary>
    Public Function GetCustomerRecipeIdentifiersChildren(ByVal ParentCustomerRecipeIdentifierId As Integer) As List(Of CustomerRecipeIdentifier)
        Dim Result As New List(Of CustomerRecipeIdentifier)
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblCustomerRecipeIdentifiers WHERE ParentCustomerRecipeIdentifierId = @ParentId", cn)
            cmd.Parameters.AddWithValue("@ParentId", ParentCustomerRecipeIdentifierId)
            cn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Result.Add(LoadCustomerRecipeIdentifier(dr))
                End While
            End Using
        End Using
        Return Result
    End Function

End Class
