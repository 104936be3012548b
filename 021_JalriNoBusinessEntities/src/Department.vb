' Department entity on the shared BusinessEntity base; it adds only a Name string, stored as given
' with no trimming or validation.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services
<ScriptService>
<Serializable>
Public Class Department
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

#Region "Members"

    Protected _Name As String

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

#End Region

End Class
