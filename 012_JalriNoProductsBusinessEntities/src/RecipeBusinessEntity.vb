' Plain data holders for recipe properties. A RecipeProperty describes a named, typed field with
' an optional maximum length and a list of allowed options. Each RecipePropertyOption is a
' text/value pair tagged with a property id. A RecipePropertyValue binds one property to a recipe
' id, with a string value and a sequence number. The classes hold no logic and only store what
' callers assign, but their constructors create the nested list or object so callers can use it
' without a Nothing check.
Imports System.Collections.Generic

Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.General.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class RecipeProperty
    Inherits BusinessEntity
#Region "Properties"
    Protected _Name As String
    Protected _DataType As String
    ''' <summary>
    ''' Created empty in the constructor so options can be added at once; the setter can still
    ''' replace it with another list or with Nothing.
    ''' </summary>
    Protected _RecipePropertyOptions As List(Of RecipePropertyOption)
    ''' <summary>
    ''' Nothing means no maximum was set; nothing here checks any value against it.
    ''' </summary>
    Protected _MaxLength As Nullable(Of Integer)
#End Region
#Region "Public Interface"
    Public Sub New()
        Me._RecipePropertyOptions = New List(Of RecipePropertyOption)
    End Sub
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = Value
        End Set
    End Property
    Public Property DataType() As String
        Get
            Return Me._DataType
        End Get
        Set(ByVal value As String)
            Me._DataType = Value
        End Set
    End Property
    Public Property RecipePropertyOptions() As List(Of RecipePropertyOption)
        Get
            Return Me._RecipePropertyOptions
        End Get
        Set(ByVal value As List(Of RecipePropertyOption))
            Me._RecipePropertyOptions = value
        End Set
    End Property
    Public Property MaxLength() As Nullable(Of Integer)
        Get
            Return Me._MaxLength
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._MaxLength = Value
        End Set
    End Property
#End Region
End Class
<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class RecipePropertyOption
    Inherits BusinessEntity
#Region "Properties"
    ''' <summary>
    ''' An option points back to its property only through this integer; nothing here keeps it in
    ''' step with the list that holds the option.
    ''' </summary>
    Protected _RecipePropertyId As Integer
    Protected _Text As String
    Protected _Value As String
#End Region
#Region "Public Interface"
    Public Sub New()
    End Sub
    Public Property RecipePropertyId() As Integer
        Get
            Return Me._RecipePropertyId
        End Get
        Set(ByVal value As Integer)
            Me._RecipePropertyId = Value
        End Set
    End Property
    Public Property Text() As String
        Get
            Return Me._Text
        End Get
        Set(ByVal value As String)
            Me._Text = Value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set(ByVal value As String)
            ' VB names are case-insensitive, so Value here is the setter's parameter, not the
            ' property, and the assignment does not recurse.
            Me._Value = Value
        End Set
    End Property
#End Region
End Class
<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class RecipePropertyValue
    Inherits BusinessEntity
#Region "Properties"
    Protected _SequenceNumber As Integer
    Protected _RecipeId As Integer
    Protected _RecipeProperty As RecipeProperty
    ''' <summary>
    ''' Kept as a String whatever the property's DataType says; no conversion and no MaxLength check
    ''' happen here.
    ''' </summary>
    Protected _Value As String
#End Region
#Region "Public Interface"
    Public Sub New()
        ' A fresh RecipeProperty lets callers read RecipeProperty.Name and its other members
        ' before a real property is assigned.
        Me._RecipeProperty = New RecipeProperty
    End Sub
    Public Property SequenceNumber() As Integer
        Get
            Return Me._SequenceNumber
        End Get
        Set(ByVal value As Integer)
            Me._SequenceNumber = Value
        End Set
    End Property
    Public Property RecipeId() As Integer
        Get
            Return Me._RecipeId
        End Get
        Set(ByVal value As Integer)
            Me._RecipeId = Value
        End Set
    End Property
    Public Property RecipeProperty() As RecipeProperty
        Get
            Return Me._RecipeProperty
        End Get
        Set(ByVal value As RecipeProperty)
            Me._RecipeProperty = Value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set(ByVal value As String)
            Me._Value = value
        End Set
    End Property
#End Region
End Class
