Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Hardgood purchase order.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class HardgoodPurchaseOrder
    Inherits PurchaseOrder

    Public Shadows Property Lines As New List(Of HardgoodPurchaseOrderLine)

End Class
