' Names a kind of country subdivision and holds only Name beyond its inherited members;
' ThinCountry refers to one through DivisionType.
Imports System
Imports System.Web.Script.Services

Imports JalriNo.Common.BusinessEntities

<Serializable()> _
<ScriptService()> _
Public Class ThinCountryDivisionType
    Inherits BusinessEntity

#Region "Private Members"

    Protected _Name As String

#End Region   ' #Region "Private Members"
#Region "Properties"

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
