
Partial Public Class JalriNoLocalization
    
    Public Shared ReadOnly Property Pleaseclickonthefollowinglinktoresetyourpassword() As String
        Get
            Return ResourceManager.GetString("Pleaseclickonthefollowinglinktoresetyourpassword", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseEnterAValidFilterFor() As String
        Get
            Return ResourceManager.GetString("PleaseEnterAValidFilterFor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseEnterTheBOMNumber() As String
        Get
            Return ResourceManager.GetString("PleaseEnterTheBOMNumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseFinalizeInventory() As String
        Get
            Return ResourceManager.GetString("PleaseFinalizeInventory", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseSaveChanges() As String
        Get
            Return ResourceManager.GetString("PleaseSaveChanges", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseSelect() As String
        Get
            Return ResourceManager.GetString("PleaseSelect", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseSelectAMOO() As String
        Get
            Return ResourceManager.GetString("PleaseSelectAMOO", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseTryAgain() As String
        Get
            Return ResourceManager.GetString("PleaseTryAgain", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PleaseWait() As String
        Get
            Return ResourceManager.GetString("PleaseWait", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PMG() As String
        Get
            Return ResourceManager.GetString("PMG", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PO() As String
        Get
            Return ResourceManager.GetString("PO", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PO_Bulk() As String
        Get
            Return ResourceManager.GetString("PO_Bulk", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PO_Error_Message() As String
        Get
            Return ResourceManager.GetString("PO_Error_Message", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PO_NoSelected() As String
        Get
            Return ResourceManager.GetString("PO_NoSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PO_Product() As String
        Get
            Return ResourceManager.GetString("PO_Product", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PODocumentFormat() As String
        Get
            Return ResourceManager.GetString("PODocumentFormat", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PONo() As String
        Get
            Return ResourceManager.GetString("PONo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PONumber() As String
        Get
            Return ResourceManager.GetString("PONumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PostHarvest() As String
        Get
            Return ResourceManager.GetString("PostHarvest", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property POToFile() As String
        Get
            Return ResourceManager.GetString("POToFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property POType() As String
        Get
            Return ResourceManager.GetString("POType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ppp() As String
        Get
            Return ResourceManager.GetString("ppp", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreasignmentRejectConfirm() As String
        Get
            Return ResourceManager.GetString("PreasignmentRejectConfirm", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Preassign() As String
        Get
            Return ResourceManager.GetString("Preassign", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignAll() As String
        Get
            Return ResourceManager.GetString("PreassignAll", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentAcceptConfirm() As String
        Get
            Return ResourceManager.GetString("PreassignmentAcceptConfirm", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentAssignFailed() As String
        Get
            Return ResourceManager.GetString("PreassignmentAssignFailed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentAssignOK() As String
        Get
            Return ResourceManager.GetString("PreassignmentAssignOK", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentCardDetail() As String
        Get
            Return ResourceManager.GetString("PreassignmentCardDetail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentConfirmation() As String
        Get
            Return ResourceManager.GetString("PreassignmentConfirmation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentCurrentExecutions() As String
        Get
            Return ResourceManager.GetString("PreassignmentCurrentExecutions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDateValidation() As String
        Get
            Return ResourceManager.GetString("PreassignmentDateValidation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDifferentBoxCount() As String
        Get
            Return ResourceManager.GetString("PreassignmentDifferentBoxCount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDifferentBoxType() As String
        Get
            Return ResourceManager.GetString("PreassignmentDifferentBoxType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDifferentCustomer() As String
        Get
            Return ResourceManager.GetString("PreassignmentDifferentCustomer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDifferentDueDate() As String
        Get
            Return ResourceManager.GetString("PreassignmentDifferentDueDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDifferentRecipe() As String
        Get
            Return ResourceManager.GetString("PreassignmentDifferentRecipe", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentDifferentResponseBoxCount() As String
        Get
            Return ResourceManager.GetString("PreassignmentDifferentResponseBoxCount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentError() As String
        Get
            Return ResourceManager.GetString("PreassignmentError", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentExcludedByAlreadyAssigned() As String
        Get
            Return ResourceManager.GetString("PreassignmentExcludedByAlreadyAssigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentExcludedByDateUPExceded() As String
        Get
            Return ResourceManager.GetString("PreassignmentExcludedByDateUPExceded", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentExcludedByOnCurrentProcess() As String
        Get
            Return ResourceManager.GetString("PreassignmentExcludedByOnCurrentProcess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentGridDetail() As String
        Get
            Return ResourceManager.GetString("PreassignmentGridDetail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentNoData() As String
        Get
            Return ResourceManager.GetString("PreassignmentNoData", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentNoOrdersToAssign() As String
        Get
            Return ResourceManager.GetString("PreassignmentNoOrdersToAssign", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentNoOrdersToReject() As String
        Get
            Return ResourceManager.GetString("PreassignmentNoOrdersToReject", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentNoRows() As String
        Get
            Return ResourceManager.GetString("PreassignmentNoRows", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentNoSuggestions() As String
        Get
            Return ResourceManager.GetString("PreassignmentNoSuggestions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentOrderCount() As String
        Get
            Return ResourceManager.GetString("PreassignmentOrderCount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentOrdersAllExcluded() As String
        Get
            Return ResourceManager.GetString("PreassignmentOrdersAllExcluded", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentOrdersExcluded() As String
        Get
            Return ResourceManager.GetString("PreassignmentOrdersExcluded", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsAllocationEnabledProducts() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsAllocationEnabledProducts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsAllowAutomatic() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsAllowAutomatic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsAllowSending() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsAllowSending", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsAvailabilityBackward() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsAvailabilityBackward", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsAvailabilityForward() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsAvailabilityForward", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsColors() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsColors", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCommercialFlowerColor() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCommercialFlowerColor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCompareCurrent() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCompareCurrent", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCompareCurrentConf() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCompareCurrentConf", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCompareOther() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCompareOther", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCompareOtherConf() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCompareOtherConf", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsComponentFlowerColor() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsComponentFlowerColor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsConfirmDeletion() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsConfirmDeletion", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsConfirmSave() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsConfirmSave", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCustomerPriorizations() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCustomerPriorizations", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsCustomerSpecifications() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsCustomerSpecifications", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsDaysBack() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsDaysBack", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsDaysForward() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsDaysForward", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsDayWindows() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsDayWindows", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsDifferentValues() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsDifferentValues", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsDirectFarmProducts() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsDirectFarmProducts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsDuplicate() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsDuplicate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsEmpty() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsEmpty", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsEnabledProducts() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsEnabledProducts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsEquityCoefficient() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsEquityCoefficient", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsErrorStorage() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsErrorStorage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExactLength() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExactLength", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExceptions4Com() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExceptions4Com", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExclusionsBy4Com() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExclusionsBy4Com", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExclusionsByCustomer() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExclusionsByCustomer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExclusionsByCustomerProduct() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExclusionsByCustomerProduct", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExclusionsByFlowerType() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExclusionsByFlowerType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExclusionsByProduct() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExclusionsByProduct", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExclusiveOptional() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExclusiveOptional", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsExists() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsExists", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsFarmsCount() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsFarmsCount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsFlowerDegradation() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsFlowerDegradation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsFlowerType() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsFlowerType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsFractionalFarms() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsFractionalFarms", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsFractionalProducts() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsFractionalProducts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsFractionationCoefficient() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsFractionationCoefficient", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsIdenticalVersions() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsIdenticalVersions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsIsNumber() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsIsNumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsLast10() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsLast10", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsLast100() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsLast100", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsMaxBoxes() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsMaxBoxes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsMaxLength() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsMaxLength", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNewerVersion() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNewerVersion", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNonExistent() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNonExistent", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNoRowToDelete() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNoRowToDelete", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNotificationConfError() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNotificationConfError", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNotificationConfNotfound() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNotificationConfNotfound", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNotImplementedTemplate() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNotImplementedTemplate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsNumericRange() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsNumericRange", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsOlderVersion() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsOlderVersion", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsOperations() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsOperations", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsOptional() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsOptional", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsOrdering() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsOrdering", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsOverassignmentUC() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsOverassignmentUC", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsOverassignmentUP() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsOverassignmentUP", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsPercentage() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsPercentage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsProductOrdering() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsProductOrdering", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsRegex() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsRegex", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsReportSave() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsReportSave", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsRestoreConfirmation() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsRestoreConfirmation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsRestoreSnapshot() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsRestoreSnapshot", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsReview() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsReview", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsSelectImporter() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsSelectImporter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsSelectTemplate() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsSelectTemplate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsStorageConfError() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsStorageConfError", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsStorageConfNotfound() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsStorageConfNotfound", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsTimeLimit() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsTimeLimit", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsTotalPercentage() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsTotalPercentage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsVersionGroupFail() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsVersionGroupFail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsVersionGroupSuccess() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsVersionGroupSuccess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsVersionSave() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsVersionSave", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsVGUploadFail() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsVGUploadFail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentParamsWrongOrdering() As String
        Get
            Return ResourceManager.GetString("PreassignmentParamsWrongOrdering", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedByBoxesAssigned() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedByBoxesAssigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedByDefault() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedByDefault", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedByError() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedByError", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedByNoResponse() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedByNoResponse", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedBySameBoxCount() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedBySameBoxCount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedBySameBoxType() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedBySameBoxType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedBySameCustomer() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedBySameCustomer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedBySameDueDate() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedBySameDueDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedBySameRecipe() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedBySameRecipe", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectedBySameResponseBoxCount() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectedBySameResponseBoxCount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectFailed() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectFailed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentRejectOK() As String
        Get
            Return ResourceManager.GetString("PreassignmentRejectOK", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentSelectFromDate() As String
        Get
            Return ResourceManager.GetString("PreassignmentSelectFromDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentSelectToDate() As String
        Get
            Return ResourceManager.GetString("PreassignmentSelectToDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentShowFinished() As String
        Get
            Return ResourceManager.GetString("PreassignmentShowFinished", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentStateAccepted() As String
        Get
            Return ResourceManager.GetString("PreassignmentStateAccepted", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentStateMarkedForProcessing() As String
        Get
            Return ResourceManager.GetString("PreassignmentStateMarkedForProcessing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentStatePendingForDefinition() As String
        Get
            Return ResourceManager.GetString("PreassignmentStatePendingForDefinition", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentStateRejected() As String
        Get
            Return ResourceManager.GetString("PreassignmentStateRejected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentStates() As String
        Get
            Return ResourceManager.GetString("PreassignmentStates", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentStateSentToModel() As String
        Get
            Return ResourceManager.GetString("PreassignmentStateSentToModel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentSuccess() As String
        Get
            Return ResourceManager.GetString("PreassignmentSuccess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentSuggestionDescription() As String
        Get
            Return ResourceManager.GetString("PreassignmentSuggestionDescription", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentUnassigned() As String
        Get
            Return ResourceManager.GetString("PreassignmentUnassigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentValidationInfo() As String
        Get
            Return ResourceManager.GetString("PreassignmentValidationInfo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignmentVersionGroup() As String
        Get
            Return ResourceManager.GetString("PreassignmentVersionGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignPage() As String
        Get
            Return ResourceManager.GetString("PreassignPage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreassignSelection() As String
        Get
            Return ResourceManager.GetString("PreassignSelection", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Prebook() As String
        Get
            Return ResourceManager.GetString("Prebook", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrebookType() As String
        Get
            Return ResourceManager.GetString("PrebookType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Premium() As String
        Get
            Return ResourceManager.GetString("Premium", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Previous() As String
        Get
            Return ResourceManager.GetString("Previous", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreviousDay() As String
        Get
            Return ResourceManager.GetString("PreviousDay", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreviousPage() As String
        Get
            Return ResourceManager.GetString("PreviousPage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PreviusPage() As String
        Get
            Return ResourceManager.GetString("PreviusPage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Price() As String
        Get
            Return ResourceManager.GetString("Price", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Price_Error_Bulkflower() As String
        Get
            Return ResourceManager.GetString("Price_Error_Bulkflower", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriceAnalysis() As String
        Get
            Return ResourceManager.GetString("PriceAnalysis", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriceLevelEventLogMessage() As String
        Get
            Return ResourceManager.GetString("PriceLevelEventLogMessage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriceLevels() As String
        Get
            Return ResourceManager.GetString("PriceLevels", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriceLevelsForBilling() As String
        Get
            Return ResourceManager.GetString("PriceLevelsForBilling", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PricePerBox() As String
        Get
            Return ResourceManager.GetString("PricePerBox", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PricePerItem() As String
        Get
            Return ResourceManager.GetString("PricePerItem", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PricesType() As String
        Get
            Return ResourceManager.GetString("PricesType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PricingPeriods() As String
        Get
            Return ResourceManager.GetString("PricingPeriods", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Primary() As String
        Get
            Return ResourceManager.GetString("Primary", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrimaryColor() As String
        Get
            Return ResourceManager.GetString("PrimaryColor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Print() As String
        Get
            Return ResourceManager.GetString("Print", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintBOLBeforeShipmentBoxes() As String
        Get
            Return ResourceManager.GetString("PrintBOLBeforeShipmentBoxes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintCommandLabels() As String
        Get
            Return ResourceManager.GetString("PrintCommandLabels", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintDate() As String
        Get
            Return ResourceManager.GetString("PrintDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Printed_Female() As String
        Get
            Return ResourceManager.GetString("Printed_Female", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Printed_Male() As String
        Get
            Return ResourceManager.GetString("Printed_Male", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Printer() As String
        Get
            Return ResourceManager.GetString("Printer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Printing() As String
        Get
            Return ResourceManager.GetString("Printing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintLabels() As String
        Get
            Return ResourceManager.GetString("PrintLabels", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintLabelsTable() As String
        Get
            Return ResourceManager.GetString("PrintLabelsTable", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintMap() As String
        Get
            Return ResourceManager.GetString("PrintMap", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintOptions() As String
        Get
            Return ResourceManager.GetString("PrintOptions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintReport() As String
        Get
            Return ResourceManager.GetString("PrintReport", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintShipmentLabels() As String
        Get
            Return ResourceManager.GetString("PrintShipmentLabels", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrintStatements() As String
        Get
            Return ResourceManager.GetString("PrintStatements", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Priority() As String
        Get
            Return ResourceManager.GetString("Priority", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriorityHigh() As String
        Get
            Return ResourceManager.GetString("PriorityHigh", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriorityLow() As String
        Get
            Return ResourceManager.GetString("PriorityLow", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PriorityMedium() As String
        Get
            Return ResourceManager.GetString("PriorityMedium", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property PrivacyPolicy() As String
        Get
            Return ResourceManager.GetString("PrivacyPolicy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Process() As String
        Get
            Return ResourceManager.GetString("Process", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Processed() As String
        Get
            Return ResourceManager.GetString("Processed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProcessedBunches() As String
        Get
            Return ResourceManager.GetString("ProcessedBunches", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProcessEmployeeWork() As String
        Get
            Return ResourceManager.GetString("ProcessEmployeeWork", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Procurement() As String
        Get
            Return ResourceManager.GetString("Procurement", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Procurement_Farm_Selection() As String
        Get
            Return ResourceManager.GetString("Procurement_Farm_Selection", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Produced() As String
        Get
            Return ResourceManager.GetString("Produced", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Product() As String
        Get
            Return ResourceManager.GetString("Product", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Product_cannot_be_saved() As String
        Get
            Return ResourceManager.GetString("Product_cannot_be_saved", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductAlreadyExist() As String
        Get
            Return ResourceManager.GetString("ProductAlreadyExist", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductAmount() As String
        Get
            Return ResourceManager.GetString("ProductAmount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductAssortment() As String
        Get
            Return ResourceManager.GetString("ProductAssortment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductCategories() As String
        Get
            Return ResourceManager.GetString("ProductCategories", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductCategory() As String
        Get
            Return ResourceManager.GetString("ProductCategory", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductCategoryCustomProperties() As String
        Get
            Return ResourceManager.GetString("ProductCategoryCustomProperties", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductCategoryWillBeDeleted() As String
        Get
            Return ResourceManager.GetString("ProductCategoryWillBeDeleted", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ProductCode() As String
        Get
            Return ResourceManager.GetString("ProductCode", resourceCulture)
        End Get
    End Property
    
End Class
