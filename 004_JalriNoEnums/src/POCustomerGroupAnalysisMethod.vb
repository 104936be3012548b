Public Enum POCustomerGroupAnalysisMethod
    ''' <summary>
    ''' Implicit values: All_In_Group is 0, the next member 1.
    ''' </summary>
    All_In_Group
    All_In_Group_Or_Not_Assigned
End Enum
