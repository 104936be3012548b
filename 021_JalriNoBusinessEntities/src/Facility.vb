' Facility entity with a code, a name and the id of a parent facility, built on BusinessEntity;
' the properties only store values.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class Facility
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity
#Region "Members"
    Protected _Code As String
    Protected _Name As String
    ''' <summary>
    ''' ParentId is a plain Integer, so "no parent" cannot be expressed as Nothing; it reads 0 until
    ''' set.
    ''' </summary>
    Protected _ParentId As Integer
#End Region


#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property ParentId As Integer
        Get
            Return _ParentId
        End Get
        Set(value As Integer)
            _ParentId = value
        End Set
    End Property

#End Region

End Class
