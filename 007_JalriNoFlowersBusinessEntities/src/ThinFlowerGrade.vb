' Describes a flower grade with a name, an active flag, a modification timestamp, an optional GUID
' and a list of grade codes; the constructor only sets the inherited _Id to -1.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlowerGrade
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlowerGrade
    Inherits GlobalBusinessEntity

    Protected _Name As String
    Protected _Active As Boolean
    ''' <summary>
    ''' This is a non-nullable DateTime, so an unset value reads as DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Protected _ModificationDate As DateTime
    ''' <summary>
    ''' The constructor does not create this list, so it is Nothing until assigned.
    ''' </summary>
    Protected _FlowerGradeCodes As List(Of FlowerGradeCode)
    ''' <summary>
    ''' Nullable GUID, so a grade may have none.
    ''' </summary>
    Protected _Identifier As Guid?

    Public Sub New()
        _Id = -1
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

    Public Property ModificationDate As DateTime
        Get
            Return _ModificationDate
        End Get
        Set(value As DateTime)
            _ModificationDate = value
        End Set
    End Property

    Public Property FlowerGradeCodes As List(Of FlowerGradeCode)
        Get
            Return _FlowerGradeCodes
        End Get
        Set(value As List(Of FlowerGradeCode))
            _FlowerGradeCodes = value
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
