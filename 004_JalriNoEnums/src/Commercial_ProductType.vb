''' <summary>
''' Inventory a box belongs to: the flowers inventory, the products inventory or the farm harvest
''' (post-harvest reception packs).
''' </summary>
Public Enum Commercial_ProductType
    Flowers = 0
    Products = 1
    FarmHarvest = 2
End Enum
