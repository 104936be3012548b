Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Break within an employee's daily time attendance.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class TimeAttendanceBreak
    Inherits BusinessEntity

    Public Property Start As Date?
    Public Property Finish As Date?

End Class
