' Data holder for a product record tied to a customer group and optionally to one customer, with
' box code, slot, shipping location, GTIN and EAN codes and who created it and when. It has no
' base type beyond Object and no logic: every property reads and writes its own protected field,
' so derived classes can also set the fields directly. Unlike most sibling entities it carries no
' Serializable or ScriptService attribute.
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities


Public Class CustomerProduct

#Region "Members"

    Protected _CustomerProductId As Integer
    Protected _CustomerGroupId As Integer
    ''' <summary>
    ''' Nullable, unlike CustomerGroupId, so "no customer" is kept as Nothing instead of being
    ''' folded into 0; callers must check HasValue before reading Value.
    ''' </summary>
    Protected _CustomerId As Integer?
    Protected _ComboId As Integer

    Protected _BoxCode As String
    Protected _Slot As String
    Protected _SlotName As String
    Protected _ShippingLocation As String
    ''' <summary>
    ''' GTIN and EAN are kept as strings with no format or check-digit validation here, and leading
    ''' zeros survive because no numeric conversion is made.
    ''' </summary>
    Protected _GTIN As String
    Protected _EAN As String
    Protected _CreatedBy As String
    ''' <summary>
    ''' The constructor does not set this, so it stays DateTime.MinValue until assigned; no time
    ''' zone conversion happens here, so the value must already be UTC when stored.
    ''' </summary>
    Protected _UtcDateCreated As DateTime

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"
    Public Property CustomerProductId() As Integer
        Get
            Return _CustomerProductId
        End Get
        Set(value As Integer)
            _CustomerProductId = value
        End Set
    End Property
    Public Property CustomerGroupId() As Integer
        Get
            Return _CustomerGroupId
        End Get
        Set(value As Integer)
            _CustomerGroupId = value
        End Set
    End Property
    Public Property CustomerId() As Integer?
        Get
            Return _CustomerId
        End Get
        Set(value As Integer?)
            _CustomerId = value
        End Set
    End Property
    Public Property ComboId() As Integer
        Get
            Return _ComboId
        End Get
        Set(value As Integer)
            _ComboId = value
        End Set
    End Property
    Public Property BoxCode() As String
        Get
            Return _BoxCode
        End Get
        Set(value As String)
            _BoxCode = value
        End Set
    End Property
    Public Property Slot() As String
        Get
            Return _Slot
        End Get
        Set(value As String)
            _Slot = value
        End Set
    End Property
    Public Property SlotName() As String
        Get
            Return _SlotName
        End Get
        Set(value As String)
            _SlotName = value
        End Set
    End Property
    Public Property ShippingLocation() As String
        Get
            Return _ShippingLocation
        End Get
        Set(value As String)
            _ShippingLocation = value
        End Set
    End Property

    Public Property GTIN() As String
        Get
            Return _GTIN
        End Get
        Set(value As String)
            _GTIN = value
        End Set
    End Property

    Public Property EAN() As String
        Get
            Return _EAN
        End Get
        Set(value As String)
            _EAN = value
        End Set
    End Property

    Public Property CreatedBy() As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property
    Public Property UtcDateCreated() As DateTime
        Get
            Return _UtcDateCreated
        End Get
        Set(value As DateTime)
            _UtcDateCreated = value
        End Set
    End Property
#End Region

End Class
