' Declares serializable data holders for sale orders, customers, per-store order lines, vendors,
' vendor farms, vendor inventory, vendor types and weekly production costs. Each property either
' reads and writes one protected field or is auto-implemented, and no property validates its
' input. Any consistency between fields is therefore left to whoever fills the object, whether
' totals against parts or ids against the objects they name. ThinSaleOrder nests ThinCustomer,
' ThinCarrier and Facility references, and Vendor nests Location and Contact objects, so
' serializing an outer object carries whatever those references point to.
Imports System.Web.Script.Services
Imports System.Web.Services
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums

''' <summary>
''' Flat sale-order record that sits beside identifiers for company, invoice, customers and related
''' orders with nested ThinCustomer and ThinCarrier objects. The standing-order fields further down
''' are nullable and read Nothing until assigned.
''' </summary>
<ScriptService()> _
<Serializable()> _
Public Class ThinSaleOrder

    Inherits GlobalBusinessEntity

#Region "Protected Attributes"

    Protected _CompanyId As Integer
    ''' <summary>
    ''' Starts at -1 rather than the Integer default of 0, so a new order that is never given an
    ''' invoice id reads -1 here.
    ''' </summary>
    Protected _InvoiceId As Integer = -1
    ''' <summary>
    ''' Nullable yet initialised to -1, not Nothing, so on a fresh instance Invoice.HasValue is True
    ''' and Invoice.Value is -1. Only an explicit assignment of Nothing makes it empty.
    ''' </summary>
    Protected _Invoice As Integer? = -1
    ''' <summary>
    ''' Starts at -1 like _InvoiceId. The FinalCustomer property below is a separate object and is
    ''' never filled from this id.
    ''' </summary>
    Protected _FinalCustomerId As Integer = -1
    ''' <summary>
    ''' Starts as Nothing, so callers must check Customer before reading its Name or AccountNumber.
    ''' CustomerId and CustomerCode are separate fields and are not kept in step with this object.
    ''' </summary>
    Protected _Customer As ThinCustomer
    ''' <summary>
    ''' Starts as Nothing like _Customer. Nothing here creates a carrier.
    ''' </summary>
    Protected _Carrier As ThinCarrier
    Protected _SalesPerson As String
    Protected _SaleTypeId As Integer
    Protected _PONumber As String
    ''' <summary>
    ''' Initialised to an empty string while _PONumber stays Nothing, so the two PO fields differ on
    ''' a fresh instance. Reading .Length works on this one but throws on PONumber.
    ''' </summary>
    Protected _FinalCustomerPONumber As String = ""
    ''' <summary>
    ''' No initialiser, so a fresh order has DateTime.MinValue here, unlike _DeliveryDate below.
    ''' Code that treats the two dates alike must allow for their different starting values.
    ''' </summary>
    Protected _DueDate As DateTime
    ''' <summary>
    ''' Built from a fixed value instead of left at DateTime.MinValue, so a fresh order reports that
    ''' value. A comparison against DateTime.MinValue will not match it.
    ''' </summary>
    Protected _DeliveryDate As DateTime = New DateTime(1900, 1, 1)
    ''' <summary>
    ''' Nullable, unlike the two dates above, so a fresh order reads Nothing here rather than any
    ''' date.
    ''' </summary>
    Protected _FulFillmentDate As DateTime?
    ''' <summary>
    ''' Held as free text; nothing in this class parses it or checks it as a time.
    ''' </summary>
    Protected _CutoffTime As String
    Protected _Comments As String
    ''' <summary>
    ''' Allocated and Released are independent flags. No setter stops both being True, and neither
    ''' is tied to Status.
    ''' </summary>
    Protected _Allocated As Boolean
    Protected _Released As Boolean
    ''' <summary>
    ''' This enum field and the three below have no initialiser, so each starts at the member whose
    ''' underlying value is 0.
    ''' </summary>
    Protected _SalesProgram As SalesProgram
    Protected _LabelPrintingMode As LabelPrintingMode
    Protected _InvoicingMode As InvoicingMode
    Protected _ShippingMode As ShippingMode
    Protected _StoreAllocationEnabled As Boolean = False
    ''' <summary>
    ''' TotalBoxes and TotalBoxesAssigned are stored separately, and nothing keeps the assigned
    ''' count at or below the total. An order set to 10 total and 12 assigned is kept exactly as
    ''' given.
    ''' </summary>
    Protected _TotalBoxes As Integer
    Protected _TotalBoxesAssigned As Integer
    ''' <summary>
    ''' Starts at -1, while the nullable WeekDay and ShippingDay further down start at Nothing. Both
    ''' styles of default live on the same object.
    ''' </summary>
    Protected _StandingOrderDayOfWeek As Integer = -1
    Protected _CustomerVendorAccountNumberId As Integer?
    Protected _InvoiceIntegrationNumber As String
    ''' <summary>
    ''' Decimal, while ThinSaleOrderLineStore holds its prices as Double, so moving amounts between
    ''' the two types can lose exactness.
    ''' </summary>
    Protected _TotalAmount As Decimal
    ''' <summary>
    ''' No initialiser, so Status starts at the OrderStatus member with underlying value 0.
    ''' </summary>
    Protected _Status As OrderStatus
    ''' <summary>
    ''' A bare Integer rather than an enum, so any value is accepted.
    ''' </summary>
    Protected _SaleOrderRelationShipMode As Integer
    ''' <summary>
    ''' Nullable and starts at Nothing; no code here counts invoices to fill it.
    ''' </summary>
    Protected _NumberOfinvoices As Integer?
    Protected _SaleStandingOrderId As Integer?
    Protected _BillToId As Integer
    Protected _VoidedBy As String
    Protected _CustomerCode As String
    ''' <summary>
    ''' Starts as Nothing; no Facility is created for a new order.
    ''' </summary>
    Protected _Facility As Facility
    Protected _OrderReference As String
    Protected _Tags As String
    ''' <summary>
    ''' No initialiser, so DateCreated reads DateTime.MinValue until a caller sets it.
    ''' </summary>
    Protected _DateCreated As Date
    Protected _PrebookType As Integer?
    ''' <summary>
    ''' IsRealOrder, RelatedOrderId and IsMaster are independent. Setting RelatedOrderId does not
    ''' change either flag.
    ''' </summary>
    Protected _IsRealOrder As Boolean
    Protected _RelatedOrderId As Integer?
    Protected _IsMaster As Boolean
    ''' <summary>
    ''' WeekDay through IsAutoRenewal are all nullable and start at Nothing.
    ''' </summary>
    Protected _WeekDay As Integer?
    Protected _Ocurrency As Integer?
    Protected _StartDate As Date?
    Protected _EndDate As Date?
    Protected _ShippingDay As Integer?
    ''' <summary>
    ''' Boolean? gives three states. An If test on a fresh instance takes the False branch because
    ''' the value is Nothing, not False.
    ''' </summary>
    Protected _IsAutoRenewal As Boolean?
    Protected _ReturnedId As Integer
    Protected _CustomerId As Integer
    Protected _Consecutive As Integer
    Protected _ThirdPartyService As Boolean

