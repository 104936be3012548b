Public Enum AccountPayableAuditStatus

    ''' <summary>
    ''' All is -1, below the real statuses, which start at 0.
    ''' </summary>
    All = -1
    Audited = 0
    AuditedAndOpened = 1
    AuditedAndClosed = 2
    Pending = 3

End Enum
