Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlowerRecipe
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlowerRecipe
    Inherits BusinessEntity

    ''' <summary>
    ''' This class declares no members, so everything it carries comes from BusinessEntity.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
