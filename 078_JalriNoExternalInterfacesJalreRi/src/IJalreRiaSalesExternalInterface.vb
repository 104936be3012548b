''' <summary>
''' Implemented by JalreRiaSQLSalesExternalInterfaces, which reads pending orders and saves them.
''' </summary>
Public Interface IJalreRiaSalesExternalInterface
#Region "Methods Declaration"
    Sub ImportPrebookOrders()
#End Region
End Interface
