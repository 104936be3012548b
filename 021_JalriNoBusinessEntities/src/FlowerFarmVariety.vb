' Adds only a constructor over ThinFlowerFarmVariety; its data comes from that base type.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class FlowerFarmVariety
    Inherits ThinFlowerFarmVariety

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
