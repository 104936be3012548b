''' <summary>
''' Note on a customer. Saved as JSON, so the property names are the procedure's field names.
''' </summary>
<Serializable()>
Public Class CustomerNote

    Public Property CustomerNoteId As Integer
    Public Property CustomerId As Integer
    Public Property Note As String

End Class
