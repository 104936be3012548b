' Defines plain data carriers for order, shipment, invoice and production-planning records. Each
' class keeps values in protected backing fields behind public properties and runs no logic beyond
' constructor defaults. Most inherit BusinessEntity; ProductionPlanningOrder extends
' ThinProductionPlanningOrder, and OrderLineChangeDateAttribute stands alone. Some classes carry
' XML element names, database table and foreign-key mappings or script-service markers. Property
' names and those attribute arguments are therefore the contract with whatever serializes or loads
' these objects.
Imports GalviNor.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Services
Imports System.Xml.Serialization
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities

''' <summary>
''' Links one order shipment line to one invoice line by their integer ids and records a box count
''' for that pairing; all three read 0 until set.
''' </summary>
Public Class OrderShipmentLineInvoiceLine
    Inherits BusinessEntity

    Protected _OrderShipmentLineId As Integer
    Public Property OrderShipmentLineId() As Integer
        Get
            Return _OrderShipmentLineId
        End Get
        Set(ByVal value As Integer)
            _OrderShipmentLineId = value
        End Set
    End Property

    Protected _InvoiceLineId As Integer
    Public Property InvoiceLineId() As Integer
        Get
            Return _InvoiceLineId
        End Get
        Set(ByVal value As Integer)
            _InvoiceLineId = value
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

End Class

''' <summary>
''' Records an approval status applied to an order line, with the user who applied it, when, for how
''' many boxes and at what price.
''' </summary>
Public Class OrderLineApprovalStatus
    Inherits BusinessEntity

    Protected _OrderLineId As Integer

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor, so this must remain if a constructor
    ''' with parameters is ever added.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each XmlElement attribute fixes the element name, so renaming a property leaves the XML name
    ''' unchanged unless the attribute text changes too.
    ''' </summary>
    <XmlElement("OrderLineId")>
    Public Property OrderLineId() As Integer
        Get
            Return _OrderLineId
        End Get
        Set(ByVal value As Integer)
            _OrderLineId = value
        End Set
    End Property

    ''' <summary>
    ''' A non-nullable Date, so an unset value is serialized as the Date default rather than left
    ''' out.
    ''' </summary>
    Protected _StatusDateApplied As Date

    <XmlElement("StatusDateApplied")>
    Public Property StatusDateApplied As Date
        Get
            Return _StatusDateApplied
        End Get
        Set(value As Date)
            _StatusDateApplied = value
        End Set
    End Property

    Protected _Boxes As Integer

    <XmlElement("Boxes")>
    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property

    Protected _ApprovalStatusId As Integer

    <XmlElement("ApprovalStatusId")>
    Public Property ApprovalStatusId As Integer
        Get
            Return _ApprovalStatusId
        End Get
        Set(value As Integer)
            _ApprovalStatusId = value
        End Set
    End Property

    ''' <summary>
    ''' UserName and UserId are stored independently; nothing here keeps them consistent with each
    ''' other.
    ''' </summary>
    Protected _UserName As String

    <XmlElement("UserName")>
    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property

    Protected _UserId As Integer

    <XmlElement("UserId")>
    Public Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(value As Integer)
            _UserId = value
        End Set
    End Property

    Protected _Comments As String

    <XmlElement("Comments")>
    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    Protected _Price As Decimal

    <XmlElement("Price")>
    Public Property Price As Decimal
        Get
            Return _Price
        End Get
        Set(value As Decimal)
            _Price = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Integer, not Boolean, so callers and the XML carry a number here.
    ''' </summary>
    Protected _IsthirdPartyVendor As Integer

    <XmlElement("IsthirdPartyVendor")>
    Public Property IsthirdPartyVendor As Integer
        Get
            Return _IsthirdPartyVendor
        End Get
        Set(value As Integer)
            _IsthirdPartyVendor = value
        End Set
    End Property
End Class

''' <summary>
''' Pairs a string-keyed shipment line with an integer order line id.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ImporterShipmentLine
    Inherits BusinessEntity

    Protected _TVShipmentLineId As String
    Public Property TVShipmentLineId As String
        Get
            Return _TVShipmentLineId
        End Get
        Set(value As String)
            _TVShipmentLineId = value
        End Set
    End Property

    Protected _OrderLineId As Integer
    Public Property OrderLineId As Integer
        Get
            Return _OrderLineId
        End Get
        Set(value As Integer)
            _OrderLineId = value
        End Set
    End Property

    Sub New()
        ' Every new instance starts with the inherited Id at -1 instead of the type default.
        Me.Id = -1
    End Sub

End Class

