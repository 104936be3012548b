' Links a sale order line to a vendor, with a box count.
Imports System.ComponentModel.DataAnnotations

<Serializable>
<ScriptService>
Public Class SaleOrderLineVendor : Inherits Common.BusinessEntities.BusinessEntity

    ''' <summary>
    ''' Starts Id and OrderLineId at -1 and VendorCode at an empty string. VendorId stays at 0.
    ''' </summary>
    Public Sub New()
        Me.Boxes = 0
        Me.OrderLineId = -1
        Me.Id = -1
        Me.VendorCode = String.Empty
    End Sub

    Public Property OrderLineId As Integer

    Public Property VendorId As Integer

    Public Property VendorCode As String

    Public Property Boxes As Integer

End Class
