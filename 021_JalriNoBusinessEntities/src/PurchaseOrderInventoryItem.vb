' Ties an inventory item, keyed by a string, to a purchase-order line, a purchase-order type, a
' flower order shipment line and an optional rack. Properties are plain wrappers over protected
' fields. Unlike ThinFarmOrder, they carry no database mapping attributes.
Imports GalviNor.Core.Data

<Serializable, ScriptService()>
Public Class PurchaseOrderInventoryItem
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

    ''' <summary>
    ''' A String, unlike the Integer keys beside it, so an unset value is Nothing rather than 0.
    ''' </summary>
    Protected _InventoryItemId As String
    Protected _POTypeId As Integer
    Protected _POLineId As Integer
    Protected _FlowerOrderShipmentLineId As Integer
    ''' <summary>
    ''' Nullable, so Nothing can stand for no rack, distinct from a rack numbered 0.
    ''' </summary>
    Protected _Rack As Nullable(Of Integer)
    ''' <summary>
    ''' Non-nullable: left unset, it reads as DateTime.MinValue.
    ''' </summary>
    Protected _DateCreated As DateTime

    Public Sub New()

    End Sub

    Public Property InventoryItemId As String
        Get
            Return _InventoryItemId
        End Get
        Set(value As String)
            _InventoryItemId = value
        End Set
    End Property

    Public Property POTypeId As Integer
        Get
            Return _POTypeId
        End Get
        Set(value As Integer)
            _POTypeId = value
        End Set
    End Property

    Public Property FlowerOrderShipmentLineId As Integer
        Get
            Return _FlowerOrderShipmentLineId
        End Get
        Set(value As Integer)
            _FlowerOrderShipmentLineId = value
        End Set
    End Property

    Public Property POLineId As Integer
        Get
            Return _POLineId
        End Get
        Set(value As Integer)
            _POLineId = value
        End Set
    End Property

    Public Property Rack As Nullable(Of Integer)
        Get
            Return _Rack
        End Get
        Set(value As Nullable(Of Integer))
            _Rack = value
        End Set
    End Property

    Public Property DateCreated As DateTime
        Get
            Return _DateCreated
        End Get
        Set(value As DateTime)
            _DateCreated = value
        End Set
    End Property
End Class
