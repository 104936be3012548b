' Holds a code and a name for a main production task as a serializable entity. Both properties
' read and write their protected fields directly, so a subclass may set the fields without going
' through the setters.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
    <Serializable, ScriptService>
    Public Class ProductionMainTask
        Inherits JalriNo.Common.BusinessEntities.BusinessEntity

        Protected _Code As String
        Protected _Name As String

        Public Sub New()

        End Sub

        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(value As String)
                _Code = value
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
    End Class
