''' <summary>
''' Base class that holds the user's full name and the JalriNo connection string, both set once by
''' its constructor for subclasses to use.
''' </summary>
Public Class Common

#Region "Fields"
    Protected _UserFullName As String
    Protected _JalriNoConnString As String
#End Region

#Region "Constructors"
    Public Sub New(ByVal UserFullName As String, ByVal JalriNoConnString As String)
        _UserFullName = UserFullName
        _JalriNoConnString = JalriNoConnString
    End Sub
#End Region

End Class
