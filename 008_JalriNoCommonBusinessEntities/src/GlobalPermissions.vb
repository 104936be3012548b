''' <summary>
''' Levels run from none to full access; ReadOnly is bracketed as a keyword.
''' </summary>
Public Enum GlobalPermissions
    Deny
    [ReadOnly]
    FullAccess
    [Global]
    Local
    Exclusive
    NonExclusive
    AllCompanies = -1
End Enum
