' Holds a standing order request built on BusinessEntity: a customer, creation and modification
' times, a list of StandingOrderRequestLine objects, company and request type keys, reference, PO
' number, comments, tags, a version number, optional shipping and due day numbers and a flag for
' an edited proposal. The constructor sets the inherited Id to -1, creates the empty Lines list
' and sets Version to 0; the remaining fields keep their type defaults.
Imports JalriNo.Common.BusinessEntities
<Serializable()>
<System.Web.Script.Services.ScriptService()> _
Public Class StandingOrderRequest
    Inherits BusinessEntity

    Public Sub New()
        MyBase.Id = -1
        ' Lines is created here, so lines can be added to a new request without a Nothing check;
        ' the setter can still replace it.
        Me._Lines = New List(Of StandingOrderRequestLine)()
        Me._Version = 0
    End Sub
    ''' <summary>
    ''' Customer is Nothing until assigned, because neither the constructor nor the field
    ''' declaration sets it.
    ''' </summary>
    Protected _Customer As ThinCustomer
    Public Property Customer() As ThinCustomer
        Get
            Return Me._Customer
        End Get
        Set(ByVal value As ThinCustomer)
            Me._Customer = value
        End Set
    End Property

    ''' <summary>
    ''' CreationUtcDateTime is non-nullable and is not set here, so a new request holds
    ''' Date.MinValue; ModificationUtcDateTime is nullable and stays Nothing until assigned.
    ''' </summary>
    Protected _CreationUtcDateTime As Date
    Public Property CreationUtcDateTime() As Date
        Get
            Return Me._CreationUtcDateTime
        End Get
        Set(ByVal value As Date)
            Me._CreationUtcDateTime = value
        End Set
    End Property

    Protected _Lines As List(Of StandingOrderRequestLine)
    Public Property Lines() As List(Of StandingOrderRequestLine)
        Get
            Return Me._Lines
        End Get
        Set(ByVal value As List(Of StandingOrderRequestLine))
            Me._Lines = value
        End Set
    End Property

    Protected _CompanyId As Integer
    Public Property CompanyId() As Integer
        Get
            Return Me._CompanyId
        End Get
        Set(ByVal value As Integer)
            Me._CompanyId = value
        End Set
    End Property

    Protected _RequestTypeId As Integer
    Public Property RequestTypeId() As Integer
        Get
            Return Me._RequestTypeId
        End Get
        Set(ByVal value As Integer)
            Me._RequestTypeId = value
        End Set
    End Property

    Protected _Reference As String
    Public Property Reference() As String
        Get
            Return Me._Reference
        End Get
        Set(ByVal value As String)
            Me._Reference = value
        End Set
    End Property

    Protected _PONumber As String
    Public Property PONumber() As String
        Get
            Return Me._PONumber
        End Get
        Set(ByVal value As String)
            Me._PONumber = value
        End Set
    End Property

    Protected _ModificationUtcDateTime As Nullable(Of Date)
    Public Property ModificationUtcDateTime() As Nullable(Of Date)
        Get
            Return Me._ModificationUtcDateTime
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._ModificationUtcDateTime = value
        End Set
    End Property

    Protected _Comments As String
    Public Property Comments() As String
        Get
            Return Me._Comments
        End Get
        Set(ByVal value As String)
            Me._Comments = value
        End Set
    End Property

    Protected _Tags As String
    Public Property Tags() As String
        Get
            Return Me._Tags
        End Get
        Set(ByVal value As String)
            Me._Tags = value
        End Set
    End Property

    ''' <summary>
    ''' Version is set to 0 both by this initializer and again in the constructor, so every new
    ''' request starts at version 0.
    ''' </summary>
    Protected _Version As Integer = 0
    Public Property Version() As Integer
        Get
            Return Me._Version
        End Get
        Set(ByVal value As Integer)
            Me._Version = value
        End Set
    End Property

    ''' <summary>
    ''' ShippingDay and DueDay are nullable integers, so a request can leave either unset; no range
    ''' is checked here.
    ''' </summary>
    Protected _ShippingDay As Nullable(Of Integer)
    Public Property ShippingDay() As Nullable(Of Integer)
        Get
            Return Me._ShippingDay
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._ShippingDay = value
        End Set
    End Property

    Protected _DueDay As Nullable(Of Integer)
    Public Property DueDay() As Nullable(Of Integer)
        Get
            Return Me._DueDay
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._DueDay = value
        End Set
    End Property

    ''' <summary>
    ''' IsProposalEdited starts False and changes only when a caller sets it.
    ''' </summary>
    Protected _IsProposalEdited As Boolean
    Public Property IsProposalEdited() As Boolean
        Get
            Return Me._IsProposalEdited
        End Get
        Set(ByVal value As Boolean)
            Me._IsProposalEdited = value
        End Set
    End Property
End Class
