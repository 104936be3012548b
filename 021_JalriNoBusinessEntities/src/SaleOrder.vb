' Extends the base order with three lists: lines, store orders and adjustments. Each list is
' created empty when the object is built, so items can be added to a new order without a null
' check. The setters store whatever reference they get, including Nothing or a list shared with
' another holder. Status reads and writes a _Status field inherited from ThinSaleOrder or further
' up.
Imports System.Web.Script.Services
Imports System.Runtime.Serialization

<Serializable()>
<ScriptService()>
<KnownType(GetType(JalriNo.Products.BusinessEntities.Recipe))>
Public Class SaleOrder
    Inherits ThinSaleOrder

    Protected _Lines As New List(Of SaleOrderLine)
    Protected _StoreOrders As New List(Of ThinStoreOrder)
    Protected _Adjustments As New List(Of OrderAdjustment)


    Public Property Lines As List(Of SaleOrderLine)
        Get
            Return _Lines
        End Get
        Set(ByVal value As List(Of SaleOrderLine))
            _Lines = value
        End Set
    End Property

    Public Property StoreOrders As List(Of ThinStoreOrder)
        Get
            Return _StoreOrders
        End Get
        Set(ByVal value As List(Of ThinStoreOrder))
            _StoreOrders = value
        End Set
    End Property

    Public Property Status As JalriNo.Enums.OrderStatus
        Get
            Return _Status
        End Get
        Set(ByVal value As JalriNo.Enums.OrderStatus)
            _Status = value
        End Set
    End Property

    Public Property Adjustments As List(Of OrderAdjustment)
        Get
            Return _Adjustments
        End Get
        Set(ByVal value As List(Of OrderAdjustment))
            _Adjustments = value
        End Set
    End Property

End Class
