' Summarizes one closed accounting month by year and month, its balance and who closed it when,
' with optional operating figures.
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class ThinAccountingMonthEndClosing
    Inherits BusinessEntity

    Public Property Year As Integer
    Public Property Month As Integer
    Public Property Balance As Decimal
    Public Property DateClosed As Date
    Public Property ClosedBy As String

    ''' <summary>
    ''' These figures are Nullable, so one not captured stays Nothing instead of reading as zero.
    ''' </summary>
    Public Property OperationalCost As Nullable(Of Decimal)
    Public Property Shrink As Nullable(Of Decimal)
    Public Property ShrinkPercentage As Nullable(Of Decimal)
    Public Property Sales As Nullable(Of Decimal)
    Public Property ThirdPartyPurchases As Nullable(Of Decimal)

End Class
