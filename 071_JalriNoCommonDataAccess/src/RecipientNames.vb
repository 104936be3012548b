''' <summary>
'''  Theo thiết kế
''' </summary>
Public Enum RecipientNames


    ''' <summary>
    ''' Tên
    ''' </summary>
    JalreRia

End Enum
