' Holds one monetary adjustment recorded against a flower order shipment. It stores the adjustment
' type by id and by name, how the adjustment is applied, a value and an amount, optional route and
' vendor links, and a business type label. The class only stores these values. Nothing here
' computes Amount from Value or checks that the type id and name match.
Imports System.Web.Script.Services
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums

<Serializable()>
<ScriptService()>
Public Class FlowerOrderShipmentMonetaryAdjustment
    Inherits BusinessEntity

    Protected _FlowerOrderShipmentId As Integer
    Public Property FlowerOrderShipmentId As Integer
        Get
            Return _FlowerOrderShipmentId
        End Get
        Set(value As Integer)
            _FlowerOrderShipmentId = value
        End Set
    End Property
    ''' <summary>
    ''' The type id and the type name are set separately, and no code here keeps them in step.
    ''' </summary>
    Protected _MonetaryAdjustmentTypeId As Integer
    Public Property MonetaryAdjustmentTypeId As Integer
        Get
            Return _MonetaryAdjustmentTypeId
        End Get
        Set(value As Integer)
            _MonetaryAdjustmentTypeId = value
        End Set
    End Property

    Protected _MonetaryAdjustmentName As String
    Public Property MonetaryAdjustmentName As String
        Get
            Return _MonetaryAdjustmentName
        End Get
        Set(value As String)
            _MonetaryAdjustmentName = value
        End Set
    End Property

    ''' <summary>
    ''' ApplicationMode comes from JalriNo.Enums; an instance that has never been set holds the
    ''' enum's zero value.
    ''' </summary>
    Protected _ApplicationMode As ApplicationMode
    Public Property ApplicationMode As ApplicationMode
        Get
            Return _ApplicationMode
        End Get
        Set(value As ApplicationMode)
            _ApplicationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Value and Amount are independent Decimal fields that both default to 0; nothing here derives
    ''' one from the other.
    ''' </summary>
    Protected _Value As Decimal
    Public Property Value() As Decimal
        Get
            Return _Value
        End Get
        Set(ByVal value As Decimal)
            _Value = value
        End Set
    End Property

    Protected _Amount As Decimal
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property

    ''' <summary>
    ''' SupplyChainRouteId and VendorId are nullable, so an absent link is Nothing and stays
    ''' distinguishable from an id of 0.
    ''' </summary>
    Protected _SupplyChainRouteId As Nullable(Of Integer)
    Public Property SupplyChainRouteId() As Nullable(Of Integer)
        Get
            Return _SupplyChainRouteId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _SupplyChainRouteId = value
        End Set
    End Property

    Protected _VendorId As Nullable(Of Integer)
    Public Property VendorId() As Nullable(Of Integer)
        Get
            Return _VendorId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _VendorId = value
        End Set
    End Property

    ''' <summary>
    ''' A free-form string with no validation here; it starts as Nothing.
    ''' </summary>
    Protected _BusinessType As String
    Public Property BusinessType() As String
        Get
            Return _BusinessType
        End Get
        Set(ByVal value As String)
            _BusinessType = value
        End Set
    End Property
End Class
