''' <summary>
''' Three invoice document kinds, valued 0, 1 and 2 by declaration order.
''' </summary>
Public Enum InvoiceType
    Invoice
    DebitNote
    CreditNote
End Enum