#End Region

#Region "Public Attributes"

    ''' <summary>
    ''' Each property below reads and writes its protected field directly, with no checks or
    ''' notification. A subclass writing the field therefore gets the same result as calling the
    ''' setter.
    ''' </summary>
    Public Property CompanyId As Integer
        Get
            Return _CompanyId
        End Get
        Set(value As Integer)
            _CompanyId = value
        End Set
    End Property

    Public Property InvoiceId As Integer
        Get
            Return _InvoiceId
        End Get
        Set(value As Integer)
            _InvoiceId = value
        End Set
    End Property

    ''' <summary>
    ''' Invoice and InvoiceId are separate fields of different types, and setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Property Invoice As Integer?
        Get
            Return _Invoice
        End Get
        Set(value As Integer?)
            _Invoice = value
        End Set
    End Property


    Public Property FinalCustomerId As Integer
        Get
            Return _FinalCustomerId
        End Get
        Set(value As Integer)
            _FinalCustomerId = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented with no protected field above it, unlike its neighbours, so subclasses
    ''' reach it only through the property. It starts as Nothing and is unrelated to
    ''' FinalCustomerId.
    ''' </summary>
    Public Property FinalCustomer As ThinCustomer

    Public Property Customer As ThinCustomer
        Get
            Return _Customer
        End Get
        Set(value As ThinCustomer)
            _Customer = value
        End Set
    End Property

    Public Property SalesPerson As String
        Get
            Return _SalesPerson
        End Get
        Set(ByVal value As String)
            _SalesPerson = value
        End Set
    End Property

    Public Property SaleTypeId As Integer
        Get
            Return _SaleTypeId
        End Get
        Set(ByVal value As Integer)
            _SaleTypeId = value
        End Set
    End Property

    Public Property Carrier As ThinCarrier
        Get
            Return _Carrier
        End Get
        Set(value As ThinCarrier)
            _Carrier = value
        End Set
    End Property

    Public Property PONumber As String
        Get
            Return _PONumber
        End Get
        Set(ByVal value As String)
            _PONumber = value
        End Set
    End Property

    Public Property FinalCustomerPONumber As String
        Get
            Return _FinalCustomerPONumber
        End Get
        Set(ByVal value As String)
            _FinalCustomerPONumber = value
        End Set
    End Property

    Public Property DueDate As DateTime
        Get
            Return _DueDate
        End Get
        Set(ByVal value As DateTime)
            _DueDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the fixed starting value from the field declaration until a caller assigns another
    ''' date.
    ''' </summary>
    Public Property DeliveryDate As DateTime
        Get
            Return _DeliveryDate
        End Get
        Set(ByVal value As DateTime)
            _DeliveryDate = value
        End Set
    End Property

    Public Property FulFillmentDate As DateTime?
        Get
            Return _FulFillmentDate
        End Get
        Set(ByVal value As DateTime?)
            _FulFillmentDate = value
        End Set
    End Property

    Public Property CutoffTime As String
        Get
            Return _CutoffTime
        End Get
        Set(ByVal value As String)
            _CutoffTime = value
        End Set
    End Property

    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    Public Property Allocated As Boolean
        Get
            Return _Allocated
        End Get
        Set(ByVal value As Boolean)
            _Allocated = value
        End Set
    End Property

    Public Property Released As Boolean
        Get
            Return _Released
        End Get
        Set(ByVal value As Boolean)
            _Released = value
        End Set
    End Property

    Public Property SalesProgram As SalesProgram
        Get
            Return _SalesProgram
        End Get
        Set(ByVal value As SalesProgram)
            _SalesProgram = value
        End Set
    End Property

    Public Property TotalBoxes As Integer
        Get
            Return _TotalBoxes
        End Get
        Set(ByVal value As Integer)
            _TotalBoxes = value
        End Set
    End Property

    Public Property TotalBoxesAssigned As Integer
        Get
            Return _TotalBoxesAssigned
        End Get
        Set(ByVal value As Integer)
            _TotalBoxesAssigned = value
        End Set
    End Property

    Public Property LabelPrintingMode As LabelPrintingMode
        Get
            Return _LabelPrintingMode
        End Get
        Set(ByVal value As LabelPrintingMode)
            _LabelPrintingMode = value
        End Set
    End Property

    Public Property InvoicingMode As InvoicingMode
        Get
            Return _InvoicingMode
        End Get
        Set(ByVal value As InvoicingMode)
            _InvoicingMode = value
        End Set
    End Property

    Public Property ShippingMode As ShippingMode
        Get
            Return _ShippingMode
        End Get
        Set(ByVal value As ShippingMode)
            _ShippingMode = value
        End Set
    End Property

    Public Property StoreAllocationEnabled As Boolean
        Get
            Return _StoreAllocationEnabled
        End Get
        Set(ByVal value As Boolean)
            _StoreAllocationEnabled = value
        End Set
    End Property

    Public Property StandingOrderDayOfWeek As Integer
        Get
            Return _StandingOrderDayOfWeek
        End Get
        Set(ByVal value As Integer)
            _StandingOrderDayOfWeek = value
        End Set
    End Property

    Public Property CustomerVendorAccountNumberId As Integer?
        Get
            Return _CustomerVendorAccountNumberId
        End Get
        Set(ByVal value As Integer?)
            _CustomerVendorAccountNumberId = value
        End Set
    End Property

    Public Property InvoiceIntegrationNumber As String
        Get
            Return _InvoiceIntegrationNumber
        End Get
        Set(ByVal value As String)
            _InvoiceIntegrationNumber = value
        End Set
    End Property

    Public Property TotalAmount As Decimal
        Get
            Return _TotalAmount
        End Get
        Set(ByVal value As Decimal)
            _TotalAmount = value
        End Set
    End Property

    Public Property Status As OrderStatus
        Get
            Return _Status
        End Get
        Set(ByVal value As OrderStatus)
            _Status = value
        End Set
    End Property

    Public Property SaleOrderRelationShipMode As Integer
        Get
            Return _SaleOrderRelationShipMode
        End Get
        Set(ByVal value As Integer)
            _SaleOrderRelationShipMode = value
        End Set
    End Property

    Public Property NumberOfinvoices As Integer?
        Get
            Return _NumberOfinvoices
        End Get
        Set(ByVal value As Integer?)
            _NumberOfinvoices = value
        End Set
    End Property

    Public Property SaleStandingOrderId As Integer?
        Get
            Return _SaleStandingOrderId
        End Get
        Set(ByVal value As Integer?)
            _SaleStandingOrderId = value
        End Set
    End Property

    Public Property BillToId As Integer
        Get
            Return _BillToId
        End Get
        Set(ByVal value As Integer)
            _BillToId = value
        End Set
    End Property

    ''' <summary>
    ''' This property and several that follow use the parenthesised declaration form, which behaves
    ''' the same as the form used above.
    ''' </summary>
    Public Property VoidedBy() As String
        Get
            Return _VoidedBy
        End Get
        Set(ByVal value As String)
            _VoidedBy = value
        End Set
    End Property

    Public Property CustomerCode() As String
        Get
            Return _CustomerCode
        End Get
        Set(ByVal value As String)
            _CustomerCode = value
        End Set
    End Property


    Public Property Facility() As Facility
        Get
            Return _Facility
        End Get
        Set(ByVal value As Facility)
            _Facility = value
        End Set
    End Property

    Public Property OrderReference() As String
        Get
            Return _OrderReference
        End Get
        Set(ByVal value As String)
            _OrderReference = value
        End Set
    End Property

    Public Property Tags() As String
        Get
            Return _Tags
        End Get
        Set(ByVal value As String)
            _Tags = value
        End Set
    End Property
    Public Property DateCreated() As Date
        Get
            Return _DateCreated
        End Get
        Set(ByVal value As Date)
            _DateCreated = value
        End Set
    End Property

    Public Property PrebookType As Integer?
        Get
            Return _PrebookType
        End Get
        Set(ByVal value As Integer?)
            _PrebookType = value
        End Set
    End Property

    Public Property IsRealOrder As Boolean
        Get
            Return _IsRealOrder
        End Get
        Set(ByVal value As Boolean)
            _IsRealOrder = value
        End Set
    End Property


    Public Property RelatedOrderId As Integer?
        Get
            Return _RelatedOrderId
        End Get
        Set(ByVal value As Integer?)
            _RelatedOrderId = value
        End Set
    End Property

    Public Property IsMaster As Boolean
        Get
            Return _IsMaster
        End Get
        Set(ByVal value As Boolean)
            _IsMaster = value
        End Set
    End Property


    Public Property WeekDay As Integer?
        Get
            Return _WeekDay
        End Get
        Set(ByVal value As Integer?)
            _WeekDay = value
        End Set
    End Property
    Public Property Ocurrency As Integer?
        Get
            Return _Ocurrency
        End Get
        Set(ByVal value As Integer?)
            _Ocurrency = value
        End Set
    End Property
    Public Property StartDate As Date?
        Get
            Return _StartDate
        End Get
        Set(ByVal value As Date?)
            _StartDate = value
        End Set
    End Property

    Public Property EndDate As Date?
        Get
            Return _EndDate
        End Get
        Set(ByVal value As Date?)
            _EndDate = value
        End Set
    End Property

    Public Property ShippingDay As Integer?
        Get
            Return _ShippingDay
        End Get
        Set(ByVal value As Integer?)
            _ShippingDay = value
        End Set
    End Property
    Public Property IsAutoRenewal As Boolean?
        Get
            Return _IsAutoRenewal
        End Get
        Set(ByVal value As Boolean?)
            _IsAutoRenewal = value
        End Set
    End Property

    Public Property ReturnedId As Integer
        Get
            Return _ReturnedId
        End Get
        Set(value As Integer)
            _ReturnedId = value
        End Set
    End Property
    Public Property CustomerId As Integer
        Get
            Return _CustomerId
        End Get
        Set(value As Integer)
            _CustomerId = value
        End Set
    End Property
    Public Property Consecutive As Integer
        Get
            Return _Consecutive
        End Get
        Set(value As Integer)
            _Consecutive = value
        End Set
    End Property

    Public Property ThirdPartyService As Boolean
        Get
            Return _ThirdPartyService
        End Get
        Set(ByVal value As Boolean)
            _ThirdPartyService = value
        End Set
    End Property


