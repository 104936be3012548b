' Defines a production task tied to a company by integer id, with a name and a decimal labor
' value. Each is a pass-through property over a protected field.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
    <Serializable, ScriptService>
    Public Class ProductionWorkOrderTask
        Inherits JalriNo.Common.BusinessEntities.BusinessEntity

        Protected _CompanyId As Integer
        Protected _Name As String
        Protected _Labor As Decimal

        Public Sub New()

        End Sub

        Public Property CompanyId As Integer
            Get
                Return _CompanyId
            End Get
            Set(value As Integer)
                _CompanyId = value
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
        ''' <summary>
        ''' Decimal keeps the labor amount exact in base ten. The value is stored as given, with no
        ''' rounding or range check.
        ''' </summary>
        Public Property Labor As Decimal
            Get
                Return _Labor
            End Get
            Set(value As Decimal)
                _Labor = value
            End Set
        End Property
    End Class
