Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Represents a menu
''' </summary>
<Serializable()>
<ScriptService()>
Public Class MenuWF
    Inherits ThinMenuWF
    Implements ICloneable

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sessionId As String, ByVal companyCode As String, ByVal version As String, ByVal userEmail As String, ByVal VUEndpointEmbedded As String)
        MyBase.New(sessionId, companyCode, version, userEmail, VUEndpointEmbedded)
    End Sub


    ''' <summary>
    ''' Creates a copy of the current MenuWF item
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone is shallow. Reference-type fields, such as lists or child objects
        ' inherited from ThinMenuWF, are shared by the original and the copy, so changing them
        ' through one changes the other.
        Return MemberwiseClone()
    End Function

End Class
