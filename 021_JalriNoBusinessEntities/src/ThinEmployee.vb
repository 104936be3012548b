Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Employee summary: name, city, social security number and salary (the hourly rate on work orders).
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ThinEmployee
    Inherits BusinessEntity

    Public Property Name As String
    Public Property Salary As Decimal
    Public Property SalaryTypeId As Integer
    Public Property City As String
    Public Property SocialSecurity As String

End Class
