Public Enum ShippingProductGroupingMode
    ''' <summary>
    ''' None is 0, so grouping is off by default.
    ''' </summary>
    None = 0
    ByCarrier = 1
    ByStore = 2
End Enum
