Imports JalriNo.ExternalInterfaces.JalreRia.Enums

''' <summary>
''' Payload for ExecutionEvent: the kind of outcome, the step or source that produced it, a message,
''' and the moment the object was created.
''' </summary>
Public Class ExecutionEventArgs
    Inherits System.EventArgs

#Region "Fields"
    Protected _ExecutionEventType As ExecutionEventType
    Protected _Source As String
    Protected _Message As String
    Protected _EventDate As Date
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves every field at its default, so EventDate keeps Date's default value, because only the
    ''' other constructor sets it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stamps EventDate with the local clock when the object is built, not when a handler receives
    ''' it.
    ''' </summary>
    Public Sub New(ByVal ExecutionEventType As ExecutionEventType, ByVal Source As String, ByVal Message As String)
        _ExecutionEventType = ExecutionEventType
        _Source = Source
        _Message = Message
        _EventDate = Now
    End Sub
#End Region

#Region "Properties"
    Public Property ExecutionEventType() As ExecutionEventType
        Get
            Return _ExecutionEventType
        End Get
        Set(ByVal value As ExecutionEventType)
            _ExecutionEventType = value
        End Set
    End Property

    Public Property Source() As String
        Get
            Return _Source
        End Get
        Set(ByVal value As String)
            _Source = value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only: after construction it can't be changed, unlike the other three properties.
    ''' </summary>
    Public ReadOnly Property EventDate() As Date
        Get
            Return _EventDate
        End Get
    End Property
#End Region

End Class
