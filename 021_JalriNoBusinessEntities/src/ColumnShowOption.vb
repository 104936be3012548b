' Holds one column name and a flag saying whether that column is shown, and carries the
' Serializable and ScriptService attributes.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<Serializable>
<ScriptService>
Public Class ColumnShowOption

#Region "Members"

    Protected _ColumnName As String
    ''' <summary>
    ''' Backing field for Visible; it defaults to False, so a new option reads as hidden until
    ''' Visible is set.
    ''' </summary>
    Protected _Visisble As Boolean

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal Value As String)
            _ColumnName = Value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return _Visisble
        End Get
        Set(ByVal Value As Boolean)
            _Visisble = Value
        End Set
    End Property

#End Region

End Class
