' A minimal department record that holds its owning company and its name.
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class ThinDepartment
    Inherits BusinessEntity


#Region "Private Members"

    ''' <summary>
    ''' Has no initializer, so a department with no company set reads 0, unlike EventEntity's
    ''' CompanyId, which starts at -1.
    ''' </summary>
    Protected _CompanyId As Int32
    Protected _Name As String

#End Region   ' #Region "Private Members"

#Region "Propertie"

    Public Property CompanyId() As Int32
        Get
            Return Me._CompanyId
        End Get
        Set(ByVal value As Int32)
            Me._CompanyId = value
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

#End Region   ' #Region "Propertie"

End Class
