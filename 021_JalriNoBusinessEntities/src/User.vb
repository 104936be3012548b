Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' User with the event log entries it is subscribed to.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class User
    Inherits ThinUser

    Public Property EventLogUsers As New List(Of EventLogUser)

End Class
