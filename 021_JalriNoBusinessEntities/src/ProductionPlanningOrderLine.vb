' Holds a production planning order line and its flower and hardgood component rows, mapped to
' database tables through DatabaseTable and DatabaseColumn attributes. ProductionPlanningOrderLine
' owns two lists, one of ProductionPlanningOrderLineFlower and one of
' ProductionPlanningOrderLinesHardgood, and its constructor creates both empty. Each flower row
' points back to its line through ProductionPlanningOrderLineId. ProductionPlanningOrderLineBox
' pairs an order line id with a quantity. Apart from that constructor, every member only stores
' and returns a value.
Imports GalviNor.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities

<Serializable>
<ScriptService>
<DatabaseTable(Schema:="dbo", Name:="tblProductionPlanningOrderLines", PrimaryKey:="ProductionPlanningOrderLineId", PrimaryKeyAuto:=true)>
Public Class ProductionPlanningOrderLine : Inherits ThinProductionPlanningOrderLine
    ''' <summary>
    ''' The backing fields are Protected, so a subclass can swap either list without going through
    ''' the property setters.
    ''' </summary>
    Protected _ProductionPlanningOrderLinesFlower As List(Of ProductionPlanningOrderLineFlower)
    Protected _ProductionPlanningOrderLinesHardgood As List(Of ProductionPlanningOrderLinesHardgood)

    ''' <summary>
    ''' Both lists start empty rather than Nothing, so code can Add components to a new line at
    ''' once. Assigning Nothing through either setter removes that guarantee.
    ''' </summary>
    Public Sub New()
        ProductionPlanningOrderLinesFlower = New List(Of ProductionPlanningOrderLineFlower)
        Me.ProductionPlanningOrderLinesHardgood = New List(Of ProductionPlanningOrderLinesHardgood)
    End Sub

    Public Property ProductionPlanningOrderLinesFlower As List(Of ProductionPlanningOrderLineFlower)
        Get
            Return _ProductionPlanningOrderLinesFlower
        End Get
        Set(value As List(Of ProductionPlanningOrderLineFlower))
            _ProductionPlanningOrderLinesFlower = value
        End Set
    End Property

    Public Property ProductionPlanningOrderLinesHardgood As List(Of ProductionPlanningOrderLinesHardgood)
        Get
            Return _ProductionPlanningOrderLinesHardgood
        End Get
        Set(value As List(Of ProductionPlanningOrderLinesHardgood))
            _ProductionPlanningOrderLinesHardgood = value
        End Set
    End Property

    ''' <summary>
    ''' The properties from here down carry no DatabaseColumn attribute, unlike those of the flower
    ''' rows below.
    ''' </summary>
    public Property Customer As String
    public Property PONumber As String
    Public Property Item As Integer
    Public Property Bunches As Decimal
    public Property Stems As Decimal
    Public Property RealFlowersCost As Decimal
    Public Property ExpectedFlowersCost As Decimal
    Public Property FlowersBoxFinalCost As Decimal
    ''' <summary>
    ''' Typed Double, not Decimal like the cost properties above, so combining it with them in
    ''' arithmetic converts between the two types.
    ''' </summary>
    Public Property Hardgoods As Double

    Public Property ProductName As String
End Class

''' <summary>
''' Has no DatabaseTable mapping. It exposes OrderLineId and Quantity as public fields rather than
''' properties, and both start at 0.
''' </summary>
<Serializable>
<ScriptService>
Public Class ProductionPlanningOrderLineBox : Inherits BusinessEntity

    Public OrderLineId As Integer
    Public Quantity As Integer

End Class

