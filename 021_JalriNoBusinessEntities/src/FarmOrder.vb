' A ThinFarmOrder together with its list of FarmOrderLine items.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class FarmOrder
    Inherits ThinFarmOrder

#Region "Members"
    Protected _Lines As List(Of FarmOrderLine)
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' The list starts empty rather than Nothing, so callers can add lines right after
        ' construction.
        _Lines = New List(Of FarmOrderLine)
    End Sub
#End Region

#Region "Properties"
    Public Property Lines() As List(Of FarmOrderLine)
        Get
            Return _Lines
        End Get
        Set(ByVal Value As List(Of FarmOrderLine))
            _Lines = Value
        End Set
    End Property
#End Region

End Class
