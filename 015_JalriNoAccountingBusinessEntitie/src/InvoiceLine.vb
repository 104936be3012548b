Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Invoice line.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class InvoiceLine
    Inherits ThinInvoiceLine

End Class
