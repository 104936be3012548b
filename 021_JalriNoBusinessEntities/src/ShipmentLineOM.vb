' Holds one shipment line: product naming and codes, packing figures (stems per bunch, bunches per
' box, pack unit, boxes), customer and order keys, a due date and a list of Product objects. Every
' backing field is Public, so a value can be read or written either through its field or through
' its property; the properties add no logic, so both routes see the same value.
Imports System
Imports System.Collections.Generic
Imports JalriNo.Products.BusinessEntities

<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ShipmentLineOM
    ''' <summary>
    ''' The packing counts are separate integers; no total is derived from them here, so each has to
    ''' be set on its own.
    ''' </summary>
    Public _StemsPerBunch As Integer
    Public _Name As String
    Public _Code As String
    Public _BunchesPerBox As Integer
    Public _BoxCode As String
    Public _PackUnit As Integer
    Public _Boxes As Integer
    Public _Item As Integer
    Public _CustomerId As Integer
    ''' <summary>
    ''' _Products is never created in this class, so Products is Nothing on a new instance until a
    ''' list is assigned.
    ''' </summary>
    Public _Products As List(Of Product)
    Public _Comercia As String
    ''' <summary>
    ''' _DueDate is a non-nullable Date, so an unset line reports Date.MinValue rather than Nothing,
    ''' unlike _OrderId, which is nullable.
    ''' </summary>
    Public _DueDate As Date
    Public _OrderId As Nullable(Of Integer)
    Public _PONumber As String
    ''' <summary>
    ''' _OrderLineId is a plain Integer starting at 0, while _TVShipmentLineId holds its id as a
    ''' String.
    ''' </summary>
    Public _OrderLineId As Integer
    Public _TVShipmentLineId As String

    Public Property StemsPerBunch() As Integer
        Get
            Return Me._StemsPerBunch
        End Get
        Set(ByVal value As Integer)
            Me._StemsPerBunch = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal value As String)
            Me._Code = value
        End Set
    End Property

    Public Property BunchesPerBox() As Integer
        Get
            Return Me._BunchesPerBox
        End Get
        Set(ByVal value As Integer)
            Me._BunchesPerBox = value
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

    Public Property PackUnit() As Integer
        Get
            Return Me._PackUnit
        End Get
        Set(ByVal value As Integer)
            Me._PackUnit = value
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
    Public Property Item() As Integer
        Get
            Return Me._Item
        End Get
        Set(ByVal value As Integer)
            Me._Item = value
        End Set
    End Property


    Public Property CustomerId() As Integer
        Get
            Return Me._CustomerId
        End Get
        Set(ByVal value As Integer)
            Me._CustomerId = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list itself, so changes made to it are seen by every holder of
    ''' this line.
    ''' </summary>
    Public Property Products() As List(Of Product)
        Get
            Return Me._Products
        End Get
        Set(ByVal value As List(Of Product))
            Me._Products = value
        End Set
    End Property

    Public Property Comercia() As String
        Get
            Return Me._Comercia
        End Get
        Set(ByVal value As String)
            Me._Comercia = value
        End Set
    End Property

    Public Property DueDate() As Date
        Get
            Return Me._DueDate
        End Get
        Set(ByVal value As Date)
            Me._DueDate = value
        End Set
    End Property

    Public Property OrderId() As Nullable(Of Integer)
        Get
            Return Me._OrderId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._OrderId = value
        End Set
    End Property

    Public Property PONumber() As String
        Get
            Return Me._PONumber
        End Get
        Set(ByVal value As String)
            Me._PONumber = value
        End Set
    End Property

    Public Property OrderLineId() As Integer
        Get
            Return Me._OrderLineId
        End Get
        Set(ByVal value As Integer)
            Me._OrderLineId = value
        End Set
    End Property

    Public Property TVShipmentLineId() As String
        Get
            Return Me._TVShipmentLineId
        End Get
        Set(ByVal value As String)
            Me._TVShipmentLineId = value
        End Set
    End Property
End Class
