' Describes a printer model by name and three symbol strings, as a serializable BusinessEntity
' that Printer references.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class PrinterModel
    Inherits BusinessEntity

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' StartSymbol, EndSymbol and QuantitySymbol are stored verbatim as strings. Nothing in this
    ''' class combines, escapes or validates them, and each stays Nothing until set.
    ''' </summary>
    Protected _StartSymbol As String
    Public Property StartSymbol() As String
        Get
            Return _StartSymbol
        End Get
        Set(ByVal Value As String)
            _StartSymbol = Value
        End Set
    End Property

    Protected _EndSymbol As String
    Public Property EndSymbol() As String
        Get
            Return _EndSymbol
        End Get
        Set(ByVal Value As String)
            _EndSymbol = Value
        End Set
    End Property

    Protected _QuantitySymbol As String
    Public Property QuantitySymbol() As String
        Get
            Return _QuantitySymbol
        End Get
        Set(ByVal Value As String)
            _QuantitySymbol = Value
        End Set
    End Property
End Class
