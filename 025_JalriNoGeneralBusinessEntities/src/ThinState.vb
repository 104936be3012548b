' A state or province with a name, a code and a reference to its ThinCountry; State extends it
' without additions.
Imports System
Imports System.Web.Script.Services

Imports JalriNo.Common.BusinessEntities

<Serializable()> _
<ScriptService()> _
Public Class ThinState
    Inherits BusinessEntity

#Region "Private Members"

    Protected _Name As String
    ''' <summary>
    ''' Starts as Nothing, and the state does not create a country itself, so reading
    ''' State.Country.Name fails until a country is assigned.
    ''' </summary>
    Protected _Country As ThinCountry
    Protected _Code As String

#End Region   ' #Region "Private Members"
#Region "Properties"

    ''' <summary>
    ''' As in ThinCountry, the inherited _Id starts at -1 for every new state, including each State.
    ''' </summary>
    Public Sub New()
        Me._Id = -1
    End Sub

    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property

    Public Property Country() As ThinCountry
        Get
            Return Me._Country
        End Get
        Set(ByVal Value As ThinCountry)
            Me._Country = Value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal Value As String)
            Me._Code = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class
