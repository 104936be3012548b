' Carries the criteria for an order search as a serializable object whose properties only store
' and return values, with no checks. The constructor gives most fields a starting value, so a
' filter built with New and left alone sorts by OrderId ascending on the DueDate column, with
' empty text filters and empty lists. DateFrom, DateTo, GroupId, PageNumber and ItemsPage are left
' out of the constructor, so they start as Nothing or 0.
Imports System
Imports System.Collections.Generic
<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class SearchOrderFilter

    ''' <summary>
    ''' The starting values are not one shared sentinel: Customers, FinalCustomer and LocationId
    ''' take the string "-1", four integer filters take -1, and CompanyId and SalesProgramId take 0,
    ''' so code that resets a field should reuse the value set here rather than assume one.
    ''' </summary>
    Public Sub New()
        Me._CompanyId = 0
        Me._Customers = "-1"
        Me._FinalCustomer = "-1"
        Me._SalesPersonId = -1
        Me._CarrierId = -1
        Me._DateColumn = "DueDate"
        Me._SaleTypeId = -1
        Me._LocationId = "-1"
        ' Both lists are created in the constructor, so a new filter's OrderStatuses and
        ' OrdersNotIncluded can be added to at once without a Nothing check.
        Me._OrderStatuses = New List(Of System.String)
        Me._SortBy = "OrderId"
        Me._SortMode = "ASC"
        Me._CustomerGroupId = -1
        Me._SalesProgramId = 0
        ' Tags, References, ShippingDay, WeekDay and SearchText start as String.Empty rather than
        ' Nothing, so string methods can be called on them on a fresh filter.
        Me._Tags = String.Empty
        Me._References = String.Empty
        Me._ShippingDay = String.Empty
        Me._WeekDay = String.Empty
        Me._SearchText = String.Empty
        Me._OrdersNotIncluded = New List(Of Integer)
    End Sub


    Private _CompanyId As Integer
    Public Property CompanyId() As Integer
        Get
            Return Me._CompanyId
        End Get
        Set(ByVal value As Integer)
            Me._CompanyId = value
        End Set
    End Property

    ''' <summary>
    ''' Customers is a String rather than an Integer like SalesPersonId, so it carries text such as
    ''' the "-1" set in the constructor; nothing here parses or checks its contents.
    ''' </summary>
    Private _Customers As String
    Public Property Customers() As String
        Get
            Return Me._Customers
        End Get
        Set(ByVal value As String)
            Me._Customers = value
        End Set
    End Property
    Private _FinalCustomer As String
    Public Property FinalCustomer() As String
        Get
            Return Me._FinalCustomer
        End Get
        Set(ByVal value As String)
            Me._FinalCustomer = value
        End Set
    End Property

    Private _SalesPersonId As Integer
    Public Property SalesPersonId() As Integer
        Get
            Return Me._SalesPersonId
        End Get
        Set(ByVal value As Integer)
            Me._SalesPersonId = value
        End Set
    End Property

    Private _CarrierId As Integer
    Public Property CarrierId() As Integer
        Get
            Return Me._CarrierId
        End Get
        Set(ByVal value As Integer)
            Me._CarrierId = value
        End Set
    End Property

    Private _DateColumn As String
    Public Property DateColumn() As String
        Get
            Return Me._DateColumn
        End Get
        Set(ByVal value As String)
            Me._DateColumn = value
        End Set
    End Property

    ''' <summary>
    ''' DateFrom and DateTo are kept as text and never set by the constructor, so they are Nothing
    ''' on a new filter, and no date format is enforced here.
    ''' </summary>
    Private _DateFrom As String
    Public Property DateFrom() As String
        Get
            Return Me._DateFrom
        End Get
        Set(ByVal value As String)
            Me._DateFrom = value
        End Set
    End Property

    Private _DateTo As String
    Public Property DateTo() As String
        Get
            Return Me._DateTo
        End Get
        Set(ByVal value As String)
            Me._DateTo = value
        End Set
    End Property

    Private _SaleTypeId As Integer
    Public Property SaleTypeId() As Integer
        Get
            Return Me._SaleTypeId
        End Get
        Set(ByVal value As Integer)
            Me._SaleTypeId = value
        End Set
    End Property

    Private _LocationId As String
    Public Property LocationId() As String
        Get
            Return Me._LocationId
        End Get
        Set(ByVal value As String)
            Me._LocationId = value
        End Set
    End Property

    Private _Tags As String
    Public Property Tags() As String
        Get
            Return Me._Tags
        End Get
        Set(ByVal value As String)
            Me._Tags = value
        End Set
    End Property

    Private _References As String
    Public Property References() As String
        Get
            Return Me._References
        End Get
        Set(ByVal value As String)
            Me._References = value
        End Set
    End Property

    Private _ShippingDay As String
    Public Property ShippingDay() As String
        Get
            Return Me._ShippingDay
        End Get
        Set(ByVal value As String)
            Me._ShippingDay = value
        End Set
    End Property

    Private _WeekDay As String
    Public Property WeekDay() As String
        Get
            Return Me._WeekDay
        End Get
        Set(ByVal value As String)
            Me._WeekDay = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the stored list itself, so adding to OrderStatuses changes this
    ''' filter; the setter accepts Nothing, which replaces the empty list the constructor made.
    ''' </summary>
    Private _OrderStatuses As List(Of System.String)
    Public Property OrderStatuses() As List(Of System.String)
        Get
            Return Me._OrderStatuses
        End Get
        Set(ByVal value As List(Of System.String))
            Me._OrderStatuses = value
        End Set
    End Property


    ''' <summary>
    ''' SortBy and SortMode are free text starting at "OrderId" and "ASC"; the class does not
    ''' restrict them to column names or sort directions.
    ''' </summary>
    Private _SortBy As String
    Public Property SortBy() As String
        Get
            Return Me._SortBy
        End Get
        Set(ByVal value As String)
            Me._SortBy = value
        End Set
    End Property
    Private _SortMode As String
    Public Property SortMode() As String
        Get
            Return Me._SortMode
        End Get
        Set(ByVal value As String)
            Me._SortMode = value
        End Set
    End Property

    Private _SearchText As String
    Public Property SearchText() As String
        Get
            Return Me._SearchText
        End Get
        Set(ByVal value As String)
            Me._SearchText = value
        End Set
    End Property

    Private _CustomerGroupId As Integer
    Public Property CustomerGroupId() As Integer
        Get
            Return Me._CustomerGroupId
        End Get
        Set(ByVal value As Integer)
            Me._CustomerGroupId = value
        End Set
    End Property

    Private _SalesProgramId As Integer
    Public Property SalesProgramId() As Integer
        Get
            Return Me._SalesProgramId
        End Get
        Set(ByVal value As Integer)
            Me._SalesProgramId = value
        End Set
    End Property

    Private _GroupId As Integer
    Public Property GroupId() As Integer
        Get
            Return Me._GroupId
        End Get
        Set(ByVal value As Integer)
            Me._GroupId = value
        End Set
    End Property

    ''' <summary>
    ''' PageNumber and ItemsPage are not set by the constructor and start at 0 like GroupId; nothing
    ''' here keeps them positive.
    ''' </summary>
    Private _PageNumber As Integer
    Public Property PageNumber() As Integer
        Get
            Return Me._PageNumber
        End Get
        Set(ByVal value As Integer)
            Me._PageNumber = value
        End Set
    End Property

    Private _ItemsPage As Integer
    Public Property ItemsPage() As Integer
        Get
            Return Me._ItemsPage
        End Get
        Set(ByVal value As Integer)
            Me._ItemsPage = value
        End Set
    End Property


    ''' <summary>
    ''' As with OrderStatuses, the list is shared by reference, and assigning Nothing through the
    ''' setter drops the list created in the constructor.
    ''' </summary>
    Private _OrdersNotIncluded As List(Of Integer)
    Public Property OrdersNotIncluded() As List(Of Integer)
        Get
            Return Me._OrdersNotIncluded
        End Get
        Set(ByVal value As List(Of Integer))
            Me._OrdersNotIncluded = value
        End Set
    End Property


End Class
