''' <summary>
''' A blank or NULL stored prebook type counts as 0.
''' </summary>
Public Enum PrebookType
    Regular = 0
End Enum
