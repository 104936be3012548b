Namespace Global.JalriNo.Common.Enums

    ''' <summary>
    ''' Relationship of a sale order to the orders derived from it; 0 (no member) means none.
    ''' </summary>
    Public Enum SaleOrderRelationShipMode
        Primary = 1
    End Enum

End Namespace
