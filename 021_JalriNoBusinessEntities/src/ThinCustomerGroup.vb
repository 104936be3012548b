' Describes a customer group: name, account number, pull-date settings, a list of variance days, a
' product-getting mode and allocation settings. The older members wrap protected fields that
' derived classes can reach directly. The last two are auto-properties whose hidden backing fields
' are private to this class. None of the accessors checks or converts its value.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums

<Serializable()>
<ScriptService()>
Public Class ThinCustomerGroup
    Inherits JalriNo.Common.BusinessEntities.GlobalBusinessEntity


    Protected _Name As String
    Protected _PullDateType As Integer
    Protected _PullDateTitle As String
    Protected _PullDateFormat As String
    ''' <summary>
    ''' Starts as an empty list, so VarianceDays can be iterated on a new group; assigning Nothing
    ''' through the setter removes that guarantee.
    ''' </summary>
    Protected _VarianceDays As New List(Of Integer)
    Protected _AccountNumber As String
    ''' <summary>
    ''' No initializer, so the mode starts at the enum member whose value is 0.
    ''' </summary>
    Protected _ProductGettingMode As Enums.ProductGettingMode


    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property PullDateType As Integer
        Get
            Return _PullDateType
        End Get
        Set(ByVal value As Integer)
            _PullDateType = value
        End Set
    End Property

    Public Property PullDateTitle As String
        Get
            Return _PullDateTitle
        End Get
        Set(ByVal value As String)
            _PullDateTitle = value
        End Set
    End Property

    Public Property PullDateFormat As String
        Get
            Return _PullDateFormat
        End Get
        Set(ByVal value As String)
            _PullDateFormat = value
        End Set
    End Property

    Public Property VarianceDays As List(Of Integer)
        Get
            Return _VarianceDays
        End Get
        Set(ByVal value As List(Of Integer))
            _VarianceDays = value
        End Set
    End Property

    Public Property AccountNumber As String
        Get
            Return _AccountNumber
        End Get
        Set(value As String)
            _AccountNumber = value
        End Set
    End Property

    Public Property ProductGettingMode As Enums.ProductGettingMode
        Get
            Return _ProductGettingMode
        End Get
        Set(value As Enums.ProductGettingMode)
            _ProductGettingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no allocation manager id is stored; check HasValue before reading Value, which
    ''' throws on Nothing.
    ''' </summary>
    Public Property AllocationManagerId As Integer?


    ''' <summary>
    ''' Starts False, and nothing in this class derives it from other members.
    ''' </summary>
    Public Property HasAllocationSubGroups As Boolean = False


End Class
