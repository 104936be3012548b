Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' One selectable option of a combo property.
''' </summary>
<Serializable()> _
<ScriptService()> _
Public Class ComboPropertyOption
    Inherits BusinessEntity

End Class
