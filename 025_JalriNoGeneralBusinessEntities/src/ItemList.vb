' A light record of an id, a name and an optional value. It does not derive from BusinessEntity,
' so its Id is its own field.
Imports System
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class ItemList

#Region "Private Members"

    Protected _Id As Int32
    Protected _Name As String
    ''' <summary>
    ''' An auto-implemented nullable Decimal, so Nothing means no value was set, which is distinct
    ''' from 0.
    ''' </summary>
    Property Value As Decimal?

#End Region   ' #Region "Private Members"
#Region "Properties"

    Public Property Id() As Int32
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Int32)
            Me._Id = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class
