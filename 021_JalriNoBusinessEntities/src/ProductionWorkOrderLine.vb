' Adds no members to ThinProductionWorkOrderLine; it only declares an empty public constructor.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
    <Serializable, ScriptService>
    Public Class ProductionWorkOrderLine
        Inherits ThinProductionWorkOrderLine

        Public Sub New()

        End Sub
    End Class
