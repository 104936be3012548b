''' <summary>
''' Levels run from none to full access; ReadOnly is bracketed as a keyword.
''' </summary>
Public Enum GlobalPermissions
    Deny
    [ReadOnly]
    FullAccess
End Enum
