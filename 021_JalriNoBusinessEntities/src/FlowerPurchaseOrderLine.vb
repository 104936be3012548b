Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities

''' <summary>
''' Flower purchase order line.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class FlowerPurchaseOrderLine
    Inherits PurchaseOrderLine

    Public Property Flower As ThinFlower
    Public Property StemsReturned As Integer
    Public Property ProductRecipeId As Integer
    Public Property FlowerOrderLinesIdentifier As Guid?

End Class
