' Records which recipient is linked to which event log type, with its creation date and author; it
' is a standalone serializable class, not derived from BusinessEntity.
Imports System.Web.Services
Imports JalriNo.Common.BusinessEntities

<System.Serializable()>
<ScriptService> _
Public Class EventLogUser

#Region "Members"

    ''' <summary>
    ''' Stored as Integer but exposed by the Id property as String, so each get and set goes through
    ''' the implicit string-integer conversion and a non-numeric string cannot be stored.
    ''' </summary>
    Protected _Id As Integer
    Protected _EventLogRecipient As EventLogRecipient
    Protected _EventType As EventLogType
    ''' <summary>
    ''' Declared without As, so this field is an Object; the CreationUTCDate property exposes it as
    ''' String and converts on each read.
    ''' </summary>
    Protected _CreationUTCDate
    Protected _CreatedBy As String

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Public Property EventLogRecipient() As EventLogRecipient
        Get
            Return _EventLogRecipient
        End Get
        Set(ByVal value As EventLogRecipient)
            _EventLogRecipient = value
        End Set
    End Property

    Public Property EventType() As EventLogType
        Get
            Return _EventType
        End Get
        Set(ByVal value As EventLogType)
            _EventType = value
        End Set
    End Property

    Public Property CreationUTCDate() As String
        Get
            Return _CreationUTCDate
        End Get
        Set(ByVal value As String)
            _CreationUTCDate = value
        End Set
    End Property

    Public Property CreatedBy() As String
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As String)
            _CreatedBy = value
        End Set
    End Property

#End Region

End Class
