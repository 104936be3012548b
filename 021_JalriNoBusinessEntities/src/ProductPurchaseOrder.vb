Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Product purchase order.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ProductPurchaseOrder
    Inherits PurchaseOrder

    Public Shadows Property Lines As New List(Of ProductPurchaseOrderLine)

End Class
