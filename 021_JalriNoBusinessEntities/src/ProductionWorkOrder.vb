' Extends the thin work order with its lines, assigned employees and additional tasks, each held
' as a list. The constructor fills every collection, and the inherited main and sub task fields,
' with empty objects. A new order can therefore be populated without null checks.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
    <Serializable, ScriptService>
    Public Class ProductionWorkOrder
        Inherits ThinProductionWorkOrder

        Protected _Lines As List(Of ProductionWorkOrderLine)
        Protected _Employees As List(Of ProductionWorkOrderEmployee)
        Protected _AdditionalTasks as List(Of ProductionWorkOrderAdditionalTask)

        Public Sub New()
            _Employees = New List(Of ProductionWorkOrderEmployee)()
            _Lines = New List(Of ProductionWorkOrderLine)()
            ' Both task fields are inherited and are set directly as fields, not through a
            ' property.
            _MainTask = New ProductionMainTask()
            _AdditionalTasks = New List(Of ProductionWorkOrderAdditionalTask)
            _SubTask = New ProductionSubTask()
        End Sub

        ''' <summary>
        ''' The getter returns the live list, so adding to it changes this order. The setter accepts
        ''' Nothing, after which the getter returns Nothing too.
        ''' </summary>
        Public Property Lines As List(Of ProductionWorkOrderLine)
            Get
                Return _Lines
            End Get
            Set(value As List(Of ProductionWorkOrderLine))
                _Lines = value
            End Set
        End Property

        Public Property Employees As List(Of ProductionWorkOrderEmployee)
            Get
                Return _Employees
            End Get
            Set(value As List(Of ProductionWorkOrderEmployee))
                _Employees = value
            End Set
        End Property

        Public Property AdditionalTasks As List(Of ProductionWorkOrderAdditionalTask)
            Get
                Return _AdditionalTasks
            End Get
            Set(value As List(Of ProductionWorkOrderAdditionalTask))
                _AdditionalTasks = value
            End Set
        End Property
    End Class
