' Describes a supply chain route by name, an optional origin city, an optional estimated charge
' for a full box and the mode used for calculation. The nullable properties pass Nothing straight
' through, so callers must test HasValue before using the number.
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities

<Serializable()> _
Public Class SupplyChainRoute
    Inherits BusinessEntity

#Region "Private Members"
    Protected _Name As String
    Protected _OriginCityId As Nullable(Of Integer)
    ''' <summary>
    ''' Nothing means no estimate, which differs from an estimate of 0.
    ''' </summary>
    Protected _EstimatedFullBoxCharge As Nullable(Of Decimal)
    ''' <summary>
    ''' An enum field; unless set, it reads as the member whose underlying value is 0.
    ''' </summary>
    Protected _CalculationMode As SupplyChainRouteCalculationMode

#End Region   ' #Region "Private Members"
#Region "Properties"
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    Public Property OriginCityId() As Nullable(Of Integer)
        Get
            Return Me._OriginCityId
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            Me._OriginCityId = Value
        End Set
    End Property
    Public Property EstimatedFullBoxCharge() As Nullable(Of Decimal)
        Get
            Return Me._EstimatedFullBoxCharge
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            Me._EstimatedFullBoxCharge = Value
        End Set
    End Property
    Public Property CalculationMode() As SupplyChainRouteCalculationMode
        Get
            Return Me._CalculationMode
        End Get
        Set(ByVal Value As SupplyChainRouteCalculationMode)
            Me._CalculationMode = Value
        End Set
    End Property
#End Region   ' "Properties"
End Class
