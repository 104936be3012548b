' Holds the data carriers for production planning and work order lines, sale order lines and their
' sub-lines, special orders, store orders and customer group catalogue items. Apart from the Price
' conversion in ThinCustomerGroupProductCategoryItem, the classes have no logic: each property
' reads or writes its own backing field with no checks and no links to other properties.
' Quantities, rates and dates that sound related are therefore never derived from one another
' here, and callers must keep them consistent. Most classes derive from BusinessEntity, and
' several nest other entities or hold lists of them. The parent entities and lists are created up
' front in some classes and left as Nothing in others.
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' DataContractSerializer writes only the members marked DataMember. Properties below that lack the
''' marker, such as SaleOrderLine, CustomerId, OrderId and the Primary* group, are left out of that
''' serialized form. The GalviNor attribute names the table and its key column, and the columns are
''' declared one by one on the properties.
''' </summary>
<Runtime.Serialization.DataContractAttribute()>
<GalviNor.Core.Data.DatabaseTable(Schema:="dbo", Name:="tblProductionPlanningOrderLines", PrimaryKey:="ProductionPlanningOrderLineId", PrimaryKeyAuto:=True)>
<Serializable()>
Public Class ThinProductionPlanningOrderLine
    Inherits BusinessEntity


#Region " Properties "

    ''' <summary>
    ''' Fields are Protected, so subclasses can read and write them directly and skip the property
    ''' setters.
    ''' </summary>
    Protected _OrderLineId As Integer
    Protected _CustomerId As Integer
    ''' <summary>
    ''' Holds a nested object reference rather than an id, and it starts as Nothing until a caller
    ''' assigns it.
    ''' </summary>
    Protected _SaleOrderLine As ThinSaleOrderLine
    Protected _ProductionPlanningOrderId As Integer
    ''' <summary>
    ''' Nullable, so a line without a batch id reads as Nothing rather than 0.
    ''' </summary>
    Protected _ProductionPlanningOrderBatchId As Integer?
    Protected _Priority As Integer
    ''' <summary>
    ''' Units and Boxes are Decimal here, so fractional quantities survive, unlike the Integer box
    ''' counts in the work order and sub-line classes.
    ''' </summary>
    Protected _Units As Decimal
    Protected _Boxes As Decimal
    Protected _OrderId As Integer
    Protected _OrderLineProductId As Integer?
    Protected _ReferenceLineId As Integer?

    ''' <summary>
    ''' This group of fields has database column mappings but no DataMember marker, so it is stored
    ''' in the table yet dropped by data contract serialization.
    ''' </summary>
    Protected _PrimaryFlowerTypeId As Integer?
    Protected _PrimaryFlowerColorId As Integer?
    Protected _PrimaryStemsPerBunch As Integer?
    Protected _SequenceNumber As Integer?
    Protected _PrimaryFlowerVarietyId As Integer?
    Protected _PrimaryFlowerGradeId As Integer?
    Protected _Code As String
    Protected _Origin As String
#End Region

#Region " Public Methods "

#End Region

#Region " Private Methods "

#End Region

    ''' <summary>
    ''' Has neither a column mapping nor a DataMember marker, so it is neither loaded from the table
    ''' nor included in the data contract. Callers must fill it themselves after loading.
    ''' </summary>
    Public Property SaleOrderLine() As ThinSaleOrderLine
        Get
            Return _SaleOrderLine
        End Get
        Set(ByVal value As ThinSaleOrderLine)
            _SaleOrderLine = value
        End Set
    End Property

    ''' <summary>
    ''' Has no column mapping or DataMember marker, so its value exists only in memory on this
    ''' instance.
    ''' </summary>
    Public Property CustomerId() As Integer
        Get
            Return _CustomerId
        End Get
        Set(ByVal value As Integer)
            _CustomerId = value
        End Set
    End Property

    ''' <summary>
    ''' Maps to the Boxes column. The property is a non-nullable Decimal, so a missing value reads
    ''' as 0 rather than Nothing.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="Boxes", AllowNullValue:=True)>
    Public Property Boxes() As Decimal
        Get
            Return _Boxes
        End Get
        Set(ByVal value As Decimal)
            _Boxes = value
        End Set
    End Property

    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="Units", AllowNullValue:=True)>
    Public Property Units() As Decimal
        Get
            Return _Units
        End Get
        Set(ByVal value As Decimal)
            _Units = value
        End Set
    End Property

    ''' <summary>
    ''' The only column on this class, apart from the two ids below, declared with AllowNullValue
    ''' False.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="Priority", AllowNullValue:=False)>
    Public Property Priority() As Integer
        Get
            Return _Priority
        End Get
        Set(ByVal value As Integer)
            _Priority = value
        End Set
    End Property

    ''' <summary>
    ''' Foreign id of the planning order that owns this line, and one of the three columns declared
    ''' as non-null.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="ProductionPlanningOrderId", AllowNullValue:=False)>
    Public Property ProductionPlanningOrderId() As Integer
        Get
            Return _ProductionPlanningOrderId
        End Get
        Set(ByVal value As Integer)
            _ProductionPlanningOrderId = value
        End Set
    End Property

    ''' <summary>
    ''' Both the type and the column allow null, so Nothing is a valid state meaning no batch id is
    ''' held.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="ProductionPlanningOrderBatchId", AllowNullValue:=True)>
    Public Property ProductionPlanningOrderBatchId() As Integer?
        Get
            Return _ProductionPlanningOrderBatchId
        End Get
        Set(ByVal value As Integer?)
            _ProductionPlanningOrderBatchId = value
        End Set
    End Property

    ''' <summary>
    ''' Non-nullable id of the order line being planned, and required by its column declaration.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="OrderLineId", AllowNullValue:=False)>
    Public Property OrderLineId As Integer
        Get
            Return _OrderLineId
        End Get
        Set(ByVal value As Integer)
            _OrderLineId = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so an order line with no specific product id keeps Nothing.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="OrderLineProductId", AllowNullValue:=True)>
    Public Property OrderLineProductId As Integer?
        Get
            Return _OrderLineProductId
        End Get
        Set(ByVal value As Integer?)
            _OrderLineProductId = value
        End Set
    End Property

    ''' <summary>
    ''' Has no attributes, unlike OrderLineId, so it stays unmapped and outside the data contract
    ''' and must be set by the caller.
    ''' </summary>
    Public Property OrderId() As Integer
        Get
            Return _OrderId
        End Get
        Set(ByVal value As Integer)
            _OrderId = value
        End Set
    End Property


    ''' <summary>
    ''' Nullable reference to another line id. It is part of both the table mapping and the data
    ''' contract.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="ReferenceLineId", AllowNullValue:=True)>
    Public Property ReferenceLineId As Integer?
        Get
            Return _ReferenceLineId
        End Get
        Set(ByVal value As Integer?)
            _ReferenceLineId = value
        End Set
    End Property


    ''' <summary>
    ''' Has a column mapping only, so it travels to and from the table but not through
    ''' DataContractSerializer.
    ''' </summary>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="PrimaryFlowerTypeId", AllowNullValue:=True)>
    Public Property PrimaryFlowerTypeId As Integer?
        Get
            Return _PrimaryFlowerTypeId
        End Get
        Set(value As Integer?)
            _PrimaryFlowerTypeId = value
        End Set
    End Property

    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="PrimaryFlowerColorId", AllowNullValue:=True)>
    Public Property PrimaryFlowerColorId As Integer?
        Get
            Return _PrimaryFlowerColorId
        End Get
        Set(value As Integer?)
            _PrimaryFlowerColorId = value
        End Set
    End Property

    ''' <summary>
    ''' The column name comes from the attribute, so the table column is PrimaryStemsPerBunch while
    ''' code uses the property name PrimaryStemsPerBuch.
    ''' </summary>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="PrimaryStemsPerBunch", AllowNullValue:=True)>
    Public Property PrimaryStemsPerBuch As Integer?
        Get
            Return _PrimaryStemsPerBunch
        End Get
        Set(value As Integer?)
            _PrimaryStemsPerBunch = value
        End Set
    End Property

    ''' <summary>
    ''' Column-mapped only. Nothing here assigns or orders sequence numbers.
    ''' </summary>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="SequenceNumber", AllowNullValue:=True)>
    Public Property SequenceNumber As Integer?
        Get
            Return _SequenceNumber
        End Get
        Set(value As Integer?)
            _SequenceNumber = value
        End Set
    End Property

    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="PrimaryFlowerVarietyId", AllowNullValue:=True)>
    Public Property PrimaryFlowerVarietyId As Integer?
        Get
            Return _PrimaryFlowerVarietyId
        End Get
        Set(value As Integer?)
            _PrimaryFlowerVarietyId = value
        End Set
    End Property

    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="PrimaryFlowerGradeId", AllowNullValue:=True)>
    Public Property PrimaryFlowerGradeId As Integer?
        Get
            Return _PrimaryFlowerGradeId
        End Get
        Set(value As Integer?)
            _PrimaryFlowerGradeId = value
        End Set
    End Property

    ''' <summary>
    ''' Column-mapped but not a DataMember, unlike Origin below, so it is lost when the object is
    ''' sent as a data contract.
    ''' </summary>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="Code", AllowNullValue:=True)>
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    ''' <summary>
    ''' The one string property on this class that is both column-mapped and a DataMember.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    <GalviNor.Core.Data.DatabaseColumn(ColumnName:="Origin", AllowNullValue:=True)>
    Public Property Origin As String
        Get
            Return _Origin
        End Get
        Set(value As String)
            _Origin = value
        End Set
    End Property

End Class

''' <summary>
''' Has no data contract or table attributes, so it relies on Serializable and ScriptService alone,
''' with plain get/set properties.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ThinProductionWorkOrderLine
    Inherits BusinessEntity