#End Region

End Class

''' <summary>
''' Reduced customer view nested inside ThinSaleOrder. It holds a CustomerGroupId beside a
''' CustomerGroup object, and nothing keeps the two in agreement.
''' </summary>
<ScriptService()> _
<Serializable()> _
Public Class ThinCustomer

    Inherits GlobalBusinessEntity

#Region "Protected Attributes"

    Protected _Name As String
    Protected _AccountNumber As String
    Protected _Alias As String
    Protected _CustomerGroupId As Integer
    Protected _CustomerGroup As ThinCustomerGroup
    ''' <summary>
    ''' TransitTime1 and TransitTime2 are plain Integers with no initialiser, so both read 0 until
    ''' set.
    ''' </summary>
    Protected _TransitTime1 As Integer
    Protected _TransitTime2 As Integer
    ''' <summary>
    ''' Fully qualified through the Companies.BusinessEntities namespace, which is not among the
    ''' imports. It starts as Nothing.
    ''' </summary>
    Protected _ProductionPlant As Companies.BusinessEntities.ThinCompany

#End Region

#Region "Public Attributes"

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property AccountNumber As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal value As String)
            _AccountNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Alias is a Visual Basic keyword, so the property name is bracketed. Callers still write
    ''' customer.Alias.
    ''' </summary>
    Public Property [Alias] As String
        Get
            Return _Alias
        End Get
        Set(ByVal value As String)
            _Alias = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this id does not load or replace the CustomerGroup object below.
    ''' </summary>
    Public Property CustomerGroupId As Integer
        Get
            Return _CustomerGroupId
        End Get
        Set(ByVal value As Integer)
            _CustomerGroupId = value
        End Set
    End Property

    Public Property CustomerGroup As ThinCustomerGroup
        Get
            Return _CustomerGroup
        End Get
        Set(ByVal value As ThinCustomerGroup)
            _CustomerGroup = value
        End Set
    End Property

    Public Property TransitTime1 As Integer
        Get
            Return _TransitTime1
        End Get
        Set(ByVal value As Integer)
            _TransitTime1 = value
        End Set
    End Property
    Public Property TransitTime2 As Integer
        Get
            Return _TransitTime2
        End Get
        Set(ByVal value As Integer)
            _TransitTime2 = value
        End Set
    End Property

    Public Property ProductionPlant As Companies.BusinessEntities.ThinCompany
        Get
            Return _ProductionPlant
        End Get
        Set(ByVal value As Companies.BusinessEntities.ThinCompany)
            _ProductionPlant = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Per-store share of an order line, keyed by LineId and StoreId. It derives from BusinessEntity
''' rather than GlobalBusinessEntity, and its constructor sets the inherited _Id.
''' </summary>
<ScriptService()> _
<Serializable()> _
Public Class ThinSaleOrderLineStore

    Inherits BusinessEntity

#Region "Protected Attributes"

    ''' <summary>
    ''' LineId and StoreId both start at -1, matching the _Id the constructor sets.
    ''' </summary>
    Protected _LineId As Integer = -1
    Protected _StoreId As Integer = -1
    ''' <summary>
    ''' Boxes and BoxesInvoiced are independent. A line with 5 boxes and 7 invoiced is stored
    ''' unchanged.
    ''' </summary>
    Protected _Boxes As Integer
    ''' <summary>
    ''' Nullable Decimal that starts at Nothing, while the prices below are non-nullable Doubles.
    ''' </summary>
    Protected _GoalUnits As Decimal?
    ''' <summary>
    ''' Explicitly 0, while _CustomerPrice starts at -1, so a fresh line reads Price 0.0 and
    ''' CustomerPrice -1.0.
    ''' </summary>
    Protected _Price As Double = 0
    Protected _CustomerPrice As Double = -1
    ''' <summary>
    ''' Starts at -1 like the key fields above.
    ''' </summary>
    Protected _ExternalSequenceNumber As Integer = -1
    Protected _BoxesInvoiced As Integer

