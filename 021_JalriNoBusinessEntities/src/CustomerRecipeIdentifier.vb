' Ties a customer and customer group to a product and its UPC data, prices, packing defaults and
' combo fields in one serializable BusinessEntity. Each classic property is backed by a protected
' field, so derived classes can set values without going through the setters; Weight and Stock are
' auto-properties instead. Identifiers can form a tree: Children holds nested instances of this
' same class, and ParentCustomerRecipeIdentifierId holds a parent's id. IsCombo and ComboId are
' separate fields that nothing here ties to that tree, and no member computes one value from
' another.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
<Serializable()>
<ScriptService()>
Public Class CustomerRecipeIdentifier
    Inherits BusinessEntity

    Protected _Customer As ThinCustomer
    Protected _CustomerGroup As ThinCustomerGroup
    ''' <summary>
    ''' Only Product starts with a new ThinProduct instance. Every other reference field starts as
    ''' Nothing, so Customer, CustomerGroup, UPCProduct, CategoryItem and Children must be assigned
    ''' before their members are read.
    ''' </summary>
    Protected _Product As New Products.BusinessEntities.ThinProduct
    Protected _UPCProduct As ThinCustomerGroupUPCProduct
    Protected _Slot As String
    Protected _UPC As String
    ''' <summary>
    ''' RetailPrice is stored as a String, unlike the Decimal Price fields, so it is not parsed or
    ''' checked as a number here.
    ''' </summary>
    Protected _RetailPrice As String
    Protected _UPCComments As String
    Protected _VarianceDays As Integer
    ''' <summary>
    ''' Because this is an Integer, an instance with no parent assigned reads 0 here.
    ''' </summary>
    Protected _ParentCustomerRecipeIdentifierId As Integer 'Parent, if exists
    Protected _ComboId As Integer
    ''' <summary>
    ''' Price and FinalPrice are separate Decimal fields. Nothing in this class derives FinalPrice
    ''' from Price or from any other value.
    ''' </summary>
    Protected _Price As Decimal
    Protected _DefaultPack As Integer
    Protected _IsCombo As Boolean
    Protected _Name As String
    Protected _DefaultBoxCode As String
    Protected _CategoryItem As ThinCustomerGroupProductCategoryItem
    Protected _EdiInternalVendorAccountId As Integer
    ''' <summary>
    ''' Children starts as Nothing rather than an empty list, so code walking the tree must check it
    ''' at each level before iterating.
    ''' </summary>
    Protected _Children As List(Of CustomerRecipeIdentifier)
    Protected _FinalPrice As Decimal
    Protected _ItemNumber As String
    Protected _TotalItems As Integer?

    ''' <summary>
    ''' Nullable auto-properties that start as Nothing, which keeps an unknown weight or stock
    ''' distinct from zero.
    ''' </summary>
    Public Property Weight As Decimal? = Nothing
    Public Property Stock As Integer? = Nothing

    Public Property Customer As ThinCustomer
        Get
            Return _Customer
        End Get
        Set(ByVal value As ThinCustomer)
            _Customer = value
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
    Public Property Product As Products.BusinessEntities.ThinProduct
        Get
            Return _Product
        End Get
        Set(ByVal value As Products.BusinessEntities.ThinProduct)
            _Product = value
        End Set
    End Property
    Public Property UPCProduct As ThinCustomerGroupUPCProduct
        Get
            Return _UPCProduct
        End Get
        Set(ByVal value As ThinCustomerGroupUPCProduct)
            _UPCProduct = value
        End Set
    End Property
    'Necessary for CustomerGroupUPCProduct
    Public Property Slot() As String
        Get
            Return _Slot
        End Get
        Set(ByVal value As String)
            _Slot = value
        End Set
    End Property
    Public Property UPC() As String
        Get
            Return _UPC
        End Get
        Set(ByVal value As String)
            _UPC = value
        End Set
    End Property
    Public Property RetailPrice As String
        Get
            Return _RetailPrice
        End Get
        Set(value As String)
            _RetailPrice = value
        End Set
    End Property
    Public Property UPCComments As String
        Get
            Return _UPCComments
        End Get
        Set(value As String)
            _UPCComments = value
        End Set
    End Property
    ''' <summary>
    ''' VarianceDays is a plain integer that defaults to 0, with no range enforced.
    ''' </summary>
    Public Property VarianceDays As Integer
        Get
            Return _VarianceDays
        End Get
        Set(value As Integer)
            _VarianceDays = value
        End Set
    End Property
    Public Property ParentCustomerRecipeIdentifierId As Integer
        Get
            Return _ParentCustomerRecipeIdentifierId
        End Get
        Set(ByVal value As Integer)
            _ParentCustomerRecipeIdentifierId = value
        End Set
    End Property
    Public Property ComboId As Integer
        Get
            Return _ComboId
        End Get
        Set(ByVal value As Integer)
            _ComboId = value
        End Set
    End Property
    Public Property Price As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal value As Decimal)
            _Price = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultPack defaults to 0 and DefaultBoxCode to Nothing. Both are stored exactly as given.
    ''' </summary>
    Public Property DefaultPack As Integer
        Get
            Return _DefaultPack
        End Get
        Set(ByVal value As Integer)
            _DefaultPack = value
        End Set
    End Property
    Public Property IsCombo As Boolean
        Get
            Return _IsCombo
        End Get
        Set(ByVal value As Boolean)
            _IsCombo = value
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
    Public Property DefaultBoxCode As String
        Get
            Return _DefaultBoxCode
        End Get
        Set(ByVal value As String)
            _DefaultBoxCode = value
        End Set
    End Property
    Public Property CategoryItem As ThinCustomerGroupProductCategoryItem
        Get
            Return _CategoryItem
        End Get
        Set(ByVal value As ThinCustomerGroupProductCategoryItem)
            _CategoryItem = value
        End Set
    End Property
    Public Property EdiInternalVendorAccountId As Integer
        Get
            Return _EdiInternalVendorAccountId
        End Get
        Set(ByVal value As Integer)
            _EdiInternalVendorAccountId = value
        End Set
    End Property
    ''' <summary>
    ''' The list holds instances of this same class, so nesting can go to any depth. A list that
    ''' contains its own owner would make a recursive walk never end.
    ''' </summary>
    Public Property Children As List(Of CustomerRecipeIdentifier)
        Get
            Return _Children
        End Get
        Set(ByVal value As List(Of CustomerRecipeIdentifier))
            _Children = value
        End Set
    End Property
    Public Property FinalPrice As Decimal
        Get
            Return _FinalPrice
        End Get
        Set(ByVal value As Decimal)
            _FinalPrice = value
        End Set
    End Property
    Public Property ItemNumber As String
        Get
            Return _ItemNumber
        End Get
        Set(ByVal value As String)
            _ItemNumber = value
        End Set
    End Property


End Class
