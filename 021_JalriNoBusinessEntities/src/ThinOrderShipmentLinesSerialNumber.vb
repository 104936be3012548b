' Carries one serial-number record of an order shipment line, including box counts and air waybill
' references, as a serializable BusinessEntity. The only behaviour is the constructor, which
' presets the inherited Id.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class ThinOrderShipmentLinesSerialNumber
    Inherits BusinessEntity
#Region "Properties"
    ''' <summary>
    ''' OrderShipmentLineId is a plain integer; this class holds no object reference to the line
    ''' itself.
    ''' </summary>
    Protected _OrderShipmentLineId As Integer
    Public Property OrderShipmentLineId() As Integer
        Get
            Return _OrderShipmentLineId
        End Get
        Set(ByVal value As Integer)
            _OrderShipmentLineId = value
        End Set
    End Property

    Protected _SerialNumber As String
    Public Property SerialNumber() As String
        Get
            Return _SerialNumber
        End Get
        Set(ByVal value As String)
            _SerialNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Consecutive is a String rather than a number, so no arithmetic or numeric ordering applies
    ''' to it in this class.
    ''' </summary>
    Protected _Consecutive As String
    Public Property Consecutive() As String
        Get
            Return _Consecutive
        End Get
        Set(ByVal value As String)
            _Consecutive = value
        End Set
    End Property

    ''' <summary>
    ''' LineNumber defaults to 0 and is independent of OrderShipmentLineId.
    ''' </summary>
    Protected _LineNumber As Integer
    Public Property LineNumber() As Integer
        Get
            Return _LineNumber
        End Get
        Set(ByVal value As Integer)
            _LineNumber = value
        End Set
    End Property

    Protected _ExtraSerialNumber As String
    Public Property ExtraSerialNumber() As String
        Get
            Return _ExtraSerialNumber
        End Get
        Set(ByVal value As String)
            _ExtraSerialNumber = value
        End Set
    End Property

    Protected _Boxes As Integer
    Public Property Boxes() As Integer
        Get
            Return _Boxes
        End Get
        Set(ByVal value As Integer)
            _Boxes = value
        End Set
    End Property

    ''' <summary>
    ''' FullBoxes is a Double while Boxes is an Integer, so it can hold fractional values. No code
    ''' here derives either one from the other.
    ''' </summary>
    Protected _FullBoxes As Double
    Public Property FullBoxes() As Double
        Get
            Return _FullBoxes
        End Get
        Set(ByVal value As Double)
            _FullBoxes = value
        End Set
    End Property

    ''' <summary>
    ''' AWBNumber, MasterAWBNumber and HomeAWBNumber are three independent strings. Nothing here
    ''' links them or validates them against each other.
    ''' </summary>
    Protected _AWBNumber As String
    Public Property AWBNumber() As String
        Get
            Return _AWBNumber
        End Get
        Set(ByVal value As String)
            _AWBNumber = value
        End Set
    End Property

    'Added for flight shipping order lines report
    Protected _SerialNumberItem As String
    Public Property SerialNumberItem() As String
        Get
            Return _SerialNumberItem
        End Get
        Set(ByVal value As String)
            _SerialNumberItem = value
        End Set
    End Property

    Protected _AirwaybillArrivalOrder As String 'From Orderships (FBAO)
    Public Property AirwaybillArrivalOrder() As String
        Get
            Return _AirwaybillArrivalOrder
        End Get
        Set(ByVal value As String)
            _AirwaybillArrivalOrder = value
        End Set
    End Property

    Protected _MasterAWBNumber As String 'AWB m
    Public Property MasterAWBNumber() As String
        Get
            Return _MasterAWBNumber
        End Get
        Set(ByVal value As String)
            _MasterAWBNumber = value
        End Set
    End Property

    Protected _HomeAWBNumber As String 'AWB h
    Public Property HomeAWBNumber() As String
        Get
            Return _HomeAWBNumber
        End Get
        Set(ByVal value As String)
            _HomeAWBNumber = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Presets the Id inherited from BusinessEntity to -1, so a new instance starts with that value
    ''' instead of the integer default 0 until something assigns another.
    ''' </summary>
    Public Sub New()
        Id = -1
    End Sub
End Class