<Serializable()>
<DatabaseTable(Schema:="dbo", Name:="tblProductionPlanningOrders", PrimaryKey:="ProductionPlanningOrderId", PrimaryKeyAuto:=True)>
Public Class ProductionPlanningOrder
    Inherits ThinProductionPlanningOrder

    ''' <summary>
    ''' Creates both child lists, so a new order exposes empty collections rather than Nothing. The
    ''' setters can still replace them, including with Nothing.
    ''' </summary>
    Public Sub New()
        _ProductionPlanningOrderLines = New List(Of ProductionPlanningOrderLine)
        _ProductionPlanningOrdersBatchs = New List(Of ProductionPlanningOrdersBatch)
    End Sub

    Protected _ProductionPlanningOrderLines As List(Of ProductionPlanningOrderLine)

    ''' <summary>
    ''' ProductionPlanningOrderLines for this order
    ''' </summary>
    <DatabaseForeignKey(ColumnName:="ProductionPlanningOrderId", GetObjectBinding:=True, SetObjectBinding:=False)>
    Public Property ProductionPlanningOrderLines() As List(Of ProductionPlanningOrderLine)
        Get
            Return Me._ProductionPlanningOrderLines
        End Get
        Set(ByVal value As List(Of ProductionPlanningOrderLine))
            _ProductionPlanningOrderLines = value
        End Set
    End Property

    Protected _ProductionPlanningOrdersBatchs As List(Of ProductionPlanningOrdersBatch)

    ''' <summary>
    ''' ProductionPlanningOrdersBatchs for this order
    ''' </summary>
    <DatabaseForeignKey(ColumnName:="ProductionPlanningOrderBatchId", GetObjectBinding:=True, SetObjectBinding:=False)>
    Public Property ProductionPlanningOrdersBatchs() As List(Of ProductionPlanningOrdersBatch)
        Get
            Return Me._ProductionPlanningOrdersBatchs
        End Get
        Set(ByVal value As List(Of ProductionPlanningOrdersBatch))
            _ProductionPlanningOrdersBatchs = value
        End Set
    End Property

End Class

''' <summary>
''' An adjustment applied to an order, carrying a type, two decimal figures and an optional supply
''' chain route.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class OrderAdjustment
    Inherits BusinessEntity

    Sub New()
        ' Creates an AdjustmentType so callers can set its members right away. SupplyChainRoute
        ' gets no such default and stays Nothing until assigned.
        Me._AdjustmentType = New AdjustmentType
    End Sub

    Protected _OrderId As Integer
    Public Property OrderId As Integer
        Get
            Return _OrderId
        End Get
        Set(value As Integer)
            _OrderId = value
        End Set
    End Property

    Protected _AdjustmentType As AdjustmentType
    Public Property AdjustmentType As AdjustmentType
        Get
            Return _AdjustmentType
        End Get
        Set(value As AdjustmentType)
            _AdjustmentType = value
        End Set
    End Property

    Protected _Value As Decimal
    Public Property Value As Decimal
        Get
            Return _Value
        End Get
        Set(value As Decimal)
            _Value = value
        End Set
    End Property

    Protected _Amount As Decimal
    Public Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property

    Protected _SupplyChainRoute As SupplyChainRoute
    Public Property SupplyChainRoute As SupplyChainRoute
        Get
            Return _SupplyChainRoute
        End Get
        Set(value As SupplyChainRoute)
            _SupplyChainRoute = value
        End Set
    End Property

End Class

''' <summary>
''' Carries a requested date change for one order line. It inherits nothing from BusinessEntity, so
''' it has only these three properties.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class OrderLineChangeDateAttribute
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Defaults to -1 rather than 0 until a line id is assigned.
    ''' </summary>
    Protected _OrderLineId As Integer = -1
    ''' <summary>
    ''' OrderLineId
    ''' </summary>
    Public Property OrderLineId As Integer
        Get
            Return Me._OrderLineId
        End Get
        Set(ByVal value As Integer)
            _OrderLineId = value
        End Set
    End Property

    Protected _NewRequestDate As Date? = Nothing
    ''' <summary>
    ''' NewRequestDate
    ''' </summary>
    Public Property NewRequestDate As Date
        Get
            ' Reading this before it is set returns the default Date value, because the
            ' nullable has no value. That includes a serializer reading a fresh instance.
            Return Me._NewRequestDate.GetValueOrDefault()
        End Get
        Set(ByVal value As Date)
            ' Any assigned Date gives the nullable a value, and the property offers no way to
            ' clear it back to none.
            _NewRequestDate = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string, so it is Nothing only if a caller assigns Nothing.
    ''' </summary>
    Protected _ModifiedBy As String = ""
    ''' <summary>
    ''' ModifiedBy
    ''' </summary>
    Public Property ModifiedBy As String
        Get
            Return Me._ModifiedBy
        End Get
        Set(value As String)
            _ModifiedBy = value
        End Set
    End Property
End Class
