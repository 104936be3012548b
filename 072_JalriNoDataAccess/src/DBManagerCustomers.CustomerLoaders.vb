' Loaders and lookups that the other DBManagerCustomers pieces call: customers, thin customers
' and thin groups mapped from a reader over tblCustomers / qryCustomers / tblCustomerGroups, and
' the child identifiers of a customer recipe identifier.
Partial Public Class DBManagerCustomers

    ''' <summary>
    ''' Builds a ThinState whose only set member is Id, read from the given column. The three
    ''' location states in LoadCustomer each come from their own id column (StateId, BillStateId,
    ''' ContactStateId), so a loaded state carries no name or code.
    ''' </summary>
    Private Shared Function LoadState(ByVal DataReader As IDataReader, ByVal ColumnName As String) As ThinState
        Dim State As New ThinState
        State.Id = CInt(Cast(ReaderValue(DataReader, ColumnName), TypeCode.Int32, False))
        Return State
    End Function

    ''' <summary>
    ''' Fills the short customer form from the same column names LoadCustomer uses, so one reader
    ''' row can feed either loader. Every value goes through ReaderValue and Cast before the CInt,
    ''' CStr or CDate conversion.
    ''' </summary>
    Protected Function LoadThinCustomer(ByVal DataReader As IDataReader) As ThinCustomer
        Dim Result As New ThinCustomer
        Result.Id = CInt(Cast(ReaderValue(DataReader, "CustomerId"), TypeCode.Int32, False))
        Result.Name = CStr(Cast(ReaderValue(DataReader, "Name"), TypeCode.String, False))
        Result.AccountNumber = CStr(Cast(ReaderValue(DataReader, "AccountNumber"), TypeCode.String, False))
        Result.Alias = CStr(Cast(ReaderValue(DataReader, "Alias"), TypeCode.String, False))
        ' VB's two-argument If returns the first value unless it is Nothing. A row that gives
        ' CustomerGroupId uses it, and a row that yields Nothing for it falls back to its GroupId
        ' column. LoadCustomer repeats the same fallback.
        Result.CustomerGroupId = CInt(Cast(If(ReaderValue(DataReader, "CustomerGroupId"), ReaderValue(DataReader, "GroupId")), TypeCode.Int32, False))
        Result.TransitTime1 = CInt(Cast(ReaderValue(DataReader, "TransitTime1"), TypeCode.Int32, False))
        Result.TransitTime2 = CInt(Cast(ReaderValue(DataReader, "TransitTime2"), TypeCode.Int32, False))
        Result.CreatedBy = CStr(Cast(ReaderValue(DataReader, "CreatedBy"), TypeCode.String, False))
        ' The DateCreated column lands in CreationDate, here and in LoadCustomer, so the column
        ' and property names differ.
        Result.CreationDate = CDate(Cast(ReaderValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        Result.ModifiedBy = CStr(Cast(ReaderValue(DataReader, "ModifiedBy"), TypeCode.String, False))
        Result.DateModified = CDate(Cast(ReaderValue(DataReader, "DateModified"), TypeCode.DateTime, False))
        Result.GlobalID = CStr(Cast(ReaderValue(DataReader, "GlobalID"), TypeCode.String, False))
        Return Result
    End Function

    ''' <summary>
    ''' Maps the tblCustomers columns that UpdateCustomer writes back onto a Customer.
    ''' </summary>
    Protected Function LoadCustomer(ByVal DataReader As IDataReader) As Customer
        ' Location, BillLocation, Contact and Contact.HomeLocation are assigned into without being
        ' created here. This relies on a new Customer already holding those objects; otherwise the
        ' first such line throws NullReferenceException.
        Dim Result As New Customer
        Result.Id = CInt(Cast(ReaderValue(DataReader, "CustomerId"), TypeCode.Int32, False))
        Result.CompanyId = CInt(Cast(ReaderValue(DataReader, "CompanyId"), TypeCode.Int32, False))
        Result.AccountNumber = CStr(Cast(ReaderValue(DataReader, "AccountNumber"), TypeCode.String, False))
        Result.Name = CStr(Cast(ReaderValue(DataReader, "Name"), TypeCode.String, False))
        Result.Alias = CStr(Cast(ReaderValue(DataReader, "Alias"), TypeCode.String, False))
        Result.Phone = CStr(Cast(ReaderValue(DataReader, "Phone"), TypeCode.String, False))
        Result.Fax = CStr(Cast(ReaderValue(DataReader, "Fax"), TypeCode.String, False))
        Result.CustomerGroupId = CInt(Cast(If(ReaderValue(DataReader, "CustomerGroupId"), ReaderValue(DataReader, "GroupId")), TypeCode.Int32, False))

        ' Address and ZipCode are stored on the customer and, below, again on Location.
        ' UpdateCustomer writes the Address and ZipCode columns from Location, so an edit made
        ' only to Customer.Address or Customer.ZipCode is not saved.
        Result.Address = CStr(Cast(ReaderValue(DataReader, "Address"), TypeCode.String, False))
        Result.StateId = CInt(Cast(ReaderValue(DataReader, "StateId"), TypeCode.Int32, False))
        Result.ZipCode = CStr(Cast(ReaderValue(DataReader, "ZipCode"), TypeCode.String, False))
        Result.Location.Address = Result.Address
        Result.Location.City = CStr(Cast(ReaderValue(DataReader, "City"), TypeCode.String, False))
        ' StateId is read twice, once as the plain StateId above and once into a ThinState here.
        ' UpdateCustomer writes the column from Location.State.Id and stores a Nothing state or -1
        ' as NULL.
        Result.Location.State = LoadState(DataReader, "StateId")
        Result.Location.ZipCode = Result.ZipCode

        ' The column is SalesPersonId while the property is SalespersonId. Similar mismatches
        ' appear below for DefaultCarrierId, CustomerType and SalesPerson.
        Result.SalespersonId = CInt(Cast(ReaderValue(DataReader, "SalesPersonId"), TypeCode.Int32, False))
        Result.PaymentConditionId = CInt(Cast(ReaderValue(DataReader, "PaymentConditionId"), TypeCode.Int32, False))
        Result.SaleTypeId = CInt(Cast(ReaderValue(DataReader, "SaleTypeId"), TypeCode.Int32, False))
        Result.StatusId = CInt(Cast(ReaderValue(DataReader, "StatusId"), TypeCode.Int32, False))
        Result.CreditLimit = CDbl(Cast(ReaderValue(DataReader, "CreditLimit"), TypeCode.Double, False))
        Result.OpenCredit = CDbl(Cast(ReaderValue(DataReader, "OpenCredit"), TypeCode.Double, False))
        Result.Comments = CStr(Cast(ReaderValue(DataReader, "Comments"), TypeCode.String, False))
        Result.UserId = CInt(Cast(ReaderValue(DataReader, "UserId"), TypeCode.Int32, False))

        Result.BillToId = CInt(Cast(ReaderValue(DataReader, "BillToId"), TypeCode.Int32, False))
        Result.BillName = CStr(Cast(ReaderValue(DataReader, "BillName"), TypeCode.String, False))
        Result.BillLocation.Address = CStr(Cast(ReaderValue(DataReader, "BillAddress"), TypeCode.String, False))
        Result.BillLocation.City = CStr(Cast(ReaderValue(DataReader, "BillCity"), TypeCode.String, False))
        Result.BillLocation.State = LoadState(DataReader, "BillStateId")
        Result.BillLocation.ZipCode = CStr(Cast(ReaderValue(DataReader, "BillZipCode"), TypeCode.String, False))

        Result.ContactName = CStr(Cast(ReaderValue(DataReader, "ContactName"), TypeCode.String, False))
        Result.ContactPhone = CStr(Cast(ReaderValue(DataReader, "ContactPhone"), TypeCode.String, False))
        Result.ContactEmail = CStr(Cast(ReaderValue(DataReader, "ContactEmail"), TypeCode.String, False))
        ' Contact.Name, Contact.Phone and Contact.Email copy the flat ContactName, ContactPhone
        ' and ContactEmail values. UpdateCustomer writes those three columns from Contact and
        ' never reads the flat properties.
        Result.Contact.Name = Result.ContactName
        Result.Contact.JobTitle = CStr(Cast(ReaderValue(DataReader, "ContactJobTitle"), TypeCode.String, False))
        Result.Contact.HomeLocation.Address = CStr(Cast(ReaderValue(DataReader, "ContactHomeAddress"), TypeCode.String, False))
        Result.Contact.HomeLocation.City = CStr(Cast(ReaderValue(DataReader, "ContactCity"), TypeCode.String, False))
        Result.Contact.HomeLocation.State = LoadState(DataReader, "ContactStateId")
        Result.Contact.HomeLocation.ZipCode = CStr(Cast(ReaderValue(DataReader, "ContactZipCode"), TypeCode.String, False))
        Result.Contact.Phone = Result.ContactPhone
        Result.Contact.Mobile = CStr(Cast(ReaderValue(DataReader, "ContactMobile"), TypeCode.String, False))
        Result.Contact.Fax = CStr(Cast(ReaderValue(DataReader, "ContactFax"), TypeCode.String, False))
        Result.Contact.Email = Result.ContactEmail
        Result.Contact.Comments = CStr(Cast(ReaderValue(DataReader, "ContactComments"), TypeCode.String, False))
        Result.Contact.BirthDate = CDate(Cast(ReaderValue(DataReader, "ContactBirthDate"), TypeCode.DateTime, False))
        Result.Contact.EspouseName = CStr(Cast(ReaderValue(DataReader, "ContactEspouseName"), TypeCode.String, False))
        Result.Contact.EspouseBirthDate = CDate(Cast(ReaderValue(DataReader, "ContactEspouseBirthDate"), TypeCode.DateTime, False))
        Result.Contact.Anniversary = CDate(Cast(ReaderValue(DataReader, "ContactAnniversary"), TypeCode.DateTime, False))

        Result.ShippingLabelTypeId = CInt(Cast(ReaderValue(DataReader, "ShippingLabelTypeId"), TypeCode.Int32, False))
        Result.UpcLabelTypeId = CInt(Cast(ReaderValue(DataReader, "UpcLabelTypeId"), TypeCode.Int32, False))
        Result.TransitTime1 = CInt(Cast(ReaderValue(DataReader, "TransitTime1"), TypeCode.Int32, False))
        Result.TransitTime2 = CInt(Cast(ReaderValue(DataReader, "TransitTime2"), TypeCode.Int32, False))
        Result.ShipmentMethodOfPayment = CStr(Cast(ReaderValue(DataReader, "ShipmentMethodOfPayment"), TypeCode.String, False))
        Result.ProductionPlantId = CInt(Cast(ReaderValue(DataReader, "ProductionPlantId"), TypeCode.Int32, False))
        Result.OrderTypeId = CInt(Cast(ReaderValue(DataReader, "OrderTypeId"), TypeCode.Int32, False))
        Result.ConsolidationPointId = CInt(Cast(ReaderValue(DataReader, "ConsolidationPointId"), TypeCode.Int32, False))
        Result.EDIAllowances = CInt(Cast(ReaderValue(DataReader, "EDIAllowances"), TypeCode.Int32, False))
        Result.AllowMixPallets = CInt(Cast(ReaderValue(DataReader, "AllowMixPallets"), TypeCode.Int32, False))
        Result.Type = CInt(Cast(ReaderValue(DataReader, "CustomerType"), TypeCode.Int32, False))
        Result.InvoicingMode = CInt(Cast(ReaderValue(DataReader, "InvoicingMode"), TypeCode.Int32, False))
        Result.ShippingMode = CInt(Cast(ReaderValue(DataReader, "ShippingMode"), TypeCode.Int32, False))
        Result.FacilityDefaultId = CInt(Cast(ReaderValue(DataReader, "FacilityDefaultId"), TypeCode.Int32, False))
        Result.CarrierDefaultId = CInt(Cast(ReaderValue(DataReader, "DefaultCarrierId"), TypeCode.Int32, False))
        ' These three pass True to Cast and are assigned without a CInt or CStr wrapper, so the
        ' properties receive Cast's result as it comes back. Of the three, UpdateCustomer writes
        ' back only FinancialCharges.
        Result.FinancialCharges = Cast(ReaderValue(DataReader, "FinancialCharges"), TypeCode.Int32, True)
        Result.SalesPersonCode = Cast(ReaderValue(DataReader, "SalespersonCode"), TypeCode.String, True)
        Result.SalesPersonName = Cast(ReaderValue(DataReader, "SalesPerson"), TypeCode.String, True)

        ' ForeignId and DateTransferred are read here. UpdateCustomer, however, overwrites
        ' DateTransferred with the server's GETDATE() and never writes ForeignId, CompanyId,
        ' OpenCredit or UserId.
        Result.ForeignId = CInt(Cast(ReaderValue(DataReader, "ForeignId"), TypeCode.Int32, False))
        Result.GlobalID = CStr(Cast(ReaderValue(DataReader, "GlobalID"), TypeCode.String, False))
        Result.DateTransferred = CDate(Cast(ReaderValue(DataReader, "DateTransferred"), TypeCode.DateTime, False))
        Result.CreationDate = CDate(Cast(ReaderValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        Result.DateModified = CDate(Cast(ReaderValue(DataReader, "DateModified"), TypeCode.DateTime, False))
        Result.ModifiedBy = CStr(Cast(ReaderValue(DataReader, "ModifiedBy"), TypeCode.String, False))
        Return Result
    End Function

    ''' <summary>
    ''' Maps a tblCustomerGroups row. AllocationManagerId follows the same True-flag path as the
    ''' three customer fields above that skip the conversion wrapper.
    ''' </summary>
    Protected Function LoadThinCustomerGroup(ByVal DataReader As IDataReader) As ThinCustomerGroup
        Dim Result As New ThinCustomerGroup
        Result.Id = CInt(Cast(ReaderValue(DataReader, "GroupId"), TypeCode.Int32, False))
        Result.Name = CStr(Cast(ReaderValue(DataReader, "Name"), TypeCode.String, False))
        Result.AccountNumber = CStr(Cast(ReaderValue(DataReader, "AccountNumber"), TypeCode.String, False))
        Result.PullDateType = CInt(Cast(ReaderValue(DataReader, "PullDateType"), TypeCode.Int32, False))
        Result.PullDateTitle = CStr(Cast(ReaderValue(DataReader, "PullDateTitle"), TypeCode.String, False))
        Result.PullDateFormat = CStr(Cast(ReaderValue(DataReader, "PullDateFormat"), TypeCode.String, False))
        Result.ProductGettingMode = CInt(Cast(ReaderValue(DataReader, "ProductGettingMode"), TypeCode.Int32, False))
        Result.AllocationManagerId = Cast(ReaderValue(DataReader, "AllocationManagerId"), TypeCode.Int32, True)
        ' VarianceDays is always a fresh empty list, not read from the row. It is never Nothing
        ' after this loader, and nothing in this loader fills it.
        Result.VarianceDays = New List(Of Integer)
        Result.CreatedBy = CStr(Cast(ReaderValue(DataReader, "CreatedBy"), TypeCode.String, False))
        Result.CreationDate = CDate(Cast(ReaderValue(DataReader, "DateCreated"), TypeCode.DateTime, False))
        Return Result
    End Function

    ''' <summary>
    ''' The group with this id from tblCustomerGroups, or Nothing when there is none.
    ''' </summary>
    Public Function GetThinCustomerGroup(ByVal CustomerGroupId As Integer) As ThinCustomerGroup
        Dim Result As ThinCustomerGroup = Nothing
        ' GroupId is sent as a parameter rather than concatenated. The nested Using blocks close
        ' the reader first, then dispose the command and the connection, even when the read
        ' throws.
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblCustomerGroups WHERE GroupId = @GroupId", cn)
            cmd.Parameters.AddWithValue("@GroupId", CustomerGroupId)
            cn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader()
                ' Only the first row is read; if several rows shared the GroupId, the rest would
                ' be ignored.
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
        ' Result starts empty, so an id with no children gives an empty list rather than Nothing.
        Dim Result As New List(Of CustomerRecipeIdentifier)
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand("SELECT * FROM tblCustomerRecipeIdentifiers WHERE ParentCustomerRecipeIdentifierId = @ParentId", cn)
            cmd.Parameters.AddWithValue("@ParentId", ParentCustomerRecipeIdentifierId)
            cn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader()
                ' With no ORDER BY, the children come in whatever order the server returns them.
                ' The reader holds cn open across every LoadCustomerRecipeIdentifier call, so any
                ' query that call makes runs while this connection is still busy.
                While dr.Read()
                    Result.Add(LoadCustomerRecipeIdentifier(dr))
                End While
            End Using
        End Using
        Return Result
    End Function

End Class
