Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Carrier.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class Carrier
    Inherits ThinCarrier

End Class
