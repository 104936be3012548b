' Describes an invoice header stored in tblinvoice, where each persisted property is tied to a
' column by DatabaseColumn and included in the data contract by DataMember. Customer alone lacks
' both attributes, so it travels with the object but not with its data contract. New instances
' start with -1 identifiers and an empty customer.
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.Data
Imports JalriNo.General.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports System.Web.Script.Services
Imports System.Runtime.Serialization

<Serializable()> _
<DataContract()> _
<DatabaseTable(Schema:="dbo", Name:="tblinvoice", PrimaryKey:="InvoiceTypeId:Invoice", PrimaryKeyAuto:=False)> _
<ScriptService()> _
Public Class ThinInvoice
    Inherits BusinessEntity

    <DataMember()> _
    <DatabaseColumn(ColumnName:="InvoiceTypeId", AllowNullValue:=False)> _
    Public Property InvoiceTypeId As Integer
    <DataMember()> _
    <DatabaseColumn(ColumnName:="Invoice", AllowNullValue:=False)> _
    Public Property Invoice As Integer
    ''' <summary>
    ''' OrderId, StoreOrderId and OrderShipmentId are Nullable, matching AllowNullValue True, so an
    ''' invoice may lack any of them.
    ''' </summary>
    <DataMember()> _
    <DatabaseColumn(ColumnName:="OrderId", AllowNullValue:=True)> _
    Public Property OrderId As Nullable(Of Integer)
    Public Property Customer As ThinCustomer
    <DataMember()> _
    <DatabaseColumn(ColumnName:="PONumber", AllowNullValue:=True)> _
    Public Property PONumber As String
    <DataMember()> _
    <DatabaseColumn(ColumnName:="DueDate", AllowNullValue:=False)> _
    Public Property DueDate As Date
    <DataMember()> _
    <DatabaseColumn(ColumnName:="TotalAmount", AllowNullValue:=False)> _
    Public Property TotalAmount As Decimal
    <DataMember()> _
    <DatabaseColumn(ColumnName:="TotalPaid", AllowNullValue:=False)> _
    Public Property TotalPaid As Decimal
    <DataMember()> _
    <DatabaseColumn(ColumnName:="Comments", AllowNullValue:=True)> _
    Public Property Comments As String
    <DataMember()> _
    <DatabaseColumn(ColumnName:="EDIStatus", AllowNullValue:=False)> _
    Public Property EdiStatus As Integer
    <DataMember()> _
    <DatabaseColumn(ColumnName:="StoreOrderId", AllowNullValue:=True)> _
    Public Property StoreOrderId As Nullable(Of Integer)
    <DataMember()> _
    <DatabaseColumn(ColumnName:="ShipToId", AllowNullValue:=False)> _
    Public Property ShipToId As Integer
    <DataMember()> _
    <DatabaseColumn(ColumnName:="TotalCredit", AllowNullValue:=False)> _
    Public Property TotalCredit As Single
    <DataMember()> _
    <DatabaseColumn(ColumnName:="TotalDiscount", AllowNullValue:=False)> _
    Public Property TotalDiscount As Single
    <DataMember()> _
    <DatabaseColumn(ColumnName:="InvoiceIntegrationNumber", AllowNullValue:=True)> _
    Public Property InvoiceIntegrationNumber As String
    ''' <summary>
    ''' The column name has a leading underscore that the property name drops, so column lookups
    ''' must use _DateInvoiced.
    ''' </summary>
    <DataMember()> _
    <DatabaseColumn(ColumnName:="_DateInvoiced", AllowNullValue:=True)> _
    Public Property DateInvoiced As Nullable(Of Date)
    <DataMember()> _
    <DatabaseColumn(ColumnName:="InvoiceBy", AllowNullValue:=True)> _
    Public Property InvoiceBy As String

    <DataMember()> _
    <DatabaseColumn(ColumnName:="OrderShipmentId", AllowNullValue:=True)> _
    Public Property OrderShipmentId As Nullable(Of Integer)

    ''' <summary>
    ''' Id and Invoice start at -1 and Customer at a new ThinCustomer, so Customer is not Nothing
    ''' right after construction; other fields keep their type defaults, such as 0 and Nothing.
    ''' </summary>
    Sub New()
        Me.Id = -1
        Me.Customer = New ThinCustomer
        Me.Invoice = -1
    End Sub

End Class
