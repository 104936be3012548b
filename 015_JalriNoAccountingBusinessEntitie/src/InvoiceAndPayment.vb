' Holds one payment against an invoice as plain data: the invoice number, its type and subtype,
' the amount, dates and codes, plus a list of per-line payment entries. Each property reads and
' writes its protected field directly with no checks, so any value, including Nothing or a
' negative amount, is kept as given. The Lines list links this record to InvoiceLinesAndPayments
' entries, which in turn hold OrderShipmentLineInvoiceLinesAndPayment entries, forming a
' three-level breakdown.
Imports JalriNo.Common.BusinessEntities

Public Class InvoiceAndPayment
    Inherits BusinessEntity

#Region "Constructors"

    ''' <summary>
    ''' Does no setup, so Lines stays Nothing and every date stays at DateTime.MinValue until a
    ''' caller assigns them.
    ''' </summary>
    Sub New()

    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Byte-typed codes, here and in PaymentType and AccountType, hold only 0 to 255, so a larger
    ''' numeric value cannot be stored in them.
    ''' </summary>
    Protected _InvoiceTypeId As Byte
    Protected _Invoice As Integer
    Protected _ReferenceNumber As String
    Protected _PaymentDate As DateTime
    Protected _Amount As Decimal
    Protected _PaymentType As Byte
    Protected _AccountType As Byte
    Protected _Comments As String
    Protected _SubTypeId As Integer
    Protected _ReferenceDate As DateTime
    Protected _PaymentDateYYYYMMDD As DateTime
    Protected _Lines As List(Of InvoiceLinesAndPayments)

#End Region

#Region "Properties"

    Public Property InvoiceTypeId As Byte
        Get
            Return _InvoiceTypeId
        End Get
        Set(ByVal value As Byte)
            _InvoiceTypeId = value
        End Set
    End Property

    Public Property Invoice As Integer
        Get
            Return _Invoice
        End Get
        Set(ByVal value As Integer)
            _Invoice = value
        End Set
    End Property

    Public Property ReferenceNumber As String
        Get
            Return _ReferenceNumber
        End Get
        Set(ByVal value As String)
            _ReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Date in Visual Basic is the same type as DateTime, so this property matches its field
    ''' exactly.
    ''' </summary>
    Public Property PaymentDate As Date
        Get
            Return _PaymentDate
        End Get
        Set(ByVal value As Date)
            _PaymentDate = value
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

    Public Property PaymentType As Byte
        Get
            Return _PaymentType
        End Get
        Set(ByVal value As Byte)
            _PaymentType = value
        End Set
    End Property

    Public Property AccountType As Byte
        Get
            Return _AccountType
        End Get
        Set(ByVal value As Byte)
            _AccountType = value
        End Set
    End Property

    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    Public Property SubTypeId As Integer
        Get
            Return _SubTypeId
        End Get
        Set(ByVal value As Integer)
            _SubTypeId = value
        End Set
    End Property

    Public Property ReferenceDate As Date
        Get
            Return _ReferenceDate
        End Get
        Set(ByVal value As Date)
            _ReferenceDate = value
        End Set
    End Property

    ''' <summary>
    ''' Kept in its own field and not computed from PaymentDate, so setting one leaves the other
    ''' unchanged. Despite the name it stores a full DateTime, not a formatted string.
    ''' </summary>
    Public Property PaymentDateYYYYMMDD As DateTime
        Get
            Return _PaymentDateYYYYMMDD
        End Get
        Set(ByVal value As DateTime)
            _PaymentDateYYYYMMDD = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so a caller that adds to it changes this object. The class
    ''' does not check that line amounts add up to Amount.
    ''' </summary>
    Public Property Lines As List(Of InvoiceLinesAndPayments)
        Get
            Return _Lines
        End Get
        Set(value As List(Of InvoiceLinesAndPayments))
            _Lines = value
        End Set
    End Property

#End Region

End Class
