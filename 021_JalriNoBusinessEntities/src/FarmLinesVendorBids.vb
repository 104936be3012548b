' One vendor's bid on a farm line: the Vendor object, a price, a box count and the creation date,
' linked back to its line by FarmLineId. It does not derive from BusinessEntity, and
' FarmLineVendorBidId carries its own key.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports JalriNo.Companies.BusinessEntities
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class FarmLinesVendorBids

#Region "Members"

    Protected _FarmLineVendorBidId As Integer
    Protected _FarmLineId As Integer
    ''' <summary>
    ''' Holds the whole Vendor object, not just an id, so it is Nothing until assigned and
    ''' serializing the bid also serializes the vendor.
    ''' </summary>
    Protected _Vendor As Vendor
    ''' <summary>
    ''' Decimal keeps the price exact; nothing here relates Price to Boxes, so whether it is per box
    ''' or for the whole bid is set by the code that fills it.
    ''' </summary>
    Protected _Price As Decimal
    Protected _Boxes As Integer
    ''' <summary>
    ''' Date is the VB name for DateTime; until set this reads DateTime.MinValue.
    ''' </summary>
    Protected _DateCreated As Date

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"
    Public Property DateCreated() As Date
        Get
            Return _DateCreated
        End Get
        Set(ByVal Value As Date)
            _DateCreated = Value
        End Set
    End Property

    Public Property FarmLineVendorBidId() As Integer
        Get
            Return _FarmLineVendorBidId
        End Get
        Set(ByVal Value As Integer)
            _FarmLineVendorBidId = Value
        End Set
    End Property

    Public Property FarmLineId() As Integer
        Get
            Return _FarmLineId
        End Get
        Set(ByVal Value As Integer)
            _FarmLineId = Value
        End Set
    End Property

    Public Property Vendor() As Vendor
        Get
            Return _Vendor
        End Get
        Set(ByVal Value As Vendor)
            _Vendor = Value
        End Set
    End Property

    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal Value As Decimal)
            _Price = Value
        End Set
    End Property

    Public Property Boxes() As Integer
        Get
            Return _Boxes
        End Get
        Set(ByVal Value As Integer)
            _Boxes = Value
        End Set
    End Property


#End Region
End Class
