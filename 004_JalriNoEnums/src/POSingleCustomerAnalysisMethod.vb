Public Enum POSingleCustomerAnalysisMethod
    All = 0
    ''' <summary>
    ''' Continues from All = 0: Assigned_Only is 1, Assigned_Or_Not_Assigned 2.
    ''' </summary>
    Assigned_Only
    Assigned_Or_Not_Assigned
End Enum
