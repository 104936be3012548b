Public Enum ActiveProductModel


    ''' <summary>
    ''' Zero, so an unset field of this type reads as SingleAndCombo.
    ''' </summary>
    SingleAndCombo = 0
    ComboOnly = 1

End Enum