#End Region

    ''' <summary>
    ''' Sets the inherited _Id to -1 so a new line starts with the same -1 as LineId and StoreId
    ''' rather than 0.
    ''' </summary>
    Public Sub New()
        _Id = -1
    End Sub

#Region "Public Attributes"

    Public Property LineId As Integer
        Get
            Return _LineId
        End Get
        Set(value As Integer)
            _LineId = value
        End Set
    End Property

    Public Property StoreId As Integer
        Get
            Return _StoreId
        End Get
        Set(value As Integer)
            _StoreId = value
        End Set
    End Property

    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(ByVal value As Integer)
            _Boxes = value
        End Set
    End Property

    Public Property GoalUnits As Decimal?
        Get
            Return _GoalUnits
        End Get
        Set(ByVal value As Decimal?)
            _GoalUnits = value
        End Set
    End Property

    Public Property Price As Double
        Get
            Return _Price
        End Get
        Set(ByVal value As Double)
            _Price = value
        End Set
    End Property


    Public Property CustomerPrice As Double
        Get
            Return _CustomerPrice
        End Get
        Set(value As Double)
            _CustomerPrice = value
        End Set
    End Property

    Public Property ExternalSequenceNumber As Integer
        Get
            Return _ExternalSequenceNumber
        End Get
        Set(ByVal value As Integer)
            _ExternalSequenceNumber = value
        End Set
    End Property

    Public Property BoxesInvoiced As Integer
        Get
            Return _BoxesInvoiced
        End Get
        Set(ByVal value As Integer)
            _BoxesInvoiced = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Adds no members to ThinUserGroupPermission. SerializableAttribute does not pass to derived
