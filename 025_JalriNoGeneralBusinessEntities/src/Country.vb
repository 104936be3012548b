' Adds nothing to ThinCountry, so new instances also start with _Id set to -1.
Imports System
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class Country
    Inherits ThinCountry

End Class
