' Maps one hardgood line of a production planning order line to a dbo table keyed by
' ProductionPlanningOrderLinesHardgoodId. The mapping is done through DatabaseTable and
' DatabaseColumn attributes on the class and on each property.
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.Data

<Serializable()>
<ScriptService()>
<DatabaseTable("tblProductionPlanningOrderLinesHardgoods", "dbo", "ProductionPlanningOrderLinesHardgoodId")>
Public Class ThinProductionPlanningOrderLinesHardgood
    Inherits BusinessEntity

    ''' <summary>
    ''' Fields here are Private, unlike the Protected fields used elsewhere, so derived classes must
    ''' go through the properties.
    ''' </summary>
    Private _ProductionPlanningOrderLineId As Integer
    <DatabaseColumn("ProductionPlanningOrderLineId", False)>
    Public Property ProductionPlanningOrderLineId() As Integer
        Get
            Return _ProductionPlanningOrderLineId
        End Get
        Set(ByVal value As Integer)
            _ProductionPlanningOrderLineId = value
        End Set
    End Property

    ''' <summary>
    ''' HardgoodType is a free string stored alongside the integer HardgoodId. Nothing here checks
    ''' that the pair matches.
    ''' </summary>
    Private _HardgoodType As String
    <DatabaseColumn("HardgoodType", False)>
    Public Property HardgoodType As String
        Get
            Return _HardgoodType
        End Get
        Set(ByVal value As String)
            _HardgoodType = value
        End Set
    End Property

    Private _HardgoodId As Integer
    <DatabaseColumn("HardgoodId", False)>
    Public Property HardgoodId() As Integer
        Get
            Return _HardgoodId
        End Get
        Set(ByVal value As Integer)
            _HardgoodId = value
        End Set
    End Property

    ''' <summary>
    ''' All four columns pass False as their DatabaseColumn flag. Quantity defaults to 0 with no
    ''' range check.
    ''' </summary>
    Private _Quantity As Integer
    <DatabaseColumn("Quantity", False)>
    Public Property Quantity() As Integer
        Get
            Return _Quantity
        End Get
        Set(ByVal value As Integer)
            _Quantity = value
        End Set
    End Property

End Class
