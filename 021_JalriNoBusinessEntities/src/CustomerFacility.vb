' Adds only a constructor over ThinCustomerFacility, so all its data and behaviour come from that
' base type.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class CustomerFacility
    Inherits ThinCustomerFacility

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