''' <summary>
''' Maps rows to dbo.TblProductionPlanningOrderLinesFlowers, keyed on
''' OrderLineProductionPlanningFlowerId. Unlike the order line table, PrimaryKeyAuto is not set
''' here.
''' </summary>
<Serializable>
<DatabaseTable(Schema:="dbo", Name:="TblProductionPlanningOrderLinesFlowers", PrimaryKey:="OrderLineProductionPlanningFlowerId")>
<ScriptService>
Public Class ProductionPlanningOrderLineFlower : Inherits BusinessEntity
    Protected _ProductionPlanningOrderLineId As Integer
    Protected _IsPrimary As Boolean
    Protected _Code As String
    Protected _FlowerTypeId As Integer?
    Protected _FlowerGradeId As Integer?
    Protected _FlowerColorId As Integer
    Protected _FlowerVarietyId As Integer?
    Protected _Stems As Integer

    ''' <summary>
    ''' Leaves every backing field at its type default: 0 for Stems and FlowerColorId, Nothing for
    ''' the nullable ids and Code, and False for IsPrimary.
    ''' </summary>
    Public Sub New()

    End Sub

    
    <DatabaseColumn(ColumnName:="Stems", AllowNullValue:=False)>
	Public Property Stems As Integer
        Get
            Return _Stems 
        End Get
        Set(value As Integer)
            _Stems = value
        End Set
    End Property
    
    ''' <summary>
    ''' A nullable Integer whose column is declared to accept null, as is FlowerGradeId below, so a
    ''' flower row can leave the variety unset.
    ''' </summary>
    <DatabaseColumn(ColumnName:="FlowerVarietyId", AllowNullValue:=True)>
	Public Property FlowerVarietyId As Integer?
        Get
            Return _FlowerVarietyId 
        End Get
        Set(value As Integer?)
            _FlowerVarietyId = value
        End Set
    End Property
    
    <DatabaseColumn(ColumnName:="FlowerColorId", AllowNullValue:=False)>
	Public Property FlowerColorId As Integer
        Get
            Return _FlowerColorId 
        End Get
        Set(value As Integer)
            _FlowerColorId = value
        End Set
    End Property
    
    <DatabaseColumn(ColumnName:="FlowerGradeId", AllowNullValue:=True)>
	Public Property FlowerGradeId As Integer?
        Get
            Return _FlowerGradeId 
        End Get
        Set(value As Integer?)
            _FlowerGradeId = value
        End Set
    End Property
    
    <DatabaseColumn(ColumnName:="FlowerTypeId", AllowNullValue:=False)>
	Public Property FlowerTypeId As Integer?
        Get
            Return _FlowerTypeId 
        End Get
        Set(value As Integer?)
            _FlowerTypeId = value
        End Set
    End Property
    
    <DatabaseColumn(ColumnName:="Code", AllowNullValue:=True)>
	Public Property Code As String
        Get
            Return _Code 
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property
    
    <DatabaseColumn(ColumnName:="IsPrimary", AllowNullValue:=False)>
	Public Property IsPrimary As Boolean
        Get
            Return _IsPrimary 
        End Get
        Set(value As Boolean)
            _IsPrimary = value
        End Set
    End Property
    
    ''' <summary>
    ''' Carries the id of the parent line under the same name as that table's key. Rows built for a
    ''' line that has no id yet hold 0 here until the id is assigned.
    ''' </summary>
    <DatabaseColumn(ColumnName:="ProductionPlanningOrderLineId", AllowNullValue:=False)>
    Public Property ProductionPlanningOrderLineId As Integer
        Get
            Return _ProductionPlanningOrderLineId 
        End Get
        Set(value As Integer)
            _ProductionPlanningOrderLineId = value
        End Set
    End Property
    
End Class

''' <summary>
''' Adds only the mapping to dbo.tblProductionPlanningOrderLinesHardgoods, keyed on
''' ProductionPlanningOrderLinesHardgoodId, on top of ThinProductionPlanningOrderLinesHardgood, and
''' declares no members of its own.
''' </summary>
<Serializable>
<DatabaseTable(Schema:="dbo", Name:="tblProductionPlanningOrderLinesHardgoods", PrimaryKey:="ProductionPlanningOrderLinesHardgoodId")>
<ScriptService>
Public Class ProductionPlanningOrderLinesHardgood : Inherits ThinProductionPlanningOrderLinesHardgood
    
End Class
