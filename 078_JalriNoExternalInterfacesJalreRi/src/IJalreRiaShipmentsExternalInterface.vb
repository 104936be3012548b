' Contract for exporting an order shipment's lines and returning the resulting shipment, and for
' reading AWB numbers from a named file in a folder.
Imports JalriNo.BusinessEntities

Public Interface IJalreRiaShipmentsExternalInterface
#Region "Methods Declaration"
    Function ExportOrderShipmentLines(ByVal OrderShipment As ThinOrderShipment) As ThinOrderShipment
    Sub ReadAWBNumbers(ByVal Path As String, ByVal FileName As String)
#End Region
End Interface
