' Describes a flower color with a name, a code, an active flag, an optional GUID identifier, a
' list of color codes and a category. The constructor sets the inherited _Id to -1 and creates an
' empty category, so FlowerColorCategory is non-null on a new instance.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlowerColor
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlowerColor
    Inherits GlobalBusinessEntity

    Protected _Name As String
    Protected _Active As Boolean
    Protected _Code As String
    ''' <summary>
    ''' The constructor does not create this list, so it stays Nothing until a caller assigns one;
    ''' check it before iterating.
    ''' </summary>
    Protected _FlowerColorCodes As List(Of FlowerColorCode)
    Protected _FlowerColorCategory As FlowerColorCategory
    ''' <summary>
    ''' Nullable, so a color can exist with no GUID; HasValue tells whether one was set.
    ''' </summary>
    Protected _Identifier As Guid?

    Public Sub New()
        _Id = -1
        FlowerColorCategory = New FlowerColorCategory
    End Sub

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
        End Set
    End Property

    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Public Property FlowerColorCodes As List(Of FlowerColorCode)
        Get
            Return _FlowerColorCodes
        End Get
        Set(value As List(Of FlowerColorCode))
            _FlowerColorCodes = value
        End Set
    End Property

    Public Property FlowerColorCategory As FlowerColorCategory
        Get
            Return _FlowerColorCategory
        End Get
        Set(value As FlowerColorCategory)
            _FlowerColorCategory = value
        End Set
    End Property

    Public Property Identifier As Guid?
        Get
            Return _Identifier
        End Get
        Set(value As Guid?)
            _Identifier = value
        End Set
    End Property
End Class
