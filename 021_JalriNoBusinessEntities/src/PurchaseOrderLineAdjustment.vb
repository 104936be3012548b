' Carries an adjustment amount against a purchase-order line, with two line keys and two
' adjustment keys held side by side. The pairs are separate fields. Setting POLineId leaves LineId
' unchanged, and setting FlowerOrderAdjustmentId leaves AdjustmentId unchanged.
Imports GalviNor.Core.Data

<Serializable, ScriptService()>
Public Class PurchaseOrderLineAdjustment
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

    Protected _POLineId As Integer
    Protected _FlowerOrderAdjustmentId As Integer
    ''' <summary>
    ''' Decimal, so amounts stay exact in base ten. The sign is not checked, so negative amounts
    ''' pass through as given.
    ''' </summary>
    Protected _Amount As Decimal
    Protected _LineId As Integer
    Protected _AdjustmentId As Integer

    Public Sub New()

    End Sub

    Public Property POLineId As Integer
        Get
            Return _POLineId
        End Get
        Set(value As Integer)
            _POLineId = value
        End Set
    End Property

    Public Property FlowerOrderAdjustmentId As Integer
        Get
            Return _FlowerOrderAdjustmentId
        End Get
        Set(value As Integer)
            _FlowerOrderAdjustmentId = value
        End Set
    End Property

    Public Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property

    Public Property LineId As Integer
        Get
            Return _LineId
        End Get
        Set(value As Integer)
            _LineId = value
        End Set
    End Property

    Public Property AdjustmentId As Integer
        Get
            Return _AdjustmentId
        End Get
        Set(value As Integer)
            _AdjustmentId = value
        End Set
    End Property
End Class
