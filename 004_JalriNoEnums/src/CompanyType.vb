Public Enum CompanyType

    ''' <summary>
    ''' Values are explicit, so reordering members keeps their stored numbers.
    ''' </summary>
    Bouquetera = 0
    Comercializadora = 1
    Poscosecha = 2

End Enum