''' classes, so the attribute on this declaration is what marks UserGroupPermission itself as
''' serializable.
''' </summary>
<ScriptService()> _
<Serializable()> _
Public Class UserGroupPermission

    Inherits ThinUserGroupPermission

End Class

''' <summary>
''' Vendor record holding name, location, phone, fax, terms, credit limit, two contacts and label
''' and AWB settings. Location and both contacts are created with the object, so their properties
''' never read Nothing on a fresh vendor.
''' </summary>
<ScriptService()>
<Serializable()>
Public Class Vendor
    Inherits GlobalBusinessEntity

#Region "Protected Attributes"

    Protected _CompanyId As Integer
    Protected _Name As String
    ''' <summary>
    ''' Created together with the vendor; a caller can still assign Nothing through the Location
    ''' setter.
    ''' </summary>
    Protected _Location As Location = New Location
    Protected _Phone As String
    Protected _Fax As String
    Protected _Comments As String
    Protected _TermsId As Integer
    ''' <summary>
    ''' Double, while the order totals above are Decimal.
    ''' </summary>
    Protected _CreditLimit As Double
    Protected _TaxId As String
    Protected _VendorTypeId As Integer
    ''' <summary>
    ''' Contact1 and Contact2 each get their own new Contact instance, so filling one leaves the
    ''' other untouched.
    ''' </summary>
    Protected _Contact1 As Contact = New Contact
    Protected _Contact2 As Contact = New Contact
    Protected _FarmProductsProvider As Integer
    Protected _UserId As Integer
    Protected _IsPartner As Boolean
    Protected _VendorCode As String
    ''' <summary>
    ''' Nullable and starts at Nothing, so a vendor can have no model id at all.
    ''' </summary>
    Protected _PinterModelId As Integer?
    ''' <summary>
    ''' AWBFormat and AWBFormatTraslate are independent strings; setting one does not update the
    ''' other.
    ''' </summary>
    Protected _AWBFormat As String
    Protected _AWBFormatTraslate As String
    Protected _PDFBoxLabelType As String
    ''' <summary>
    ''' An Integer kept separate from the PDFBoxLabelType string above; nothing links the two.
    ''' </summary>
    Protected _LabelType As Integer
    ''' <summary>
    ''' Boolean? with no initialiser, so a fresh vendor reads Nothing here rather than False.
    ''' </summary>
    Protected _IsMarketPlace As Boolean?

