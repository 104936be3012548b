Imports System.Xml.Serialization
Imports JalriNo.Enums

''' <summary>
''' Entity to process an order line
''' </summary>
Public Class OrderLineEcommerseApprovalStatus
    Inherits OrderLineApprovalStatus

    ''' <summary>
    ''' Order guess id
    ''' </summary>
    Protected _OrderGuessId As String

    ''' <summary>
    ''' Order id
    ''' </summary>
    Protected _OrderId As Integer

    ''' <summary>
    ''' Order Due Date
    ''' </summary>
    Protected _OrderDueDate As Nullable(Of DateTime) = Nothing

    ''' <summary>
    ''' Customer price
    ''' </summary>
    Protected _CustomerPrice As Decimal

    ''' <summary>
    ''' Default vendorId
    ''' </summary>
    Protected _DefaultVendorId As Integer

    ''' <summary>
    ''' Boxes pending
    ''' </summary>
    Protected _BoxesPending As Integer


    ''' <summary>
    ''' OrderId
    ''' </summary>
    <XmlElement("OrderId")>
    Public Property OrderId() As Integer
        Get
            ' Sent as the OrderId element. Defaults to 0 when never set, so 0 cannot be told apart
            ' from an unset order.
            Return _OrderId
        End Get
        Set(ByVal value As Integer)
            _OrderId = value
        End Set
    End Property

    ''' <summary>
    ''' Order guess id
    ''' </summary>
    <XmlElement("OrderGuessId")>
    Public Property OrderGuessId() As String
        Get
            ' Nothing until a caller sets it; readers must handle Nothing as well as text.
            Return _OrderGuessId
        End Get
        Set(ByVal value As String)
            _OrderGuessId = value
        End Set
    End Property

    ''' <summary>
    ''' Order Due Date
    ''' </summary>
    <XmlElement("OrderDueDate")>
    Public Property OrderDueDate() As Nullable(Of DateTime)
        Get
            Return Me._OrderDueDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._OrderDueDate = value
        End Set
    End Property

    ''' <summary>
    ''' Customer Price
    ''' </summary>
    <XmlElement("CustomerPrice")>
    Public Property CustomerPrice() As Decimal
        Get
            ' Decimal keeps the price exact in base ten. It is 0 when not set.
            Return Me._CustomerPrice
        End Get
        Set(ByVal value As Decimal)
            Me._CustomerPrice = value
        End Set
    End Property

    ''' <summary>
    ''' Default vendor id
    ''' </summary>
    <XmlElement("DefaultVendorId")>
    Public Property DefaultVendorId() As Integer
        Get
            Return Me._DefaultVendorId
        End Get
        Set(ByVal value As Integer)
            Me._DefaultVendorId = value
        End Set
    End Property

    ''' <summary>
    ''' Boxes Pending
    ''' </summary>
    <XmlElement("BoxesPending")>
    Public Property BoxesPending() As Integer
        Get
            ' Defaults to 0. The setter accepts any integer, including negative counts.
            Return Me._BoxesPending
        End Get
        Set(ByVal value As Integer)
            Me._BoxesPending = value
        End Set
    End Property

End Class
