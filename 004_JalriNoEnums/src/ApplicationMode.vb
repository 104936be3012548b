Public Enum ApplicationMode

    ''' <summary>
    ''' Numbering starts at 1, so a default zero matches no member.
    ''' </summary>
    PerBox = 1
    PerFullEq = 2
    PerBunch = 3
    PerStem = 4
    PerOrder = 5
    Percentage = 6
    NetValue = 7

End Enum
