Imports GalviNor.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' The production planning attributes at orderLine level
''' </summary>
<DatabaseTable(Schema:="dbo", Name:="tblOrderLinesProductionPlanning", PrimaryKey:="OrderLineProductionPlanningId", PrimaryKeyAuto:=False)>
<ScriptService()>
Public Class OrderLineProductionPlanning
    Inherits BusinessEntity

    Protected _OrderLineProductionPlanningId As Integer

    ''' <summary>
    ''' Leaves every field at its type default until properties are set: OrderLineId and Priority
    ''' are 0, Units and Boxes are 0D, and ProductionDate is Date.MinValue (#1/1/0001#).
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Sets every mapped column through its property. Units and Boxes are Decimal, so a plan
    ''' can hold part of a box, such as 2.5.
    ''' </summary>
    Sub New(ByVal id As Integer, ByVal orderLineId As Integer, ByVal productionDate As Date, priority As Integer, units As Decimal, boxes As Decimal)
        ' Id is not declared in this class, so this assigns the member inherited from
        ' BusinessEntity; the caller supplies the key value directly.
        Me.Id = id
        Me.OrderLineId = orderLineId
        Me.ProductionDate = productionDate
        ' Priority is stored exactly as passed; no setter here checks ranges, so zero and negative
        ' values are accepted like any other.
        Me.Priority = priority
        ' Units and Boxes are kept independently, so nothing derives one from the other; passing
        ' units 100 and boxes 2.5 stores exactly 100 and 2.5.
        Me.Units = units
        Me.Boxes = boxes
    End Sub

    ''' <summary>
    ''' The planning row points at its order line only through this integer; the class itself does
    ''' not check that the line exists.
    ''' </summary>
    Protected _OrderLineId As Integer
    <DatabaseColumn(ColumnName:="OrderLineId", AllowNullValue:=False)>
    Public Property OrderLineId() As Integer
        Get
            Return _OrderLineId
        End Get
        Set(ByVal value As Integer)
            _OrderLineId = value
        End Set
    End Property

    ''' <summary>
    ''' Date carries a time of day as well as the day, so two plans on the same day compare unequal
    ''' if their times differ.
    ''' </summary>
    Protected _ProductionDate As Date
    <DatabaseColumn(ColumnName:="ProductionDate", AllowNullValue:=False)>
    Public Property ProductionDate() As Date
        Get
            Return _ProductionDate
        End Get
        Set(ByVal value As Date)
            _ProductionDate = value
        End Set
    End Property

    Protected _Priority As Integer
    <DatabaseColumn(ColumnName:="Priority", AllowNullValue:=False)>
    Public Property Priority() As Integer
        Get
            Return _Priority
        End Get
        Set(ByVal value As Integer)
            _Priority = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal keeps fractional unit counts exactly, without the rounding a floating-point type
    ''' would add.
    ''' </summary>
    Protected _Units As Decimal
    <DatabaseColumn(ColumnName:="Units", AllowNullValue:=False)>
    Public Property Units() As Decimal
        Get
            Return _Units
        End Get
        Set(ByVal value As Decimal)
            _Units = value
        End Set
    End Property

    Protected _Boxes As Decimal
    ''' <summary>
    ''' Boxes is Decimal here, while the other shown box counts are Integer. Converting between
    ''' them truncates the fraction.
    ''' </summary>
    <DatabaseColumn(ColumnName:="Boxes", AllowNullValue:=False)>
    Public Property Boxes() As Decimal
        Get
            Return _Boxes
        End Get
        Set(ByVal value As Decimal)
            _Boxes = value
        End Set
    End Property

End Class

''' <summary>
''' The production planning attributes of flowers at orderline level
''' </summary>
<DatabaseTable(Schema:="dbo", Name:="tblOrderLinesProductionPlanningFlowers", PrimaryKey:="OrderLineProductionPlanningFlowerId")>
<ScriptService()>
Public Class OrderLineProductionPlanningFlowers
    Inherits BusinessEntity

    ''' <summary>
    ''' Unlike the planning class, this entity has no constructor taking values, so callers fill
    ''' each column through its property after creating it.
    ''' </summary>
    Public Sub New()
    End Sub

    Protected _OrderLineProductId As Integer
    <DatabaseColumn(ColumnName:="OrderLineProductId", AllowNullValue:=False)>
    Public Property OrderLineProductId() As Integer
        Get
            Return _OrderLineProductId
        End Get
        Set(ByVal value As Integer)
            _OrderLineProductId = value
        End Set
    End Property

    ''' <summary>
    ''' The flag is stored per row, and nothing in this class stops several rows for the same
    ''' OrderLineProductId from being marked primary.
    ''' </summary>
    Protected _IsPrimary As Boolean
    <DatabaseColumn(ColumnName:="IsPrimary", AllowNullValue:=False)>
    Public Property IsPrimary() As Boolean
        Get
            Return _IsPrimary
        End Get
        Set(ByVal value As Boolean)
            _IsPrimary = value
        End Set
    End Property

    Protected _Code As String
    ''' <summary>
    ''' The column accepts null, so Code may be Nothing after a load.
    ''' </summary>
    <DatabaseColumn(ColumnName:="Code", AllowNullValue:=True)>
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    ''' <summary>
    ''' Being Integer?, the value can be Nothing; reading .Value while HasValue is False throws
    ''' InvalidOperationException, so callers should test HasValue first.
    ''' </summary>
    Protected _FlowerTypeId As Integer?
    <DatabaseColumn(ColumnName:="FlowerTypeId", AllowNullValue:=False)>
    Public Property FlowerTypeId() As Integer?
        Get
            Return _FlowerTypeId
        End Get
        Set(ByVal value As Integer?)
            _FlowerTypeId = value
        End Set
    End Property

    ''' <summary>
    ''' A grade of Nothing is a distinct state from grade 0; HasValue tells the two apart.
    ''' </summary>
    Protected _FlowerGradeId As Integer?
    <DatabaseColumn(ColumnName:="FlowerGradeId", AllowNullValue:=True)>
    Public Property FlowerGradeId() As Integer?
        Get
            Return _FlowerGradeId
        End Get
        Set(ByVal value As Integer?)
            _FlowerGradeId = value
        End Set
    End Property

    ''' <summary>
    ''' As a plain Integer, an unset color reads as 0, which cannot be told apart from a stored id
    ''' of 0.
    ''' </summary>
    Protected _FlowerColorId As Integer
    <DatabaseColumn(ColumnName:="FlowerColorId", AllowNullValue:=False)>
    Public Property FlowerColorId() As Integer
        Get
            Return _FlowerColorId
        End Get
        Set(ByVal value As Integer)
            _FlowerColorId = value
        End Set
    End Property

    Protected _FlowerVarietyId As Integer
    <DatabaseColumn(ColumnName:="FlowerVarietyId", AllowNullValue:=True)>
    Public Property FlowerVarietyId() As Integer
        Get
            Return _FlowerVarietyId
        End Get
        Set(ByVal value As Integer)
            _FlowerVarietyId = value
        End Set
    End Property

    ''' <summary>
    ''' Stems is a whole-number count with no setter check, so 0 or negative values pass through
    ''' unchanged.
    ''' </summary>
    Protected _Stems As Integer
    <DatabaseColumn(ColumnName:="Stems", AllowNullValue:=False)>
    Public Property Stems() As Integer
        Get
            Return _Stems
        End Get
        Set(ByVal value As Integer)
            _Stems = value
        End Set
    End Property

End Class
