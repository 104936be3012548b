Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums

''' <summary>
''' Standing purchase order of products.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ProductPurchaseStandingOrder
    Inherits BusinessEntity

    Public Property VendorId As Integer
    Public Property POType As POTypes
    Public Property Reference As String
    Public Property Comments As String
    Public Property StartDate As Date
    Public Property EndDate As Date
    Public Property DateType As Integer
    Public Property DateTransferred As Date
    Public Property IsActive As Boolean
    Public Property Days As New List(Of Integer)
    Public Property Lines As New List(Of ProductPurchaseStandingOrderLine)

End Class
