Public Enum SalesProgram
    ''' <summary>
    ''' All = -1 lies outside the programs, which start at 0.
    ''' </summary>
    All = -1
    Prebook = 0
    StandingOrder = 1
    OpenMarket = 2
End Enum
