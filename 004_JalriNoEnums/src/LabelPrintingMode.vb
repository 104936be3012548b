Public Enum LabelPrintingMode
    ''' <summary>
    ''' Single is 0 and thus the default printing mode.
    ''' </summary>
    [Single] = 0
    Multi = 1
End Enum
