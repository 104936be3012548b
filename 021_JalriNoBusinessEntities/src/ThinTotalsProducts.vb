' Per-store totals of boxes, bunches and price, on the BusinessEntity base; it only stores the
' figures.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class ThinTotalsProducts
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

#Region "Members"
    Protected _StoreId As Integer
    Protected _Boxes As Integer
    ''' <summary>
    ''' Price is an Integer, unlike the Decimal prices in sibling entities, so it holds whole
    ''' numbers only.
    ''' </summary>
    Protected _Price As Integer
    Protected _Bunches As Integer

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Properties without an access keyword are Public, matching Bunches.
    ''' </summary>
    Property StoreId As Integer
        Get
            Return _StoreId
        End Get
        Set(ByVal Value As Integer)
            _StoreId = Value
        End Set
    End Property

    Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(ByVal Value As Integer)
            _Boxes = Value
        End Set
    End Property

    Property Price As Integer
        Get
            Return _Price
        End Get
        Set(ByVal Value As Integer)
            _Price = Value
        End Set
    End Property

    Public Property Bunches As Integer
        Get
            Return _Bunches
        End Get
        Set(value As Integer)
            _Bunches = value
        End Set
    End Property
#End Region

End Class
