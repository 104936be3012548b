Imports System
Imports System.Web.Script.Services

''' <summary>
''' All members come from ThinState, including Id starting at -1.
''' </summary>
<Serializable()> _
<ScriptService()> _
Public Class State
    Inherits ThinState

End Class
