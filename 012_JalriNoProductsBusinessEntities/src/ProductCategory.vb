Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services
Imports System.Web.Services

<Serializable(), _
ScriptService()> _
Public Class ProductCategory
    Inherits BusinessEntity

#Region "Constructor"
    ''' <summary>
    ''' Serializers need this parameterless constructor to create instances.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Attributes"
    Protected _Code As String
    Protected _Name As String
    ''' <summary>
    ''' _ParentId is a plain Integer with no empty value, so it defaults to 0 until set.
    ''' </summary>
    Protected _ParentId As Integer
    ''' <summary>
    ''' _Children is a number, not a list of child categories.
    ''' </summary>
    Protected _Children As Integer
    ''' <summary>
    ''' Level, Children, FullCode and FullName are only stored values. Nothing in this class
    ''' updates them when ParentId, Code or Name change, so whoever sets one must keep the
    ''' others consistent.
    ''' </summary>
    Protected _Level As Integer
    Protected _FullCode As String
    Protected _FullName As String
    Protected _ProductCategoryTypeId As Integer
    ''' <summary>
    ''' Gets or sets the AllowEditChildren value.
    ''' </summary>
    Protected _AllowEditChildren As Boolean
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the Code value.
    ''' </summary>
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Name value.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the ParentId value.
    ''' </summary>
    Public Property ParentId() As Integer
        Get
            Return _ParentId
        End Get
        Set(ByVal value As Integer)
            _ParentId = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Children value.
    ''' </summary>
    Public Property Children() As Integer
        Get
            Return _Children
        End Get
        Set(ByVal value As Integer)
            _Children = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Level value.
    ''' </summary>
    Public Property Level() As Integer
        Get
            Return _Level
        End Get
        Set(ByVal value As Integer)
            _Level = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the FullCode value.
    ''' </summary>
    Public Property FullCode() As String
        Get
            Return _FullCode
        End Get
        Set(ByVal value As String)
            _FullCode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the FullName value.
    ''' </summary>
    Public Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(ByVal value As String)
            _FullName = value
        End Set
    End Property

    Public Property ProductCategoryTypeId() As Integer
        Get
            Return _ProductCategoryTypeId
        End Get
        Set(ByVal value As Integer)
            _ProductCategoryTypeId = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is only stored here. No member of this class reads it before Children or other
    ''' values change.
    ''' </summary>
    Public Property AllowEditChildren() As Boolean
        Get
            Return _AllowEditChildren
        End Get
        Set(ByVal value As Boolean)
            _AllowEditChildren = value
        End Set
    End Property

#End Region

End Class
