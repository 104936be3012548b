' Names a printing task and the Printer it uses, giving the chain PrintingTask to Printer to
' PrinterModel. The Printer reference starts as Nothing until assigned.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class PrintingTask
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

    Protected _Printer As Printer
    Public Property Printer() As Printer
        Get
            Return _Printer
        End Get
        Set(ByVal Value As Printer)
            _Printer = Value
        End Set
    End Property

End Class
