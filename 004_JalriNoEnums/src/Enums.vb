''' <summary>
''' Option enums for grouping aging and statements, choosing packing list identifiers, and filtering
''' lines.
''' </summary>
Public Enum GroupAReAgingBy
    ShipTo
    BillTo
End Enum

Public Enum GroupAReStatementsBy
    ShipTo
    BillTo
    ''' <summary>
    ''' The explicit 2 follows BillTo's implicit 1, so numbering stays consecutive.
    ''' </summary>
    CustomerId = 2
End Enum

Public Enum PackingListType
    BoxId
    PalletId
End Enum

Public Enum TypeLineFarmLines
    ''' <summary>
    ''' No member has the value 0, which is this enum's default.
    ''' </summary>
    All = -1
    ThirdPartyOnly = 1
End Enum
