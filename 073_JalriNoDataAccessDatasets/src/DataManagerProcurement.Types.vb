' Declares enumerations for purchase and PO status filters and small value structures for cost,
' field-change and farm box records, nested in DataManagerProcurement.
Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Enumerations"
    Public Enum PurchaseStatus
        ''' <summary>
        ''' PurchaseStatus uses -1 for All while POStatus uses 0, so values of the two enums are not
        ''' interchangeable.
        ''' </summary>
        All = -1
        LabelsPrinted = 0
        NotLabelsPrinted = 1
        Accepted = 2
        NotAccepted = 3
    End Enum

    Public Enum POStatus
        All = 0
        Accepted = 1
        AcceptedClosed = 2
        AcceptedOpened = 3
        NotAccepted = 4
        PurchasesInInventory = 5
    End Enum
#End Region

#Region "Structures"
    Public Structure CostTypes
        Public Theoric As Single, Transfer As Single, Real As Single
    End Structure
    Public Structure OrderChanges
        Public FieldName As String, OldValue As String, NewValue As String, Product As String
    End Structure
    Public Structure FarmProductStatus
        Dim VendorCode As String, BoxesInAWB As Integer, BoxesInFarms As Integer
    End Structure

#End Region

End Class
