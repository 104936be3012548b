' Carries one approval status record for a standing order request line: which line and request it
' belongs to, when the status was applied, the user, the box count, the price, dates and several
' comment texts. Every value property is marked XmlElement with its own name, so XmlSerializer
' output keeps these element names even if a property is renamed. Each property only reads or
' writes a protected backing field, so subclasses can set the fields directly. The one collection,
' RequestLineVendors, starts as an empty list.
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Serialization

''' <summary>
''' No constructor is declared, so the compiler supplies the public parameterless one that
''' XmlSerializer needs to create instances.
''' </summary>
Public Class RequestLineApprovalStatus : Inherits Common.BusinessEntities.BusinessEntity

    Protected _StandingOrderRequestLineId As Integer

    <XmlElement("StandingOrderRequestLineId")>
    Public Property StandingOrderRequestLineId As Integer
        Get
            Return Me._StandingOrderRequestLineId
        End Get
        Set(value As Integer)
            Me._StandingOrderRequestLineId = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a status can be held without a request id. StandingOrderRequestLineId above is
    ''' a plain Integer and defaults to 0.
    ''' </summary>
    Protected _StandingOrderRequestId As Integer?

    <XmlElement("StandingOrderRequestId")>
    Public Property StandingOrderRequestId As Integer?
        Get
            Return Me._StandingOrderRequestId
        End Get
        Set(value As Integer?)
            Me._StandingOrderRequestId = value
        End Set
    End Property

    ''' <summary>
    ''' Declared as DateTime while the property uses Date. In Visual Basic both name
    ''' System.DateTime, so no conversion happens. An unset value is Date.MinValue.
    ''' </summary>
    Protected _StatusDateApplied As DateTime

    <XmlElement("StatusDateApplied")>
    Public Property StatusDateApplied As Date
        Get
            Return Me._StatusDateApplied
        End Get
        Set(value As Date)
            Me._StatusDateApplied = value
        End Set
    End Property

    Protected _Boxes As Integer

    <XmlElement("Boxes")>
    Public Property Boxes As Integer
        Get
            Return Me._Boxes
        End Get
        Set(value As Integer)
            Me._Boxes = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Integer rather than an enum, so any value is accepted; it defaults to 0.
    ''' </summary>
    Protected _ApprovalStatusId As Integer

    <XmlElement("ApprovalStatusId")>
    Public Property ApprovalStatusId As Integer
        Get
            Return Me._ApprovalStatusId
        End Get
        Set(value As Integer)
            Me._ApprovalStatusId = value
        End Set
    End Property

    Protected _UserName As String

    <XmlElement("UserName")>
    Public Property UserName As String
        Get
            Return Me._UserName
        End Get
        Set(value As String)
            Me._UserName = value
        End Set
    End Property

    Protected _UserId As Integer

    <XmlElement("UserId")>
    Public Property UserId As Integer
        Get
            Return Me._UserId
        End Get
        Set(value As Integer)
            Me._UserId = value
        End Set
    End Property

    Protected _Comments As String

    <XmlElement("Comments")>
    Public Property Comments As String
        Get
            Return Me._Comments
        End Get
        Set(value As String)
            Me._Comments = value
        End Set
    End Property

    ''' <summary>
    ''' Comments, CommentsUC and CommentsVC are stored side by side and serialized as separate
    ''' elements. Nothing here copies one into another.
    ''' </summary>
    Protected _CommentsUC As String

    <XmlElement("CommentsUC")>
    Public Property CommentsUC As String
        Get
            Return Me._CommentsUC
        End Get
        Set(value As String)
            Me._CommentsUC = value
        End Set
    End Property

    Protected _CommentsVC As String

    <XmlElement("CommentsVC")>
    Public Property CommentsVC As String
        Get
            Return Me._CommentsVC
        End Get
        Set(value As String)
            Me._CommentsVC = value
        End Set
    End Property

    ''' <summary>
    ''' ReleaseDate and DesiredStartDate are nullable, unlike StatusDateApplied, so either can be
    ''' absent.
    ''' </summary>
    Protected _ReleaseDate As Date?

    <XmlElement("ReleaseDate")>
    Public Property ReleaseDate As Date?
        Get
            Return Me._ReleaseDate
        End Get
        Set(value As Date?)
            Me._ReleaseDate = value
        End Set
    End Property

    Protected _DesiredStartDate As Date?

    <XmlElement("DesiredStartDate")>
    Public Property DesiredStartDate As Date?
        Get
            Return Me._DesiredStartDate
        End Get
        Set(value As Date?)
            Me._DesiredStartDate = value
        End Set
    End Property

    Protected _Price As Decimal

    <XmlElement("Price")>
    Public Property Price As Decimal
        Get
            Return Me._Price
        End Get
        Set(value As Decimal)
            Me._Price = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Integer rather than Boolean, so it serializes as a number, not as true or false.
    ''' </summary>
    Protected _IsthirdPartyVendor As Integer

    <XmlElement("IsthirdPartyVendor")>
    Public Property IsthirdPartyVendor As Integer
        Get
            Return Me._IsthirdPartyVendor
        End Get
        Set(value As Integer)
            Me._IsthirdPartyVendor = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored. Nothing in this class increments or compares it.
    ''' </summary>
    Protected _Version As Integer

    <XmlElement("Version")>
    Public Property Version As Integer
        Get
            Return Me._Version
        End Get
        Set(value As Integer)
            Me._Version = value
        End Set
    End Property

    ''' <summary>
    ''' Initialized inline, so each new instance gets its own empty list. It has no XmlElement
    ''' attribute, but XmlSerializer still writes it as a public read/write property, under its
    ''' property name.
    ''' </summary>
    Public Property RequestLineVendors As List(Of StandingOrderRequestLineVendor) = New List(Of StandingOrderRequestLineVendor)

End Class