#Region " Constructors "
    ''' <summary>
    ''' Presets the inherited _Id to -1 instead of Integer's default of 0. No other class here sets
    ''' _Id in a constructor.
    ''' </summary>
    Public Sub New()
        _Id = -1
    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' Only the id of the parent work order is held, not the work order object.
    ''' </summary>
    Protected _ProductionWorkOrderId As Integer
    Protected _SaleOrderLine As ThinSaleOrderLine
    ''' <summary>
    ''' BoxesToProduce and BoxesProduced are independent Integers. Nothing here caps produced at the
    ''' target or computes the remainder.
    ''' </summary>
    Protected _BoxesToProduce As Integer
    Protected _BoxesProduced As Integer
    ''' <summary>
    ''' MinutesWorked and HoursWorked are stored separately with no conversion between them. A
    ''' caller setting one must update the other if both are read.
    ''' </summary>
    Protected _MinutesWorked As Decimal
    Protected _HoursWorked As Decimal
    ''' <summary>
    ''' Stored as free text, so any unit or number format is up to the caller.
    ''' </summary>
    Protected _Length As String
    ''' <summary>
    ''' The base rate, effective rate and payment amount are not derived from one another or from
    ''' BoxesProduced. Whatever computes pay must set all three.
    ''' </summary>
    Protected _BaseProductionPieceRate As Decimal
    Protected _PaymentAmount As Decimal
    Protected _ProductionPieceRate As Decimal
    Protected _Partialization As Integer
    Protected _BomId As Integer
    ''' <summary>
    ''' Unlike the Protected fields above, these two are Private, so subclasses reach them only
    ''' through ProgrammingId and BomLineId.
    ''' </summary>
    Private _programmingId As Integer
    Private _bomLineId As Integer


    Public Property ProductionWorkOrderId() As Integer
        Get
            Return _ProductionWorkOrderId
        End Get
        Set(ByVal value As Integer)
            _ProductionWorkOrderId = value
        End Set
    End Property

    Public Property SaleOrderLine() As ThinSaleOrderLine
        Get
            Return _SaleOrderLine
        End Get
        Set(ByVal value As ThinSaleOrderLine)
            _SaleOrderLine = value
        End Set
    End Property

    Public Property BoxesToProduce() As Integer
        Get
            Return _BoxesToProduce
        End Get
        Set(ByVal value As Integer)
            _BoxesToProduce = value
        End Set
    End Property

    Public Property BoxesProduced() As Integer
        Get
            Return _BoxesProduced
        End Get
        Set(ByVal value As Integer)
            _BoxesProduced = value
        End Set
    End Property

    Public Property MinutesWorked() As Decimal
        Get
            Return _MinutesWorked
        End Get
        Set(ByVal value As Decimal)
            _MinutesWorked = value
        End Set
    End Property

    Public Property HoursWorked() As Decimal
        Get
            Return _HoursWorked
        End Get
        Set(ByVal value As Decimal)
            _HoursWorked = value
        End Set
    End Property

    Public Property Length() As String
        Get
            Return _Length
        End Get
        Set(ByVal value As String)
            _Length = value
        End Set
    End Property

    Public Property BaseProductionPieceRate() As Decimal
        Get
            Return _BaseProductionPieceRate
        End Get
        Set(ByVal value As Decimal)
            _BaseProductionPieceRate = value
        End Set
    End Property

    Public Property PaymentAmount() As Decimal
        Get
            Return _PaymentAmount
        End Get
        Set(ByVal value As Decimal)
            _PaymentAmount = value
        End Set
    End Property

    Public Property ProductionPieceRate() As Decimal
        Get
            Return _ProductionPieceRate
        End Get
        Set(ByVal value As Decimal)
            _ProductionPieceRate = value
        End Set
    End Property

    Public Property Partialization() As Integer
        Get
            Return _Partialization
        End Get
        Set(ByVal value As Integer)
            _Partialization = value
        End Set
    End Property

    Public Property BomId() As Integer
        Get
            Return _BomId
        End Get
        Set(ByVal value As Integer)
            _BomId = value
        End Set
    End Property

    Public Property ProgrammingId() As Integer
        Get
            Return _programmingId
        End Get
        Set(ByVal value As Integer)
            _programmingId = value
        End Set
    End Property

    Public Property BomLineId() As Integer
        Get
            Return _bomLineId
        End Get
        Set(ByVal value As Integer)
            _bomLineId = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Extends ThinSaleOrderLine with child collections and satisfies IOrderLine through
