' Maps one batch of a production planning order to a database table through DatabaseTable and
' DatabaseColumn attributes. It also exposes every property to data-contract serialization. Each
' property carries DataMember, which DataContractSerializer needs because the class is marked
' DataContract and unmarked members would be skipped.
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.Data
Imports System.Runtime.Serialization

<Serializable()>
<DataContract()>
<DatabaseTable("tblProductionPlanningOrdersBatch", "dbo", "ProductionPlanningOrderBatchId", True)>
Public Class ProductionPlanningOrdersBatch
    Inherits BusinessEntity

    Protected _ProductionPlanningOrderId As Integer
    <DataMember()>
    <DatabaseColumn("ProductionPlanningOrderId", False)>
    Public Property ProductionPlanningOrderId() As Integer
        Get
            Return _ProductionPlanningOrderId
        End Get
        Set(ByVal value As Integer)
            _ProductionPlanningOrderId = value
        End Set
    End Property

    ''' <summary>
    ''' CustomerId is the only nullable property here and the only column whose DatabaseColumn flag
    ''' is True; the other three pass False.
    ''' </summary>
    Protected _CustomerId As Integer?
    <DataMember()>
    <DatabaseColumn("CustomerId", True)>
    Public Property CustomerId() As Integer?
        Get
            Return _CustomerId
        End Get
        Set(ByVal value As Integer?)
            _CustomerId = value
        End Set
    End Property

    Protected _Code As String
    <DataMember()>
    <DatabaseColumn("Code", False)>
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0, and nothing here keeps it non-negative.
    ''' </summary>
    Protected _Boxes As Integer
    <DataMember()>
    <DatabaseColumn("Boxes", False)>
    Public Property Boxes() As Integer
        Get
            Return _Boxes
        End Get
        Set(ByVal value As Integer)
            _Boxes = value
        End Set
    End Property
End Class
