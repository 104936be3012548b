' Extends ProductionWorkOrderLine with a source text, a pending box count and an order line id.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class WorkOrderBom
    Inherits JalriNo.BusinessEntities.ProductionWorkOrderLine

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Members"
    Private _source As String
    Private _boxesPending As Integer
    Private _orderLineId As Integer
#End Region

#Region "Properties"
    Public Property Source As String
        Get
            Return _source
        End Get
        Set(value As String)
            _source = value
        End Set
    End Property
    Public Property BoxesPending As Integer
        Get
            Return _boxesPending
        End Get
        Set(value As Integer)
            _boxesPending = value
        End Set
    End Property

    Public Property OrderLineId As String
        Get
            Return _orderLineId
        End Get
        Set(value As String)
            ' TryParse sets the field to 0 when the text is not a whole number: "42" stores 42,
            ' while "abc" or Nothing stores 0. The getter hands the number back as text, so "007"
            ' reads back as "7".
            Integer.TryParse(value, _orderLineId)
        End Set
    End Property
#End Region

End Class