''' OrderLineAdjustments.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class SaleOrderLine
    Inherits ThinSaleOrderLine
    Implements IOrderLine


#Region " Properties "

    ''' <summary>
    ''' Auto-implemented, so it has no backing field for subclasses to touch.
    ''' </summary>
    Public Property ArraivalLineId As Integer

    ''' <summary>
    ''' A plain flag. Nothing in this class acts on it.
    ''' </summary>
    Protected _SaveInitialBoxesProjected As Boolean
    Public Property SaveInitialBoxesProjected() As Boolean
        Get
            Return _SaveInitialBoxesProjected
        End Get
        Set(ByVal value As Boolean)
            _SaveInitialBoxesProjected = value
        End Set
    End Property

    ''' <summary>
    ''' The field initialiser creates an empty list, so a new instance reads as empty instead of
    ''' Nothing. The setter replaces the whole list reference, so a caller can still put Nothing
    ''' back.
    ''' </summary>
    Protected _SaleOrderLineStores As New List(Of ThinSaleOrderLineStore)
    Public Property SaleOrderLineStores() As List(Of ThinSaleOrderLineStore)
        Get
            Return _SaleOrderLineStores
        End Get
        Set(ByVal value As List(Of ThinSaleOrderLineStore))
            _SaleOrderLineStores = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list. The sub-lines are not linked back to this line automatically, and
    ''' their own OrderLineId must be set separately.
    ''' </summary>
    Protected _SubLines As New List(Of SaleOrderSubLine)
    Public Property SubLines() As List(Of SaleOrderSubLine)
        Get
            Return _SubLines
        End Get
        Set(ByVal value As List(Of SaleOrderSubLine))
            _SubLines = value
        End Set
    End Property

    Protected _OrderLineAdjustments As New List(Of OrderLineAdjustment)
    ''' <summary>
    ''' This property fulfils the IOrderLine contract, so code written against the interface reads
    ''' and replaces this same list.
    ''' </summary>
    Public Property OrderLineAdjustments As List(Of OrderLineAdjustment) Implements IOrderLine.OrderLineAdjustments
        Get
            Return _OrderLineAdjustments
        End Get
        Set(value As List(Of OrderLineAdjustment))
            _OrderLineAdjustments = value
        End Set
    End Property

    ''' <summary>
    ''' An auto-property with an initialiser, so it also starts as an empty list without a named
    ''' Protected field.
    ''' </summary>
    Public Property OrderLineVendors As New List(Of SaleOrderLineVendor)

