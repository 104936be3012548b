' Groups the codes identifying one box with an [Event] and a list of [Property] items; Properties
' starts as Nothing, not an empty list.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Public Class UniqueCodeBox

    Public Property Usda As String
    Public Property MasterGuide As String
    Public Property Invoice As String
    Public Property InventoryItemId As String
    Public Property [Event] As [Event]
    Public Property Properties As List(Of [Property])

End Class
