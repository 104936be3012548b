Public Enum ProductionWorkOrderTrackingEventTypes
    ''' <summary>
    ''' Implicit values 0 to 3 in declaration order; reordering changes them.
    ''' </summary>
    InProcess
    Break
    Finish
    IsManualToFinish
End Enum
