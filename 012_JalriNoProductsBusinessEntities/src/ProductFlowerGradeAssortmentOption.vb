Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services
#Region "Namespace"
#End Region
''' <summary>
''' One option inside a ProductFlowerGradeAssortment: a flower type, colour and variety with
''' minimum, maximum and default values.
''' </summary>
<Serializable(), _
ScriptService()> _
Public Class ProductFlowerGradeAssortmentOption
    Inherits BusinessEntity

#Region "Attributes"

    ''' <summary>
    ''' Both links are ids only. The parent assortment and the assorted product grade are not
    ''' held as objects here.
    ''' </summary>
    Protected _ProductFlowerGradeAssortmentId As Integer
    Protected _AssortedProductFlowerGradeId As Integer
    Protected _FlowerColor As ThinFlowerColor
    Protected _FlowerType As ThinFlowerType
    Protected _FlowerVariety As ThinFlowerVariety
    ''' <summary>
    ''' Nothing here checks that MinValue is at most DefaultValue, or that DefaultValue is at
    ''' most MaxValue, and all three default to 0. Decimal keeps values such as 0.1 exact.
    ''' </summary>
    Protected _MinValue As Decimal
    Protected _MaxValue As Decimal
    Protected _DefaultValue As Decimal

    ''' <summary>
    ''' With no modifier this constructor is Public, and serializers need it. It creates the
    ''' three flower objects so a new option never returns Nothing for them, though the setters
    ''' can still assign Nothing.
    ''' </summary>
    Sub New()

        FlowerColor = New ThinFlowerColor
        FlowerType = New ThinFlowerType
        FlowerVariety = New ThinFlowerVariety

    End Sub

    ''' <summary>
    ''' Gets or sets the ProductFlowerGradeAssortmentId value.
    ''' </summary>
    Public Property ProductFlowerGradeAssortmentId() As Integer
        Get
            Return _ProductFlowerGradeAssortmentId
        End Get
        Set(ByVal value As Integer)
            _ProductFlowerGradeAssortmentId = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the AssortedProductFlowerGradeId value.
    ''' </summary>
    Public Property AssortedProductFlowerGradeId() As Integer
        Get
            Return _AssortedProductFlowerGradeId
        End Get
        Set(ByVal value As Integer)
            _AssortedProductFlowerGradeId = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the FlowerColor value.
    ''' </summary>
    Public Property FlowerColor() As ThinFlowerColor
        Get
            Return _FlowerColor
        End Get
        Set(ByVal value As ThinFlowerColor)
            _FlowerColor = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the FlowerType value.
    ''' </summary>
    Public Property FlowerType() As ThinFlowerType
        Get
            Return _FlowerType
        End Get
        Set(ByVal value As ThinFlowerType)
            _FlowerType = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the FlowerVariety value.
    ''' </summary>
    Public Property FlowerVariety() As ThinFlowerVariety
        Get
            Return _FlowerVariety
        End Get
        Set(ByVal value As ThinFlowerVariety)
            _FlowerVariety = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the MinValue value.
    ''' </summary>
    Public Property MinValue() As Decimal
        Get
            Return _MinValue
        End Get
        Set(ByVal value As Decimal)
            _MinValue = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the MaxValue value.
    ''' </summary>
    Public Property MaxValue() As Decimal
        Get
            Return _MaxValue
        End Get
        Set(ByVal value As Decimal)
            _MaxValue = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the DefaultValue value.
    ''' </summary>
    Public Property DefaultValue() As Decimal
        Get
            Return _DefaultValue
        End Get
        Set(ByVal value As Decimal)
            _DefaultValue = value
        End Set
    End Property

#End Region

End Class
