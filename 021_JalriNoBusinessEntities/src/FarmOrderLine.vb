' Adds only a constructor over ThinFarmOrderLine, so all data comes from that base type.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class FarmOrderLine
    Inherits ThinFarmOrderLine

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