#End Region

End Class

''' <summary>
''' A flat record of shipping, billing and label details for part of an order line, with every value
''' set by the caller.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class SaleOrderSubLine
    Inherits BusinessEntity


#Region " Properties "

    ''' <summary>
    ''' OrderId and OrderLineId are stored as plain ids. The class holds no reference to a parent
    ''' SaleOrderLine.
    ''' </summary>
    Protected _OrderId As Integer

    Public Property OrderId() As Integer
        Get
            Return _OrderId
        End Get
        Set(ByVal value As Integer)
            _OrderId = value
        End Set
    End Property

    Protected _OrderLineId As Integer
    Public Property OrderLineId() As Integer
        Get
            Return _OrderLineId
        End Get
        Set(ByVal value As Integer)
            _OrderLineId = value
        End Set
    End Property

    Protected _PONumber As String
    Public Property PONumber() As String
        Get
            Return _PONumber
        End Get
        Set(ByVal value As String)
            _PONumber = value
        End Set
    End Property

    Protected _ShipToName As String
    Public Property ShipToName() As String
        Get
            Return _ShipToName
        End Get
        Set(ByVal value As String)
            _ShipToName = value
        End Set
    End Property

    ''' <summary>
    ''' Integer boxes, with BoxesCancelled kept in a separate field. Nothing here subtracts one from
    ''' the other.
    ''' </summary>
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
    ''' A count of printed labels, not checked against Boxes.
    ''' </summary>
    Protected _LabelsPrinted As Integer
    Public Property LabelsPrinted() As Integer
        Get
            Return _LabelsPrinted
        End Get
        Set(ByVal value As Integer)
            _LabelsPrinted = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so Nothing marks a sub-line that has no external sequence number.
    ''' </summary>
    Protected _ExternalSequenceNumber As Integer?
    Public Property ExternalSequenceNumber() As Integer?
        Get
            Return _ExternalSequenceNumber
        End Get
        Set(ByVal value As Integer?)
            _ExternalSequenceNumber = value
        End Set
    End Property

    Protected _BoxesCancelled As Integer
    Public Property BoxesCancelled() As Integer
        Get
            Return _BoxesCancelled
        End Get
        Set(ByVal value As Integer)
            _BoxesCancelled = value
        End Set
    End Property

    ''' <summary>
    ''' ShipMethod and ShipMethodCode are independent strings, and neither is checked against the
    ''' other.
    ''' </summary>
    Protected _ShipMethod As String
    Public Property ShipMethod() As String
        Get
            Return _ShipMethod
        End Get
        Set(ByVal value As String)
            _ShipMethod = value
        End Set
    End Property

    Protected _ShipMethodCode As String
    Public Property ShipMethodCode() As String
        Get
            Return _ShipMethodCode
        End Get
        Set(ByVal value As String)
            _ShipMethodCode = value
        End Set
    End Property

    ''' <summary>
    ''' The three address lines, city, state, zip and country are separate unvalidated strings, and
    ''' any of them may be Nothing.
    ''' </summary>
    Protected _ShipToLine As String
    Public Property ShipToLine() As String
        Get
            Return _ShipToLine
        End Get
        Set(ByVal value As String)
            _ShipToLine = value
        End Set
    End Property

    Protected _ShipToLine2 As String
    Public Property ShipToLine2() As String
        Get
            Return _ShipToLine2
        End Get
        Set(ByVal value As String)
            _ShipToLine2 = value
        End Set
    End Property

    Protected _ShipToLine3 As String
    Public Property ShipToLine3() As String
        Get
            Return _ShipToLine3
        End Get
        Set(ByVal value As String)
            _ShipToLine3 = value
        End Set
    End Property

    Protected _ShipToCity As String
    Public Property ShipToCity() As String
        Get
            Return _ShipToCity
        End Get
        Set(ByVal value As String)
            _ShipToCity = value
        End Set
    End Property

    Protected _ShipToState As String
    Public Property ShipToState() As String
        Get
            Return _ShipToState
        End Get
        Set(ByVal value As String)
            _ShipToState = value
        End Set
    End Property

    Protected _ShipToZip As String
    Public Property ShipToZip() As String
        Get
            Return _ShipToZip
        End Get
        Set(ByVal value As String)
            _ShipToZip = value
        End Set
    End Property

    Protected _ShipToCountry As String
    Public Property ShipToCountry() As String
        Get
            Return _ShipToCountry
        End Get
        Set(ByVal value As String)
            _ShipToCountry = value
        End Set
    End Property

    Protected _ShipToPhone As String
    Public Property ShipToPhone() As String
        Get
            Return _ShipToPhone
        End Get
        Set(ByVal value As String)
            _ShipToPhone = value
        End Set
    End Property

    Protected _ShipToAttention As String
    Public Property ShipToAttention() As String
        Get
            Return _ShipToAttention
        End Get
        Set(ByVal value As String)
            _ShipToAttention = value
        End Set
    End Property

    Protected _Title As String
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    ''' <summary>
    ''' GiftOrder and GiftMessage are not tied together, so a message can be present while the flag
    ''' is False.
    ''' </summary>
    Protected _GiftOrder As Boolean
    Public Property GiftOrder() As Boolean
        Get
            Return _GiftOrder
        End Get
        Set(ByVal value As Boolean)
            _GiftOrder = value
        End Set
    End Property

    Protected _GiftMessage As String
    Public Property GiftMessage() As String
        Get
            Return _GiftMessage
        End Get
        Set(ByVal value As String)
            _GiftMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Cost and CustomerUnitPrice are separate Decimals. Neither is computed from the other or from
    ''' Boxes.
    ''' </summary>
    Protected _Cost As Decimal
    Public Property Cost() As Decimal
        Get
            Return _Cost
        End Get
        Set(ByVal value As Decimal)
            _Cost = value
        End Set
    End Property

    Protected _CustomerOrderNumber As String
    Public Property CustomerOrderNumber() As String
        Get
            Return _CustomerOrderNumber
        End Get
        Set(ByVal value As String)
            _CustomerOrderNumber = value
        End Set
    End Property

    Protected _Warehouse As String
    Public Property Warehouse() As String
        Get
            Return _Warehouse
        End Get
        Set(ByVal value As String)
            _Warehouse = value
        End Set
    End Property

    ''' <summary>
    ''' The billing fields mirror the ship-to group but use their own naming, including both a
    ''' country code and a country name.
    ''' </summary>
    Protected _BillTo As String
    Public Property BillTo() As String
        Get
            Return _BillTo
        End Get
        Set(ByVal value As String)
            _BillTo = value
        End Set
    End Property

    Protected _BillToLocation As String
    Public Property BillToLocation() As String
        Get
            Return _BillToLocation
        End Get
        Set(ByVal value As String)
            _BillToLocation = value
        End Set
    End Property

    Protected _BillToAddressLine3 As String
    Public Property BillToAddressLine3() As String
        Get
            Return _BillToAddressLine3
        End Get
        Set(ByVal value As String)
            _BillToAddressLine3 = value
        End Set
    End Property

    Protected _BillToAddressLine1 As String
    Public Property BillToAddressLine1() As String
        Get
            Return _BillToAddressLine1
        End Get
        Set(ByVal value As String)
            _BillToAddressLine1 = value
        End Set
    End Property

    Protected _BillToAddressLine2 As String
    Public Property BillToAddressLine2() As String
        Get
            Return _BillToAddressLine2
        End Get
        Set(ByVal value As String)
            _BillToAddressLine2 = value
        End Set
    End Property

    Protected _BillToCityName As String
    Public Property BillToCityName() As String
        Get
            Return _BillToCityName
        End Get
        Set(ByVal value As String)
            _BillToCityName = value
        End Set
    End Property

    Protected _BillToZip As String
    Public Property BillToZip() As String
        Get
            Return _BillToZip
        End Get
        Set(ByVal value As String)
            _BillToZip = value
        End Set
    End Property

    Protected _BillToCountryCode As String
    Public Property BillToCountryCode() As String
        Get
            Return _BillToCountryCode
        End Get
        Set(ByVal value As String)
            _BillToCountryCode = value
        End Set
    End Property

    Protected _BillToCountryName As String
    Public Property BillToCountryName() As String
        Get
            Return _BillToCountryName
        End Get
        Set(ByVal value As String)
            _BillToCountryName = value
        End Set
    End Property


    Protected _BillToState As String
    Public Property BillToState() As String
        Get
            Return _BillToState
        End Get
        Set(ByVal value As String)
            _BillToState = value
        End Set
    End Property

    Protected _AuthorName As String
    Public Property AuthorName() As String
        Get
            Return _AuthorName
        End Get
        Set(ByVal value As String)
            _AuthorName = value
        End Set
    End Property

    Protected _BindingCode As String
    Public Property BindingCode() As String
        Get
            Return _BindingCode
        End Get
        Set(ByVal value As String)
            _BindingCode = value
        End Set
    End Property

    Protected _SellerOfRecord As String
    Public Property SellerOfRecord() As String
        Get
            Return _SellerOfRecord
        End Get
        Set(ByVal value As String)
            _SellerOfRecord = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0 until set.
    ''' </summary>
    Protected _CustomerUnitPrice As Decimal
    Public Property CustomerUnitPrice() As Decimal
        Get
            Return _CustomerUnitPrice
        End Get
        Set(ByVal value As Decimal)
            _CustomerUnitPrice = value
        End Set
    End Property

    Protected _POTypeCode As String
    Public Property POTypeCode() As String
        Get
            Return _POTypeCode
        End Get
        Set(ByVal value As String)
            _POTypeCode = value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Ties a customer group and a recipe identifier to an optional colour and a date range.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class CustomerGroupSpecialOrderProductAvailability
    Inherits BusinessEntity

#Region "Menu Availability section"

    ''' <summary>
    ''' Created with New, so a fresh instance already holds an empty customer group rather than
    ''' Nothing.
    ''' </summary>
    Protected _CustomerGroup As New ThinCustomerGroup
    Public Property CustomerGroup As ThinCustomerGroup
        Get
            Return _CustomerGroup
        End Get
        Set(value As ThinCustomerGroup)
            _CustomerGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Also created up front, so callers can set members on it without checking for Nothing first.
    ''' </summary>
    Protected _CustomerRecipeIdentifier As New CustomerRecipeIdentifier
    Public Property CustomerRecipeIdentifier As CustomerRecipeIdentifier
        Get
            Return _CustomerRecipeIdentifier
        End Get
        Set(value As CustomerRecipeIdentifier)
            _CustomerRecipeIdentifier = value
        End Set
    End Property

    ''' <summary>
    ''' Explicitly starts as Nothing, unlike the two fields above, so callers must check it before
    ''' use.
    ''' </summary>
    Protected _FlowerColor As JalriNo.Flowers.BusinessEntities.ThinFlowerColor = Nothing
    Public Property FlowerColor As JalriNo.Flowers.BusinessEntities.ThinFlowerColor
        Get
            Return _FlowerColor
        End Get
        Set(value As JalriNo.Flowers.BusinessEntities.ThinFlowerColor)
            _FlowerColor = value
        End Set
    End Property

    ''' <summary>
    ''' DateFrom and DateTo default to Date's minimum value, and nothing enforces that DateFrom is
    ''' on or before DateTo.
    ''' </summary>
    Protected _DateFrom As Date
    Public Property DateFrom As Date
        Get
            Return _DateFrom
        End Get
        Set(value As Date)
            _DateFrom = value
        End Set
    End Property

    Protected _DateTo As Date
    Public Property DateTo As Date
        Get
            Return _DateTo
        End Get
        Set(value As Date)
            _DateTo = value
        End Set
    End Property

