' Describes a production sub-task by an integer task key, a name and an active flag. Each value is
' kept in a field behind a pass-through property.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
    <Serializable, ScriptService>
    Public Class ProductionSubTask
        Inherits JalriNo.Common.BusinessEntities.BusinessEntity

        Protected _ProductionTaskId As Integer
        Protected _Name As String
        ''' <summary>
        ''' Private, unlike the other fields, so a subclass can reach the flag only through Active.
        ''' It starts False until set.
        ''' </summary>
        Private _active As Boolean

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Plain integer key that reads 0 until assigned. Nothing here checks it against any task.
        ''' </summary>
        Public Property ProductionTaskId As Integer
            Get
                Return _ProductionTaskId
            End Get
            Set(value As Integer)
                _ProductionTaskId = value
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
        Public Property Active As Boolean
            Get
                Return _active
            End Get
            Set(value As Boolean)
                _active = value
            End Set
        End Property
    End Class
