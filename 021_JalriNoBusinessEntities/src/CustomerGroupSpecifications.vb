' Groups per-customer-group settings for pull dates, two transit times and a list of product
' types. Unlike most entities here it does not inherit BusinessEntity, so it has none of that base
' class's members.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
<Serializable()>
<ScriptService()>
Public Class CustomerGroupSpecifications

    Protected _PullDateTitle As String
    Public Property PullDateTitle() As String
        Get
            Return _PullDateTitle
        End Get
        Set(ByVal value As String)
            _PullDateTitle = value
        End Set
    End Property
    ''' <summary>
    ''' The format is kept only as text. Nothing here applies it to PullDate, which is also stored
    ''' as a plain string.
    ''' </summary>
    Protected _PullDateFormat As String
    Public Property PullDateFormat() As String
        Get
            Return _PullDateFormat
        End Get
        Set(ByVal value As String)
            _PullDateFormat = value
        End Set
    End Property


    ''' <summary>
    ''' Both transit times are plain integers that default to 0, with no unit or range enforced
    ''' here.
    ''' </summary>
    Protected _TransitTime1 As Integer
    Public Property TransitTime1() As Integer
        Get
            Return _TransitTime1
        End Get
        Set(ByVal value As Integer)
            _TransitTime1 = value
        End Set
    End Property

    Protected _TransitTime2 As Integer
    Public Property TransitTime2() As Integer
        Get
            Return _TransitTime2
        End Get
        Set(ByVal value As Integer)
            _TransitTime2 = value
        End Set
    End Property

    ''' <summary>
    ''' Initialized to an empty list so callers can add items without a null check, though the
    ''' setter still accepts Nothing.
    ''' </summary>
    Protected _ProductTypes As New List(Of ProductType)
    Public Property ProductTypes() As List(Of ProductType)
        Get
            Return _ProductTypes
        End Get
        Set(ByVal value As List(Of ProductType))
            _ProductTypes = value
        End Set
    End Property

    'Depend on calculation method
    Protected _PullDate As String
    Public Property PullDate() As String
        Get
            Return _PullDate
        End Get
        Set(ByVal value As String)
            _PullDate = value
        End Set
    End Property
End Class
