' A flat product record covering names and codes, pack and stem counts, and the box, season,
' collection, product type and category it belongs to. It also holds sale and purchase dates, a
' lifecycle, a parent link, UPC data and a few flags. It only stores values: nothing here derives
' stems from bunches, checks the parent, or keeps IsCombo, ParentIsCombo and the box consistent.
' The constructor builds most nested objects so their members can be read at once, but it leaves
' LifeCycle empty and sets ParentId to -1, so those two need checks before use. ThinRecipe derives
' from this class and inherits that setup.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinProduct
    Inherits GlobalBusinessEntity

#Region "Properties"

    Protected _Name As String
    Protected _IntegrationCode As String
    Protected _ProductType As ProductType
    ''' <summary>
    ''' Pack, Quantity and Stems are independent integers; none is computed from the others or from
    ''' StemsPerBunch and StemsPerBox.
    ''' </summary>
    Protected _Pack As Integer
    Protected _Quantity As Integer
    Protected _Stems As Integer
    Protected _IsCombo As Boolean
    ''' <summary>
    ''' Created in the constructor, so Box.BoxCode can be read on a new product, but
    ''' Box.ThinBoxHardgoods is still Nothing at that point.
    ''' </summary>
    Protected _Box As ThinBox
    Protected _Season As Season
    Protected _Collection As Collection
    Protected _Specifications As String
    Protected _DefaultPackUnit As Integer
    Protected _StemsPerBunch As Integer
    ''' <summary>
    ''' Not derived from StemsPerBunch, DefaultPackUnit or the box; it returns whatever the caller
    ''' stores.
    ''' </summary>
    Protected _StemsPerBox As Integer
    ''' <summary>
    ''' Date is a value type and cannot be Nothing, so both dates hold the type's minimum value when
    ''' never assigned.
    ''' </summary>
    Protected _LastDateSold As Date
    Protected _LastDateBought As Date
    Protected _LifeCycle As ProductLifeCycle
    Protected _ParentId As Integer
    Protected _ParentIsCombo As Boolean
    Protected _UPC As String
    ''' <summary>
    ''' Nothing means no UPC price has been stored, as distinct from a price of zero.
    ''' </summary>
    Protected _UPCPrice As Nullable(Of Decimal)
    Protected _DefaultManufacture As Integer
    Protected _ProductCategory As ProductCategory
    ''' <summary>
    ''' Has three states: True, False, or Nothing when the flag has not been set.
    ''' </summary>
    Protected _IsRainbowProduct As Nullable(Of Boolean)
    ''' <summary>
    ''' Set to False explicitly, which equals the Boolean default.
    ''' </summary>
    Protected _BulkWithSpecification As Boolean = False
    ''' <summary>
    ''' Nothing when no user id has been recorded.
    ''' </summary>
    Protected _UserId As Nullable(Of Integer)
#End Region

#Region "Public Interface"
    Public Sub New()
        _Box = New ThinBox()
        _ProductType = New ProductType()
        _Season = New Season()
        _Collection = New Collection()
        ' LifeCycle is the only reference member here left as Nothing, so code reading LifeCycle
        ' must check for Nothing first.
        _LifeCycle = Nothing
        ' ParentId starts at -1 instead of 0, so a new product reports -1 until a parent id is
        ' assigned.
        _ParentId = -1
        _ProductCategory = New ProductCategory()
    End Sub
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

    Public Property ProductType() As ProductType
        Get
            Return _ProductType
        End Get
        Set(ByVal Value As ProductType)
            _ProductType = Value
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

    Public Property IsCombo() As Boolean
        Get
            Return _IsCombo
        End Get
        Set(ByVal Value As Boolean)
            _IsCombo = Value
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

    Public Property Stems() As Integer
        Get
            Return _Stems
        End Get
        Set(ByVal Value As Integer)
            _Stems = Value
        End Set
    End Property

    Public Property Box() As ThinBox
        Get
            Return _Box
        End Get
        Set(ByVal Value As ThinBox)
            _Box = Value
        End Set
    End Property

    Public Property Season() As Season
        Get
            Return _Season
        End Get
        Set(ByVal Value As Season)
            _Season = Value
        End Set
    End Property

    Public Property Collection() As Collection
        Get
            Return _Collection
        End Get
        Set(ByVal Value As Collection)
            _Collection = Value
        End Set
    End Property

    Public Property Specifications() As String
        Get
            Return _Specifications
        End Get
        Set(ByVal Value As String)
            _Specifications = Value
        End Set
    End Property

    Public Property DefaultPackUnit() As Integer
        Get
            Return _DefaultPackUnit
        End Get
        Set(ByVal Value As Integer)
            _DefaultPackUnit = Value
        End Set
    End Property

    Public Property StemsPerBunch() As Integer
        Get
            Return _StemsPerBunch
        End Get
        Set(ByVal Value As Integer)
            _StemsPerBunch = Value
        End Set
    End Property

    Public Property StemsPerBox() As Integer
        Get
            Return _StemsPerBox
        End Get
        Set(ByVal Value As Integer)
            _StemsPerBox = Value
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

    Public Property LifeCycle() As ProductLifeCycle
        Get
            Return _LifeCycle
        End Get
        Set(ByVal Value As ProductLifeCycle)
            _LifeCycle = Value
        End Set
    End Property

    Public Property ParentId() As Integer
        Get
            Return _ParentId
        End Get
        Set(ByVal Value As Integer)
            _ParentId = Value
        End Set
    End Property

    Public Property ParentIsCombo() As Boolean
        Get
            Return _ParentIsCombo
        End Get
        Set(ByVal Value As Boolean)
            _ParentIsCombo = Value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented, so unlike the other properties it has no Protected field and derived
    ''' classes must use the property itself; it starts as Nothing.
    ''' </summary>
    Public Property ProductIdentifier As Guid?

    Public Property UPC() As String
        Get
            Return _UPC
        End Get
        Set(ByVal Value As String)
            _UPC = Value
        End Set
    End Property

    Public Property UPCPrice() As Nullable(Of Decimal)
        Get
            Return _UPCPrice
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            _UPCPrice = value
        End Set
    End Property

    Public Property DefaultManufacture() As Integer
        Get
            Return _DefaultManufacture
        End Get
        Set(ByVal Value As Integer)
            _DefaultManufacture = Value
        End Set
    End Property


    Public Property ProductCategory() As ProductCategory
        Get
            Return _ProductCategory
        End Get
        Set(ByVal Value As ProductCategory)
            _ProductCategory = Value
        End Set
    End Property

    Public Property IsRainbowProduct() As Nullable(Of Boolean)
        Get
            Return Me._IsRainbowProduct
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            Me._IsRainbowProduct = value
        End Set
    End Property

    ''' <summary>
    ''' Another auto-implemented Guid?, kept separately from ProductIdentifier; nothing here links
    ''' the two values.
    ''' </summary>
    Public Property Identifier() As Nullable(Of Guid)

    Public Property BulkWithSpecification() As Boolean
        Get
            Return _BulkWithSpecification
        End Get
        Set(ByVal value As Boolean)
            _BulkWithSpecification = value
        End Set
    End Property

    Public Property UserId() As Nullable(Of Integer)
        Get
            Return _UserId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _UserId = value
        End Set
    End Property
#End Region

End Class
