' Holds one line of a standing order request built on BusinessEntity: the product, its name and
' codes, box counts, packing, pricing, dates, status and change ids, comment text, a breakdown of
' boxes by outcome, a list of StandingOrderRequestLineVendor entries and a SORLineBox value. The
' constructor sets the inherited Id, StandingOrderRequestId and ExternalSequenceNumber to -1 and
' creates the empty vendor list; every other field keeps its type default. The properties only
' store and return values, so none of the counts, prices or dates is derived or checked here.
Imports System
Imports System.Collections.Generic
Imports JalriNo.Products.BusinessEntities
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities


<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class StandingOrderRequestLine
    Inherits BusinessEntity
    ''' <summary>
    ''' StandingOrderRequestId is a plain integer kept apart from any request's Lines list, so
    ''' placing a line in a list does not change it; it starts at -1 from the constructor.
    ''' </summary>
    Protected _StandingOrderRequestId As Integer
    ''' <summary>
    ''' ExternalSequenceNumber starts at -1, and no uniqueness across lines is checked here.
    ''' </summary>
    Protected _ExternalSequenceNumber As Integer
    ''' <summary>
    ''' Product and UPCBox are object references that start as Nothing; ProductName, BoxCode and
    ''' VendorCode are separate strings and are not read from them.
    ''' </summary>
    Protected _Product As ThinProduct
    ''' <summary>
    ''' Deleted is only a flag; nothing in this class removes a flagged line from a collection.
    ''' </summary>
    Protected _Deleted As Boolean
    Protected _ProductName As String
    Protected _BoxCode As String
    Protected _Slot As String
    Protected _UPCBox As UPCLabel
    ''' <summary>
    ''' Boxes and ActualBoxes are independent integers; the class keeps no rule that one equals or
    ''' bounds the other.
    ''' </summary>
    Protected _Boxes As Integer
    Protected _ActualBoxes As Integer
    Protected _VendorCode As String
    Protected _Pack As Integer
    Protected _Stems As Integer
    ''' <summary>
    ''' CostUnit is an Integer, Price a Double and Amount a Decimal; Amount is not computed from
    ''' Price or the box counts here, so changing Price leaves Amount as it was.
    ''' </summary>
    Protected _CostUnit As Integer
    Protected _Price As Double
    Protected _Amount As Decimal
    ''' <summary>
    ''' DesiredStartDate and ReleaseDate are nullable, so either can be left unset, and no order
    ''' between them is enforced.
    ''' </summary>
    Protected _DesiredStartDate As Nullable(Of Date)
    Protected _ReleaseDate As Nullable(Of Date)
    ''' <summary>
    ''' DefaultVendorId is a nullable integer stored apart from OrderLineVendors; setting one does
    ''' not touch the other.
    ''' </summary>
    Protected _DefaultVendorId As Nullable(Of Integer)
    ''' <summary>
    ''' DateCreated is non-nullable and defaults to Date.MinValue, while ModificationDate is
    ''' nullable and stays Nothing until assigned.
    ''' </summary>
    Protected _DateCreated As Date
    Protected _ModificationDate As Nullable(Of DateTime)
    ''' <summary>
    ''' CurrentStatusId, ChangeReasonId and ChangeTypeId start at 0 rather than the -1 the
    ''' constructor gives the other ids.
    ''' </summary>
    Protected _CurrentStatusId As Integer
    Protected _FarmComments As String
    Protected _LineComment As String
    Protected _CommentsUC As String
    Protected _CommentsVC As String
    Protected _ChangeReasonId As Integer
    Protected _ChangeTypeId As Integer
    ''' <summary>
    ''' The six box outcome counts are separate integers; their sum is not compared with Boxes or
    ''' ActualBoxes here, and none is kept non-negative.
    ''' </summary>
    Protected _BoxesAccepted As Integer
    Protected _BoxesApproved As Integer
    Protected _BoxesRejected As Integer
    Protected _BoxesRejectedCentral As Integer
    Protected _BoxesPending As Integer
    Protected _BoxesPendingCentral As Integer
    ''' <summary>
    ''' RejectedComments is typed Integer, so it holds a number, not text.
    ''' </summary>
    Protected _RejectedComments As Integer

    ''' <summary>
    ''' The -1 values are written explicitly because these Integer fields would otherwise start at
    ''' 0.
    ''' </summary>
    Public Sub New()
        MyBase.Id = -1
        Me._StandingOrderRequestId = -1
        Me._ExternalSequenceNumber = -1
        ' The vendor list is created here so vendors can be added to a new line at once.
        Me._OrderLineVendors = New List(Of StandingOrderRequestLineVendor)
    End Sub

    Public Property StandingOrderRequestId() As Integer
        Get
            Return Me._StandingOrderRequestId
        End Get
        Set(ByVal value As Integer)
            Me._StandingOrderRequestId = value
        End Set
    End Property

    Public Property ExternalSequenceNumber() As Integer
        Get
            Return Me._ExternalSequenceNumber
        End Get
        Set(ByVal value As Integer)
            Me._ExternalSequenceNumber = value
        End Set
    End Property

    Public Property Product() As ThinProduct
        Get
            Return Me._Product
        End Get
        Set(ByVal value As ThinProduct)
            Me._Product = value
        End Set
    End Property

    Public Property Deleted() As Boolean
        Get
            Return Me._Deleted
        End Get
        Set(ByVal value As Boolean)
            Me._Deleted = value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return Me._ProductName
        End Get
        Set(ByVal value As String)
            Me._ProductName = value
        End Set
    End Property


    Public Property BoxCode() As String
        Get
            Return Me._BoxCode
        End Get
        Set(ByVal value As String)
            Me._BoxCode = value
        End Set
    End Property

    Public Property Slot() As String
        Get
            Return Me._Slot
        End Get
        Set(ByVal value As String)
            Me._Slot = value
        End Set
    End Property

    Public Property UPCBox() As UPCLabel
        Get
            Return Me._UPCBox
        End Get
        Set(ByVal value As UPCLabel)
            Me._UPCBox = value
        End Set
    End Property

    Public Property Boxes() As Integer
        Get
            Return Me._Boxes
        End Get
        Set(ByVal value As Integer)
            Me._Boxes = value
        End Set
    End Property

    Public Property ActualBoxes() As Integer
        Get
            Return Me._ActualBoxes
        End Get
        Set(ByVal value As Integer)
            Me._ActualBoxes = value
        End Set
    End Property

    Public Property VendorCode() As String
        Get
            Return Me._VendorCode
        End Get
        Set(ByVal value As String)
            Me._VendorCode = value
        End Set
    End Property


    ''' <summary>
    ''' Pack and Stems are stored as given; neither is derived from Product.
    ''' </summary>
    Public Property Pack() As Integer
        Get
            Return Me._Pack
        End Get
        Set(ByVal value As Integer)
            Me._Pack = value
        End Set
    End Property

    Public Property Stems() As Integer
        Get
            Return Me._Stems
        End Get
        Set(ByVal value As Integer)
            Me._Stems = value
        End Set
    End Property

    Public Property CostUnit() As Integer
        Get
            Return Me._CostUnit
        End Get
        Set(ByVal value As Integer)
            Me._CostUnit = value
        End Set
    End Property
    Public Property Price() As Double
        Get
            Return Me._Price
        End Get
        Set(ByVal value As Double)
            Me._Price = value
        End Set
    End Property

    Public Property Amount() As Decimal
        Get
            Return Me._Amount
        End Get
        Set(ByVal value As Decimal)
            Me._Amount = value
        End Set
    End Property

    Public Property DesiredStartDate() As Nullable(Of Date)
        Get
            Return Me._DesiredStartDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._DesiredStartDate = value
        End Set
    End Property

    Public Property ReleaseDate() As Nullable(Of Date)
        Get
            Return Me._ReleaseDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._ReleaseDate = value
        End Set
    End Property

    Public Property DefaultVendorId() As Nullable(Of Integer)
        Get
            Return Me._DefaultVendorId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._DefaultVendorId = value
        End Set
    End Property

    Public Property DateCreated() As Date
        Get
            Return Me._DateCreated
        End Get
        Set(ByVal value As Date)
            Me._DateCreated = value
        End Set
    End Property

    Public Property ModificationDate() As Nullable(Of DateTime)
        Get
            Return Me._ModificationDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._ModificationDate = value
        End Set
    End Property

    ''' <summary>
    ''' _OrderLineVendors is Private, unlike the Protected fields above, so subclasses reach it only
    ''' through the property; the getter returns the stored list itself.
    ''' </summary>
    Private _OrderLineVendors As List(Of StandingOrderRequestLineVendor)
    Public Property OrderLineVendors() As List(Of StandingOrderRequestLineVendor)
        Get
            Return Me._OrderLineVendors
        End Get
        Set(ByVal value As List(Of StandingOrderRequestLineVendor))
            Me._OrderLineVendors = value
        End Set
    End Property

    Public Property CurrentStatusId() As Integer
        Get
            Return Me._CurrentStatusId
        End Get
        Set(ByVal value As Integer)
            Me._CurrentStatusId = value
        End Set
    End Property

    Public Property ChangeReasonId() As Integer
        Get
            Return Me._ChangeReasonId
        End Get
        Set(ByVal value As Integer)
            Me._ChangeReasonId = value
        End Set
    End Property

    Public Property ChangeTypeId() As Integer
        Get
            Return Me._ChangeTypeId
        End Get
        Set(ByVal value As Integer)
            Me._ChangeTypeId = value
        End Set
    End Property

    Public Property FarmComments() As String
        Get
            Return Me._FarmComments
        End Get
        Set(ByVal value As String)
            Me._FarmComments = value
        End Set
    End Property

    Public Property LineComment() As String
        Get
            Return Me._LineComment
        End Get
        Set(ByVal value As String)
            Me._LineComment = value
        End Set
    End Property

    ''' <summary>
    ''' CommentsUC and CommentsVC are independent strings, as are FarmComments and LineComment; none
    ''' is copied into another.
    ''' </summary>
    Public Property CommentsUC() As String
        Get
            Return Me._CommentsUC
        End Get
        Set(ByVal value As String)
            Me._CommentsUC = value
        End Set
    End Property

    Public Property CommentsVC() As String
        Get
            Return Me._CommentsVC
        End Get
        Set(ByVal value As String)
            Me._CommentsVC = value
        End Set
    End Property
    Public Property BoxesAccepted() As Integer
        Get
            Return Me._BoxesAccepted
        End Get
        Set(ByVal value As Integer)
            Me._BoxesAccepted = value
        End Set
    End Property
    Public Property BoxesApproved() As Integer
        Get
            Return Me._BoxesApproved
        End Get
        Set(ByVal value As Integer)
            Me._BoxesApproved = value
        End Set
    End Property
    Public Property BoxesRejected() As Integer
        Get
            Return Me._BoxesRejected
        End Get
        Set(ByVal value As Integer)
            Me._BoxesRejected = value
        End Set
    End Property
    Public Property BoxesRejectedCentral() As Integer
        Get
            Return Me._BoxesRejectedCentral
        End Get
        Set(ByVal value As Integer)
            Me._BoxesRejectedCentral = value
        End Set
    End Property
    Public Property BoxesPending() As Integer
        Get
            Return Me._BoxesPending
        End Get
        Set(ByVal value As Integer)
            Me._BoxesPending = value
        End Set
    End Property
    Public Property BoxesPendingCentral() As Integer
        Get
            Return Me._BoxesPendingCentral
        End Get
        Set(ByVal value As Integer)
            Me._BoxesPendingCentral = value
        End Set
    End Property

    Public Property RejectedComments() As Integer
        Get
            Return Me._RejectedComments
        End Get
        Set(ByVal value As Integer)
            Me._RejectedComments = value
        End Set
    End Property


    ''' <summary>
    ''' SORLineBox is an auto-implemented property with no initializer, and the constructor does not
    ''' set it, so it is Nothing on a new line.
    ''' </summary>
    Public Property SORLineBox As SORLineBox

End Class
