Namespace Global.JalriNo.Exceptions

    ''' <summary>
    ''' Raised when a product or recipe being saved equals one already stored; ExistentProductId
    ''' is the stored one's id (078 and 093 reuse it).
    ''' </summary>
    <Serializable()>
    Public Class ExistingProductException
        Inherits Exception

        Public Property ExistentProductId As Integer = -1

        Public Sub New()
        End Sub

        Public Sub New(ByVal Message As String, ByVal ExistentProductId As Integer)
            MyBase.New(Message)
            Me.ExistentProductId = ExistentProductId
        End Sub

    End Class

End Namespace
