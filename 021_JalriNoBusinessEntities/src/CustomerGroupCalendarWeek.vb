' Describes one calendar week of a customer group as a serializable BusinessEntity: a date range,
' several integer counters for year, period and week numbering, and a list of dates. It only holds
' data. No member derives one value from another, so code that fills it must keep DateFrom,
' DateTo, the week numbers and Dates consistent itself.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class CustomerGroupCalendarWeek
    Inherits BusinessEntity

    Protected _CustomerGroupId As Integer
    Public Property CustomerGroupId() As Integer
        Get
            Return _CustomerGroupId
        End Get
        Set(ByVal value As Integer)
            _CustomerGroupId = value
        End Set
    End Property

    ''' <summary>
    ''' DateFrom and DateTo are value-type Date fields, so an unset one holds Date.MinValue rather
    ''' than Nothing.
    ''' </summary>
    Protected _DateFrom As Date
    Public Property DateFrom() As Date
        Get
            Return _DateFrom
        End Get
        Set(ByVal value As Date)
            _DateFrom = value
        End Set
    End Property

    Protected _DateTo As Date
    Public Property DateTo() As Date
        Get
            Return _DateTo
        End Get
        Set(ByVal value As Date)
            _DateTo = value
        End Set
    End Property

    Protected _PeriodId As Integer
    Public Property PeriodId() As Integer
        Get
            Return _PeriodId
        End Get
        Set(ByVal value As Integer)
            _PeriodId = value
        End Set
    End Property

    ''' <summary>
    ''' Year, YearWeek, PeriodWeek and Period are independent integers that default to 0. None of
    ''' them is computed from the dates.
    ''' </summary>
    Protected _Year As Integer
    Public Property Year() As Integer
        Get
            Return _Year
        End Get
        Set(ByVal value As Integer)
            _Year = value
        End Set
    End Property

    Protected _YearWeek As Integer
    Public Property YearWeek() As Integer
        Get
            Return _YearWeek
        End Get
        Set(ByVal value As Integer)
            _YearWeek = value
        End Set
    End Property

    Protected _PeriodWeek As Integer
    Public Property PeriodWeek() As Integer
        Get
            Return _PeriodWeek
        End Get
        Set(ByVal value As Integer)
            _PeriodWeek = value
        End Set
    End Property

    Protected _Period As Integer
    Public Property Period() As Integer
        Get
            Return _Period
        End Get
        Set(ByVal value As Integer)
            _Period = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing rather than an empty list, so readers must check it before iterating.
    ''' </summary>
    Protected _Dates As List(Of JalriNo.Common.BusinessEntities.MultiValue(Of Date))
    Public Property Dates() As List(Of JalriNo.Common.BusinessEntities.MultiValue(Of Date))
        Get
            Return _Dates
        End Get
        Set(ByVal value As List(Of JalriNo.Common.BusinessEntities.MultiValue(Of Date)))
            _Dates = value
        End Set
    End Property
End Class
