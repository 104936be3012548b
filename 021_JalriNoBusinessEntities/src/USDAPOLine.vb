' Flat record joining a purchase order line with its USDA code, zone, grower code, AWB, company
' and importer codes, PO number, item, inventory item id, delivery date and a quality accepted
' flag. It has no base class and no logic; each property reads and writes its protected field, and
' it carries no Serializable attribute.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities
Public Class USDAPOLine

#Region "Members"

    ''' <summary>
    ''' POLineId and PurchaseOrderInventoryItemId are separate integer keys, and nothing here keeps
    ''' them consistent with each other.
    ''' </summary>
    Protected _POLineId As Integer
    ''' <summary>
    ''' The USDA code is kept as text with no validation.
    ''' </summary>
    Protected _USDA As String
    Protected _ZoneId As Integer
    Protected _GrowerCode As String
    Protected _AWB As String
    Protected _CompanyCode As String

    Protected _Importer As String
    Protected _PONumber As String
    ''' <summary>
    ''' Item is an Integer while PONumber is a String, so a PO number with letters or leading zeros
    ''' is kept as written.
    ''' </summary>
    Protected _Item As Integer
    Protected _PurchaseOrderInventoryItemId As Integer
    ''' <summary>
    ''' DeliveryDate stays DateTime.MinValue until assigned, and no time zone is implied.
    ''' </summary>
    Protected _DeliveryDate As DateTime
    ''' <summary>
    ''' Defaults to False, so a line reads as not accepted until something sets it.
    ''' </summary>
    Protected _IsQualityAccepted As Boolean

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    Public Property POLineId() As Integer
        Get
            Return _POLineId
        End Get
        Set(ByVal Value As Integer)
            _POLineId = Value
        End Set
    End Property
    Public Property USDA() As String
        Get
            Return _USDA
        End Get
        Set(ByVal Value As String)
            _USDA = Value
        End Set
    End Property

    Public Property ZoneId() As Integer
        Get
            Return _ZoneId
        End Get
        Set(ByVal Value As Integer)
            _ZoneId = Value
        End Set
    End Property

    Public Property GrowerCode() As String
        Get
            Return _GrowerCode
        End Get
        Set(ByVal Value As String)
            _GrowerCode = Value
        End Set
    End Property

    Public Property AWB() As String
        Get
            Return _AWB
        End Get
        Set(ByVal Value As String)
            _AWB = Value
        End Set
    End Property

    Public Property CompanyCode() As String
        Get
            Return _CompanyCode
        End Get
        Set(ByVal Value As String)
            _CompanyCode = Value
        End Set
    End Property

    Public Property Importer() As String
        Get
            Return _Importer
        End Get
        Set(ByVal Value As String)
            _Importer = Value
        End Set
    End Property
    Public Property PONumber() As String
        Get
            Return _PONumber
        End Get
        Set(ByVal Value As String)
            _PONumber = Value
        End Set
    End Property
    Public Property Item() As Integer
        Get
            Return _Item
        End Get
        Set(ByVal Value As Integer)
            _Item = Value
        End Set
    End Property
    Public Property PurchaseOrderInventoryItemId() As Integer
        Get
            Return _PurchaseOrderInventoryItemId
        End Get
        Set(ByVal Value As Integer)
            _PurchaseOrderInventoryItemId = Value
        End Set
    End Property
    Public Property DeliveryDate() As DateTime
        Get
            Return _DeliveryDate
        End Get
        Set(ByVal Value As DateTime)
            _DeliveryDate = Value
        End Set
    End Property
    Public Property IsQualityAccepted() As Boolean
        Get
            Return _IsQualityAccepted
        End Get
        Set(ByVal Value As Boolean)
            _IsQualityAccepted = Value
        End Set
    End Property

End Class
