'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
Partial Public Class JalriNoLocalization


    Public Shared ReadOnly Property Error_HardgoodQuantityIsRequired() As String
        Get
            Return ResourceManager.GetString("Error_HardgoodQuantityIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_HardgoodQuantityMustBeGreaterThanZero() As String
        Get
            Return ResourceManager.GetString("Error_HardgoodQuantityMustBeGreaterThanZero", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_HardgoodTypeIsRequired() As String
        Get
            Return ResourceManager.GetString("Error_HardgoodTypeIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_IncompleteFlowers() As String
        Get
            Return ResourceManager.GetString("Error_IncompleteFlowers", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Invalid_Box_Code() As String
        Get
            Return ResourceManager.GetString("Error_Invalid_Box_Code", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Invalid_Boxes() As String
        Get
            Return ResourceManager.GetString("Error_Invalid_Boxes", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Invalid_Bunches_Box() As String
        Get
            Return ResourceManager.GetString("Error_Invalid_Bunches_Box", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Invalid_Total_Stems() As String
        Get
            Return ResourceManager.GetString("Error_Invalid_Total_Stems", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidBoxFor() As String
        Get
            Return ResourceManager.GetString("Error_InvalidBoxFor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidDate() As String
        Get
            Return ResourceManager.GetString("Error_InvalidDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidDateFrom() As String
        Get
            Return ResourceManager.GetString("Error_InvalidDateFrom", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidDateTo() As String
        Get
            Return ResourceManager.GetString("Error_InvalidDateTo", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidEmploymentDate() As String
        Get
            Return ResourceManager.GetString("Error_InvalidEmploymentDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidPackFor() As String
        Get
            Return ResourceManager.GetString("Error_InvalidPackFor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidRangeDate() As String
        Get
            Return ResourceManager.GetString("Error_InvalidRangeDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidValue() As String
        Get
            Return ResourceManager.GetString("Error_InvalidValue", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidWorkDate() As String
        Get
            Return ResourceManager.GetString("Error_InvalidWorkDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_InvalidWorkEndDate() As String
        Get
            Return ResourceManager.GetString("Error_InvalidWorkEndDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Invocation_Code_7125() As String
        Get
            Return ResourceManager.GetString("Error_Invocation_Code_7125", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Invocation_Code_7404() As String
        Get
            Return ResourceManager.GetString("Error_Invocation_Code_7404", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ItemAlreadyExists() As String
        Get
            Return ResourceManager.GetString("Error_ItemAlreadyExists", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_LastNameRequired() As String
        Get
            Return ResourceManager.GetString("Error_LastNameRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_LineEmpty() As String
        Get
            Return ResourceManager.GetString("Error_LineEmpty", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_MaxNumBeds() As String
        Get
            Return ResourceManager.GetString("Error_MaxNumBeds", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NameIsRequired() As String
        Get
            Return ResourceManager.GetString("Error_NameIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NameIsRequiredFor() As String
        Get
            Return ResourceManager.GetString("Error_NameIsRequiredFor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NoProductsAddedToOrder() As String
        Get
            Return ResourceManager.GetString("Error_NoProductsAddedToOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NoProductsAddedToTheOrder() As String
        Get
            Return ResourceManager.GetString("Error_NoProductsAddedToTheOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NotExistsRecipe() As String
        Get
            Return ResourceManager.GetString("Error_NotExistsRecipe", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NumberOfBeds() As String
        Get
            Return ResourceManager.GetString("Error_NumberOfBeds", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NumberOfBoxesCanNotBeEmpty() As String
        Get
            Return ResourceManager.GetString("Error_NumberOfBoxesCanNotBeEmpty", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NumberOfBoxesCanNotBeZero() As String
        Get
            Return ResourceManager.GetString("Error_NumberOfBoxesCanNotBeZero", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_NumberOfBoxesIsRequiredFor() As String
        Get
            Return ResourceManager.GetString("Error_NumberOfBoxesIsRequiredFor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Only() As String
        Get
            Return ResourceManager.GetString("Error_Only", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_OnlyOneFlowerTypeIsAllowedForBulk() As String
        Get
            Return ResourceManager.GetString("Error_OnlyOneFlowerTypeIsAllowedForBulk", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_OpeningOrder() As String
        Get
            Return ResourceManager.GetString("Error_OpeningOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_OpeningPurchaseOrder() As String
        Get
            Return ResourceManager.GetString("Error_OpeningPurchaseOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_PackIsRequiredFor() As String
        Get
            Return ResourceManager.GetString("Error_PackIsRequiredFor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_PriceIsRequiredFor() As String
        Get
            Return ResourceManager.GetString("Error_PriceIsRequiredFor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Print_Remission() As String
        Get
            Return ResourceManager.GetString("Error_Print_Remission", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ProductCodeMustBeANumber() As String
        Get
            Return ResourceManager.GetString("Error_ProductCodeMustBeANumber", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ProductMustBeSaved() As String
        Get
            Return ResourceManager.GetString("Error_ProductMustBeSaved", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ProductTypeIsRequired() As String
        Get
            Return ResourceManager.GetString("Error_ProductTypeIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_QuantityIsNotValid() As String
        Get
            Return ResourceManager.GetString("Error_QuantityIsNotValid", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SalaryInvalid() As String
        Get
            Return ResourceManager.GetString("Error_SalaryInvalid", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SavingAttendance() As String
        Get
            Return ResourceManager.GetString("Error_SavingAttendance", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SavingEmployee() As String
        Get
            Return ResourceManager.GetString("Error_SavingEmployee", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SavingInterval() As String
        Get
            Return ResourceManager.GetString("Error_SavingInterval", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SavingSpecifications() As String
        Get
            Return ResourceManager.GetString("Error_SavingSpecifications", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_Scenario() As String
        Get
            Return ResourceManager.GetString("Error_Scenario", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SelectedBunchesDonotMatchPack() As String
        Get
            Return ResourceManager.GetString("Error_SelectedBunchesDonotMatchPack", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SelectRecipe() As String
        Get
            Return ResourceManager.GetString("Error_SelectRecipe", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_SocialSecurityRequired() As String
        Get
            Return ResourceManager.GetString("Error_SocialSecurityRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_StartTimeCannotBeUpperThanFinishTime() As String
        Get
            Return ResourceManager.GetString("Error_StartTimeCannotBeUpperThanFinishTime", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_StartTimeIsInvalid() As String
        Get
            Return ResourceManager.GetString("Error_StartTimeIsInvalid", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ThereAreBlankFields() As String
        Get
            Return ResourceManager.GetString("Error_ThereAreBlankFields", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ThereAreNotSelectedIntervals() As String
        Get
            Return ResourceManager.GetString("Error_ThereAreNotSelectedIntervals", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ThereAreNotSelectedOrders() As String
        Get
            Return ResourceManager.GetString("Error_ThereAreNotSelectedOrders", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ThereIsNotProductCode() As String
        Get
            Return ResourceManager.GetString("Error_ThereIsNotProductCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_ValueIsEmpty() As String
        Get
            Return ResourceManager.GetString("Error_ValueIsEmpty", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_valueIsNotValid() As String
        Get
            Return ResourceManager.GetString("Error_valueIsNotValid", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_VendorIsRequired() As String
        Get
            Return ResourceManager.GetString("Error_VendorIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_WorkDateCannotBeGreaterThanNow() As String
        Get
            Return ResourceManager.GetString("Error_WorkDateCannotBeGreaterThanNow", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_WorkEndDateGreaterEmployment() As String
        Get
            Return ResourceManager.GetString("Error_WorkEndDateGreaterEmployment", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveSelectAdjustmentType() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveSelectAdjustmentType", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveToAddAtLeastOneFlower() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveToAddAtLeastOneFlower", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveToAddAtLeastOneHardgood() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveToAddAtLeastOneHardgood", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveToDefineDueDateToObtainSuggestedFlowerCost() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveToDefineDueDateToObtainSuggestedFlowerCost", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveToDefineStartOrFinishTime() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveToDefineStartOrFinishTime", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveToSelectFlowersToBeDelete() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveToSelectFlowersToBeDelete", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouHaveToSelectFlowersToBeSave() As String
        Get
            Return ResourceManager.GetString("Error_YouHaveToSelectFlowersToBeSave", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Error_YouMustAddAtLeastOneProduct() As String
        Get
            Return ResourceManager.GetString("Error_YouMustAddAtLeastOneProduct", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorBlocksIsRequired() As String
        Get
            Return ResourceManager.GetString("ErrorBlocksIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorClosingPurchaseOrder() As String
        Get
            Return ResourceManager.GetString("ErrorClosingPurchaseOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorCreatingProductInstance() As String
        Get
            Return ResourceManager.GetString("ErrorCreatingProductInstance", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorDeleteProductionPlant() As String
        Get
            Return ResourceManager.GetString("ErrorDeleteProductionPlant", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorEmployeeIsRequired() As String
        Get
            Return ResourceManager.GetString("ErrorEmployeeIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorEnterPayment() As String
        Get
            Return ResourceManager.GetString("ErrorEnterPayment", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorGettingOrder() As String
        Get
            Return ResourceManager.GetString("ErrorGettingOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorHardgoodAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("ErrorHardgoodAlreadyAdded", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorHasBeenOcurred() As String
        Get
            Return ResourceManager.GetString("ErrorHasBeenOcurred", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorInCommunication() As String
        Get
            Return ResourceManager.GetString("ErrorInCommunication", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorInvalidQuantity() As String
        Get
            Return ResourceManager.GetString("ErrorInvalidQuantity", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorInvocation_Code_7123() As String
        Get
            Return ResourceManager.GetString("ErrorInvocation_Code:7123", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorIsNotProductCode() As String
        Get
            Return ResourceManager.GetString("ErrorIsNotProductCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorLoadingProperties() As String
        Get
            Return ResourceManager.GetString("ErrorLoadingProperties", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorMenu() As String
        Get
            Return ResourceManager.GetString("ErrorMenu", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorModifyingSeason() As String
        Get
            Return ResourceManager.GetString("ErrorModifyingSeason", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorParametersPMG() As String
        Get
            Return ResourceManager.GetString("ErrorParametersPMG", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorPlanningParameteresValue() As String
        Get
            Return ResourceManager.GetString("ErrorPlanningParameteresValue", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorProcessFile() As String
        Get
            Return ResourceManager.GetString("ErrorProcessFile", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorProcessingEmployeesWork() As String
        Get
            Return ResourceManager.GetString("ErrorProcessingEmployeesWork", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorRefDate() As String
        Get
            Return ResourceManager.GetString("ErrorRefDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorSaving() As String
        Get
            Return ResourceManager.GetString("ErrorSaving", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorSavingSaleStandingOrder() As String
        Get
            Return ResourceManager.GetString("ErrorSavingSaleStandingOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorSavingTimeAttendanceBreak() As String
        Get
            Return ResourceManager.GetString("ErrorSavingTimeAttendanceBreak", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorSearchingOrders() As String
        Get
            Return ResourceManager.GetString("ErrorSearchingOrders", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorSendingCustomerIntegrationEvent() As String
        Get
            Return ResourceManager.GetString("ErrorSendingCustomerIntegrationEvent", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorTimeAttendanceBreakCanNotBeDeleted() As String
        Get
            Return ResourceManager.GetString("ErrorTimeAttendanceBreakCanNotBeDeleted", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorUploadingFile() As String
        Get
            Return ResourceManager.GetString("ErrorUploadingFile", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorValuePayment() As String
        Get
            Return ResourceManager.GetString("ErrorValuePayment", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ErrorVarietyIsRequired() As String
        Get
            Return ResourceManager.GetString("ErrorVarietyIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatedDate() As String
        Get
            Return ResourceManager.GetString("EstimatedDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatedStems() As String
        Get
            Return ResourceManager.GetString("EstimatedStems", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatedTime() As String
        Get
            Return ResourceManager.GetString("EstimatedTime", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatedWeek() As String
        Get
            Return ResourceManager.GetString("EstimatedWeek", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatedWeeks() As String
        Get
            Return ResourceManager.GetString("EstimatedWeeks", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatesDistribution() As String
        Get
            Return ResourceManager.GetString("EstimatesDistribution", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimatesValidation() As String
        Get
            Return ResourceManager.GetString("EstimatesValidation", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Estimation() As String
        Get
            Return ResourceManager.GetString("Estimation", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimationAndEstimatedWeeksMustBeDifferen() As String
        Get
            Return ResourceManager.GetString("EstimationAndEstimatedWeeksMustBeDifferen", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EstimationWeek() As String
        Get
            Return ResourceManager.GetString("EstimationWeek", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EventLogDetails() As String
        Get
            Return ResourceManager.GetString("EventLogDetails", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property EventType() As String
        Get
            Return ResourceManager.GetString("EventType", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Exception() As String
        Get
            Return ResourceManager.GetString("Exception", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Exchange() As String
        Get
            Return ResourceManager.GetString("Exchange", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExchangeRate() As String
        Get
            Return ResourceManager.GetString("ExchangeRate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Exclude() As String
        Get
            Return ResourceManager.GetString("Exclude", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExcludeaNegotiationStatus() As String
        Get
            Return ResourceManager.GetString("ExcludeaNegotiationStatus", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Execute() As String
        Get
            Return ResourceManager.GetString("Execute", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExecutionDate() As String
        Get
            Return ResourceManager.GetString("ExecutionDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Existing_Hardgood_Substitution() As String
        Get
            Return ResourceManager.GetString("Existing_Hardgood_Substitution", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Expand() As String
        Get
            Return ResourceManager.GetString("Expand", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExpandCollapseLine() As String
        Get
            Return ResourceManager.GetString("ExpandCollapseLine", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Expanded() As String
        Get
            Return ResourceManager.GetString("Expanded", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExpectedHardgoodUse() As String
        Get
            Return ResourceManager.GetString("ExpectedHardgoodUse", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExpectedStatus() As String
        Get
            Return ResourceManager.GetString("ExpectedStatus", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExpirationDate() As String
        Get
            Return ResourceManager.GetString("ExpirationDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExpirationDays() As String
        Get
            Return ResourceManager.GetString("ExpirationDays", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Export() As String
        Get
            Return ResourceManager.GetString("Export", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExportableOffer() As String
        Get
            Return ResourceManager.GetString("ExportableOffer", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExportedToPlatform() As String
        Get
            Return ResourceManager.GetString("ExportedToPlatform", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExportGift() As String
        Get
            Return ResourceManager.GetString("ExportGift", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExportToExcel() As String
        Get
            Return ResourceManager.GetString("ExportToExcel", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExportToPlatform() As String
        Get
            Return ResourceManager.GetString("ExportToPlatform", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExportVases() As String
        Get
            Return ResourceManager.GetString("ExportVases", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExtemporaneousReplace() As String
        Get
            Return ResourceManager.GetString("ExtemporaneousReplace", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property ExternalCode() As String
        Get
            Return ResourceManager.GetString("ExternalCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property F_Customer() As String
        Get
            Return ResourceManager.GetString("F_Customer", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Facilities() As String
        Get
            Return ResourceManager.GetString("Facilities", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FacilityDate() As String
        Get
            Return ResourceManager.GetString("FacilityDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FailedConnection() As String
        Get
            Return ResourceManager.GetString("FailedConnection", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FailedLoadBoxesType() As String
        Get
            Return ResourceManager.GetString("FailedLoadBoxesType", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FailedSubstitution() As String
        Get
            Return ResourceManager.GetString("FailedSubstitution", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FailedToSynchronize() As String
        Get
            Return ResourceManager.GetString("FailedToSynchronize", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Farm() As String
        Get
            Return ResourceManager.GetString("Farm", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmCode() As String
        Get
            Return ResourceManager.GetString("FarmCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmComments() As String
        Get
            Return ResourceManager.GetString("FarmComments", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmDate() As String
        Get
            Return ResourceManager.GetString("FarmDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmHarvestZone() As String
        Get
            Return ResourceManager.GetString("FarmHarvestZone", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmHarvestZones() As String
        Get
            Return ResourceManager.GetString("FarmHarvestZones", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmInformation() As String
        Get
            Return ResourceManager.GetString("FarmInformation", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Farming() As String
        Get
            Return ResourceManager.GetString("Farming", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmingLabels() As String
        Get
            Return ResourceManager.GetString("FarmingLabels", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmMade() As String
        Get
            Return ResourceManager.GetString("FarmMade", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmOrder() As String
        Get
            Return ResourceManager.GetString("FarmOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmOrders() As String
        Get
            Return ResourceManager.GetString("FarmOrders", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmProduct() As String
        Get
            Return ResourceManager.GetString("FarmProduct", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmProductsProvider() As String
        Get
            Return ResourceManager.GetString("FarmProductsProvider", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmRequestBidding() As String
        Get
            Return ResourceManager.GetString("FarmRequestBidding", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FarmsDefinition() As String
        Get
            Return ResourceManager.GetString("FarmsDefinition", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Fax() As String
        Get
            Return ResourceManager.GetString("Fax", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FEB() As String
        Get
            Return ResourceManager.GetString("FEB", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property feedback() As String
        Get
            Return ResourceManager.GetString("feedback", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Female() As String
        Get
            Return ResourceManager.GetString("Female", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Ficticious() As String
        Get
            Return ResourceManager.GetString("Ficticious", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Fictitious() As String
        Get
            Return ResourceManager.GetString("Fictitious", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Field() As String
        Get
            Return ResourceManager.GetString("Field", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FieldChanged() As String
        Get
            Return ResourceManager.GetString("FieldChanged", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Fields() As String
        Get
            Return ResourceManager.GetString("Fields", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property File() As String
        Get
            Return ResourceManager.GetString("File", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FileHasBeenProcessedCorrectly() As String
        Get
            Return ResourceManager.GetString("FileHasBeenProcessedCorrectly", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FileHasBeenUploadedCorrectly() As String
        Get
            Return ResourceManager.GetString("FileHasBeenUploadedCorrectly", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FileHasNoCorrectFormat() As String
        Get
            Return ResourceManager.GetString("FileHasNoCorrectFormat", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FileMustBe() As String
        Get
            Return ResourceManager.GetString("FileMustBe", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Fill() As String
        Get
            Return ResourceManager.GetString("Fill", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillAllInputs() As String
        Get
            Return ResourceManager.GetString("FillAllInputs", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillColorCode() As String
        Get
            Return ResourceManager.GetString("FillColorCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillFlowerCode() As String
        Get
            Return ResourceManager.GetString("FillFlowerCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Filling() As String
        Get
            Return ResourceManager.GetString("Filling", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillLineUPC() As String
        Get
            Return ResourceManager.GetString("FillLineUPC", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillLineUPCInfo() As String
        Get
            Return ResourceManager.GetString("FillLineUPCInfo", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillPending() As String
        Get
            Return ResourceManager.GetString("FillPending", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FillRequiredFields() As String
        Get
            Return ResourceManager.GetString("FillRequiredFields", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Filter() As String
        Get
            Return ResourceManager.GetString("Filter", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FilterFlowerType() As String
        Get
            Return ResourceManager.GetString("FilterFlowerType", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Filters() As String
        Get
            Return ResourceManager.GetString("Filters", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FiltersTypeColorVarietyMandatory() As String
        Get
            Return ResourceManager.GetString("FiltersTypeColorVarietyMandatory", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FinalCustomer() As String
        Get
            Return ResourceManager.GetString("FinalCustomer", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FinalCustomers() As String
        Get
            Return ResourceManager.GetString("FinalCustomers", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FinalCustomerSubGroup() As String
        Get
            Return ResourceManager.GetString("FinalCustomerSubGroup", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FinalProductInventory() As String
        Get
            Return ResourceManager.GetString("FinalProductInventory", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Findings() As String
        Get
            Return ResourceManager.GetString("Findings", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Finish() As String
        Get
            Return ResourceManager.GetString("Finish", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FinishTime() As String
        Get
            Return ResourceManager.GetString("FinishTime", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FinishTimeIsRequired() As String
        Get
            Return ResourceManager.GetString("FinishTimeIsRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FirstLanguage() As String
        Get
            Return ResourceManager.GetString("FirstLanguage", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FirstName() As String
        Get
            Return ResourceManager.GetString("FirstName", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FirtPage() As String
        Get
            Return ResourceManager.GetString("FirtPage", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FixPrice() As String
        Get
            Return ResourceManager.GetString("FixPrice", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Flash() As String
        Get
            Return ResourceManager.GetString("Flash", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Flat() As String
        Get
            Return ResourceManager.GetString("Flat", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlightDate() As String
        Get
            Return ResourceManager.GetString("FlightDate", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Flower() As String
        Get
            Return ResourceManager.GetString("Flower", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Flower_Color_Grade_VarietyReplaced() As String
        Get
            Return ResourceManager.GetString("Flower_Color_Grade_VarietyReplaced", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property Flower_type() As String
        Get
            Return ResourceManager.GetString("Flower_type", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerBalanceAffectsOrder() As String
        Get
            Return ResourceManager.GetString("FlowerBalanceAffectsOrder", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerByVolume() As String
        Get
            Return ResourceManager.GetString("FlowerByVolume", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerCode() As String
        Get
            Return ResourceManager.GetString("FlowerCode", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerCodes() As String
        Get
            Return ResourceManager.GetString("FlowerCodes", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerColor() As String
        Get
            Return ResourceManager.GetString("FlowerColor", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerColorCombinationDoesNotExist() As String
        Get
            Return ResourceManager.GetString("FlowerColorCombinationDoesNotExist", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerColorRequired() As String
        Get
            Return ResourceManager.GetString("FlowerColorRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerComposition() As String
        Get
            Return ResourceManager.GetString("FlowerComposition", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerCost() As String
        Get
            Return ResourceManager.GetString("FlowerCost", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerError() As String
        Get
            Return ResourceManager.GetString("FlowerError", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerExistRecipe() As String
        Get
            Return ResourceManager.GetString("FlowerExistRecipe", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerFarmProductionEstimates() As String
        Get
            Return ResourceManager.GetString("FlowerFarmProductionEstimates", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerGrade() As String
        Get
            Return ResourceManager.GetString("FlowerGrade", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerGradeRequired() As String
        Get
            Return ResourceManager.GetString("FlowerGradeRequired", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerGroup() As String
        Get
            Return ResourceManager.GetString("FlowerGroup", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerHasNoPropertyAssigned() As String
        Get
            Return ResourceManager.GetString("FlowerHasNoPropertyAssigned", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerLegalization() As String
        Get
            Return ResourceManager.GetString("FlowerLegalization", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerLength() As String
        Get
            Return ResourceManager.GetString("FlowerLength", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property FlowerNeeds() As String
        Get
            Return ResourceManager.GetString("FlowerNeeds", resourceCulture)
        End Get
    End Property
End Class
