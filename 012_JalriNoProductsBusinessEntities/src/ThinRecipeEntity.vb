' ThinRecipe is a ThinProduct with nothing added. ThinRecipeComponent is a standalone line that
' ties a Recipe to a quantity, a sequence label and a list of combo box sizes; it declares no base
' class, so it carries none of BusinessEntity's members.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities

<Serializable(), System.Web.Script.Services.ScriptService()> _
Public Class ThinRecipe
    Inherits ThinProduct

#Region "Public Interface"
    ''' <summary>
    ''' The empty constructor still runs ThinProduct's constructor, so a new recipe gets the same
    ''' prebuilt box, season, collection and category and a ParentId of -1.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

End Class

<Serializable(), _
 System.Web.Script.Services.ScriptService(), _
 System.Xml.Serialization.XmlInclude(GetType(ThinRecipeComponent))> _
Public Class ThinRecipeComponent

#Region "Properties"
    Protected _Recipe As Recipe
    Protected _Quantity As Integer
    ''' <summary>
    ''' A String here, unlike the Integer sequence number on RecipePropertyValue.
    ''' </summary>
    Protected _SequenceNumber As String
    Protected _ComboRecipeBoxSizes As List(Of ComboRecipeBoxSize)
#End Region

#Region "Public Interface"
    Public Sub New()
        Recipe = New Recipe
        SequenceNumber = Nothing
        ' Starts as an empty list so box sizes can be added without a Nothing check.
        ComboRecipeBoxSizes = New List(Of ComboRecipeBoxSize)
    End Sub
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
    Public Property SequenceNumber() As String
        Get
            Return _SequenceNumber
        End Get
        Set(ByVal Value As String)
            _SequenceNumber = Value
        End Set
    End Property
    Public Property ComboRecipeBoxSizes() As List(Of ComboRecipeBoxSize)
        Get
            Return _ComboRecipeBoxSizes
        End Get
        Set(ByVal Value As List(Of ComboRecipeBoxSize))
            _ComboRecipeBoxSizes = Value
        End Set
    End Property
#End Region
End Class