#End Region


End Class


''' <summary>
''' One product line of a special order, linked to its order by SpecialOrderId.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class SpecialOrderLine
    Inherits BusinessEntity

#Region " Properties "

    Protected _SpecialOrderId As Integer
    Public Property SpecialOrderId() As Integer
        Get
            Return _SpecialOrderId
        End Get
        Set(ByVal value As Integer)
            _SpecialOrderId = value
        End Set
    End Property

    Protected _UPC As String
    Public Property UPC() As String
        Get
            Return _UPC
        End Get
        Set(ByVal value As String)
            _UPC = value
        End Set
    End Property

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Protected _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a ThinFlowerColor object, not a numeric key. It stays Nothing until assigned.
    ''' </summary>
    Protected _ColorId As JalriNo.Flowers.BusinessEntities.ThinFlowerColor
    Public Property ColorId() As JalriNo.Flowers.BusinessEntities.ThinFlowerColor
        Get
            Return _ColorId
        End Get
        Set(ByVal value As JalriNo.Flowers.BusinessEntities.ThinFlowerColor)
            _ColorId = value
        End Set
    End Property

    ''' <summary>
    ''' Units and Pack are Integers and are not multiplied or checked against each other here.
    ''' </summary>
    Protected _Units As Integer
    Public Property Units() As Integer
        Get
            Return _Units
        End Get
        Set(ByVal value As Integer)
            _Units = value
        End Set
    End Property

    ''' <summary>
    ''' FinalPrice and UnitPrice are stored independently. No total is computed from UnitPrice and
    ''' Units.
    ''' </summary>
    Protected _FinalPrice As Decimal
    Public Property FinalPrice() As Decimal
        Get
            Return _FinalPrice
        End Get
        Set(ByVal value As Decimal)
            _FinalPrice = value
        End Set
    End Property

    Protected _UnitPrice As Decimal
    Public Property UnitPrice() As Decimal
        Get
            Return _UnitPrice
        End Get
        Set(ByVal value As Decimal)
            _UnitPrice = value
        End Set
    End Property

    Protected _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    Protected _Pack As Integer
    Public Property Pack() As Integer
        Get
            Return _Pack
        End Get
        Set(ByVal value As Integer)
            _Pack = value
        End Set
    End Property
