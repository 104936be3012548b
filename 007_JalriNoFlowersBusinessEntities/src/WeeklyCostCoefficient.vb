' Pairs a week identifier with a Decimal cost coefficient; both are 0 on a new instance because
' the constructor sets nothing.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for WeeklyCostCoefficient
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class WeeklyCostCoefficient
    Inherits BusinessEntity

    Protected _WeekId As Integer
    Protected _CostCoefficient As Decimal

    Public Sub New()

    End Sub

    Public Property WeekId As Integer
        Get
            Return _WeekId
        End Get
        Set(value As Integer)
            _WeekId = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal keeps fractional coefficients such as 1.15 exact, without binary floating-point
    ''' rounding.
    ''' </summary>
    Public Property CostCoefficient As Decimal
        Get
            Return _CostCoefficient
        End Get
        Set(value As Decimal)
            _CostCoefficient = value
        End Set
    End Property
End Class
