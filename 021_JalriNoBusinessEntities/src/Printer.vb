' Names a printer and links it to a PrinterModel, without inheriting BusinessEntity. Model stays
' Nothing until assigned, so code reading its symbols must check it first.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class Printer

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Protected _Model As PrinterModel
    Public Property Model() As PrinterModel
        Get
            Return _Model
        End Get
        Set(ByVal Value As PrinterModel)
            _Model = Value
        End Set
    End Property
End Class
