' Links an extra production task to a work order by the order's integer id, with a base piece
' rate.
Imports GalviNor.Core.Data
<Serializable, ScriptService>
Public Class ProductionWorkOrderAdditionalTask
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

    Protected _ProductionWorkOrderId As Integer
    Protected _Task as ProductionTask
    Protected _BaseProductionPieceRate as Decimal

    Public Sub New()
        ' Starts with an empty ProductionTask, so Task is not Nothing unless a caller assigns
        ' Nothing.
        _Task = New ProductionTask()
    End Sub

    Public Property ProductionWorkOrderId As Integer
        Get
            Return _ProductionWorkOrderId
        End Get
        Set(value As Integer)
            _ProductionWorkOrderId = value
        End Set
    End Property

    Public Property Task as ProductionTask
        Get
            Return _Task
        End Get
        Set(value As ProductionTask)
            _Task = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; nothing here scales it or checks that it is non-negative.
    ''' </summary>
    Public Property BaseProductionPieceRate as Decimal
        Get
            Return _BaseProductionPieceRate
        End Get
        Set(value As Decimal)
            _BaseProductionPieceRate = value
        End Set
    End Property
End Class
