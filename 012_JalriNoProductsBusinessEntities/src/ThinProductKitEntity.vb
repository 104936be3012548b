' ThinProductKit stores a kit's product type, code, name, season, collection, stored totals and
' sale and purchase dates. ThinProductKitComponent stores one line of a kit: the ThinProduct, box
' code, quantity, pack, pack unit and price figures. A component points to its kit only through
' the ProductKitId integer, and nothing here builds or sums the component list. TotalQuantity and
' TotalPrice are plain stored values, not computed from components.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinProductKit
    Inherits GlobalBusinessEntity

#Region "Properties"

    Protected _ProductType As ProductType
    Protected _IntegrationCode As String
    Protected _Name As String
    Protected _Season As ThinSeason
    Protected _Collection As ThinCollection
    Protected _TotalQuantity As Integer
    ''' <summary>
    ''' Single precision, while component prices are Double, so values moved between the two may
    ''' lose digits.
    ''' </summary>
    Protected _TotalPrice As Single
    ''' <summary>
    ''' Both dates hold the Date type's minimum value when never set.
    ''' </summary>
    Protected _LastDateSold As Date
    Protected _LastDateBought As Date

#End Region

#Region "Public Interface"

    Public Sub New()
        ' Season and ProductType are created here through the property setters so their members
        ' can be read on a new kit.
        Season = New ThinSeason
        Me.ProductType = New ProductType
        Collection = New Collection
    End Sub

    Public Property ProductType() As ProductType
        Get
            Return _ProductType
        End Get
        Set(ByVal Value As ProductType)
            _ProductType = Value
        End Set
    End Property

    Public Property IntegrationCode() As String
        Get
            Return _IntegrationCode
        End Get
        Set(ByVal Value As String)
            _IntegrationCode = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property Season() As ThinSeason
        Get
            Return _Season
        End Get
        Set(ByVal Value As ThinSeason)
            _Season = Value
        End Set
    End Property

    Public Property Collection() As ThinCollection
        Get
            Return _Collection
        End Get
        Set(ByVal Value As ThinCollection)
            _Collection = Value
        End Set
    End Property

    Public Property TotalQuantity() As Integer
        Get
            Return _TotalQuantity
        End Get
        Set(ByVal Value As Integer)
            _TotalQuantity = Value
        End Set
    End Property

    Public Property TotalPrice() As Single
        Get
            Return _TotalPrice
        End Get
        Set(ByVal Value As Single)
            _TotalPrice = Value
        End Set
    End Property

    Public Property LastDateSold() As Date
        Get
            Return _LastDateSold
        End Get
        Set(ByVal Value As Date)
            _LastDateSold = Value
        End Set
    End Property

    Public Property LastDateBought() As Date
        Get
            Return _LastDateBought
        End Get
        Set(ByVal Value As Date)
            _LastDateBought = Value
        End Set
    End Property

#End Region

End Class

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinProductKitComponent
    Inherits BusinessEntity

#Region "Properties"

    ''' <summary>
    ''' Only an integer link to the owning kit; no object reference to the kit is kept.
    ''' </summary>
    Protected _ProductKitId As Integer
    Protected _Product As ThinProduct
    Protected _BoxCode As String
    Protected _Quantity As Integer
    Protected _Pack As Integer
    ''' <summary>
    ''' Price, BoxFreightPrice and BoxProductPrice are stored independently; none is computed from
    ''' the others or from Quantity and Pack.
    ''' </summary>
    Protected _Price As Double
    ''' <summary>
    ''' Kept apart from Product.DefaultPackUnit; nothing here copies one into the other.
    ''' </summary>
    Protected _PackUnit As Integer
    Protected _BoxFreightPrice As Double
    Protected _BoxProductPrice As Double

#End Region

#Region "Public Interface"

    Public Sub New()
        ' The new ThinProduct builds its own box, season, collection and category, so Product's
        ' members can be read on a new component.
        Product = New ThinProduct
        ' Replaces the ProductType that the ThinProduct constructor made with another new
        ' instance; either way, Product.ProductType is not Nothing after construction.
        Product.ProductType = New ProductType
    End Sub

    Public Property ProductKitId() As Integer
        Get
            Return _ProductKitId
        End Get
        Set(ByVal Value As Integer)
            _ProductKitId = Value
        End Set
    End Property

    Public Property Product() As ThinProduct
        Get
            Return _Product
        End Get
        Set(ByVal Value As ThinProduct)
            _Product = Value
        End Set
    End Property

    Public Property BoxCode() As String
        Get
            Return _BoxCode
        End Get
        Set(ByVal Value As String)
            _BoxCode = Value
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Return _Quantity
        End Get
        Set(ByVal Value As Integer)
            _Quantity = Value
        End Set
    End Property

    Public Property Pack() As Integer
        Get
            Return _Pack
        End Get
        Set(ByVal Value As Integer)
            _Pack = Value
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return _Price
        End Get
        Set(ByVal Value As Double)
            _Price = Value
        End Set
    End Property
    Public Property PackUnit() As Integer
        Get
            Return _PackUnit
        End Get
        Set(ByVal Value As Integer)
            _PackUnit = Value
        End Set
    End Property

    Public Property BoxFreightPrice() As Double
        Get
            Return _BoxFreightPrice
        End Get
        Set(ByVal Value As Double)
            _BoxFreightPrice = Value
        End Set
    End Property

    Public Property BoxProductPrice() As Double
        Get
            Return _BoxProductPrice
        End Get
        Set(ByVal Value As Double)
            _BoxProductPrice = Value
        End Set
    End Property

#End Region

End Class
