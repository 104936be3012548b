' Holds one customer record as a plain data object. It stores account and name text, phone and
' comment text, integer ids pointing at other records, credit figures, shipping and labeling
' settings, and enum-valued modes. Every property is a direct get/set over a protected field with
' no validation or side effects, so values are stored exactly as given, including Nothing and
' negatives. The constructor and a few field initializers supply starting values, and everything
' else starts at its type default. Address and contact data appear twice: as nested Location and
' Contact objects and as flat text fields.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities

''' <summary>
''' Binary serialization copies every field, including the protected ones and the nested Location
''' and Contact objects, so any field type added here must also be serializable or serializing a
''' Customer fails at run time.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class Customer
    Inherits JalriNo.Common.BusinessEntities.GlobalBusinessEntity

    ''' <summary>
    ''' Creates the three nested objects so a new Customer's members can be filled without a null
    ''' check first. Location and BillLocation are two separate instances, so writing to one does
    ''' not change the other. The setters can still put Nothing back later.
    ''' </summary>
    Sub New()
        Location = New Location
        Contact = New Contact
        BillLocation = New Location
    End Sub

    ''' <summary>
    ''' The fields are Protected, so derived classes can read and write them directly and bypass the
    ''' properties. The properties add no logic today, so both routes behave the same, but a check
    ''' added to a setter would not cover direct field writes.
    ''' </summary>
    Protected _CompanyId As Integer
    Protected _AccountNumber As String
    Protected _Name As String
    Protected _Phone As String
    Protected _Fax As String
    Protected _CustomerGroupId As Integer
    Protected _Location As Location
    Protected _Contact As Contact
    Protected _SalespersonId As Integer
    Protected _PaymentConditionId As Integer
    Protected _SaleTypeId As Integer
    ''' <summary>
    ''' A new customer reports StatusId 1, not 0, so a Customer that is built and saved without
    ''' setting a status carries 1.
    ''' </summary>
    Protected _StatusId As Integer = 1
    ''' <summary>
    ''' CreditLimit and OpenCredit are Double, unlike the Decimal amounts on order lines, so
    ''' arithmetic on them follows floating-point rounding. Nothing here compares one against the
    ''' other.
    ''' </summary>
    Protected _CreditLimit As Double
    Protected _Comments As String
    ''' <summary>
    ''' BillToId starts at -1 rather than 0, so code that looks for an unset bill-to id must compare
    ''' with -1.
    ''' </summary>
    Protected _BillToId As Integer = -1
    Protected _BillName As String
    Protected _BillLocation As Location
    Protected _UserId As Integer
    Protected _OpenCredit As Double
    Protected _ShippingLabelTypeId As Integer
    Protected _UpcLabelTypeId As Integer
    Protected _TransitTime1 As Integer
    Protected _TransitTime2 As Integer
    Protected _ShipmentMethodOfPayment As String
    Protected _ProductionPlantId As Integer
    Protected _OrderTypeId As Integer
    Protected _ConsolidationPointId As Integer
    ''' <summary>
    ''' Both are Integer rather than Boolean, so callers and serializers see numbers, not
    ''' True/False. The explicit 0 is the same value they would hold without an initializer.
    ''' </summary>
    Protected _EDIAllowances As Integer = 0
    Protected _AllowMixPallets As Integer = 0
    Protected _Alias As String
    ''' <summary>
    ''' Enum fields with no initializer start at the member whose value
    ''' is 0. If an enum has no such member, the property reads as an unnamed value.
    ''' </summary>
    Protected _Type As JalriNo.Enums.CustomerType
    ''' <summary>
    ''' InvoicingMode and ShippingMode start at their Single members, while _MultiStoreBillingMode
    ''' has no initializer and follows the zero-value rule noted on _Type.
    ''' </summary>
    Protected _InvoicingMode As JalriNo.Enums.InvoicingMode = JalriNo.Enums.InvoicingMode.Single
    Protected _ShippingMode As JalriNo.Enums.ShippingMode = JalriNo.Enums.ShippingMode.Single
    Protected _MultiStoreBillingMode As JalriNo.Enums.MultiStoreBillingMode
    ''' <summary>
    ''' These flat address and contact fields are separate from the Location and Contact objects.
    ''' Nothing in this class copies between them, so setting Address leaves Location untouched and
    ''' the reverse is also true. Whoever fills a Customer decides which form holds the data.
    ''' </summary>
    Protected _Address As String
    Protected _StateId As Integer
    Protected _ZipCode As String
    Protected _ContactName As String
    Protected _ContactPhone As String
    Protected _ContactEmail As String
    Protected _FacilityDefaultId As Integer
    Protected _CarrierDefaultId As Integer
    ''' <summary>
    ''' Nullable, so Nothing means no value was stored, which differs from 0. Reading .Value while
    ''' it holds Nothing throws InvalidOperationException, so check HasValue or use
    ''' GetValueOrDefault.
    ''' </summary>
    Protected _FinancialCharges As Integer?
    Protected _SalesPersonCode As String
    Protected _SalesPersonName As String
    Protected _AccountStatusCode As String

    Public Property CompanyId As Integer
        Get
            Return _CompanyId
        End Get
        Set(value As Integer)
            _CompanyId = value
        End Set
    End Property

    Public Property AccountNumber As String
        Get
            Return _AccountNumber
        End Get
        Set(value As String)
            _AccountNumber = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(value As String)
            _Phone = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            _Fax = value
        End Set
    End Property

    Public Property CustomerGroupId As Integer
        Get
            Return _CustomerGroupId
        End Get
        Set(value As Integer)
            _CustomerGroupId = value
        End Set
    End Property

    Public Property Location As Location
        Get
            Return _Location
        End Get
        Set(value As Location)
            _Location = value
        End Set
    End Property

    Public Property Contact As Contact
        Get
            Return _Contact
        End Get
        Set(value As Contact)
            _Contact = value
        End Set
    End Property

    Public Property SalespersonId As Integer
        Get
            Return _SalespersonId
        End Get
        Set(value As Integer)
            _SalespersonId = value
        End Set
    End Property

    Public Property PaymentConditionId As Integer
        Get
            Return _PaymentConditionId
        End Get
        Set(value As Integer)
            _PaymentConditionId = value
        End Set
    End Property

    Public Property SaleTypeId As Integer
        Get
            Return _SaleTypeId
        End Get
        Set(value As Integer)
            _SaleTypeId = value
        End Set
    End Property

    Public Property StatusId As Integer
        Get
            Return _StatusId
        End Get
        Set(value As Integer)
            _StatusId = value
        End Set
    End Property

    Public Property CreditLimit As Double
        Get
            Return _CreditLimit
        End Get
        Set(value As Double)
            _CreditLimit = value
        End Set
    End Property


    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    Public Property BillToId As Integer
        Get
            Return _BillToId
        End Get
        Set(value As Integer)
            _BillToId = value
        End Set
    End Property

    Public Property BillName As String
        Get
            Return _BillName
        End Get
        Set(value As String)
            _BillName = value
        End Set
    End Property

    Public Property BillLocation As Location
        Get
            Return _BillLocation
        End Get
        Set(value As Location)
            _BillLocation = value
        End Set
    End Property

    Public Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(value As Integer)
            _UserId = value
        End Set
    End Property

    Public Property OpenCredit As Double
        Get
            Return _OpenCredit
        End Get
        Set(value As Double)
            _OpenCredit = value
        End Set
    End Property

    Public Property ShippingLabelTypeId As Integer
        Get
            Return _ShippingLabelTypeId
        End Get
        Set(value As Integer)
            _ShippingLabelTypeId = value
        End Set
    End Property

    Public Property UpcLabelTypeId As Integer
        Get
            Return _UpcLabelTypeId
        End Get
        Set(value As Integer)
            _UpcLabelTypeId = value
        End Set
    End Property

    Public Property TransitTime1 As Integer
        Get
            Return _TransitTime1
        End Get
        Set(value As Integer)
            _TransitTime1 = value
        End Set
    End Property

    Public Property TransitTime2 As Integer
        Get
            Return _TransitTime2
        End Get
        Set(value As Integer)
            _TransitTime2 = value
        End Set
    End Property

    Public Property ShipmentMethodOfPayment As String
        Get
            Return _ShipmentMethodOfPayment
        End Get
        Set(value As String)
            _ShipmentMethodOfPayment = value
        End Set
    End Property

    Public Property ProductionPlantId As Integer
        Get
            Return _ProductionPlantId
        End Get
        Set(value As Integer)
            _ProductionPlantId = value
        End Set
    End Property


    Public Property OrderTypeId As Integer
        Get
            Return _OrderTypeId
        End Get
        Set(value As Integer)
            _OrderTypeId = value
        End Set
    End Property

    Public Property ConsolidationPointId As Integer
        Get
            Return _ConsolidationPointId
        End Get
        Set(value As Integer)
            _ConsolidationPointId = value
        End Set
    End Property

    Public Property EDIAllowances As Integer
        Get
            Return _EDIAllowances
        End Get
        Set(value As Integer)
            _EDIAllowances = value
        End Set
    End Property

    Public Property AllowMixPallets As Integer
        Get
            Return _AllowMixPallets
        End Get
        Set(value As Integer)
            _AllowMixPallets = value
        End Set
    End Property

    ''' <summary>
    ''' The brackets let the reserved word Alias serve as a member name. Other .NET languages and
    ''' serializers see it simply as Alias.
    ''' </summary>
    Public Property [Alias] As String
        Get
            Return _Alias
        End Get
        Set(value As String)
            _Alias = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other enum properties, the setter stores any value cast to the enum type, including
    ''' numbers with no named member. Nothing here checks that the value is defined.
    ''' </summary>
    Public Property Type As Enums.CustomerType
        Get
            Return _Type
        End Get
        Set(value As Enums.CustomerType)
            _Type = value
        End Set
    End Property

    Public Property InvoicingMode As Enums.InvoicingMode
        Get
            Return _InvoicingMode
        End Get
        Set(value As Enums.InvoicingMode)
            _InvoicingMode = value
        End Set
    End Property

    Public Property ShippingMode As Enums.ShippingMode
        Get
            Return _ShippingMode
        End Get
        Set(value As Enums.ShippingMode)
            _ShippingMode = value
        End Set
    End Property

    Public Property MultiStoreBillingMode As Enums.MultiStoreBillingMode
        Get
            Return _MultiStoreBillingMode
        End Get
        Set(value As Enums.MultiStoreBillingMode)
            _MultiStoreBillingMode = value
        End Set
    End Property

    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(value As String)
            _Address = value
        End Set
    End Property

    Public Property StateId As Integer
        Get
            Return _StateId
        End Get
        Set(value As Integer)
            _StateId = value
        End Set
    End Property

    Public Property ZipCode As String
        Get
            Return _ZipCode
        End Get
        Set(value As String)
            _ZipCode = value
        End Set
    End Property

    Public Property ContactName As String
        Get
            Return _ContactName
        End Get
        Set(value As String)
            _ContactName = value
        End Set
    End Property

    Public Property ContactPhone As String
        Get
            Return _ContactPhone
        End Get
        Set(value As String)
            _ContactPhone = value
        End Set
    End Property

    Public Property ContactEmail As String
        Get
            Return _ContactEmail
        End Get
        Set(value As String)
            _ContactEmail = value
        End Set
    End Property

    Public Property FacilityDefaultId As Integer
        Get
            Return _FacilityDefaultId
        End Get
        Set(value As Integer)
            _FacilityDefaultId = value
        End Set
    End Property

    Public Property CarrierDefaultId As Integer
        Get
            Return _CarrierDefaultId
        End Get
        Set(value As Integer)
            _CarrierDefaultId = value
        End Set
    End Property

    Public Property FinancialCharges As Integer?
        Get
            Return _FinancialCharges
        End Get
        Set(value As Integer?)
            _FinancialCharges = value
        End Set
    End Property

    Public Property SalesPersonCode As String
        Get
            Return _SalesPersonCode
        End Get
        Set(value As String)
            _SalesPersonCode = value
        End Set
    End Property

    Public Property SalesPersonName As String
        Get
            Return _SalesPersonName
        End Get
        Set(value As String)
            _SalesPersonName = value
        End Set
    End Property

    Public Property AccountStatusCode As String
        Get
            Return _AccountStatusCode
        End Get
        Set(value As String)
            _AccountStatusCode = value
        End Set
    End Property

End Class
