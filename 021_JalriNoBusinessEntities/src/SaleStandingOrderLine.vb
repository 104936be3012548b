' Extends StandingOrderLine with the sale-side details of one standing order line: the product,
' stems, pack unit, price, customer and vendor, plus label texts such as UPC, slot, retail price
' and pull date. SaleStandingOrderId ties the line to a SaleStandingOrder.
' SaleStandingOrderLinesProducts holds the line's SaleStandingOrderLineProduct rows. Product
' starts as a new ThinProduct and SaleStandingOrderId starts at -1, while the product list starts
' as Nothing. StemsPerBunch is the only property whose getter converts its field.
Imports GalviNor.Core.Data
Imports System.ComponentModel.DataAnnotations

Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities

<Serializable>
<ScriptService>
Public Class SaleStandingOrderLine : Inherits StandingOrderLine

    ''' <summary>
    ''' Created inline, so Product can be read on a new line without a null check. Setting it to
    ''' Nothing removes that guarantee.
    ''' </summary>
    Protected _Product As ThinProduct = New ThinProduct()
    Public Property Product As ThinProduct
        Get
            Return _Product
        End Get
        Set(value As ThinProduct)
            _Product = value
        End Set
    End Property

    Protected _Stems As Integer
    Public Property Stems As Integer
        Get
            Return _Stems
        End Get
        Set(value As Integer)
            _Stems = value
        End Set
    End Property

    ''' <summary>
    ''' Enum-typed, so an unset value is whichever member has the underlying value 0.
    ''' </summary>
    Protected _PackUnit As EnumPackUnits
    Public Property PackUnit As EnumPackUnits
        Get
            Return _PackUnit
        End Get
        Set(value As EnumPackUnits)
            _PackUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Double, so prices are binary floating point and can show rounding, for example 0.1 + 0.2 not
    ''' equalling 0.3 exactly.
    ''' </summary>
    Protected _Price As Double
    Public Property Price As Double
        Get
            Return _Price
        End Get
        Set(value As Double)
            _Price = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Double but exposed as Single. The setter widens exactly and the getter narrows
    ''' with CSng, so a value written through the property, such as 12.5, reads back unchanged. A
    ''' value put straight into the protected field, such as 0.1, reads back as the nearest Single,
    ''' about 0.10000000149.
    ''' </summary>
    Protected _StemsPerBunch As Double 
    Public Property StemsPerBunch As Single
        Get
            Return CSng(_StemsPerBunch)
        End Get
        Set(value As Single)
            _StemsPerBunch = value
        End Set
    End Property

    Protected _CostUnit As Integer
    Public Property CostUnit As Integer
        Get
            Return _CostUnit
        End Get
        Set(value As Integer)
            _CostUnit = value
        End Set
    End Property

    Protected _CustomerId As Integer
    Public Property CustomerId As Integer
        Get
            Return _CustomerId
        End Get
        Set(value As Integer)
            _CustomerId = value
        End Set
    End Property

    ''' <summary>
    ''' The initializer starts this at -1 rather than 0, until the line is given the id of its
    ''' SaleStandingOrder.
    ''' </summary>
    Protected _SaleStandingOrderId As Integer = -1
    Public Property SaleStandingOrderId As Integer
        Get
            Return _SaleStandingOrderId
        End Get
        Set(value As Integer)
            _SaleStandingOrderId = value
        End Set
    End Property

    Protected _UPC As String
    Public Property UPC As String
        Get
            Return _UPC
        End Get
        Set(value As String)
            _UPC = value
        End Set
    End Property

    Protected _Slot As String
    Public Property Slot As String
        Get
            Return _Slot
        End Get
        Set(value As String)
            _Slot = value
        End Set
    End Property

    ''' <summary>
    ''' RetailPrice and PullDate are kept as strings, so no numeric or date parsing or checking
    ''' happens here. The format is whatever the caller stored.
    ''' </summary>
    Protected _RetailPrice As String
    Public Property RetailPrice As String
        Get
            Return _RetailPrice
        End Get
        Set(value As String)
            _RetailPrice = value
        End Set
    End Property

    Protected _PullDate As String
    Public Property PullDate As String
        Get
            Return _PullDate
        End Get
        Set(value As String)
            _PullDate = value
        End Set
    End Property

    Protected _Reference As String
    Public Property Reference As String
        Get
            Return _Reference
        End Get
        Set(value As String)
            _Reference = value
        End Set
    End Property

    Protected _Comments As String
    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    Protected _CustomerName As String
    Public Property CustomerName As String
        Get
            Return _CustomerName
        End Get
        Set(value As String)
            _CustomerName = value
        End Set
    End Property

    Protected _VendorId As Integer
    Public Property VendorId As Integer
        Get
            Return _VendorId
        End Get
        Set(value As Integer)
            _VendorId = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored. Nothing here keeps sequence numbers unique or ordered across the lines of an
    ''' order.
    ''' </summary>
    Protected _SequenceNumber As Integer
    Public Property SequenceNumber As Integer
        Get
            Return _SequenceNumber
        End Get
        Set(value As Integer)
            _SequenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Not initialized, so it is Nothing on a new line, unlike Product.
    ''' </summary>
    Protected _SaleStandingOrderLinesProducts As List(Of SaleStandingOrderLineProduct)
    Public Property SaleStandingOrderLinesProducts As List(Of SaleStandingOrderLineProduct)
        Get
            Return _SaleStandingOrderLinesProducts
        End Get
        Set(value As List(Of SaleStandingOrderLineProduct))
            _SaleStandingOrderLinesProducts = value
        End Set
    End Property

End Class
