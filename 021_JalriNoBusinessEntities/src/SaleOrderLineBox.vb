' Describes a box on a sale order line and the hardgoods packed into it. SaleOrderLineBox holds
' the line id, the box and size codes and a list of SaleOrderLineBoxHardgood rows. Each of those
' rows points back to its box through SaleOrderLineBoxId and references a ThinHardgood, with a
' quantity and free text. No constructor is declared, so the hardgood list starts as Nothing and
' must be assigned before items are added.
Imports System.ComponentModel.DataAnnotations
Imports JalriNo.Hardgoods.BusinessEntities

<Serializable>
<ScriptService>
Public Class SaleOrderLineBox : Inherits Common.BusinessEntities.BusinessEntity

    Protected _LineId As Integer
    Public Property LineId As Integer
        Get
            Return _LineId
        End Get
        Set(value As Integer)
            _LineId = value
        End Set
    End Property

    Protected _BoxCode As String
    Public Property BoxCode As String
        Get
            Return _BoxCode
        End Get
        Set(value As String)
            _BoxCode = value
        End Set
    End Property

    Protected _BoxSizeCode As String
    Public Property BoxSizeCode As String
        Get
            Return _BoxSizeCode
        End Get
        Set(value As String)
            _BoxSizeCode = value
        End Set
    End Property

    Protected _SaleOrderLineBoxHardgoods As List(Of SaleOrderLineBoxHardgood)
    Public Property SaleOrderLineBoxHardgoods As List(Of SaleOrderLineBoxHardgood)
        Get
            Return _SaleOrderLineBoxHardgoods
        End Get
        Set(value As List(Of SaleOrderLineBoxHardgood))
            _SaleOrderLineBoxHardgoods = value
        End Set
    End Property

End Class

<Serializable>
<ScriptService>
Public Class SaleOrderLineBoxHardgood : Inherits Common.BusinessEntities.BusinessEntity

    Protected _SaleOrderLineBoxId As Integer
    Public Property SaleOrderLineBoxId As Integer
        Get
            Return _SaleOrderLineBoxId
        End Get
        Set(value As Integer)
            _SaleOrderLineBoxId = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a reference to a ThinHardgood, which is Nothing until assigned.
    ''' </summary>
    Protected _Hardgood As ThinHardgood
    Public Property Hardgood As ThinHardgood
        Get
            Return _Hardgood
        End Get
        Set(value As ThinHardgood)
            _Hardgood = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal, so fractional quantities such as 2.5 are kept exactly.
    ''' </summary>
    Protected _Quantity As Decimal
    Public Property Quantity As Decimal
        Get
            Return _Quantity
        End Get
        Set(value As Decimal)
            _Quantity = value
        End Set
    End Property

    Protected _AdditionalText As String
    Public Property AdditionalText As String
        Get
            Return _AdditionalText
        End Get
        Set(value As String)
            _AdditionalText = value
        End Set
    End Property

End Class
