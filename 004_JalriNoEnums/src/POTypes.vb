Public Enum POTypes
    ''' <summary>
    ''' Flowers to Freight take 0 to 4; All and Returns are explicit, leaving 5 and 6 unused.
    ''' </summary>
    Flowers
    Products
    Hardgoods
    Debit_Notes
    Freight
    All = -1
    Returns = 7
End Enum
