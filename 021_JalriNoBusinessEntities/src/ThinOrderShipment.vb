Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

#Region "Base Entities"

''' <summary>
''' Inherits BusinessEntity, unlike ThinFlowerOrderShipment, which derives from
''' GlobalBusinessEntity.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ThinOrderShipment
    Inherits BusinessEntity

    ''' <summary>
    ''' Name, TrailerNumber, LoadNumber and MasterAWBNumber are free strings that are Nothing until
    ''' set, with no format check in their setters.
    ''' </summary>
    Protected _Name As String
    Protected _ShipmentDate As Date
    ''' <summary>
    ''' Carrier and TransportService are object references that start as Nothing; nothing here
    ''' checks that the service belongs to the carrier.
    ''' </summary>
    Protected _Carrier As ThinCarrier
    Protected _TransportService As ThinTransportService
    ''' <summary>
    ''' Boxes is an Integer count while FullBoxes is a Double, so a fractional full-box total such
    ''' as 12.5 fits only in FullBoxes.
    ''' </summary>
    Protected _Boxes As Integer
    ''' <summary>
    ''' Boxes and FullBoxes are set directly and are not totalled from Lines.
    ''' </summary>
    Protected _FullBoxes As Double
    ''' <summary>
    ''' Integer, not Boolean. The value is stored exactly as given.
    ''' </summary>
    Protected _Exported As Integer
    ''' <summary>
    ''' A plain Date that reads as Date.MinValue until set; it is not updated when Exported changes,
    ''' so the two can disagree.
    ''' </summary>
    Protected _LastDateExported As Date
    ''' <summary>
    ''' Nullable, so Nothing marks a date that was never set. LastDateExported and ShipDate are
    ''' plain Date and read as Date.MinValue instead.
    ''' </summary>
    Protected _DateClosed As Date?
    ''' <summary>
    ''' ClosedBy is not tied to DateClosed: setting one leaves the other unchanged, so a closed date
    ''' can exist with no closer recorded, or the reverse.
    ''' </summary>
    Protected _ClosedBy As String
    ''' <summary>
    ''' The partial-close pair is kept apart from the full-close pair, and nothing stops both pairs
    ''' being set at once.
    ''' </summary>
    Protected _PartialDateClosed As Date?
    Protected _PartialClosedBy As String
    ''' <summary>
    ''' No initializer, so Lines is Nothing until assigned. Check before iterating or adding.
    ''' </summary>
    Protected _Lines As List(Of ThinOrderShipmentLine)
    Protected _MasterAWBNumber As String
    ''' <summary>
    ''' Nullable like DateClosed; check HasValue rather than comparing with Date.MinValue.
    ''' </summary>
    Protected _FixPriceLastCreationDate As Date?
    Protected _TrailerNumber As String
    Protected _LoadNumber As String
    ''' <summary>
    ''' Separate from ShipmentDate. Neither is copied into the other.
    ''' </summary>
    Protected _ShipDate As Date

    ''' <summary>
    ''' New shipments start with Id -1, the same value as Constants.IntNullValue.
    ''' </summary>
    Public Sub New()
        ' The derived constructor runs after the implicit call to the BusinessEntity constructor,
        ' so this assignment replaces any Id that the base constructor set.
        Id = -1
        Id = -1
    End Sub

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property ShipmentDate As Date
        Get
            Return _ShipmentDate
        End Get
        Set(value As Date)
            _ShipmentDate = value
        End Set
    End Property

    Public Property Carrier As ThinCarrier
        Get
            Return _Carrier
        End Get
        Set(value As ThinCarrier)
            _Carrier = value
        End Set
    End Property

    Public Property TransportService As ThinTransportService
        Get
            Return _TransportService
        End Get
        Set(value As ThinTransportService)
            _TransportService = value
        End Set
    End Property

    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property

    Public Property FullBoxes As Double
        Get
            Return _FullBoxes
        End Get
        Set(value As Double)
            _FullBoxes = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is kept, so code reading it cannot assume only 0 or 1.
    ''' </summary>
    Public Property Exported As Integer
        Get
            Return _Exported
        End Get
        Set(value As Integer)
            _Exported = value
        End Set
    End Property

    Public Property LastDateExported As Date
        Get
            Return _LastDateExported
        End Get
        Set(value As Date)
            _LastDateExported = value
        End Set
    End Property

    ''' <summary>
    ''' Reading Value while DateClosed is Nothing throws InvalidOperationException, so test HasValue
    ''' first.
    ''' </summary>
    Public Property DateClosed As Date?
        Get
            Return _DateClosed
        End Get
        Set(value As Date?)
            _DateClosed = value
        End Set
    End Property

    Public Property ClosedBy As String
        Get
            Return _ClosedBy
        End Get
        Set(value As String)
            _ClosedBy = value
        End Set
    End Property

    Public Property PartialDateClosed As Date?
        Get
            Return _PartialDateClosed
        End Get
        Set(value As Date?)
            _PartialDateClosed = value
        End Set
    End Property

    Public Property PartialClosedBy As String
        Get
            Return _PartialClosedBy
        End Get
        Set(value As String)
            _PartialClosedBy = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's List reference rather than copying it, so items the caller
    ''' adds or removes afterwards show up in the shipment, and the getter hands out that same list.
    ''' </summary>
    Public Property Lines As List(Of ThinOrderShipmentLine)
        Get
            Return _Lines
        End Get
        Set(value As List(Of ThinOrderShipmentLine))
            _Lines = value
        End Set
    End Property

    Public Property MasterAWBNumber As String
        Get
            Return _MasterAWBNumber
        End Get
        Set(value As String)
            _MasterAWBNumber = value
        End Set
    End Property

    Public Property FixPriceLastCreationDate As Date?
        Get
            Return _FixPriceLastCreationDate
        End Get
        Set(value As Date?)
            _FixPriceLastCreationDate = value
        End Set
    End Property

    Public Property TrailerNumber As String
        Get
            Return _TrailerNumber
        End Get
        Set(value As String)
            _TrailerNumber = value
        End Set
    End Property

    Public Property LoadNumber As String
        Get
            Return _LoadNumber
        End Get
        Set(value As String)
            _LoadNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Also a plain Date defaulting to Date.MinValue, which sorts before any real date and can put
    ''' unset shipments first when ordering by this field.
    ''' </summary>
    Public Property ShipDate As Date
        Get
            Return _ShipDate
        End Get
        Set(value As Date)
            _ShipDate = value
        End Set
    End Property
End Class

#End Region

#Region "Complex Entities"

#End Region
