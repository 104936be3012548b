' Extends ThinCoolerWorkOrderLine with a list of ThinPackageDeliveryLine children and a helper
' that copies one work order line id onto every child currently in that list.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services

<ScriptService>
<Serializable>
Public Class CoolerWorkOrderLine
    Inherits ThinCoolerWorkOrderLine

#Region "Members"
    Protected _PackageDeliveryLines As List(Of ThinPackageDeliveryLine)
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Starting with an empty list lets callers add lines and call SetCoolerWorkOrderLineId
        ' without a null check; the PackageDeliveryLines setter can still replace it with another
        ' list or with Nothing.
        _PackageDeliveryLines = New List(Of ThinPackageDeliveryLine)
    End Sub
#End Region

#Region "Properties"

    Public Property PackageDeliveryLines As List(Of ThinPackageDeliveryLine)
        Get
            Return _PackageDeliveryLines
        End Get
        Set(ByVal Value As List(Of ThinPackageDeliveryLine))
            _PackageDeliveryLines = Value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Overwrites CoolerWorkOrderLineId on each line currently in the list; an empty list is a
    ''' no-op, lines added afterwards keep their own value, and a Nothing list makes the For Each
    ''' throw.
    ''' </summary>
    Sub SetCoolerWorkOrderLineId(CoolerWorkOrderLineId As Integer)
        For Each line In _PackageDeliveryLines
            line.CoolerWorkOrderLineId = CoolerWorkOrderLineId
        Next
    End Sub
#End Region
End Class
