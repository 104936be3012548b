' ThinBox holds a box's code, name and dimensions, packing counts per product kind with matching
' overhead figures, a type id, boxes per pallet and a size code, plus an optional list of
' ThinBoxHardgood entries. Each entry ties a box code to a ThinHardgood and a decimal quantity.
' Both classes only store values, and nothing here computes or validates any dimension, count or
' overhead. The box refers to its hardgoods as objects, while each hardgood refers back to a box
' only by its BoxCode string, and nothing here keeps the two codes equal.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinBox
    Inherits GlobalBusinessEntity
#Region "Properties"
    Protected _BoxCode As String
    Protected _Name As String
    ''' <summary>
    ''' Length, Width and Height are plain Doubles with no unit or range check, and they read 0
    ''' until set.
    ''' </summary>
    Protected _Length As Double
    Protected _Width As Double
    Protected _Height As Double
    ''' <summary>
    ''' FullEquivalent is not derived from the per-kind counts below; it returns whatever the caller
    ''' stores.
    ''' </summary>
    Protected _FullEquivalent As Integer
    ''' <summary>
    ''' The five per-kind counts are set to 0 explicitly, which matches the Integer default, so a
    ''' new box reports 0 for every kind until filled.
    ''' </summary>
    Protected _Bouquet As Integer = 0
    Protected _RoseBouquet As Integer = 0
    Protected _Arrangement As Integer = 0
    Protected _Consumer As Integer = 0
    Protected _Bulk As Integer = 0
    ''' <summary>
    ''' Each overhead Double pairs by name with one of the counts above; this class never combines
    ''' or sums them.
    ''' </summary>
    Protected _BouquetOverhead As Double
    Protected _ArrangementOverhead As Double
    Protected _ConsumerOverhead As Double
    Protected _BulkOverhead As Double
    Protected _RoseBouquetOverhead As Double
    Protected _BoxTypeId As Integer
    ''' <summary>
    ''' Not checked against zero or negative values.
    ''' </summary>
    Protected _BoxesPerPallet As Integer
    Protected _BoxSizeCode As String

    ''' <summary>
    ''' Unlike the lists in the recipe classes, this starts as Nothing and ThinBox declares no
    ''' constructor. Callers must assign a list before adding hardgoods and must check for Nothing
    ''' when reading it.
    ''' </summary>
    Protected _ThinBoxHardgoods As List(Of ThinBoxHardgood) = Nothing

#End Region
#Region "Public Interface"
    Public Property BoxCode() As String
        Get
            Return _BoxCode
        End Get
        Set(ByVal value As String)
            _BoxCode = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = Value
        End Set
    End Property
    Public Property Length() As Double
        Get
            Return _Length
        End Get
        Set(ByVal value As Double)
            _Length = Value
        End Set
    End Property
    Public Property Height() As Double
        Get
            Return _Height
        End Get
        Set(ByVal value As Double)
            _Height = Value
        End Set
    End Property
    Public Property Width() As Double
        Get
            Return _Width
        End Get
        Set(ByVal value As Double)
            _Width = Value
        End Set
    End Property
    Public Property FullEquivalent() As Integer
        Get
            Return _FullEquivalent
        End Get
        Set(ByVal value As Integer)
            _FullEquivalent = Value
        End Set
    End Property
    Public Property Bouquet() As Integer
        Get
            Return _Bouquet
        End Get
        Set(ByVal value As Integer)
            _Bouquet = Value
        End Set
    End Property
    Public Property RoseBouquet() As Integer
        Get
            Return _RoseBouquet
        End Get
        Set(ByVal value As Integer)
            _RoseBouquet = Value
        End Set
    End Property
    Public Property Arrangement() As Integer
        Get
            Return _Arrangement
        End Get
        Set(ByVal value As Integer)
            _Arrangement = Value
        End Set
    End Property
    Public Property Consumer() As Integer
        Get
            Return _Consumer
        End Get
        Set(ByVal value As Integer)
            _Consumer = Value
        End Set
    End Property
    Public Property Bulk() As Integer
        Get
            Return _Bulk
        End Get
        Set(ByVal value As Integer)
            _Bulk = Value
        End Set
    End Property
    Public Property BouquetOverhead() As Double
        Get
            Return _BouquetOverhead
        End Get
        Set(ByVal value As Double)
            _BouquetOverhead = Value
        End Set
    End Property
    Public Property ArrangementOverhead() As Double
        Get
            Return _ArrangementOverhead
        End Get
        Set(ByVal value As Double)
            _ArrangementOverhead = Value
        End Set
    End Property
    Public Property ConsumerOverhead() As Double
        Get
            Return _ConsumerOverhead
        End Get
        Set(ByVal value As Double)
            _ConsumerOverhead = Value
        End Set
    End Property
    Public Property BulkOverhead() As Double
        Get
            Return _BulkOverhead
        End Get
        Set(ByVal value As Double)
            _BulkOverhead = Value
        End Set
    End Property
    Public Property RoseBouquetOverhead() As Double
        Get
            Return _RoseBouquetOverhead
        End Get
        Set(ByVal value As Double)
            _RoseBouquetOverhead = Value
        End Set
    End Property
    Public Property BoxesPerPallet() As Integer
        Get
            Return _BoxesPerPallet
        End Get
        Set(ByVal value As Integer)
            _BoxesPerPallet = Value
        End Set
    End Property
    Public Property BoxTypeId() As Integer
        Get
            Return Me._BoxTypeId
        End Get
        Set(ByVal value As Integer)
            Me._BoxTypeId = Value
        End Set
    End Property

    Public Property BoxSizeCode() As String
        Get
            Return _BoxSizeCode
        End Get
        Set(ByVal value As String)
            _BoxSizeCode = Value
        End Set
    End Property

    Public Property ThinBoxHardgoods() As List(Of ThinBoxHardgood)
        Get
            Return _ThinBoxHardgoods
        End Get
        Set(ByVal value As List(Of ThinBoxHardgood))
            _ThinBoxHardgoods = value
        End Set
    End Property
#End Region
End Class
<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinBoxHardgood
    Inherits GlobalBusinessEntity
#Region "Properties"
    Protected _BoxCode As String
    ''' <summary>
    ''' The empty constructor leaves this Nothing, so a ThinHardgood must be assigned before its
    ''' members are read.
    ''' </summary>
    Protected _Hardgood As ThinHardgood
    ''' <summary>
    ''' Decimal, so a fractional quantity of a hardgood per box can be stored.
    ''' </summary>
    Protected _Quantity As Decimal
#End Region
#Region "Public Interface"
    Public Sub New()

    End Sub
    Public Property BoxCode() As String
        Get
            Return _BoxCode
        End Get
        Set(ByVal value As String)
            _BoxCode = Value
        End Set
    End Property
    Public Property Hardgood() As ThinHardgood
        Get
            Return _Hardgood
        End Get
        Set(ByVal value As ThinHardgood)
            _Hardgood = Value
        End Set
    End Property
    Public Property Quantity() As Decimal
        Get
            Return _Quantity
        End Get
        Set(ByVal value As Decimal)
            _Quantity = value
        End Set
    End Property
#End Region
End Class