#End Region

#Region "Public Attributes"

    Public Property IsPartner As Boolean
        Get
            Return _IsPartner
        End Get
        Set(ByVal value As Boolean)
            _IsPartner = value
        End Set
    End Property

    Public Property CompanyId As Integer
        Get
            Return _CompanyId
        End Get
        Set(value As Integer)
            _CompanyId = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the eagerly created Location outright; the previous instance is not copied into the
    ''' new one.
    ''' </summary>
    Public Property Location As Location
        Get
            Return _Location
        End Get
        Set(ByVal value As Location)
            _Location = value
        End Set
    End Property

    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(ByVal value As String)
            _Phone = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(ByVal value As String)
            _Fax = value
        End Set
    End Property

    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    Public Property TermsId As Integer
        Get
            Return _TermsId
        End Get
        Set(ByVal value As Integer)
            _TermsId = value
        End Set
    End Property

    Public Property CreditLimit As Double
        Get
            Return _CreditLimit
        End Get
        Set(ByVal value As Double)
            _CreditLimit = value
        End Set
    End Property

    Public Property TaxId As String
        Get
            Return _TaxId
        End Get
        Set(ByVal value As String)
            _TaxId = value
        End Set
    End Property

    Public Property VendorTypeId As Integer
        Get
            Return _VendorTypeId
        End Get
        Set(ByVal value As Integer)
            _VendorTypeId = value
        End Set
    End Property

    Public Property Contact1 As Contact
        Get
            Return _Contact1
        End Get
        Set(ByVal value As Contact)
            _Contact1 = value
        End Set
    End Property

    Public Property Contact2 As Contact
        Get
            Return _Contact2
        End Get
        Set(ByVal value As Contact)
            _Contact2 = value
        End Set
    End Property

    Public Property FarmProductsProvider As Integer
        Get
            Return _FarmProductsProvider
        End Get
        Set(ByVal value As Integer)
            _FarmProductsProvider = value
        End Set
    End Property

    Public Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(ByVal value As Integer)
            _UserId = value
        End Set
    End Property

    Public Property VendorCode() As String
        Get
            Return _VendorCode
        End Get
        Set(ByVal value As String)
            _VendorCode = value
        End Set
    End Property

    Public Property PinterModelId() As Integer?
        Get
            Return _PinterModelId
        End Get
        Set(ByVal value As Integer?)
            _PinterModelId = value
        End Set
    End Property


    Public Property AWBFormat As String
        Get
            Return _AWBFormat
        End Get
        Set(ByVal value As String)
            _AWBFormat = value
        End Set
    End Property

    Public Property AWBFormatTraslate As String
        Get
            Return _AWBFormatTraslate
        End Get
        Set(ByVal value As String)
            _AWBFormatTraslate = value
        End Set
    End Property

    Public Property PDFBoxLabelType As String
        Get
            Return _PDFBoxLabelType
        End Get
        Set(ByVal value As String)
            _PDFBoxLabelType = value
        End Set
    End Property

    Public Property LabelType As Integer
        Get
            Return _LabelType
        End Get
        Set(ByVal value As Integer)
            _LabelType = value
        End Set
    End Property

    Public Property IsMarketPlace As Boolean?
        Get
            Return _IsMarketPlace
        End Get
        Set(ByVal value As Boolean?)
            _IsMarketPlace = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Links a vendor, by VendorId, to one FlowerFarm object, with its own Code and an active flag.
