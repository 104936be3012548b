' A country record with name, code, postal code format and the kind of subdivision it uses;
' Country and ThinState build on it.
Imports System
Imports System.Web.Script.Services

Imports JalriNo.Common.BusinessEntities

<Serializable()> _
<ScriptService()> _
Public Class ThinCountry
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

#Region "Private Members"

    Protected _Name As String
    Protected _Code As String
    Protected _ZIPCodeFormat As String
    ''' <summary>
    ''' Starts as Nothing, so callers that read DivisionType.Name must check it first.
    ''' </summary>
    Protected _DivisionType As ThinCountryDivisionType

#End Region   ' #Region "Private Members"
#Region "Properties"

    ''' <summary>
    ''' Runs before any caller sets properties, so each new ThinCountry, and each Country through
    ''' the implicit base call, starts with the inherited _Id at -1.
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

    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal Value As String)
            Me._Code = Value
        End Set
    End Property

    Public Property ZIPCodeFormat() As String
        Get
            Return Me._ZIPCodeFormat
        End Get
        Set(ByVal Value As String)
            Me._ZIPCodeFormat = Value
        End Set
    End Property

    Public Property DivisionType() As ThinCountryDivisionType
        Get
            Return Me._DivisionType
        End Get
        Set(ByVal Value As ThinCountryDivisionType)
            Me._DivisionType = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class
