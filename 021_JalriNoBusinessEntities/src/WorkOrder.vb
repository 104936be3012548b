' Extends ThinWorkOrder with a list of ThinWorkOrderLine entries that the constructor creates
' empty.
Imports System.Collections.Generic
Imports System.Web.Script.Services
Imports System.Web.Services

<Serializable()> _
<ScriptService()> _
Public Class WorkOrder
    Inherits ThinWorkOrder

#Region "Protected Attributes"
    Protected _Lines As List(Of ThinWorkOrderLine)
#End Region

#Region "Public Attributes"
    Public Property Lines As List(Of ThinWorkOrderLine)

        Get
            Return _Lines
        End Get

        Set(value As List(Of ThinWorkOrderLine))
            _Lines = value
        End Set

    End Property

#End Region

    ''' <summary>
    ''' Creating the list here keeps Lines non-Nothing on new instances; the setter can still
    ''' replace it.
    ''' </summary>
    Public Sub New()
        _Lines = New List(Of ThinWorkOrderLine)
    End Sub

End Class
