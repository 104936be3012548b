Public Enum DocumentType
    ''' <summary>
    ''' Zero, so an unset document type reads as OrderRemision.
    ''' </summary>
    OrderRemision = 0
    OrderReturn = 1
    OrderCancel = 2
    VoidInvoice = 3
End Enum
