' Records one employee's assignment to a work order: dates assigned and finished, time worked,
' break minutes, rates and payment. Every figure is stored independently. No member derives hours
' from minutes, applies a rate or computes the payment, so callers must keep them consistent.
Imports GalviNor.Core.Data
<Serializable, ScriptService>
Public Class ProductionWorkOrderEmployee
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity
    Protected _ProductionWorkOrderId As Integer
    Protected _Employee As ThinEmployee

    ''' <summary>
    ''' Nullable, so Nothing marks a date not yet recorded rather than DateTime.MinValue.
    ''' </summary>
    Protected _DateAssigned As Nullable(Of DateTime)
    Protected _DateFinished As Nullable(Of DateTime)

    Protected _MinutesWorked As Decimal
    Protected _HoursWorked As Decimal
    Protected _BaseHourlyRate As Decimal

    Protected _PaymentAmount As Decimal
    Protected _HourlyRate As Decimal

    Protected _BreakMinutes As Decimal

    Public Sub New()
        ' Set through the property rather than the field. Since the setter only stores the value,
        ' the effect is the same, and Employee starts non-Nothing.
        Employee = New ThinEmployee()
    End Sub

    Public Property ProductionWorkOrderId As Integer
        Get
            Return _ProductionWorkOrderId
        End Get
        Set(value As Integer)
            _ProductionWorkOrderId = value
        End Set
    End Property

    Public Property Employee As ThinEmployee
        Get
            Return _Employee
        End Get
        Set(value As ThinEmployee)
            _Employee = value
        End Set
    End Property

    Public Property DateAssigned As Nullable(Of DateTime)
        Get
            Return _DateAssigned
        End Get
        Set(value As Nullable(Of DateTime))
            _DateAssigned = value
        End Set
    End Property

    Public Property DateFinished As Nullable(Of DateTime)
        Get
            Return _DateFinished
        End Get
        Set(value As Nullable(Of DateTime))
            _DateFinished = value
        End Set
    End Property

    ''' <summary>
    ''' Setting minutes does not touch HoursWorked. For 90 minutes, HoursWorked stays at its
    ''' previous value, such as 0, unless the caller also sets it to 1.5.
    ''' </summary>
    Public Property MinutesWorked As Decimal
        Get
            Return _MinutesWorked
        End Get
        Set(value As Decimal)
            _MinutesWorked = value
        End Set
    End Property

    Public Property HoursWorked As Decimal
        Get
            Return _HoursWorked
        End Get
        Set(value As Decimal)
            _HoursWorked = value
        End Set
    End Property

    Public Property BaseHourlyRate As Decimal
        Get
            Return _BaseHourlyRate
        End Get
        Set(value As Decimal)
            _BaseHourlyRate = value
        End Set
    End Property

    Public Property PaymentAmount As Decimal
        Get
            Return _PaymentAmount
        End Get
        Set(value As Decimal)
            _PaymentAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from BaseHourlyRate; neither setter copies into the other.
    ''' </summary>
    Public Property HourlyRate As Decimal
        Get
            Return _HourlyRate
        End Get
        Set(value As Decimal)
            _HourlyRate = value
        End Set
    End Property

    ''' <summary>
    ''' Not subtracted from MinutesWorked or HoursWorked by any code here.
    ''' </summary>
    Public Property BreakMinutes As Decimal
        Get
            Return _BreakMinutes
        End Get
        Set(value As Decimal)
            _BreakMinutes = value
        End Set
    End Property
End Class
