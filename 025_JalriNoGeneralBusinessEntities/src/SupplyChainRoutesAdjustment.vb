' Ties an adjustment to a supply chain route by linking an AdjustmentType, an
' AdjustmentApplicationMode and a value to a route, optionally with a vendor and a business type.
' The object fields start as fresh empty instances, so a new adjustment can be filled in by
' reaching through them, as in adj.SupplyChainRoute.Name = "x", without creating the parts first.
Imports JalriNo.Common.BusinessEntities

<Serializable()> _
Public Class SupplyChainRoutesAdjustment
    Inherits BusinessEntity

#Region "Private Members"
    Protected _AdjustmentType As AdjustmentType = New AdjustmentType
    Protected _ApplicationMode As AdjustmentApplicationMode = New AdjustmentApplicationMode
    ''' <summary>
    ''' Kept apart from AdjustmentType.Value; nothing here copies or compares the two, so callers
    ''' decide which one applies.
    ''' </summary>
    Protected _Value As Decimal
    Protected _SupplyChainRoute As SupplyChainRoute = New SupplyChainRoute
    ''' <summary>
    ''' Nullable, so "no vendor" is recorded as Nothing rather than as a sentinel number.
    ''' </summary>
    Protected _VendorId As Nullable(Of Integer)
    Protected _BusinessType As String
#End Region   ' #Region "Private Members"

#Region "Properties"
    Public Property AdjustmentType() As AdjustmentType
        Get
            Return Me._AdjustmentType
        End Get
        Set(ByVal Value As AdjustmentType)
            Me._AdjustmentType = Value
        End Set
    End Property
    Public Property ApplicationMode() As AdjustmentApplicationMode
        Get
            Return Me._ApplicationMode
        End Get
        Set(ByVal Value As AdjustmentApplicationMode)
            Me._ApplicationMode = Value
        End Set
    End Property
    Public Property Value() As Decimal
        Get
            Return Me._Value
        End Get
        Set(ByVal Value As Decimal)
            Me._Value = Value
        End Set
    End Property
    Public Property SupplyChainRoute() As SupplyChainRoute
        Get
            Return Me._SupplyChainRoute
        End Get
        Set(ByVal Value As SupplyChainRoute)
            Me._SupplyChainRoute = Value
        End Set
    End Property
    Public Property VendorId() As Nullable(Of Integer)
        Get
            Return Me._VendorId
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            Me._VendorId = Value
        End Set
    End Property
    Public Property BusinessType() As String
        Get
            Return Me._BusinessType
        End Get
        Set(ByVal Value As String)
            Me._BusinessType = Value
        End Set
    End Property
#End Region   ' "Properties"
End Class
