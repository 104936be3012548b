' Records one calendar week by year, week number, and start and end dates, plus an optional season
' link and an allocation flag. No member checks that the dates fall in the stated week or that
' StartDate comes before EndDate.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

<Serializable()> _
<ScriptService()> _
Public Class CalendarWeek
    Inherits BusinessEntity

    Protected _Year As Integer
    Protected _Week As Integer
    Protected _StartDate As DateTime
    Protected _EndDate As DateTime
    ''' <summary>
    ''' Kept nullable so that "no season" can be stored; the property below exposes it as a plain
    ''' Integer.
    ''' </summary>
    Protected _SeasonId As Nullable(Of Integer)
    Protected _AllocationReleased As Boolean

    Public Property Year() As Integer
        Get
            Return Me._Year
        End Get
        Set(ByVal value As Integer)
            Me._Year = value
        End Set
    End Property
    Public Property Week() As Integer
        Get
            Return Me._Week
        End Get
        Set(ByVal value As Integer)
            Me._Week = value
        End Set
    End Property
    Public Property StartDate() As DateTime
        Get
            Return Me._StartDate
        End Get
        Set(ByVal value As DateTime)
            Me._StartDate = value
        End Set
    End Property
    Public Property EndDate() As DateTime
        Get
            Return Me._EndDate
        End Get
        Set(ByVal value As DateTime)
            Me._EndDate = value
        End Set
    End Property
    Public Property SeasonId() As Integer
        Get
            ' With no season set this returns -1, so a new instance reads SeasonId = -1. The
            ' setter always stores a value, so the property cannot put it back to unset.
            Return Me._SeasonId.GetValueOrDefault(-1)
        End Get
        Set(ByVal value As Integer)
            Me._SeasonId = value
        End Set
    End Property
    Public Property AllocationReleased() As Boolean
        Get
            Return Me._AllocationReleased
        End Get
        Set(ByVal value As Boolean)
            Me._AllocationReleased = value
        End Set
    End Property

End Class
