Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Flower purchase order.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class FlowerPurchaseOrder
    Inherits PurchaseOrder

    Public Shadows Property Lines As New List(Of FlowerPurchaseOrderLine)

End Class
