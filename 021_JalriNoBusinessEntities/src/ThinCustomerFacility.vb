' Links a customer to a facility for a date range, with an integer object-state value, as a
' serializable BusinessEntity.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class ThinCustomerFacility
    Inherits BusinessEntity

    Protected _FacilityId As Integer
    Public Property FacilityId() As Integer
        Get
            Return _FacilityId
        End Get
        Set(ByVal value As Integer)
            _FacilityId = value
        End Set
    End Property
    Protected _CustomerId As Integer
    Public Property CustomerId() As Integer
        Get
            Return _CustomerId
        End Get
        Set(ByVal value As Integer)
            _CustomerId = value
        End Set
    End Property
    ''' <summary>
    ''' DateFrom and DateTo are non-nullable, so unset values read as Date.MinValue. Nothing here
    ''' checks that DateFrom is not after DateTo.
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
    ''' <summary>
    ''' A plain Integer that defaults to 0. No code here assigns or interprets it.
    ''' </summary>
    Protected _ObjectState As Integer
    Public Property ObjectState() As Integer
        Get
            Return _ObjectState
        End Get
        Set(ByVal value As Integer)
            _ObjectState = value
        End Set
    End Property

    ''' <summary>
    ''' Calls the BusinessEntity constructor explicitly, which matches the implicit default and adds
    ''' no setup.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
End Class
