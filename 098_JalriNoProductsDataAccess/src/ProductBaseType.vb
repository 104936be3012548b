''' <summary>
''' The base product types that GetProductTypes lists, by their ids: 0=>BQ, 1=>BR, 2=>AR, 3=>CB,
''' 4=>BK. DBManagerProducts and the JalreRia products interface use it.
''' </summary>
Public Enum ProductBaseType
    MixBouquet = 0
    RoseBouquet = 1
    Arragement = 2
    ConsumerBunch = 3
    Bulk = 4
End Enum
