' Holds the text fields of a UPC label: number, name, pull date and its title, retail price,
' comments, an alternative name and an extra text line. Every value is a String, including the
' date and price, so no parsing or formatting happens here.
Imports JalriNo.Common.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class UPCLabel
    Inherits BusinessEntity

#Region "Properties"

    Protected _Number As String
    Protected _Name As String
    ''' <summary>
    ''' Kept as free text; no date format or validity check is applied.
    ''' </summary>
    Protected _PullDate As String
    ''' <summary>
    ''' Also free text, so any characters the caller supplies are stored as given.
    ''' </summary>
    Protected _RetailPrice As String
    Protected _Comments As String
    Protected _AlternativeUPCName As String
    Protected _PullDateTitle As String
    Protected _UPCText1 As String

#End Region

#Region "Public Interface"

    Public Sub New()
        ' Each field is set to an empty string through its property, so a new label returns no
        ' Nothing values and callers can join its fields without Nothing checks until something
        ' else is assigned.
        Me.Number = ""
        Me.Name = ""
        Me.PullDate = ""
        Me.RetailPrice = ""
        Me.Comments = ""
        Me.AlternativeUPCName = ""
        Me.PullDateTitle = ""
        Me.UPCText1 = ""
    End Sub

    Public Property Number() As String
        Get
            Return _Number
        End Get
        Set(ByVal value As String)
            _Number = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = Value
        End Set
    End Property

    Public Property PullDate() As String
        Get
            Return _PullDate
        End Get
        Set(ByVal value As String)
            _PullDate = Value
        End Set
    End Property
    Public Property RetailPrice() As String
        Get
            Return _RetailPrice
        End Get
        Set(ByVal value As String)
            _RetailPrice = Value
        End Set
    End Property
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = Value
        End Set
    End Property

    Public Property AlternativeUPCName() As String
        Get
            Return _AlternativeUPCName
        End Get
        Set(ByVal value As String)
            _AlternativeUPCName = Value
        End Set
    End Property

    Public Property PullDateTitle() As String
        Get
            Return Me._PullDateTitle
        End Get
        Set(ByVal value As String)
            Me._PullDateTitle = value
        End Set
    End Property

    Public Property UPCText1() As String
        Get
            Return _UPCText1
        End Get
        Set(ByVal value As String)
            _UPCText1 = value
        End Set
    End Property

#End Region

End Class
