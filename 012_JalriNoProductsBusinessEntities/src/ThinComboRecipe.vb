' Pairs one Combo with one Recipe and an integer quantity; the constructor fills both references
' through the property setters so neither is Nothing on a new instance.
Imports JalriNo.Common.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinComboRecipe
    Inherits BusinessEntity

#Region "Properties"

    Protected _Combo As Combo
    Protected _Recipe As Recipe
    ''' <summary>
    ''' A plain count with no range check; it reads 0 until set.
    ''' </summary>
    Protected _Quantity As Integer

#End Region

#Region "Public Interface"
    Public Sub New()
        Me.Combo = New Combo()
        Me.Recipe = New Recipe()
    End Sub

    Public Property Combo() As Combo
        Get
            Return _Combo
        End Get
        Set(ByVal Value As Combo)
            _Combo = Value
        End Set
    End Property

    Public Property Recipe() As Recipe
        Get
            Return _Recipe
        End Get
        Set(ByVal Value As Recipe)
            _Recipe = Value
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Return _Quantity
        End Get
        Set(ByVal Value As Integer)
            _Quantity = Value
        End Set
    End Property

#End Region

End Class
