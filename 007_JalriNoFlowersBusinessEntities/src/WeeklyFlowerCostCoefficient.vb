' Holds a base cost for one flower combination of type, grade, color and variety, together with a
' list of per-week cost coefficients. The constructor assigns each part through its property, so
' every reference is non-null and the list is empty on a new instance. Nothing here prevents two
' list entries from having the same WeekId.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for WeeklyFlowerCostCoefficient
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class WeeklyFlowerCostCoefficient
    Inherits BusinessEntity

    Protected _FlowerType As ThinFlowerType
    Protected _FlowerGrade As ThinFlowerGrade
    Protected _FlowerColor As ThinFlowerColor
    Protected _FlowerVariety As ThinFlowerVariety
    ''' <summary>
    ''' This field shares its name with its element type. Inside the class, WeeklyCostCoefficient
    ''' means the property in member access and the class in a type position such as New List(Of
    ''' ...).
    ''' </summary>
    Protected _WeeklyCostCoefficient As List(Of WeeklyCostCoefficient)
    ''' <summary>
    ''' Stored as a Decimal that defaults to 0, so an unset base cost cannot be told apart from a
    ''' real 0.
    ''' </summary>
    Protected _BaseCost As Decimal

    Public Sub New()
        FlowerType = New ThinFlowerType
        FlowerColor = New ThinFlowerColor
        FlowerGrade = New ThinFlowerGrade
        FlowerVariety = New ThinFlowerVariety
        WeeklyCostCoefficient = New List(Of WeeklyCostCoefficient)
    End Sub

    Public Property FlowerType As ThinFlowerType
        Get
            Return _FlowerType
        End Get
        Set(value As ThinFlowerType)
            _FlowerType = value
        End Set
    End Property

    Public Property FlowerGrade As ThinFlowerGrade
        Get
            Return _FlowerGrade
        End Get
        Set(value As ThinFlowerGrade)
            _FlowerGrade = value
        End Set
    End Property

    Public Property FlowerColor As ThinFlowerColor
        Get
            Return _FlowerColor
        End Get
        Set(value As ThinFlowerColor)
            _FlowerColor = value
        End Set
    End Property

    Public Property FlowerVariety As ThinFlowerVariety
        Get
            Return _FlowerVariety
        End Get
        Set(value As ThinFlowerVariety)
            _FlowerVariety = value
        End Set
    End Property

    Public Property BaseCost As Decimal
        Get
            Return _BaseCost
        End Get
        Set(value As Decimal)
            _BaseCost = value
        End Set
    End Property

    Public Property WeeklyCostCoefficient As List(Of WeeklyCostCoefficient)
        Get
            Return _WeeklyCostCoefficient
        End Get
        Set(value As List(Of WeeklyCostCoefficient))
            _WeeklyCostCoefficient = value
        End Set
    End Property

End Class
