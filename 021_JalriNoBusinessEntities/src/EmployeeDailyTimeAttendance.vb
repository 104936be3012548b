' Records one employee's attendance entry for a work day: identity, optional start and finish
' times, an attendance type, comments and break links. Duration is the only computed member. It
' reads the Start and Finish fields directly and reports hours, or -1 when either time is missing.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
<Serializable()>
<ScriptService()>
Public Class EmployeeDailyTimeAttendance
    Inherits BusinessEntity

    Protected _EmployeeId As Integer
    Public Property EmployeeId() As Integer
        Get
            Return _EmployeeId
        End Get
        Set(ByVal value As Integer)
            _EmployeeId = value
        End Set
    End Property

    Protected _FirstName As String
    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal value As String)
            _FirstName = value
        End Set
    End Property

    Protected _LastName As String
    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            _LastName = value
        End Set
    End Property
    Protected _WorkDate As Date
    Public Property WorkDate() As Date
        Get
            Return _WorkDate
        End Get
        Set(ByVal value As Date)
            _WorkDate = value
        End Set
    End Property
    ''' <summary>
    ''' Start and Finish are nullable, so an entry can exist before either time is recorded. Both
    ''' default to Nothing.
    ''' </summary>
    Protected _Start As Date? = Nothing
    Public Property Start() As Date?
        Get
            Return _Start
        End Get
        Set(ByVal value As Date?)
            _Start = value
        End Set
    End Property
    Protected _Finish As Date? = Nothing
    Public Property Finish() As Date?
        Get
            Return _Finish
        End Get
        Set(ByVal value As Date?)
            _Finish = value
        End Set
    End Property

    Protected _TimeAttendanceType As TimeAttendanceType
    Public Property TimeAttendanceType() As TimeAttendanceType
        Get
            Return _TimeAttendanceType
        End Get
        Set(ByVal value As TimeAttendanceType)
            _TimeAttendanceType = value
        End Set
    End Property

    Protected _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0. No code here assigns or checks it.
    ''' </summary>
    Protected _BreakSequenceNumber As Integer
    Public Property BreakSequenceNumber() As Integer
        Get
            Return _BreakSequenceNumber
        End Get
        Set(ByVal value As Integer)
            _BreakSequenceNumber = value
        End Set

    End Property

    ''' <summary>
    ''' Subtracts Start from Finish and divides the total minutes by 60 before narrowing to Single.
    ''' For example, 08:00 to 16:30 gives 510 minutes, so 8.5. A Finish earlier than Start yields a
    ''' negative result.
    ''' </summary>
    Public ReadOnly Property Duration() As Single
        Get
            If _Start.HasValue And _Finish.HasValue Then
                Return CSng(_Finish.Value.Subtract(_Start.Value).TotalMinutes / 60)  'ToHours
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nullable, so an entry with no linked break keeps Nothing instead of 0.
    ''' </summary>
    Protected _TimeAttendanceBreakId As Integer? = Nothing
    Public Property TimeAttendanceBreakId() As Integer?
        Get
            Return _TimeAttendanceBreakId
        End Get
        Set(ByVal value As Integer?)
            _TimeAttendanceBreakId = value
        End Set
    End Property
End Class
