''' <summary>
''' Groups counters for a physical inventory run with an open flag; BoxIdProcess starts as an empty
''' list and every count at 0.
''' </summary>
Public Class DataPhysicalInventory

    Public Property BoxIdProcess As New List(Of Integer)
    Public Property Pending As Integer
    Public Property InventoryOpen As Boolean
    Public Property Lost As Integer
    Public Property Skip As Integer
    Public Property Load As Integer
    Public Property Entry As Integer
    Public Property PendingCurrentInventory As Integer

End Class
