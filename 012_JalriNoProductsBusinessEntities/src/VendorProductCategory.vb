' Links a vendor id to a product category id, with a creation date string, a preference order and
' a vendor-side code; the class only stores these values.
Imports JalriNo.Common.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class VendorProductCategory
    Inherits BusinessEntity

#Region "Properties"

    Protected _VendorId As Integer
    Protected _ProductCategoryId As Integer
    ''' <summary>
    ''' A String rather than a Date, so whatever format the caller supplies is kept and nothing is
    ''' parsed.
    ''' </summary>
    Protected _DateCreated As String
    ''' <summary>
    ''' Not checked for uniqueness or range; any ordering by it is left to the code that reads these
    ''' records.
    ''' </summary>
    Protected _PreferenceOrder As Integer
    Protected _CodeVendor As String

#End Region

#Region "Public Interface"

    Public Sub New()

    End Sub

    Public Property VendorId() As Integer
        Get
            Return _VendorId
        End Get
        Set(ByVal Value As Integer)
            _VendorId = Value
        End Set
    End Property
    Public Property ProductCategoryId() As Integer
        Get
            Return _ProductCategoryId
        End Get
        Set(ByVal Value As Integer)
            _ProductCategoryId = Value
        End Set
    End Property
    Public Property DateCreated() As String
        Get
            Return _DateCreated
        End Get
        Set(ByVal Value As String)
            _DateCreated = Value
        End Set
    End Property
    Public Property PreferenceOrder() As Integer
        Get
            Return _PreferenceOrder
        End Get
        Set(ByVal Value As Integer)
            _PreferenceOrder = Value
        End Set
    End Property
    Public Property CodeVendor() As String
        Get
            Return _CodeVendor
        End Get
        Set(ByVal Value As String)
            _CodeVendor = Value
        End Set
    End Property

#End Region

End Class