''' </summary>
<ScriptService()>
<Serializable()>
Public Class VendorFlowerFarm
    Inherits BusinessEntity

    Protected _Code As String
    Protected _VendorId As Integer
    ''' <summary>
    ''' Created with the link and exposed under the property name VendorFarm, so callers and
    ''' property-based serializers see VendorFarm rather than FlowerFarm.
    ''' </summary>
    Protected _FlowerFarm As FlowerFarm = New FlowerFarm
    ''' <summary>
    ''' Starts True, so a new link is active until a caller sets IsActive to False.
    ''' </summary>
    Protected _IsActive As Boolean = True

    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Public Property VendorId() As Integer
        Get
            Return _VendorId
        End Get
        Set(ByVal value As Integer)
            _VendorId = value
        End Set
    End Property

    Public Property VendorFarm() As FlowerFarm
        Get
            Return _FlowerFarm
        End Get
        Set(ByVal value As FlowerFarm)
            _FlowerFarm = value
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            _IsActive = value
        End Set
    End Property

End Class

''' <summary>
''' One inventory entry for a vendor, keyed by flower type and grade, with color and variety
''' optional, plus stem and box counts.
''' </summary>
<ScriptService()>
<Serializable()>
Public Class VendorsFlowersInventory
    Inherits BusinessEntity

#Region "Protected Attributes"
    Protected _VendorId As Integer
    Protected _FlowerTypeId As Integer
    Protected _FlowerGradeId As Integer
    ''' <summary>
    ''' Color and variety are nullable and start at Nothing, while type and grade are plain Integers
    ''' that start at 0.
    ''' </summary>
    Protected _FlowerColorId As Integer?
    Protected _FlowerVarietyId As Integer?
    ''' <summary>
    ''' StemsPerBox, StemsPerBunch, TotalStems and Boxes are stored as given, and nothing derives
    ''' one from another. With Boxes 4 and StemsPerBox 250, TotalStems keeps whatever was assigned
    ''' instead of becoming 1000.
    ''' </summary>
    Protected _StemsPerBox As Integer
    Protected _StemsPerBunch As Integer
    Protected _TotalStems As Integer
    Protected _Boxes As Integer
    Protected _BoxCode As String
    ''' <summary>
    ''' PackUnit and Pack are independent Integers with no initialiser.
    ''' </summary>
    Protected _PackUnit As Integer
    Protected _Pack As Integer
#End Region

#Region "Public Attributes"
    Public Property VendorId As Integer
        Get
            Return _VendorId
        End Get
        Set(value As Integer)
            _VendorId = value
        End Set
    End Property

    Public Property FlowerTypeId As Integer
        Get
            Return _FlowerTypeId
        End Get
        Set(value As Integer)
            _FlowerTypeId = value
        End Set
    End Property

    Public Property FlowerGradeId As Integer
        Get
            Return _FlowerGradeId
        End Get
        Set(value As Integer)
            _FlowerGradeId = value
        End Set
    End Property


    Public Property FlowerColorId As Integer?
        Get
            Return _FlowerColorId
        End Get
        Set(value As Integer?)
            _FlowerColorId = value
        End Set
    End Property

    Public Property FlowerVarietyId As Integer?
        Get
            Return _FlowerVarietyId
        End Get
        Set(value As Integer?)
            _FlowerVarietyId = value
        End Set
    End Property

    Public Property StemsPerBox As Integer
        Get
            Return _StemsPerBox
        End Get
        Set(value As Integer)
            _StemsPerBox = value
        End Set
    End Property

    Public Property StemsPerBunch As Integer
        Get
            Return _StemsPerBunch
        End Get
        Set(value As Integer)
            _StemsPerBunch = value
        End Set
    End Property

    Public Property TotalStems As Integer
        Get
            Return _TotalStems
        End Get
        Set(value As Integer)
            _TotalStems = value
        End Set
    End Property

    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property

    Public Property BoxCode As String
        Get
            Return _BoxCode
        End Get
        Set(value As String)
            _BoxCode = value
        End Set
    End Property

    Public Property PackUnit As Integer
        Get
            Return _PackUnit
        End Get
        Set(value As Integer)
            _PackUnit = value
        End Set
    End Property

    Public Property Pack As Integer
        Get
            Return _Pack
        End Get
        Set(value As Integer)
            _Pack = value
        End Set
    End Property

