''' <summary>
''' The base interface to all the business entities.
''' </summary>
Public Interface IBaseEntity
    ''' <summary>
    ''' Every entity exposes an integer key; BusinessEntity starts it at -1.
    ''' </summary>
    Property Id() As Integer
End Interface
