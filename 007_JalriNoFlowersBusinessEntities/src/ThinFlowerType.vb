' Describes a flower type with its name, active and discontinued flags, bunch sizing, a
' variety-level flag, plant cycle life, type codes and an optional GUID. The constructor sets the
' inherited _Id to -1 and explicitly clears Discontinued. Active is exposed as text but stored as
' a Boolean, so values pass through CStr and CBool on each access.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlowerType
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlowerType
    Inherits GlobalBusinessEntity

    Protected _Name As String
    Protected _Active As Boolean
    ''' <summary>
    ''' Stems and grams per bunch are nullable Decimals, so either can be absent independently of
    ''' the other.
    ''' </summary>
    Protected _StemsPerBunch As Nullable(Of Decimal)
    Protected _GramsPerBunch As Nullable(Of Decimal)
    Protected _Discontinued As Boolean
    Protected _VarietyLevel As Boolean
    ''' <summary>
    ''' The constructor does not create this list, so it is Nothing until assigned.
    ''' </summary>
    Protected _FlowerTypeCodes As List(Of FlowerTypeCode)
    Protected _PlantCycleLife As Integer
    Protected _Identifier As Nullable(Of Guid)

    Public Sub New()
        _Id = -1
        _Discontinued = False
    End Sub

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns "True" or "False" from CStr. The setter uses CBool, which accepts those
    ''' words and numeric strings such as "0" (False) or "1" (True), and throws InvalidCastException
    ''' for other text such as "yes".
    ''' </summary>
    Public Property Active As String
        Get
            Return CStr(_Active)
        End Get
        Set(value As String)
            _Active = CBool(value)
        End Set
    End Property

    Public Property StemsPerBunch As Nullable(Of Decimal)
        Get
            Return _StemsPerBunch
        End Get
        Set(value As Nullable(Of Decimal))
            _StemsPerBunch = value
        End Set
    End Property

    Public Property GramsPerBunch As Nullable(Of Decimal)
        Get
            Return _GramsPerBunch
        End Get
        Set(value As Nullable(Of Decimal))
            _GramsPerBunch = value
        End Set
    End Property

    Public Property Discontinued As Boolean
        Get
            Return _Discontinued
        End Get
        Set(value As Boolean)
            _Discontinued = value
        End Set
    End Property

    Public Property VarietyLevel As Boolean
        Get
            Return _VarietyLevel
        End Get
        Set(value As Boolean)
            _VarietyLevel = value
        End Set
    End Property

    Public Property FlowerTypeCodes As List(Of FlowerTypeCode)
        Get
            Return _FlowerTypeCodes
        End Get
        Set(value As List(Of FlowerTypeCode))
            _FlowerTypeCodes = value
        End Set
    End Property

    Public Property PlantCycleLife As Integer
        Get
            Return _PlantCycleLife
        End Get
        Set(value As Integer)
            _PlantCycleLife = value
        End Set
    End Property

    Public Property Identifier As Nullable(Of Guid)
        Get
            Return _Identifier
        End Get
        Set(value As Nullable(Of Guid))
            _Identifier = value
        End Set
    End Property
End Class