#End Region
End Class

''' <summary>
''' Row joining an inventory entry, by VendorFlowerInventoryId, to a purchase-order line, by
''' POLineId, with a box count. It has no base class and none of the attributes used on the other
''' classes here, so its own id field takes the place of an inherited one.
''' </summary>
Public Class VendorsFlowersInventoryPurchaseOrderLine

#Region "Protected Attributes"
    Protected _VendorFlowerInventoryPurchaseOrderLineId As Integer

    Protected _VendorFlowerInventoryId As Integer
    Protected _POLineId As Integer
    ''' <summary>
    ''' A bare Integer, so any value is accepted.
    ''' </summary>
    Protected _POType As Integer
    Protected _Boxes As Integer
#End Region

#Region "Public Attributes"

    Public Property VendorFlowerInventoryPurchaseOrderLineId() As Integer
        Get
            Return _VendorFlowerInventoryPurchaseOrderLineId
        End Get
        Set(ByVal value As Integer)
            _VendorFlowerInventoryPurchaseOrderLineId = value
        End Set
    End Property

    Public Property VendorFlowerInventoryId() As Integer
        Get
            Return _VendorFlowerInventoryId
        End Get
        Set(ByVal value As Integer)
            _VendorFlowerInventoryId = value
        End Set
    End Property


    Public Property POLineId As Integer
        Get
            Return _POLineId
        End Get
        Set(ByVal value As Integer)
            _POLineId = value
        End Set
    End Property

    Public Property POType As Integer
        Get
            Return _POType
        End Get
        Set(ByVal value As Integer)
            _POType = value
        End Set
    End Property

    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(ByVal value As Integer)
            _Boxes = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Name-only entity; any identifier comes from BusinessEntity.
''' </summary>
<ScriptService()> _
<Serializable()> _
Public Class VendorType
    Inherits BusinessEntity

#Region "Protected Attributes"
    Protected _Name As String
#End Region

#Region "Public Attributes"

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Per-week cost figures keyed by WeekId. Each cost sits beside a matching percentage, and nothing
''' computes one from the other.
''' </summary>
<ScriptService()> _
<Serializable()> _
Public Class WeeklyProductionCost

    Inherits BusinessEntity

#Region "Protected Attributes"

    Protected _WeekId As Integer
    ''' <summary>
    ''' Costs and percentages are Decimal? and start at Nothing, so a week can carry a cost with no
    ''' percentage. LaborCost 500 with LaborPercentage Nothing is stored exactly that way.
    ''' </summary>
    Protected _LaborCost As Decimal?
    Protected _LaborPercentage As Decimal?
    Protected _OverheadCost As Decimal?
    Protected _OverheadPercentage As Decimal?
    Protected _NetMarginCost As Decimal?
    Protected _NetMarginPercentage As Decimal?
    ''' <summary>
    ''' The only plain Decimal here, so it reads 0 on a fresh instance instead of Nothing.
    ''' </summary>
    Protected _BoxShrinkPercentage As Decimal

#End Region

#Region "Public Attributes"

    Public Property WeekId As Integer
        Get
            Return _WeekId
        End Get
        Set(ByVal value As Integer)
            _WeekId = value
        End Set
    End Property

    Public Property LaborCost As Decimal?
        Get
            Return _LaborCost
        End Get
        Set(ByVal value As Decimal?)
            _LaborCost = value
        End Set
    End Property

    Public Property LaborPercentage As Decimal?
        Get
            Return _LaborPercentage
        End Get
        Set(ByVal value As Decimal?)
            _LaborPercentage = value
        End Set
    End Property

    Public Property OverheadCost As Decimal?
        Get
            Return _OverheadCost
        End Get
        Set(ByVal value As Decimal?)
            _OverheadCost = value
        End Set
    End Property

    Public Property OverheadPercentage As Decimal?
        Get
            Return _OverheadPercentage
        End Get
        Set(ByVal value As Decimal?)
            _OverheadPercentage = value
        End Set
    End Property

    Public Property NetMarginCost As Decimal?
        Get
            Return _NetMarginCost
        End Get
        Set(ByVal value As Decimal?)
            _NetMarginCost = value
        End Set
    End Property

    Public Property NetMarginPercentage As Decimal?
        Get
            Return _NetMarginPercentage
        End Get
        Set(ByVal value As Decimal?)
            _NetMarginPercentage = value
        End Set
    End Property


    Public Property BoxShrinkPercentage As Decimal
        Get
            Return _BoxShrinkPercentage
        End Get
        Set(ByVal value As Decimal)
            _BoxShrinkPercentage = value
        End Set
    End Property

#End Region

End Class
