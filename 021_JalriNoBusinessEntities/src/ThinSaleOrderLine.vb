' Holds one line of a sale order. It carries the product and box, pack and recipe references,
' label and UPC text, customer-facing quantities and prices, approval and rejection records, and
' box, full-box and unit counters split by stage. Accessors are plain pass-throughs except
' BoxesShipped, which folds Nothing to 0. Five members also implement IThinOrderLine, so code that
' knows only the interface reads Boxes, FullBoxes, Amount, Stems and an integer Bunches. The
' constructor and field initializers put -1 and other markers into ids and counters before any
' caller sets them.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Binary serialization walks every field, so the nested product, box, label, category and
''' SaleOrderLineBox objects must be of serializable types too, or serializing a line fails at run
''' time.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ThinSaleOrderLine
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity
    Implements JalriNo.Common.BusinessEntities.IThinOrderLine

    Protected _OrderId As Integer
    Protected _Product As JalriNo.Products.BusinessEntities.ThinProduct
    Protected _ProductName As String
    Protected _GuesstimateLineId As Integer
    Protected _UPCBox As JalriNo.Products.BusinessEntities.UPCLabel
    ''' <summary>
    ''' No initializer, so _UPCProducts is Nothing on a new line until a list is assigned; check it
    ''' before iterating.
    ''' </summary>
    Protected _UPCProducts As List(Of JalriNo.Products.BusinessEntities.ProductSpecification)
    Protected _Boxes As Integer
    Protected _BoxesProduced As Integer
    Protected _BoxesAssigned As Integer
    Protected _BoxesProjected As Integer
    Protected _Pack As Integer
    ''' <summary>
    ''' StemsPerBunch is Single while the bunch and unit counts are Decimal. In Visual Basic,
    ''' multiplying it by a Decimal count gives a Single result, not a Decimal one.
    ''' </summary>
    Protected _StemsPerBunch As Single
    ''' <summary>
    ''' _OriginalRecipeId gets -1 from its initializer rather than from the constructor. Field
    ''' initializers run after MyBase.New and before the constructor body, so both routes leave -1
    ''' on a new line.
    ''' </summary>
    Protected _OriginalRecipeId As Integer = -1
    Protected _Box As JalriNo.Products.BusinessEntities.ThinBox = Nothing
    Protected _BoxCode As String
    Protected _BoxSizeCode As String
    ''' <summary>
    ''' No initializer, so the pack unit starts at the enum member whose value is 0.
    ''' </summary>
    Protected _PackUnit As JalriNo.Common.BusinessEntities.EnumPackUnits
    Protected _Price As Double
    Protected _SKU As String
    Protected _ParentKitId As Integer
    Protected _ProductKitComponentId As Integer
    Protected _VendorCode As String
    Protected _IntegrationCode As String
    Protected _SleeveCode As String
    Protected _FarmComments As String
    Protected _ExternalSequenceNumber As Integer
    Protected _MiscCode As String
    Protected _UPCLabelType As String
    Protected _UPCText1 As String
    Protected _FoodCode As String
    Protected _Comments As String
    ''' <summary>
    ''' Starts True, so a new line counts as recipe-complete until something sets it False.
    ''' </summary>
    Protected _IsRecipeCompleted As Boolean = True
    Protected _LastDateModified As Date?
    Protected _OriginalRecipeIsCombo As Boolean
    ''' <summary>
    ''' Starts at -1 rather than 0, so an untouched line reports a negative goal and an explicit
    ''' goal of 0 can be told apart from no goal.
    ''' </summary>
    Protected _GoalUnits As Decimal = -1
    ''' <summary>
    ''' Backs the public Decimal Bunches property; the interface's integer bunches live in the
    ''' separate _IntegerBunches field.
    ''' </summary>
    Protected _Bunches As Decimal
    Protected _UPCBase As String
    Protected _BoxesToProduced As Integer
    Protected _FullBoxes As Decimal
    ''' <summary>
    ''' The field is a plain Integer although its property is Integer?, so the stored value can
    ''' never be Nothing.
    ''' </summary>
    Protected _BoxesShipped As Integer
    Protected _BoxesPlanned As Integer
    Protected _BoxesInProcess As Integer
    Protected _BoxesPending As Integer
    Protected _TotalUnits As Decimal
    Protected _UnitsPlanned As Decimal
    Protected _UnitsInProcess As Decimal
    Protected _UnitsProduced As Decimal
    Protected _UnitsAssigned As Decimal
    Protected _UnitsPending As Decimal
    Protected _TotalFullBoxes As Decimal
    Protected _FullBoxesPlanned As Decimal
    Protected _FullBoxesInProcess As Decimal
    Protected _FullBoxesProduced As Decimal
    Protected _FullBoxesAssigned As Decimal
    Protected _FullBoxesPending As Decimal
    ''' <summary>
    ''' DateApproved and DateRejected are non-nullable, so a line on which neither was set reads
    ''' Date.MinValue rather than Nothing.
    ''' </summary>
    Protected _DateApproved As Date
    Protected _ApprovedBy As String
    Protected _DateRejected As Date
    Protected _RejectedBy As String
    Protected _CustomerUnitOfMeasure As String
    Protected _CustomerPackUnit As Integer
    ''' <summary>
    ''' Customer quantity and prices are Decimal?, so Nothing means no value was supplied, which
    ''' differs from 0. Reading Value on Nothing throws.
    ''' </summary>
    Protected _CustomerQuantity As Decimal?
    Protected _CustomerUnitPrice As Decimal?
    Protected _CustomerPrice As Decimal?
    Protected _BoxesInvoiced As Integer?
    Protected _CustomerReference As String
    Protected _CustomerComments As String
    Protected _RejectComments As String
    Protected _CostUnit As Integer = -1
    Protected _Amount As Decimal
    Protected _Stems As Integer
    Protected _IntegerBunches As Integer
    Protected _StemsReturned As Integer
    Protected _AlternativeUPCName As String
    Protected _ProductCategory As JalriNo.Products.BusinessEntities.ProductCategory
    Protected _UnitOfMeasure As String
    Protected _DateAssigned As Date?
    Protected _LastExternalModificationDate As Date?
    Protected _DueUP As Date?
    Protected _DefaultVendorId As Integer?
    Protected _JulianDate As String
    Protected _PullDateTitle As String
    Protected _UPC As String
    Protected _UPCName As String
    Protected _RetailPriceBox As String
    Protected _SaleOrderLineBox As SaleOrderLineBox = Nothing
    Protected _ProductIdentifier As Guid?
    Protected _IsRecipeUPCLabelUpdated As Boolean
    Protected _WithAssortmentFlex As Boolean

    ''' <summary>
    ''' Puts -1 into the id and count members that have no initializer, so a new line reads -1 in
    ''' each of them. Tests for an unset value must compare with -1, not 0.
    ''' </summary>
    Sub New()
        ' MyBase.New runs first, then this class's field initializers, then the assignments below,
        ' so any value the base constructor gives Id is replaced by -1.
        MyBase.New()
        Me.Id = -1
        Me.OrderId = -1
        Me.GuesstimateLineId = -1
        Me.ParentKitId = -1
        Me.ProductKitComponentId = -1
        Me.BoxesProjected = -1
        Me.ExternalSequenceNumber = -1
        ' LastDateModified is Date?, but it is given a fixed early date instead of being left
        ' Nothing. HasValue is therefore True on a new line, and comparisons see a real, very old
        ' date.
        Me.LastDateModified = New Date(1800, 1, 1)
    End Sub

    Public Property OrderId As Integer
        Get
            Return _OrderId
        End Get
        Set(value As Integer)
            _OrderId = value
        End Set
    End Property

    Public Property Product As JalriNo.Products.BusinessEntities.ThinProduct
        Get
            Return _Product
        End Get
        Set(value As JalriNo.Products.BusinessEntities.ThinProduct)
            _Product = value
        End Set
    End Property

    Public Property Box As JalriNo.Products.BusinessEntities.ThinBox
        Get
            Return _Box
        End Get
        Set(value As JalriNo.Products.BusinessEntities.ThinBox)
            _Box = value
        End Set
    End Property

    ''' <summary>
    ''' _SaleOrderLineBox and _Box both start as Nothing, so read through them only after a null
    ''' check.
    ''' </summary>
    Public Property SaleOrderLineBox As SaleOrderLineBox
        Get
            Return _SaleOrderLineBox
        End Get
        Set(value As SaleOrderLineBox)
            _SaleOrderLineBox = value
        End Set
    End Property

    ''' <summary>
    ''' ProductName is stored apart from the Product object, and nothing here copies a name between
    ''' them.
    ''' </summary>
    Public Property ProductName As String
        Get
            Return _ProductName
        End Get
        Set(value As String)
            _ProductName = value
        End Set
    End Property

    Public Property GuesstimateLineId As Integer
        Get
            Return _GuesstimateLineId
        End Get
        Set(value As Integer)
            _GuesstimateLineId = value
        End Set
    End Property

    Public Property UPCBox As JalriNo.Products.BusinessEntities.UPCLabel
        Get
            Return _UPCBox
        End Get
        Set(value As JalriNo.Products.BusinessEntities.UPCLabel)
            _UPCBox = value
        End Set
    End Property

    Public Property UPCProducts As List(Of JalriNo.Products.BusinessEntities.ProductSpecification)
        Get
            Return _UPCProducts
        End Get
        Set(value As List(Of JalriNo.Products.BusinessEntities.ProductSpecification))
            _UPCProducts = value
        End Set
    End Property

    ''' <summary>
    ''' Boxes maps to IThinOrderLine.Boxes, so code working through the interface and code working
    ''' through the class read the same field.
    ''' </summary>
    Public Property Boxes As Integer Implements IThinOrderLine.Boxes
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property

    Public Property BoxSizeCode As String
        Get
            Return _BoxSizeCode
        End Get
        Set(value As String)
            _BoxSizeCode = value
        End Set
    End Property

    Public Property BoxesProduced As Integer
        Get
            Return _BoxesProduced
        End Get
        Set(value As Integer)
            _BoxesProduced = value
        End Set
    End Property

    Public Property BoxesAssigned As Integer
        Get
            Return _BoxesAssigned
        End Get
        Set(value As Integer)
            _BoxesAssigned = value
        End Set
    End Property

    ''' <summary>
    ''' BoxesProjected reads -1 on a new line, so sums over projections must handle -1. For example,
    ''' lines with 5 projected boxes and an unset projection add up to 4.
    ''' </summary>
    Public Property BoxesProjected As Integer
        Get
            Return _BoxesProjected
        End Get
        Set(value As Integer)
            _BoxesProjected = value
        End Set
    End Property

    Public Property Pack As Integer
        Get
            Return _Pack
        End Get
        Set(value As Integer)
            _Pack = value
        End Set
    End Property


    Public Property BoxCode As String
        Get
            Return _BoxCode
        End Get
        Set(value As String)
            _BoxCode = value
        End Set
    End Property


    Public Property PackUnit As Common.BusinessEntities.EnumPackUnits
        Get
            Return _PackUnit
        End Get
        Set(value As Common.BusinessEntities.EnumPackUnits)
            _PackUnit = value
        End Set
    End Property

    Public Property Price As Double
        Get
            Return _Price
        End Get
        Set(value As Double)
            _Price = value
        End Set
    End Property

    Public Property SKU As String
        Get
            Return _SKU
        End Get
        Set(value As String)
            _SKU = value
        End Set
    End Property

    ''' <summary>
    ''' ParentKitId and ProductKitComponentId both start at -1, and nothing here checks that they
    ''' are set together.
    ''' </summary>
    Public Property ParentKitId As Integer
        Get
            Return _ParentKitId
        End Get
        Set(value As Integer)
            _ParentKitId = value
        End Set
    End Property

    Public Property ProductKitComponentId As Integer
        Get
            Return _ProductKitComponentId
        End Get
        Set(value As Integer)
            _ProductKitComponentId = value
        End Set
    End Property

    Public Property VendorCode As String
        Get
            Return _VendorCode
        End Get
        Set(value As String)
            _VendorCode = value
        End Set
    End Property

    Public Property IntegrationCode As String
        Get
            Return _IntegrationCode
        End Get
        Set(value As String)
            _IntegrationCode = value
        End Set
    End Property

    Public Property SleeveCode As String
        Get
            Return _SleeveCode
        End Get
        Set(value As String)
            _SleeveCode = value
        End Set
    End Property

    ''' <summary>
    ''' A new line reads -1, so sorting by this number puts lines with no sequence number before
    ''' every line numbered 0 or above.
    ''' </summary>
    Public Property ExternalSequenceNumber As Integer
        Get
            Return _ExternalSequenceNumber
        End Get
        Set(value As Integer)
            _ExternalSequenceNumber = value
        End Set
    End Property

    Public Property UPCLabelType As String
        Get
            Return _UPCLabelType
        End Get
        Set(value As String)
            _UPCLabelType = value
        End Set
    End Property

    Public Property MiscCode As String
        Get
            Return _MiscCode
        End Get
        Set(value As String)
            _MiscCode = value
        End Set
    End Property

    Public Property UPCText1 As String
        Get
            Return _UPCText1
        End Get
        Set(value As String)
            _UPCText1 = value
        End Set
    End Property

    Public Property FoodCode As String
        Get
            Return _FoodCode
        End Get
        Set(value As String)
            _FoodCode = value
        End Set
    End Property

    Public Property FarmComments As String
        Get
            Return _FarmComments
        End Get
        Set(value As String)
            _FarmComments = value
        End Set
    End Property

    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    Public Property IsRecipeCompleted As Boolean
        Get
            Return _IsRecipeCompleted
        End Get
        Set(value As Boolean)
            _IsRecipeCompleted = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts Nothing, which replaces the constructor's early date; HasValue is then
    ''' False.
    ''' </summary>
    Public Property LastDateModified As Date?
        Get
            Return _LastDateModified
        End Get
        Set(value As Date?)
            _LastDateModified = value
        End Set
    End Property

    ''' <summary>
    ''' OriginalRecipeId reads -1 until set. OriginalRecipeIsCombo starts False and is not checked
    ''' against it.
    ''' </summary>
    Public Property OriginalRecipeId As Integer
        Get
            Return _OriginalRecipeId
        End Get
        Set(value As Integer)
            _OriginalRecipeId = value
        End Set
    End Property

    Public Property OriginalRecipeIsCombo As Boolean
        Get
            Return _OriginalRecipeIsCombo
        End Get
        Set(value As Boolean)
            _OriginalRecipeIsCombo = value
        End Set
    End Property

    Public Property StemsPerBunch As Single
        Get
            Return _StemsPerBunch
        End Get
        Set(value As Single)
            _StemsPerBunch = value
        End Set
    End Property

    Public Property GoalUnits As Decimal
        Get
            Return _GoalUnits
        End Get
        Set(value As Decimal)
            _GoalUnits = value
        End Set
    End Property

    Public Property Bunches As Decimal
        Get
            Return _Bunches
        End Get
        Set(value As Decimal)
            _Bunches = value
        End Set
    End Property

    Public Property UPCBase As String
        Get
            Return _UPCBase
        End Get
        Set(value As String)
            _UPCBase = value
        End Set
    End Property

    Public Property BoxesToProduced As Integer
        Get
            Return _BoxesToProduced
        End Get
        Set(value As Integer)
            _BoxesToProduced = value
        End Set
    End Property

    ''' <summary>
    ''' Implements IThinOrderLine.FullBoxes as Decimal, so partial boxes such as 0.5 pass through
    ''' the interface without rounding.
    ''' </summary>
    Public Property FullBoxes As Decimal Implements IThinOrderLine.FullBoxes
        Get
            Return _FullBoxes
        End Get
        Set(value As Decimal)
            _FullBoxes = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other box counters, BoxesPlanned is stored as given; BoxesPending is not computed
    ''' from Boxes minus the staged counts.
    ''' </summary>
    Public Property BoxesPlanned As Integer
        Get
            Return _BoxesPlanned
        End Get
        Set(value As Integer)
            _BoxesPlanned = value
        End Set
    End Property

    Public Property BoxesInProcess As Integer
        Get
            Return _BoxesInProcess
        End Get
        Set(value As Integer)
            _BoxesInProcess = value
        End Set
    End Property

    Public Property BoxesPending As Integer
        Get
            Return _BoxesPending
        End Get
        Set(value As Integer)
            _BoxesPending = value
        End Set
    End Property

    ''' <summary>
    ''' The unit counters and the full-box counters below are independent stored values. Nothing in
    ''' this class computes a total from its parts or a pending figure from the others, so whoever
    ''' sets one must keep the rest consistent.
    ''' </summary>
    Public Property TotalUnits As Decimal
        Get
            Return _TotalUnits
        End Get
        Set(value As Decimal)
            _TotalUnits = value
        End Set
    End Property

    Public Property UnitsPlanned As Decimal
        Get
            Return _UnitsPlanned
        End Get
        Set(value As Decimal)
            _UnitsPlanned = value
        End Set
    End Property

    Public Property UnitsInProcess As Decimal
        Get
            Return _UnitsInProcess
        End Get
        Set(value As Decimal)
            _UnitsInProcess = value
        End Set
    End Property

    Public Property UnitsProduced As Decimal
        Get
            Return _UnitsProduced
        End Get
        Set(value As Decimal)
            _UnitsProduced = value
        End Set
    End Property

    Public Property UnitsAssigned As Decimal
        Get
            Return _UnitsAssigned
        End Get
        Set(value As Decimal)
            _UnitsAssigned = value
        End Set
    End Property

    Public Property UnitsPending As Decimal
        Get
            Return _UnitsPending
        End Get
        Set(value As Decimal)
            _UnitsPending = value
        End Set
    End Property

    Public Property TotalFullBoxes As Decimal
        Get
            Return _TotalFullBoxes
        End Get
        Set(value As Decimal)
            _TotalFullBoxes = value
        End Set
    End Property

    Public Property FullBoxesPlanned As Decimal
        Get
            Return _FullBoxesPlanned
        End Get
        Set(value As Decimal)
            _FullBoxesPlanned = value
        End Set
    End Property

    Public Property FullBoxesInProcess As Decimal
        Get
            Return _FullBoxesInProcess
        End Get
        Set(value As Decimal)
            _FullBoxesInProcess = value
        End Set
    End Property

    Public Property FullBoxesProduced As Decimal
        Get
            Return _FullBoxesProduced
        End Get
        Set(value As Decimal)
            _FullBoxesProduced = value
        End Set
    End Property

    Public Property FullBoxesAssigned As Decimal
        Get
            Return _FullBoxesAssigned
        End Get
        Set(value As Decimal)
            _FullBoxesAssigned = value
        End Set
    End Property

    Public Property FullBoxesPending As Decimal
        Get
            Return _FullBoxesPending
        End Get
        Set(value As Decimal)
            _FullBoxesPending = value
        End Set
    End Property


    ''' <summary>
    ''' DateApproved and ApprovedBy are set separately, so one can be filled while the other stays
    ''' empty.
    ''' </summary>
    Public Property DateApproved As Date
        Get
            Return _DateApproved
        End Get
        Set(value As Date)
            _DateApproved = value
        End Set
    End Property


    Public Property ApprovedBy As String
        Get
            Return _ApprovedBy
        End Get
        Set(value As String)
            _ApprovedBy = value
        End Set
    End Property


    ''' <summary>
    ''' DateRejected, RejectedBy and RejectComments have no setter that requires the others, so any
    ''' subset can be filled.
    ''' </summary>
    Public Property DateRejected As Date
        Get
            Return _DateRejected
        End Get
        Set(value As Date)
            _DateRejected = value
        End Set
    End Property


    Public Property RejectedBy As String
        Get
            Return _RejectedBy
        End Get
        Set(value As String)
            _RejectedBy = value
        End Set
    End Property

    Public Property CustomerUnitOfMeasure As String
        Get
            Return _CustomerUnitOfMeasure
        End Get
        Set(value As String)
            _CustomerUnitOfMeasure = value
        End Set
    End Property

    Public Property CustomerPackUnit As Integer
        Get
            Return _CustomerPackUnit
        End Get
        Set(value As Integer)
            _CustomerPackUnit = value
        End Set
    End Property

    Public Property CustomerQuantity As Decimal?
        Get
            Return _CustomerQuantity
        End Get
        Set(value As Decimal?)
            _CustomerQuantity = value
        End Set
    End Property

    Public Property CustomerUnitPrice As Decimal?
        Get
            Return _CustomerUnitPrice
        End Get
        Set(value As Decimal?)
            _CustomerUnitPrice = value
        End Set
    End Property

    ''' <summary>
    ''' CustomerPrice is stored, not computed. With a quantity of 10 and a unit price of 2, it still
    ''' holds whatever was last set, or Nothing if it was never set.
    ''' </summary>
    Public Property CustomerPrice As Decimal?
        Get
            Return _CustomerPrice
        End Get
        Set(value As Decimal?)
            _CustomerPrice = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike BoxesShipped, this property keeps Nothing, so a line with no invoiced count reads
    ''' Nothing, not 0.
    ''' </summary>
    Public Property BoxesInvoiced As Integer?
        Get
            Return _BoxesInvoiced
        End Get
        Set(value As Integer?)
            _BoxesInvoiced = value
        End Set
    End Property

    ''' <summary>
    ''' The getter widens the Integer field to Integer?, so it never returns Nothing; a new line
    ''' reads 0.
    ''' </summary>
    Public Property BoxesShipped As Integer?
        Get
            Return _BoxesShipped
        End Get
        Set(value As Integer?)
            ' GetValueOrDefault turns Nothing into 0 before storing. Setting Nothing and then
            ' reading gives 0, while setting 7 gives 7, so Nothing cannot round-trip through this
            ' property.
            _BoxesShipped = value.GetValueOrDefault()
        End Set
    End Property

    Public Property CustomerReference As String
        Get
            Return _CustomerReference
        End Get
        Set(value As String)
            _CustomerReference = value
        End Set
    End Property

    Public Property CustomerComments As String
        Get
            Return _CustomerComments
        End Get
        Set(value As String)
            _CustomerComments = value
        End Set
    End Property

    Public Property RejectComments As String
        Get
            Return _RejectComments
        End Get
        Set(value As String)
            _RejectComments = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1 from its field initializer, and no other member here reads it.
    ''' </summary>
    Public Property CostUnit As Integer
        Get
            Return _CostUnit
        End Get
        Set(value As Integer)
            _CostUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Amount is stored as given and is not derived from Price and the quantities. It is Decimal
    ''' while Price is Double, so moving a value from Price into Amount needs a Double-to-Decimal
    ''' conversion.
    ''' </summary>
    Public Property Amount As Decimal Implements IThinOrderLine.Amount
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property

    ''' <summary>
    ''' Stems and StemsReturned are separate Integer counts, and nothing here subtracts one from the
    ''' other.
    ''' </summary>
    Public Property Stems As Integer Implements IThinOrderLine.Stems
        Get
            Return _Stems
        End Get
        Set(value As Integer)
            _Stems = value
        End Set
    End Property

    ''' <summary>
    ''' Explicit private implementation of IThinOrderLine.Bunches over its own Integer field,
    ''' reachable only through the interface and unrelated to the public Decimal Bunches. On a new
    ''' line, setting line.Bunches = 2.5 leaves the interface value at 0. Setting the interface
    ''' value to 3 leaves line.Bunches at 0.
    ''' </summary>
    Private Property IThinOrderLine_Bunches As Integer Implements IThinOrderLine.Bunches
        Get
            Return _IntegerBunches
        End Get
        Set(value As Integer)
            _IntegerBunches = value
        End Set
    End Property

    Public Property StemsReturned As Integer
        Get
            Return _StemsReturned
        End Get
        Set(value As Integer)
            _StemsReturned = value
        End Set
    End Property

    Public Property AlternativeUPCName As String
        Get
            Return _AlternativeUPCName
        End Get
        Set(value As String)
            _AlternativeUPCName = value
        End Set
    End Property

    Public Property ProductCategory As JalriNo.Products.BusinessEntities.ProductCategory
        Get
            Return _ProductCategory
        End Get
        Set(value As JalriNo.Products.BusinessEntities.ProductCategory)
            _ProductCategory = value
        End Set
    End Property


    Public Property UnitOfMeasure As String
        Get
            Return _UnitOfMeasure
        End Get
        Set(value As String)
            _UnitOfMeasure = value
        End Set
    End Property

    ''' <summary>
    ''' DateAssigned, LastExternalModificationDate and DueUP start as Nothing, unlike
    ''' LastDateModified, which the constructor fills.
    ''' </summary>
    Public Property DateAssigned As Date?
        Get
            Return _DateAssigned
        End Get
        Set(value As Date?)
            _DateAssigned = value
        End Set
    End Property

    Public Property LastExternalModificationDate As Date?
        Get
            Return _LastExternalModificationDate
        End Get
        Set(value As Date?)
            _LastExternalModificationDate = value
        End Set
    End Property

    Public Property DueUP As Date?
        Get
            Return _DueUP
        End Get
        Set(value As Date?)
            _DueUP = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no default vendor id is stored, which differs from the -1 markers the
    ''' constructor uses for other ids.
    ''' </summary>
    Public Property DefaultVendorId As Integer?
        Get
            Return _DefaultVendorId
        End Get
        Set(value As Integer?)
            _DefaultVendorId = value
        End Set
    End Property

    Public Property JulianDate As String
        Get
            Return _JulianDate
        End Get
        Set(value As String)
            _JulianDate = value
        End Set
    End Property

    Public Property PullDateTitle As String
        Get
            Return _PullDateTitle
        End Get
        Set(value As String)
            _PullDateTitle = value
        End Set
    End Property

    Public Property UPC As String
        Get
            Return _UPC
        End Get
        Set(value As String)
            _UPC = value
        End Set
    End Property

    Public Property UPCName As String
        Get
            Return _UPCName
        End Get
        Set(value As String)
            _UPCName = value
        End Set
    End Property


    Public Property RetailPriceBox As String
        Get
            Return _RetailPriceBox
        End Get
        Set(value As String)
            _RetailPriceBox = value
        End Set
    End Property

    Public Property ProductIdentifier As Guid?
        Get
            Return _ProductIdentifier
        End Get
        Set(value As Guid?)
            _ProductIdentifier = value
        End Set
    End Property

    ''' <summary>
    ''' IsRecipeUPCLabelUpdated and WithAssortmentFlex start False, the Boolean default, whereas
    ''' IsRecipeCompleted starts True.
    ''' </summary>
    Public Property IsRecipeUPCLabelUpdated As Boolean
        Get
            Return _IsRecipeUPCLabelUpdated
        End Get
        Set(value As Boolean)
            _IsRecipeUPCLabelUpdated = value
        End Set
    End Property

    Public Property WithAssortmentFlex As Boolean
        Get
            Return _WithAssortmentFlex
        End Get
        Set(value As Boolean)
            _WithAssortmentFlex = value
        End Set
    End Property
End Class
