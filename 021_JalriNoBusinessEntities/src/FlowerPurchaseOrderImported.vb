' Holds a purchase order and the lines read for it during import. The order owns a list of line
' objects. Each line carries flower, color, grade and variety three ways: as text, as identifier
' strings and as integer ids. Each line also holds box, stem, pack and cost figures.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Represent a PurchaseOrder Imported from the file excel
''' </summary>
<Serializable>
<ScriptService()>
Public Class FlowerPurchaseOrderImported
    Inherits BusinessEntity

    ''' <summary>
    ''' Lines starts as an empty list and TimeRequired as an empty string, so neither is Nothing on
    ''' a new order; the other properties take their type defaults.
    ''' </summary>
    Public Sub New()
        Me.Lines = New List(Of FlowerPurchaseOrderLineImported)
        Me.TimeRequired = String.Empty
    End Sub


    ''' <summary>
    ''' Gets or sets the CompanyId to which this purchase order
    ''' belongs to.
    ''' </summary>
    Property CompanyId As Integer

    Property CreatedBy As String
    Property CreationDate As Date
    Property DueDate As Date
    Property GlobalCompanyId As Integer
    ''' <summary>
    ''' A list of Lines imported
    ''' </summary>
    Property Lines As List(Of FlowerPurchaseOrderLineImported)
    Property POId As Integer
    Property StorageZoneId As Integer
    Property TimeRequired As String
    Property VendorId As Integer
    Property DueWeek As Integer
    Property SaleOrderId As Integer

End Class

<Serializable>
<ScriptService()>
Public Class FlowerPurchaseOrderLineImported
    Inherits BusinessEntity

    ''' <summary>
    ''' Unlike the order, the line constructor sets nothing, so LinesIds stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Sub New()
    End Sub

    Public Property ProductRecipeId As Integer

    Property Flower As String
    Property Color As String
    Property Grade As String
    Property Variety As String
    Property FlowerIdentifier As String
    Property ColorIdentifier As String
    Property GradeIdentifier As String
    Property VarietyIdentifier As String

    Property Boxes As Integer
    Property Stems As Integer

    ''' <summary>
    ''' These integer ids default to 0 and are set separately from the text fields above; nothing
    ''' here links a name to its id.
    ''' </summary>
    Property FlowerId As Integer
    Property ColorId As Integer
    Property GradeId As Integer
    Property VarietyId As Integer

    Property Exist As Boolean
    Property BoxCode As String
    Property Pack As Integer
    Property LinesIds As List(Of Integer)

    Property FlowerCode As String

    ''' <summary>
    ''' Cost and CostPerUnit are Double while CostUnit is Integer; no code here computes one from
    ''' another.
    ''' </summary>
    Property Cost As Double
    Property CostUnit As Integer
    Property CostPerUnit As Double

End Class
