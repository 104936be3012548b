Option Strict On
Option Explicit On


Partial Public Class JalriNoLocalization

    Public Shared ReadOnly Property Message_InvalidDueDate() As String
        Get
            Return ResourceManager.GetString("Message_InvalidDueDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidItem() As String
        Get
            Return ResourceManager.GetString("Message_InvalidItem", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidLocation() As String
        Get
            Return ResourceManager.GetString("Message_InvalidLocation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidShippingDate() As String
        Get
            Return ResourceManager.GetString("Message_InvalidShippingDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidStemsUnitFor() As String
        Get
            Return ResourceManager.GetString("Message_InvalidStemsUnitFor", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidUnits() As String
        Get
            Return ResourceManager.GetString("Message_InvalidUnits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidUnitsBoxFor() As String
        Get
            Return ResourceManager.GetString("Message_InvalidUnitsBoxFor", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_InvalidValue() As String
        Get
            Return ResourceManager.GetString("Message_InvalidValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_IsNotComplete() As String
        Get
            Return ResourceManager.GetString("Message_IsNotComplete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_IsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_IsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_IsTooLateForChangingThisOrder() As String
        Get
            Return ResourceManager.GetString("Message_IsTooLateForChangingThisOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItcanotDeletedContainsPrintedorReceivedBoxes() As String
        Get
            Return ResourceManager.GetString("Message_ItcanotDeletedContainsPrintedorReceivedBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItemAlreadyExists() As String
        Get
            Return ResourceManager.GetString("Message_ItemAlreadyExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItemCanNotBeDeleted() As String
        Get
            Return ResourceManager.GetString("Message_ItemCanNotBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItemCanNotBeSaved() As String
        Get
            Return ResourceManager.GetString("Message_ItemCanNotBeSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItemMustBeNumeric() As String
        Get
            Return ResourceManager.GetString("Message_ItemMustBeNumeric", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItemWillBeDeletedPermanently() As String
        Get
            Return ResourceManager.GetString("Message_ItemWillBeDeletedPermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItIsTooLateToAdjustTheOrder() As String
        Get
            Return ResourceManager.GetString("Message_ItIsTooLateToAdjustTheOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ItWillRemoveInvalidCustomers() As String
        Get
            Return ResourceManager.GetString("Message_ItWillRemoveInvalidCustomers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_LastDateSoldAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("Message_LastDateSoldAlreadyAdded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_LinesInvalidPrice() As String
        Get
            Return ResourceManager.GetString("Message_LinesInvalidPrice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_LinesPriceInZero() As String
        Get
            Return ResourceManager.GetString("Message_LinesPriceInZero", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MandatorySlot() As String
        Get
            Return ResourceManager.GetString("Message_MandatorySlot", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MonetaryAdjustmetTypeCouldNotDeleted() As String
        Get
            Return ResourceManager.GetString("Message_MonetaryAdjustmetTypeCouldNotDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MonetaryAdjustmetTypeHasBeenDeletedSuccesfully() As String
        Get
            Return ResourceManager.GetString("Message_MonetaryAdjustmetTypeHasBeenDeletedSuccesfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MultiStoreNotAvailableInPage() As String
        Get
            Return ResourceManager.GetString("Message_MultiStoreNotAvailableInPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MustBeUpperThanZero() As String
        Get
            Return ResourceManager.GetString("Message_MustBeUpperThanZero", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MustSelectArgument() As String
        Get
            Return ResourceManager.GetString("Message_MustSelectArgument", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_MustSelectCommand() As String
        Get
            Return ResourceManager.GetString("Message_MustSelectCommand", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NameAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("Message_NameAlreadyAdded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NewTimeAttendanceInterval() As String
        Get
            Return ResourceManager.GetString("Message_NewTimeAttendanceInterval", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoArguments() As String
        Get
            Return ResourceManager.GetString("Message_NoArguments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoLabelsToPrint() As String
        Get
            Return ResourceManager.GetString("Message_NoLabelsToPrint", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoLinesAreAdded() As String
        Get
            Return ResourceManager.GetString("Message_NoLinesAreAdded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoMixLinesFromOtherSalesProgram() As String
        Get
            Return ResourceManager.GetString("Message_NoMixLinesFromOtherSalesProgram", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoNumberZero() As String
        Get
            Return ResourceManager.GetString("Message_NoNumberZero", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoOrderFound() As String
        Get
            Return ResourceManager.GetString("Message_NoOrderFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoPendingChangesToBeSaved() As String
        Get
            Return ResourceManager.GetString("Message_NoPendingChangesToBeSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoPermissionToEditOrder() As String
        Get
            Return ResourceManager.GetString("Message_NoPermissionToEditOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoProductsFound() As String
        Get
            Return ResourceManager.GetString("Message_NoProductsFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NoSaveParam() As String
        Get
            Return ResourceManager.GetString("Message_NoSaveParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotAvailable() As String
        Get
            Return ResourceManager.GetString("Message_NotAvailable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotDefined() As String
        Get
            Return ResourceManager.GetString("Message_NotDefined", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotFlowerVariety() As String
        Get
            Return ResourceManager.GetString("Message_NotFlowerVariety", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotOverridePreviosFlash() As String
        Get
            Return ResourceManager.GetString("Message_NotOverridePreviosFlash", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotParametrization() As String
        Get
            Return ResourceManager.GetString("Message_NotParametrization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotSavedLinesWillBeDeleted() As String
        Get
            Return ResourceManager.GetString("Message_NotSavedLinesWillBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotScanEmployeeNro() As String
        Get
            Return ResourceManager.GetString("Message_NotScanEmployeeNro", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_NotSelectVarietyCopy() As String
        Get
            Return ResourceManager.GetString("Message_NotSelectVarietyCopy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_Open_BulkFlower() As String
        Get
            Return ResourceManager.GetString("Message_Open_BulkFlower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_OrderAlreadyPrinted() As String
        Get
            Return ResourceManager.GetString("Message_OrderAlreadyPrinted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_OrderIsAlreadyInProduction() As String
        Get
            Return ResourceManager.GetString("Message_OrderIsAlreadyInProduction", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_OrderIsAlreadyInvoiced() As String
        Get
            Return ResourceManager.GetString("Message_OrderIsAlreadyInvoiced", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_OrderIsAlreadyPrebooked() As String
        Get
            Return ResourceManager.GetString("Message_OrderIsAlreadyPrebooked", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_OrderSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("Message_OrderSavedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_OrderWithoutLinesToAdd() As String
        Get
            Return ResourceManager.GetString("Message_OrderWithoutLinesToAdd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_PleaseEnterAValidDate() As String
        Get
            Return ResourceManager.GetString("Message_PleaseEnterAValidDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_PleaseSelectAStorageZone() As String
        Get
            Return ResourceManager.GetString("Message_PleaseSelectAStorageZone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ProductsNotSaved() As String
        Get
            Return ResourceManager.GetString("Message_ProductsNotSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_PurchaseOrderSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("Message_PurchaseOrderSavedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_RedirectToDefault() As String
        Get
            Return ResourceManager.GetString("Message_RedirectToDefault", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_RetailPriceCouldnotbesaved() As String
        Get
            Return ResourceManager.GetString("Message_RetailPriceCouldnotbesaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_RetailPriceSave() As String
        Get
            Return ResourceManager.GetString("Message_RetailPriceSave", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ScannedIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_ScannedIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SelectedOrdersWillbeCopied() As String
        Get
            Return ResourceManager.GetString("Message_SelectedOrdersWillbeCopied", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SelectTable() As String
        Get
            Return ResourceManager.GetString("Message_SelectTable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SetFinishAndStartTime() As String
        Get
            Return ResourceManager.GetString("Message_SetFinishAndStartTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_shipDatePartialization() As String
        Get
            Return ResourceManager.GetString("Message_shipDatePartialization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SimilarVarietiesHaveAlreadyBeenCreated() As String
        Get
            Return ResourceManager.GetString("Message_SimilarVarietiesHaveAlreadyBeenCreated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SomePropertiesleastoneflowerWereElimitadesThePageWillBeLoadedAgain() As String
        Get
            Return ResourceManager.GetString("Message_SomePropertiesleastoneflowerWereElimitadesThePageWillBeLoadedAgain", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_StandingOrdersNotAvailableForThatCompany() As String
        Get
            Return ResourceManager.GetString("Message_StandingOrdersNotAvailableForThatCompany", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_StemsPerUnitIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_StemsPerUnitIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SuccesCopyParm() As String
        Get
            Return ResourceManager.GetString("Message_SuccesCopyParm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SuccesSaveParam() As String
        Get
            Return ResourceManager.GetString("Message_SuccesSaveParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_SuccesUpdateParm() As String
        Get
            Return ResourceManager.GetString("Message_SuccesUpdateParm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_the_order_does_not_have_assigned_boxes() As String
        Get
            Return ResourceManager.GetString("Message_the_order_does_not_have_assigned_boxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_the_order_is_not_updated_on_TV() As String
        Get
            Return ResourceManager.GetString("Message_the_order_is_not_updated_on_TV", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_TheFlowerSelectedHasNotDefined() As String
        Get
            Return ResourceManager.GetString("Message_TheFlowerSelectedHasNotDefined", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_TheNameIsntCorrect() As String
        Get
            Return ResourceManager.GetString("Message_TheNameIsntCorrect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ThereAreBoxesUsedForInPickingOrders() As String
        Get
            Return ResourceManager.GetString("Message_ThereAreBoxesUsedForInPickingOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ThereAreDataToBeValidated() As String
        Get
            Return ResourceManager.GetString("Message_ThereAreDataToBeValidated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ThereAreNotSelectedIntervals() As String
        Get
            Return ResourceManager.GetString("Message_ThereAreNotSelectedIntervals", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_Thereisanothershipmentalreadysaved() As String
        Get
            Return ResourceManager.GetString("Message_Thereisanothershipmentalreadysaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ThereIsNotASelectedCustomer() As String
        Get
            Return ResourceManager.GetString("Message_ThereIsNotASelectedCustomer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ThereIsNotData() As String
        Get
            Return ResourceManager.GetString("Message_ThereIsNotData", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_TimeAttendanceRecordsForEmployeeWillBeDeletedPermanently() As String
        Get
            Return ResourceManager.GetString("Message_TimeAttendanceRecordsForEmployeeWillBeDeletedPermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_Timer_BulkFlower() As String
        Get
            Return ResourceManager.GetString("Message_Timer_BulkFlower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_Timer_BulkFlower_National() As String
        Get
            Return ResourceManager.GetString("Message_Timer_BulkFlower_National", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_TimeRequiredIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_TimeRequiredIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ToGreaterFromFlash() As String
        Get
            Return ResourceManager.GetString("Message_ToGreaterFromFlash", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ToGreaterToConfiguration() As String
        Get
            Return ResourceManager.GetString("Message_ToGreaterToConfiguration", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ToOverWriteFlash() As String
        Get
            Return ResourceManager.GetString("Message_ToOverWriteFlash", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ToOverWriteFlash2() As String
        Get
            Return ResourceManager.GetString("Message_ToOverWriteFlash2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ToOverWriteFlashVegetativo() As String
        Get
            Return ResourceManager.GetString("Message_ToOverWriteFlashVegetativo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ToRequired() As String
        Get
            Return ResourceManager.GetString("Message_ToRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_UnitsPerBoxIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_UnitsPerBoxIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_UpdateSuccessfully() As String
        Get
            Return ResourceManager.GetString("Message_UpdateSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_UserAndEmailRepeated() As String
        Get
            Return ResourceManager.GetString("Message_UserAndEmailRepeated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_UserRepeated() As String
        Get
            Return ResourceManager.GetString("Message_UserRepeated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ValidateFlashVegetativo() As String
        Get
            Return ResourceManager.GetString("Message_ValidateFlashVegetativo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ValidateMinimalConfigurationFlash() As String
        Get
            Return ResourceManager.GetString("Message_ValidateMinimalConfigurationFlash", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ValidateReduceParametrization() As String
        Get
            Return ResourceManager.GetString("Message_ValidateReduceParametrization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ValuetoSearchIsIncorrect() As String
        Get
            Return ResourceManager.GetString("Message_ValuetoSearchIsIncorrect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_VarietiesCannotBeLoaded() As String
        Get
            Return ResourceManager.GetString("Message_VarietiesCannotBeLoaded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_VarietyWhitParametrization() As String
        Get
            Return ResourceManager.GetString("Message_VarietyWhitParametrization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_VendorCannotBeDeleteUsedBySystem() As String
        Get
            Return ResourceManager.GetString("Message_VendorCannotBeDeleteUsedBySystem", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_WillBeDeleted() As String
        Get
            Return ResourceManager.GetString("Message_WillBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_WillBeDeletedPermanently() As String
        Get
            Return ResourceManager.GetString("Message_WillBeDeletedPermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_withsameNameCustomerandDate() As String
        Get
            Return ResourceManager.GetString("Message_withsameNameCustomerandDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_WorkOrderNumberHasbeenStartedAutomatically() As String
        Get
            Return ResourceManager.GetString("Message_WorkOrderNumberHasbeenStartedAutomatically", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_WouldYouContinueAnyway() As String
        Get
            Return ResourceManager.GetString("Message_WouldYouContinueAnyway", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_WrongSize() As String
        Get
            Return ResourceManager.GetString("Message_WrongSize", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouAreMissingSomeValues() As String
        Get
            Return ResourceManager.GetString("Message_YouAreMissingSomeValues", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YoucannotaddordersfromCustomerGroup() As String
        Get
            Return ResourceManager.GetString("Message_YoucannotaddordersfromCustomerGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouCannotCreate_SearchQuoteIfYoudonNotHavePermission() As String
        Get
            Return ResourceManager.GetString("Message_YouCannotCreate/SearchQuoteIfYoudonNotHavePermission", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouHaveNotSelectedASpecificVendor() As String
        Get
            Return ResourceManager.GetString("Message_YouHaveNotSelectedASpecificVendor", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouHaveToSelectASeason() As String
        Get
            Return ResourceManager.GetString("Message_YouHaveToSelectASeason", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouHaveToSelectAtLeastOneItem() As String
        Get
            Return ResourceManager.GetString("Message_YouHaveToSelectAtLeastOneItem", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouLoseDatanotSaved() As String
        Get
            Return ResourceManager.GetString("Message_YouLoseDatanotSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_YouMustSelectLeastOneDate() As String
        Get
            Return ResourceManager.GetString("Message_YouMustSelectLeastOneDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property message_YouWillConvertASingleInAMultiStoreOrder() As String
        Get
            Return ResourceManager.GetString("message_YouWillConvertASingleInAMultiStoreOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MessageConfirmForInjectMaterials() As String
        Get
            Return ResourceManager.GetString("MessageConfirmForInjectMaterials", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MessageError_Product_FlowerGrade() As String
        Get
            Return ResourceManager.GetString("MessageError_Product_FlowerGrade", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MessageExportedToPlatformError() As String
        Get
            Return ResourceManager.GetString("MessageExportedToPlatformError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MessageExportedToPlatformSuccess() As String
        Get
            Return ResourceManager.GetString("MessageExportedToPlatformSuccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MessageToGreaterToConfiguration() As String
        Get
            Return ResourceManager.GetString("MessageToGreaterToConfiguration", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Messge_ThereAreNotChangesToSave() As String
        Get
            Return ResourceManager.GetString("Messge_ThereAreNotChangesToSave", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Messsage_Timer_OutputDate() As String
        Get
            Return ResourceManager.GetString("Messsage_Timer_OutputDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Method() As String
        Get
            Return ResourceManager.GetString("Method", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MethodOf() As String
        Get
            Return ResourceManager.GetString("MethodOf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MethodPrinter() As String
        Get
            Return ResourceManager.GetString("MethodPrinter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MinValueMustBeGreaterMax() As String
        Get
            Return ResourceManager.GetString("MinValueMustBeGreaterMax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MinValueRequired() As String
        Get
            Return ResourceManager.GetString("MinValueRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MixedBouquet() As String
        Get
            Return ResourceManager.GetString("MixedBouquet", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Mobile() As String
        Get
            Return ResourceManager.GetString("Mobile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Mode() As String
        Get
            Return ResourceManager.GetString("Mode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Model() As String
        Get
            Return ResourceManager.GetString("Model", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Modified() As String
        Get
            Return ResourceManager.GetString("Modified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModifiedBy() As String
        Get
            Return ResourceManager.GetString("ModifiedBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModifiedOrders() As String
        Get
            Return ResourceManager.GetString("ModifiedOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModifiedOrdersFromImporter() As String
        Get
            Return ResourceManager.GetString("ModifiedOrdersFromImporter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Modifying() As String
        Get
            Return ResourceManager.GetString("Modifying", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModifyVisible() As String
        Get
            Return ResourceManager.GetString("ModifyVisible", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Mon() As String
        Get
            Return ResourceManager.GetString("Mon", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Monday() As String
        Get
            Return ResourceManager.GetString("Monday", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Monday_() As String
        Get
            Return ResourceManager.GetString("Monday_", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MonetaryAdjustmentBeingUseNoCanbeDeleted() As String
        Get
            Return ResourceManager.GetString("MonetaryAdjustmentBeingUseNoCanbeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Money() As String
        Get
            Return ResourceManager.GetString("Money", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Monitoring() As String
        Get
            Return ResourceManager.GetString("Monitoring", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MonitoringAssignment() As String
        Get
            Return ResourceManager.GetString("MonitoringAssignment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Month() As String
        Get
            Return ResourceManager.GetString("Month", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MOO() As String
        Get
            Return ResourceManager.GetString("MOO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MOODoesnotHaveStorage() As String
        Get
            Return ResourceManager.GetString("MOODoesnotHaveStorage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MOONoFound() As String
        Get
            Return ResourceManager.GetString("MOONoFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MoreThanOneBoxId() As String
        Get
            Return ResourceManager.GetString("MoreThanOneBoxId", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Move() As String
        Get
            Return ResourceManager.GetString("Move", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MoveBunches() As String
        Get
            Return ResourceManager.GetString("MoveBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MoveBunchesToAnotherOutput() As String
        Get
            Return ResourceManager.GetString("MoveBunchesToAnotherOutput", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Moved() As String
        Get
            Return ResourceManager.GetString("Moved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MovementType() As String
        Get
            Return ResourceManager.GetString("MovementType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MoveReason() As String
        Get
            Return ResourceManager.GetString("MoveReason", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MPDate() As String
        Get
            Return ResourceManager.GetString("MPDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_ConfirmClearMaterialPlanningDate() As String
        Get
            Return ResourceManager.GetString("MRP_ConfirmClearMaterialPlanningDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_FailGetOrderNeeds() As String
        Get
            Return ResourceManager.GetString("MRP_FailGetOrderNeeds", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_InvalidCapacity() As String
        Get
            Return ResourceManager.GetString("MRP_InvalidCapacity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_InvalidNumOfPeople() As String
        Get
            Return ResourceManager.GetString("MRP_InvalidNumOfPeople", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_InvalidYield() As String
        Get
            Return ResourceManager.GetString("MRP_InvalidYield", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_MaterialPlanning() As String
        Get
            Return ResourceManager.GetString("MRP_MaterialPlanning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_NoShiftsConfigured() As String
        Get
            Return ResourceManager.GetString("MRP_NoShiftsConfigured", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_People() As String
        Get
            Return ResourceManager.GetString("MRP_People", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_Planning_Capacity() As String
        Get
            Return ResourceManager.GetString("MRP_Planning_Capacity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_TraceabilityReport() As String
        Get
            Return ResourceManager.GetString("MRP_TraceabilityReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MRP_Yield() As String
        Get
            Return ResourceManager.GetString("MRP_Yield", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_AceptConfirmation() As String
        Get
            Return ResourceManager.GetString("MSP_AceptConfirmation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_ConfirmClearProductionDate() As String
        Get
            Return ResourceManager.GetString("MSP_ConfirmClearProductionDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_InvalidFebValues() As String
        Get
            Return ResourceManager.GetString("MSP_InvalidFebValues", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_ManufacturingCenter() As String
        Get
            Return ResourceManager.GetString("MSP_ManufacturingCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_ManufacturingCenterRequired() As String
        Get
            Return ResourceManager.GetString("MSP_ManufacturingCenterRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_OrdersNotSelectedToConfirm() As String
        Get
            Return ResourceManager.GetString("MSP_OrdersNotSelectedToConfirm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_ParcializationNotSelectedToConfirm() As String
        Get
            Return ResourceManager.GetString("MSP_ParcializationNotSelectedToConfirm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_ReportTitle() As String
        Get
            Return ResourceManager.GetString("MSP_ReportTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MSP_Title() As String
        Get
            Return ResourceManager.GetString("MSP_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultipleArea() As String
        Get
            Return ResourceManager.GetString("MultipleArea", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultipleCustomerGroup() As String
        Get
            Return ResourceManager.GetString("MultipleCustomerGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultiSelect() As String
        Get
            Return ResourceManager.GetString("MultiSelect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultiStore() As String
        Get
            Return ResourceManager.GetString("MultiStore", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultiStoreShipmentDocument() As String
        Get
            Return ResourceManager.GetString("MultiStoreShipmentDocument", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultiStoreSpecifications() As String
        Get
            Return ResourceManager.GetString("MultiStoreSpecifications", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MultiValue() As String
        Get
            Return ResourceManager.GetString("MultiValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MustEqual() As String
        Get
            Return ResourceManager.GetString("MustEqual", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MustGreaterThan() As String
        Get
            Return ResourceManager.GetString("MustGreaterThan", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MustHaveSelectedBed() As String
        Get
            Return ResourceManager.GetString("MustHaveSelectedBed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MustSelectAPartner() As String
        Get
            Return ResourceManager.GetString("MustSelectAPartner", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property N_AssortmentsWereAppliedSuccessfully() As String
        Get
            Return ResourceManager.GetString("N_AssortmentsWereAppliedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Name() As String
        Get
            Return ResourceManager.GetString("Name", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NameAndTitleOfPersonPreparingInvoice() As String
        Get
            Return ResourceManager.GetString("NameAndTitleOfPersonPreparingInvoice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NameFieldRequired() As String
        Get
            Return ResourceManager.GetString("NameFieldRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NameIsMandatoryField() As String
        Get
            Return ResourceManager.GetString("NameIsMandatoryField", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NameShipment() As String
        Get
            Return ResourceManager.GetString("NameShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property National() As String
        Get
            Return ResourceManager.GetString("National", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NationalDowngrade() As String
        Get
            Return ResourceManager.GetString("NationalDowngrade", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NationalIsMissing() As String
        Get
            Return ResourceManager.GetString("NationalIsMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Nationals() As String
        Get
            Return ResourceManager.GetString("Nationals", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Navigate() As String
        Get
            Return ResourceManager.GetString("Navigate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Negative() As String
        Get
            Return ResourceManager.GetString("Negative", resourceCulture)
        End Get
    End Property
End Class
