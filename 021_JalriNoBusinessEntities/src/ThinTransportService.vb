Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Transport service a carrier offers.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ThinTransportService
    Inherits BusinessEntity

    Public Property Name As String

End Class
