''' <summary>
''' Holds two nullable integer keys, Id and RequestCauseId, behind plain get/set properties; the
''' empty constructor sets neither, so both read as Nothing until assigned, and ShipmentChange keeps
''' a list of these.
''' </summary>
Public Class OrderLineShipmentStatusCauses
    Protected _Id As Nullable(Of Integer)
    Protected _RequestCauseId As Nullable(Of Integer)

    Public Sub New()

    End Sub

    Public Property Id() As Nullable(Of Integer)
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._Id = value
        End Set
    End Property

    Public Property RequestCauseId() As Nullable(Of Integer)
        Get
            Return Me._RequestCauseId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._RequestCauseId = value
        End Set
    End Property
End Class
