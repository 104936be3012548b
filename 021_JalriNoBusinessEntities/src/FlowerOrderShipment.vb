' A ThinFlowerOrderShipment together with its list of FlowerOrderShipmentLine items.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class FlowerOrderShipment
    Inherits ThinFlowerOrderShipment

#Region "Members"
    Protected _Lines As List(Of FlowerOrderShipmentLine)
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Starts as an empty list so lines can be added at once; the Lines setter may still
        ' replace it with another list or with Nothing.
        _Lines = New List(Of FlowerOrderShipmentLine)
    End Sub
#End Region

#Region "Properties"
    Public Property Lines() As List(Of FlowerOrderShipmentLine)
        Get
            Return _Lines
        End Get
        Set(ByVal Value As List(Of FlowerOrderShipmentLine))
            _Lines = Value
        End Set
    End Property
#End Region

End Class
