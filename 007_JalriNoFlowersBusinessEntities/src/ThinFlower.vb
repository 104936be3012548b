' Holds one flower as a combination of type, grade, color and variety records, plus an integration
' code and two flags, and builds a display name from those parts. The constructor fills each of
' the four parts with a fresh object, so they start non-null; callers may later replace them,
' including with Nothing. CompleteName reads the four parts each time it is requested, so it
' reflects whatever parts are assigned at that moment and is not kept in a field.
Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlower
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlower
    Inherits GlobalBusinessEntity

    Protected _Type As ThinFlowerType
    Protected _Color As ThinFlowerColor
    Protected _Grade As ThinFlowerGrade
    Protected _Variety As ThinFlowerVariety
    Protected _IntegrationCode As String
    Protected _Active As Boolean
    Protected _VarietyLevel As Boolean

    ''' <summary>
    ''' Creating the four parts up front lets code set values such as Flower.Type.Name on a new
    ''' instance without first creating the part.
    ''' </summary>
    Public Sub New()
        _Type = New ThinFlowerType
        _Color = New ThinFlowerColor
        _Grade = New ThinFlowerGrade
        _Variety = New ThinFlowerVariety
    End Sub

    Public Property Type As ThinFlowerType
        Get
            Return _Type
        End Get
        Set(value As ThinFlowerType)
            _Type = value
        End Set
    End Property

    Public Property Color As ThinFlowerColor
        Get
            Return _Color
        End Get
        Set(value As ThinFlowerColor)
            _Color = value
        End Set
    End Property

    Public Property Grade As ThinFlowerGrade
        Get
            Return _Grade
        End Get
        Set(value As ThinFlowerGrade)
            _Grade = value
        End Set
    End Property

    Public Property Variety As ThinFlowerVariety
        Get
            Return _Variety
        End Get
        Set(value As ThinFlowerVariety)
            _Variety = value
        End Set
    End Property

    Public Property IntegrationCode As String
        Get
            Return _IntegrationCode
        End Get
        Set(value As String)
            _IntegrationCode = value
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

    ''' <summary>
    ''' Starts from the trimmed type name, then adds the grade, color and variety names in that
    ''' order. Each name is added after one space only when it is non-null, not blank after
    ''' trimming, and not exactly "-". For example, type " Rose ", grade "50cm", color "-" and
    ''' variety "Freedom" give "Rose 50cm Freedom".
    ''' </summary>
    Public Property CompleteName As String
        Get
            Dim fullName As String = Type.Name.Trim

            'Agregamos el grado
            If Not Grade Is Nothing AndAlso Not Grade.Name Is Nothing Then
                If Not String.IsNullOrEmpty(Grade.Name.Trim) AndAlso Grade.Name.Trim <> "-" Then fullName += " " & Grade.Name.Trim
            End If

            'Agregamos el color
            If Not Color Is Nothing AndAlso Not Color.Name Is Nothing Then
                If Not String.IsNullOrEmpty(Color.Name.Trim) AndAlso Color.Name.Trim <> "-" Then fullName += " " & Color.Name.Trim
            End If

            'Agregamos la variedad
            If Not Variety Is Nothing AndAlso Not Variety.Name Is Nothing Then
                If Not String.IsNullOrEmpty(Variety.Name.Trim) AndAlso Variety.Name.Trim <> "-" Then fullName += " " & Variety.Name.Trim
            End If

            Return fullName.Trim
        End Get
        Set(value As String)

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
End Class