#End Region
End Class

''' <summary>
''' Adds a line list to ThinStoreOrder. The list starts empty rather than as Nothing.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class StoreOrder
    Inherits ThinStoreOrder


    ''' <summary>
    ''' Typed as ThinSaleOrderLine, so it can also hold SaleOrderLine instances, which derive from
    ''' that type.
    ''' </summary>
    Protected _Lines As New List(Of ThinSaleOrderLine)

    Public Property Lines() As List(Of ThinSaleOrderLine)
        Get
            Return _Lines
        End Get
        Set(ByVal value As List(Of ThinSaleOrderLine))
            _Lines = value
        End Set
    End Property
End Class

''' <summary>
''' Header for a special order. It holds contact details, approval state, label-print tracking and
''' reopen details next to its lines.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class SpecialOrder
    Inherits BusinessEntity

#Region " Properties "
    ''' <summary>
    ''' An order number kept apart from the inherited identifier, with no generation logic here.
    ''' </summary>
    Protected _SpecialOrderNumber As Integer
    Public Property SpecialOrderNumber() As Integer
        Get
            Return _SpecialOrderNumber
        End Get
        Set(ByVal value As Integer)
            _SpecialOrderNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Non-nullable, so an unset delivery date reads as Date's minimum value.
    ''' </summary>
    Protected _DeliveryDate As Date
    Public Property DeliveryDate() As Date
        Get
            Return _DeliveryDate
        End Get
        Set(ByVal value As Date)
            _DeliveryDate = value
        End Set
    End Property

    ''' <summary>
    ''' A ThinCustomer reference that starts as Nothing.
    ''' </summary>
    Protected _ShipTo As ThinCustomer
    Public Property ShipTo() As ThinCustomer
        Get
            Return _ShipTo
        End Get
        Set(ByVal value As ThinCustomer)
            _ShipTo = value
        End Set
    End Property

    Protected _ContactName As String
    Public Property ContactName() As String
        Get
            Return _ContactName
        End Get
        Set(ByVal value As String)
            _ContactName = value
        End Set
    End Property

    Protected _ContactPhone As String
    Public Property ContactPhone() As String
        Get
            Return _ContactPhone
        End Get
        Set(ByVal value As String)
            _ContactPhone = value
        End Set
    End Property

    Protected _ContactMobile As String
    Public Property ContactMobile() As String
        Get
            Return _ContactMobile
        End Get
        Set(ByVal value As String)
            _ContactMobile = value
        End Set
    End Property

    Protected _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Protected _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list. The lines' SpecialOrderId values are not synchronised with this
    ''' order automatically.
    ''' </summary>
    Protected _Lines As New List(Of SpecialOrderLine)

    Public Property Lines() As List(Of SpecialOrderLine)
        Get
            Return _Lines
        End Get
        Set(ByVal value As List(Of SpecialOrderLine))
            _Lines = value
        End Set
    End Property

    ''' <summary>
    ''' Initialised to 1 January 1900, whereas the other non-nullable Date fields here start at
    ''' Date's minimum value. Code comparing Approved must expect that date on a fresh order.
    ''' </summary>
    Protected _Approved As New Date(1900, 1, 1)
    Public Property Approved() As Date
        Get
            Return _Approved
        End Get
        Set(ByVal value As Date)
            _Approved = value
        End Set
    End Property

    ''' <summary>
    ''' Free text, unrelated by code to Approved, so either can be set without the other.
    ''' </summary>
    Protected _ApprovedBy As String
    Public Property ApprovedBy() As String
        Get
            Return _ApprovedBy
        End Get
        Set(ByVal value As String)
            _ApprovedBy = value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag. Voiding does not clear approval, lines or label data here.
    ''' </summary>
    Protected _IsVoid As Boolean
    Public Property IsVoid() As Boolean
        Get
            Return _IsVoid
        End Get
        Set(ByVal value As Boolean)
            _IsVoid = value
        End Set
    End Property

    Protected _ConfirmationNumber As String
    Public Property ConfirmationNumber() As String
        Get
            Return _ConfirmationNumber
        End Get
        Set(ByVal value As String)
            _ConfirmationNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable here, so a count that was never recorded is Nothing, unlike the Integer
    ''' LabelsPrinted on SaleOrderSubLine.
    ''' </summary>
    Protected _LabelsPrinted As Integer?
    Public Property LabelsPrinted() As Integer?
        Get
            Return _LabelsPrinted
        End Get
        Set(ByVal value As Integer?)
            _LabelsPrinted = value
        End Set
    End Property

    ''' <summary>
    ''' DateLabelsPrinted is nullable while LastDateLabelsPrinted is not. An unset
    ''' LastDateLabelsPrinted reads as Date's minimum value rather than Nothing.
    ''' </summary>
    Protected _DateLabelsPrinted As Date?
    Public Property DateLabelsPrinted() As Date?
        Get
            Return _DateLabelsPrinted
        End Get
        Set(ByVal value As Date?)
            _DateLabelsPrinted = value
        End Set
    End Property

    Protected _LastDateLabelsPrinted As Date
    Public Property LastDateLabelsPrinted() As Date
        Get
            Return _LastDateLabelsPrinted
        End Get
        Set(ByVal value As Date)
            _LastDateLabelsPrinted = value
        End Set
    End Property

    ''' <summary>
    ''' ReOpenBy and ReOpenDate are set separately, and a nullable ReOpenDate of Nothing marks an
    ''' order with no reopen date recorded.
    ''' </summary>
    Protected _ReOpenBy As String
    Public Property ReOpenBy() As String
        Get
            Return _ReOpenBy
        End Get
        Set(ByVal value As String)
            _ReOpenBy = value
        End Set
    End Property

    Protected _ReOpenDate As Date?
    Public Property ReOpenDate() As Date?
        Get
            Return _ReOpenDate
        End Get
        Set(ByVal value As Date?)
            _ReOpenDate = value
        End Set
    End Property

