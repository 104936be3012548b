Imports GalviNor.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports JalriNo.Common.BusinessEntities

<Serializable>
<ScriptService>
<DatabaseTable(Schema:="dbo", Name:="tblSaleStandingOrders", PrimaryKey:="SaleStandingOrderId", PrimaryKeyAuto:=true)>
Public Class SaleStandingOrder : Inherits BusinessEntity

    Protected _SaleStandingOrderId As Integer

    Protected _CustomerId As Integer
    <DatabaseColumn(ColumnName:="CustomerId", AllowNullValue:=False)>
    Public Property CustomerId As Integer
        Get
            Return _CustomerId
        End Get
        Set(value As Integer)
            _CustomerId = value
        End Set
    End Property

    Protected _OrderNumber As String
    <DatabaseColumn(ColumnName:="OrderNumber", AllowNullValue:=False)>
    Public Property OrderNumber As String
        Get
            Return _OrderNumber
        End Get
        Set(value As String)
            _OrderNumber = value
        End Set
    End Property

    ''' <summary>
    ''' DueDay, WeekFrom and WeekTo accept any Integer. Nothing here enforces a range, or that
    ''' WeekFrom does not exceed WeekTo.
    ''' </summary>
    Protected _DueDay As Integer
    <DatabaseColumn(ColumnName:="DueDay", AllowNullValue:=False)>
    Public Property DueDay As Integer
        Get
            Return _DueDay
        End Get
        Set(value As Integer)
            _DueDay = value
        End Set
    End Property

    Protected _WeekFrom As Integer
    <DatabaseColumn(ColumnName:="WeekFrom", AllowNullValue:=False)>
    Public Property WeekFrom As Integer
        Get
            Return _WeekFrom
        End Get
        Set(value As Integer)
            _WeekFrom = value
        End Set
    End Property

    Protected _WeekTo As Integer
    <DatabaseColumn(ColumnName:="WeekTo", AllowNullValue:=False)>
    Public Property WeekTo As Integer
        Get
            Return _WeekTo
        End Get
        Set(value As Integer)
            _WeekTo = value
        End Set
    End Property

    ''' <summary>
    ''' A non-nullable Date whose column disallows null, so an unset value is Date.MinValue rather
    ''' than missing.
    ''' </summary>
    Protected _LastActivationDate As Date
    <DatabaseColumn(ColumnName:="LastActivationDate", AllowNullValue:=False)>
    Public Property LastActivationDate As Date
        Get
            Return _LastActivationDate
        End Get
        Set(value As Date)
            _LastActivationDate = value
        End Set
    End Property

    Protected _IsActive As Boolean
    <DatabaseColumn(ColumnName:="IsActive", AllowNullValue:=False)>
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            _IsActive = value
        End Set
    End Property

    Protected _CarrierId As Integer
    <DatabaseColumn(ColumnName:="CarrierId", AllowNullValue:=True)>
    Public Property CarrierId As Integer
        Get
            Return _CarrierId
        End Get
        Set(value As Integer)
            _CarrierId = value
        End Set
    End Property

    ''' <summary>
    ''' The field initializer starts this id at -1, while the other Integer ids in the class start
    ''' at 0.
    ''' </summary>
    Protected _FinalCustomerId As Integer = -1
    <DatabaseColumn(ColumnName:="FinalCustomerId", AllowNullValue:=True)>
    Public Property FinalCustomerId As Integer
        Get
            Return _FinalCustomerId
        End Get
        Set(value As Integer)
            _FinalCustomerId = value
        End Set
    End Property

    Protected _Comments As String
    <DatabaseColumn(ColumnName:="Comments", AllowNullValue:=True)>
    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' The class never creates this list, so a For Each over Lines on a fresh instance throws
    ''' NullReferenceException until a list is assigned.
    ''' </summary>
    Protected _Lines As List(Of SaleStandingOrderLine)
    Public Property Lines As List(Of SaleStandingOrderLine)
        Get
            Return _Lines
        End Get
        Set(value As List(Of SaleStandingOrderLine))
            _Lines = value
        End Set
    End Property

    ''' <summary>
    ''' Like Lines, this stays Nothing until assigned, and its values are not checked against any
    ''' range.
    ''' </summary>
    Protected _Days As List(Of Integer)
    Public Property Days As List(Of Integer)
        Get
            Return _Days
        End Get
        Set(value As List(Of Integer))
            _Days = value
        End Set
    End Property

    Protected _IsBuiltIn As Boolean
End Class
