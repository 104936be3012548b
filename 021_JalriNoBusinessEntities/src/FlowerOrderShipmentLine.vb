' One line of a flower order shipment, tied to its shipment and to a purchase order line and type,
' with box, full box, bunch and stem counts, an amount, a sequence number range, a reference and
' its own list of line adjustments. Boxes, FullBoxes, Stems, Amount, Bunches and
' OrderLineAdjustments implement IOrderLine, so code written against that interface can treat this
' like other order lines; the other properties are reached only through this class.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities

Public Class FlowerOrderShipmentLine
    Inherits BusinessEntity
    Implements IOrderLine

#Region "Members"
    Protected _FlowerOrderShipmentId As Integer
    Protected _POLineId As Integer

    Protected _POTypeId As Integer
    Protected _Boxes As Integer
    ''' <summary>
    ''' FullBoxes is Decimal while Boxes is an Integer count, so a fraction of a full box can be
    ''' held here.
    ''' </summary>
    Protected _FullBoxes As Decimal
    ''' <summary>
    ''' Nullable pair: Nothing means no sequence range has been set, and nothing here checks that
    ''' the start does not exceed the end.
    ''' </summary>
    Protected _StartSequenceNumber As Integer?
    Protected _EndSequenceNumber As Integer?
    Protected _Reference As String
    Protected _Pack As Integer
    Protected _Bunches As Integer
    Protected _Stems As Integer
    Protected _Amount As Decimal
    Protected _OrderLineAdjustments As List(Of OrderLineAdjustment)
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Created here so IOrderLine callers get an empty list rather than Nothing; the setter can
        ' still replace it.
        _OrderLineAdjustments = New List(Of OrderLineAdjustment)
    End Sub
#End Region

    Public Property FlowerOrderShipmentId() As Integer
        Get
            Return _FlowerOrderShipmentId
        End Get
        Set(ByVal Value As Integer)
            _FlowerOrderShipmentId = Value
        End Set
    End Property

    Public Property POLineId() As Integer
        Get
            Return _POLineId
        End Get
        Set(ByVal Value As Integer)
            _POLineId = Value
        End Set
    End Property

    Public Property POTypeId() As Integer
        Get
            Return _POTypeId
        End Get
        Set(value As Integer)
            _POTypeId = value
        End Set
    End Property

    Public Property Boxes As Integer Implements IOrderLine.Boxes
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property

    Public Property FullBoxes As Decimal Implements IOrderLine.FullBoxes
        Get
            Return _FullBoxes
        End Get
        Set(value As Decimal)
            _FullBoxes = value
        End Set
    End Property

    Public Property StartSequenceNumber As Integer?
        Get
            Return _StartSequenceNumber
        End Get
        Set(value As Integer?)
            _StartSequenceNumber = value
        End Set
    End Property

    Public Property EndSequenceNumber As Integer?
        Get
            Return _EndSequenceNumber
        End Get
        Set(value As Integer?)
            _EndSequenceNumber = value
        End Set
    End Property

    Public Property Reference As String
        Get
            Return _Reference
        End Get
        Set(value As String)
            _Reference = value
        End Set
    End Property

    Public Property Stems As Integer Implements IOrderLine.Stems
        Get
            Return _Stems
        End Get
        Set(value As Integer)
            _Stems = value
        End Set
    End Property

    ''' <summary>
    ''' Amount is stored as given; nothing here derives it from stems, bunches or the adjustments
    ''' list.
    ''' </summary>
    Public Property Amount As Decimal Implements IOrderLine.Amount
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property

    Public Property Bunches As Integer Implements IOrderLine.Bunches
        Get
            Return _Bunches
        End Get
        Set(value As Integer)
            _Bunches = value
        End Set
    End Property

    Public Property OrderLineAdjustments As List(Of OrderLineAdjustment) Implements IOrderLine.OrderLineAdjustments
        Get
            Return _OrderLineAdjustments
        End Get
        Set(value As List(Of OrderLineAdjustment))
            _OrderLineAdjustments = value
        End Set
    End Property

End Class
