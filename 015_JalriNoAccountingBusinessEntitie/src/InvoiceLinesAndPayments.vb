' Holds one payment entry against an invoice line, with its amount, the boxes paid and a list of
' the order shipment line entries that make it up. It is the middle level between
' InvoiceAndPayment and OrderShipmentLineInvoiceLinesAndPayment, and its properties store values
' unchanged.
Imports JalriNo.Common.BusinessEntities

Public Class InvoiceLinesAndPayments
    Inherits BusinessEntity
#Region "Constructors"

    ''' <summary>
    ''' Leaves Lines as Nothing, so adding to it before a list is assigned raises a
    ''' NullReferenceException.
    ''' </summary>
    Sub New()

    End Sub

#End Region

#Region "Fields"

    Protected _InvoiceLineId As Integer
    Protected _PaymentId As Integer
    Protected _BoxesPaid As Integer
    Protected _Amount As Decimal
    Protected _Lines As List(Of OrderShipmentLineInvoiceLinesAndPayment)

#End Region

#Region "Properties"

    Public Property InvoiceLineId As Integer
        Get
            Return _InvoiceLineId
        End Get
        Set(ByVal value As Integer)
            _InvoiceLineId = value
        End Set
    End Property

    Public Property PaymentId As Integer
        Get
            Return _PaymentId
        End Get
        Set(ByVal value As Integer)
            _PaymentId = value
        End Set
    End Property

    Public Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property


    ''' <summary>
    ''' Stored independently of Amount. Nothing here derives one from the other or from the child
    ''' Lines.
    ''' </summary>
    Public Property BoxesPaid As Integer
        Get
            Return _BoxesPaid
        End Get
        Set(ByVal value As Integer)
            _BoxesPaid = value
        End Set
    End Property

    Public Property Lines As List(Of OrderShipmentLineInvoiceLinesAndPayment)
        Get
            Return _Lines
        End Get
        Set(value As List(Of OrderShipmentLineInvoiceLinesAndPayment))
            _Lines = value
        End Set
    End Property

#End Region
End Class
