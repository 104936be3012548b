' Links a vendor to a flower order shipment. For that pairing it carries the vendor's name and the
' HomeAWB, AWBFormat and AWBFormatTraslate strings, and it only stores these values.
Imports System.Web.Script.Services
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class FlowerOrderShipmentVendor
    Inherits BusinessEntity

    Protected _FlowerOrderShipmentId As Integer
    Public Property FlowerOrderShipmentId As Integer
        Get
            Return _FlowerOrderShipmentId
        End Get
        Set(value As Integer)
            _FlowerOrderShipmentId = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Integer, so an unset vendor reads as 0, unlike the nullable VendorId on the monetary
    ''' adjustment.
    ''' </summary>
    Protected _VendorId As Integer
    Public Property VendorId As Integer
        Get
            Return _VendorId
        End Get
        Set(value As Integer)
            _VendorId = value
        End Set
    End Property

    Protected _HomeAWB As String
    Public Property HomeAWB As String
        Get
            Return _HomeAWB
        End Get
        Set(value As String)
            _HomeAWB = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is _NameVendor, but the public property is VendorName; serializers and
    ''' callers see only the property name.
    ''' </summary>
    Protected _NameVendor As String
    Public Property VendorName As String
        Get
            Return _NameVendor
        End Get
        Set(value As String)
            _NameVendor = value
        End Set
    End Property

    Protected _AWBFormat As String
    Public Property AWBFormat As String
        Get
            Return _AWBFormat
        End Get
        Set(value As String)
            _AWBFormat = value
        End Set
    End Property

    Protected _AWBFormatTraslate As String
    Public Property AWBFormatTraslate As String
        Get
            Return _AWBFormatTraslate
        End Get
        Set(value As String)
            _AWBFormatTraslate = value
        End Set
    End Property
End Class
