' Stores one product row of a sale standing order line: the recipe and combo ids, the quantity,
' and label texts such as UPC name and number, pull date, retail price and slot number.
' SaleStandingOrderLineId ties the row to its SaleStandingOrderLine, which holds these rows in its
' SaleStandingOrderLinesProducts list. Every member is plain storage, with no validation and no
' defaults beyond those of its type.
Imports System.ComponentModel.DataAnnotations

Imports JalriNo.Common.BusinessEntities

<Serializable>
<ScriptService>
Public Class SaleStandingOrderLineProduct : Inherits BusinessEntity

    Protected _SaleStandingOrderLineId As Integer
    Public Property SaleStandingOrderLineId As Integer
        Get
            Return _SaleStandingOrderLineId
        End Get
        Set(value As Integer)
            _SaleStandingOrderLineId = value
        End Set
    End Property

    ''' <summary>
    ''' RecipeId and ComboId are both non-nullable Integers, so a row that uses only one of them
    ''' still holds 0 in the other.
    ''' </summary>
    Protected _RecipeId As Integer
    Public Property RecipeId As Integer
        Get
            Return _RecipeId
        End Get
        Set(value As Integer)
            _RecipeId = value
        End Set
    End Property

    Protected _ComboId As Integer
    Public Property ComboId As Integer
        Get
            Return _ComboId
        End Get
        Set(value As Integer)
            _ComboId = value
        End Set
    End Property

    ''' <summary>
    ''' Holds whole numbers only, unlike the Decimal quantity of SaleOrderLineBoxHardgood. Zero and
    ''' negative values are not rejected.
    ''' </summary>
    Protected _Quantity As Integer
    Public Property Quantity As Integer
        Get
            Return _Quantity
        End Get
        Set(value As Integer)
            _Quantity = value
        End Set
    End Property

    Protected _UpcName As String
    Public Property UpcName As String
        Get
            Return _UpcName
        End Get
        Set(value As String)
            _UpcName = value
        End Set
    End Property

    Protected _UpcNumber As String
    Public Property UpcNumber As String
        Get
            Return _UpcNumber
        End Get
        Set(value As String)
            _UpcNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, like the matching properties on SaleStandingOrderLine, so values are neither
    ''' parsed nor checked.
    ''' </summary>
    Protected _PullDate As String
    Public Property PullDate As String
        Get
            Return _PullDate
        End Get
        Set(value As String)
            _PullDate = value
        End Set
    End Property

    Protected _RetailPrice As String
    Public Property RetailPrice As String
        Get
            Return _RetailPrice
        End Get
        Set(value As String)
            _RetailPrice = value
        End Set
    End Property

    Protected _SlotNumber As String
    Public Property SlotNumber As String
        Get
            Return _SlotNumber
        End Get
        Set(value As String)
            _SlotNumber = value
        End Set
    End Property

    Protected _Comments As String
    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' The only auto-implemented property in the class. Its backing field is generated by the
    ''' compiler rather than declared Protected, so subclasses can reach it only through the
    ''' property.
    ''' </summary>
    Public Property ProductIntegrationCode As String

    Protected _SequenceNumber As Integer
    Public Property SequenceNumber As Integer
        Get
            Return _SequenceNumber
        End Get
        Set(value As Integer)
            _SequenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Held alongside UpcName. Nothing in this class chooses between the two names.
    ''' </summary>
    Protected _AlternativeUPCName As String
    Public Property AlternativeUPCName As String
        Get
            Return _AlternativeUPCName
        End Get
        Set(value As String)
            _AlternativeUPCName = value
        End Set
    End Property

End Class