#End Region

End Class


''' <summary>
''' A catalogue item inside a customer group product category. Its price is kept as text and exposed
''' as a Single.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ThinCustomerGroupProductCategoryItem
    Inherits BusinessEntity

    ''' <summary>
    ''' Created with New, so the parent category is never Nothing on a fresh instance.
    ''' </summary>
    Protected _CustomerGroupProductCategory As New ThinCustomerGroupProductCategory
    Public Property CustomerGroupProductCategory() As ThinCustomerGroupProductCategory
        Get
            Return _CustomerGroupProductCategory
        End Get
        Set(ByVal value As ThinCustomerGroupProductCategory)
            _CustomerGroupProductCategory = value
        End Set
    End Property

    ''' <summary>
    ''' BuyerItemCode and Code are separate strings, and neither is validated here.
    ''' </summary>
    Protected _BuyerItemCode As String
    Public Property BuyerItemCode() As String
        Get
            Return _BuyerItemCode
        End Get
        Set(ByVal value As String)
            _BuyerItemCode = value
        End Set
    End Property

    Protected _Code As String
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the price as invariant-culture text, starting from 0, which becomes "0", so the
    ''' getter returns 0 before any set. Subclasses writing this Protected field directly must keep
    ''' it as invariant numeric text, or Single.Parse in the getter throws.
    ''' </summary>
    Protected _Price As String = 0
    ''' <summary>
    ''' Converts on every access. The setter formats with "R", and the getter parses with the same
    ''' invariant culture. For example, setting 1.1 stores "1.1", and reading parses it back to the
    ''' same Single. The decimal separator does not depend on the thread culture.
    ''' </summary>
    Public Property Price() As Single
        Get
            Return Single.Parse(_Price, System.Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Single)
            ' The "R" round-trip format keeps enough digits for Single.Parse to return exactly the
            ' value that was set.
            _Price = value.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

End Class


''' <summary>
''' Links a UPC and name to a catalogue item, and keeps its own price.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ThinCustomerGroupUPCProduct
    Inherits BusinessEntity

    ''' <summary>
    ''' Created with New, so the linked catalogue item starts as an empty instance rather than
    ''' Nothing.
    ''' </summary>
    Protected _CustomerGroupProductCategoryItem As New ThinCustomerGroupProductCategoryItem
    Public Property CustomerGroupProductCategoryItem() As ThinCustomerGroupProductCategoryItem
        Get
            Return _CustomerGroupProductCategoryItem
        End Get
        Set(ByVal value As ThinCustomerGroupProductCategoryItem)
            _CustomerGroupProductCategoryItem = value
        End Set
    End Property

    Protected _UPC As String
    Public Property UPC() As String
        Get
            Return _UPC
        End Get
        Set(ByVal value As String)
            _UPC = value
        End Set
    End Property

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Stored directly as a Single, unlike the text-backed Price on
    ''' ThinCustomerGroupProductCategoryItem. It is not copied from or compared with that item's
    ''' price.
    ''' </summary>
    Protected _Price As Single = 0
    Public Property Price() As Single
        Get
            Return _Price
        End Get
        Set(ByVal value As Single)
            _Price = value
        End Set
    End Property
End Class


''' <summary>
''' Declares no members of its own and carries only the Serializable and ScriptService attributes.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ThinCustomerVendorAccount

End Class
