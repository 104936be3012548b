' Holds the lowest level of the payment breakdown: an amount and a count of boxes paid, tied by
' two ids to an invoice line payment and to an order shipment line invoice line.
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Declares no constructor, so Visual Basic supplies a public parameterless one, which lets it be
''' created like the other entities.
''' </summary>
Public Class OrderShipmentLineInvoiceLinesAndPayment
    Inherits BusinessEntity

#Region "Fields"

    Protected _InvoiceLinePaymentId As Integer
    Protected _OrderShipmentLineInvoiceLineId As Integer
    Protected _Amount As Decimal
    Protected _BoxesPaid As Integer

#End Region

#Region "Properties"

    Public Property InvoiceLinePaymentId As Integer
        Get
            Return _InvoiceLinePaymentId
        End Get
        Set(ByVal value As Integer)
            _InvoiceLinePaymentId = value
        End Set
    End Property

    Public Property OrderShipmentLineInvoiceLineId As Integer
        Get
            Return _OrderShipmentLineInvoiceLineId
        End Get
        Set(ByVal value As Integer)
            _OrderShipmentLineInvoiceLineId = value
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
    ''' Zero is the default when this is never set, and it cannot be told apart from an explicit
    ''' zero.
    ''' </summary>
    Public Property BoxesPaid As Integer
        Get
            Return _BoxesPaid
        End Get
        Set(ByVal value As Integer)
            _BoxesPaid = value
        End Set
    End Property

#End Region

End Class
