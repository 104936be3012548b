' One adjustment applied to a flower order: its AdjustmentType, a Value and an Amount, optionally
' tied to a vendor and to a supply chain route, plus a business type text. It only stores these,
' and nothing here computes Amount from Value.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Services
Imports JalriNo.General.BusinessEntities

<ScriptService>
<Serializable>
Public Class FlowerOrderAdjustment
    Inherits BusinessEntity

#Region "Members"
    Protected _FlowerOrderId As Integer
    Protected _AdjustmentType As AdjustmentType
    ''' <summary>
    ''' Value and Amount are separate Decimals; both read 0 until set.
    ''' </summary>
    Protected _Value As Decimal
    Protected _Amount As Decimal
    Protected _SupplyChainRoute As SupplyChainRoute
    ''' <summary>
    ''' Nullable so an adjustment without a vendor keeps Nothing rather than 0.
    ''' </summary>
    Protected _VendorId As Integer?
    ''' <summary>
    ''' Free text, not checked against any list here.
    ''' </summary>
    Protected _BusinessType As String
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    Public Property FlowerOrderId() As Integer
        Get
            Return _FlowerOrderId
        End Get
        Set(ByVal Value As Integer)
            _FlowerOrderId = Value
        End Set
    End Property

    Public Property AdjustmentType() As AdjustmentType
        Get
            Return _AdjustmentType
        End Get
        Set(ByVal Value As AdjustmentType)
            _AdjustmentType = Value
        End Set
    End Property

    Public Property Value() As Decimal
        Get
            Return _Value
        End Get
        Set(ByVal Value As Decimal)
            ' Inside this setter the parameter named Value shadows the property, so the assignment
            ' stores the passed value into the field.
            _Value = Value
        End Set
    End Property

    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal Value As Decimal)
            _Amount = Value
        End Set
    End Property

    Public Property SupplyChainRoute() As SupplyChainRoute
        Get
            Return _SupplyChainRoute
        End Get
        Set(ByVal Value As SupplyChainRoute)
            _SupplyChainRoute = Value
        End Set
    End Property

    Public Property VendorId() As Integer?
        Get
            Return _VendorId
        End Get
        Set(ByVal Value As Integer?)
            _VendorId = Value
        End Set
    End Property

    Public Property BusinessType() As String
        Get
            Return _BusinessType
        End Get
        Set(ByVal Value As String)
            _BusinessType = Value
        End Set
    End Property

#End Region

End Class
