' Qualification record for a work order line and its order line, with three integer qualification
' values, who qualified it, an operation line id and a local date kept as a string; all are
' auto-properties on BusinessEntity.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities

Public Class WorkOrderQualification
    Inherits BusinessEntity

#Region "Members"

#End Region

#Region "Constructors"

#End Region

#Region "Properties"

    Property WorkOrderId As Integer
    Property WorkOrderLineId As Integer
    Property OrderId As Integer
    Property OrderLineId As Integer
    Property Qualification1 As Integer
    Property Qualification2 As Integer
    Property Qualification3 As Integer
    Property QualifiedBy As String
    Property OperationLineId As Integer
    ''' <summary>
    ''' Kept as a string, so no date parsing or time zone handling happens here.
    ''' </summary>
    Property LocalDate As String

#End Region

End Class
