' Maps a production planning order to dbo.tblProductionPlanningOrders, with
' ProductionPlanningOrderId named as the key and flagged PrimaryKeyAuto. It records when the order
' was planned, its priority and its origin. Because the class carries DataContract,
' DataContractSerializer writes only the DataMember properties, while Serializable covers
' field-based formatters. Unlike the other entities here, it has no ScriptService attribute.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports GalviNor.Core.Data
    <Serializable>
    <DataContract>
    <DatabaseTable(Schema:="dbo", Name:="tblProductionPlanningOrders", PrimaryKey:="ProductionPlanningOrderId", PrimaryKeyAuto:=True)>
    Public Class ThinProductionPlanningOrder
        Inherits JalriNo.Common.BusinessEntities.BusinessEntity

        Protected _DateTimePlanned As DateTime
        ''' <summary>
        ''' Nullable, unlike DateTimePlanned, so Nothing can stand for no planned date.
        ''' </summary>
        Protected _DatePlanned As Nullable(Of DateTime)
        ''' <summary>
        ''' Plain Integer, 0 until set; nothing here bounds it or defines which end ranks first.
        ''' </summary>
        Protected _Priority As Integer
        ''' <summary>
        ''' String origin, Nothing until set; the column allows null.
        ''' </summary>
        Protected _Origin As String

        Public Sub New()

        End Sub

        <DataMember>
        <DatabaseColumn(ColumnName:="DateTimePlanned", AllowNullValue:=False)>
        Public Property DateTimePlanned As DateTime
            Get
                Return _DateTimePlanned
            End Get
            Set(value As DateTime)
                _DateTimePlanned = value
            End Set
        End Property

        <DataMember>
        <DatabaseColumn(ColumnName:="DatePlanned", AllowNullValue:=False)>
        Public Property DatePlanned As Nullable(Of DateTime)
            Get
                Return _DatePlanned
            End Get
            Set(value As Nullable(Of DateTime))
                _DatePlanned = value
            End Set
        End Property

        <DataMember>
        <DatabaseColumn(ColumnName:="Priority", AllowNullValue:=False)>
        Public Property Priority As Integer
            Get
                Return _Priority
            End Get
            Set(value As Integer)
                _Priority = value
            End Set
        End Property

        <DataMember>
        <DatabaseColumn(ColumnName:="Origin", AllowNullValue:=True)>
        Public Property Origin As String
            Get
                Return _Origin
            End Get
            Set(value As String)
                _Origin = value
            End Set
        End Property

    End Class
