''' <summary>
''' Where the integration reads sale orders from; 0 (no member) reads the sales database,
''' CSFIService reads them through the CSFI service.
''' </summary>
Public Enum OrdersObtainingSource
    CSFIService = 1
End Enum
