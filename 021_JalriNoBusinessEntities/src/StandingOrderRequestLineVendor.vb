' Holds one vendor's share of a standing order request line: the line id, vendor id and code, and
' a box count, on top of BusinessEntity. The constructor sets Boxes to 0, OrderLineId and the
' inherited Id to -1 and VendorCode to an empty string, leaving VendorId at 0.
Imports JalriNo.Products.BusinessEntities
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class StandingOrderRequestLineVendor
    Inherits BusinessEntity
    Private _OrderLineId As Integer
    Public Property OrderLineId() As Integer
        Get
            Return Me._OrderLineId
        End Get
        Set(ByVal value As Integer)
            Me._OrderLineId = value
        End Set
    End Property

    Private _VendorId As Integer
    Public Property VendorId() As Integer
        Get
            Return Me._VendorId
        End Get
        Set(ByVal value As Integer)
            Me._VendorId = value
        End Set
    End Property

    Private _VendorCode As String
    Public Property VendorCode() As String
        Get
            Return Me._VendorCode
        End Get
        Set(ByVal value As String)
            Me._VendorCode = value
        End Set
    End Property

    ''' <summary>
    ''' Boxes is a plain integer; nothing here relates it to the line's own box counts.
    ''' </summary>
    Private _Boxes As Integer
    Public Property Boxes() As Integer
        Get
            Return Me._Boxes
        End Get
        Set(ByVal value As Integer)
            Me._Boxes = value
        End Set
    End Property

    Public Sub New()
        Me._Boxes = 0
        Me._OrderLineId = -1
        MyBase.Id = -1
        Me._VendorCode = String.Empty
    End Sub
End Class
