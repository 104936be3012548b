' Represents one flower line inside a recipe. It holds a flower, a quantity, an order number,
' lists of substitutions, conditions and property values, and optional actual and suggested grams
' per stem. Unlike the lookup classes, it derives from BusinessEntity rather than
' GlobalBusinessEntity. The constructor creates the flower and all three lists, so a new component
' can be filled by adding to the lists directly.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlowerComponent
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlowerComponent
    Inherits BusinessEntity

    Protected _Flower As ThinFlower
    Protected _Quantity As Integer
    Protected _SequenceNumber As Integer
    ''' <summary>
    ''' The setters accept any list, including Nothing, so code that replaces these lists must not
    ''' assume the constructor's empty lists are still in place.
    ''' </summary>
    Protected _FlowerRecipeSubstitutions As List(Of FlowerRecipeSubstitution)
    Protected _FlowerRecipeConditions As List(Of FlowerRecipeCondition)
    Protected _FlowerRecipePropertyValues As List(Of FlowerRecipePropertyValue)
    ''' <summary>
    ''' Both gram values are nullable, so Nothing is distinct from 0. For example, GramsPerStem can
    ''' be Nothing while SuggestedGramsPerStem is 12.5.
    ''' </summary>
    Protected _GramsPerStem As Decimal?
    Protected _SuggestedGramsPerStem As Decimal?

    ''' <summary>
    ''' SequenceNumber is set through its property to -1, while Quantity keeps the Integer default
    ''' of 0.
    ''' </summary>
    Public Sub New()
        _Flower = New ThinFlower
        SequenceNumber = -1
        _FlowerRecipeConditions = New List(Of FlowerRecipeCondition)
        _FlowerRecipeSubstitutions = New List(Of FlowerRecipeSubstitution)
        _FlowerRecipePropertyValues = New List(Of FlowerRecipePropertyValue)
    End Sub

    Public Property Flower As ThinFlower
        Get
            Return _Flower
        End Get
        Set(value As ThinFlower)
            _Flower = value
        End Set
    End Property

    Public Property Quantity As Integer
        Get
            Return _Quantity
        End Get
        Set(value As Integer)
            _Quantity = value
        End Set
    End Property

    Public Property SequenceNumber As Integer
        Get
            Return _SequenceNumber
        End Get
        Set(value As Integer)
            _SequenceNumber = value
        End Set
    End Property

    Public Property FlowerRecipeSubstitutions As List(Of FlowerRecipeSubstitution)
        Get
            Return _FlowerRecipeSubstitutions
        End Get
        Set(value As List(Of FlowerRecipeSubstitution))
            _FlowerRecipeSubstitutions = value
        End Set
    End Property

    Public Property FlowerRecipeConditions As List(Of FlowerRecipeCondition)
        Get
            Return _FlowerRecipeConditions
        End Get
        Set(value As List(Of FlowerRecipeCondition))
            _FlowerRecipeConditions = value
        End Set
    End Property

    Public Property FlowerRecipePropertyValues As List(Of FlowerRecipePropertyValue)
        Get
            Return _FlowerRecipePropertyValues
        End Get
        Set(value As List(Of FlowerRecipePropertyValue))
            _FlowerRecipePropertyValues = value
        End Set
    End Property

    Public Property GramsPerStem As Decimal?
        Get
            Return _GramsPerStem
        End Get
        Set(value As Decimal?)
            _GramsPerStem = value
        End Set
    End Property

    Public Property SuggestedGramsPerStem As Decimal?
        Get
            Return _SuggestedGramsPerStem
        End Get
        Set(value As Decimal?)
            _SuggestedGramsPerStem = value
        End Set
    End Property
End Class
