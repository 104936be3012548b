Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Standing purchase order of flowers.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class FlowerPurchaseStandingOrder
    Inherits StandingOrder

    Public Property Lines As New List(Of FlowerPurchaseStandingOrderLine)

End Class
